' Wraps one arbitrary .NET object in value_ and exposes it through INetBox and IConvertible, so a
' host can inspect, convert, compute with and iterate the object without knowing its type. Most
' members read value_, do the work with VB runtime helpers, Util, reflection or CallByName, and
' pass any object result to factory_.CreateBox as a new box. The factory given to the constructor
' is therefore reused by every box produced this way, and also decides which events and dynamic
' members may be reached. Indexed reads of value-type elements through GetIndexed2 remember their
' array and indexes, so FixIndexedArray can later store a changed value back. For events,
' ManageNetDelegates runs on the EventInfo box that GetEventInfo returns, and the wrapper box it
' yields is what AddRemoveHandler expects.
Imports System.Text
Imports System.Reflection
Imports System.Dynamic
Public Class NetBox
    Inherits NetDef
    Implements INetBox, IConvertible

    Friend Sub New(ByVal factory As NetFactory, ByVal value As Object)
        factory_ = factory
        SetValue(value)
    End Sub

    ''' <summary>
    ''' Boxes an exception; with useInner the loop walks InnerException down to the innermost one,
    ''' so a chain A→B→C stores C, while a lone exception is stored as it is.
    ''' </summary>
    Friend Sub New(ByVal factory As NetFactory, ByVal excep As Exception, ByVal useInner As Boolean)
        factory_ = factory
        If useInner Then
            Do While (excep.InnerException IsNot Nothing)
                excep = excep.InnerException
            Loop
        End If
        SetValue(excep)
    End Sub

    ''' <summary>
    ''' Any NetBox is compared by its wrapped value through the typed overload; any other object
    ''' goes to the base comparison.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim box As NetBox = TryCast(obj, NetBox)
        If (box IsNot Nothing) Then Return Equals(box)

        Return MyBase.Equals(obj)
    End Function

    ''' <summary>
    ''' A Nothing box argument yields Nothing from Value, so a box wrapping Nothing equals both
    ''' another Nothing-box and a Nothing argument.
    ''' </summary>
    Public Overloads Function Equals(ByVal box As NetBox) As Boolean
        If (value_ Is Nothing) Then Return (Value(box) Is Nothing)

        Return value_.Equals(Value(box))
    End Function

    ''' <summary>
    ''' Hashing follows the wrapped value, so boxes that compare equal by a non-null value also hash
    ''' alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If (value_ Is Nothing) Then Return MyBase.GetHashCode

        Return value_.GetHashCode
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty string, for an empty box; ToString2 is the variant that yields
    ''' readable text.
    ''' </summary>
    Public Overrides Function ToString() As String
        If value_ Is Nothing Then Return Nothing
        Return value_.ToString
    End Function

    ''' <summary>
    ''' Null-tolerant unwrapping helper used by every method that takes a box argument; a missing
    ''' box reads as Nothing.
    ''' </summary>
    Friend Shared Function Value(ByVal box As INetBox) As Object
        If (box Is Nothing) Then Return Nothing
        Return box.GetValueRaw()
    End Function

    ''' <summary>
    ''' Unwraps each box in order; both a Nothing array and an empty array give Nothing rather than
    ''' a zero-length array.
    ''' </summary>
    Friend Shared Function Values(ByVal boxes() As INetBox) As Object()
        If (boxes Is Nothing) Then Return Nothing
        If (boxes.Length = 0) Then Return Nothing

        Dim obj As Object() = Nothing
        ReDim obj(UBound(boxes))
        For i As Integer = 0 To UBound(boxes)
            obj(i) = Value(boxes(i))
        Next
        Return obj
    End Function

    ''' <summary>
    ''' Prepends the single box to the list: with three boxes the result has five slots, box first;
    ''' with boxes Nothing, u is -1, so ReDim obj(0) leaves just the first value.
    ''' </summary>
    Friend Shared Function Values(ByVal box As INetBox, ByVal boxes() As INetBox) As Object()
        Dim obj As Object() = Nothing

        Dim u As Integer = If(boxes Is Nothing, -1, UBound(boxes))
        ReDim obj(u + 1)
        obj(0) = Value(box)

        For i As Integer = 0 To u
            obj(i + 1) = Value(boxes(i))
        Next
        Return obj
    End Function

    ''' <summary>
    ''' Returns a host-friendly form of the value, unlike GetValueRaw, which returns value_
    ''' unchanged.
    ''' </summary>
    Public Function GetValue() As Object

        If Me.value_ Is Nothing Then Return Nothing

        ' A Char is handed out as a one-character String, e.g. "A"c becomes "A".
        If (Me.GetTypeCode = TypeCode.Char) Then Return CStr(value_)

        'special case for IntPtr because there is no other way to deal with that type.
        If (4 = IntPtr.Size) Then

            'if we are on x32 then it can be converted to Int32
            If (TypeOf Me.value_ Is IntPtr) Then Return CType(Me.value_, IntPtr).ToInt32()
            If (TypeOf Me.value_ Is UIntPtr) Then Return CType(Me.value_, UIntPtr).ToUInt32()
        Else
            'if we are on x64 then it can be converted to Int64.
            If (TypeOf Me.value_ Is IntPtr) Then Return CType(Me.value_, IntPtr).ToInt64()
            If (TypeOf Me.value_ Is UIntPtr) Then Return CType(Me.value_, UIntPtr).ToUInt64()
        End If

        Return value_
    End Function
    Public Sub SetValue(ByVal value As Object) Implements INetBox.SetValue
        Me.value_ = value
    End Sub

    Public Function IsArray() As Boolean
        Return Information.IsArray(Me.value_)
    End Function
    Public Function IsComObject() As Boolean
        Return ((Me.value_ IsNot Nothing) AndAlso (Me.value_.GetType.IsCOMObject))
    End Function
    Public Function IsError() As Boolean
        Return Information.IsError(Me.value_)
    End Function
    Public Function IsMissing() As Boolean
        Return (Me.value_ Is Type.Missing)
    End Function
    Public Function IsNothing() As Boolean
        Return Information.IsNothing(Me.value_)
    End Function
    Public Function IsReference() As Boolean
        Return Information.IsReference(Me.value_)
    End Function
    Public Function IsString() As Boolean
        Return ((Me.value_ IsNot Nothing) AndAlso (TypeOf Me.value_ Is String))
    End Function

    ''' <summary>
    ''' i is a zero-based dimension while Information.LBound counts from 1, so i = 0 asks for rank
    ''' 1.
    ''' </summary>
    Public Function GetLBound(ByVal i As Short) As Integer
        Return Information.LBound(AsArray_, (i + 1))
    End Function

    Public Function GetUBound(ByVal i As Short) As Integer
        Return Information.UBound(AsArray_, (i + 1))
    End Function

    ''' <summary>
    ''' Opnum is a fixed numeric contract with the caller, from 0 (Abs) to 55 (VBTypeName); the
    ''' value_ is only read, and each result goes into a new box.
    ''' </summary>
    Public Function ExecMonadicOp(ByVal Opnum As Short) As INetBox Implements INetBox.ExecMonadicOp
        Dim result As Object = Nothing
        Select Case (Opnum)
            Case 0
                result = Util.Abs_(Me.value_)
            Case 1
                result = Util.Asc_(Me.value_)
            Case 2
                result = Util.AscW_(Me.value_)
            Case 3
                result = Util.Atan_(Me.value_)
            Case 4
                result = CBool(Me.value_)
            Case 5
                result = CByte(Me.value_)
            Case 6
                result = Util.Chr_(Me.value_)
            Case 7
                result = Util.ChrW_(Me.value_)
            Case 8
                result = Util.Cos_(Me.value_)
            Case 9
                result = CSByte(Me.value_)
            Case 10
                result = CShort(Me.value_)
            Case 11
                result = CUShort(Me.value_)
            Case 12
                result = CInt(Me.value_)
            Case 13
                result = CUInt(Me.value_)
            Case 14
                result = CLng(Me.value_)
            Case 15
                result = CULng(Me.value_)
            Case 16
                result = CSng(Me.value_)
            Case 17
                result = CDbl(Me.value_)
            Case 18
                result = CDate(Me.value_)
            Case 19
                result = CDec(Me.value_)
            Case 20
                result = CChar(Me.value_)
            Case 21
                result = CStr(Me.value_)
            Case 22
                result = Util.Exp_(Me.value_)
            Case 23
                result = Util.Fix_(Me.value_)
            Case 24
                result = Hex(Me.value_)
            Case 25
                result = Util.Int_(Me.value_)
            Case 26
                result = Information.IsArray(Me.value_)
            Case 27
                result = IsDate(Me.value_)
            Case 28
                result = IsDBNull(Me.value_)
            Case 29
                result = Information.IsError(Me.value_)
            Case 30
                result = Information.IsNothing(Me.value_)
            Case 31
                result = Information.IsNumeric(Me.value_)
            Case 32
                result = Information.IsReference(Me.value_)
            Case 33
                result = Util.LCase_(Me.value_)
            Case 34
                result = Len(Me.value_)
            Case 35
                result = Util.Log_(Me.value_)
            Case 36
                result = Util.LTrim_(Me.value_)
            Case 37
                result = Util.Neg_(Me.value_)
            Case 38
                result = Util.Not_(Me.value_)
            Case 39
                result = Oct(Me.value_)
            Case 40
                result = Util.Pos_(Me.value_)
            Case 41
                result = Util.RTrim_(Me.value_)
            Case 42
                result = Util.Sgn_(Me.value_)
            Case 43
                result = Util.Sin_(Me.value_)
            Case 44
                result = Util.Space_(Me.value_)
            Case 45
                result = Util.Sqrt_(Me.value_)
            Case 46
                result = Str(Me.value_)
            Case 47
                result = Util.StrReverse_(Me.value_)
            Case 48
                result = Util.SystemTypeName_(Me.value_)
            Case 49
                result = Util.Tan_(Me.value_)
            Case 50
                result = Util.Trim_(Me.value_)
            Case 51
                result = TypeName(Me.value_)
            Case 52
                result = Util.UCase_(Me.value_)
            Case 53
                result = Val(Me.value_)
            Case 54
                result = VarType(Me.value_)
            Case 55
                result = Util.VBTypeName_(Me.value_)
            Case Else
                ' Numbers outside 0..55 are rejected instead of returning an empty box.
                Throw New InvalidOperationException("Unknown monadic opnum.")
        End Select
        Return factory_.CreateBox(result)
    End Function

    ''' <summary>
    ''' Binary operator with value_ as the left operand and the unwrapped Box as the right; a
    ''' Nothing box is used as a Nothing operand.
    ''' </summary>
    Public Function ExecDyadicOp(ByVal Opnum As Short, ByVal Box As INetBox) As INetBox Implements INetBox.ExecDyadicOp
        Dim rvalue As Object = Value(Box)

        Dim result As Object = Nothing
        Select Case (Opnum)
            Case 0
                result = Util.Pow_(Me.value_, rvalue)
            Case 1
                result = Util.Mul_(Me.value_, rvalue)
            Case 2
                result = Util.Div_(Me.value_, rvalue)
            Case 3
                result = Util.IDv_(Me.value_, rvalue)
            Case 4
                result = Util.Mod_(Me.value_, rvalue)
            Case 5
                result = Util.Add_(Me.value_, rvalue)
            Case 6
                result = Util.Sub_(Me.value_, rvalue)
            Case 7
                result = Util.Shl_(Me.value_, rvalue)
            Case 8
                result = Util.Shr_(Me.value_, rvalue)
            Case 9
                result = Util.LT_(Me.value_, rvalue)
            Case 10
                result = Util.LE_(Me.value_, rvalue)
            Case 11
                result = Util.GT_(Me.value_, rvalue)
            Case 12
                result = Util.GE_(Me.value_, rvalue)
            Case 13
                result = Util.EQ_(Me.value_, rvalue)
            Case 14
                result = Util.NE_(Me.value_, rvalue)
            Case 15
                result = Util.And_(Me.value_, rvalue)
            Case 16
                result = Util.AndAlso_(Me.value_, rvalue)
            Case 17
                result = Util.Or_(Me.value_, rvalue)
            Case 18
                result = Util.OrElse_(Me.value_, rvalue)
            Case 19
                result = Util.Xor_(Me.value_, rvalue)
            Case 20
                result = Util.Cat_(Me.value_, rvalue)
            Case 21
                result = Util.Is_(Me.value_, rvalue)
            Case 22
                result = Util.IsNot_(Me.value_, rvalue)
            Case 23
                result = Util.Like_(Me.value_, rvalue)
            Case Else
                Throw New InvalidOperationException("Unknown dyadic opnum.")
        End Select
        Return factory_.CreateBox(result)
    End Function

    ''' <summary>
    ''' Uses the same numbers as ExecDyadicOp for the comparison and logical operators (9–14, 16,
    ''' 18, 21–23) but returns the result directly as Boolean instead of a new box; every other
    ''' number throws.
    ''' </summary>
    Public Function ExecBooleanOp(ByVal Opnum As Short, ByVal Box As INetBox) As Boolean Implements INetBox.ExecBooleanOp
        Dim rvalue As Object = Value(Box)
        Dim result As Boolean = False
        Select Case (Opnum)
            Case 9
                result = Util.LT_(Me.value_, rvalue)
            Case 10
                result = Util.LE_(Me.value_, rvalue)
            Case 11
                result = Util.GT_(Me.value_, rvalue)
            Case 12
                result = Util.GE_(Me.value_, rvalue)
            Case 13
                result = Util.EQ_(Me.value_, rvalue)
            Case 14
                result = Util.NE_(Me.value_, rvalue)
            Case 16
                result = Util.AndAlso_(Me.value_, rvalue)
            Case 18
                result = Util.OrElse_(Me.value_, rvalue)
            Case 21
                result = Util.Is_(Me.value_, rvalue)
            Case 22
                result = Util.IsNot_(Me.value_, rvalue)
            Case 23
                result = Util.Like_(Me.value_, rvalue)
            Case Else
                Throw New InvalidOperationException("Unknown boolean opnum.")
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Compound assignment that replaces value_ in this box; its numbering differs from
    ''' ExecDyadicOp (here 0 is Add, 5 is Pow, 8 is Cat).
    ''' </summary>
    Public Sub ExecAssignOp(ByVal Opnum As Short, ByVal Box As INetBox) Implements INetBox.ExecAssignOp
        Dim rvalue As Object = Value(Box)
        Select Case (Opnum)
            Case 0
                value_ = Util.Add_(Me.value_, rvalue)
            Case 1
                value_ = Util.Sub_(Me.value_, rvalue)
            Case 2
                value_ = Util.Mul_(Me.value_, rvalue)
            Case 3
                value_ = Util.Div_(Me.value_, rvalue)
            Case 4
                value_ = Util.IDv_(Me.value_, rvalue)
            Case 5
                value_ = Util.Pow_(Me.value_, rvalue)
            Case 6
                value_ = Util.Shl_(Me.value_, rvalue)
            Case 7
                value_ = Util.Shr_(Me.value_, rvalue)
            Case 8
                value_ = Util.Cat_(Me.value_, rvalue)
            Case Else
                Throw New InvalidOperationException("Unknown assign opnum.")
        End Select
    End Sub

    ''' <summary>
    ''' Display text for the host: an empty box reads as the word Nothing, and COM objects are shown
    ''' by their VB type name from TypeName.
    ''' </summary>
    Public Function ToString2() As String Implements INetBox.ToString2
        If (value_ Is Nothing) Then Return "Nothing"
        If (IsComObject()) Then Return TypeName(value_)

        Return Me.ToString
    End Function
    ''' <summary>
    ''' value_ must implement IDisposable; otherwise the CType cast throws InvalidCastException
    ''' before Dispose is reached.
    ''' </summary>
    Public Sub Dispose()
        Dim obj As IDisposable = CType(Me.value_, IDisposable)
        obj.Dispose()
    End Sub
    ''' <summary>
    ''' Raw selects the full CLR name, such as System.Int32, instead of the VB name from TypeName,
    ''' such as Integer.
    ''' </summary>
    Public Function GetTypeName(ByVal Raw As Boolean) As String
        If (Me.value_ Is Nothing) Then Return "Nothing"
        If Not Raw Then Return TypeName(value_)

        Return value_.GetType.FullName
    End Function

    ''' <summary>
    ''' indexes holds one zero-based index per dimension and goes straight to Array.GetValue; the
    ''' element is boxed as a new box.
    ''' </summary>
    Public Function GetIndexed(ByVal indexes() As Integer) As INetBox
        Return factory_.CreateBox(AsArray_.GetValue(indexes))
    End Function
    ''' <summary>
    ''' Primitive element types are converted first, so a Double 2.5 stored in an Integer array goes
    ''' through Convert.ChangeType and becomes 2 under its round-half-to-even rule.
    ''' </summary>
    Private Shared Sub SetIndexed(ByVal a As Array, ByVal indexes() As Integer, ByVal value As Object)
        Dim t As Type = a.GetType().GetElementType()

        If (t.IsPrimitive) Then
            value = System.Convert.ChangeType(value, t)
        End If

        a.SetValue(value, indexes)
    End Sub
    Public Sub SetIndexed(ByVal indexes() As Integer, ByVal Box As INetBox)
        SetIndexed(AsArray_, indexes, Value(Box))
    End Sub
    Public Function GetRank() As Integer
        Return AsArray_.Rank
    End Function

    ''' <summary>
    ''' COM objects yield Nothing here; any other value_ must implement IEnumerable, and the
    ''' enumerator is returned in its own box for the Enumerator* calls below.
    ''' </summary>
    Public Function GetEnumerator() As INetBox
        If Me.IsComObject() Then Return Nothing

        Dim col As IEnumerable = CType(value_, IEnumerable)
        Return factory_.CreateBox(col.GetEnumerator)
    End Function
    ''' <summary>
    ''' These three methods expect value_ to be the IEnumerator boxed by GetEnumerator; call
    ''' EnumeratorMoveNext and check it returns True before EnumeratorCurrent.
    ''' </summary>
    Public Sub EnumeratorReset()
        Dim e As IEnumerator = CType(value_, IEnumerator)
        e.Reset()
    End Sub
    Public Function EnumeratorMoveNext() As Boolean
        Dim e As IEnumerator = CType(value_, IEnumerator)
        Return e.MoveNext
    End Function
    Public Function EnumeratorCurrent() As INetBox
        Dim e As IEnumerator = CType(value_, IEnumerator)
        Return factory_.CreateBox(e.Current)
    End Function

    Public Function Copy() As INetBox
        'comobject cannot be copied
        Return factory_.CreateBox(value_)
    End Function

    ''' <summary>
    ''' Me.value_ is the event source object, EventInfoBox holds the EventInfo and NetDelegateBox
    ''' holds the _DelegateWrapper from ManageNetDelegates; Add selects attach or detach.
    ''' </summary>
    Public Sub AddRemoveHandler(ByVal EventInfoBox As INetBox, ByVal NetDelegateBox As INetBox, ByVal Add As Boolean) Implements INetBox.AddRemoveHandler
        Dim wrapper As _DelegateWrapper = CType(NetBox.Value(NetDelegateBox), _DelegateWrapper)
        Dim ei As EventInfo = CType(NetBox.Value(EventInfoBox), EventInfo)
        wrapper.AddRemoveHandler(ei, Me.value_, Add)
    End Sub

    Public Function GetNetType() As INetType
        If Me.value_ Is Nothing Then Return Nothing
        Return factory_.GetNetType(Me.value_.GetType)
    End Function

    ''' <summary>
    ''' The event name is matched case-insensitively among public instance events, inherited ones
    ''' included. An event that is found must pass factory_.IsMemberAllowed, while one that is not
    ''' found is passed to CreateBox as Nothing instead of raising.
    ''' </summary>
    Public Function GetEventInfo(ByVal EventName As String) As INetBox Implements INetBox.GetEventInfo
        Dim t As Type = Me.value_.GetType
        Dim bf As BindingFlags = (BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase Or BindingFlags.FlattenHierarchy)

        Dim ei As EventInfo = t.GetEvent(EventName, bf)
        If (ei IsNot Nothing) Then
            If Not factory_.IsMemberAllowed(t, ei) Then
                Throw New Exception("Event not allowed")
            End If
        End If
        Return factory_.CreateBox(ei)
    End Function

    ''' <summary>
    ''' value_ must be the dictionary that ManageNetDelegates created; it is detached from the box
    ''' before the loop, so the box no longer refers to it even if one Disconnect call throws.
    ''' </summary>
    Public Sub ReleaseNetDelegates() Implements INetBox.ReleaseNetDelegates
        Dim dic As Dictionary(Of _DelegateTarget, _DelegateWrapper) = Nothing
        'could create the dictionary here if null, but then must add IDisposable interface to NetBox
        dic = CType(value_, Dictionary(Of _DelegateTarget, _DelegateWrapper))
        value_ = Nothing 'dict is no longer valid now

        For Each v As _DelegateWrapper In dic.Values
            v.Disconnect()
        Next
    End Sub

    ''' <summary>
    ''' value_ must be an Assembly; the call is forwarded to _DynamicDllManager.CallMain together
    ''' with the DLL name and the command text.
    ''' </summary>
    Public Function CallMain(ByVal DllName As INetDllName, ByVal Command As String) As String
        Return _DynamicDllManager.CallMain(DllName, Command, CType(Me.value_, System.Reflection.Assembly))
    End Function

    ''' <summary>
    ''' The wrapped object must be an Exception; throwing the existing object replaces the stack
    ''' trace it held.
    ''' </summary>
    Public Sub ThrowException()
        Throw CType(Me.value_, Exception)
    End Sub

    ''' <summary>
    ''' Called on a box holding an EventInfo. Box is ByRef: when Nothing, a new wrapper dictionary
    ''' is created and returned through it, so later calls reuse the same dictionary. Wrappers are
    ''' keyed by handler type plus ComDelegate pointer, and a new one is made only when no equal
    ''' _DelegateTarget key exists.
    ''' </summary>
    Public Function ManageNetDelegates(ByRef Box As INetBox, ByVal ComDelegate As IntPtr, ByVal EventBox As INetBox) As INetBox
        Dim et As Type = CType(Me.value_, EventInfo).EventHandlerType

        Dim dic As Dictionary(Of _DelegateTarget, _DelegateWrapper) = Nothing
        If Box Is Nothing Then
            dic = New Dictionary(Of _DelegateTarget, _DelegateWrapper)
            Box = factory_.CreateBox(dic)
        Else
            dic = CType(Value(Box), Dictionary(Of _DelegateTarget, _DelegateWrapper))
        End If

        Dim target As New _DelegateTarget(et, ComDelegate)
        Dim wrapper As _DelegateWrapper = Nothing
        If Not dic.TryGetValue(target, wrapper) Then
            Dim eventObject As Object = NetBox.Value(EventBox)

            'we create the wrapper the first time here, then it gets released when the com client that holds the com delegate calls Release.
            wrapper = New _DelegateWrapper(factory_, target, eventObject)
            dic.Add(target, wrapper)
        End If

        Return factory_.CreateBox(wrapper)
    End Function

    ''' <summary>
    ''' value_ must be a System.Type; it is looked up or registered through the factory with Nothing
    ''' as the second argument.
    ''' </summary>
    Public Function AsNetType() As INetType
        Dim t As Type = CType(Me.value_, Type)
        Return factory_.FindOrCreateNetType(t, Nothing)
    End Function

    ''' <summary>
    ''' Array.GetValue returns a boxed copy of a value-type element, so the new box records this
    ''' array and the indexes; once the copy is changed, FixIndexedArray can write it back. Elements
    ''' of reference type need no link and return unchanged.
    ''' </summary>
    Public Function GetIndexed2(ByVal indexes() As Integer) As INetBox
        Dim box As NetBox = CType(GetIndexed(indexes), NetBox)
        If (box Is Nothing) Then Return box

        If Not Me.value_.GetType.GetElementType.IsValueType Then Return box

        box.indexedarray_ = AsArray_()
        box.indexes_ = indexes
        Return box
    End Function

    Public Function IsDynamic() As Boolean Implements INetBox.IsDynamic
        Return Me.value_ IsNot Nothing AndAlso TypeOf value_ Is System.Dynamic.IDynamicMetaObjectProvider
    End Function

    ''' <summary>
    ''' Reads Result of a typed Task(Of T) through a strongly typed member and returns it as Object;
    ''' reading Result blocks until the task finishes.
    ''' </summary>
    Public Class GetTaskResultHelper(Of T)
        Public Sub New(ByVal task As System.Threading.Tasks.Task(Of T))
            task_ = task
        End Sub
        Private task_ As System.Threading.Tasks.Task(Of T)
        Public Function GetResult() As Object
            Return task_.Result
        End Function
    End Class

    ''' <summary>
    ''' String-keyed dictionaries, such as an ExpandoObject, become a _DynamicStructure over the
    ''' same dictionary; any other value goes through factory_.WrapObject.
    ''' </summary>
    Public Function GetDynamic() As INetBox
        If Me.value_ Is Nothing Then Return Nothing

        Dim dic As IDictionary(Of String, Object) = TryCast(Me.value_, IDictionary(Of String, Object))
        Dim obj As Object = Nothing
        If (dic IsNot Nothing) Then
            obj = New _DynamicStructure(Me.factory_, dic)
        Else
            'this wraps a regular object, primitive types are always wrapped for legacy reasons.
            obj = factory_.WrapObject(Me.value_)
        End If

        Return factory_.CreateBox(obj)
    End Function

    ''' <summary>
    ''' The factory must allow FieldName on the value's type before CallByName reads it as a
    ''' property or field.
    ''' </summary>
    Public Function GetDynamicField(ByVal FieldName As String) As INetBox
        If Not factory_.IsDynamicAllowed(Me.value_.GetType, FieldName) Then
            Throw New Exception("Dynamic method call not allowed.")
        End If

        Return factory_.CreateBox(CallByName(Me.value_, FieldName, CallType.Get))
    End Function

    ''' <summary>
    ''' Arrays are read directly with a single index; any other object is read through its default
    ''' member, which CallByName reaches with an empty name and which must also be allowed by the
    ''' factory.
    ''' </summary>
    Public Function GetDynamicIndexed(ByVal Index As Integer) As INetBox
        Dim obj As Object = Nothing
        Dim ary As Array = TryCast(Me.value_, Array)
        If (ary IsNot Nothing) Then
            obj = ary.GetValue(Index)
        Else
            'this only works if the object is of the right type, otherwise it throws MissingMetadataException
            If Not factory_.IsDynamicAllowed(Me.value_.GetType, String.Empty) Then
                Throw New Exception("Dynamic method call not allowed.")
            End If
            obj = CallByName(Me.value_, String.Empty, CallType.Get, Index)
        End If

        Return factory_.CreateBox(obj)
    End Function

    ''' <summary>
    ''' An empty box gives -1; for arrays Length counts all elements over every dimension, so a 2×3
    ''' array gives 6; other objects need an allowed Length member.
    ''' </summary>
    Public Function GetDynamicLength() As Integer
        If (Me.value_ Is Nothing) Then Return -1

        Dim ary As Array = TryCast(Me.value_, Array)
        If (ary IsNot Nothing) Then Return ary.Length

        If Not factory_.IsDynamicAllowed(Me.value_.GetType, "Length") Then
            Throw New Exception("Dynamic method call not allowed.")
        End If

        Return CInt(CallByName(Me.value_, "Length", CallType.Get))
    End Function

    ''' <summary>
    ''' The parameter expression only satisfies GetMetaObject so the member names can be listed.
    ''' Names come back CRLF-separated with a trailing CRLF, an object with no names gives an empty
    ''' string, and an object that is not dynamic gives Nothing.
    ''' </summary>
    Public Function GetDynamicNames() As String
        Dim s As String = Nothing
        Dim idmp As IDynamicMetaObjectProvider = TryCast(Me.value_, IDynamicMetaObjectProvider)
        If (idmp IsNot Nothing) Then
            Dim p As System.Linq.Expressions.ParameterExpression = System.Linq.Expressions.Expression.Parameter(GetType(Integer))
            Dim dmo As DynamicMetaObject = idmp.GetMetaObject(p)
            s = String.Join(vbCrLf, dmo.GetDynamicMemberNames)

            If Not String.IsNullOrEmpty(s) Then
                s += vbCrLf
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Same permission check as the read path; the value written is the unwrapped Box, Nothing when
    ''' Box is Nothing.
    ''' </summary>
    Public Sub SetDynamicField(ByVal FieldName As String, ByVal Box As INetBox)
        If Not factory_.IsDynamicAllowed(Me.value_.GetType, FieldName) Then
            Throw New Exception("Dynamic method call not allowed.")
        End If
        CallByName(Me.value_, FieldName, CallType.Set, NetBox.Value(Box))
    End Sub

    ''' <summary>
    ''' GetElementType is Nothing for a type that is not an array, pointer or by-ref type, and that
    ''' Nothing is what gets passed to GetNetType.
    ''' </summary>
    Public Function GetElementNetType() As INetType
        If (Me.value_ Is Nothing) Then Return Nothing
        Return factory_.GetNetType(Me.value_.GetType.GetElementType)
    End Function

    ''' <summary>
    ''' An Array is returned as it is; any other value is left to Convert.ChangeType, which succeeds
    ''' only if the value's own conversion can produce an Array.
    ''' </summary>
    Public Function AsArray_() As Array
        Dim ary As Array = TryCast(Me.value_, Array)
        If (ary IsNot Nothing) Then Return ary

        Return CType(System.Convert.ChangeType(Me.value_, GetType(Array)), Array)
    End Function
    Private Function AsArray() As INetBox Implements INetBox.AsArray
        Return factory_.CreateBox(AsArray_)
    End Function

    ''' <summary>
    ''' Only boxes made by GetIndexed2 carry an array link; after value_ changes, for example
    ''' through ExecAssignOp, this stores it back into the original array slot.
    ''' </summary>
    Friend Sub FixIndexedArray()
        If indexedarray_ IsNot Nothing Then
            SetIndexed(indexedarray_, indexes_, value_)
        End If
    End Sub

    Public Function GetValueRaw() As Object Implements INetBox.GetValueRaw
        Return value_
    End Function
    ''' <summary>
    ''' Joins the message chain, e.g. "Outer // Inner Exception: Inner", and turns each CRLF into a
    ''' space so the text stays on one line; values that are not exceptions give Nothing.
    ''' </summary>
    Public Function GetExceptionDesc() As String Implements INetBox.GetExceptionDesc
        Dim ex As Exception = TryCast(value_, Exception)
        If ex Is Nothing Then Return Nothing

        Dim desc As String = ex.Message
        Do Until (ex.InnerException Is Nothing)
            ex = ex.InnerException
            desc += " // Inner Exception: " & ex.Message
        Loop
        desc = desc.Replace(vbCrLf, " ")
        Return desc
    End Function
    ''' <summary>
    ''' Returns 0 for anything that is not a StringBuilder.
    ''' </summary>
    Public Function GetStringBuilderCapacity() As Integer
        Dim sb As StringBuilder = TryCast(value_, StringBuilder)
        If (sb Is Nothing) Then Return 0
        Return sb.Capacity
    End Function

    ''' <summary>
    ''' Replaces the text inside the existing StringBuilder instead of boxing a new one, so every
    ''' holder of that builder sees the new content; values of other types are ignored.
    ''' </summary>
    Public Sub SetStringBuilderValue(ByVal Value As String) Implements INetBox.SetStringBuilderValue
        Dim sb As StringBuilder = TryCast(value_, StringBuilder)
        If (sb Is Nothing) Then Return

        sb.Clear()
        sb.Append(Value)
    End Sub

    ''' <summary>
    ''' Formats under LocaleName by switching the thread's CurrentCulture for the call; an invalid
    ''' name is swallowed and the current culture is used, and Finally restores the original culture
    ''' even if Format throws.
    ''' </summary>
    Public Function Format(ByVal Style As String, ByVal LocaleName As String) As String
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        Try
            System.Globalization.CultureInfo.CurrentCulture = New System.Globalization.CultureInfo(LocaleName)
        Catch
        End Try

        Try
            Return Strings.Format(value_, Style)
        Finally
            System.Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Function

    ''' <summary>
    ''' A task with no Result property, such as a plain Task, returns Nothing. For Task(Of T),
    ''' Result is read late-bound and blocks until the task finishes. When the task faulted or was
    ''' cancelled, the exception is handed back through Ex and the return value is Nothing, so
    ''' callers must check Ex rather than the return value.
    ''' </summary>
    Public Function TaskGetResult(ByRef Ex As INetBox) As INetBox
        Dim tsk As System.Threading.Tasks.Task = CType(value_, System.Threading.Tasks.Task)
        If Not tsk.IsFaulted AndAlso Not tsk.IsCanceled Then

            ' A plain Task has no Result property, so this reflection check separates it from
            ' Task(Of T) before the late-bound read.
            If tsk.GetType().GetProperty("Result") Is Nothing Then
                Return Nothing
            Else
                ' The fault and cancel checks run before this wait, so a task that faults while
                ' Result is blocking throws out of this read instead of filling Ex.
                Return factory_.CreateBox(value_.Result)
            End If

        Else

            'We want to get the inner exception.
            'The description will tell you what operation caused it.
            Dim e As Exception = Nothing
            ' A cancelled task has no Exception, so a generic exception stands in for its
            ' description.
            If (tsk.Exception Is Nothing) Then
                e = New Exception("Task did Not run To completion.")
            ElseIf (tsk.Exception.InnerExceptions.Count = 1) Then
                'the single fault itself gives a better error message than the AggregateException around it.
                e = tsk.Exception.InnerException
            Else
                e = tsk.Exception
            End If

            Ex = factory_.CreateBox(e)
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' IsCompleted is also True for faulted and cancelled tasks, so a True result does not imply a
    ''' usable Result.
    ''' </summary>
    Public Function TaskIsCompleted() As Boolean Implements INetBox.TaskIsCompleted
        Dim tsk As System.Threading.Tasks.Task = CType(Me.value_, System.Threading.Tasks.Task)
        Return tsk.IsCompleted
    End Function

    ''' <summary>
    ''' Produces three CRLF-terminated lines of tab-separated public instance names: fields, then
    ''' properties, then methods. Each name ends in a tab, overloaded methods repeat, and
    ''' special-name methods such as property accessors are left out; an empty box gives an empty
    ''' string rather than three lines.
    ''' </summary>
    Public Function GetNames() As String Implements INetBox.GetNames
        If Me.value_ Is Nothing Then Return String.Empty

        Dim t As Type = Me.value_.GetType
        Dim s As New StringBuilder
        Dim bf As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.FlattenHierarchy

        Dim fields As FieldInfo() = t.GetFields(bf)
        For Each f As FieldInfo In fields
            s.Append(f.Name)
            s.Append(vbTab)
        Next
        s.Append(vbCrLf)

        Dim props As PropertyInfo() = t.GetProperties(bf)
        For Each p As PropertyInfo In props
            s.Append(p.Name)
            s.Append(vbTab)
        Next
        s.Append(vbCrLf)

        Dim meths As MethodInfo() = t.GetMethods(bf)
        For Each m As MethodInfo In meths
            If m.IsSpecialName Then Continue For
            s.Append(m.Name)
            s.Append(vbTab)
        Next
        s.Append(vbCrLf)
        Return s.ToString
    End Function
    ''' <summary>
    ''' Empty stands for a box holding Nothing; GetValue relies on this to recognise Char values.
    ''' </summary>
    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
        If (Me.value_ Is Nothing) Then Return TypeCode.Empty
        Return Type.GetTypeCode(Me.value_.GetType)
    End Function
    ''' <summary>
    ''' Each IConvertible member hands value_ to Convert.ChangeType with the caller's provider, so
    ''' Convert.ToInt32(box) converts the wrapped value rather than the box.
    ''' </summary>
    Public Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
        Return CBool(System.Convert.ChangeType(Me.value_, TypeCode.Boolean, provider))
    End Function
    Public Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
        Return CByte(System.Convert.ChangeType(Me.value_, TypeCode.Byte, provider))
    End Function
    Public Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
        Return CChar(System.Convert.ChangeType(Me.value_, TypeCode.Char, provider))
    End Function
    Public Function ToDateTime(ByVal provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
        Return CDate(System.Convert.ChangeType(Me.value_, TypeCode.DateTime, provider))
    End Function
    Public Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
        Return CDec(System.Convert.ChangeType(Me.value_, TypeCode.Decimal, provider))
    End Function
    Public Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
        Return CDbl(System.Convert.ChangeType(Me.value_, TypeCode.Double, provider))
    End Function
    Public Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
        Return CShort(System.Convert.ChangeType(Me.value_, TypeCode.Int16, provider))
    End Function
    Public Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
        Return CInt(System.Convert.ChangeType(Me.value_, TypeCode.Int32, provider))
    End Function
    Public Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
        Return CLng(System.Convert.ChangeType(Me.value_, TypeCode.Int64, provider))
    End Function
    Public Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
        Return CSByte(System.Convert.ChangeType(Me.value_, TypeCode.SByte, provider))
    End Function
    Public Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
        Return CSng(System.Convert.ChangeType(Me.value_, TypeCode.Single, provider))
    End Function
    Public Overloads Function ToString(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
        Return CStr(System.Convert.ChangeType(Me.value_, TypeCode.String, provider))
    End Function

    Public Function ToType(ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
        Return System.Convert.ChangeType(Me.value_, conversionType, provider)
    End Function

    Public Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
        Return CUShort(System.Convert.ChangeType(Me.value_, TypeCode.UInt16, provider))
    End Function
    Public Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
        Return CUInt(System.Convert.ChangeType(Me.value_, TypeCode.UInt32, provider))
    End Function
    Public Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
        Return CULng(System.Convert.ChangeType(Me.value_, TypeCode.UInt64, provider))
    End Function

    ''' <summary>
    ''' Nullable types report TypeCode.Object, so they are unwrapped and tested again: Nullable(Of
    ''' Integer) tests Int32 and gives True, while Boolean, Char and DateTime give False.
    ''' </summary>
    Friend Shared Function IsNumeric(ByVal t As Type) As Boolean
        Dim code As TypeCode = Type.GetTypeCode(t)
        Select Case code
            Case TypeCode.SByte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte, _
                TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, _
                TypeCode.Decimal
                Return True
            Case Else
                If NetType.IsNullableType(t) Then Return IsNumeric(Nullable.GetUnderlyingType(t))
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Char counts as string-like next to String, matching GetValue, which hands Chars out as
    ''' Strings.
    ''' </summary>
    Friend Shared Function IsString(ByVal t As Type) As Boolean
        Dim code As TypeCode = Type.GetTypeCode(t)
        Select Case code
            Case TypeCode.Char, TypeCode.String
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Supplied once by the constructor and used for every box this box creates and for the event
    ''' and dynamic-member permission checks.
    ''' </summary>
    Private factory_ As NetFactory

    Private value_ As Object
    Private nullablenothing_ As Boolean

    ''' <summary>
    ''' Set only on boxes returned by GetIndexed2; Nothing otherwise, which makes FixIndexedArray do
    ''' nothing.
    ''' </summary>
    Private indexedarray_ As Array
    Private indexes_() As Integer

End Class
