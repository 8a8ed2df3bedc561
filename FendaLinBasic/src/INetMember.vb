' COM interface, bound through IUnknown, for a member returned by INetType.Validate or by the
' operator lookups. InvokeMember takes and returns INetBox objects.
Imports System.Runtime.InteropServices

<ComImport(), Guid("B20ABCFB-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetMember
  Function Name As <MarshalAs(UnmanagedType.BStr)> String
  ''' <summary>
  ''' Dim_ and VT are in/out, so values set by the implementation are copied back into the caller's
  ''' variables.
  ''' </summary>
  Function ResultNetType(<[In]> IsSet As Boolean, <[In]><Out> ByRef Dim_ As Int16, <[In]><Out> ByRef VT As Int32) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function InvokeMember(<[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox, <[In]> InvokeKind As Int16, <[In]><Out><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UNKNOWN)> ByRef Args() As INetBox, ByRef ByRefs As Int32, ByRef NullableResult As Boolean, <[In]><Out><MarshalAs(UnmanagedType.Interface)> ByRef Ex As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function IsMethod() As Boolean
  Function ParamterNetType(<[In]> Index As Int16) As <MarshalAs(UnmanagedType.Interface)> INetType
End Interface
