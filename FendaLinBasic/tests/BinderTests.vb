''' <summary>
''' What _Binder carries: early binding (Validate, then INetMember.InvokeMember), late binding
''' (INetType.InvokeMember) and argument conversion.
''' </summary>
Public Class BinderTests
  ''' <summary>
  ''' The enum values as Short, so they can be passed straight to the kind parameters of Validate
  ''' and InvokeMember.
  ''' </summary>
  Private Const VbMethod As Short = _VbMember.VbMethod, VbGet As Short = _VbMember.VbGet, VbLet As Short = _VbMember.VbLet, VbStatic As Short = _VbMember.VbStatic

  ''' <summary>
  ''' Builds one VT per argument type, using 0 where a type is Nothing. It passes Nothing rather
  ''' than an empty array when there are no argument types, and it discards the latebound flag that
  ''' Validate sets.
  ''' </summary>
  Private Shared Function Validate(host As TestHost, t As INetType, name As String, kind As Short, ParamArray types() As INetType) As INetMember
    Dim latebound As Boolean
    Dim vts = types.Select(Function(nt) If(nt Is Nothing, 0, nt.VT())).ToArray()
    Return t.Validate(host.Context, name, kind, If(types.Length = 0, Nothing, types), vts, Nothing, 0, latebound)
  End Function

  ''' <summary>
  ''' InvokeMember hands back a thrown exception through ex rather than raising it, so this returns
  ''' the exception object itself for tests to inspect. args is ByRef so values written back into
  ''' ByRef arguments reach the caller, and hint starts at 0 on every call.
  ''' </summary>
  Private Shared Function Late(host As TestHost, t As INetType, target As INetBox, name As String, kind As Short, ByRef args() As INetBox) As Object
    Dim hint As Integer, ex As INetBox = Nothing
    Dim result = t.InvokeMember(target, host.Context, name, kind, args, Nothing, hint, ex)
    If ex IsNot Nothing Then Return ex.GetValueRaw()
    Return If(result Is Nothing, Nothing, result.GetValueRaw())
  End Function

  ''' <summary>
  ''' byrefs is passed through so a test can read what InvokeMember reports in it; the nullable flag
  ''' is ignored.
  ''' </summary>
  Private Shared Function Early(m As INetMember, target As INetBox, kind As Short, ByRef args() As INetBox, Optional ByRef byrefs As Integer = 0) As Object
    Dim nullable As Boolean, ex As INetBox = Nothing
    Dim result = m.InvokeMember(target, kind, args, byrefs, nullable, ex)
    If ex IsNot Nothing Then Return ex.GetValueRaw()
    Return If(result Is Nothing, Nothing, result.GetValueRaw())
  End Function

  <Fact>
  Public Sub ValidatePicksOverloadsByArgumentTypes()
    Dim host As New TestHost()
    Dim str = host.Resolve("System.String"), int = host.Resolve("System.Int32")
    ' Concat is shared, so it is bound with VbStatic and invoked with a Nothing target.
    Dim concat = Validate(host, str, "Concat", VbStatic, str, str)
    Assert.Equal(Of Object)("abab", Early(concat, Nothing, VbStatic, {host.Box("ab"), host.Box("ab")}))
    Dim sbt = host.Resolve("System.Text.StringBuilder")
    Dim sb = host.Box(New Text.StringBuilder())
    ' Append has many overloads, and the Int32 argument type picks the Int32 one where a String
    ' picks the String one (492).
    Dim append = Validate(host, sbt, "Append", VbMethod, int)
    Assert.Equal("System.Int32", append.ParamterNetType(0).Name())
    Early(append, sb, VbMethod, {host.Box(12)})
    Assert.Equal("System.String", Validate(host, sbt, "Append", VbMethod, str).ParamterNetType(0).Name())
    ' The call appended to the boxed StringBuilder itself, so the box still holds the same
    ' instance.
    Assert.Equal("12", sb.GetValueRaw().ToString())
  End Sub

  <Fact>
  Public Sub ValidateTakesAnArgumentKnownOnlyByItsVT()
    Dim host As New TestHost()
    ' A single Nothing type gives VT 0, and the overload bound is Append(Object).
    Dim append = Validate(host, host.Resolve("System.Text.StringBuilder"), "Append", VbMethod, New INetType() {Nothing})
    Assert.Equal("System.Object", append.ParamterNetType(0).Name())
  End Sub

  <Fact>
  Public Sub TryParseCopiesTheByRefArgumentBack()
    Dim host As New TestHost()
    Dim tryparse = Validate(host, host.Resolve("System.Int32"), "TryParse", VbStatic,
                            host.Resolve("System.String"), host.Resolve("System.Int32"))
    Dim args = {host.Box("34"), host.Box(0)}, byrefs As Integer
    Assert.Equal(Of Object)(True, Early(tryparse, Nothing, VbStatic, args, byrefs))
    ' byrefs comes back as 2 here, where only the second argument of TryParse is ByRef.
    Assert.Equal(2, byrefs)
    Assert.Equal(Of Object)(34, args(1).GetValueRaw())
  End Sub

  <Fact>
  Public Sub ConvertsLongToInt32AndOneCharStringToChar()
    Dim host As New TestHost()
    Dim str = host.Resolve("System.String")
    ' The empty name with VbStatic binds a constructor; String(Char, Integer) is reached from a
    ' one-character String and a Long, giving "xxx".
    Dim ctor = Validate(host, str, "", VbStatic, str, host.Resolve("System.Int64"))
    Assert.Equal(Of Object)("xxx", Early(ctor, Nothing, VbStatic, {host.Box("x"), host.Box(3L)}))
  End Sub

  <Fact>
  Public Sub LateBoundParamArrayOmittedOptionalAndByRef()
    Dim host As New TestHost()
    Dim str = host.Resolve("System.String")
    ' Five arguments reach Format's ParamArray form; the Long 3 and the String "x" are formatted
    ' alongside the Integers, giving "123x".
    Dim args = {host.Box("{0}{1}{2}{3}"), host.Box(1), host.Box(2), host.Box(3L), host.Box("x")}
    Assert.Equal(Of Object)("123x", Late(host, str, Nothing, "Format", VbStatic, args))
    ' Split(String, Optional StringSplitOptions)
    Assert.Equal({"a", "b"}, DirectCast(Late(host, str, host.Box("a,b"), "Split", VbMethod, {host.Box(",")}), String()))
    ' After the call, args(1) holds the parsed 34 copied back from the ByRef parameter.
    args = {host.Box("34"), host.Box(0)}
    Assert.Equal(Of Object)(True, Late(host, host.Resolve("System.Int32"), Nothing, "TryParse", VbStatic, args))
    Assert.Equal(Of Object)(34, args(1).GetValueRaw())
  End Sub

  <Fact>
  Public Sub LateBoundConstructGetLetAndIndexer()
    Dim host As New TestHost()
    Dim listtype = host.Resolve("System.Collections.Generic.List`1[System.Int32]")
    ' The empty name with VbStatic and no target constructs List(Of Integer) with capacity 4. The
    ' result is boxed again to serve as the target of the later calls.
    Dim list = host.Box(Late(host, listtype, Nothing, "", VbStatic, {host.Box(4)}))
    Assert.Equal(Of Object)(4, Late(host, listtype, list, "Capacity", VbGet, Nothing))
    Late(host, listtype, list, "Capacity", VbLet, {host.Box(10)})
    Late(host, listtype, list, "Add", VbMethod, {host.Box(7)})
    ' The empty name with VbLet sets the default member, so Item(0) = 9; the Long 9 is read back
    ' as the Integer 9.
    Late(host, listtype, list, "", VbLet, {host.Box(0), host.Box(9L)})
    Assert.Equal(Of Object)(9, Late(host, listtype, list, "", VbGet, {host.Box(0)}))
    Assert.Equal(10, DirectCast(list.GetValueRaw(), List(Of Integer)).Capacity)
    ' An unknown member comes back as a MissingMethodException object in ex, not as a thrown
    ' exception.
    Assert.IsType(Of MissingMethodException)(Late(host, listtype, list, "NoSuchMember", VbMethod, {host.Box(1)}))
  End Sub

  <Fact>
  Public Sub FormatRestoresTheCultureWhenItThrows()
    Dim host As New TestHost()
    Dim culture = Globalization.CultureInfo.CurrentCulture
    Dim box = DirectCast(host.Box(New Text.StringBuilder("x")), NetBox)
    ' Formatting a StringBuilder with "N2" under "de-DE" throws, yet afterwards CurrentCulture is
    ' the same instance as before.
    Assert.ThrowsAny(Of Exception)(Function() box.Format("N2", "de-DE"))
    Assert.Same(culture, Globalization.CultureInfo.CurrentCulture)
  End Sub

  <Fact>
  Public Sub ExtensionMethodFromALoadedAssembly()
    Dim host As New TestHost()
    ' Both registering the assembly and importing System.Linq are done before Enumerable.First is
    ' found as a member of the list type.
    Assert.True(host.Context.AddAssembly(False, 1, host.Factory.LoadAssembly("System.Linq")))
    host.Context.AddImport("System.Linq")
    Dim listtype = host.Resolve("System.Collections.Generic.List`1[System.Int32]")
    Dim first = Validate(host, listtype, "First", VbMethod)
    Assert.Equal(Of Object)(5, Early(first, host.Box(New List(Of Integer) From {5, 6}), VbMethod, Nothing))
  End Sub

  <Fact>
  Public Sub ExtensionWithoutParametersIsNotTakenWhereParametersAreRequired()
    Dim host As New TestHost()
    host.Context.AddAssembly(False, 1, host.Box(GetType(BinderTests).Assembly))
    host.Context.AddImport("FendaLin.Basic.Tests")
    Dim str = host.Resolve("System.String")
    Assert.NotNull(Validate(host, str, "Twice", VbMethod))
    ' &H5000 and &H6000 set the parameter-rule bits. Twice takes nothing after the extended
    ' String, so both refuse it, while VbMethod alone accepts it.
    Assert.Null(Validate(host, str, "Twice", &H5000S))
    ' &H6000: the first counted parameter must be required; none at all, or only a ParamArray, is not.
    Assert.Null(Validate(host, str, "Twice", &H6000S))
    ' The Length property has no parameters, so &H6000 refuses it just as it refuses Twice.
    Assert.Null(Validate(host, host.Resolve("System.Text.StringBuilder"), "Length", &H6000S))
    Assert.Null(Validate(host, str, "Joined", &H6000S))
  End Sub

  <Fact>
  Public Sub ImportNamingARefusedModuleGivesNoExtension()
    Dim host As New TestHost()
    ' The AllowType entry in the factory's init data refuses BinderTestExtensions. An import
    ' naming that module then yields no Twice.
    DirectCast(host.Factory.GetInitData(), Hashtable)("AllowType") = New Func(Of Type, Boolean)(Function(t) t IsNot GetType(BinderTestExtensions))
    host.Context.AddAssembly(False, 1, host.Box(GetType(BinderTests).Assembly))
    host.Context.AddImport("FendaLin.Basic.Tests.BinderTestExtensions")
    Assert.Null(Validate(host, host.Resolve("System.String"), "Twice", VbMethod))
  End Sub

  <Fact>
  Public Sub DefaultMemberOfAStructResultLeavesTheTargetAlone()
    Dim host As New TestHost()
    host.Context.AddAssembly(False, 1, host.Box(GetType(BinderTests).Assembly))
    Dim sample = New Sample()
    Dim target = host.Box(sample)
    Dim cell = Validate(host, host.Resolve("FendaLin.Basic.Tests.Sample"), "Row", VbGet, host.Resolve("System.Int32"))
    ' Row's Int32 result has no argument of its own, so the 3 goes to the default Item of the
    ' returned Row struct: 3 * 10 = 30.
    Assert.Equal(Of Object)(30, Early(cell, target, VbGet, {host.Box(3)}))
    Assert.Same(sample, target.GetValueRaw())
  End Sub

  <Fact>
  Public Sub ExplicitTypeArgumentSkipsOverloadsOfOtherArity()
    Dim host As New TestHost()
    Dim sbt = host.Resolve("System.Text.StringBuilder")
    Dim latebound As Boolean
    ' With sbt given as a type and the trailing 1, the bound CreateInstance needs no arguments and
    ' returns a StringBuilder.
    Dim create = host.Resolve("System.Activator").Validate(host.Context, "CreateInstance", VbStatic, {sbt}, {sbt.VT()}, Nothing, 1, latebound)
    Assert.IsType(Of Text.StringBuilder)(Early(create, Nothing, VbStatic, Nothing))
  End Sub

  <Fact>
  Public Sub ArgumentsOnAResultWithoutDefaultMemberFailAlsoWithTheHint()
    Dim host As New TestHost()
    Dim sbt = host.Resolve("System.Text.StringBuilder")
    Dim sb = host.Box(New Text.StringBuilder("abc"))
    Dim hint As Integer
    ' The call runs twice so the second attempt uses the hint left by the first; both must report
    ' an error, because the Int32 from Length has no default member to take the 0.
    For i = 1 To 2
      Dim ex As INetBox = Nothing
      sbt.InvokeMember(sb, host.Context, "Length", VbMethod, {host.Box(0)}, Nothing, hint, ex)
      Assert.NotNull(ex)
    Next
  End Sub
End Class

''' <summary>
''' These extensions are found through the test assembly. Twice has only the extended parameter, and
''' Joined adds only a ParamArray.
''' </summary>
Public Module BinderTestExtensions
  <System.Runtime.CompilerServices.Extension>
  Public Function Twice(s As String) As String
    Return s & s
  End Function

  <System.Runtime.CompilerServices.Extension>
  Public Function Joined(s As String, ParamArray more As String()) As String
    Return s & String.Concat(more)
  End Function
End Module

Public Structure Row
  ''' <summary>
  ''' The indexer returns ten times its index, so a test can check which index reached it.
  ''' </summary>
  Default Public ReadOnly Property Item(i As Integer) As Integer
    Get
      Return i * 10
    End Get
  End Property
End Structure

''' <summary>
''' Row is a structure, so this property returns a copy; reading through it must leave the boxed
''' Sample unchanged.
''' </summary>
Public Class Sample
  Public ReadOnly Property Row As New Row()
End Class
