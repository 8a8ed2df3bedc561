' COM interface bound through IUnknown under a fixed GUID. Each member occupies a vtable slot in
' declaration order, so existing members must not be reordered. Its methods link the other
' interfaces: lookups take an INetContext, Validate and the operator lookups return INetMember,
' and InvokeMember, BoxCast and ManageNetDelegates take or return INetBox. Strings cross as BSTRs
' and arrays as SAFEARRAYs.
Imports System.Runtime.InteropServices

<ComImport(), Guid("B20ABCFA-3858-1110-8F7F-0000861EF01D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface INetType
  Function Name() As <MarshalAs(UnmanagedType.BStr)> String
  Function VT() As Int32
  Sub SetTypeDesc(<[In]> TypeDesc As Int32)
  Function Createable() As Boolean
  Function vbAlias() As <MarshalAs(UnmanagedType.BStr)> String
  ''' <summary>
  ''' Args, Hint and Ex are ByRef, so the implementation can replace them. The caller sees the new
  ''' values alongside the returned INetBox.
  ''' </summary>
  Function InvokeMember(<[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox, <[In]><MarshalAs(UnmanagedType.Interface)> Context As INetContext, <[In]><MarshalAs(UnmanagedType.BStr)> MemberName As String, <[In]> InvokeKind As Int16, <[In]><Out><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UNKNOWN)> ByRef Args() As INetBox, <[In]><Out><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> ByVal Names() As String, ByRef Hint As Int32, <[In]><Out><MarshalAs(UnmanagedType.Interface)> ByRef Ex As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function Keywords() As <MarshalAs(UnmanagedType.BStr)> String
  ''' <summary>
  ''' NetTypes, VTs and Names go in as SAFEARRAYs of interface pointers, 32-bit integers and BSTRs.
  ''' LateBound is in/out and comes back through the same variable.
  ''' </summary>
  Function Validate(<[In]><MarshalAs(UnmanagedType.Interface)> NetContext As INetContext, <[In]><MarshalAs(UnmanagedType.BStr)> MemberName As String, <[In]> InvokeKind As Int16, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UNKNOWN)> ByVal NetTypes() As INetType, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> ByVal VTs() As Int32, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_BSTR)> ByVal Names() As String, <[In]> Generics As Int32, <[In]><Out> ByRef LateBound As Boolean) As <MarshalAs(UnmanagedType.Interface)> INetMember
  Function IsA(<[In]><MarshalAs(UnmanagedType.Interface)> NetType As INetType) As Boolean
  Function AssemblyQualifiedName() As <MarshalAs(UnmanagedType.BStr)> String
  Function BoxedType() As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function BoxCast(<[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox, <[In]> castop As Int16) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Sub RedimArray(<[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> Lengths() As Int32)
  ''' <summary>
  ''' Box is in/out, so the caller's box may be replaced. ComDelegate crosses as a raw IntPtr with
  ''' no marshalling.
  ''' </summary>
  Function ManageNetDelegates(<[In]><Out><MarshalAs(UnmanagedType.Interface)> ByRef Box As INetBox, <[In]> ComDelegate As IntPtr, <[In]><MarshalAs(UnmanagedType.Interface)> EventBox As INetBox) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function CreateArrayType(<[In]> Rank As Int32) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function LookupName() As <MarshalAs(UnmanagedType.BStr)> String
  Function NullableVT() As Int32
  Function GetEventInfo(<[In]><MarshalAs(UnmanagedType.BStr)> EventName As String) As <MarshalAs(UnmanagedType.Interface)> INetBox
  Function IsInterface() As Boolean
  Function GetInterface(<[In]> Index As Int32) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function GetNestedType(<[In]><MarshalAs(UnmanagedType.BStr)> TypeName As String) As <MarshalAs(UnmanagedType.Interface)> INetType
  Function EnumVT() As Int32
  Function ValidateDelegate(<[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_UNKNOWN)> ByVal NetTypes() As INetType, <[In]><MarshalAs(UnmanagedType.SafeArray, SafeArraySubType:=VarEnum.VT_I4)> ByVal VTs() As Int32) As Boolean
  Function VBName() As <MarshalAs(UnmanagedType.BStr)> String
  Sub WrapAsNullable(<[In]><MarshalAs(UnmanagedType.Interface)> Box As INetBox)
  Function NetKind() As Int16
  Function IsConvertableFrom(<[In]><MarshalAs(UnmanagedType.Interface)> NetType As INetType) As Boolean
  ''' <summary>
  ''' The operator lookups return INetMember, the same interface Validate returns, so operator and
  ''' member lookups yield objects of one type.
  ''' </summary>
  Function ValidateMonadicOp(<[In]> Opnum As Int32) As <MarshalAs(UnmanagedType.Interface)> INetMember
  Function ValidateDyadicOp(<[In]> Opnum As Int32, <[In]><MarshalAs(UnmanagedType.Interface)> NetType As INetType, <[In]> VT As Int32) As <MarshalAs(UnmanagedType.Interface)> INetMember
  ''' <summary>
  ''' This return carries no MarshalAs attribute, so it uses the runtime's default marshalling for
  ''' an interface type.
  ''' </summary>
  Function GetGenericArgumentType(<[In]> Index As Int32) As INetType
  Function GetGenericArgumentTypeCount() As Int32
End Interface
