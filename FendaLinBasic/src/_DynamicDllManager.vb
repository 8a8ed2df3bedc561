Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.Emit
Imports Microsoft.CodeAnalysis.VisualBasic

''' <summary>
''' Compiles a script project (Visual Basic, with Roslyn in process) into DllName() &amp; ".dll",
''' hands the loaded library the host's debug window and runs its entry routine.
''' </summary>
Friend Module _DynamicDllManager

  ''' <summary>
  ''' Scripts see System.Diagnostics.Debug as _Debug (NetFactory.AdjustedTypeName), so in compiled
  ''' code "Debug" must name a _Debug object: every library gets this Friend module in the global
  ''' namespace, whose field Debug is found before the imported System.Diagnostics.Debug type.
  ''' InitializeDll fills the field with the host's debug object; TerminateDll empties it.
  ''' </summary>
  Private Const DebugHolder As String = "_FendaLinBasicDebug"
  Private Const DebugHolderSource As String =
    "Friend Module " & DebugHolder & vbCrLf &
    "  Friend Debug As Global.FendaLin.Basic._Debug" & vbCrLf &
    "End Module" & vbCrLf

  ' The usual Visual Basic project imports, as this library's own project has them.
  Private ReadOnly globalimports_ As String() = {"System", "System.Collections", "System.Collections.Generic",
                                                "System.Diagnostics", "System.Linq", "System.Threading.Tasks",
                                                "Microsoft.VisualBasic"}

  Private ReadOnly dlldir_ As String = Path.Combine(Path.GetTempPath(), "FendaLin.Basic")

  ''' <summary>
  ''' The core library, its System.Runtime face, the Visual Basic runtime and this library (for _Debug).
  ''' </summary>
  Private Function BaseReferences() As List(Of String)
    Return New List(Of String) From {
      GetType(Object).Assembly.Location,
      Assembly.Load("System.Runtime").Location,
      GetType(Microsoft.VisualBasic.Constants).Assembly.Location,
      GetType(_Debug).Assembly.Location
    }
  End Function

  Friend Function GetDllPath(ByVal dll As INetDllName) As String
    Return Path.Combine(dlldir_, dll.DllName() & ".dll")
  End Function

  Friend Function DllExists(ByVal dll As INetDllName) As Boolean
    Return File.Exists(GetDllPath(dll))
  End Function

  ''' <summary>
  ''' Returns the errors, one a line, or "" when the library was written. Nothing is written on
  ''' errors. EntryPoint "." makes a library only; any other entry routine is run by CallMain, so
  ''' the output is a library either way.
  ''' </summary>
  Friend Function Compile(ByVal factory As NetFactory, ByVal dll As INetDllName, ByVal Sources() As String, ByVal FileNames() As String) As String
    Dim errors As New StringBuilder()
    Dim paths As List(Of String) = BaseReferences()
    ' One reference a line, as GetAssemblyName gives it or as a '#Reference line of NetNames
    ' ("'#Reference $@name" for a system reference, "@name" in the GAC listing). A name with
    ' ", Path=" is that file ("<APPDIR>\" for the application folder); a bare name is loaded.
    For Each line As String In Split(Replace(dll.References(), vbCr, vbLf), vbLf)
      Dim r As String = Trim(line)
      If r.StartsWith("'#Reference", StringComparison.OrdinalIgnoreCase) Then
        r = Trim(Mid(r, Len("'#Reference") + 1))
      End If
      r = r.TrimStart("$"c).TrimStart("@"c)
      If r = "" Then Continue For
      Dim pathpos As Integer = InStr(r, ", Path=")
      If pathpos > 0 Then
        Dim location As String = Mid(r, pathpos + Len(", Path="))
        If location.StartsWith("<APPDIR>\") Then
          location = Path.Combine(AppContext.BaseDirectory, Mid(location, Len("<APPDIR>\") + 1))
        End If
        paths.Add(location)
      Else
        Dim ass = TryCast(NetBox.Value(factory.LoadAssembly(r)), Assembly)
        If ass Is Nothing OrElse ass.Location = "" Then
          errors.AppendLine("Reference not found: " & r)
        Else
          paths.Add(ass.Location)
        End If
      End If
    Next
    If errors.Length > 0 Then Return errors.ToString()

    Dim parseoptions = VisualBasicParseOptions.Default.WithLanguageVersion(LanguageVersion.Latest)
    Dim trees As New List(Of SyntaxTree)
    For i As Integer = 0 To UBound(Sources)
      ' The encoding lets the PDB carry the source checksum.
      trees.Add(VisualBasicSyntaxTree.ParseText(Sources(i), parseoptions, FileNames(i), Encoding.UTF8))
    Next
    trees.Add(VisualBasicSyntaxTree.ParseText(DebugHolderSource, parseoptions))

    Return EmitDll(dll.DllName(), trees, paths, dll.Debug(), GetDllPath(dll))
  End Function

  ''' <summary>
  ''' Writes the library (and its PDB when debug is set) and returns "", or returns the errors and
  ''' writes nothing.
  ''' </summary>
  Private Function EmitDll(ByVal assemblyname As String, ByVal trees As List(Of SyntaxTree), ByVal paths As List(Of String),
                           ByVal debug As Boolean, ByVal dllpath As String) As String
    Dim options As New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
      globalImports:=GlobalImport.Parse(globalimports_),
      optionStrict:=OptionStrict.Off, optionInfer:=True, optionExplicit:=True,
      optimizationLevel:=If(debug, OptimizationLevel.Debug, OptimizationLevel.Release))
    Dim compilation = VisualBasicCompilation.Create(assemblyname, trees,
      paths.Distinct(StringComparer.OrdinalIgnoreCase).Select(Function(p) MetadataReference.CreateFromFile(p)),
      options)

    Dim pdbpath As String = Path.ChangeExtension(dllpath, ".pdb")
    Using pe As New MemoryStream(), pdb As New MemoryStream()
      Dim result As EmitResult = compilation.Emit(pe, If(debug, pdb, Nothing),
        options:=New EmitOptions(debugInformationFormat:=DebugInformationFormat.PortablePdb, pdbFilePath:=pdbpath))
      If Not result.Success Then
        Dim errors As New StringBuilder()
        For Each d In result.Diagnostics
          If d.Severity = DiagnosticSeverity.Error Then errors.AppendLine(d.ToString())
        Next
        Return errors.ToString()
      End If
      Directory.CreateDirectory(dlldir_)
      File.WriteAllBytes(dllpath, pe.ToArray())
      If debug Then File.WriteAllBytes(pdbpath, pdb.ToArray())
    End Using
    Return ""
  End Function

  Private Function DebugField(ByVal ass As Assembly) As FieldInfo
    Return ass.GetType(DebugHolder).GetField("Debug", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
  End Function

  Friend Sub InitializeDll(ByVal dll As INetDllName, ByVal ass As Assembly, ByVal callback As ICOMCallback)
    DebugField(ass).SetValue(Nothing, New _Debug(callback))
  End Sub

  Friend Sub TerminateDll(ByVal dll As INetDllName, ByVal ass As Assembly)
    DebugField(ass).SetValue(Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' EntryPoint() is "Routine" or "Type.Routine" (VB names, any case). The routine takes no
  ''' argument, the Command as a String, or the Command split at spaces as String(); its result,
  ''' if any, comes back as text.
  ''' </summary>
  Friend Function CallMain(ByVal dll As INetDllName, ByVal Command As String, ByVal ass As Assembly) As String
    Dim entry As String = dll.EntryPoint()
    Dim typename As String = Nothing
    Dim methodname As String = entry
    Dim dot As Integer = InStrRev(entry, ".")
    If dot > 0 Then
      typename = Left(entry, dot - 1)
      methodname = Mid(entry, dot + 1)
    End If
    Const bf As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or
                               BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly
    For Each t As Type In ass.GetTypes()
      If typename IsNot Nothing AndAlso
         Not String.Equals(t.FullName, typename, StringComparison.OrdinalIgnoreCase) AndAlso
         Not String.Equals(t.Name, typename, StringComparison.OrdinalIgnoreCase) Then
        Continue For
      End If
      Dim m As MethodInfo = t.GetMethod(methodname, bf)
      If m Is Nothing Then Continue For
      Dim args() As Object = Nothing
      Dim ps = m.GetParameters()
      If ps.Length = 1 Then
        If ps(0).ParameterType Is GetType(String()) Then
          args = New Object() {If(Command, "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)}
        Else
          args = New Object() {Command}
        End If
      End If
      Dim result As Object = m.Invoke(Nothing, args)
      Return If(result Is Nothing, Nothing, result.ToString())
    Next
    Throw New MissingMethodException(entry)
  End Function

#Region "COM interop"
  ''' <summary>
  ''' The path of an interop library for a COM type library, to reference in a script project: a
  ''' registered primary interop assembly, else name &amp; ".dll" in the compiled-library folder. .NET
  ''' has no type library converter, so a library found in neither place can't be had.
  ''' </summary>
  Friend Function COMInteropPath(ByVal typelib As ComTypes.ITypeLib, ByVal name As String) As String
    Dim p As IntPtr
    typelib.GetLibAttr(p)
    Dim libattr = Marshal.PtrToStructure(Of ComTypes.TYPELIBATTR)(p)
    typelib.ReleaseTLibAttr(p)
    Using key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("TypeLib\" & libattr.guid.ToString("B") & "\" &
                                                               Hex(libattr.wMajorVerNum) & "." & Hex(libattr.wMinorVerNum))
      Dim pia As Object = key?.GetValue("PrimaryInteropAssemblyName")
      If pia IsNot Nothing Then Return Assembly.Load(CStr(pia)).Location
    End Using
    Dim dllpath As String = Path.Combine(dlldir_, name & ".dll")
    If File.Exists(dllpath) Then Return dllpath
    Throw New PlatformNotSupportedException("No interop library for " & name & ": .NET has no type library converter.")
  End Function
#End Region

End Module
