' Adapts a single .NET Type to the host's INetType interface so script code can resolve, call and
' convert its members. Construction fixes four things: the wrapped type, a type map of VT codes
' for placeholder types derived from _TypeProxy, the deproxied type with each placeholder replaced
' by Object, and a category VT code. At compile time Validate walks the type and its base
' interfaces to pick a NetMember, falling back to late binding or extension methods. At run time
' InvokeMember unboxes the arguments, calls through reflection, COM or the VB late binder, and
' copies changed ByRef values back. The other members cast boxes, rebuild arrays, pair operators
' and delegates and report names and interfaces, caching nullable and conversion results per
' instance.
Imports System.Reflection
Imports VTABLE = System.IntPtr

Public Class NetType
  Inherits NetDef
  Implements INetType

  ''' <summary>
  ''' Shared source of boxes, permission checks and related NetType instances for the instance
  ''' members below.
  ''' </summary>
  Private factory_ As NetFactory
  Private type_ As Type
  ''' <summary>
  ''' VT codes indexed by placeholder number: a placeholder type with index i stands for the script
  ''' type typemap_(i). Nothing when there are no placeholders, in which case both Deproxy overloads
  ''' hand back their input unchanged.
  ''' </summary>
  Private typemap_ As Integer()
  ''' <summary>
  ''' type_ with every placeholder replaced by Object. It is the same Type object as type_ when
  ''' nothing changed, which is how IsA tells with Is whether placeholders are involved.
  ''' </summary>
  Private deproxiedtype_ As Type
  ''' <summary>
  ''' The constructor puts a category code in the upper 12 bits and leaves the lower 20 at zero;
  ''' SetTypeDesc later replaces only those lower 20 bits.
  ''' </summary>
  Private vt_ As Integer
  Private vbalias_ As String
  Private lookupname_ As String
  Private nullabletype_ As Type
  ''' <summary>
  ''' -1 means not yet computed. InitNullableInfo fills it, together with nullabletype_, on first
  ''' use by NullableType, NullableVT or NetKind.
  ''' </summary>
  Private nullablevt_ As Integer = -1
  Private enumvt_ As Integer
  ''' <summary>
  ''' Per-instance cache for the instance IsConvertableFrom, keyed by the source type.
  ''' </summary>
  Private isconvertablefromdict_ As Dictionary(Of Type, Boolean) = New Dictionary(Of Type, Boolean)

  ''' <summary>
  ''' Codes for the built-in scalar types. In this class the table is read only by the constructor,
  ''' to give an enum the code of its underlying type. Its Object entry holds the value that
  ''' InitNullableInfo tests for.
  ''' </summary>
  Private Shared ReadOnly simpletypes_ As Dictionary(Of Type, Integer) = New Dictionary(Of Type, Integer) From {
    {GetType(Boolean), &H100000},
    {GetType(Byte), &H100003},
    {GetType(SByte), &H100002},
    {GetType(Short), &H100004},
    {GetType(UShort), &H100005},
    {GetType(Integer), &H100008},
    {GetType(UInteger), &H100009},
    {GetType(Long), &H100010},
    {GetType(ULong), &H100011},
    {GetType(Single), &H100020},
    {GetType(Double), &H100040},
    {GetType(Decimal), &H100200},
    {GetType(DateTime), &H100100},
    {GetType(Char), &H4200001},
    {GetType(String), &H200000},
    {GetType(System.Object), &HBB00000}
  }

  ''' <summary>
  ''' Picks the category code by testing in order: enum, other value type, delegate, anything else.
  ''' Enums must be tested before IsValueType because enums are value types too. Deproxy runs once
  ''' here so later lookups can use deproxiedtype_ directly.
  ''' </summary>
  Friend Sub New(factory As NetFactory, type As Type,
                 typemap As Integer(), lookupname As String)
    factory_ = factory
    type_ = type
    typemap_ = typemap
    deproxiedtype_ = NetType.Deproxy(type_, typemap_)
    If type_.IsEnum Then
      vt_ = &H8100000
      enumvt_ = &H100008
      ' Replaces the default with the code for the enum's underlying type. Example: an enum
      ' declared As Long gets &H100010, one declared As Byte gets &H100003.
      simpletypes_.TryGetValue(type_.GetEnumUnderlyingType(), enumvt_)
    ElseIf type_.IsValueType Then
      vt_ = &H8800000
    ElseIf NetType.IsDelegate(type_) Then
      vt_ = &HB000000
    Else
      vt_ = &H9000000
    End If
    lookupname_ = lookupname
  End Sub

  ' For call-backs.
  Public Sub New(factory As NetFactory, type As Type, vt As Integer,
                 vbalias As String)
    factory_ = factory
    type_ = type
    ' No type map is given here, so the type has no placeholders and its deproxied form is itself;
    ' vt comes from the caller instead of being derived from the type.
    deproxiedtype_ = type_
    vt_ = vt
    vbalias_ = vbalias
    lookupname_ = type.AssemblyQualifiedName
  End Sub

  ''' <summary>
  ''' Builds the reflection flags for one lookup. The VbStatic bit picks static or instance members,
  ''' and a static call with an empty name means construction. The low four bits pick the access
  ''' kind: 0 method, 1 get, 2 to 14 some form of assignment. Example: a static Get of "Count"
  ''' yields IgnoreCase, Static, Public, FlattenHierarchy, GetField, GetProperty, InvokeMethod and
  ''' OptionalParamBinding.
  ''' </summary>
  Private Shared Function CalcBindingFlags(ByRef MemberName As String, InvokeKind As Short) As BindingFlags
    ' MemberName is ByRef, so the caller sees Nothing turned into "". Later string work in the
    ' caller, such as MemberName.IndexOf in Validate, relies on this.
    If MemberName Is Nothing Then
      MemberName = ""
    End If
    Dim bf As BindingFlags
    If (InvokeKind And _VbMember.VbStatic) <> 0 Then
      If MemberName = "" Then ' Creator
        bf = BindingFlags.CreateInstance
      Else
        bf = BindingFlags.IgnoreCase Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
      End If
    Else
      bf = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
    End If
    ' Construction skips the access-kind bits because reflection rejects CreateInstance combined
    ' with get, set or invoke flags.
    If (bf And BindingFlags.CreateInstance) = 0 Then
      Select Case InvokeKind And &HF
        Case 0 ' VbMethod
          bf = bf Or BindingFlags.InvokeMethod
        Case 1 ' VbGet
          ' A Get also carries InvokeMethod, so a parameterless method can be read like a
          ' property.
          bf = bf Or BindingFlags.GetField Or BindingFlags.GetProperty Or BindingFlags.InvokeMethod
        Case 2, 3, 4,           ' VbLet, VbSet, VbSetRef
            5, 6, 7,              ' LetNoParanProp, SetNoParamProp, SetRefNoParamProp
            8, 9, 10,             ' VbGetSqBr, VbLetSqBr, VbSetSqBr,
            11, 12, 13,           ' VbGetDfltProp, VbLetDfltProp, VbSetDfltProp,
            14              ' VbGetSet...OtherProp
          bf = bf Or BindingFlags.SetField Or BindingFlags.SetProperty
      End Select
    End If
    ' Added to every result so the binder considers members whose trailing optional parameters are
    ' not supplied.
    Return bf Or BindingFlags.OptionalParamBinding
  End Function

  ''' <summary>
  ''' Finds the member on the deproxied declaring type that matches memberinfo. It pairs the two by
  ''' position in the GetMember results for the same name on both types. If there is no type map, or
  ''' memberinfo is not found in its own type's list, it is returned unchanged.
  ''' </summary>
  Friend Shared Function Deproxy(memberinfo As System.Reflection.MemberInfo, typemap As Integer()) As System.Reflection.MemberInfo
    If Not typemap Is Nothing Then
      Dim ti As Type = memberinfo.DeclaringType
      Dim deprox As Type = NetType.Deproxy(ti, typemap)
      Dim proxymembers As MemberInfo() = ti.GetMember(memberinfo.Name)
      Dim deproxmembers As MemberInfo() = deprox.GetMember(memberinfo.Name)
      For i As Integer = 0 To UBound(proxymembers)
        If proxymembers(i) Is memberinfo Then
          memberinfo = deproxmembers(i)
          Exit For
        End If
      Next
    End If
    Return memberinfo
  End Function

  ''' <summary>
  ''' Rebuilds a type with each placeholder replaced by Object, recursing into array element types
  ''' and generic arguments. Example: an array of List(Of P), where P is a placeholder, becomes an
  ''' array of List(Of Object). When nothing changes, the very same Type object comes back.
  ''' </summary>
  Friend Shared Function Deproxy(type As Type, typemap As Integer()) As Type
    ' With no type map, and for Object itself, the type is returned as given.
    If Not typemap Is Nothing AndAlso Not type Is GetType(Object) Then
      If type.BaseType Is GetType(_TypeProxy) Then Return GetType(Object)
      If type.IsArray Then
        Dim elementtype As Type = type.GetElementType()
        Dim deprox As Type = NetType.Deproxy(elementtype, typemap)
        If deprox Is elementtype Then
          Return type
        Else
          Dim rank As Integer = type.GetArrayRank()
          ' Rank 1 uses the parameterless MakeArrayType, which gives the ordinary vector type;
          ' MakeArrayType(1) would give a distinct multidimensional type of rank one.
          Return If(rank = 1, deprox.MakeArrayType(), deprox.MakeArrayType(rank))
        End If
      ElseIf type.IsGenericType AndAlso Not type.IsGenericTypeDefinition Then
        Dim td As Type = type.GetGenericTypeDefinition()
        Dim ts As Type() = type.GetGenericArguments()
        Dim same As Boolean = True
        For i As Integer = 0 To UBound(ts)
          Dim t As Type = ts(i)
          Dim deprox As Type = NetType.Deproxy(t, typemap)
          If deprox Is t Then Continue For
          ts(i) = deprox
          same = False
        Next
        ' Returning the original object when no argument changed keeps Is comparisons against
        ' type_ meaningful.
        If same Then Return type
        Return td.MakeGenericType(ts)
      End If
    End If
    Return type
  End Function

  ''' <summary>
  ''' Returns the first ITypeInfo pointer an IDispatch object offers. The result is IntPtr.Zero when
  ''' the value is not IDispatch or reports no type information.
  ''' </summary>
  Private Shared Function GetTypeInfo(value As Object) As VTABLE
    Dim disp As IDispatch = TryCast(value, IDispatch)
    If disp Is Nothing Then Return System.IntPtr.Zero
    Dim count As UInteger = 0
    disp.GetTypeInfoCount(count)
    If count < 1 Then Return System.IntPtr.Zero
    Dim ti As VTABLE
    disp.GetTypeInfo(0, 0, ti)
    Return ti
  End Function

  ''' <summary>
  ''' Looks for an op_Implicit or op_Explicit whose return type is exactly toType and whose single
  ''' parameter is exactly fromType. It searches toType's public static methods first, then
  ''' fromType's, with no base-class or interface matching. Example: toType Decimal and fromType
  ''' Integer finds Decimal's own op_Implicit(Integer) in the first loop.
  ''' </summary>
  Friend Shared Function GetConversionFromMethod(toType As Type, fromType As Type) As MethodInfo
    Dim mis As MethodInfo() = toType.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.InvokeMethod)
    For i As Integer = 0 To mis.Length - 1
      Dim mi As MethodInfo = mis(i)
      If mi.IsSpecialName AndAlso mi.ReturnType Is toType Then
        If mi.Name = "op_Implicit" OrElse mi.Name = "op_Explicit" Then
          Dim pis As ParameterInfo() = mi.GetParameters()
          If pis.Length = 1 AndAlso pis(0).ParameterType Is fromType Then Return mi
        End If
      End If
    Next
    mis = fromType.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.InvokeMethod)
    For i As Integer = 0 To mis.Length - 1
      Dim mi As MethodInfo = mis(i)
      If mi.IsSpecialName AndAlso mi.ReturnType Is toType Then
        If mi.Name = "op_Implicit" OrElse mi.Name = "op_Explicit" Then
          Dim pis As ParameterInfo() = mi.GetParameters()
          If pis.Length = 1 AndAlso pis(0).ParameterType Is fromType Then Return mi
        End If
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Looser form of Type.IsAssignableFrom for checking script types. A source of Object is always
  ''' accepted, because its real type is known only at run time.
  ''' </summary>
  Friend Shared Function IsAssignableFrom(target_type As Type, source_type As Type) As Boolean
    If source_type Is GetType(Object) Then
      Return True
    End If
    ' You can't rely on IsAssignableFrom to see a com class and the
    ' class that implements it as being related, so test for that
    ' by calling the base case IsEquivalentTo which WILL return
    ' True for com classes and the classes that implement them.
    If source_type.IsEquivalentTo(target_type) Then
      Return True
    ElseIf target_type.IsAssignableFrom(source_type) Then
      Return True
    ElseIf (Not target_type.IsInterface) Or (Not source_type.IsInterface) Then
      Return False
    Else
      ' Two interfaces count as compatible when any base interface of the target accepts the
      ' source or one of the source's base interfaces. Example: target IList and source
      ' IEnumerable(Of T) match, because IList's base IEnumerable accepts IEnumerable(Of T).
      Dim source_ifaces As Type() = source_type.GetInterfaces()
      Dim targ_ifaces As Type() = target_type.GetInterfaces()
      For Each targ_iface As Type In targ_ifaces
        If targ_iface.IsAssignableFrom(source_type) Then
          Return True
        Else
          For Each source_iface As Type In source_ifaces
            If targ_iface.IsAssignableFrom(source_iface) Then
              Return True
            End If
          Next
        End If
      Next
      Return False
    End If
  End Function

  Friend Shared Function IsCoClass(type As Type) As Boolean
    Dim attr As Object() = type.GetCustomAttributes(GetType(System.Runtime.InteropServices.CoClassAttribute), False)
    Return Not attr Is Nothing AndAlso attr.Length > 0
  End Function

  ''' <summary>
  ''' True when the type carries ComEventInterfaceAttribute. Such interfaces are skipped when base
  ''' interfaces are queued for member searches and in the coclass test of IsA.
  ''' </summary>
  Friend Shared Function IsComEventInterface(type As Type) As Boolean
    Dim attr As Object() = type.GetCustomAttributes(GetType(System.Runtime.InteropServices.ComEventInterfaceAttribute), False)
    Return Not attr Is Nothing And attr.Length > 0
  End Function

  Friend Shared Function IsConvertableFrom(toType As Type, fromType As Type) As Boolean
    Return NetType.GetConversionFromMethod(toType, fromType) IsNot Nothing
  End Function

  Friend Shared Function IsDelegate(type As Type) As Boolean
    Return (GetType(System.Delegate)).IsAssignableFrom(type) OrElse (GetType(System.MulticastDelegate)).IsAssignableFrom(type)
  End Function

  Friend Shared Function IsNullableType(type As Type) As Boolean
    Return Not Nullable.GetUnderlyingType(type) Is Nothing
  End Function

  ''' <summary>
  ''' Only methods and constructors are examined; any other member kind, or a member with no
  ''' parameters, gives False. The last parameter is the one checked, since a ParamArray must come
  ''' last.
  ''' </summary>
  Friend Shared Function IsParamArray(mi As MemberInfo) As Boolean
    Dim pis As ParameterInfo() = Nothing
    Select Case mi.MemberType
      Case System.Reflection.MemberTypes.Constructor
        pis = (CType(mi, ConstructorInfo)).GetParameters()
      Case System.Reflection.MemberTypes.Method
        pis = (CType(mi, MethodInfo)).GetParameters()
    End Select
    Return pis IsNot Nothing AndAlso pis.Length > 0 AndAlso IsParamArray(pis(UBound(pis)))
  End Function

  Friend Shared Function IsParamArray(pi As ParameterInfo) As Boolean
    Dim attrs As Object() = pi.GetCustomAttributes(GetType(System.ParamArrayAttribute), False)
    Return Not attrs Is Nothing And attrs.Length > 0
  End Function

  ''' <summary>
  ''' Compares element by element. Nothing on either side gives False, so two NetTypes that both
  ''' lack type maps never match here.
  ''' </summary>
  Private Function IsSameTypeMap(typemap As Integer()) As Boolean
    If typemap Is Nothing OrElse typemap_ Is Nothing OrElse typemap.Length <> typemap_.Length Then
      Return False
    End If
    For i As Integer = 0 To UBound(typemap)
      If typemap(i) <> typemap_(i) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' Non-COM objects come back untouched. A COM object is rewrapped as the given type with
  ''' Marshal.CreateWrapperOfType, so reflection can invoke that type's members on it. If the rewrap
  ''' throws, the error is dropped and the original object is returned.
  ''' </summary>
  Friend Shared Function TryComCast(obj As Object, type As Type) As Object
    If obj Is Nothing Then Return Nothing
    Try
      If Not obj.[GetType]().IsCOMObject Then
        Return obj
      End If
      obj = System.Runtime.InteropServices.Marshal.CreateWrapperOfType(obj, type)
    Catch
    End Try
    Return obj
  End Function

  ' Return name with any proxy types converted back to FendaLin types.
  Private Function DeproxyName(name As String) As String
    ' Works only on the direct generic arguments of type_. The first occurrence of each
    ' placeholder argument's assembly-qualified name is replaced with a "$FendaLin(name=vt)"
    ' marker built from the script type's VT name and code. A type without a type map or without
    ' placeholder arguments keeps its name.
    If Not typemap_ Is Nothing Then
      Dim oldvals As Type() = type_.GetGenericArguments()
      For Each oldval As Type In oldvals
        Dim elem As Type = If(oldval.IsArray, oldval.GetElementType(), oldval)
        If elem.BaseType Is GetType(_TypeProxy) Then
          ' A proxy type's name carries its typemap index after the first ten characters. An
          ' array argument keeps its array part ("[]") after the marker.
          Dim oid As Integer = CInt(elem.Name.Substring(10))
          Dim vt As Integer = typemap_(oid)
          Dim vtname As String = factory_.GetComCallback().GetVTName(vt)
          Dim newval As String = "$FendaLin(" & vtname & "=" & vt & ")" & oldval.Name.Substring(elem.Name.Length)
          Dim oldvalname As String = oldval.AssemblyQualifiedName
          name = Replace(name, oldvalname, newval, 1, 1)
        End If
      Next
    End If
    Return name
  End Function

  ''' <summary>
  ''' Computes nullabletype_ and nullablevt_ once, using -1 as the not-done marker. A reference
  ''' type's code is its own VT, except that the Object code &amp;HBB00000 maps to 0. A value type
  ''' gets 0 unless it is Nullable(Of T), in which case nullabletype_ is T and the code is the VT of
  ''' T's NetType. Example: Nullable(Of Double) gives nullabletype_ Double.
  ''' </summary>
  Private Sub InitNullableInfo()
    If nullablevt_ = -1 Then
      If Not type_.IsValueType Then
        nullablevt_ = If(vt_ = &HBB00000, 0, vt_)
      Else
        nullabletype_ = Nullable.GetUnderlyingType(type_)
        If nullabletype_ Is Nothing Then
          nullablevt_ = 0
        Else
          Dim nt As NetType = factory_.FindOrCreateNetType(nullabletype_, Nothing)
          nullablevt_ = nt.VT()
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Picks the CLR type to search with for one argument whose script code is vt. That is the
  ''' wrapped type for this type's own code, _Delegate for &amp;H5F00001, and a placeholder when
  ''' this NetType is Object and vt is in the caller's type map; otherwise deproxiedtype_. Example:
  ''' for Object with typemap {A, B} and vt = B, the loop returns _TypeProxy.GetProxyType(1).
  ''' </summary>
  Friend Function MapType(vt As Integer, typemap As Integer()) As Type
    If vt = vt_ Then Return type_
    If vt = &H5F00001 Then Return GetType(_Delegate)
    If vt <> 0 AndAlso (Not typemap Is Nothing) AndAlso type_ Is GetType(Object) Then
      For oid As Integer = 0 To UBound(typemap)
        If vt = typemap(oid) Then Return _TypeProxy.GetProxyType(oid)
      Next
    End If
    Return deproxiedtype_
  End Function

  ''' <summary>
  ''' Underlying T when the type is Nullable(Of T), else Nothing; reading it triggers the one-time
  ''' computation.
  ''' </summary>
  Private ReadOnly Property NullableType As Type
    Get
      InitNullableInfo()
      Return nullabletype_
    End Get
  End Property

  ' INetType implementation

  Public Function Name() As String Implements INetType.Name
    ' A generic definition has no arguments to deproxy. A closed generic's FullName embeds each
    ' argument's assembly-qualified name, which is the text DeproxyName searches for.
    If type_.IsGenericTypeDefinition Then
      Return type_.FullName
    Else
      Return DeproxyName(type_.FullName)
    End If
  End Function

  Public Function VT() As Integer Implements INetType.VT
    Return vt_
  End Function

  ''' <summary>
  ''' Keeps the category in the top 12 bits and takes the lower 20 bits from TypeDesc. Example: vt_
  ''' &amp;H9000000 with TypeDesc &amp;H123 becomes &amp;H9000123; any higher bits of TypeDesc are
  ''' dropped.
  ''' </summary>
  Public Sub SetTypeDesc(TypeDesc As Integer) Implements INetType.SetTypeDesc
    vt_ = (vt_ And &HFFF00000) Or (TypeDesc And &HFFFFF)
  End Sub

  ''' <summary>
  ''' An abstract type, which includes every interface, is still creatable when NetContext finds a
  ''' coclass implementation for it.
  ''' </summary>
  Public Function Createable() As Boolean Implements INetType.Createable
    Return (Not type_.IsAbstract OrElse NetContext.GetCoClassImplementation(type_) IsNot Nothing)
  End Function

  Public Function vbAlias() As String Implements INetType.vbAlias
    Return vbalias_
  End Function

  ''' <summary>
  ''' Run-time entry point. It unboxes Args into a plain array, invokes through InvokeMember_, then
  ''' writes changed ByRef values back into Args. Hint is ByRef so the route that succeeded can be
  ''' passed back on the next call to skip lookups that failed. Errors are not thrown but returned
  ''' through Ex.
  ''' </summary>
  Public Function InvokeMember(Box As INetBox, Context As INetContext,
                               MemberName As String, InvokeKind As Short,
                               ByRef Args As INetBox(), Names As String(),
                               ByRef Hint As Integer,
                               ByRef Ex As INetBox) As INetBox Implements INetType.InvokeMember
    ' If dynamic method call...
    If ((InvokeKind And _VbMember.NetDynamic) <> 0) AndAlso
      TypeOf Box.GetValueRaw() Is System.Dynamic.IDynamicMetaObjectProvider Then
      ' Dynamic calls apply only to targets implementing IDynamicMetaObjectProvider, and only when
      ' the factory allows the member. The &H80 bit added next tells InvokeMember_ this is not a
      ' plain dynamic property get.
      If Not factory_.IsDynamicAllowed(type_, MemberName) Then
        Throw New Exception("Dynamic method call not allowed.")
      End If
      ' Convert Get/Let/Set bits into _VbMember enum.
      InvokeKind = InvokeKind Or &H80 Or _VbMember.VbDynamic
    End If
    ' InvokeMember_ may replace elements of this array, for ByRef results or the extension-method
    ' close-up, and CopyBack pushes those into Args.
    Dim values() As Object = NetBox.Values(Args)
    Dim target As Object = If(Box Is Nothing, Nothing, Box.GetValueRaw())
    Dim ret As Object = Nothing
    Try
      ret = InvokeMember_(target, CType(Context, NetContext), MemberName,
                          InvokeKind, values, Names, Hint)
      ' You can't be sure the array didn't change, so make sure - the CopyBack
      ' method tests for this, copyback happens only if the O.A. changed.
      If Not Box Is Nothing Then DirectCast(Box, NetBox).FixIndexedArray()
      ' Runs only when the call succeeded; after an exception Args keep their old values.
      factory_.CopyBack(Args, values, -1, False)
    Catch e As Exception
      Ex = factory_.CreateBox(e)
    End Try
    ' ret is still Nothing when an exception was caught, so the caller has to check Ex rather than
    ' the result.
    Return factory_.CreateBox(ret)
  End Function

  ''' <summary>
  ''' Performs the call by one of three routes. Compound assignment is split into get, operate and
  ''' let. Dynamic calls go through CallByName. All other calls use reflection over the type and,
  ''' for interfaces and COM objects, its base interfaces, then fall back to indexing or calling the
  ''' default member of a fetched value, and then to extension methods.
  ''' </summary>
  Private Function InvokeMember_(Target As Object, Context As NetContext, MemberName As String, InvokeKind As Short, ByRef values As Object(), Names As String(), ByRef Hint As Integer) As Object
    Dim vb_dynamic As Boolean = (InvokeKind And _VbMember.VbDynamic) <> 0
    Dim dynamic_prop_get As Boolean = vb_dynamic AndAlso ((InvokeKind And &H80) = 0)
    ' Compound assignments, meaning any kind above VbLet, run as three steps. First a Get with
    ' every argument after values(0). Then Util.SetOp_ combines the result with values(0). Finally
    ' the result is stored back with a Let (kind 2) that takes the indices, then the combined value,
    ' as every Let does. Example: values {rhs, i} gives opvals {i} and the Let gets {i, result}.
    If (Not dynamic_prop_get) AndAlso ((InvokeKind And &HF) > _VbMember.VbLet) Then
      Dim getkind As Short = (InvokeKind And &HFFF0) Or _VbMember.VbGet
      Dim opvals(-1) As Object
      If values.Length > 1 Then
        ReDim opvals(UBound(values) - 1)
        For i As Integer = 0 To UBound(opvals)
          opvals(i) = values(i + 1)
        Next
      End If
      ' The inner Get uses its own hint, so the Hint reported to the caller comes from the final
      ' Let.
      Dim gethint As Integer = 0
      Dim opret As Object = InvokeMember_(Target, Context, MemberName, getkind, opvals, Names, gethint)
      Util.SetOp_(InvokeKind And 15, opret, values(0))
      Return InvokeMember_(Target, Context, MemberName, (InvokeKind And &HFFF0) Or _VbMember.VbLet, opvals.Concat({opret}).ToArray(), Names, Hint)
    End If
    Dim exception As Exception = Nothing
    Dim returnval As Object = Nothing
    If vb_dynamic Then
      Try
        ' Convert _VbMember enum value to CallType enum value.
        Dim ct As CallType = InvokeKind And &HF
        ' For a plain dynamic property get the low bits are cast straight to CallType. Otherwise
        ' only method, get and let kinds are accepted, and let maps to CallType.Set.
        If Not dynamic_prop_get Then
          Select Case (InvokeKind And &HF)
            Case _VbMember.VbMethod
              ct = CallType.Method
            Case _VbMember.VbGet
              ct = CallType.Get
            Case _VbMember.VbLet
              ct = CallType.Set
            Case Else
              Throw New Exception("Internal error, invalid InvokeKind")
          End Select
        End If
        ' CallByName is the Visual Basic late binder, so binding for dynamic objects follows the
        ' VB runtime rather than _Binder.
        If values Is Nothing Then
          returnval = CallByName(Target, MemberName, ct)
        Else
          returnval = CallByName(Target, MemberName, ct, values)
        End If
      Catch e As Exception
        exception = e
      End Try
    Else
      Dim type As Type = deproxiedtype_
      Dim bf As BindingFlags = CalcBindingFlags(MemberName, InvokeKind)
      ' Constructing an interface or abstract type is redirected to its coclass implementation
      ' when one exists.
      If (bf And BindingFlags.CreateInstance) <> 0 Then
        Dim coclasstype As Type = NetContext.GetCoClassImplementation(type)
        If Not coclasstype Is Nothing Then
          type = coclasstype
        End If
      End If
      ' Instance calls need a target; Nothing fails here before any lookup.
      If (InvokeKind And _VbMember.VbStatic) = 0 AndAlso Target Is Nothing Then
        Throw New NullReferenceException()
      End If
      ' A constant access is accepted only on an enum or on a type with a public field of exactly
      ' that name.
      If (InvokeKind And _VbMember.VbConst) <> 0 AndAlso
        Not type.IsEnum AndAlso Not type.GetField(MemberName) IsNot Nothing Then
        Throw New Exception("Not a constant type.")
      End If
      Dim array_ As Array = Nothing
      ' An empty member name on an array target means indexing the array itself, which is handled
      ' after the search.
      If MemberName = "" Then
        array_ = TryCast(Target, Array)
      End If
      Dim pms As ParameterModifier() = Nothing
      ' Every argument is marked as passed by reference, so the binder can write ByRef results
      ' back into values.
      If values IsNot Nothing AndAlso values.Length > 0 Then
        Dim pm As New ParameterModifier(values.Length)
        For i As Integer = 0 To values.Length - 1
          pm(i) = True
        Next
        pms = New ParameterModifier() {pm}
      End If
      Dim nobind As Boolean = False
      Dim mmexception As Exception = Nothing
      If Hint = Int32.MaxValue Then
        ' Hint from caller says: use extension method.
        nobind = True
      ElseIf array_ Is Nothing Then
        ' Hint records the route that succeeded. Each type taken from the queue gets select_ = 2,
        ' 4, 6 and so on; a direct call stores select_ - 1 and a fetch-then-apply call stores
        ' select_. Example: a call that binds directly on the second type searched sets Hint 3.
        ' The next call skips the first type (3 + 1 is not 2), tries the second, and stops there
        ' either way.
        Dim select_ As Integer = 0
        Dim isinterface As Boolean = type.IsInterface
        ' The queue gives a breadth-first walk: the type first, then its visible non-event base
        ' interfaces level by level, then Object when the start was an interface.
        Dim typestack As System.Collections.Queue = New System.Collections.Queue()
        typestack.Enqueue(type)
        While typestack.Count > 0
          select_ += 2
          type = CType(typestack.Dequeue(), Type)
          ' Permission is checked for each searched type, but only when there is an instance
          ' target.
          If Target IsNot Nothing AndAlso Not factory_.IsDynamicAllowed(type, MemberName) Then
            Throw New Exception("Dynamic method call not allowed.")
          End If
          Dim binder As _Binder = New _Binder(factory_, type, typemap_)
          array_ = Nothing
          nobind = False
          If Hint > 0 AndAlso Hint + 1 <> select_ Then
            nobind = True
          Else
            ' Not-found errors go to mmexception and let the search go on: missing method,
            ' argument mismatch, COM code &H80020006, and target errors on imported types. Any
            ' other failure is kept in exception and ends the search for this type.
            Try
              ' The boxed value is passed as the target, so a member that mutates the struct
              ' changes this box rather than a temporary copy.
              If type.IsValueType AndAlso Not Target Is Nothing Then
                Dim valuebox As ValueType = CType(Target, ValueType)
                returnval = type.InvokeMember(MemberName, bf, binder, valuebox, values, pms, Nothing, Names)
                exception = Nothing
                mmexception = Nothing
                Target = valuebox
              Else
                ' The following will insure that we are invoking on a type
                ' compatible to the one we are calling on.
                Target = TryComCast(Target, type)
                returnval = type.InvokeMember(MemberName, bf, binder, Target, values, pms, Nothing, Names)
                exception = Nothing
                mmexception = Nothing
              End If
            Catch mm As MissingMethodException
              mmexception = mm
              nobind = True
            Catch com As System.Runtime.InteropServices.COMException
              If com.ErrorCode = &H80020006 Then
                mmexception = com
                nobind = True
              Else
                exception = com
              End If
            Catch tie As System.Reflection.TargetInvocationException
              ' An error raised inside the invoked member is unwrapped, so the caller sees the
              ' original exception.
              If Not tie.InnerException Is Nothing Then
                exception = tie.InnerException
              ElseIf exception Is Nothing AndAlso type.IsImport Then
                mmexception = tie
                nobind = True
              Else
                exception = tie
              End If
            Catch te As System.Reflection.TargetException
              If type.IsImport Then
                mmexception = te
                nobind = True
              Else
                exception = te
              End If
            Catch ae As ArgumentException
              mmexception = ae
              nobind = True
            Catch generic As Exception
              exception = generic
            End Try
            If Not nobind Then
              ' An odd Hint marks a direct call on this type.
              Hint = select_ - 1
            End If
          End If
          If nobind Then
            ' When the name did not bind with the arguments, the member is read without arguments
            ' and the arguments are applied to the result. An array result is indexed; anything
            ' else has its default member called. Example: obj.Items(3), with Items a
            ' parameterless property returning an array, leaves array_ set so index 3 is applied
            ' below.
            If Hint = 0 OrElse Hint = select_ Then
              If Not values Is Nothing AndAlso values.Length > 0 Then
                nobind = False
                Dim getflags As BindingFlags = BindingFlags.IgnoreCase Or
                        BindingFlags.Instance Or BindingFlags.Public Or
                        BindingFlags.FlattenHierarchy Or BindingFlags.InvokeMethod Or
                        BindingFlags.GetField Or BindingFlags.GetProperty Or
                                                                 BindingFlags.OptionalParamBinding
                Try
                  Target = TryComCast(Target, type)
                  Dim fetched As Object = type.InvokeMember(MemberName, getflags, binder, Target, Nothing, Nothing, Nothing, Nothing)
                  Try
                    array_ = TryCast(fetched, Array)
                    If array_ Is Nothing Then
                      Dim nexttype As Type = fetched.[GetType]()
                      Dim nextbinder As _Binder = New _Binder(factory_, nexttype, typemap_)
                      ' An empty name makes reflection call the fetched object's default member.
                      returnval = nexttype.InvokeMember("", bf, nextbinder, fetched, values, pms, Nothing, Names)
                      exception = Nothing
                      mmexception = Nothing
                    End If
                  Catch tie As System.Reflection.TargetInvocationException
                    If Not tie.InnerException Is Nothing Then
                      exception = tie.InnerException
                    ElseIf Not exception Is Nothing Then
                      exception = tie
                    End If
                  Catch generic As Exception
                    ' The earlier not-found error is kept where there is one.
                    exception = If(mmexception, generic)
                  End Try
                Catch mm As MissingMethodException
                  exception = mm
                  mmexception = mm
                  nobind = True
                Catch ice As System.Runtime.InteropServices.COMException
                  If ice.ErrorCode = &H80020006 Then
                    exception = ice
                    mmexception = ice
                    nobind = True
                  Else
                    exception = mmexception
                  End If
                Catch tie As System.Reflection.TargetInvocationException
                  If tie.InnerException Is Nothing AndAlso type.IsImport Then
                    exception = tie
                    mmexception = tie
                    nobind = True
                  Else
                    exception = tie
                  End If
                Catch te As System.Reflection.TargetException
                  If type.IsImport Then
                    exception = te
                    mmexception = te
                    nobind = True
                  Else
                    exception = te
                  End If
                Catch generic As Exception
                  exception = If(mmexception, generic)
                End Try
                If Not nobind Then
                  ' An even Hint marks the fetch-then-apply route on this type.
                  Hint = select_
                End If
              End If
            End If
          End If
          ' The loop stops at the first success, or once it reaches the type that a previous Hint
          ' pointed to.
          If (Not nobind) OrElse (Hint > 0 AndAlso select_ >= Hint) Then
            Exit While
          End If
          ' Base interfaces are queued only for interfaces and COM objects; for a class, the
          ' single reflection call already covers inherited public members.
          If type.IsInterface OrElse type.IsCOMObject Then
            For Each iface As Type In type.GetInterfaces()
              If iface.IsVisible AndAlso
                  Not IsComEventInterface(iface) Then
                typestack.Enqueue(iface)
              End If
            Next
          End If
          If isinterface AndAlso typestack.Count = 0 Then
            ' Search System.Object too, just like .NET classes.
            isinterface = False
            typestack.Enqueue(GetType(Object))
          End If
        End While
      End If ' array_ Is Nothing.
      ' For a Let, the last value is the element and the others are indices; otherwise all values
      ' are indices. Example: values {2, 5, 7} on a Let stores 7 at (2, 5), while on a Get they
      ' read element (2, 5, 7).
      If array_ IsNot Nothing Then
        Dim sets As Boolean = ((InvokeKind And 15) = _VbMember.VbLet)
        ' With no indices, a pending not-found error is reported, or ArgumentException if there is
        ' none.
        If values Is Nothing OrElse (sets AndAlso values.Length = 1) Then
          exception = mmexception
          If exception Is Nothing Then
            Throw New ArgumentException()
          End If
        Else
          Dim upper As Integer = UBound(values)
          If sets Then upper -= 1
          Dim indices(upper) As Integer
          For i As Integer = 0 To indices.Length - 1
            indices(i) = CInt(values(i))
          Next
          If sets Then
            Dim value As Object = values(UBound(values))
            ' like PropertyInfo::SetValue:
            If Not value Is Nothing Then
              Dim elementtype As Type = array_.[GetType]().GetElementType()
              ' Only primitive element types are converted, so a Double stored into an Integer
              ' array goes through Convert.ChangeType; other element types must already fit.
              If elementtype.IsPrimitive Then
                value = Convert.ChangeType(value, elementtype)
              End If
            End If
            array_.SetValue(value, indices)
          Else
            returnval = array_.GetValue(indices)
          End If
        End If
      ElseIf nobind AndAlso Not Context Is Nothing AndAlso
        (Hint = 0 OrElse Hint = Int32.MaxValue) AndAlso
        (InvokeKind And (_VbMember.VbStatic Or _VbMember.NetDynamic)) = 0 Then
        ' Extension methods are tried only for instance, non-dynamic calls with a context, and
        ' only when Hint has not pinned a reflection route. The argument types come from the
        ' run-time values, with Object used for Nothing.
        Dim types(-1) As Type
        If Not values Is Nothing Then
          ReDim types(values.Length - 1)
          For i As Integer = 0 To values.Length - 1
            If values(i) Is Nothing Then
              types(i) = GetType(Object)
            Else
              types(i) = values(i).[GetType]()
            End If
          Next
        End If
        type = type_
        Dim obj As Object = Target
        ' For a target typed as System.Array, the real array type is used, so extensions on
        ' specific array types can match.
        If type Is GetType(Array) AndAlso Not obj Is Nothing Then type = obj.[GetType]()
        Dim mi As MethodInfo =
           Context.GetExtensionMethod(type, MemberName, types, 0)
        If Not mi Is Nothing Then
          Hint = Int32.MaxValue
          nobind = False
          Dim count As Integer = If(values Is Nothing, 0, values.Length)
          ' The extended object goes first; the rest take the supplied values in order, then
          ' parameter default values. Example: a method (this, a, Optional b) called with one
          ' value gets {obj, value, default of b}.
          Dim args(UBound(mi.GetParameters())) As Object
          args(0) = obj
          For i As Integer = 1 To UBound(args)
            args(i) = If(i <= count,
                         values(i - 1), mi.GetParameters()(i).DefaultValue)
          Next
          Dim bmflags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty
          Dim extendedtype As Type = mi.GetParameters()(0).ParameterType
          Dim binder As Binder = New _Binder(factory_, extendedtype, typemap_)
          Try
            ' Invoked statically, with a binder built for the extended parameter type.
            returnval = mi.Invoke(Nothing, bmflags, binder, args, Nothing)
            exception = Nothing
          Catch mm As MissingMethodException
            nobind = True
          Catch e As Exception
            exception = e
          End Try
          ' For param arrays calling through GetExProc, the command UI
          ' doesn't expand the param array, and the callee just assumes
          ' that the paramarray is in a specific position in the list
          ' (the position after the last formal parameter). If the method
          ' has a parameter array, then this position won't exist in the list.
          ' So we close up the list here.
          For i As Integer = 1 To count
            values(i - 1) = args(i)
          Next
        End If
      End If
      ' A failed search that recorded no specific error is reported as a missing member of type_.
      If nobind AndAlso (exception Is Nothing) Then
        Throw New MissingMethodException(type_.Name, MemberName)
      End If
    End If
    If Not exception Is Nothing Then ' Can't pass ByRefs.
      Throw exception
    End If
    Return returnval
  End Function

  Public Function Keywords() As String Implements INetType.Keywords
    Return ""
  End Function

  ''' <summary>
  ''' Tests a member against the parameter rule in InvokeKind bits &amp;H7000. 0 accepts anything;
  ''' &amp;H4000 needs no counted parameters; &amp;H5000 and &amp;H7000 need at least one;
  ''' &amp;H6000 needs a first counted parameter that is neither optional nor a lone ParamArray;
  ''' other values reject. Properties use the getter's parameters, else the setter's, which include
  ''' the value. Extension methods skip the first parameter.
  ''' </summary>
  Friend Shared Function Invokable(mi As MemberInfo, InvokeKind As Short, extension As Boolean) As Boolean
    If mi Is Nothing Then
      Return False
    End If
    Dim pis As ParameterInfo() = Nothing
    If (InvokeKind And &H7000) = 0 Then ' Doesn't have to have optional or parameters.
      Return True
    End If
    Select Case mi.MemberType
      Case System.Reflection.MemberTypes.Constructor
        pis = (CType(mi, ConstructorInfo)).GetParameters()
      Case System.Reflection.MemberTypes.Method
        pis = (CType(mi, MethodInfo)).GetParameters()
      Case System.Reflection.MemberTypes.Property
        Dim pi As PropertyInfo = CType(mi, PropertyInfo)
        Dim accessor As MethodInfo = pi.GetGetMethod()
        If accessor Is Nothing Then
          accessor = pi.GetSetMethod()
        End If
        If accessor IsNot Nothing Then
          pis = accessor.GetParameters()
        End If
    End Select
    Select Case CShort(InvokeKind And &H7000)
      Case &H4000 ' Must not have any parameters.
        Return Not HasParams(mi, pis, extension)
      Case &H5000 ' Must have parameters.
        Return HasParams(mi, pis, extension)
      Case &H6000
        Return RequiresParams(mi, pis, extension)
      Case &H7000
        Return HasParams(mi, pis, extension)
    End Select
    Return False
  End Function

  ''' <summary>
  ''' Example: an extension method (this As String) has one parameter but none that count.
  ''' </summary>
  Friend Shared Function HasParams(mi As MemberInfo, pis As ParameterInfo(), extension As Boolean) As Boolean
    Return pis IsNot Nothing AndAlso pis.Length > (If([extension], 1, 0))
  End Function

  ''' <summary>
  ''' Example: Sub F(ParamArray xs()) gives False because its only parameter is a ParamArray, and
  ''' Sub G(x, Optional y) gives True. IsParamArray always reports False for properties.
  ''' </summary>
  Friend Shared Function RequiresParams(mi As MemberInfo, pis As ParameterInfo(), extension As Boolean) As Boolean
    Dim first As Integer = If([extension], 1, 0)
    If pis Is Nothing OrElse pis.Length <= first Then
      Return False
    End If
    If first = pis.Length - 1 AndAlso IsParamArray(mi) Then
      Return False
    End If
    Return Not pis(first).IsOptional
  End Function

  ''' <summary>
  ''' Compile-time member resolution. It returns a NetMember for the call, or sets LateBound and
  ''' returns Nothing when the type cannot be bound early. Parameterless property and field access
  ''' takes a fast path. Everything else maps argument NetTypes to CLR types, splits off generic
  ''' arguments and the assigned value, searches with the private Validate, and finally tries
  ''' extension methods.
  ''' </summary>
  Public Function Validate(Context As INetContext, MemberName As String,
                           InvokeKind As Short, NetTypes As INetType(), VTs As Integer(),
                           Names As String(), GenericCount As Integer,
                           ByRef LateBound As Boolean) As INetMember Implements INetType.Validate
    '
    ' This function will not return Nothing if LateBound is set true.
    ' I.e. LateBound wins every time.
    '
    If Not Names Is Nothing AndAlso Names.Length > 0 Then
      Throw New Exception("Named parameters are not supported.")
    End If
    If Context Is Nothing Then
      LateBound = True
      Return Nothing
    End If
    ' Types that do their own dynamic binding are always late bound.
    If GetType(System.Dynamic.IDynamicMetaObjectProvider).IsAssignableFrom(type_) Then
      LateBound = True
      Return Nothing
    End If
    LateBound = False
    Dim netmember As NetMember = Nothing
    Dim bf As BindingFlags = CalcBindingFlags(MemberName, InvokeKind)
    Dim lateboundallowed As Boolean = False
    ' Selectors &H5000 to &H7000 demand parameters, so they never take the fast property and field
    ' path.
    Select Case CShort(InvokeKind And &H7000)
      Case &H5000, &H6000, &H7000
        lateboundallowed = True
    End Select
    If GenericCount = 0 AndAlso (Not lateboundallowed) AndAlso
        (bf And (BindingFlags.GetProperty Or BindingFlags.SetProperty)) <> 0 AndAlso
        NetTypes Is Nothing Then
      Dim pi As System.Reflection.PropertyInfo = Nothing
      Try
        ' Without FlattenHierarchy, a static lookup ignores static properties of base classes. An
        ' indexed property, or one whose accessor differs from the call in being static, leaves
        ' netmember unset. Lookup errors such as several matching properties are swallowed, and
        ' the field lookup follows.
        pi = type_.GetProperty(MemberName, bf And (Not BindingFlags.FlattenHierarchy))
        If Not pi Is Nothing AndAlso pi.GetIndexParameters().Length = 0 Then
          Dim mi As MethodInfo = pi.GetGetMethod()
          If mi Is Nothing Then mi = pi.GetSetMethod()
          If Not mi Is Nothing Then
            If mi.IsStatic = ((bf And BindingFlags.Static) <> 0) Then
              netmember = New NetMember(factory_, type_, typemap_, pi)
            End If
          End If
        End If
      Catch
      End Try
      ' Fields are tried only when no property of that name was found; a found but indexed
      ' property goes to the general search instead.
      If pi Is Nothing Then
        Dim fi As System.Reflection.FieldInfo = type_.GetField(MemberName, bf)
        If Not fi Is Nothing Then
          netmember = New NetMember(factory_, type_, typemap_, fi)
        End If
      End If
    End If
    If netmember Is Nothing Then
      Dim type As Type = type_
      Dim types As Type() = New Type() {}
      ' VTs is read in step with NetTypes, and each NetType maps its own code through MapType
      ' using this type's type map.
      If Not NetTypes Is Nothing Then
        ReDim types(UBound(NetTypes))
        For i As Integer = 0 To UBound(NetTypes)
          If (Not NetTypes(i) Is Nothing) Then
            types(i) = CType(NetTypes(i), NetType).MapType(VTs(i), typemap_)
          Else
            ' An entry with no NetType is an unknown argument type, looked up as Object.
            types(i) = GetType(Object)
          End If
        Next
      End If
      Dim generictypes As Type() = Nothing
      Dim pos = MemberName.IndexOf("`"c) ' Backquote
      If pos <> -1 Then ' Name has explicit generic parameters.
        ' Given: "foo`3", find the generic method in this type and
        ' get the generic argument types from there.
        Dim ar As MemberInfo() = GetMember(type_, MemberName,
                                           (InvokeKind And _VbMember.VbStatic) <> 0)
        ' The name loses its backquote suffix. The first candidate's generic arguments, which
        ' GetMember filled with borrowed parameters, become generictypes and fix GenericCount;
        ' with no candidate the name is searched unchanged.
        If ar.Length > 0 Then
          MemberName = MemberName.Substring(0, pos)
          generictypes = CType(ar(0), System.Reflection.MethodInfo).GetGenericArguments()
          GenericCount = generictypes.Length
        End If
      ElseIf GenericCount > 0 Then
        ' X!y(Of Integer, Boolean) is translated to:
        ' types(Integer, Boolean, y) and GenericCount = 2.
        ReDim generictypes(GenericCount - 1)
        Dim j = types.Length - GenericCount
        For i As Integer = 0 To GenericCount - 1
          generictypes(i) = types(j)
          j += 1
        Next
        ' Example: types {String, Integer, Boolean} with GenericCount 2 becomes generictypes
        ' {Integer, Boolean} and types {String}.
        ReDim Preserve types(UBound(types) - GenericCount)
      End If
      ' Constructors are public instance members, so those flags are added. Interfaces and
      ' abstract types go to their coclass implementation, as in InvokeMember_.
      If (bf And BindingFlags.CreateInstance) <> 0 Then
        bf = bf Or BindingFlags.Public Or BindingFlags.Instance
        Dim coclasstype As Type = NetContext.GetCoClassImplementation(type)
        If Not coclasstype Is Nothing Then
          type = coclasstype
        End If
      End If
      If (bf And (BindingFlags.SetField Or BindingFlags.SetProperty)) <> 0 Then
        ' For assignments the last type is the value being stored, which is not part of the
        ' member's signature. Example: obj.Item(i) = s with types {Integer, String} is searched
        ' with {Integer}.
        ReDim Preserve types(UBound(types) - 1)
      End If
      netmember = Validate(type, MemberName, bf, types, generictypes,
                           Names, InvokeKind, LateBound)
      ' Extension methods are the last resort for instance, non-dynamic calls and are looked up
      ' against the deproxied type.
      If netmember Is Nothing AndAlso Not Context Is Nothing AndAlso
        (InvokeKind And _VbMember.VbStatic) = 0 AndAlso
        (InvokeKind And _VbMember.NetDynamic) = 0 Then
        Dim mi As MethodInfo =
           CType(Context, NetContext).GetExtensionMethod(
             deproxiedtype_, MemberName, types, InvokeKind)
        If Not mi Is Nothing Then
          LateBound = False
          Return New NetMember(factory_, mi.DeclaringType, typemap_, mi, True)
        End If
      End If
    End If
    If LateBound Then
      Return Nothing
    End If
    Return netmember
  End Function

  ''' <summary>
  ''' Breadth-first search of t, then (for interfaces) its visible non-event base interfaces, and
  ''' finally Object. Each type is tried for fields and properties, then constructors, default
  ''' members or the no-parameter hop, stopping at the first match. A type whose candidates all fail
  ''' ends the search. Starting at Object means late binding.
  ''' </summary>
  Private Function Validate(t As Type, MemberName As String,
    bf As BindingFlags, ts As Type(), genericts As Type(), Names As String(),
    InvokeKind As Short, ByRef LateBound As Boolean) As NetMember
    LateBound = t Is GetType(Object)
    If LateBound Then Return Nothing
    Dim isinterface As Boolean = t.IsInterface
    Dim typestack As System.Collections.Queue = New System.Collections.Queue()
    typestack.Enqueue(t)
    Dim noerror As Boolean = False
    Dim lateboundallowed As Boolean = False
    Dim skipnoparam As Boolean = False
    ' Selector &H1000 suppresses the error at the end. &H5000 skips the no-parameter hop. &H5000
    ' to &H7000 let the search settle for late binding.
    Select Case CShort(InvokeKind And &H7000)
      Case &H1000
        noerror = True
      Case &H5000
        lateboundallowed = True
        skipnoparam = True
      Case &H6000, &H7000
        lateboundallowed = True
    End Select
    Dim exts As Boolean = (InvokeKind And _VbMember.VbExtensions) <> 0
    Dim search As New _SearchCriteria(ts, genericts, Names, exts,
                                      lateboundallowed)
    Dim badbang As Boolean = False
    While typestack.Count > 0
      t = CType(typestack.Dequeue(), Type)
      '
      ' Look up the member first among the fields and properties...
      ' Watch out for interfaces with generic methods... naught to do about it...
      Dim rgmiFields As MemberInfo() = search.Search(t, MemberName, bf)
      ' badbang records that some type had candidates for this name, which turns a final failure
      ' into a parameter error.
      If search.AnyPossible Then badbang = True
      If Not rgmiFields Is Nothing AndAlso rgmiFields.Length > 0 Then
        Dim miField = search.FindBest(rgmiFields)
        If miField Is Nothing Then
          ' Candidates exist but none fits, so the search stops instead of moving on to base
          ' interfaces.
          Exit While
        Else
          Return New NetMember(factory_, t, typemap_, miField, False)
        End If
      End If
      '
      ' Now look it up among the methods...
      If Not search.NeedGeneric Then
        If (bf And BindingFlags.CreateInstance) <> 0 Then
          Dim rgmi As MemberInfo() = t.GetConstructors()
          Dim mi = search.FindBest(rgmi)
          If mi Is Nothing Then
            Exit While
          Else
            Return New NetMember(factory_, t, typemap_, mi, False)
          End If
        ElseIf MemberName = "" Then
          Dim rgmi As MemberInfo() = t.GetDefaultMembers()
          Dim mi = search.FindBest(rgmi)
          If mi IsNot Nothing Then
            Return New NetMember(factory_, t, typemap_, mi, False)
          End If
        ElseIf Not skipnoparam Then
          Dim return_type As Type = Nothing
          ' For obj.Member(args), a no-parameter member is resolved first, and its return type is
          ' then searched for a default member that takes the arguments. NoParamMember records that
          ' hop.
          Dim no_param As MemberInfo = factory_.NoParamMember(t, typemap_, bf,
                                                              MemberName, return_type)
          If Not no_param Is Nothing Then
            ' The hop calls this method again on the return type with an empty name, so the
            ' arguments go to that type's default member. A late-bound result there makes the
            ' whole call late bound.
            Dim netmember As NetMember =
              Validate(return_type, "", bf, search.Types, Nothing, Names, InvokeKind, LateBound)
            If LateBound Then Return Nothing
            If Not netmember Is Nothing Then
              netmember.NoParamMember = no_param
              Return netmember
            End If
          End If
        End If
      End If
      '
      ' Now add the interfaces to the end of the queue.
      If t.IsInterface Then
        For Each iface As Type In t.GetInterfaces()
          If iface.IsVisible AndAlso Not IsComEventInterface(iface) Then
            typestack.Enqueue(iface)
          End If
        Next
      End If
      If isinterface AndAlso typestack.Count = 0 Then
        ' Search System.Object too, just like .NET classes.
        isinterface = False
        typestack.Enqueue(GetType(Object))
      End If
    End While
    ' With no match and no suppression, a known name whose candidates all failed raises an error;
    ' an unknown name just returns Nothing.
    If Not noerror Then
      ' If we get here, then we're as close to returning nothing as we
      ' ever get so shifting the blame usually is a good sign.  So,
      ' if we get here, then we bottomed out at a method trying to
      ' figure out why none of the candidates look right.
      If badbang Then
        Throw New ArgumentException("Wrong number of parameters or a parameter type mismatch.")
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Decides whether a value of this type may be used where NetType is expected, and equal VT codes
  ''' match at once. If either side involves placeholders, the deproxied types are compared and the
  ''' type maps must be identical. Otherwise ordinary assignability applies, plus one COM case: an
  ''' imported coclass target accepts a source implementing any of its non-event interfaces.
  ''' </summary>
  Public Function IsA(NetType As INetType) As Boolean Implements INetType.IsA
    If NetType Is Nothing Then
      Return False
    End If
    If vt_ = NetType.VT() Then
      Return True
    End If
    Dim nt_deproxied_type_ As Type = CType(NetType, NetType).deproxiedtype_
    Dim nt_type_ As Type = CType(NetType, NetType).type_
    If Not (type_ Is deproxiedtype_ AndAlso nt_type_ Is nt_deproxied_type_) Then
      '
      ' Types should be exact, except for one extremely subtle
      ' and important case - we want classes NOT interfaces.
      ' This prevents
      '   dim c as _Click
      ' from thinking it's a valid command button x's click.
      '
      If nt_deproxied_type_.IsAssignableFrom(deproxiedtype_) Then
        Return IsSameTypeMap(CType(NetType, NetType).typemap_)
      Else
        Return False
      End If
    ElseIf nt_type_.IsAssignableFrom(type_) Then
      Return True
    ElseIf (Not nt_type_.IsImport OrElse
        Not IsCoClass(nt_type_)) Then
      Return False
    Else
      ' If we get here, then we have a source that is not directly
      ' assignable to target type, but target type is a coclass and
      ' source type is convertable to one of its implemented interfaces.
      For Each i As Type In nt_type_.GetInterfaces()
        If IsComEventInterface(i) Then Continue For
        If i.IsAssignableFrom(type_) Then Return True
      Next
      Return False
    End If
  End Function

  ''' <summary>
  ''' Same rule as Name, applied to the assembly-qualified form.
  ''' </summary>
  Public Function AssemblyQualifiedName() As String Implements INetType.AssemblyQualifiedName
    Dim an As String
    If type_.IsGenericTypeDefinition Then
      an = type_.AssemblyQualifiedName
    Else
      an = DeproxyName(type_.AssemblyQualifiedName)
    End If
    Return an
  End Function

  ''' <summary>
  ''' Boxes the deproxied Type object itself, not an instance, once the factory allows the type.
  ''' </summary>
  Public Function BoxedType() As INetBox Implements INetType.BoxedType
    If Not factory_.IsTypeAllowed(type_) Then
      Throw New Exception(
        String.Format("Type {0} is not allowed.", type_.FullName))
    End If
    Return factory_.CreateBox(deproxiedtype_)
  End Function

  ''' <summary>
  ''' Converts boxval to t as BoxCast's default cast does; _Binder converts arguments with it too.
  ''' </summary>
  Friend Shared Function ConvertValue(factory As NetFactory, boxval As Object, t As Type, typemap() As Integer) As Object
    ' boxval must not be Nothing, since its run-time type picks the conversion. The checks run in
    ' order: enum, user-defined operator, pointer types, Convert.ChangeType for other value types,
    ' then the factory cast for reference types. Example: t IntPtr with an Integer 5 goes through
    ' Long 5 to New IntPtr(5).
    Dim type As Type = boxval.[GetType]()
    If t.IsEnum Then
      ' Enum.ToObject takes the integral value, so 2 becomes the enum value 2 whether or not a
      ' member is named for it.
      Return System.Enum.ToObject(t, boxval)
    Else
      Dim mi As MethodInfo = GetConversionFromMethod(t, type)
      If Not mi Is Nothing Then
        ' implicit operator between "convertable" classes.
        Return mi.Invoke(Nothing, New Object() {boxval})
      ElseIf t.IsValueType Then
        ' Handle the pointer types.
        If t Is GetType(IntPtr) Then
          Return New IntPtr(CType(boxval, Long))
        ElseIf t Is GetType(UIntPtr) Then
          Return New UIntPtr(CType(boxval, ULong))
        Else
          ' change from 1 base type to another before proxification.
          Return Convert.ChangeType(boxval, t)
        End If
      Else
        Return factory.Cast(boxval, t, typemap, type, True)
      End If
    End If
  End Function

  ' This method returns the value in the NetBox, deproxified
  ' and carrying the indicated type (default is to preserve the
  ' varible's current type).
  Public Function BoxCast(Box As INetBox, castop As Short) As INetBox Implements INetType.BoxCast
    ' Nothing is returned for a box holding Nothing. A value that already has the deproxied type
    ' returns the original box untouched.
    Dim boxval As Object = NetBox.Value(Box)
    If boxval Is Nothing Then
      Return Nothing
    End If
    Dim type As Type = boxval.[GetType]()
    If type Is deproxiedtype_ Then
      Return Box
    End If
    '
    ' Special case for allowing changing object types.
    Select Case castop
      ' Default cast: a Nullable(Of T) target converts to T, since a boxed Nullable holds only T
      ' or Nothing. Dynamic boxes first try CTypeDynamic from the VB runtime and fall back
      ' silently to ConvertValue when it throws.
      Case 0
        Dim t As Type = NullableType()
        If t Is Nothing Then
          t = deproxiedtype_
        ElseIf boxval Is Nothing Then
          Return Nothing
        End If
        If Box.IsDynamic() Then
          Try
            boxval = Microsoft.VisualBasic.Conversion.CTypeDynamic(boxval, t)
            Return factory_.CreateBox(boxval)
          Catch
          End Try
        End If
        Return factory_.CreateBox(ConvertValue(factory_, boxval, t, typemap_))
      ' Casts 1 and 2 both go to the factory and differ only in the final argument; any other
      ' castop returns Nothing.
      Case 1
        Return factory_.CreateBox(factory_.Cast(boxval, deproxiedtype_, typemap_, type, True))
      Case 2
        Return factory_.CreateBox(factory_.Cast(boxval, deproxiedtype_, typemap_, type, False))
      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' Builds a new array with deproxiedtype_ as element type and the given lengths, then copies old
  ''' elements to the same index tuple, like ReDim Preserve. The walk moves the first index fastest
  ''' and stops after the smaller total length. Example: an old 5-element vector redimmed to 3
  ''' copies elements 0 to 2. With no old value the box just gets the new array.
  ''' </summary>
  Public Sub RedimArray(Box As INetBox, Lengths As Integer()) Implements INetType.RedimArray
    Dim boxval As Object = NetBox.Value(Box) ' Could be nothing.
    Dim na As Array = Nothing
    na = Array.CreateInstance(deproxiedtype_, Lengths)
    If Not boxval Is Nothing Then
      Dim oa As Array = DirectCast(boxval, Array)
      Dim length As Integer = na.Length
      Dim oldlength As Integer = oa.Length
      If oldlength < length Then length = oldlength
      Dim indices(oa.Rank - 1) As Integer
      For k As Integer = 1 To length
        na.SetValue(oa.GetValue(indices), indices)
        ' Odometer step: advance the first index still below its upper bound, resetting the ones
        ' before it to zero.
        For i As Integer = 0 To oa.Rank - 1
          If indices(i) < oa.GetUpperBound(i) Then
            indices(i) += 1
            Exit For
          End If
          indices(i) = 0
        Next
      Next
    End If
    Box.SetValue(na)
  End Sub

  ''' <summary>
  ''' Keeps one _DelegateWrapper per (this type, COM delegate) key in a dictionary held in Box. When
  ''' Box is Nothing, the dictionary is created and returned through the ByRef parameter, so the
  ''' caller has to pass that box on later calls. An existing wrapper is reused; a new one captures
  ''' EventBox's value.
  ''' </summary>
  Public Function ManageNetDelegates(ByRef Box As INetBox, ComDelegate As VTABLE, EventBox As INetBox) As INetBox Implements INetType.ManageNetDelegates
    Dim ht As Dictionary(Of _DelegateTarget, _DelegateWrapper) = Nothing
    If Box Is Nothing Then
      ht = New Dictionary(Of _DelegateTarget, _DelegateWrapper)()
      Box = factory_.CreateBox(ht)
    Else
      ht = CType(NetBox.Value(Box), Dictionary(Of _DelegateTarget, _DelegateWrapper))
    End If
    Dim dt As _DelegateTarget = New _DelegateTarget(type_, ComDelegate)
    Dim dw As _DelegateWrapper = Nothing
    If Not ht.TryGetValue(dt, dw) Then
      Dim evt As Object = NetBox.Value(EventBox)
      dw = New _DelegateWrapper(factory_, dt, evt)
      ht.Add(dt, dw)
    End If
    Return factory_.CreateBox(dw)
  End Function

  Public Function CreateArrayType(Rank As Integer) As INetType Implements INetType.CreateArrayType
    ' Rank 1 gives the vector type, as in Deproxy.
    Dim at As Type = If(Rank = 1, type_.MakeArrayType(), type_.MakeArrayType(Rank))
    Return factory_.GetNetType(at)
  End Function

  Public Function LookupName() As String Implements INetType.LookupName
    Return lookupname_
  End Function

  Public Function NullableVT() As Integer Implements INetType.NullableVT
    InitNullableInfo()
    Return nullablevt_
  End Function

  ''' <summary>
  ''' Searches the type's own instance and static events first, then each visible interface in turn,
  ''' taking the first match. The permission check applies only to a found event; otherwise the box
  ''' is built from Nothing.
  ''' </summary>
  Public Function GetEventInfo(EventName As String) As INetBox Implements INetType.GetEventInfo
    Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
    Dim ei As Reflection.EventInfo = type_.GetEvent(EventName, bf)
    If ei Is Nothing Then
      For Each iface As Type In type_.GetInterfaces()
        If Not iface.IsVisible Then
          Continue For
        End If
        ei = iface.GetEvent(EventName, bf)
        If Not ei Is Nothing Then
          Exit For
        End If
      Next
    End If
    If Not ei Is Nothing AndAlso
      Not factory_.IsMemberAllowed(type_, ei) Then
      Throw New Exception("Event not allowed")
    End If
    Return factory_.CreateBox(ei)
  End Function

  Public Function IsInterface() As Boolean Implements INetType.IsInterface
    Return type_.IsInterface
  End Function

  Public Function GetInterface(Index As Integer) As INetType Implements INetType.GetInterface
    ' Out-of-range indexes give Nothing instead of throwing, and the interface's NetType is made
    ' without a type map.
    If Index < 0 OrElse Index >= type_.GetInterfaces().Length Then
      Return Nothing
    End If
    Return factory_.FindOrCreateNetType(type_.GetInterfaces()(Index), Nothing)
  End Function

  ''' <summary>
  ''' Without a backquote this is a plain case-insensitive GetMember. For "name`N" it builds
  ''' System.Tuple`N from Tuple's assembly-qualified name only to borrow its N generic parameters,
  ''' and instantiates each generic method definition called name with them. Example: "Select`2"
  ''' gives each two-parameter generic Select closed over Tuple`2's parameters.
  ''' </summary>
  Friend Shared Function GetMember(t As Type, proc As String, isstatic As Boolean) As MemberInfo()
    Dim bf As BindingFlags = (BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)
    If isstatic Then
      bf = bf Or BindingFlags.[Static]
    Else
      bf = bf Or BindingFlags.Instance
    End If
    Dim pos = proc.IndexOf("`"c)
    If pos = -1 Then Return t.GetMember(proc, bf)
    Dim ot = GetType(System.Tuple)
    Dim an = ot.AssemblyQualifiedName
    Dim comma = an.IndexOf(",")
    ' The arity suffix goes before the first comma, right after the type name, and the assembly
    ' part is kept.
    an = an.Substring(0, comma) + proc.Substring(pos) + an.Substring(comma)
    ot = Type.GetType(an)
    Dim ans As New List(Of MemberInfo)
    Dim name = proc.Substring(0, pos)
    For Each genericmethod As MemberInfo In t.GetMember(name, bf)
      If (genericmethod.MemberType = MemberTypes.Method) Then
        Dim mi = CType(genericmethod, MethodInfo)
        If mi.IsGenericMethodDefinition Then
          Try
            ' Definitions with a different arity throw here and are left out.
            mi = mi.MakeGenericMethod(ot.GetGenericArguments())
            ans.Add(mi)
          Catch
            ' it would be wrong only in some low probability cases of
            ' constraints. If that is what broke it we would be
            ' producing a slightly incorrect candidate to test, no harm.
          End Try
        End If
      End If
    Next
    Return ans.ToArray()
  End Function

  Public Function GetNestedType(TypeName As String) As INetType Implements INetType.GetNestedType
    Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Public
    Dim t As Type = type_.GetNestedType(TypeName, bf)
    If t Is Nothing Then
      Return Nothing
    Else
      ' A nested type of a generic class is itself generic over the outer parameters, so for a
      ' closed outer type it is closed with the same arguments. Example: Outer(Of Integer).Inner
      ' becomes Inner closed over Integer.
      If t.IsGenericTypeDefinition AndAlso
          type_.IsGenericType AndAlso Not type_.IsGenericTypeDefinition() Then
        Dim genericargs As Type() = type_.GetGenericArguments()
        t = t.MakeGenericType(genericargs)
      End If
      If Not factory_.IsTypeAllowed(t) Then
        Throw New Exception(
        String.Format("Type {0} is not allowed.", t.FullName))
      End If
      Return factory_.FindOrCreateNetType(t, typemap_)
    End If
  End Function

  Public Function EnumVT() As Integer Implements INetType.EnumVT
    Return enumvt_
  End Function

  ''' <summary>
  ''' Checks a script signature against the delegate's Invoke method. Entry 0 of VTs and NetTypes is
  ''' the return value; entries 1 onward are the parameters in order. The delegate's return type
  ''' must accept the script return type, and each script parameter type must accept the delegate's.
  ''' Example: Func(Of String, Object) accepts a handler taking Object and returning Object.
  ''' </summary>
  Public Function ValidateDelegate(NetTypes As INetType(), VTs As Integer()) As Boolean Implements INetType.ValidateDelegate
    Dim mi As MethodInfo = type_.GetMethod("Invoke")
    If mi Is Nothing Then
      Return False
    End If
    If Not factory_.IsTypeAllowed(mi.DeclaringType) Then
      Throw New Exception(
        String.Format("Type {0} is not allowed.", mi.DeclaringType.FullName))
    End If
    If mi.ReturnType Is GetType(Void) Then
      ' A Sub needs return code 0, and NetTypes(0) is then not read.
      If VTs(0) <> 0 Then
        Return False
      End If
    Else
      Dim t As Type = CType(NetTypes(0), NetType).MapType(VTs(0), typemap_)
      If Not IsAssignableFrom(mi.ReturnType, t) Then
        Return False
      End If
    End If
    Dim pis As ParameterInfo() = mi.GetParameters()
    ' Parameter counts must match exactly; optional and ParamArray parameters are given no leeway.
    If VTs.Length - 1 <> pis.Length Then
      Return False
    End If
    For i As Integer = 1 To UBound(VTs)
      Dim t As Type = CType(NetTypes(i), NetType).MapType(VTs(i), typemap_)
      If Not IsAssignableFrom(t, pis(i - 1).ParameterType) Then
        Return False
      End If
    Next
    Return True
  End Function

  Public Function VBName() As String Implements INetType.VBName
    ' The factory is given this type map before the name is built, and the import definitions
    ' passed are empty.
    factory_.SetRealnames(Me.typemap_)
    Dim defs As _ImportDefs = New _ImportDefs("", False)
    Return factory_.AdjustedTypeName(type_, typemap_, defs, 0, True, True)
  End Function

  Public Sub WrapAsNullable(Box As INetBox) Implements INetType.WrapAsNullable
    Dim value As Object = NetBox.Value(Box)
    ' Calls type_'s one-argument constructor with the box's current value and stores the result
    ' back into the same box.
    value = type_.InvokeMember("", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, New Object() {value})
    Box.SetValue(value)
  End Sub

  Public Function NetKind() As Short Implements INetType.NetKind
    Dim kind As Short
    ' Nullable is tested first, because Nullable(Of T) is also a value type.
    If (Not NullableType() Is Nothing) Then
      kind = 2 'Net_Nullable
    ElseIf type_.IsValueType Then
      kind = 1 'Net_Struct
    Else
      kind = 0 'Net_Class, or interface.
    End If
    Return kind
  End Function

  Public Function IsConvertableFrom(NetType As INetType) As Boolean Implements INetType.IsConvertableFrom
    ' This routine will do the right thing for reference types.
    Dim b As Boolean = False
    ' Cached per source type for this instance; the test uses the wrapped types, not the deproxied
    ' ones.
    Dim t As Type = CType(NetType, NetType).type_
    If Not isconvertablefromdict_.TryGetValue(t, b) Then
      b = IsConvertableFrom(type_, t)
      isconvertablefromdict_.Item(t) = b
    End If
    Return b
  End Function

  ''' <summary>
  ''' Maps the opcode to its operator method name and accepts the method found by that name on type_
  ''' only if it is public, static and special-name. Other opcodes give Nothing.
  ''' </summary>
  Public Function ValidateMonadicOp(Opnum As Integer) As INetMember Implements INetType.ValidateMonadicOp
    Dim opname As String = Nothing
    Select Case Opnum
      Case _OpCode.uplus
        opname = "op_UnaryPlus"
      Case _OpCode.uminus
        opname = "op_UnaryNegation"
      Case _OpCode.NOT
        opname = "op_OnesComplement"
      Case Else
        Return Nothing
    End Select
    Dim mi As MethodInfo = type_.GetMethod(opname)
    If mi Is Nothing OrElse
        Not mi.IsPublic OrElse
        Not mi.IsSpecialName OrElse
        Not mi.IsStatic Then
      Return Nothing
    Else
      Return New NetMember(factory_, type_, typemap_, mi, False)
    End If
  End Function

  ''' <summary>
  ''' The first parameter is scored against the first operand and the second against the second:
  ''' 10000 when it is exactly that operand's type, or 100 when the operand is assignable to it.
  ''' Example: (Money, Object) with Money and Integer scores 10100.
  ''' </summary>
  Private Shared Function CalcScore(pis As ParameterInfo(), type1 As Type, type2 As Type) As Integer
    Dim score As Integer = 0
    Dim operands() As Type = {type1, type2}
    For i As Integer = 0 To 1
      If pis(i).ParameterType Is operands(i) Then
        score += 10000
      ElseIf IsAssignableFrom(pis(i).ParameterType, operands(i)) Then
        score += 100
      End If
    Next
    Return score
  End Function

  Public Function ValidateDyadicOp(Opnum As Integer,
                                   NetType As INetType, VT As Integer) As INetMember Implements INetType.ValidateDyadicOp

    Dim opname As String = Nothing
    Select Case Opnum
      Case _OpCode.ExpOp
        opname = "op_Exponent"
      Case _OpCode.Times
        opname = "op_Multiply"
      Case _OpCode.divide
        opname = "op_Division"
      Case _OpCode.intdivide
        opname = "op_IntegerDivision"
      Case _OpCode.plus
        opname = "op_Addition"
      Case _OpCode.minus
        opname = "op_Subtraction"
      Case _OpCode.leftshift
        opname = "op_LeftShift"
      Case _OpCode.rightshift
        opname = "op_RightShift"
      Case _OpCode.lt
        opname = "op_LessThan"
      Case _OpCode.lteq
        opname = "op_LessThanOrEqual"
      Case _OpCode.gt
        opname = "op_GreaterThan"
      Case _OpCode.gteq
        opname = "op_GreaterThanOrEqual"
      Case _OpCode.eq
        opname = "op_Equality"
      Case _OpCode.ineq
        opname = "op_Inequality"
      Case _OpCode.AND
        opname = "op_BitwiseAnd"
      Case _OpCode.oR
        opname = "op_BitwiseOr"
      Case _OpCode.XOR
        opname = "op_ExclusiveOr"
      Case _OpCode.concat
        opname = "op_Concatenate"
      Case _OpCode.like
        opname = "op_Like"
      Case Else
        Return Nothing
    End Select
    ' Two-parameter operators of that name are gathered from both operand types and scored with
    ' CalcScore. Only a strictly higher score replaces the best, so this type's operator wins a
    ' tie and a score of 0 is never chosen. Example: Money + Integer with op_Addition(Money,
    ' Money) and op_Addition(Money, Integer) scores 10000 and 20000, so the second is picked.
    Dim other = CType(NetType, NetType).type_
    Dim best_score = 0
    Dim best_net As NetType = Nothing
    Dim best_mi As MethodInfo = Nothing
    For Each mi As MethodInfo In type_.GetMethods(
        BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod)
      If mi.IsSpecialName AndAlso mi.Name = opname Then
        Dim pis = mi.GetParameters()
        If pis.Length = 2 Then
          Dim score = CalcScore(pis, type_, other)
          If score > best_score Then
            best_score = score
            best_net = Me
            best_mi = mi
          End If
        End If
      End If
    Next
    For Each mi As MethodInfo In other.GetMethods(
        BindingFlags.Static Or BindingFlags.Public Or BindingFlags.InvokeMethod)
      If mi.IsSpecialName AndAlso mi.Name = opname Then
        Dim pis = mi.GetParameters()
        If pis.Length = 2 Then
          Dim score = CalcScore(pis, type_, other)
          If score > best_score Then
            best_score = score
            best_net = CType(NetType, NetType)
            best_mi = mi
          End If
        End If
      End If
    Next
    If best_mi Is Nothing Then
      Return Nothing
    End If
    ' The member is built with the declaring operand's own type and type map.
    Return New NetMember(factory_, best_net.type_, best_net.typemap_, best_mi, False)
  End Function

  Public Function GetGenericArgumentType(Index As Integer) As INetType Implements INetType.GetGenericArgumentType
    ' Out-of-range indexes give Nothing, and the argument's NetType is made without this type's
    ' type map.
    If Index < 0 OrElse Index >= type_.GetGenericArguments().Length Then
      Return Nothing
    End If
    Return factory_.FindOrCreateNetType(type_.GetGenericArguments()(Index), Nothing)
  End Function

  Public Function GetGenericArgumentTypeCount() As Integer Implements INetType.GetGenericArgumentTypeCount
    Return type_.GetGenericArguments().Length
  End Function

End Class
