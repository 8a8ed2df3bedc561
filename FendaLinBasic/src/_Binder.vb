Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The binder handed to reflection for early- and late-bound calls. Overloads are chosen by the
''' scores of _SearchCriteria.ScoreMember, the best strictly higher score winning; on an equal score a
''' non-generic method beats a generic one, and any other tie is an AmbiguousMatchException.
''' Arguments are converted as NetType.BoxCast converts them. When type is built on _TypeProxyN
''' types, members and argument types are deproxied through typemap before they are scored.
''' </summary>
Friend Class _Binder
  Inherits System.Reflection.Binder

  Private ReadOnly factory_ As NetFactory
  Private ReadOnly typemap_() As Integer
  Private ReadOnly proxied_ As Boolean

  ''' <summary>
  ''' What BindToMethod keeps for ReorderArgumentArray: the caller's own array and the chosen
  ''' member's parameters.
  ''' </summary>
  Private Class BindState
    Public Args() As Object
    Public Params() As ParameterInfo
  End Class

  Public Sub New(ByVal factory As NetFactory, ByVal type As Type, ByVal typemap() As Integer)
    factory_ = factory
    typemap_ = typemap
    proxied_ = type IsNot Nothing AndAlso NetType.Deproxy(type, typemap) IsNot type
  End Sub

  ''' <summary>
  ''' Reached from Type.GetMethod. With no types only members without parameters are candidates.
  ''' A generic method definition is scored with type arguments inferred from types, and the
  ''' definition itself is returned.
  ''' </summary>
  Public Overrides Function SelectMethod(ByVal bindingAttr As BindingFlags, ByVal match() As MethodBase, _
                                         ByVal types() As Type, ByVal modifiers() As ParameterModifier) As MethodBase
    Dim generics() As Type = Nothing
    Return DirectCast(Best(match, DeproxyTypes(types), types.Length = 0, generics), MethodBase)
  End Function

  ''' <summary>
  ''' Reached from Type.GetProperty; properties are chosen by their index parameter types.
  ''' </summary>
  Public Overrides Function SelectProperty(ByVal bindingAttr As BindingFlags, ByVal match() As PropertyInfo, _
                                           ByVal returnType As Type, ByVal indexes() As Type, _
                                           ByVal modifiers() As ParameterModifier) As PropertyInfo
    Dim generics() As Type = Nothing
    Return DirectCast(Best(match, DeproxyTypes(indexes), False, generics), PropertyInfo)
  End Function

  ''' <summary>
  ''' Reached from Type.InvokeMember and Activator.CreateInstance: chooses by the arguments' runtime
  ''' types (Nothing is an untyped argument, like Object), then gives reflection a new array with
  ''' omitted optional arguments filled in and ParamArray arguments packed. ReorderArgumentArray
  ''' puts the caller's array back.
  ''' </summary>
  Public Overrides Function BindToMethod(ByVal bindingAttr As BindingFlags, ByVal match() As MethodBase, _
                                         ByRef args() As Object, ByVal modifiers() As ParameterModifier, _
                                         ByVal culture As CultureInfo, ByVal names() As String, _
                                         ByRef state As Object) As MethodBase
    state = Nothing
    If names IsNot Nothing AndAlso names.Length > 0 Then
      Throw New Exception("Named parameters are not supported.")
    End If
    Dim types(UBound(args)) As Type
    For i As Integer = 0 To UBound(args)
      types(i) = If(args(i) Is Nothing, GetType(Object), args(i).GetType())
    Next
    ' Property accessors are scored through their properties, by the index arguments: a setter's
    ' last argument is the value.
    Dim scored(UBound(match)) As MemberInfo
    For i As Integer = 0 To UBound(match)
      scored(i) = AccessorProperty(match(i))
    Next
    Dim generics() As Type = Nothing
    If scored.Any(Function(mi) mi.MemberType = MemberTypes.Property) Then
      If (bindingAttr And (BindingFlags.SetProperty Or BindingFlags.SetField)) <> 0 AndAlso types.Length > 0 Then
        ReDim Preserve types(UBound(types) - 1)
      End If
    End If
    Dim found As MemberInfo = Best(scored, DeproxyTypes(types), False, generics)
    If found Is Nothing Then
      Throw New MissingMethodException()
    End If
    Dim method As MethodBase = match(Array.IndexOf(scored, found))
    If generics IsNot Nothing Then
      method = DirectCast(method, MethodInfo).MakeGenericMethod(generics)
    End If

    Dim pis() As ParameterInfo = method.GetParameters()
    Dim last As Integer = UBound(pis)
    Dim packs As Boolean = last >= 0 AndAlso NetType.IsParamArray(pis(last)) AndAlso
      Not (args.Length = pis.Length AndAlso args(last) IsNot Nothing AndAlso
           pis(last).ParameterType.IsInstanceOfType(args(last)))
    Dim newargs(last) As Object
    For i As Integer = 0 To last
      If packs AndAlso i = last Then
        Dim et As Type = pis(last).ParameterType.GetElementType()
        Dim arr As Array = Array.CreateInstance(et, Math.Max(args.Length - last, 0))
        For j As Integer = 0 To arr.Length - 1
          Dim o As Object = args(last + j)
          If o IsNot Nothing AndAlso Not NetType.IsAssignableFrom(et, o.GetType()) Then
            o = ChangeType(o, et, culture)
          End If
          arr.SetValue(o, j)
        Next
        newargs(i) = arr
      ElseIf i < args.Length Then
        newargs(i) = args(i)
      Else
        newargs(i) = pis(i).DefaultValue
      End If
    Next
    state = New BindState With {.Args = args, .Params = pis}
    args = newargs
    Return method
  End Function

  ''' <summary>
  ''' Gives the caller's array back, with the values of ByRef parameters copied into it; every
  ''' other argument keeps the value the caller passed.
  ''' </summary>
  Public Overrides Sub ReorderArgumentArray(ByRef args() As Object, ByVal state As Object)
    Dim bs As BindState = DirectCast(state, BindState)
    For i As Integer = 0 To Math.Min(UBound(bs.Args), UBound(bs.Params))
      If bs.Params(i).ParameterType.IsByRef Then
        bs.Args(i) = args(i)
      End If
    Next
    args = bs.Args
  End Sub

  ''' <summary>
  ''' Reached from Type.InvokeMember when several fields share the name: the field of the most
  ''' derived type that takes the value, or of the most derived type when none takes it.
  ''' </summary>
  Public Overrides Function BindToField(ByVal bindingAttr As BindingFlags, ByVal match() As FieldInfo, _
                                        ByVal value As Object, ByVal culture As CultureInfo) As FieldInfo
    Dim setting As Boolean = (bindingAttr And BindingFlags.SetField) <> 0
    Dim best As FieldInfo = Nothing
    Dim bestfits As Boolean = False
    For Each fi As FieldInfo In match
      Dim fits As Boolean = Not setting OrElse value Is Nothing OrElse
        NetType.IsAssignableFrom(fi.FieldType, value.GetType())
      If best Is Nothing OrElse (fits AndAlso Not bestfits) OrElse
         (fits = bestfits AndAlso fi.DeclaringType.IsSubclassOf(best.DeclaringType)) Then
        best = fi
        bestfits = fits
      End If
    Next
    Return best
  End Function

  ''' <summary>
  ''' Converts an argument reflection cannot pass as it is: Nullable as its underlying type, enums
  ''' through Enum.ToObject, op_Implicit/op_Explicit, IntPtr and UIntPtr from integers, other value
  ''' types (a one-character String to Char among them) through Convert.ChangeType, and reference
  ''' and delegate types through NetFactory.Cast.
  ''' </summary>
  Public Overrides Function ChangeType(ByVal value As Object, ByVal type As Type, ByVal culture As CultureInfo) As Object
    If value Is Nothing Then Return Nothing
    If type.IsByRef Then type = type.GetElementType()
    type = NetType.Deproxy(type, typemap_)
    If type.IsInstanceOfType(value) Then Return value
    Return NetType.ConvertValue(factory_, value, If(Nullable.GetUnderlyingType(type), type), typemap_)
  End Function

  ''' <summary>
  ''' The member with the best ScoreMember score for types, or Nothing when none scores. generics
  ''' returns the inferred type arguments when the winner is a generic method definition.
  ''' </summary>
  Private Function Best(ByVal match() As MemberInfo, ByVal types() As Type, ByVal noparams As Boolean, _
                        ByRef generics() As Type) As MemberInfo
    Dim bestmi As MemberInfo = Nothing
    Dim bestscore As Integer = 0
    Dim tie As Boolean = False
    generics = Nothing
    For Each mi As MemberInfo In match
      If noparams AndAlso ParameterCount(mi) <> 0 Then Continue For
      Dim scored As MemberInfo = If(proxied_, NetType.Deproxy(mi, typemap_), mi)
      Dim gts() As Type = Nothing
      Dim m As MethodInfo = TryCast(scored, MethodInfo)
      If m IsNot Nothing AndAlso m.IsGenericMethodDefinition Then
        gts = InferGenericArguments(m, types)
        If gts Is Nothing Then Continue For
      End If
      Dim score As Integer
      Try
        score = _SearchCriteria.ScoreMember(scored, types, gts)
      Catch ex As ArgumentException
        ' MakeGenericMethod refuses type arguments that break the method's constraints.
        Continue For
      End Try
      If score = 0 Then Continue For
      If score > bestscore OrElse (score = bestscore AndAlso generics IsNot Nothing AndAlso gts Is Nothing) Then
        bestscore = score
        bestmi = mi
        generics = gts
        tie = False
      ElseIf score = bestscore AndAlso (generics Is Nothing) = (gts Is Nothing) Then
        tie = True
      End If
    Next
    If tie Then Throw New AmbiguousMatchException()
    Return bestmi
  End Function

  Private Shared Function ParameterCount(ByVal mi As MemberInfo) As Integer
    Select Case mi.MemberType
      Case MemberTypes.Property
        Return DirectCast(mi, PropertyInfo).GetIndexParameters().Length
      Case MemberTypes.Constructor, MemberTypes.Method
        Return DirectCast(mi, MethodBase).GetParameters().Length
    End Select
    Return 0
  End Function

  Private Function DeproxyTypes(ByVal types() As Type) As Type()
    If typemap_ Is Nothing Then Return types
    Return Array.ConvertAll(types, Function(t) NetType.Deproxy(t, typemap_))
  End Function

  ''' <summary>
  ''' The property a get or set accessor belongs to; any other member is returned as it is.
  ''' </summary>
  Private Shared Function AccessorProperty(ByVal mb As MethodBase) As MemberInfo
    If Not mb.IsSpecialName OrElse mb.MemberType <> MemberTypes.Method Then Return mb
    Const all As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or
      BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly
    For Each pi As PropertyInfo In mb.DeclaringType.GetProperties(all)
      For Each accessor As MethodInfo In pi.GetAccessors(True)
        If accessor.MethodHandle.Equals(mb.MethodHandle) Then Return pi
      Next
    Next
    Return mb
  End Function

  ''' <summary>
  ''' Type arguments for a generic method definition read from the argument types, position by
  ''' position, through arrays, ByRef and generic types (the argument's own, its base classes' and
  ''' its interfaces); Nothing when one stays unknown.
  ''' </summary>
  Private Shared Function InferGenericArguments(ByVal m As MethodInfo, ByVal types() As Type) As Type()
    Dim found(UBound(m.GetGenericArguments())) As Type
    Dim pis() As ParameterInfo = m.GetParameters()
    For i As Integer = 0 To Math.Min(UBound(pis), UBound(types))
      Infer(pis(i).ParameterType, types(i), found)
    Next
    If found.Contains(Nothing) Then Return Nothing
    Return found
  End Function

  Private Shared Sub Infer(ByVal pt As Type, ByVal at As Type, ByVal found() As Type)
    If pt.IsByRef Then pt = pt.GetElementType()
    If at.IsByRef Then at = at.GetElementType()
    If pt.IsGenericMethodParameter Then
      If found(pt.GenericParameterPosition) Is Nothing Then found(pt.GenericParameterPosition) = at
    ElseIf pt.IsArray Then
      If at.IsArray AndAlso at.GetArrayRank() = pt.GetArrayRank() Then
        Infer(pt.GetElementType(), at.GetElementType(), found)
      End If
    ElseIf pt.IsGenericType AndAlso pt.ContainsGenericParameters Then
      Dim def As Type = pt.GetGenericTypeDefinition()
      Dim candidates As New List(Of Type)
      Dim bt As Type = at
      While bt IsNot Nothing
        candidates.Add(bt)
        bt = bt.BaseType
      End While
      candidates.AddRange(at.GetInterfaces())
      For Each c As Type In candidates
        If c.IsGenericType AndAlso c.GetGenericTypeDefinition() Is def Then
          Dim pas() As Type = pt.GetGenericArguments()
          Dim aas() As Type = c.GetGenericArguments()
          For j As Integer = 0 To UBound(pas)
            Infer(pas(j), aas(j), found)
          Next
          Return
        End If
      Next
    End If
  End Sub
End Class
