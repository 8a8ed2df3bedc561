Imports System.Runtime.InteropServices

''' <summary>
''' The host's side: the native scripting engine implements this and hands it in through
''' INetFactory.AttachCallback. Nothing in this library implements it.
''' </summary>
<ComImport(), Guid("B20ABCFD-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ICOMCallback
  ''' <summary>
  ''' This interface derives from IUnknown, so the declaration order fixes the vtable slots the
  ''' native implementer provides. Reordering or inserting members breaks every caller. Strings
  ''' cross as BSTR and objects as COM interfaces.
  ''' </summary>
  Function CreateNetDelegate(<[In]> ComDelegate As IntPtr, <[In]><MarshalAs(UnmanagedType.Interface)> NetType As INetType) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function FindNetType(<[In]><MarshalAs(UnmanagedType.BStr)> Name As String) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function FindProxyNetType(<[In]><MarshalAs(UnmanagedType.BStr)> Name As String) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function IsMacroObject(<[In]> Punk As IntPtr) As Boolean
  Function GetVTName(<[In]> VT As Int32) As <MarshalAs(UnmanagedType.BStr)> String
  Sub DebugClear()
  Sub DebugPrint(<[In]><MarshalAs(UnmanagedType.BStr)> Text As String)
  Sub DebugPrintLine()
  ''' <summary>
  ''' Args is an in/out SAFEARRAY of IUnknown, so the host may replace elements and the caller sees
  ''' the new boxes after the call.
  ''' </summary>
  Function ComDelegateInvoke(<[In]> ComDelegate As IntPtr, <[In]> IsAnEvent As Boolean, <[In]><Out><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UNKNOWN)> ByRef Args() As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
End Interface
