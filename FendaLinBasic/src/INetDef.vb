' COM interface, bound through IUnknown, that exposes a single read-only string property.
Imports System.Runtime.InteropServices

<ComImport(), Guid("B20ABC91-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetDef
  ReadOnly Property RuntimeVersion As String
End Interface
