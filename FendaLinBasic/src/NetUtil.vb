Imports System.Runtime.InteropServices

''' <summary>
''' The start: the host creates this class, checks that its engine fits this library, and asks it
''' for factories.
''' </summary>
<ComVisible(True), Guid("B20ABCF6-3858-1110-8F7F-0000861EF01D"), ClassInterface(ClassInterfaceType.None)>
Public Class NetUtil
  Inherits NetDef
  Implements INetUtil

  ''' <summary>
  ''' The host's native notice, called with the exception's text.
  ''' </summary>
  <UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)>
  Private Delegate Sub UnhandledExceptionNotice(<MarshalAs(UnmanagedType.LPWStr)> Message As String)

  Private notice_ As UnhandledExceptionNotice

  Public Function Version() As String Implements INetUtil.Version
    Return GetType(NetUtil).Assembly.GetName().Version.ToString()
  End Function

  ''' <summary>
  ''' The engine fits when its major and minor version are this library's.
  ''' </summary>
  Public Function CompatibilityCheck(FendaLinBasicVersion As String) As Boolean Implements INetUtil.CompatibilityCheck
    Dim engine As System.Version = Nothing
    If Not System.Version.TryParse(FendaLinBasicVersion, engine) Then Return False
    Dim own = GetType(NetUtil).Assembly.GetName().Version
    Return engine.Major = own.Major AndAlso engine.Minor = own.Minor
  End Function

  Public Function CreateNetFactory(falc As IntPtr) As INetFactory Implements INetUtil.CreateNetFactory
    Return New NetFactory(Me, falc)
  End Function

  ''' <summary>
  ''' IntPtr.Zero clears the notice.
  ''' </summary>
  Public Sub SetUnhandledExceptionNotice(eh As IntPtr) Implements INetUtil.SetUnhandledExceptionNotice
    If notice_ IsNot Nothing Then RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
    notice_ = If(eh = IntPtr.Zero, Nothing, Marshal.GetDelegateForFunctionPointer(Of UnhandledExceptionNotice)(eh))
    If notice_ IsNot Nothing Then AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
  End Sub

  Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
    notice_?.Invoke(e.ExceptionObject.ToString())
  End Sub
End Class
