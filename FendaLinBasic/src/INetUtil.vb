' COM interface bound through IUnknown. CreateNetFactory and SetUnhandledExceptionNotice take raw
' IntPtr values that pass unmarshalled, while Version and CompatibilityCheck exchange BSTR
' strings.
Imports System.Runtime.InteropServices

<ComImport(), Guid("B20ABCF7-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetUtil
  Function Version As <MarshalAs(UnmanagedType.BStr)> String
  Function CompatibilityCheck(<[In]><MarshalAs(UnmanagedType.BStr)> FendaLinBasicVersion As String) As Boolean
  Function CreateNetFactory(<[In]> falc As IntPtr) As <MarshalAs(UnmanagedType.Interface)> INetFactory
  Sub SetUnhandledExceptionNotice(<[In]> eh As IntPtr)
End Interface
