' Derives a name for a dynamically compiled library from its project settings and passes
' compilation and existence checks to _DynamicDllManager. The constructor stores every setting and
' computes an MD5 digest once, from the project path, references, version, entry point and debug
' flag. DllName joins that digest with the library name, the compile id and flag letters. All
' fields are read-only, so the name stays the same for the life of an instance.
Imports System.Security.Cryptography
Imports System.Text

<System.Runtime.InteropServices.Guid("964A8603-7799-46c2-A03E-61DC8249DA8F")> _
Public Class NetDllName
    Inherits NetDef
    Implements INetDllName

    Private Shared Function GetMd5Hash(ByVal input As String) As String
        Using md5Hasher As MD5 = MD5.Create()
            Dim data As Byte() = md5Hasher.ComputeHash(Encoding.Default.GetBytes(input))
            Dim sBuilder As New StringBuilder()
            For i As Integer = 0 To data.Length - 1
                ' The "x2" format gives two lowercase hex digits per byte, so MD5's 16 bytes
                ' always become a 32-character string.
                sBuilder.Append(data(i).ToString("x2"))
            Next i
            Return sBuilder.ToString()
        End Using
    End Function

    Private ReadOnly factory_ As NetFactory
    Private ReadOnly projectpath_ As String
    Private ReadOnly compileid_ As String
    Private ReadOnly libname_ As String
    Private ReadOnly wwversion_ As String
    Private ReadOnly entrypoint_ As String
    Private ReadOnly debug_ As Boolean
    Private ReadOnly codeid_ As Integer
    Private ReadOnly references_ As String

    Private ReadOnly hash_ As String

    Friend Sub New(ByVal factory As NetFactory, ByVal ProjectPath As String, ByVal CompileId As String,
                   ByVal LibName As String, ByVal References As String, ByVal WWVersion As String,
                   ByVal EntryPoint As String, ByVal debug As Boolean, ByVal codeid As Integer)
        factory_ = factory
        projectpath_ = ProjectPath
        compileid_ = CompileId
        libname_ = LibName
        references_ = References
        wwversion_ = WWVersion
        entrypoint_ = EntryPoint
        debug_ = debug
        codeid_ = codeid
        ' The compile id, library name and code id are not hashed. The fixed suffix is part of the
        ' hashed text, so changing it changes every generated name.
        Dim hashsuffix As String = "60"
        hash_ = GetMd5Hash(projectpath_ + vbCrLf + _
                           references_ + _
                           wwversion_ + _
                           entrypoint_ + _
                           CStr(debug_) + hashsuffix)
    End Sub

    Public Function DllName() As String Implements INetDllName.DllName
        Dim dbgstr As String = Nothing
        ' dbgstr stays Nothing when the entry point is "." and debug is off, and then nothing is
        ' appended. Entry point "Main" with debug on gives "-XD"; entry point "." with debug on
        ' gives "-D".
        If entrypoint_ <> "." Then dbgstr = "X"
        If debug_ Then dbgstr &= "D"
        If dbgstr IsNot Nothing Then dbgstr = "-" & dbgstr

        ' For example, "Lib-" plus 32 hex digits, then "-7-XD".
        Return libname_ & "-" & hash_ & "-" & CompileId() & dbgstr
    End Function

    Public Function ProjectPath() As String Implements INetDllName.ProjectPath
        Return projectpath_
    End Function

    Public Function CompileId() As String Implements INetDllName.CompileId
        Return compileid_
    End Function

    Public Function LibName() As String Implements INetDllName.LibName
        Return libname_
    End Function

    Public Function References() As String Implements INetDllName.References
        Return references_
    End Function

    Public Function WWVersion() As String Implements INetDllName.WWVersion
        Return wwversion_
    End Function

    Public Function EntryPoint() As String Implements INetDllName.EntryPoint
        Return entrypoint_
    End Function

    Public Function Debug() As Boolean Implements INetDllName.Debug
        Return debug_
    End Function

    Public Function CodeId() As Integer Implements INetDllName.CodeId
        Return codeid_
    End Function

    Public Function Compile(Sources() As String, FileNames() As String) As String Implements INetDllName.Compile
        ' Passing Me lets the manager read this instance's name and settings.
        Return _DynamicDllManager.Compile(factory_, Me, Sources, FileNames)
    End Function

    Public Function CompiledExists() As Boolean Implements INetDllName.CompiledExists
        Return _DynamicDllManager.DllExists(Me)
    End Function
End Class
