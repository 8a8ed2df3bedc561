''' <summary>
''' Compiled script libraries and Debug to the host's debug window, through INetFactory and
''' INetDllName as the host uses them.
''' </summary>
Public Class CompileTests
  ''' <summary>
  ''' Program.Main writes to Debug and then calls Helper.Twice, so it compiles only when Helper's
  ''' source is passed in the same Compile call, which is what makes the first test a two-file
  ''' compilation.
  ''' </summary>
  Private Const Main As String =
    "Module Program" & vbLf &
    "  Function Main(ByVal cmd As String) As String" & vbLf &
    "    Debug.Print(""got "" & cmd)" & vbLf &
    "    Return Helper.Twice(cmd)" & vbLf &
    "  End Function" & vbLf &
    "End Module"
  ''' <summary>
  ''' Twice joins its argument to itself, so the "ab" passed to Main comes back as "abab".
  ''' </summary>
  Private Const Helper As String =
    "Public Class Helper" & vbLf &
    "  Public Shared Function Twice(ByVal s As String) As String" & vbLf &
    "    Return s & s" & vbLf &
    "  End Function" & vbLf &
    "End Class"

  ''' <summary>
  ''' NewDll hands every caller a compiled file name that has never been built, so a test can assert
  ''' CompiledExists is False before Compile and cannot pick up a library left behind by an earlier
  ''' run.
  ''' </summary>
  Private Shared Function NewDll(host As TestHost) As INetDllName
    ' A fresh CompileId gives a fresh file name on every run.
    Return host.Factory.CreateNetDllName("/proj/test", Guid.NewGuid().ToString("N"), "Lib", "", "4", "Program.Main", False, 1)
  End Function

  <Fact>
  Public Sub TwoFileProjectCompilesLoadsAndRunsMainWithDebugOutput()
    Dim host As New TestHost()
    Dim dll = NewDll(host)
    Assert.False(dll.CompiledExists())
    ' Compile returns Nothing or an empty string on success and the compiler's error text
    ' otherwise, as the broken-source test shows.
    Assert.True(String.IsNullOrEmpty(dll.Compile({Main, Helper}, {"Program.vb", "Helper.vb"})))
    Assert.True(dll.CompiledExists())
    Dim box = host.Factory.LoadAssemblyCompiledDll(dll)
    ' CallMain runs Program.Main with "ab": Main prints "got ab" through Debug and returns
    ' Helper.Twice("ab"), giving "abab".
    Assert.Equal("abab", DirectCast(box, NetBox).CallMain(dll, "ab"))
    ' The callback's StringBuilder holds everything the script sent to Debug, so this checks the
    ' printed text and its trailing Environment.NewLine together.
    Assert.Equal("got ab" & Environment.NewLine, host.Callback.Debug.ToString())
  End Sub

  ''' <summary>
  ''' Public and Shared so the compiled script can read it through its reference to this test
  ''' assembly; Regex.Replace uses it as the replacement for each "a".
  ''' </summary>
  Public Shared ReadOnly Mark As String = "m"

  <Fact>
  Public Sub ReferencesByNameAndByPathReachTheScript()
    Dim host As New TestHost()
    ' A bare name is loaded; a name with ", Path=" (as GetAssemblyName gives it) is that file.
    Dim refs = "'#Reference $@System.Text.RegularExpressions" & vbCrLf &
               "FendaLin.Basic.Tests, Path=" & GetType(CompileTests).Assembly.Location
    ' The reference lines are split by vbCrLf: the first names an assembly to load, the second
    ' gives this test assembly by path.
    Dim dll = host.Factory.CreateNetDllName("/proj/test", Guid.NewGuid().ToString("N"), "Lib", refs, "4", "Main", False, 1)
    Dim src = "Module Program" & vbLf &
              "  Function Main(ByVal cmd As String) As String" & vbLf &
              "    Return System.Text.RegularExpressions.Regex.Replace(cmd, ""a"", FendaLin.Basic.Tests.CompileTests.Mark)" & vbLf &
              "  End Function" & vbLf &
              "End Module"
    Assert.True(String.IsNullOrEmpty(dll.Compile({src}, {"Program.vb"})))
    Dim box = DirectCast(host.Factory.LoadAssemblyCompiledDll(dll), NetBox)
    ' With each "a" in "aba" replaced by Mark, the result is "mbm", which needs both the regular
    ' expression assembly and this test assembly to have reached the compiler.
    Assert.Equal("mbm", box.CallMain(dll, "aba"))
  End Sub

  <Fact>
  Public Sub SourceErrorReturnsTextAndLeavesNoDll()
    Dim host As New TestHost()
    Dim dll = NewDll(host)
    ' The second source ends with "End Clas", so the whole compilation fails even though
    ' Program.vb is valid.
    Dim errors = dll.Compile({Main, "Public Class Helper" & vbLf & "End Clas"}, {"Program.vb", "Broken.vb"})
    Assert.Contains("Broken.vb", errors)
    Assert.Contains("error BC", errors)
    ' A failed compilation must leave no compiled file, or a later CompiledExists check would load
    ' a stale library.
    Assert.False(dll.CompiledExists())
  End Sub

  <Fact>
  Public Sub UnloadTakesDebugBackAndLoadingAgainGivesItBack()
    Dim host As New TestHost()
    Dim dll = NewDll(host)
    Assert.True(String.IsNullOrEmpty(dll.Compile({Main, Helper}, {"Program.vb", "Helper.vb"})))
    Dim box = DirectCast(host.Factory.LoadAssemblyCompiledDll(dll), NetBox)
    host.Factory.UnloadAssemblyCompiledDll(dll)
    ' With the debug object taken back, Debug.Print in the script has nothing to call.
    Dim ex = Assert.Throws(Of Reflection.TargetInvocationException)(Function() box.CallMain(dll, "x"))
    Assert.IsType(Of NullReferenceException)(ex.InnerException)
    ' Loading the same compiled file again gives back the debug object, so the new box can print.
    box = DirectCast(host.Factory.LoadAssemblyCompiledDll(dll), NetBox)
    Assert.Equal("yy", box.CallMain(dll, "y"))
    ' Only "got y" is expected, because the failed call with "x" threw before anything was
    ' printed.
    Assert.Equal("got y" & Environment.NewLine, host.Callback.Debug.ToString())
  End Sub
End Class
