' Exposes one reflected constructor, method, property or field to the script engine, with a result
' type that feeds back into the factory's type lookup. The constructors check the member with the
' factory, replace proxy types through the type map, and record the result's element type, array
' rank, nullability and whether a property can be set. InvokeMember unpacks boxed arguments and
' calls InvokeMember_. InvokeMember_ finds the target, can first read a parameterless member whose
' value becomes the target, fills in ParamArray and optional arguments, invokes through a custom
' binder and reports ByRef parameters as a bit mask. InvokeMember then copies ByRef values back
' and returns the result boxed.
Imports System.Reflection

''' <summary>
''' Wraps one .NET member for the script engine. When NoParamMember is set, it is read first with no
''' arguments, and its result becomes the target of the main member.
''' </summary>
Public Class NetMember
Inherits NetDef
Implements INetMember

Private factory_ As NetFactory
Private typemap_() As Int32
Private noparammember_ As MemberInfo
''' <summary>
''' Holds the deproxied member; the declared types read from the original member may still be proxy
''' types.
''' </summary>
Private memberinfo_ As MemberInfo 'can be deproxied.
Private extension_ As Boolean

Private resulttype_ As Type
Private resulttypemap_() As Int32
Private settingallowed_ As Boolean

''' <summary>
''' Array rank of the result, or 0 when the result is not an array; it is reported as Dim_ by
''' ResultNetType.
''' </summary>
Private rank_ As Int16 'If array.
Private nullableresult_ As Boolean

Friend Sub New(ByVal factory As NetFactory, ByVal type As Type, ByVal typemap() As Int32, ByVal memberinfo As System.Reflection.MemberInfo, ByVal [extension] As Boolean)
    factory_ = factory
    memberinfo_ = memberinfo
    typemap_ = typemap
    extension_ = [extension]
    Dim resulttype As Type = Nothing

    ' The permission check runs on the original, still-proxied member, before any reflection work,
    ' so a member the factory refuses never becomes a NetMember.
    If factory_.IsMemberAllowed(type, memberinfo) = False Then
        If memberinfo.MemberType = MemberTypes.Constructor Then
            Throw New Exception("New not allowed.")
        Else
            Throw New Exception("Call not allowed.")
        End If
    End If

    Select Case memberinfo_.MemberType
        Case MemberTypes.Constructor
            resulttype = CType(memberinfo_, ConstructorInfo).DeclaringType
        Case MemberTypes.Method
            resulttype = CType(memberinfo_, MethodInfo).ReturnType
        Case MemberTypes.Field
            resulttype = CType(memberinfo_, FieldInfo).FieldType
        Case MemberTypes.Property
            resulttype = CType(memberinfo_, PropertyInfo).PropertyType
    End Select

    ' Deproxy must run before InitResultType, because that method reads memberinfo_ to check for
    ' a property setter. resulttype was taken from the proxied member, so it may still hold
    ' proxy types.
    memberinfo_ = NetType.Deproxy(memberinfo, typemap_)

    ' A Void method skips InitResultType, so resulttype_ stays Nothing, rank_ stays 0 and
    ' ResultNetType returns Nothing.
    If resulttype Is GetType(Void) = False Then
        InitResultType(resulttype)
    End If
End Sub

Friend Sub New(ByVal factory As NetFactory, ByVal type As Type, ByVal typemap() As Int32, ByVal pi As System.Reflection.PropertyInfo)
    factory_ = factory
    typemap_ = typemap

    If factory_.IsMemberAllowed(type, pi) = False Then Throw New Exception("Call not allowed.")

    memberinfo_ = NetType.Deproxy(pi, typemap_)
    InitResultType(pi.PropertyType)
End Sub

Friend Sub New(ByVal factory As NetFactory, ByVal type As Type, ByVal typemap() As Int32, ByVal fi As System.Reflection.FieldInfo)
    factory_ = factory
    typemap_ = typemap

    If factory_.IsMemberAllowed(type, fi) = False Then Throw New Exception("Call not allowed.")

    memberinfo_ = NetType.Deproxy(fi, typemap_)
    InitResultType(fi.FieldType)
End Sub

'Called after deproxying, but resulttype would usually contain proxy types, so if it was deproxied then this should be set.
Private Sub InitResultType(ByVal t As Type)
    resulttype_ = t
    ' Deproxy returns a different Type only for a proxy type; only then is the type map kept for
    ' resolving the result later.
    If NetType.Deproxy(resulttype_, typemap_) Is resulttype_ = False Then 'i.e. is proxy.
        resulttypemap_ = typemap_
    End If

    ' For an array result only the element type is kept, with its rank; for example, Integer(,)
    ' stores Integer with rank 2 and counts as nullable.
    If t.IsArray Then
        resulttype_ = t.GetElementType
        rank_ = CShort(t.GetArrayRank)
        nullableresult_ = True
    ElseIf t Is GetType(String) Then
        nullableresult_ = True
    Else
        ' Value types count as nullable only when they are Nullable(Of T); other classes apart
        ' from String give False here.
        nullableresult_ = (Nullable.GetUnderlyingType(resulttype_) IsNot Nothing)
    End If

    ' settingallowed_ is only set for properties, so fields and methods leave it False;
    ' ResultNetType applies the read-only check to properties only.
    If memberinfo_.MemberType = MemberTypes.Property Then
        Dim pi As System.Reflection.PropertyInfo = CType(memberinfo_, System.Reflection.PropertyInfo)
        settingallowed_ = (pi.GetSetMethod IsNot Nothing)
    End If
End Sub

Friend WriteOnly Property NoParamMember() As MemberInfo
    Set(ByVal value As MemberInfo)
        ' Deproxied with the same type map as the main member, so both resolve proxy types the
        ' same way.
        noparammember_ = NetType.Deproxy(value, typemap_)
    End Set
End Property

Public Function Name() As String Implements INetMember.Name
    ' For a member chain, the script sees the name of the member that is read first.
    If noparammember_ Is Nothing Then
        Return memberinfo_.Name
    Else
        Return noparammember_.Name
    End If
End Function

Public Function ResultNetType(ByVal IsSet As Boolean, ByRef Dim_ As Short, ByRef VT As Integer) As INetType Implements INetMember.ResultNetType
    ' Refuses a set on a property that has no setter before the script engine goes any further.
    If IsSet AndAlso settingallowed_ = False AndAlso memberinfo_.MemberType = MemberTypes.Property Then
        Throw New Exception("Property is read only.")
    End If

    Dim_ = rank_

    ' When the result element type is a proxy type and a map is kept, the number parsed from its
    ' name from the 11th character on indexes resulttypemap_, and the mapped value goes out
    ' through VT while no INetType is returned.
    If resulttypemap_ IsNot Nothing AndAlso resulttype_ IsNot Nothing AndAlso resulttype_.BaseType Is GetType(_TypeProxy) Then
        Dim i As Int32 = CInt(Mid(resulttype_.Name, 11))
        VT = resulttypemap_(i)

        ResultNetType = Nothing
    Else
        ResultNetType = If(resulttype_ Is Nothing, Nothing, factory_.FindOrCreateNetType(resulttype_, resulttypemap_))
    End If
End Function

Public Function InvokeMember(ByVal Box As INetBox, ByVal invokekind As Short, ByRef Args() As INetBox, ByRef ByRefs As Integer, ByRef NullableResult As Boolean, ByRef Ex As INetBox) As INetBox Implements INetMember.InvokeMember
    ' For an extension method, the box's value is included among the argument values, so it is
    ' passed to the method as a parameter and no target is read from the box.
    Dim values As Object() = If(extension_, NetBox.Values(Box, Args), NetBox.Values(Args))
    Dim val As Object = Nothing

    Try
        ' ByRefs and NullableResult are written by InvokeMember_ and go back to the caller through
        ' the ByRef parameters.
        val = InvokeMember_(CType(Box, NetBox), invokekind, values, ByRefs, NullableResult)

        If Box IsNot Nothing Then
            CType(Box, NetBox).FixIndexedArray()
        End If

        ' Values may have been changed by the invoked member; CopyBack writes the ByRef slots
        ' flagged in the mask back into the script's argument boxes.
        If ByRefs <> 0 Then
            factory_.CopyBack(Args, values, ByRefs, extension_)
        End If
    Catch ex_ As Exception
        ' A failure is handed back through Ex rather than thrown; the function still returns a
        ' box, built from whatever val held, which is Nothing if the call did not finish.
        Ex = factory_.CreateBox(ex_)
    End Try

    Return factory_.CreateBox(val)
End Function

Public Function InvokeMember_(ByVal box As NetBox, ByVal invokekind As Int16, ByRef Values() As Object, ByRef ByRefs As Integer, ByRef NullableResult As Boolean) As Object
    ' Bit i of ByRefs marks script argument i as ByRef; the sign bit is set when there are more
    ' than 31 parameters.
    ByRefs = 0 'Will set bits depending on ByRefs in arguments.
    NullableResult = False

    Dim result As Object = Nothing
    Dim setting As Boolean = False

    ' The low 4 bits select the kind, and VbLet means a set.
    Select Case invokekind And 15 '0xF
        ' Any other kind (method call or get) leaves setting False.
        Case _VbMember.VbLet
            setting = True
    End Select

    Dim target As Object = Nothing

    ' When VbStatic is set, no target is read from the box.
    If extension_ = False AndAlso (invokekind And _VbMember.VbStatic) = 0 Then
        If box IsNot Nothing Then target = box.GetValueRaw

        If target Is Nothing Then
            Throw New NullReferenceException()
        End If
    End If

    Try
        If noparammember_ IsNot Nothing Then
            ' The target is cast to the chain member's declaring type before the reflection call,
            ' where a COM object would otherwise fail to match.
            target = NetType.TryComCast(target, noparammember_.DeclaringType)

            ' A boxed struct is invoked through its ValueType reference, so the call works on the
            ' boxed object itself.
            Dim valuebox As ValueType = TryCast(target, ValueType)

            Select Case noparammember_.MemberType
                Case System.Reflection.MemberTypes.Method
                    Dim method As System.Reflection.MethodInfo = CType(noparammember_, MethodInfo)
                    If valuebox Is Nothing Then
                        target = method.Invoke(target, Nothing)
                    Else
                        target = method.Invoke(valuebox, Nothing)
                    End If
                Case System.Reflection.MemberTypes.Property
                    Dim pi As System.Reflection.PropertyInfo = CType(noparammember_, PropertyInfo)
                    Dim method As System.Reflection.MethodInfo = pi.GetGetMethod

                    If valuebox Is Nothing Then
                        target = method.Invoke(target, Nothing)
                    Else
                        target = method.Invoke(valuebox, Nothing)
                    End If
                Case System.Reflection.MemberTypes.Field
                    Dim fi As System.Reflection.FieldInfo = CType(noparammember_, FieldInfo)

                    If valuebox Is Nothing Then
                        target = fi.GetValue(target)
                    Else
                        target = fi.GetValue(valuebox)
                    End If
            End Select

            ' The value read by the chain is checked with the factory before any member is called
            ' on it.
            If factory_.IsResultAllowed(target) = False Then
                Throw New Exception(String.Format("Type {0} is not allowed.", target.GetType.FullName))
            End If
        End If

        ' A new binder is built for each call with the declaring type and type map, so it converts
        ' arguments against the deproxied member.
        Dim netbinder As System.Reflection.Binder = New _Binder(factory_, memberinfo_.DeclaringType, typemap_)

        Select Case memberinfo_.MemberType
            Case MemberTypes.Constructor, MemberTypes.Method, MemberTypes.Property
                'Special handling for method/property with parameterarray.
                Dim ci As ConstructorInfo = Nothing
                Dim mi As System.Reflection.MethodInfo = Nothing
                Dim pis() As ParameterInfo = Nothing

                Select Case memberinfo_.MemberType
                    Case MemberTypes.Constructor
                        ci = CType(memberinfo_, ConstructorInfo)
                        pis = ci.GetParameters()

                    Case MemberTypes.Method
                        mi = CType(memberinfo_, MethodInfo)
                        pis = mi.GetParameters()

                    Case MemberTypes.Property
                        Dim pi As PropertyInfo = CType(memberinfo_, PropertyInfo)

                        If setting Then
                            mi = pi.GetSetMethod
                        Else
                            mi = pi.GetGetMethod
                        End If

                        If mi Is Nothing Then
                            Throw New Exception(If(setting, "Property is read only.", "Property is write only."))
                        End If

                        pis = mi.GetParameters()
                End Select

                Dim canbegivingarray As Boolean = True
                Dim ArgLen As Int32 = If(Values Is Nothing, 0, Values.Length)

                If NetType.IsParamArray(memberinfo_) Then
                    ' The last script argument is passed straight through as the ParamArray only
                    ' when the counts match, it is a non-null array and its type matches the
                    ' parameter exactly or the parameter is Object(); otherwise the trailing
                    ' arguments are packed into a new array.
                    If ArgLen <> pis.Length OrElse Values(UBound(Values)) Is Nothing OrElse Values(UBound(Values)).GetType.IsArray = False OrElse (pis(UBound(pis)).ParameterType IsNot GetType(Object()) AndAlso Values(UBound(Values)).GetType IsNot pis(UBound(pis)).ParameterType) Then
                        canbegivingarray = False
                        Dim starti As Int32 = UBound(pis)
                        Dim t As Type = pis(starti).ParameterType.GetElementType
                        ' For Foo(x, ParamArray rest() As String) called with 4 values, starti is
                        ' 1 and arr gets 3 elements, each converted by the binder if not
                        ' assignable; Values then shrinks to 2 with arr at index 1.
                        Dim arr As Array = Array.CreateInstance(t, ArgLen - starti) 'UBound(arr)=ArgLen-UBound(pis)-1
                        For i As Int32 = 0 To UBound(arr)
                            Dim o As Object = Values(starti + i)
                            If o IsNot Nothing Then
                                If NetType.IsAssignableFrom(t, o.GetType) = False Then
                                    o = netbinder.ChangeType(o, t, Nothing)
                                End If
                            End If
                            arr.SetValue(o, i)
                        Next
                        If Values Is Nothing Then
                            ReDim Values(UBound(pis))
                        End If
                        ReDim Preserve Values(UBound(pis)) 'Last index will be array.
                        Values(UBound(pis)) = arr
                        GoTo Invoke
                    End If
                End If
                ' Values is padded to the parameter count; trailing slots stay Nothing unless an
                ' optional default fills them below.
                If ArgLen <> pis.Length Then
                    If Values Is Nothing Then
                        ReDim Values(UBound(pis))
                    End If
                    ReDim Preserve Values(UBound(pis))
                End If

                ' For a setter with parameters (i, Optional j = 0, value) and two script values,
                ' the second value moves to index 2, index 1 gets j's default 0.
                If setting AndAlso ArgLen - 1 < UBound(pis) Then
                    'If the last parameters are optional, and just the last one is passed,
                    'then there is a conflict between treating it as an optional arg or the value field.
                    'Just treat it as the value field.
                    Values(UBound(pis)) = Values(ArgLen - 1)
                    Values(ArgLen - 1) = Nothing
                    For i As Int32 = ArgLen - 1 To UBound(pis) - 1
                        If pis(i).IsOptional Then
                            Values(i) = pis(i).DefaultValue
                        End If
                    Next
                Else
                    ' Optional parameters the script left out get their declared default values.
                    For i As Int32 = ArgLen To UBound(pis)
                        If pis(i).IsOptional Then
                            Values(i) = pis(i).DefaultValue
                        End If
                    Next
                End If

Invoke:
                ' After a member chain, target may still need a COM cast to the declaring type of
                ' memberinfo_.
                target = NetType.TryComCast(target, memberinfo_.DeclaringType)

                If ci IsNot Nothing Then
                    result = ci.Invoke(BindingFlags.Default, netbinder, Values, Nothing)
                Else
                    Dim valuebox As ValueType = TryCast(target, ValueType)

                    If valuebox Is Nothing Then
                        result = mi.Invoke(target, BindingFlags.Default, netbinder, Values, Nothing)
                    Else
                        result = mi.Invoke(valuebox, BindingFlags.Default, netbinder, Values, Nothing)
                        ' After a member chain, target is the chain's result, not the box's value.
                        If noparammember_ Is Nothing Then box.SetValue(target)
                    End If

                    ' The result is checked with the factory only when the member's declared
                    ' return type is Object.
                    If mi.ReturnType Is GetType(Object) Then
                        If factory_.IsResultAllowed(result) = False Then
                            Throw New Exception(String.Format("Type {0} is not allowed.", mi.DeclaringType.FullName))
                        End If
                    End If
                End If

                'canbegivingarray indicates if we would have been allowed or if we had to simulate.
                If canbegivingarray AndAlso ArgLen <> pis.Length Then
                    If ArgLen = 0 Then
                        Values = Nothing
                    Else
                        ReDim Preserve Values(ArgLen - 1)
                    End If
                End If

                If canbegivingarray Then
                    Dim pc As Int32 = pis.Length
                    If extension_ Then pc -= 1

                    If pc > 31 Then
                        'Max number of byrefs.
                        pc = 31
                        ' More than 31 parameters cannot fit in the mask; the sign bit marks this
                        ' case and only the first 31 are examined.
                        ByRefs = Int32.MinValue
                    End If

                    ' For an extension the first parameter is the extended object, so bit 0 maps
                    ' to pis(1), the first argument the script passed.
                    Dim index As Int32 = If(extension_, 1, 0)

                    For i As Int32 = 0 To pc - 1
                        ' For example, Sub M(ByVal a, ByRef b) gives ByRefs = 2, bit 1 for b.
                        If pis(index).ParameterType.IsByRef Then
                            ByRefs = ByRefs Or (1 << i)
                        End If
                        index += 1
                    Next
                End If

            Case MemberTypes.Field
                Dim fi As FieldInfo = CType(memberinfo_, FieldInfo)
                If setting Then
                    Dim valuebox As ValueType = TryCast(target, ValueType)

                    If valuebox Is Nothing Then
                        ' A field set takes its value from Values(0) and converts it through the
                        ' binder.
                        fi.SetValue(target, Values(0), BindingFlags.Default, netbinder, Nothing)
                    Else
                        fi.SetValue(valuebox, Values(0), BindingFlags.Default, netbinder, Nothing)
                        ' The changed boxed struct is stored back into the box, as for methods
                        ' above.
                        If noparammember_ Is Nothing Then box.SetValue(target)
                    End If
                Else
                    result = fi.GetValue(target)
                End If
        End Select
    Catch ex As TargetInvocationException
        ' The exception thrown inside the invoked member is rethrown, so the script sees it rather
        ' than the reflection wrapper.
        If ex.InnerException IsNot Nothing Then Throw ex.InnerException
        Throw
    End Try

    ' Only set once the call has finished; on an exception it stays False from the start.
    NullableResult = nullableresult_

    Return result
End Function

Public Function IsMethod() As Boolean Implements INetMember.IsMethod
    Return (memberinfo_.MemberType = MemberTypes.Method)
End Function

Public Function ParamterNetType(ByVal Index As Short) As INetType Implements INetMember.ParamterNetType
    Return factory_.FindOrCreateNetType(GetParameterType(Index), resulttypemap_)
End Function

Private Function GetParameterType(ByVal Index As Short) As Type
    Dim pis() As ParameterInfo = Nothing

    ' Script parameter indexes skip the extended object, which is the first parameter of an
    ' extension.
    If extension_ Then Index += 1S

    Select Case memberinfo_.MemberType
        Case MemberTypes.Constructor
            pis = CType(memberinfo_, ConstructorInfo).GetParameters
        Case MemberTypes.Method
            pis = CType(memberinfo_, MethodInfo).GetParameters
        Case MemberTypes.Property
            Dim pi As System.Reflection.PropertyInfo = CType(memberinfo_, PropertyInfo)
            ' The setter is preferred, so for a settable property the list ends with the value
            ' parameter; read-only properties use the getter's parameters.
            Dim mi As System.Reflection.MethodInfo = pi.GetSetMethod

            If mi Is Nothing Then mi = pi.GetGetMethod()

            If mi IsNot Nothing Then
                pis = mi.GetParameters
            End If
        Case Else
            Return Nothing
    End Select

    If Not pis Is Nothing Then

        ' There must be at least one parameter the script can pass; an index past the end gives
        ' the ParamArray's array type when the member has one, otherwise Nothing.
        If pis.Length > If(extension_, 1, 0) Then
            If Index < pis.Length Then
                Return pis(Index).ParameterType
            Else
                If NetType.IsParamArray(memberinfo_) Then
                    Return pis(pis.Length - 1).ParameterType
                End If
            End If
        End If
    End If

    Return Nothing
End Function

End Class
