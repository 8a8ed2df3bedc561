Imports System.Runtime.InteropServices

''' <summary>
''' IUnknown-based, so the slot order below is the binary contract with the native engine. Operator
''' numbers cross as 16-bit integers.
''' </summary>
<ComImport(), Guid("B20ABCF9-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetBox
  Function ExecMonadicOp(<[In]> Opnum As Int16) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function ExecDyadicOp(<[In]> Opnum As Int16, <[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function ExecBooleanOp(<[In]> Opnum As Int16, <[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox) As Boolean
  ''' <summary>
  ''' The result replaces this box's own value. Util.SetOp_ reads it back through GetValueRaw right
  ''' after the call.
  ''' </summary>
  Sub ExecAssignOp(<[In]> Opnum As Int16, <[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox)
  Function ToString2() As <MarshalAs(UnmanagedType.BStr)> String
  Sub AddRemoveHandler(<[In]><MarshalAs(UnmanagedType.Interface)> EventInfoBox As INetBox, <[In]><MarshalAs(UnmanagedType.Interface)> NetDelegateBox As INetBox, <[In]> Add As Boolean)
  Function GetEventInfo(<[In]><MarshalAs(UnmanagedType.BStr)> EventName As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Sub ReleaseNetDelegates()
  Function AsArray() As <MarshalAs(UnmanagedType.Interface)> INetBox
  ''' <summary>
  ''' GetValueRaw returns, and SetValue takes, the value as a VARIANT. ComProxy uses GetValueRaw to
  ''' hand raw values to its callers.
  ''' </summary>
  Function GetValueRaw() As <MarshalAs(UnmanagedType.Struct)> Object
  Function GetExceptionDesc() As <MarshalAs(UnmanagedType.BStr)> String
  Sub SetStringBuilderValue(<[In]><MarshalAs(UnmanagedType.BStr)> Value As String)
  Function TaskIsCompleted() As Boolean
  Function GetNames() As <MarshalAs(UnmanagedType.BStr)> String
  Sub SetValue(<[In]><MarshalAs(UnmanagedType.Struct)> Value As Object)
  Function IsDynamic() As Boolean
End Interface
