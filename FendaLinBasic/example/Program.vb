''' <summary>
''' Plays the native host's part: it implements the callback, starts the library through NetUtil and
''' drives a few jobs as the engine would.
''' </summary>
Module Program
  ''' <summary>
  ''' Implements ICOMCallback for the engine's side. Only type lookup, VT naming and the debug
  ''' output do real work. The delegate hooks return Nothing and IsMacroObject returns False.
  ''' </summary>
  Private Class HostCallback
    Implements ICOMCallback

    ''' <summary>
    ''' Keep fills this table and FindNetType reads it. It is keyed by assembly-qualified name,
    ''' ignoring case. Keeping a second type under an existing name replaces the first.
    ''' </summary>
    Private ReadOnly types_ As New Dictionary(Of String, INetType)(StringComparer.OrdinalIgnoreCase)

    Public Function CreateNetDelegate(ComDelegate As IntPtr, NetType As INetType) As INetBox Implements ICOMCallback.CreateNetDelegate
      Return Nothing
    End Function

    Public Function FindNetType(Name As String) As INetType Implements ICOMCallback.FindNetType
      Dim t As INetType = Nothing
      ' On a miss TryGetValue leaves t as Nothing, so an unknown name returns Nothing instead of
      ' throwing.
      types_.TryGetValue(Name, t)
      Return t
    End Function

    Public Function FindProxyNetType(Name As String) As INetType Implements ICOMCallback.FindProxyNetType
      ' Proxy lookups share the same table, so a proxy name resolves only if a type of that name
      ' was kept.
      Return FindNetType(Name)
    End Function

    Public Function IsMacroObject(Punk As IntPtr) As Boolean Implements ICOMCallback.IsMacroObject
      Return False
    End Function

    Public Function GetVTName(VT As Integer) As String Implements ICOMCallback.GetVTName
      ' Hex gives uppercase digits with no prefix, so VT 8 gives "VT8" and VT 8204 gives "VT200C".
      Return "VT" & Hex(VT)
    End Function

    Public Sub DebugClear() Implements ICOMCallback.DebugClear
      Console.Clear()
    End Sub

    Public Sub DebugPrint(Text As String) Implements ICOMCallback.DebugPrint
      ' Write adds no line break, so successive DebugPrint pieces share a line until
      ' DebugPrintLine ends it.
      Console.Write(Text)
    End Sub

    Public Sub DebugPrintLine() Implements ICOMCallback.DebugPrintLine
      Console.WriteLine()
    End Sub

    Public Function ComDelegateInvoke(ComDelegate As IntPtr, IsAnEvent As Boolean, ByRef Args() As INetBox) As INetBox Implements ICOMCallback.ComDelegateInvoke
      Return Nothing
    End Function

    ''' <summary>
    ''' The engine gives each NetType it receives a type descriptor of its own and keeps it, so
    ''' FindNetType can answer by name.
    ''' </summary>
    Public Function Keep(t As INetType) As INetType
      ' Descriptors follow the table's size, so the first kept type gets 1 and the second gets 2.
      t.SetTypeDesc(types_.Count + 1)
      types_(t.AssemblyQualifiedName()) = t
      Return t
    End Function
  End Class

  ''' <summary>
  ''' Returns 1 when the version check fails and 0 after the jobs run. The factory and callback are
  ''' set up before any context or type work.
  ''' </summary>
  Function Main() As Integer
    Dim util As INetUtil = New NetUtil()
    ' The library's own version is passed, so the major and minor numbers match and the check
    ' passes.
    If Not util.CompatibilityCheck(util.Version()) Then Return 1
    Dim callback As New HostCallback()
    ' IntPtr.Zero is handed on unchanged to the new NetFactory.
    Dim factory = util.CreateNetFactory(IntPtr.Zero)
    factory.AttachCallback(callback)
    Dim context = factory.CreateNetContext("example")
    context.AddSystemAssemblies(False)
    ' StringBuilder is resolved below by its short name after this import, while System.String is
    ' given in full.
    context.AddImport("System.Text")

    ' matches is a ByRef output shared by both resolutions, and its value is never read.
    Dim matches As Integer
    ' Each resolved type goes through Keep, so it gets a descriptor and FindNetType can answer for
    ' it.
    Dim sbtype = callback.Keep(context.ResolveNetType("StringBuilder", matches))
    Dim strtype = callback.Keep(context.ResolveNetType("System.String", matches))
    Dim ex As INetBox = Nothing
    Dim hint As Integer
    ' sb, the target of the later calls, comes from invoking the type with an empty member name,
    ' VbStatic and no arguments.
    Dim sb = sbtype.InvokeMember(Nothing, context, "", _VbMember.VbStatic, New INetBox() {}, Nothing, hint, ex)

    Dim latebound As Boolean
    ' The Append overload is chosen once for a single String argument, by type and VT, and reused
    ' in the loop. latebound is not read.
    Dim append = sbtype.Validate(context, "Append", _VbMember.VbMethod, {strtype}, {strtype.VT()}, Nothing, 0, latebound)
    For i = 1 To 2
      ' Each pass boxes a fresh "ab", so two passes leave the builder holding "abab" for ToString.
      Dim args = {Box(factory, "ab")}
      Dim byrefs As Integer
      Dim nullableresult As Boolean
      append.InvokeMember(sb, _VbMember.VbMethod, args, byrefs, nullableresult, ex)
    Next
    Console.WriteLine(sbtype.InvokeMember(sb, context, "ToString", _VbMember.VbMethod, New INetBox() {}, Nothing, hint, ex).GetValueRaw())

    ' Boxes 2 and 3 and applies plus. GetValueRaw turns the resulting box back into a plain value
    ' for printing.
    Console.WriteLine(Box(factory, 2).ExecDyadicOp(_OpCode.plus, Box(factory, 3)).GetValueRaw())
    ' Cleanup runs at stage 0 before exit, and its Boolean result is ignored.
    factory.Cleanup(0)
    Return 0
  End Function

  Private Function Box(factory As INetFactory, value As Object) As INetBox
    ' A new box is empty until SetValue. The value crosses as a VARIANT.
    Dim b = factory.CreateBox()
    b.SetValue(value)
    Return b
  End Function
End Module
