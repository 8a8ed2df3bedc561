Imports System.Runtime.InteropServices

''' <summary>
''' Slot order is the binary layout the host calls through. The read-only properties Name and
''' DesktopAppDir occupy slots in place just as the methods do, so none can move.
''' </summary>
<ComImport(), Guid("B20ABCF8-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetFactory
  ReadOnly Property Name As <MarshalAs(UnmanagedType.BStr)> String
  ''' <summary>
  ''' Program attaches its callback right after creating the factory, before creating any context.
  ''' </summary>
  Sub AttachCallback(<[In]><MarshalAs(UnmanagedType.Interface)> CallbackImpl As ICOMCallback)
  ''' <summary>
  ''' Takes a stage number and reports a Boolean. Program calls it once with stage 0 before exit and
  ''' ignores the result.
  ''' </summary>
  Function Cleanup(<[In]> Stage As Int32) As Boolean
  ''' <summary>
  ''' The box comes back empty. Program's Box helper fills it with SetValue before using it.
  ''' </summary>
  Function CreateBox() As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function CreateNetContext(<[In]><MarshalAs(UnmanagedType.BStr)> Name As String) As <MarshalAs(UnmanagedType.Interface)> INetContext
  Function CreateNetDllName(<[In]><MarshalAs(UnmanagedType.BStr)> ProjectPath As String, <[In]><MarshalAs(UnmanagedType.BStr)> CompileId As String, <[In]><MarshalAs(UnmanagedType.BStr)> LibName As String, <[In]><MarshalAs(UnmanagedType.BStr)> References As String, <[In]><MarshalAs(UnmanagedType.BStr)> WWVersion As String, <[In]><MarshalAs(UnmanagedType.BStr)> EntryPoint As String, <[In]> Debug As Boolean, <[In]> CodeId As Int32) As <MarshalAs(UnmanagedType.Interface)> INetDllName
  ReadOnly Property DesktopAppDir As <MarshalAs(UnmanagedType.BStr)> String
  Function GetAssemblyName(<[In]><MarshalAs(UnmanagedType.BStr)> Path As String, <[In]><MarshalAs(UnmanagedType.BStr)> AppDir As String) As <MarshalAs(UnmanagedType.BStr)> String
  Function LoadAssembly(<[In]><MarshalAs(UnmanagedType.BStr)> AssemblyName As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function LoadAssemblyFile(<[In]><MarshalAs(UnmanagedType.BStr)> Path As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function LoadAssemblyCompiledDll(<[In]><MarshalAs(UnmanagedType.Interface)> DllName As INetDllName) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Sub UnloadAssemblyCompiledDll(<[In]><MarshalAs(UnmanagedType.Interface)> DllName As INetDllName)
  Function CreateAliasNetType(<[In]><MarshalAs(UnmanagedType.BStr)> Name As String, <[In]><MarshalAs(UnmanagedType.BStr)> VbAlias As String, <[In]> VT As Int32) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function CreateCOMException(<[In]> Err As Int32, <[In]><MarshalAs(UnmanagedType.BStr)> Source As String, <[In]><MarshalAs(UnmanagedType.BStr)> Message As String, <[In]><MarshalAs(UnmanagedType.BStr)> HelpFile As String, <[In]> Context As Int32) As <MarshalAs(UnmanagedType.Interface)> INetBox
  ''' <summary>
  ''' The type library arrives as the standard ComTypes.ITypeLib interface and the result as a BSTR.
  ''' </summary>
  Function COMInteropPath(<[In]><MarshalAs(UnmanagedType.Interface)> TypeLib As ComTypes.ITypeLib, <[In]><MarshalAs(UnmanagedType.BStr)> Name As String) As <MarshalAs(UnmanagedType.BStr)> String
  Function FirePendingEvent() As Boolean
  ''' <summary>
  ''' HResult and the raw ErrInfo pointer are passed as plain integers and IntPtr, so the interop
  ''' marshaler does no reference counting on ErrInfo.
  ''' </summary>
  Function GetException(<[In]> HResult As Int32, <[In]> ErrInfo As IntPtr) As <MarshalAs(UnmanagedType.Interface)> INetBox
  ''' <summary>
  ''' Punk is likewise a raw IntPtr that the marshaler neither wraps nor releases.
  ''' </summary>
  Function ModuleCast(<[In]> Punk As IntPtr, <[In]><MarshalAs(UnmanagedType.Interface)> NetType As INetType) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function GetInitData() As <MarshalAs(UnmanagedType.Struct)> Object
  ''' <summary>
  ''' Names travel as one BSTR, and the boxes as a SAFEARRAY of IUnknown.
  ''' </summary>
  Function CreateDynamic(<[In]><MarshalAs(UnmanagedType.BStr)> Names As String, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UNKNOWN)> Args() As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function IsTokenAllowed(<[In]><MarshalAs(UnmanagedType.BStr)> Name As String) As Boolean
  Sub SetDllDir(<[In]><MarshalAs(UnmanagedType.BStr)> Dir As String)
  Function CancellationToken() As <MarshalAs(UnmanagedType.Interface)> INetBox
  ''' <summary>
  ''' Takes no arguments, unlike CancellationToken, which returns its token wrapped in a box.
  ''' </summary>
  Sub CancellationTokenSourceCancel()
End Interface
