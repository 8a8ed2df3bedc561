' Wraps a COM object, reached through an IUnknown pointer, in a DispatchProxy that implements a
' requested interface, and forwards each interface call to that object by late binding.
' CreateProxy builds the proxy and then calls Initialize to fill its fields, so the fields are
' empty until Initialize runs. Invoke passes each call to Invoke_. Invoke_ answers zero-argument
' GetType, GetHashCode and ToString itself. For every other call it rewrites the accessor name
' with a bracketed vt_ prefix and hands it to CallMethod, which calls InvokeMember and lets the
' factory inspect each exception in a failure's chain.
Imports System.Reflection

Public Class ComProxy
    Inherits DispatchProxy
    Implements IDisposable

    Private factory_ As NetFactory
    ''' <summary>
    ''' Runtime wrapper for the COM object, set in Initialize; every forwarded call targets it.
    ''' </summary>
    Private obj_ As Object
    Private type_ As Type
    ''' <summary>
    ''' Placed in brackets before every forwarded member name; with vt_ = 3, "get_Name" becomes
    ''' "[3]Name".
    ''' </summary>
    Private vt_ As Integer

    ''' <summary>
    ''' 破棄する
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' メソッド呼び出し
        CallMethod(obj_, "Dispose", False, New Object() {})
    End Sub

    ''' <summary>
    ''' プロキシを作る
    ''' </summary>
    ''' <param name="factory">生成元ファクトリ</param>
    ''' <param name="punk">IUNKNOWN</param>
    ''' <param name="type">データ型</param>
    ''' <param name="vt">VarType</param>
    ''' <returns>プロキシ</returns>
    Public Shared Function CreateProxy(ByVal factory As NetFactory, ByVal punk As IntPtr, ByVal type As Type, ByVal vt As Integer) As Object
        ' MethodInfoを取得する
        Static GenericInfo As MethodInfo = GetType(DispatchProxy).GetMethod("Create", 2, Type.EmptyTypes)

        ' プロキシを作る
        Dim proxy As ComProxy = Nothing
        ' Built directly because ComProxy already implements IDisposable, so its own Dispose
        ' forwards a plain "Dispose" to the COM object without the vt_ prefix.
        If type Is GetType(IDisposable) Then
            proxy = New ComProxy
        Else
            ' Calls DispatchProxy.Create(Of type, ComProxy) through reflection because the
            ' interface is known only at run time; Create requires type to be an interface.
            proxy = DirectCast(GenericInfo.MakeGenericMethod(type, GetType(ComProxy)).Invoke(Nothing, New Object() {}), ComProxy)
        End If
        proxy.Initialize(factory, punk, type, vt)
        Return proxy
    End Function

    ''' <summary>
    ''' 初期化する
    ''' </summary>
    ''' <param name="factory">生成元ファクトリ</param>
    ''' <param name="punk">IUNKNOWN</param>
    ''' <param name="type">データ型</param>
    ''' <param name="vt">VarType</param>
    Friend Sub Initialize(ByVal factory As NetFactory, ByVal punk As IntPtr, ByVal type As Type, ByVal vt As Integer)
        factory_ = factory
        obj_ = System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(punk)
        type_ = type
        vt_ = vt
    End Sub

    ''' <summary>
    ''' メソッドの呼び出し処理
    ''' </summary>
    ''' <param name="targetMethod">呼び出し対象のメソッドやプロパティ</param>
    ''' <param name="args">メソッドに渡す引数</param>
    ''' <returns>戻り値</returns>
    Protected Overrides Function Invoke(ByVal targetMethod As MethodInfo, ByVal args() As Object) As Object
        Dim retval As Object = Nothing
        Try
            ' 呼び出し
            retval = Invoke_(targetMethod.Name, args)
        Catch
            Throw
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' メソッドの呼び出し処理
    ''' </summary>
    ''' <param name="method">メソッド名</param>
    ''' <param name="args">メソッドに渡す引数</param>
    ''' <returns>戻り値</returns>
    Private Function Invoke_(ByVal method As String, ByVal args() As Object) As Object

        ' 特殊メソッド
        Dim retval As Object = Nothing
        Dim skip As Boolean = False
        ' Only zero-argument calls are answered locally, so an overload with arguments still goes
        ' to the COM object.
        If args.Length = 0 Then
            Select Case method.ToLowerInvariant()
                Case "gettype"
                    retval = type_
                    skip = True
                    Exit Select
                Case "gethashcode"
                    ' Uses ComProxy's own object members, so neither this value nor ToString's
                    ' comes from the COM object.
                    retval = GetHashCode()
                    skip = True
                    Exit Select
                Case "tostring"
                    retval = ToString()
                    skip = True
                    Exit Select
            End Select
        End If

        If (Not skip) Then
            ' A setter such as "set_Color" with vt_ = 3 becomes "[3]Color" and is invoked with
            ' SetProperty; its result is discarded, so retval stays Nothing.
            If method.StartsWith("set_") Then
                ' プロパティ設定
                method = "[" & vt_ & "]" & method.Substring(4)
                CallMethod(obj_, method, True, args)
            Else
                ' メソッド or プロパティ取得
                If method.StartsWith("get_") Then
                    method = method.Substring(4)
                End If
                method = "[" & vt_ & "]" & method
                retval = CallMethod(obj_, method, False, args)
                ' Results that are INetBox are unwrapped with GetValueRaw, so callers receive the
                ' raw value instead of the box.
                If retval IsNot Nothing Then
                    Dim box As INetBox = TryCast(retval, INetBox)
                    retval = If(box Is Nothing, retval, box.GetValueRaw())
                End If
            End If
        End If
        Return retval
    End Function


    ''' <summary>
    ''' メソッド/プロパティを呼び出す
    ''' </summary>
    ''' <param name="obj">オブジェクト</param>
    ''' <param name="method">メソッド/プロパティ名</param>
    ''' <param name="isset">設定フラグ</param>
    ''' <param name="args">メソッドに渡す引数</param>
    ''' <returns>メソッドの戻り値</returns>
    Private Function CallMethod(ByVal obj As Object, ByVal method As String, ByVal isset As Boolean, ByVal args() As Object) As Object

        ' 呼び出し方法を作る
        Dim fl As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        Dim modifiers() As ParameterModifier = Nothing
        If isset Then
            fl = fl Or BindingFlags.SetProperty
        Else
            fl = fl Or BindingFlags.InvokeMethod Or BindingFlags.GetProperty
            ' Every argument is marked by-reference so that output parameters can write back into
            ' args; setters and calls without arguments get no modifiers.
            If args.Length > 0 Then
                ' 全ての引数を参照渡しにする
                Dim modifier As New ParameterModifier(args.Length)
                For i As Integer = 0 To args.Length - 1
                    modifier(i) = True
                Next
                modifiers = New ParameterModifier() {modifier}
            End If
        End If

        ' 呼び出し
        Dim type As Type = obj.GetType()
        Dim retval As Object
        Try
            retval = type.InvokeMember(method, fl, Nothing, obj, args, modifiers, Nothing, Nothing)
        Catch ex As Exception
            ' Walks from the outer exception down the InnerException chain and gives the factory a
            ' chance to throw at each level. If the first exception has no inner one, it is
            ' rethrown as it stands; otherwise the innermost one is thrown. For example, a wrapper
            ' around a COMException is checked at both levels, and then the COMException is
            ' thrown.
            Dim parent As Exception = ex
            Dim notfirst As Boolean = False
            While True
                factory_.ThrowTerminatedException(parent)
                If parent.InnerException Is Nothing Then
                    If notfirst = False Then
                        Throw
                    Else
                        Throw parent
                    End If
                Else
                    parent = parent.InnerException
                    notfirst = True
                End If
            End While
            Throw
        End Try

        ' 戻り値を返す
        Return retval

    End Function

End Class
