Imports System.Text

''' <summary>
''' The operators the script applies to boxed .NET values, and user-defined operators
''' picked by ValidateDyadicOp.
''' </summary>
Public Class OperatorTests
  ''' <summary>
  ''' xUnit makes a new instance for each test, so no state is shared between operator tests.
  ''' </summary>
  Private ReadOnly host_ As New TestHost()

  ''' <summary>
  ''' Both operands are boxed, the opcode is applied to the left box, and the raw value of the
  ''' resulting box is returned.
  ''' </summary>
  Private Function Dyadic(a As Object, opnum As Short, b As Object) As Object
    Return host_.Box(a).ExecDyadicOp(opnum, host_.Box(b)).GetValueRaw()
  End Function

  Private Function Monadic(opnum As Short, v As Object) As Object
    Return host_.Box(v).ExecMonadicOp(opnum).GetValueRaw()
  End Function

  <Fact>
  Public Sub ExecDyadicOp_AppliesVisualBasicOperators()
    ' 7 \ 2 is 3; 2 ^ 10 gives the Double 1024.0; "ab" & 3 is "ab3"; and "abc" matches the Like
    ' pattern "a*".
    Assert.Equal(Of Object)(3, Dyadic(7, _OpCode.intdivide, 2))
    Assert.Equal(Of Object)(1024.0, Dyadic(2, _OpCode.ExpOp, 10))
    Assert.Equal(Of Object)("ab3", Dyadic("ab", _OpCode.concat, 3))
    Assert.Equal(Of Object)(True, Dyadic("abc", _OpCode.Like, "a*"))
    ' Binary text comparison: "B" (66) sorts before "a" (97).
    Assert.Equal(Of Object)(True, Dyadic("B", _OpCode.lt, "a"))
  End Sub

  <Fact>
  Public Sub ExecMonadicOp_AppliesVisualBasicFunctions()
    ' These opnums are plain numbers; each line pins one opnum to an input and its expected
    ' result, for example 255 gives "FF".
    Assert.Equal(Of Object)(3, Monadic(0, -3))
    Assert.Equal(Of Object)(-2.0, Monadic(23, -2.5))
    Assert.Equal(Of Object)("ABC", Monadic(52, "abc"))
    Assert.Equal(Of Object)("FF", Monadic(24, 255))
  End Sub

  <Fact>
  Public Sub ExecBooleanOp_RefusesOpnumOutsideItsList()
    ' And is an ExecDyadicOp opnum, but not a Boolean operator.
    Assert.Throws(Of InvalidOperationException)(Function() host_.Box(True).ExecBooleanOp(_OpCode.And, host_.Box(True)))
  End Sub

  <Fact>
  Public Sub ExecAssignOp_ChangesTheBoxInPlace()
    Dim box = host_.Box(5)
    box.ExecAssignOp(5, host_.Box(2)) ' 5 is ^= here, not + as in ExecDyadicOp.
    ' 5 ^ 2 gives the Double 25.0, and the result replaces the value inside the same box.
    Assert.Equal(Of Object)(25.0, box.GetValueRaw())
  End Sub

  <Fact>
  Public Sub LateBoundCompoundAssignment_CombinesPropertyWithValue()
    Dim sb As New StringBuilder("abcd")
    Dim nt = host_.Resolve("System.Text.StringBuilder")
    Dim args = {host_.Box(1)}
    Dim ex As INetBox = Nothing
    nt.InvokeMember(host_.Box(sb), host_.Context, "Length", 4, args, Nothing, 0, ex) ' Length -= 1
    Assert.Null(ex)
    ' The property is read, combined with the argument and written back: length 4 minus 1 gives 3,
    ' so "abcd" becomes "abc".
    Assert.Equal("abc", sb.ToString())
    ' The argument box keeps the operand 1; the combined value is stored in the property, not in
    ' args.
    Assert.Equal(Of Object)(1, args(0).GetValueRaw())

    nt.InvokeMember(host_.Box(sb), host_.Context, "Length", 12, args, Nothing, 0, ex)
    ' This failure comes back in ex as an InvalidOperationException instead of being thrown, and
    ' the property is left unchanged.
    Assert.IsType(Of InvalidOperationException)(ex.GetValueRaw())
    Assert.Equal("abc", sb.ToString())
  End Sub

  <Fact>
  Public Sub LateBoundCompoundAssignment_WithIndexStoresAtTheIndex()
    Dim ex As INetBox = Nothing
    Dim list As New List(Of Integer) From {9, 2, 3}
    Dim args = {host_.Box(10), host_.Box(2)} ' l(2) += 10
    ' An empty member name addresses the default indexer; args(0) holds the value to combine and
    ' args(1) the index, so list(2) becomes 3 + 10 = 13.
    host_.Resolve("System.Collections.Generic.List`1[System.Int32]").InvokeMember(host_.Box(list), host_.Context, "", 3, args, Nothing, 0, ex)
    Assert.Null(ex)
    Assert.Equal({9, 2, 13}, list)
    Assert.Equal(Of Object)(10, args(0).GetValueRaw())

    Dim numbers = {5, 8, 7}
    ' An array goes through the same path: numbers(2) becomes 7 + 3 = 10.
    host_.Resolve("System.Int32[]").InvokeMember(host_.Box(numbers), host_.Context, "", 3, {host_.Box(3), host_.Box(2)}, Nothing, 0, ex)
    Assert.Null(ex)
    Assert.Equal({5, 8, 10}, numbers)
  End Sub

  <Fact>
  Public Sub ValidateDyadicOp_BindsUserDefinedOperator()
    Dim dt = host_.Resolve("System.DateTime")
    ' ValidateDyadicOp returns the user-defined subtraction operator of DateTime that takes a
    ' TimeSpan, or Nothing if none fits.
    Dim member = dt.ValidateDyadicOp(_OpCode.minus, host_.Resolve("System.TimeSpan"), 0) ' DateTime - TimeSpan
    Assert.NotNull(member)
    Dim args = {host_.Box(New DateTime(2024, 3, 1)), host_.Box(TimeSpan.FromDays(1))}
    Dim ex As INetBox = Nothing
    ' The operator is Shared, so there is no target and both operands go in args, left first.
    Dim result = member.InvokeMember(Nothing, _VbMember.VbStatic, args, 0, False, ex)
    Assert.Null(ex)
    ' Subtracting one day crosses the month end, so the expected value also depends on the
    ' calendar's leap-year handling.
    Assert.Equal(Of Object)(New DateTime(2024, 2, 29), result.GetValueRaw())

    ' 2.0 * span: the operands are taken in order, so op_Multiply(Double, TimeSpan) is picked.
    member = host_.Resolve("System.Double").ValidateDyadicOp(_OpCode.Times, host_.Resolve("System.TimeSpan"), 0)
    result = member.InvokeMember(Nothing, _VbMember.VbStatic, {host_.Box(2.0), host_.Box(TimeSpan.FromHours(36))}, 0, False, ex)
    Assert.Null(ex)
    ' 2.0 times 36 hours is 72 hours, which equals TimeSpan.FromDays(3).
    Assert.Equal(Of Object)(TimeSpan.FromDays(3), result.GetValueRaw())
  End Sub
End Class
