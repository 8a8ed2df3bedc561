' COM interface bound through IUnknown whose getters return BSTR strings or scalars. Its vtable
' follows declaration order, so the members must keep their order.
Imports System.Runtime.InteropServices

<ComImport(), Guid("B20ABCFE-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetDllName
  Function DllName() As <MarshalAs(UnmanagedType.BStr)> String
  Function ProjectPath() As <MarshalAs(UnmanagedType.BStr)> String
  Function CompileId() As <MarshalAs(UnmanagedType.BStr)> String
  Function LibName As <MarshalAs(UnmanagedType.BStr)> String
  Function References As <MarshalAs(UnmanagedType.BStr)> String
  Function WWVersion() As <MarshalAs(UnmanagedType.BStr)> String
  Function EntryPoint() As <MarshalAs(UnmanagedType.BStr)> String
  Function Debug() As Boolean
  Function CodeId() As Int32
  ''' <summary>
  ''' Sources and FileNames go in as separate SAFEARRAYs of BSTR, and the result comes back as a
  ''' single BSTR.
  ''' </summary>
  Function Compile(<[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> Sources() As String, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> FileNames() As String) As <MarshalAs(UnmanagedType.BStr)> String
  Function CompiledExists() As Boolean
End Interface
