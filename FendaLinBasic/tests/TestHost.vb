Imports System.Text

''' <summary>
''' The host's part for the tests: a callback that records what the library tells it, and a
''' factory and context made through NetUtil as the host makes them.
''' </summary>
Public Class TestCallback
  Implements ICOMCallback

  ''' <summary>
  ''' Collects the text the library sends through DebugPrint and DebugPrintLine; DebugClear empties
  ''' it.
  ''' </summary>
  Public ReadOnly Debug As New StringBuilder()
  ''' <summary>
  ''' FindNetType answers only from this map and ignores case when it compares names.
  ''' </summary>
  Public ReadOnly Types As New Dictionary(Of String, INetType)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' One entry per ComDelegateInvoke call, in call order, so tests can count and inspect the calls.
  ''' </summary>
  Public ReadOnly Invocations As New List(Of (Pointer As IntPtr, IsAnEvent As Boolean, Args As INetBox()))
  ''' <summary>What ComDelegateInvoke does with the arguments before it answers.</summary>
  Public OnInvoke As Action(Of INetBox())

  ''' <summary>
  ''' Always returns Nothing, so the library gets no delegate from this host.
  ''' </summary>
  Public Function CreateNetDelegate(ComDelegate As IntPtr, NetType As INetType) As INetBox Implements ICOMCallback.CreateNetDelegate
    Return Nothing
  End Function

  Public Function FindNetType(Name As String) As INetType Implements ICOMCallback.FindNetType
    Dim t As INetType = Nothing
    ' A generic parameter has no name to look up.
    If Name IsNot Nothing Then Types.TryGetValue(Name, t)
    Return t
  End Function

  Public Function FindProxyNetType(Name As String) As INetType Implements ICOMCallback.FindProxyNetType
    ' Proxy types are looked up in the same map as ordinary types.
    Return FindNetType(Name)
  End Function

  Public Function IsMacroObject(Punk As IntPtr) As Boolean Implements ICOMCallback.IsMacroObject
    Return False
  End Function

  Public Function GetVTName(VT As Integer) As String Implements ICOMCallback.GetVTName
    ' Gives names like "VT3", which the proxied generic argument test expects in a type name.
    Return "VT" & VT
  End Function

  Public Sub DebugClear() Implements ICOMCallback.DebugClear
    Debug.Clear()
  End Sub

  Public Sub DebugPrint(Text As String) Implements ICOMCallback.DebugPrint
    Debug.Append(Text)
  End Sub

  Public Sub DebugPrintLine() Implements ICOMCallback.DebugPrintLine
    Debug.AppendLine()
  End Sub

  ''' <summary>
  ''' The call is recorded before OnInvoke runs, but the stored Args is the same array, so later
  ''' checks see any values OnInvoke changed; the host's answer is always Nothing.
  ''' </summary>
  Public Function ComDelegateInvoke(ComDelegate As IntPtr, IsAnEvent As Boolean, ByRef Args() As INetBox) As INetBox Implements ICOMCallback.ComDelegateInvoke
    Invocations.Add((ComDelegate, IsAnEvent, Args))
    OnInvoke?.Invoke(Args)
    Return Nothing
  End Function
End Class

Public Class TestHost
  Public ReadOnly Util As New NetUtil()
  Public ReadOnly Callback As New TestCallback()
  Public ReadOnly Factory As INetFactory
  Public ReadOnly Context As INetContext

  Public Sub New(Optional falc As Integer = 0)
    ' falc becomes the pointer passed to CreateNetFactory; the default 0 gives a zero pointer.
    Factory = Util.CreateNetFactory(New IntPtr(falc))
    ' The callback is attached before the context is made, so debug output and delegate calls have
    ' somewhere to go from the start.
    Factory.AttachCallback(Callback)
    Context = Factory.CreateNetContext("test")
    ' Without the system assemblies, names such as System.Int32 would not resolve in tests that
    ' use Resolve.
    Context.AddSystemAssemblies(False)
  End Sub

  ''' <summary>
  ''' Every box comes from the factory and is then filled through SetValue, the same steps the host
  ''' takes.
  ''' </summary>
  Public Function Box(value As Object) As INetBox
    Dim b = Factory.CreateBox()
    b.SetValue(value)
    Return b
  End Function

  Public Function Resolve(name As String) As INetType
    Dim matches As Integer
    ' The match count is dropped, so an ambiguous name and an unknown name both give Nothing.
    Return Context.ResolveNetType(name, matches)
  End Function
End Class
