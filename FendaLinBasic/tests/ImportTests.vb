''' <summary>
''' The import set: type lookups under imports, names shortened by
''' imports, NetNames listings and the GAC list, through a context made as the host makes it.
''' </summary>
Public Class ImportTests
  ''' <summary>
  ''' Matches reports how many types fit the name; when more than one fits, ResolveNetType returns
  ''' Nothing with matches above 1.
  ''' </summary>
  Private Shared Function Resolve(context As INetContext, name As String, ByRef matches As Integer) As INetType
    Return context.ResolveNetType(name, matches)
  End Function

  ''' <summary>
  ''' Splits on both CR and LF and drops the empty entries, so a CRLF-separated listing gives one
  ''' array element per line and Contains can test whole lines.
  ''' </summary>
  Private Shared Function Lines(text As String) As String()
    Return text.Split({vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
  End Function

  <Fact>
  Public Sub ImportFindsTypeByShortNameAndEmptyImportResets()
    Dim host As New TestHost()
    Dim matches As Integer
    ' AddImport returns True for a namespace it accepts, after which the short name resolves.
    Assert.True(host.Context.AddImport("System.Text"))
    Assert.Equal("System.Text.StringBuilder", Resolve(host.Context, "StringBuilder", matches).Name())
    Assert.Equal(1, matches)
    ' A leading ";" looks the name up without the imports.
    Assert.Null(Resolve(host.Context, ";StringBuilder", matches))
    ' An empty import clears every import added so far, so the short name no longer resolves and
    ' matches falls back to 0.
    host.Context.AddImport("")
    Assert.Null(Resolve(host.Context, "StringBuilder", matches))
    Assert.Equal(0, matches)
  End Sub

  <Fact>
  Public Sub NameUnderTwoImportsIsAmbiguous()
    Dim host As New TestHost()
    host.Context.AddImport("System.Runtime.Intrinsics.Arm")
    host.Context.AddImport("System.Runtime.Intrinsics.X86")
    Dim matches As Integer
    ' Aes exists under both namespaces, so the lookup is ambiguous: no type comes back and matches
    ' is 2.
    Assert.Null(Resolve(host.Context, "Aes", matches))
    Assert.Equal(2, matches)
  End Sub

  <Fact>
  Public Sub ChildContextSeesParentImports()
    Dim host As New TestHost()
    host.Context.AddImport("System.Text")
    Dim child = host.Factory.CreateNetContext("child")
    child.AttachParent(host.Context)
    Dim matches As Integer
    ' The child has no imports or assemblies of its own, so both the import and the type come from
    ' its parent.
    Assert.Equal("System.Text.StringBuilder", Resolve(child, "StringBuilder", matches).Name())
  End Sub

  <Fact>
  Public Sub ReattachedChildResolvesThroughItsNewParent()
    Dim host As New TestHost()
    host.Context.AddImport("System.Text")
    Dim other = host.Factory.CreateNetContext("other")
    ' The other context needs system assemblies of its own to find SortedSet; the child gets types
    ' only through its parent.
    other.AddSystemAssemblies(False)
    other.AddImport("System.Collections.Generic")
    Dim child = host.Factory.CreateNetContext("child")
    child.AttachParent(host.Context)
    Dim matches As Integer
    Assert.NotNull(Resolve(child, "StringBuilder", matches))
    child.AttachParent(other)
    ' AttachParent replaces the old parent instead of adding one, so System.Text is no longer
    ' imported and StringBuilder is not found.
    Assert.Null(Resolve(child, "StringBuilder", matches))
    Assert.Equal("System.Collections.Generic.SortedSet`1", Resolve(child, "SortedSet`1", matches).Name())
  End Sub

  <Fact>
  Public Sub VBNameIsTheFullGenericNameWhateverTheImports()
    Dim host As New TestHost()
    host.Context.AddImport("System.Collections.Generic")
    ' VBName writes generics with (Of ...) and keeps full namespaces even when the namespace is
    ' imported.
    Assert.Equal("System.Collections.Generic.List(Of System.Int32)", host.Resolve("System.Collections.Generic.List`1[System.Int32]").VBName())
    Assert.Equal("System.Collections.Generic.Dictionary(Of System.String, System.Int32).KeyCollection",
                 host.Resolve("System.Collections.Generic.Dictionary`2+KeyCollection[System.String,System.Int32]").VBName())
  End Sub

  <Fact>
  Public Sub FullNameLosesTheLongestImport()
    Dim host As New TestHost()
    host.Context.AddImport("System")
    host.Context.AddImport("System.Collections.Generic")
    ' The imports System and System.Collections.Generic shorten the names, so the listing keeps
    ' "Dictionary(Of String, Integer).KeyCollection".
    Assert.Equal("Dictionary(Of String, Integer).KeyCollection H", host.Context.NetNames(5, "Dictionary(Of String, Integer).KeyCollection"))
    ' Imports handed in as host text, one a line.
    Assert.Equal("Math H", host.Context.NetNames(5, ":Abs" & vbCrLf & "System" & vbCrLf & "System.Math"))
  End Sub

  <Fact>
  Public Sub NetNamesListsMembersAndNamespaceTypes()
    Dim host As New TestHost()
    Assert.Contains("StringBuilder H", Lines(host.Context.NetNames(2, "System.Text")))
    host.Context.AddImport("System.Text")
    Assert.Contains("StringBuilder.Append A", Lines(host.Context.NetNames(3, "StringBuilder")))
    Assert.Contains("StringBuilder.Append A", Lines(host.Context.NetNames(4, "StringBuilder|.Append")))
    ' A short generic name is found under the import too.
    host.Context.AddImport("System.Collections.Generic")
    ' After the import, the short generic name reaches List(Of Integer)'s members.
    Assert.Contains("Add A", Lines(host.Context.NetNames(3 Or 4096, "List(Of Integer)")))
    Assert.Contains("List(Of Integer).Add A", Lines(host.Context.NetNames(4, "List(Of Integer)|Add")))
    ' Prototypes for "*": every member that takes arguments, not the indexer alone.
    Assert.Contains(Lines(host.Context.NetNames(4 Or 1048576, "StringBuilder|*")), Function(p) p.StartsWith("Append("))
  End Sub

  <Fact>
  Public Sub MemberLookupForgetsAReferenceThatWasReset()
    Dim host As New TestHost()
    host.Context.AddAssembly(False, 1, host.Factory.LoadAssembly("System.Web.HttpUtility"))
    ' The query has a member line followed by import lines, the same form as the Math query above.
    Dim query = ":UrlEncode" & vbCrLf & "System.Web" & vbCrLf & "System.Web.HttpUtility"
    Assert.Equal("HttpUtility H", host.Context.NetNames(5, query))
    ' A boxed Nothing added with the same arguments as the earlier assembly resets that reference,
    ' and the lookup must then come back empty instead of answering from what it saw before.
    host.Context.AddAssembly(False, 1, host.Box(Nothing))
    Assert.Equal("", host.Context.NetNames(5, query))
  End Sub

  <Fact>
  Public Sub DiagnosisListsAMissingReferenceOnce()
    Dim host As New TestHost()
    host.Context.AddAssembly(False, 1, host.Box("No.Such.Assembly"))
    host.Context.AddAssembly(False, 1, host.Box("No.Such.Assembly"))
    ' Adding the same missing name twice still gives one diagnosis line.
    Assert.Single(Lines(host.Context.NetNames(1, "")), "!No.Such.Assembly O")
  End Sub

  <Fact>
  Public Sub ResolveAssemblyAnswersAPlainName()
    Dim host As New TestHost()
    ' Loading from bytes makes a second copy of the assembly, so Assert.Same proves
    ' ResolveAssembly returns the context's copy and not whichever one the runtime already has
    ' loaded.
    Dim assembly = Reflection.Assembly.Load(IO.File.ReadAllBytes(GetType(ImportTests).Assembly.Location))
    host.Context.AddAssembly(False, 1, host.Box(assembly))
    Assert.Same(assembly, DirectCast(host.Context, NetContext).ResolveAssembly(Nothing, New ResolveEventArgs("FendaLinBasic.Tests")))
  End Sub

  <Fact>
  Public Sub NetNamesGivesImportsAsHostText()
    Dim host As New TestHost()
    host.Context.AddImport("System.Text")
    host.Context.AddImport("System.IO")
    ' Imports are listed in the order they were added, each followed by vbCrLf.
    Assert.Equal("System.Text" & vbCrLf & "System.IO" & vbCrLf, host.Context.NetNames(14, ""))
  End Sub

  <Fact>
  Public Sub GacListsSystemReferencesOnceByName()
    Dim host As New TestHost()
    host.Context.AddAssembly(False, 0, host.Box(GetType(ImportTests).Assembly))
    host.Context.AddAssembly(True, 0, host.Box(GetType(Assert).Assembly))
    Dim gac = Lines(host.Context.GAC())
    Assert.DoesNotContain("@", gac)
    ' Two references added with different first arguments must not produce duplicate lines or any
    ' line containing "@".
    Assert.Equal(gac.Length, gac.Distinct().Count())
  End Sub

  <Fact>
  Public Sub ProxiedGenericArgumentShowsItsPlainName()
    Dim host As New TestHost()
    ' The proxied argument "$FendaLin(Foo=0)" is shown by its plain name, Foo.
    Assert.Equal("System.Collections.Generic.List(Of Foo) H", host.Context.NetNames(5, "System.Collections.Generic.List(Of $FendaLin(Foo=0))"))
    ' In the reflection name the proxy's label comes from the callback's GetVTName, which returns
    ' "VT" & 3 for the value 3, giving "VT3=3".
    Assert.Equal("System.Collections.Generic.List`1[[$FendaLin(VT3=3)[]]]", host.Resolve("System.Collections.Generic.List`1[[$FendaLin(Foo=3)[]]]").Name())
  End Sub
End Class
