''' <summary>
''' Dynamic objects made by the factory and reached through boxes, as the host reaches them.
''' </summary>
Public Class DynamicTests
  ''' <summary>
  ''' xUnit makes a new instance for each test, so every test gets its own factory and context.
  ''' </summary>
  Private ReadOnly host_ As New TestHost()

  ''' <summary>
  ''' Names are separated by spaces and paired in order with the boxed values; passing Nothing for
  ''' names makes an array of the values instead.
  ''' </summary>
  Private Function Dyn(names As String, ParamArray values() As Object) As NetBox
    Return DirectCast(host_.Factory.CreateDynamic(names, values.Select(Function(v) host_.Box(v)).ToArray()), NetBox)
  End Function

  <Fact>
  Public Sub CreateDynamic_Structure_ReadsWritesAndListsMembers()
    Dim d = Dyn("X Y", 1, 2)
    Assert.True(d.IsDynamic())
    ' Member lookup ignores case: "x" reads X and "Y" reads what was written as "y".
    Assert.Equal(1, d.GetDynamicField("x").GetValueRaw())
    d.SetDynamicField("y", host_.Box(5))
    Assert.Equal(5, d.GetDynamicField("Y").GetValueRaw())
    ' The names come back in declaration order, each followed by vbCrLf, including the last.
    Assert.Equal("X" & vbCrLf & "Y" & vbCrLf, d.GetDynamicNames())
  End Sub

  <Fact>
  Public Sub CreateDynamic_NoValues_MembersHoldNothing()
    Dim d = Dyn("X")
    ' A member named without a value reads back as Nothing rather than as a box holding Nothing.
    Assert.Null(d.GetDynamicField("X"))
  End Sub

  <Fact>
  Public Sub CreateDynamic_Array_LengthAndElements()
    Dim d = Dyn(Nothing, "a", "b", "c")
    Assert.Equal(3, d.GetDynamicLength())
    ' Indexes start at zero, so 1 reads the second element, "b".
    Assert.Equal(Of Object)("b", d.GetDynamicIndexed(1).GetValueRaw())
  End Sub

  <Fact>
  Public Sub GetDynamic_Dictionary_IsAView()
    Dim dic As New Dictionary(Of String, Object) From {{"Name", "a"}}
    ' GetDynamic over a Dictionary wraps it without copying: the change to the dictionary below is
    ' seen through the box, and writes through the box land in the dictionary.
    Dim d = DirectCast(DirectCast(host_.Box(dic), NetBox).GetDynamic(), NetBox)
    dic("Name") = "b"
    Assert.Equal(Of Object)("b", d.GetDynamicField("name").GetValueRaw())
    d.SetDynamicField("NAME", host_.Box("c"))
    Assert.Equal(Of Object)("c", dic("Name"))
    ' Writing "NAME" updated the existing "Name" key instead of adding a second one, so the
    ' dictionary still has exactly one entry.
    Assert.Single(dic)
  End Sub

  <Fact>
  Public Sub InvokeMember_NetDynamic_ReadsMember()
    Dim d = Dyn("X Y", 1, 2)
    Dim t = d.GetNetType()
    Dim late As Boolean
    ' Validate finds no fixed member on a dynamic object; it returns Nothing and sets late, and
    ' the caller then adds NetDynamic to the flags for InvokeMember.
    Assert.Null(t.Validate(host_.Context, "Y", _VbMember.VbGet, Nothing, Nothing, Nothing, 0, late))
    Assert.True(late)
    Dim hint As Integer, ex As INetBox = Nothing
    Dim r = t.InvokeMember(d, host_.Context, "y", _VbMember.VbGet Or _VbMember.NetDynamic, Nothing, Nothing, hint, ex)
    Assert.Null(ex)
    Assert.Equal(2, r.GetValueRaw())
  End Sub
End Class
