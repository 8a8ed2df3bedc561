Imports System.Reflection
Imports System.Runtime.InteropServices

' Note: SearchCritera can find constructors (names = .ctor)
Friend Class _SearchCriteria
  Private types_() As Type
  Private generictypes_() As Type
  Private names_() As String
  Private strictenum_ As Boolean
  Private needparams_ As Boolean
  Private anypossible_ As Boolean

  ' These arrays define the default and unsigned promotion lists
  ' (for each typecode, list which typecodes can be promoted to it).
  Private Shared ReadOnly promote_(TypeCode.String) As TypeCode
  Private Shared ReadOnly upromote_(TypeCode.String) As TypeCode
  Private Shared ReadOnly demote_(TypeCode.String) As TypeCode
  Private Shared ReadOnly udemote_(TypeCode.String) As TypeCode
  Private Shared ReadOnly typecodescore_(TypeCode.String) As Integer
  ''' <summary>
  ''' Entries not set here stay TypeCode.Empty, which ends a chain in PromoteScore. No chain
  ''' loops, e.g. Boolean, SByte, Int16, Int32, Int64, Decimal, Double, Empty. An added entry must
  ''' keep that true, or PromoteScore never returns.
  ''' </summary>
  Shared Sub New()
    promote_(TypeCode.Boolean) = TypeCode.SByte
    promote_(TypeCode.Char) = TypeCode.String
    promote_(TypeCode.SByte) = TypeCode.Int16
    promote_(TypeCode.Byte) = TypeCode.Int16
    promote_(TypeCode.Int16) = TypeCode.Int32
    promote_(TypeCode.UInt16) = TypeCode.Int32
    promote_(TypeCode.Int32) = TypeCode.Int64
    promote_(TypeCode.UInt32) = TypeCode.Int64
    promote_(TypeCode.Int64) = TypeCode.Decimal
    promote_(TypeCode.UInt64) = TypeCode.Decimal
    promote_(TypeCode.Single) = TypeCode.Double
    promote_(TypeCode.Decimal) = TypeCode.Double

    upromote_(TypeCode.Byte) = TypeCode.UInt16
    upromote_(TypeCode.UInt16) = TypeCode.UInt32
    upromote_(TypeCode.UInt32) = TypeCode.UInt64

    demote_(TypeCode.Byte) = TypeCode.SByte
    demote_(TypeCode.Int16) = TypeCode.SByte
    demote_(TypeCode.UInt16) = TypeCode.Int16
    demote_(TypeCode.Int32) = TypeCode.Int16
    demote_(TypeCode.UInt32) = TypeCode.Int32
    demote_(TypeCode.Int64) = TypeCode.Int32
    demote_(TypeCode.UInt64) = TypeCode.Int64
    demote_(TypeCode.Single) = TypeCode.Int64
    demote_(TypeCode.Double) = TypeCode.Single
    demote_(TypeCode.Decimal) = TypeCode.Int64
    demote_(TypeCode.String) = TypeCode.Char

    udemote_(TypeCode.SByte) = TypeCode.Byte
    udemote_(TypeCode.Int16) = TypeCode.UInt16
    udemote_(TypeCode.UInt16) = TypeCode.Byte
    udemote_(TypeCode.Int32) = TypeCode.UInt32
    udemote_(TypeCode.UInt32) = TypeCode.UInt16
    udemote_(TypeCode.Int64) = TypeCode.UInt64
    udemote_(TypeCode.UInt64) = TypeCode.UInt32
    udemote_(TypeCode.Single) = TypeCode.UInt64
    udemote_(TypeCode.Double) = TypeCode.UInt64
    udemote_(TypeCode.Decimal) = TypeCode.UInt64

    ' Used only when the argument type is Object: wider numeric parameters win, Double 800
    ' first, then Single, Decimal and Int64. String 50 and Char 25 come last among those listed,
    ' and TypeCodes not listed here score 0.
    typecodescore_(TypeCode.Boolean) = 100
    typecodescore_(TypeCode.Char) = 25
    typecodescore_(TypeCode.SByte) = 200
    typecodescore_(TypeCode.Byte) = 200
    typecodescore_(TypeCode.Int16) = 300
    typecodescore_(TypeCode.UInt16) = 300
    typecodescore_(TypeCode.Int32) = 400
    typecodescore_(TypeCode.UInt32) = 400
    typecodescore_(TypeCode.Int64) = 500
    typecodescore_(TypeCode.UInt64) = 500
    typecodescore_(TypeCode.Single) = 700
    typecodescore_(TypeCode.Double) = 800
    typecodescore_(TypeCode.Decimal) = 600
    typecodescore_(TypeCode.String) = 50
  End Sub

  Public ReadOnly Property AnyPossible() As Boolean
    Get
      Return anypossible_
    End Get
  End Property
  Public ReadOnly Property NeedGeneric() As Boolean
    Get
      Return generictypes_ IsNot Nothing
    End Get
  End Property
  Public ReadOnly Property Types() As Type()
    Get
      Return types_
    End Get
  End Property

  Public Sub New(ByVal ts() As Type, ByVal generictypes() As Type, ByVal Names() As String, _
                 ByVal StrictEnum As Boolean, ByVal NeedParams As Boolean)
    types_ = ts
    generictypes_ = generictypes
    names_ = Names
    strictenum_ = StrictEnum
    needparams_ = NeedParams
  End Sub

  Public Function FindBest(ByVal mis() As MemberInfo) As MemberInfo
    Dim bestscore As Integer
    Dim bestmi As MemberInfo
    Dim mi As MemberInfo
    Dim pt() As Type
    Dim i As Integer
    Dim score As Integer

    bestmi = Nothing
    ' Only a strictly higher score replaces the best, so among equal scores the first member in
    ' mis wins. A member scoring 0 is never chosen.
    For Each mi In mis
      score = MatchScore(mi, Nothing)
      If score > bestscore Then
        bestscore = score
        bestmi = mi
      End If
    Next mi
    ' If a match was found, just return bestmi
    If bestmi IsNot Nothing OrElse generictypes_ IsNot Nothing Then Return bestmi

    ' Make a copy of the original types (it will be changed as a side-effect
    ' of MatchScore())
    pt = Nothing
    ' The loop below overwrites types_ element by element, and MatchScore reads types_, so this copy
    ' is what types_ is set back to afterwards.
    ReDim pt(types_.Length - 1)

    Array.Copy(types_, pt, types_.Length)

    ' Otherwise, reset the types to object and try to find a best match
    ' without the type constraints.  This will match methods whose structure
    ' is correct but whose types are more restrictive than the types that were
    ' passed.
    For i = 0 To types_.Length - 1
      types_(i) = GetType(Object)
    Next i
    For Each mi In mis
      score = MatchScore(mi, Nothing)
      If score > bestscore Then
        bestscore = score
        bestmi = mi
      End If
    Next mi

    ' Set types back to original values
    types_ = pt

    Return bestmi
  End Function

  Public Function Match(ByVal mi As MemberInfo, ByVal generictypes() As Type) As Boolean
    If MatchScore(mi, generictypes) > 0 Then Return True

    ' Tell caller if there was only a parameter mismatch, which could be caused by
    ' an implicit coercion.  In this case, the caller should retry the search
    ' without type restrictions.
    If needparams_ Then Return False
    ' anypossible_ is never cleared, so once any member fails on types alone it stays True for
    ' the life of this object.
    anypossible_ = True

    Return False
  End Function

  Public Function MatchScore(ByVal mi As MemberInfo, ByVal generictypes() As Type) As Integer
    If names_ IsNot Nothing AndAlso names_.Length > 0 Then
      Return 0
    End If
    Return ScoreMember(mi, types_, generictypes, strictenum_, needparams_)
  End Function

  Public Shared Function ScoreMember(ByVal mi As MemberInfo, ByVal types() As Type, _
                                 ByVal generictypes() As Type, _
                                 Optional ByVal strictenum As Boolean = False, _
                                 Optional ByVal needparams As Boolean = False) As Integer
    Dim pis() As ParameterInfo = Nothing
    Dim varargs As Boolean, startvarargs As Integer
    Dim pt(), apt() As Type
    ' score starts at 2,000,000,000 because 0 means "rejected"; every penalty is subtracted from
    ' it, so any accepted member stays above zero. The largest per-argument cost is 3,000,000,
    ' so about 660 arguments fit before the score reaches zero, and the start stays below
    ' Integer.MaxValue.
    Dim score As Integer

    Select Case mi.MemberType
      Case MemberTypes.Constructor
        If generictypes IsNot Nothing Then Return 0
        pis = DirectCast(mi, ConstructorInfo).GetParameters()
      Case MemberTypes.Method
        Dim m As MethodInfo
        m = DirectCast(mi, MethodInfo)
        ' Property accessors, operators and event accessors have special names; properties are
        ' matched through their PropertyInfo instead.
        If m.IsSpecialName Then Return 0
        If generictypes IsNot Nothing Then
          If Not m.IsGenericMethodDefinition OrElse _
             m.GetGenericArguments().Length <> generictypes.Length Then Return 0
          m = m.MakeGenericMethod(generictypes)
        ElseIf m.ContainsGenericParameters Then
          ' An open generic method cannot be scored without type arguments.
          Return 0
        End If

        pis = m.GetParameters()
      Case MemberTypes.Field
        If generictypes IsNot Nothing Then Return 0
        ' A field has no parameters, so it matches only when no arguments are passed.
        pis = New ParameterInfo() {}
      Case MemberTypes.Property
        If generictypes IsNot Nothing Then Return 0
        Dim pi As PropertyInfo
        pi = DirectCast(mi, PropertyInfo)
        If pi.IsSpecialName Then Return 0
        pis = pi.GetIndexParameters()
    End Select

    If pis Is Nothing Then Return 0
    ' Only checks that the member takes parameters; argument types are not compared, and 1 is
    ' the sole accepted score.
    If needparams Then Return If(pis.Length > 0, 1, 0)

    varargs = pis.Length > 0 AndAlso NetType.IsParamArray(pis(UBound(pis)))

    ' If too many parameters passed and target method does not permit varargs
    ' then reject
    If Not varargs AndAlso types.Length > pis.Length Then Return 0

    startvarargs = pis.Length
    If varargs Then startvarargs -= 1

    ' Reject if too few parameters passed and the next parameter in the target
    ' method is not optional.  Type checking will catch all other cases of 
    ' too few parameters.
    If types.Length < startvarargs AndAlso Not pis(types.Length).IsOptional Then _
      Return 0

    ' Create arrays of param types and arg types.
    pt = Nothing
    apt = Nothing
    ' Sized by the passed arguments, not the parameters, so omitted optional parameters are not
    ' scored.
    ReDim apt(types.Length - 1)
    ReDim pt(UBound(apt))

    ' Loop to copy the arrays
    For i As Integer = 0 To Math.Min(UBound(apt), startvarargs - 1)
      apt(i) = types(i)
      pt(i) = pis(i).ParameterType
      ' A ByRef parameter is compared by its element type unless the argument type is ByRef as
      ' well.
      If pt(i).IsByRef AndAlso Not apt(i).IsByRef Then
        pt(i) = pt(i).GetElementType()
      End If
    Next

    ' Loop through apt, checking each argument
    score = 2000000000

    ' Check types of varargs
    If varargs Then
      ' Exactly one argument sits in the ParamArray position and it is an array: it is scored
      ' against the array parameter itself and skips the expanded-form penalty.
      If UBound(apt) = startvarargs AndAlso types(startvarargs).IsArray Then
        ' Special case for pattern array()
        apt(startvarargs) = types(startvarargs)
        pt(startvarargs) = pis(startvarargs).ParameterType
      Else
        ' The expanded form costs 10,000,000 even when no argument fills the ParamArray, so an
        ' overload with the same leading parameters and no ParamArray wins.
        score -= 10000000
        If UBound(apt) >= startvarargs Then
          Dim parampt As Type
          parampt = pis(startvarargs).ParameterType.GetElementType()
          For i As Integer = startvarargs To UBound(apt)
            apt(i) = types(i)
            pt(i) = parampt
          Next i
        End If
      End If
    End If

    ' Per-argument costs, cheapest first: exact type 0, assignable 100, numeric promotion about
    ' 10,100, IsConvertableFrom 20,000, numeric demotion about 100,100, fallback to
    ' Single/Double 101,000, untyped argument about 1,000,000, System.Array to an array
    ' 1,000,000, Object parameter 2,000,000, delegate parameter 3,000,000. The order of the
    ' branches decides which one applies, so a pair that passes IsAssignableFrom never reaches
    ' the numeric tables.
    For i As Integer = 0 To UBound(apt)
      Dim parampt As Type, argpt As Type
      parampt = pt(i)
      argpt = apt(i)

      If argpt IsNot parampt OrElse (argpt IsNot GetType(Object) AndAlso _
         parampt Is GetType(Object)) Then
        If strictenum AndAlso parampt.IsEnum Then Return 0

        If NetType.IsDelegate(parampt) Then
          If argpt IsNot GetType(Object) AndAlso _
             Not NetType.IsDelegate(argpt) AndAlso _
             argpt.FullName <> "FendaLin.Basic._Delegate" Then _
            Return 0
          score -= 3000000
        Else
          If argpt.FullName = "FendaLin.Basic._Delegate" Then Return 0

          ' e.g. an Object argument against a Double parameter scores 800 - 1,000,000 =
          ' -999,200, and against a class-typed parameter -1,000,000.
          If argpt Is GetType(Object) Then
            Dim si As Integer
            si = typecodescore_(Type.GetTypeCode(parampt))
            score += si - 1000000
          ElseIf parampt IsNot GetType(Object) AndAlso _
                 NetType.IsAssignableFrom(parampt, argpt) Then
            score -= 100

            ' Check IConvertible here in order to favor assignable types
            ' over IConvertable types.
          ElseIf NetType.IsConvertableFrom(parampt, argpt) Then
            score -= 20000

          ElseIf argpt Is GetType(System.Array) AndAlso parampt.IsArray Then
            score -= 1000000

          ElseIf parampt Is GetType(Object) Then
            score -= 2000000

          Else
            Dim si As Integer
            si = IntrinsicScore(parampt, argpt)
            ' If the method param and the arg type do not match,
            ' then reject
            If si = 0 Then
              Return 0
            End If

            score += si

            ' Mismatched enum types count against score
            If parampt.IsEnum <> argpt.IsEnum Then
              score += -20000
            End If
          End If
        End If
      End If
    Next

    ' Favor target methods with less parameters.
    score -= pis.Length

    ' Fewer parameters break ties, e.g. the same arguments matching overloads with and without a
    ' trailing optional parameter.
    Return score
  End Function

  Public Function Search(ByVal t As Type, ByVal MemberName As String, ByVal bf As BindingFlags) As MemberInfo()
    If (bf And BindingFlags.CreateInstance) <> 0 Then
      ' CreateInstance always searches constructors, whatever name was passed; an empty name on
      ' an array type searches GetValue for indexing.
      MemberName = ".ctor"
    ElseIf MemberName = "" AndAlso t.IsArray Then
      MemberName = "GetValue"
    End If

    Dim mis() As MemberInfo = Array.FindAll(t.GetMember(MemberName, bf), _
                                            Function(mi As MemberInfo) Match(mi, generictypes_))
    If generictypes_ Is Nothing Then Return mis

    ' Instantiate the generic methods that were found
    Dim res As New List(Of MemberInfo)
    For i As Integer = 0 To UBound(mis)
      ' Match rejects constructors, fields and properties when generic types are given, so every
      ' member here is a method.
      Dim m As MethodInfo = DirectCast(mis(i), MethodInfo)
      ' MakeGenericMethod throws when the type arguments violate the method's constraints; such
      ' methods are left out of the result.
      Try
        m = m.MakeGenericMethod(generictypes_)
        res.Add(m)
      Catch ex As Exception
      End Try
    Next i
    Return res.ToArray()
  End Function

  Private Shared Function IntrinsicScore(ByVal paramtype As Type, ByVal argtype As Type) As Integer
    ' Nullable parameters and arguments are scored as their underlying types, e.g. Integer? as
    ' Integer.
    If NetType.IsNullableType(paramtype) Then paramtype = Nullable.GetUnderlyingType(paramtype)
    If NetType.IsNullableType(argtype) Then argtype = Nullable.GetUnderlyingType(argtype)

    Dim paramtypecode As TypeCode, typecode As TypeCode
    paramtypecode = Type.GetTypeCode(paramtype)
    typecode = Type.GetTypeCode(argtype)

    ' Try to convert the argument to the param type
    Dim isunsigned As Boolean
    Dim i As Integer
    isunsigned = _SearchCriteria.IsUnsigned(paramtypecode)
    ' Promotion costs 100 per step plus 10,000, e.g. Int32 to Int64 gives -10,100 and Int32 to
    ' Double gives -10,300 (Int64, Decimal, Double). Demotion costs 100 per step plus 100,000,
    ' e.g. Int64 to Int16 gives -100,200. An unsigned parameter uses the unsigned tables, so
    ' Int32 to UInt32 is a demotion scoring -100,100.
    i = PromoteScore(DirectCast(IIf(isunsigned, upromote_, promote_), TypeCode()), typecode, paramtypecode)
    If i < 0 Then Return i - 10000

    i = PromoteScore(DirectCast(IIf(isunsigned, udemote_, demote_), TypeCode()), typecode, paramtypecode)
    If i < 0 Then Return i - 100000

    Select Case typecode
      Case TypeCode.Char, TypeCode.String
        ' Char and String arguments never convert to numeric parameters here.
        Return 0

      Case Else
        ' i is 0 here, so this is always -101,000. That is below the deepest demotion chain
        ' (Double to SByte, 5 steps, -100,500), so any other non-text type code, e.g. DateTime,
        ' binds to Single or Double only as a last resort.
        If paramtypecode = TypeCode.Double OrElse paramtypecode = TypeCode.Single Then
          Return i - 101000
        End If
    End Select

    Return 0
  End Function

  Private Shared Function IsUnsigned(ByVal code As TypeCode) As Boolean
    Select Case code
      Case TypeCode.Byte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
        Return True

      Case Else
        Return False
    End Select
  End Function

  Private Shared Function PromoteScore(ByVal promote() As TypeCode, _
                                       ByVal fromtypecode As TypeCode, _
                                       ByVal totypecode As TypeCode) As Integer

    ' Equal type codes return -1 rather than 0, because 0 means "no path". Two different types
    ' with one type code, e.g. an Int32-based enum and Integer, score -10,001 and stay accepted.
    If fromtypecode = totypecode Then Return -1

    Dim score As Integer
    score = 0

    While totypecode <> fromtypecode
      fromtypecode = promote(fromtypecode)
      If fromtypecode = TypeCode.Empty Then Return 0
      score -= 100
    End While

    Return score
  End Function
End Class

Friend Class _TypeProxy
  Private Shared ReadOnly proxytypes_() As Type = New Type() {GetType(_TypeProxy0), _
                                                              GetType(_TypeProxy1), _
                                                              GetType(_TypeProxy2), _
                                                              GetType(_TypeProxy3), _
                                                              GetType(_TypeProxy4), _
                                                              GetType(_TypeProxy5), _
                                                              GetType(_TypeProxy6), _
                                                              GetType(_TypeProxy7)}

  Friend Shared Function GetNextProxyType(ByRef proxyindex As Integer) As Type
    Dim res As Type = GetProxyType(proxyindex)
    proxyindex += 1
    Return res
  End Function

  Friend Shared Function GetProxyType(ByRef proxyindex As Integer) As Type
    ' Eight distinct placeholder types; any index past 7 yields Object.
    If proxyindex >= proxytypes_.Length Then Return GetType(Object)
    Return proxytypes_(proxyindex)
  End Function
End Class
Friend Class _TypeProxy0
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy1
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy2
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy3
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy4
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy5
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy6
  Inherits _TypeProxy
End Class
Friend Class _TypeProxy7
  Inherits _TypeProxy
End Class

Friend Structure _DelegateTarget
  Private m_HandlerType As Type
  Private m_MethodInfo As System.Reflection.MethodInfo
  Private m_ComDelegate As IntPtr

  Public Sub New(ByVal HandlerType As Type, ByVal ComDelegate As IntPtr)
    m_HandlerType = HandlerType
    ' HandlerType must have an Invoke method, as delegate types do; otherwise MethodInfo is
    ' Nothing and the equality and hash members throw.
    m_MethodInfo = HandlerType.GetMethod("Invoke")
    m_ComDelegate = ComDelegate
  End Sub

  Public ReadOnly Property ComDelegate() As IntPtr
    Get
      Return m_ComDelegate
    End Get
  End Property
  Public ReadOnly Property HandlerType() As Type
    Get
      Return m_HandlerType
    End Get
  End Property
  Public ReadOnly Property MethodInfo() As System.Reflection.MethodInfo
    Get
      Return m_MethodInfo
    End Get
  End Property

  Public Overloads Overrides Function GetHashCode() As Integer
    ' Two targets are equal when they share the handler type's Invoke method and the same COM
    ' delegate pointer.
    Return m_MethodInfo.GetHashCode() Xor m_ComDelegate.GetHashCode()
  End Function
  Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
    Return TypeOf obj Is _DelegateTarget AndAlso Equals(CType(obj, _DelegateTarget))
  End Function
  Public Overloads Function Equals(ByVal d As _DelegateTarget) As Boolean
    Return m_MethodInfo.Equals(d.MethodInfo) AndAlso m_ComDelegate.Equals(d.ComDelegate)
  End Function
  Public Overloads Overrides Function ToString() As String
    Return m_MethodInfo.ToString() & " (0x" & Hex(m_ComDelegate.ToInt64()) & ")"
  End Function
End Structure

Public Class _Debug
  Private comcallback_ As ICOMCallback

  Friend Sub New(ByVal comcallback As ICOMCallback)
    comcallback_ = comcallback
  End Sub

  Public Sub Clear()
    comcallback_.DebugClear()
  End Sub
  Public Sub Print(ByVal message As String)
    comcallback_.DebugPrint(message)
    comcallback_.DebugPrintLine()
  End Sub
  Public Sub Print(ByVal format As String, ByVal ParamArray args() As Object)
    comcallback_.DebugPrint(String.Format(format, args))
    comcallback_.DebugPrintLine()
  End Sub
  Public Sub Write(ByVal obj As Object)
    ' Nothing prints nothing, while WriteLine still ends the line.
    If obj IsNot Nothing Then
      comcallback_.DebugPrint(obj.ToString())
    End If
  End Sub
  Public Sub WriteIf(ByVal condition As Boolean, ByVal obj As Object)
    If condition Then Write(obj)
  End Sub
  Public Sub WriteLine(ByVal obj As Object)
    Write(obj)
    comcallback_.DebugPrintLine()
  End Sub
  Public Sub WriteLineIf(ByVal condition As Boolean, ByVal obj As Object)
    If condition Then WriteLine(obj)
  End Sub
End Class

''' <summary>
''' ScoreMember recognises this type by the literal "FendaLin.Basic._Delegate", so renaming it or
''' moving it to another namespace silently breaks delegate matching.
''' </summary>
Friend Class _Delegate
End Class

Friend Class _PendingEvent
  Private Shared ReadOnly pendingeventslock_ As New Object

  Private ReadOnly dw_ As _DelegateWrapper
  Private args_() As Object
  Private ReadOnly ewhstarted_, ewhcompleted_ As System.Threading.EventWaitHandle
  Private aborted_ As Boolean
  Private ex_ As System.Exception
  Private result_ As Object

  Public Shared ReadOnly Property PendingEventsLock() As Object
    Get
      Return pendingeventslock_
    End Get
  End Property
  Public ReadOnly Property Aborted() As Boolean
    Get
      Return aborted_
    End Get
  End Property
  Public Sub New(ByVal dw As _DelegateWrapper, ByVal Args() As Object, _
                 ByVal ewhstarted As System.Threading.EventWaitHandle, _
                 ByVal ewhcompleted As System.Threading.EventWaitHandle)
    dw_ = dw
    args_ = Args
    ewhstarted_ = ewhstarted
    ewhcompleted_ = ewhcompleted
  End Sub

  Public Sub Abort()
    SyncLock pendingeventslock_
      aborted_ = True
    End SyncLock
  End Sub

  Public Sub Invoke()
    ' Without wait handles (events) the call runs unconditionally and Abort has no effect on it.
    If ewhstarted_ IsNot Nothing Then
      SyncLock pendingeventslock_
        ' Checked under the same lock Abort takes, so an event aborted before this point never
        ' runs.
        If aborted_ Then Return
        ewhstarted_.Set()
      End SyncLock
    End If

    Dim ex As System.Exception = Nothing
    Try
      result_ = dw_.InvokeImpl(args_)
    Catch ex
      ' Keep the exception so that InvokeCompleted can rethrow it
      ' on the calling thread.
      ex_ = ex
    End Try

    If ewhcompleted_ IsNot Nothing Then
      SyncLock pendingeventslock_
        If aborted_ Then Return
        ewhcompleted_.Set()
      End SyncLock
    End If
  End Sub
  Public Function InvokeCompleted(ByVal Args() As Object) As Object
    ' The exception was captured on the thread that ran the call; it surfaces here on the
    ' waiting thread.
    If ex_ IsNot Nothing Then Throw ex_

    For i = 0 To Args.Length - 1
      Args(i) = args_(i)
    Next i

    Return result_
  End Function
End Class

Friend Class _DelegateWrapper
  Private factory_ As NetFactory
  Private comdelegate_ As IntPtr
  Private isanevent_ As Boolean
  Private delegate_ As System.Delegate
  Private threadid_ As Integer

  Public Sub New(ByVal factory As NetFactory, ByVal dt As _DelegateTarget, ByVal eventobj As Object)
    factory_ = factory
    comdelegate_ = dt.ComDelegate
    isanevent_ = eventobj IsNot Nothing
    threadid_ = System.Threading.Thread.CurrentThread.ManagedThreadId
    delegate_ = CreateDynamicDelegate(dt.HandlerType, dt.MethodInfo)
    ' Add ref the com delegate so it isn't freed while the
    ' delegate still needs it.
    Marshal.AddRef(comdelegate_)
  End Sub

  Public Sub AddRemoveHandler(ByVal ei As System.Reflection.EventInfo, _
                              ByVal target As Object, ByVal add As Boolean)
    Try
      If [add] Then
        ei.AddEventHandler(target, delegate_)
      Else
        ei.RemoveEventHandler(target, delegate_)
      End If
    Catch ex As Exception
      ' Reflection wraps errors raised by the event's add or remove accessor, so the inner
      ' exception is the one rethrown.
      If ex.InnerException Is Nothing Then Throw

      ex = ex.InnerException
      ' Detect the case where this assembly can't be found by the event
      ' source and then add a more useful message
      Dim fe As System.IO.FileNotFoundException = TryCast(ex, System.IO.FileNotFoundException)
      Dim asname As System.Reflection.AssemblyName = _
        System.Reflection.Assembly.GetExecutingAssembly().GetName()
      If fe IsNot Nothing AndAlso InStr(fe.Message, asname.FullName) > 0 Then
        ex = New Exception("WWB.NET support not available in event source's AppDomain. " & ei.Name)
      End If
      Throw ex
    End Try
  End Sub

  Public Function CreateLinqDelegate() As [Delegate]
    Return Nothing
  End Function

  Public Function CreateDynamicDelegate(ByVal handlertype As Type, ByVal invokemethod As System.Reflection.MethodInfo) As [Delegate]
    Dim returntype As Type = invokemethod.ReturnType

    ' Get delegate parameters
    Dim pis() As ParameterInfo = invokemethod.GetParameters()

    ' The first parameter to the generated function is the _DelegateWrapper, which
    ' is prefixed to the list of delegate parameters.
    Dim types(pis.Length) As Type
    ' e.g. for Sub(sender As Object, e As EventArgs) types is {_DelegateWrapper, Object,
    ' EventArgs} and the args array has length 2.
    types(0) = GetType(_DelegateWrapper)
    For i = 1 To pis.Length
      types(i) = pis(i - 1).ParameterType
    Next i

    ' Create a dynamic method:  In this method we will copy the arguments to
    ' an array of objects.  Then call _DelegateWrapper.Invoke() passing the
    ' args array.  Invoke() will do the work of doing assignment, etc. for
    ' byref parameters.  Finally, the results of Invoke() will typecast to
    ' the proper return type and be returned.
    Dim dm As New System.Reflection.Emit.DynamicMethod("Invoke{DynamicMethod}", _
                                         returntype, types, GetType(_DelegateWrapper))
    Dim ilg As System.Reflection.Emit.ILGenerator
    ilg = dm.GetILGenerator()

    ' Declare local variable args array
    Dim Args As System.Reflection.Emit.LocalBuilder
    Args = ilg.DeclareLocal(GetType(Object))

    ' Loaded first and left under the array-building sequence; it becomes the instance for the
    ' Callvirt to Invoke.
    ilg.Emit(Reflection.Emit.OpCodes.Ldarg_0) ' _DelegateWrapper
    ilg.Emit(System.Reflection.Emit.OpCodes.Ldc_I4, pis.Length)
    ilg.Emit(System.Reflection.Emit.OpCodes.Newarr, GetType(Object))
    ilg.Emit(System.Reflection.Emit.OpCodes.Stloc, Args)

    ' Copy parameters to args array
    For i = 0 To pis.Length - 1
      ilg.Emit(Reflection.Emit.OpCodes.Ldloc, Args)
      ilg.Emit(Reflection.Emit.OpCodes.Ldc_I4, i)
      ilg.Emit(Reflection.Emit.OpCodes.Ldarg, CShort(i + 1))
      Dim ptype As Type = pis(i).ParameterType
      If ptype.IsByRef Then
        ' Dereference byref params
        ptype = ptype.GetElementType()
        ilg.Emit(Reflection.Emit.OpCodes.Ldobj, ptype)
      End If
      If ptype.IsValueType Then
        ilg.Emit(Reflection.Emit.OpCodes.Box, ptype)
      End If
      ilg.Emit(Reflection.Emit.OpCodes.Stelem_Ref)
    Next i

    ' Call _DelegateWrapper.Invoke
    ilg.Emit(System.Reflection.Emit.OpCodes.Ldloc, Args)
    ilg.Emit(Reflection.Emit.OpCodes.Callvirt, s_DynamicInvokeMethodInfo)

    ' Cast return value of _DelegateWrapper.Invoke to appropriate type
    ' (or discard it when the delegate returns nothing)
    If returntype Is GetType(Void) Then
      ilg.Emit(Reflection.Emit.OpCodes.Pop)
    Else
      If returntype.IsValueType Then
        ilg.Emit(System.Reflection.Emit.OpCodes.Unbox_Any, returntype)
      Else
        ilg.Emit(Reflection.Emit.OpCodes.Castclass, returntype)
      End If
    End If

    ' Copy all "ByRef" params from args array back to ByRef parameters
    For i = 0 To pis.Length - 1
      ' Each copy-back sequence leaves the stack as it found it, so the converted return value
      ' stays on top for Ret.
      Dim ptype As Type = pis(i).ParameterType
      If ptype.IsByRef Then
        ilg.Emit(Reflection.Emit.OpCodes.Ldarg, CShort(i + 1))
        ilg.Emit(Reflection.Emit.OpCodes.Ldloc, Args)
        ilg.Emit(Reflection.Emit.OpCodes.Ldc_I4, i)
        ilg.Emit(Reflection.Emit.OpCodes.Ldelem_Ref)
        ptype = ptype.GetElementType()
        If ptype.IsValueType Then
          ilg.Emit(Reflection.Emit.OpCodes.Unbox_Any, ptype)
        End If
        ilg.Emit(Reflection.Emit.OpCodes.Stobj, ptype)
      End If
    Next i

    ' Return results
    ilg.Emit(Reflection.Emit.OpCodes.Ret)

    ' Create delegate instance of handler type
    ' Binding Me closes the delegate over this wrapper, filling the extra first parameter, so
    ' the delegate has exactly the handler type's signature.
    Return dm.CreateDelegate(handlertype, Me)
  End Function


  Public Function GetDelegate() As [Delegate]
    Return delegate_
  End Function

  Public Sub Disconnect()
    ' Gives back the reference taken in New, once: the pointer is forgotten after it.
    If comdelegate_ <> IntPtr.Zero Then
      Marshal.Release(comdelegate_)
      comdelegate_ = IntPtr.Zero
    End If
  End Sub

  Public Function Invoke(ByVal Args() As Object) As Object
    ' Current thread is desired thread, can directly invoke
    If System.Threading.Thread.CurrentThread.ManagedThreadId = threadid_ Then
      ' threadid_ is the thread that created this wrapper; calls from any other thread are
      ' queued for it.
      Return InvokeImpl(Args)
    End If

    ' Cross-thread invoke
    If isanevent_ Then
      ' Events are enqueued directly without synchronization
      factory_.EnqueueEvent(threadid_, Me, Args, Nothing, Nothing)
      ' The raising thread gets Nothing, and no ByRef value is copied back to it.
      Return Nothing
    End If

    ' Synchronized cross thread invocation
    Using ewhstarted As New System.Threading.EventWaitHandle(False, System.Threading.EventResetMode.ManualReset)

      Using ewhcompleted As New System.Threading.EventWaitHandle(False, System.Threading.EventResetMode.ManualReset)
        Dim pe As _PendingEvent
        pe = factory_.EnqueueEvent(threadid_, Me, Args, ewhstarted, ewhcompleted)

        ' Wait at most one second for the invocation to start.
        ' If it hasn't started by then, abort it.
        If Not ewhstarted.WaitOne(1000) Then
          ' An aborted event never runs, so nothing would signal ewhcompleted.
          pe.Abort()
          Return Nothing
        End If

        ewhcompleted.WaitOne()
        Return pe.InvokeCompleted(Args)
      End Using
    End Using
  End Function

  Public Function InvokeImpl(ByVal Args() As Object) As Object
    ' A disconnected wrapper no longer calls the host.
    If comdelegate_ = IntPtr.Zero Then Return Nothing
    Try
      ' Call back to the com callback to invoke the delegate.

      Dim netargs() As INetBox = Nothing
      If Args IsNot Nothing Then
        ' Copy args to netargs
        ReDim netargs(UBound(Args))
        For i As Integer = 0 To UBound(Args)
          netargs(i) = New NetBox(factory_, Args(i))
        Next i
      End If

      ' Invoke the delegate, passing netargs by reference back from callback
      Dim result As INetBox
      ' The callback receives netargs by reference and may replace entries; they are read back
      ' below so ByRef changes reach Args. With Args Nothing, netargs is passed as Nothing.
      result = factory_.GetComCallback().ComDelegateInvoke(comdelegate_, isanevent_, netargs)

      ' Copy back netargs to args
      If Args IsNot Nothing Then
        For i As Integer = 0 To UBound(Args)
          Args(i) = NetBox.Value(netargs(i))
        Next i
      End If

      ' unbox result
      Dim ret As Object = NetBox.Value(result)

      ' unbox result again if it is still boxed
      Dim rnb As INetBox = TryCast(ret, INetBox)
      If rnb IsNot Nothing Then
        Return NetBox.Value(rnb)
      End If

      ' result.  This is normal case
      Return ret
    Catch ex As System.Runtime.InteropServices.COMException
      ' Suppress COM errors for events, and this error code otherwise
      If Not isanevent_ AndAlso ex.ErrorCode <> -2146818086 Then Throw
    Catch ex As Exception
      ' If this is for an event, suppress all errors
      If Not isanevent_ Then Throw
    End Try
    ' Reached only after a suppressed exception: any error for an event, or for other delegates
    ' a COMException with the code tested above.
    Return Nothing
  End Function

  Private Shared ReadOnly s_DynamicInvokeMethodInfo As System.Reflection.MethodInfo

  Shared Sub New()
    ' GetMethod("Invoke") throws AmbiguousMatchException if a second public Invoke overload is
    ' added to this class.
    s_DynamicInvokeMethodInfo = GetType(_DelegateWrapper).GetMethod("Invoke")
  End Sub

End Class

Friend Structure _EventTarget
  Private m_EventInfo As System.Reflection.EventInfo
  Private m_ComDelegate As IntPtr

  Public Sub New(ByVal ei As System.Reflection.EventInfo, ByVal ComDelegate As IntPtr)
    m_EventInfo = ei
    m_ComDelegate = ComDelegate
  End Sub

  Public ReadOnly Property ComDelegate() As IntPtr
    Get
      Return m_ComDelegate
    End Get
  End Property
  Public ReadOnly Property EventInfo() As System.Reflection.EventInfo
    Get
      Return m_EventInfo
    End Get
  End Property

  Public Overloads Overrides Function GetHashCode() As Integer
    ' Equality uses the event and the COM delegate pointer, matching _DelegateTarget.
    Return m_EventInfo.GetHashCode() Xor m_ComDelegate.GetHashCode()
  End Function
  Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
    Return TypeOf obj Is _EventTarget AndAlso Equals(CType(obj, _EventTarget))
  End Function
  Public Overloads Function Equals(ByVal d As _EventTarget) As Boolean
    Return m_EventInfo.Equals(d.EventInfo) AndAlso m_ComDelegate.Equals(d.ComDelegate)
  End Function
  Public Overloads Overrides Function ToString() As String
    Return m_EventInfo.ToString() & " (0x" & Hex(m_ComDelegate.ToInt64()) & ")"
  End Function
End Structure

Public Class DisposableProxy

End Class
