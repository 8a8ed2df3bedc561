Imports System.Dynamic

''' <summary>
''' A dynamic object with named members, the script's structure. It is a view on its dictionary:
''' reads and writes go straight to it, and the member names are its keys in their order. Late
''' binding (CallByName) asks for names ignoring case.
''' </summary>
Friend Class _DynamicStructure
  Inherits DynamicObject

  Private ReadOnly dic_ As IDictionary(Of String, Object)

  ''' <summary>
  ''' The factory is not needed here.
  ''' </summary>
  Friend Sub New(ByVal factory As NetFactory, ByVal dic As IDictionary(Of String, Object))
    dic_ = dic
  End Sub

  ''' <summary>
  ''' Names are separated by spaces, in member order ("X Y"); each takes the value at its
  ''' position, and names without a value (values may be Nothing) hold Nothing.
  ''' </summary>
  Friend Shared Function Create(ByVal factory As NetFactory, ByVal names As String, ByVal values() As Object) As Object
    Dim dic As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Dim n() As String = names.Split(" "c)
    For i As Integer = 0 To UBound(n)
      dic(n(i)) = If(values IsNot Nothing AndAlso i <= UBound(values), values(i), Nothing)
    Next
    Return New _DynamicStructure(factory, dic)
  End Function

  ''' <summary>
  ''' The key for name: the key itself if present, else with ignoreCase the first key equal to it
  ''' ignoring case, else name.
  ''' </summary>
  Private Function Key(ByVal name As String, ByVal ignoreCase As Boolean) As String
    If Not dic_.ContainsKey(name) AndAlso ignoreCase Then
      For Each k As String In dic_.Keys
        If String.Equals(k, name, StringComparison.OrdinalIgnoreCase) Then Return k
      Next
    End If
    Return name
  End Function

  Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
    Return dic_.TryGetValue(Key(binder.Name, binder.IgnoreCase), result)
  End Function

  ''' <summary>
  ''' A name not yet present is added as a new member.
  ''' </summary>
  Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
    dic_(Key(binder.Name, binder.IgnoreCase)) = value
    Return True
  End Function

  Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
    Return dic_.Keys
  End Function
End Class

''' <summary>
''' A dynamic object over an array of values, the script's array made by CreateDynamic with no
''' names. It answers Length, and the empty name (the default member) gives the array itself, so
''' CallByName(a, "", CallType.Get, i) reads element i.
''' </summary>
Friend Class _DynamicArray
  Inherits DynamicObject

  Private ReadOnly values_ As Object()

  Private Sub New(ByVal values() As Object)
    values_ = values
  End Sub

  ''' <summary>
  ''' values Nothing (what NetBox.Values gives for no arguments) makes an empty array. The factory
  ''' is not needed here.
  ''' </summary>
  Friend Shared Function Create(ByVal factory As NetFactory, ByVal values() As Object) As Object
    Return New _DynamicArray(If(values, New Object() {}))
  End Function

  Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
    If binder.Name = "" Then
      result = values_
      Return True
    End If
    If String.Equals(binder.Name, "Length", If(binder.IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)) Then
      result = values_.Length
      Return True
    End If
    Return False
  End Function
End Class
