''' <summary>
''' InvokeKind bits. The low nibble is the access kind (0 to 14), &H20 marks a static call, &H80 a
''' dynamic call that is not a property get, &H7000 the parameter rule; the other flags take
''' single bits of their own.
''' </summary>
Public Enum _VbMember As Short
  VbMethod = 0
  VbGet = 1
  VbLet = 2
  VbConst = &H10
  VbStatic = &H20
  VbDynamic = &H100
  NetDynamic = &H200
  VbExtensions = &H400
End Enum

''' <summary>
''' Operator numbers, the same that NetBox.ExecMonadicOp and ExecDyadicOp take.
''' </summary>
Public Enum _OpCode
  ExpOp = 0
  Times = 1
  divide = 2
  intdivide = 3
  plus = 5
  minus = 6
  leftshift = 7
  rightshift = 8
  lt = 9
  lteq = 10
  gt = 11
  gteq = 12
  eq = 13
  ineq = 14
  [And] = 15
  [Or] = 17
  [Xor] = 19
  concat = 20
  [Like] = 23
  uminus = 37
  [Not] = 38
  uplus = 40
End Enum

''' <summary>
''' Stored in place of a type when a name matches types in more than one place.
''' </summary>
Friend NotInheritable Class _AmbiguousType
End Class
