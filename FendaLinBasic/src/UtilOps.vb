''' <summary>
''' The operators and built-in functions the script applies to .NET values. Each X_ is the Visual
''' Basic operator or function of that name on Object, late bound, so the Visual Basic runtime picks
''' the operation from the values' types at run time.
''' </summary>
Friend Module Util

  Function Pow_(a As Object, b As Object) As Object
    Return a ^ b
  End Function

  Function Mul_(a As Object, b As Object) As Object
    Return a * b
  End Function

  Function Div_(a As Object, b As Object) As Object
    Return a / b
  End Function

  Function IDv_(a As Object, b As Object) As Object
    Return a \ b
  End Function

  Function Mod_(a As Object, b As Object) As Object
    Return a Mod b
  End Function

  Function Add_(a As Object, b As Object) As Object
    Return a + b
  End Function

  Function Sub_(a As Object, b As Object) As Object
    Return a - b
  End Function

  Function Shl_(a As Object, b As Object) As Object
    Return a << b
  End Function

  Function Shr_(a As Object, b As Object) As Object
    Return a >> b
  End Function

  Function LT_(a As Object, b As Object) As Object
    Return a < b
  End Function

  Function LE_(a As Object, b As Object) As Object
    Return a <= b
  End Function

  Function GT_(a As Object, b As Object) As Object
    Return a > b
  End Function

  Function GE_(a As Object, b As Object) As Object
    Return a >= b
  End Function

  Function EQ_(a As Object, b As Object) As Object
    Return a = b
  End Function

  Function NE_(a As Object, b As Object) As Object
    Return a <> b
  End Function

  Function And_(a As Object, b As Object) As Object
    Return a And b
  End Function

  ' Both operands come here already evaluated, so nothing is short-circuited.
  Function AndAlso_(a As Object, b As Object) As Object
    Return a AndAlso b
  End Function

  Function Or_(a As Object, b As Object) As Object
    Return a Or b
  End Function

  Function OrElse_(a As Object, b As Object) As Object
    Return a OrElse b
  End Function

  Function Xor_(a As Object, b As Object) As Object
    Return a Xor b
  End Function

  Function Cat_(a As Object, b As Object) As Object
    Return a & b
  End Function

  Function Is_(a As Object, b As Object) As Object
    Return a Is b
  End Function

  Function IsNot_(a As Object, b As Object) As Object
    Return a IsNot b
  End Function

  Function Like_(a As Object, b As Object) As Object
    Return a Like b
  End Function

  Function Abs_(v As Object) As Object
    Return Math.Abs(v)
  End Function

  Function Asc_(v As Object) As Object
    Return Asc(v)
  End Function

  Function AscW_(v As Object) As Object
    Return AscW(v)
  End Function

  Function Atan_(v As Object) As Object
    Return Math.Atan(v)
  End Function

  Function Chr_(v As Object) As Object
    Return Chr(v)
  End Function

  Function ChrW_(v As Object) As Object
    Return ChrW(v)
  End Function

  Function Cos_(v As Object) As Object
    Return Math.Cos(v)
  End Function

  Function Exp_(v As Object) As Object
    Return Math.Exp(v)
  End Function

  Function Fix_(v As Object) As Object
    Return Fix(v)
  End Function

  Function Int_(v As Object) As Object
    Return Int(v)
  End Function

  Function LCase_(v As Object) As Object
    Return LCase(v)
  End Function

  Function Log_(v As Object) As Object
    Return Math.Log(v)
  End Function

  Function LTrim_(v As Object) As Object
    Return LTrim(v)
  End Function

  Function Neg_(v As Object) As Object
    Return -v
  End Function

  Function Not_(v As Object) As Object
    Return Not v
  End Function

  Function Pos_(v As Object) As Object
    Return +v
  End Function

  Function RTrim_(v As Object) As Object
    Return RTrim(v)
  End Function

  Function Sgn_(v As Object) As Object
    Return Math.Sign(v)
  End Function

  Function Sin_(v As Object) As Object
    Return Math.Sin(v)
  End Function

  Function Space_(v As Object) As Object
    Return Space(v)
  End Function

  Function Sqrt_(v As Object) As Object
    Return Math.Sqrt(v)
  End Function

  Function StrReverse_(v As Object) As Object
    Return StrReverse(v)
  End Function

  Function SystemTypeName_(v As Object) As Object
    Return SystemTypeName(v)
  End Function

  Function Tan_(v As Object) As Object
    Return Math.Tan(v)
  End Function

  Function Trim_(v As Object) As Object
    Return Trim(v)
  End Function

  Function UCase_(v As Object) As Object
    Return UCase(v)
  End Function

  Function VBTypeName_(v As Object) As Object
    Return VbTypeName(v)
  End Function

  ''' <summary>
  ''' Combines target with value for a late-bound compound assignment (target op= value). The
  ''' kind is the low nibble of InvokeKind, and every kind above VbLet (2) comes here;
  ''' kind - 3 is the assign opnum of NetBox.ExecAssignOp, which does the work, so 3 +=,
  ''' 4 -=, 5 *=, 6 /=, 7 \=, 8 ^=, 9 &lt;&lt;=, 10 &gt;&gt;=, 11 &amp;=. Any other kind throws.
  ''' </summary>
  Sub SetOp_(op As Integer, ByRef target As Object, value As Object)
    Dim box As New NetBox(Nothing, target)
    box.ExecAssignOp(CShort(op - 3), New NetBox(Nothing, value))
    target = box.GetValueRaw()
  End Sub

End Module
