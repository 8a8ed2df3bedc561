Public Class DisposableProxy

End Class

''' <summary>
''' A RealProxy whose transparent proxy stands for the given type and forwards each call by name to
''' a COM object built from an IUnknown pointer, using late-bound reflection.
''' </summary>
Public Class ComProxy
    Inherits System.Runtime.Remoting.Proxies.RealProxy
    Implements IDisposable
    Private factory_ As NetFactory
    Private obj_ As Object
    Private type_ As Type
    ''' <summary>
    ''' Written in brackets in front of every forwarded member name, as in "[3]Name".
    ''' </summary>
    Private vt_ As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose is called on the wrapped object by its plain name, with no bracket prefix, as a
        ' method or property get.
        CallMethod(obj_, "Dispose", False, New Object() {})
    End Sub

    Private Sub New(factory As NetFactory, punk As IntPtr, type As Type, vt As Integer)
        MyBase.New(type)
        Initialize(factory, punk, type, vt)
    End Sub

    Public Shared Function CreateProxy(factory As NetFactory, punk As IntPtr, type As Type, vt As Integer) As Object
        ' コンストラクタをPrivateにしているのは，
        '   直接ComProxyを作ると，obj_にプロキシオブジェクトが入ってしまう
        '   ため．

        Dim cp As New ComProxy(factory, punk, type, vt)
        ' The caller receives the transparent proxy, cast to the given type, and every call made
        ' on it arrives in Invoke.
        Return cp.GetTransparentProxy()
    End Function

    Friend Sub Initialize(factory As NetFactory, punk As IntPtr, type As Type, vt As Integer)
        factory_ = factory
        ' The pointer is turned into a managed wrapper here, so CallMethod can reach it through
        ' reflection.
        obj_ = Runtime.InteropServices.Marshal.GetObjectForIUnknown(punk)
        type_ = type
        vt_ = vt
    End Sub

    ''' <summary>
    ''' メソッド呼び出しに応じNETオブジェクトを呼び出します。
    ''' </summary>
    ''' <param name="msg">メソッド呼び出し情報</param>
    ''' <returns>メソッドコールの結果を含むメッセージ</returns>
    Public Overrides Function Invoke(msg As System.Runtime.Remoting.Messaging.IMessage) As System.Runtime.Remoting.Messaging.IMessage
        Dim method_call_msg = TryCast(msg, System.Runtime.Remoting.Messaging.IMethodCallMessage)

        If method_call_msg Is Nothing Then
            ' 転送できません
            Throw New NotImplementedException
        End If

        Dim ret As Object = Nothing
        Try
            ret = Invoke_(method_call_msg.MethodName, method_call_msg.Args)
        Catch ex As Exception
            ' The exception is returned inside the message, so the transparent proxy throws it
            ' again to the caller.
            Return New System.Runtime.Remoting.Messaging.ReturnMessage(ex, method_call_msg)
        End Try

        ' The call's arguments are sent back unchanged as the out arguments.
        Return New System.Runtime.Remoting.Messaging.ReturnMessage(ret, _
                            method_call_msg.Args, _
                            method_call_msg.Args.Length, _
                            Nothing, _
                            method_call_msg)
    End Function

    Private Function Invoke_(method As String, args As Object()) As Object
        Dim ret As Object = Nothing
        Dim processed = False

        ' GetType, GetHashCode and ToString with no arguments are answered by the proxy itself,
        ' and GetType reports the proxied type, not the COM object's type.
        If args.Length = 0 Then
            Select Case method.ToLowerInvariant
                Case "gettype"
                    ret = type_
                    processed = True

                Case "gethashcode"
                    ret = Me.GetHashCode()
                    processed = True

                Case "tostring"
                    ret = Me.ToString()
                    processed = True

            End Select
        End If

        If Not processed Then
            If method.StartsWith("set_") Then
                ' For example, with vt_ = 3, "set_Name" becomes "[3]Name" and is called as a
                ' property set.
                method = "[" & vt_ & "]" & method.Substring(4)
                CallMethod(obj_, method, True, args)
            Else
                If method.StartsWith("get_") Then
                    method = method.Substring(4)
                End If
                ' "get_Name" and a plain method "Name" both become "[3]Name", which is called as a
                ' method or property get.
                method = "[" & vt_ & "]" & method
                ret = CallMethod(obj_, method, False, args)
                If Not (ret Is Nothing) Then
                    Dim nb = TryCast(ret, INetBox)

                    ' A result that implements INetBox is unwrapped to its raw value before it
                    ' reaches the caller.
                    ret = If(nb Is Nothing, ret, nb.GetValueRaw)
                End If
            End If
        End If

        Return ret
    End Function

    Private Function CallMethod(obj As Object, method As String, isset As Boolean, args As Object()) As Object
        Dim ret As Object
        Dim flags = Reflection.BindingFlags.Instance _
                    Or Reflection.BindingFlags.Public _
                    Or Reflection.BindingFlags.IgnoreCase

        Dim param_mods As Reflection.ParameterModifier() = Nothing
        If isset Then
            flags = flags Or Reflection.BindingFlags.SetProperty
        Else
            flags = flags Or Reflection.BindingFlags.InvokeMethod _
                          Or Reflection.BindingFlags.GetProperty
            If args.Length > 0 Then
                ' One modifier covers all arguments, and each one is marked by-reference.
                Dim pm = New Reflection.ParameterModifier(args.Length)

                ' Variantの引数に送るのを防ぐ
                For i = 0 To args.Length - 1
                    pm(i) = True
                Next

                ' InvokeMember takes an array of modifiers, so this pm is wrapped in a one-element
                ' array.
                param_mods = New Reflection.ParameterModifier(0) {}
                param_mods(0) = pm
            End If
        End If


        Dim tp As Type = obj.GetType()

        Try
            ' メソッドコールに変換し実行
            ret = tp.InvokeMember(method, _
                                      flags, _
                                      Nothing, _
                                      obj, _
                                      args, _
                                      param_mods, _
                                      Nothing, Nothing)
        Catch ex As Exception
            Dim ie = ex
            ' The loop walks the exception chain from the outermost level and lets
            ' factory_.ThrowTerminatedException check each level, since that method may throw. At
            ' the innermost level, that exception is thrown instead of the caught one. For
            ' example, a TargetInvocationException wrapping a COMException surfaces as the
            ' COMException.
            Do
                factory_.ThrowTerminatedException(ie)

                If ie.InnerException Is Nothing Then
                    If ie IsNot ex Then
                        Throw ie
                    End If
                    Exit Do
                End If
                ie = ie.InnerException
            Loop
            ' This line is reached only when the caught exception has no inner exception, and it
            ' rethrows the caught exception with its stack kept.
            Throw
        End Try

        Return ret
    End Function
End Class
