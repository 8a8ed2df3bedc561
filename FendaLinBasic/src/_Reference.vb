' Wraps one loaded assembly and answers name lookups against it for types, static members and
' extension methods, exposing only types that the owning factory allows. The constructor records
' whether the assembly counts as a platform or desktop-app assembly, which later decides how its
' name is written out and whether it may be reused for a load request. Type lookups try each
' import prefix in turn and pass a ByRef result between calls, so a second distinct match
' collapses to _AmbiguousType. Extension-method lookups go through a cache of candidate modules
' keyed by assembly, target type and import. The collectible load context at the end gives each
' isolated load its own uniquely numbered context.
Option Explicit On
Option Infer On

Imports System.Runtime.CompilerServices
Imports System.Runtime.Loader
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports System.Text

''' <summary>
''' One reference per assembly; a Nothing assembly is allowed and makes every lookup return Nothing
''' and Valid return False.
''' </summary>
Friend Class _Reference

    Public Sub New(ByVal factory As NetFactory, ByVal assembly As System.Reflection.Assembly, ByVal reference As String)
        factory_ = factory
        assembly_ = assembly
        reference_ = reference
        ' With no assembly, fullname_ and location_ stay Nothing and the type list is fixed as
        ' empty, so AllowedTypes never touches assembly_.
        If assembly_ Is Nothing Then
            allowedtypes_ = New Type() {}
            Return
        End If
        fullname_ = assembly_.FullName
        ' Dynamic assemblies have no file, so they get an empty location and can never be marked
        ' as platform assemblies.
        location_ = If(assembly_.IsDynamic, "", assembly_.Location)
        If location_ <> "" Then
            ' The trusted platform list is one string joined by the path separator; appending one
            ' more separator and dropping empty entries copes with a missing or empty list.
            For Each s As String In (AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES") & Path.PathSeparator).Split(New Char() {Path.PathSeparator}, StringSplitOptions.RemoveEmptyEntries)
                If String.Compare(s, location_, ignoreCase:=True) = 0 Then
                    gac_ = True
                    Exit For
                End If
            Next
            If Not gac_ Then
                ' String.Compare returns an Integer, so comparing it to Nothing tests for 0: an
                ' assembly sitting directly in the desktop app directory is treated like a
                ' platform assembly.
                If String.Compare(Path.GetDirectoryName(location_), factory_.DesktopAppDir, ignoreCase:=True) = Nothing Then
                    gac_ = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Names go into a SortedSet, so duplicates are dropped and MissingReferences comes back
    ''' sorted; any entry makes Valid false.
    ''' </summary>
    Friend Sub AddMissingReference(ByVal reference As String)
        missingreferences_.Add(reference)
    End Sub
    ''' <summary>
    ''' Computed once on first access; the flag is set before the work, so a failure still leaves a
    ''' cached (possibly empty) array rather than retrying.
    ''' </summary>
    Public ReadOnly Property AllowedTypes() As Type()
        Get
            If Not allowedtypesinitialized_ Then
                allowedtypesinitialized_ = True
                ' The factory is told which reference is loading while the exported types are
                ' enumerated, then popped afterwards, because enumeration can trigger loading of
                ' dependent assemblies.
                factory_.ResolveAssemblyPathPush(Me)
                Dim types As Type() = Nothing
                Try
                    types = DirectCast(assembly_.ExportedTypes, Type())
                Catch ex As ReflectionTypeLoadException
                    ' A partial load still yields the types that did load, with Nothing in the
                    ' slots that failed; any other failure leaves types Nothing and the result
                    ' empty.
                    types = ex.Types
                Catch
                End Try
                factory_.ResolveAssemblyPathPop()
                Dim list As New List(Of Type)()
                If Not types Is Nothing Then
                    For Each type In types
                        If Not type Is Nothing AndAlso factory_.IsTypeAllowed(type) Then
                            list.Add(type)
                        End If
                    Next
                End If
                allowedtypes_ = list.ToArray()
            End If
            Return allowedtypes_
        End Get
    End Property
    ''' <summary>
    ''' Platform assemblies are named by their adjusted name alone; others also carry their file
    ''' path. For example, with appdir "C:\app\" and location "C:\app\lib\x.dll" the suffix becomes
    ''' ", Path=&lt;APPDIR&gt;\lib\x.dll".
    ''' </summary>
    Public Function AdjustedAssemblyName(ByVal appdir As String) As String
        Dim assemblyname As String = NetContext.AdjustAssemblyName(assembly_)
        If Not GlobalAssemblyCache Then
            Dim location As String = assembly_.Location
            If Not String.IsNullOrEmpty(appdir) AndAlso
                    location.StartsWith(appdir, StringComparison.InvariantCulture) Then
                location = "<APPDIR>\" & Mid(location, appdir.Length + 1)
            End If
            assemblyname += ", Path=" & location
        End If
        Return assemblyname
    End Function
    ''' <summary>
    ''' Matches static public members by name, ignoring case and including inherited statics, so a
    ''' member declared on a base class also counts.
    ''' </summary>
    Private Shared Function AnyMember(ByVal [Type] As Type, ByVal MemberName As String) As Boolean
        Const flags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.FlattenHierarchy Or BindingFlags.Static Or BindingFlags.Public
        Dim mis As MemberInfo() = [Type].GetMember(MemberName, flags)
        Return Not mis Is Nothing AndAlso mis.Length > 0
    End Function
    ''' <summary>
    ''' Resolves a "Type:Member" name by finding a type in this assembly that has a public static
    ''' member of that name; t carries any earlier match in and out, and a different second match
    ''' turns it into _AmbiguousType.
    ''' </summary>
    Public Sub FindMember(ByVal Name As String, ByVal ImportPrefixs As List(Of String), ByRef t As Type)
        If Not assembly_ Is Nothing Then
            ' InStr is 1-based: "Math:Abs" gives 5, so typepart is "Math" and memberpart is "Abs".
            Dim i As Integer = InStr(Name, ":")
            Dim typepart As String = Left(Name, i - 1)
            Dim memberpart As String = Mid(Name, i + 1)
            If Not String.IsNullOrEmpty(memberpart) Then
                For Each importprefix As String In ImportPrefixs
                    Dim candidate As Type = Nothing

                    ' First attempt: treat prefix plus type part as a full type name, which also
                    ' finds nested and generic-wildcard types via FindType.
                    If Not String.IsNullOrEmpty(importprefix) AndAlso
                            Not String.IsNullOrEmpty(typepart) Then
                        candidate = FindType(importprefix & "." & typepart)
                        If Not candidate Is Nothing Then
                            If AnyMember(candidate, memberpart) Then
                                If Not t Is Nothing AndAlso
                                        Not candidate Is t Then
                                    t = GetType(_AmbiguousType)
                                    Return
                                End If
                                t = candidate
                            End If
                        End If
                    End If

                    ' Fallback when the direct name fails or the prefix or type part is empty:
                    ' compare the joined name, ignoring case, against the factory's adjusted
                    ' display name of every allowed type, so spellings the factory produces also
                    ' match.
                    If candidate Is Nothing Then
                        Dim fulltypename As String = importprefix
                        If Not String.IsNullOrEmpty(fulltypename) AndAlso
                                Not String.IsNullOrEmpty(typepart) Then
                            fulltypename &= "."
                        End If
                        If Not String.IsNullOrEmpty(typepart) Then
                            fulltypename &= typepart
                        End If
                        For Each candidate In AllowedTypes()
                            ' A fresh empty import set is used so the adjusted name is not
                            ' shortened by any imports and stays fully qualified.
                            Dim importdefs As New _ImportDefs("", False)
                            Dim adjtypename As String = factory_.AdjustedTypeName(candidate, Nothing, importdefs, 0, True, True)
                            If StrComp(fulltypename, adjtypename, CompareMethod.Text) = 0 Then
                                If AnyMember(candidate, memberpart) Then
                                    If Not t Is Nothing AndAlso
                                            Not candidate Is t Then
                                        t = GetType(_AmbiguousType)
                                        Return
                                    End If
                                    t = candidate
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' A trailing "*" means "any generic arity": "List*" is tried as "List`1", then "List`2", up to
    ''' "`9", and the lowest arity found wins.
    ''' </summary>
    Public Function FindType(ByVal TypeName As String) As Type
        If assembly_ Is Nothing Then
            Return Nothing
        End If
        If TypeName.EndsWith("*") Then
            For i = 1 To 9
                Dim t As Type = FindTypeOrSubType(Left(TypeName, Len(TypeName) - 1) + "`" + CStr(i))
                If Not t Is Nothing Then
                    Return t
                End If
            Next
            Return Nothing
        End If
        Return FindTypeOrSubType(TypeName)
    End Function
    ''' <summary>
    ''' Tries the type name under every import prefix, an empty prefix meaning the bare name; as in
    ''' FindMember, a second, different hit sets t to _AmbiguousType and stops.
    ''' </summary>
    Public Sub FindType(ByVal TypeName As String, ByVal ImportPrefixs As List(Of String), ByRef t As Type)
        If assembly_ Is Nothing Then
            Return
        End If
        If String.IsNullOrEmpty(TypeName) Then
            Return
        End If
        For Each importprefix As String In ImportPrefixs
            Dim fulltypename As String
            If String.IsNullOrEmpty(importprefix) Then
                fulltypename = TypeName
            Else
                fulltypename = importprefix & "." & TypeName
            End If
            Dim found As Type = FindType(fulltypename)
            If Not found Is Nothing Then
                If Not t Is Nothing AndAlso
                        Not found Is t Then
                    t = GetType(_AmbiguousType)
                    Return
                End If
                t = found
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the 1-based position of the first dot not inside square brackets, or 0, so dots in
    ''' generic argument lists like "A`1[[X.Y]].B" are skipped; the scan stops before the last
    ''' character.
    ''' </summary>
    Private Shared Function FindDotForward(ByVal s As String) As Integer
        Dim level As Integer = 0
        Dim n As Integer = s.Length
        Dim i As Integer = 1
        While i < n
            Select Case Mid(s, i, 1)
                Case "["
                    level += 1
                Case "]"
                    level -= 1
                Case "."
                    If level = 0 Then
                        Return i
                    End If
            End Select
            i += 1
        End While
        Return 0
    End Function
    ''' <summary>
    ''' Same bracket-aware search from the end: in "N.Outer`1[[S.T]].Inner" it returns the dot
    ''' before "Inner", not the one inside the brackets.
    ''' </summary>
    Private Shared Function FindDotReverse(ByVal s As String) As Integer
        Dim level As Integer = 0
        Dim i As Integer = s.Length
        While i > 0
            Select Case Mid(s, i, 1)
                Case "["
                    level -= 1
                Case "]"
                    level += 1
                Case "."
                    If level = 0 Then
                        Return i
                    End If
            End Select
            i -= 1
        End While
        Return 0
    End Function
    ''' <summary>
    ''' Resolves a dotted name whose trailing segments may be nested types, converting them to the
    ''' "+" form that reflection uses.
    ''' </summary>
    Public Function FindTypeOrSubType(ByVal TypeName As String) As Type
        If assembly_ Is Nothing Then
            Return Nothing
        End If
        If String.IsNullOrEmpty(TypeName) Then
            Return Nothing
        End If
        ' Lookup ignores case, and a type is accepted only if it really lives in this assembly (or
        ' this library) and the factory allows it.
        Dim t As Type = assembly_.GetType(TypeName, throwOnError:=False, ignoreCase:=True)
        ' When this reference is the core library, the two internal type names are served from
        ' this library, so they resolve as if they were core types.
        If t Is Nothing AndAlso assembly_ Is mscorlibassembly_ Then
            If TypeName = "FendaLin.Basic._Debug" OrElse
                    TypeName.StartsWith("FendaLin.Basic._TypeProxy") Then
                t = thisassembly_.GetType(TypeName)
            End If
        End If
        If Not t Is Nothing Then
            If t.Assembly Is assembly_ OrElse
                    t.Assembly Is thisassembly_ Then
                If factory_.IsTypeAllowed(t) Then
                    Return t
                End If
            End If
            t = Nothing
        End If
        Dim tname As String = TypeName
        ' Strip segments from the right until an outer type is found: for "N.Outer.Inner" the loop
        ' tries "N.Outer" and stops there if it exists.
        While True
            Dim i As Integer = FindDotReverse(tname)
            If i = 0 Then
                Exit While
            End If
            tname = Left(tname, i - 1)
            If Not String.IsNullOrEmpty(tname) Then
                t = assembly_.GetType(tname, throwOnError:=False, ignoreCase:=True)
                If Not t Is Nothing Then
                    Exit While
                End If
            End If
        End While
        If Not t Is Nothing Then
            ' Rebuild the rest as nested names: from "N.Outer" and remainder "Inner" this tries
            ' "N.Outer+Inner"; a disallowed or missing step makes tsub Nothing and ends the loop
            ' with Nothing.
            Dim n As String = Mid(TypeName, Len(tname) + 2)
            Do
                Dim i As Integer = FindDotForward(n)
                If i = 0 Then
                    tname &= "+" & n
                    n = Nothing
                Else
                    tname &= "+" & Left(n, i - 1)
                    n = Mid(n, i + 1)
                End If
                Dim tsub As Type = assembly_.GetType(tname, throwOnError:=False, ignoreCase:=True)
                If Not tsub Is Nothing Then
                    If Not factory_.IsTypeAllowed(tsub) Then
                        tsub = Nothing
                    End If
                End If
                If n Is Nothing Then
                    Return tsub
                End If
                t = tsub
            Loop Until t Is Nothing
        End If
        Return t
    End Function 'FindTypeOrSubType
    ''' <summary>
    ''' Picks, from the extension methods visible under each import, the one that normal overload
    ''' resolution would choose for arguments pts on the receiver type, trying prefixes and methods
    ''' in order and returning the first that agrees.
    ''' </summary>
    Public Function GetExtensionMethod(ByVal findextendcache As Dictionary(Of String, List(Of Type)), ByVal type As Type, ByVal importprefixs As List(Of String), ByVal name As String, ByVal pts() As Type, ByVal InvokeKind As Short) As MethodInfo
        If assembly_ Is Nothing Then
            Return Nothing
        End If
        For Each importprefix As String In importprefixs
            Dim meths As List(Of MethodInfo) = GetExtensionMethods(findextendcache, type, importprefix, name)
            If Not meths Is Nothing Then
                For Each mi As MethodInfo In meths
                    ' The argument list is the extension's own first-parameter type followed by
                    ' pts, so resolution sees the call as a static call with the receiver as first
                    ' argument.
                    Dim ts(pts.Length) As Type
                    ts(0) = mi.GetParameters(0).ParameterType
                    For i = 1 To UBound(ts)
                        ts(i) = pts(i - 1)
                    Next
                    Const flags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.OptionalParamBinding Or BindingFlags.Static Or BindingFlags.InvokeMethod Or BindingFlags.Public
                    Dim declaringtype As Type = mi.DeclaringType
                    Dim binder As New _Binder(factory_, declaringtype, Nothing)
                    Dim resolved As MemberInfo = factory_.FindMember_(declaringtype, Nothing, flags, name, ts, InvokeKind, True)
                    ' Resolution may return the generic definition, so a constructed generic
                    ' candidate is compared by its definition.
                    Dim candidatedef As MemberInfo = If(Not mi.IsGenericMethod OrElse mi.IsGenericMethodDefinition, mi, mi.GetGenericMethodDefinition())
                    If resolved Is candidatedef Then
                        Return mi
                    End If
                Next
            End If
        Next
        Return Nothing
    End Function 'GetExtensionMethod
    ''' <summary>
    ''' Returns mi, constructed if generic, when it is marked as an extension and its first
    ''' parameter accepts the given type; otherwise Nothing.
    ''' </summary>
    Private Shared Function GetExtensionMethod(ByVal mi As MethodInfo, ByVal type As Type) As MethodInfo
        Dim attrs() = mi.GetCustomAttributes(GetType(System.Runtime.CompilerServices.ExtensionAttribute), False)
        If attrs Is Nothing OrElse attrs.Length = 0 Then
            Return Nothing
        End If
        Dim ps As ParameterInfo() = Nothing
        Try
            ps = mi.GetParameters()
        Catch
        End Try
        If ps Is Nothing OrElse ps.Length = 0 Then
            Return Nothing
        End If
        Dim ptype As Type = ps(0).ParameterType
        ' Only one type parameter is inferred, taken from an array element or a single generic
        ' argument: for List(Of Integer) and Sum(Of T)(IEnumerable(Of T)), T becomes Integer and
        ' IEnumerable(Of Integer) accepts the list.
        If mi.IsGenericMethodDefinition AndAlso mi.GetGenericArguments().Length > 0 Then
            If mi.GetGenericArguments().Length > 1 OrElse
                    Not ptype.IsGenericType Then
                Return Nothing
            End If
            Dim t As Type = Nothing
            If type.IsArray Then
                t = type.GetElementType()
            ElseIf type.IsGenericType AndAlso
                    type.GetGenericArguments().Length = 1 Then
                t = type.GetGenericArguments()(0)
            Else
                Return Nothing
            End If
            Try
                ' MakeGenericMethod throws when the inferred type breaks a constraint, which is
                ' treated as "not applicable".
                mi = mi.MakeGenericMethod(t)
            Catch
                Return Nothing
            End Try
            ptype = mi.GetParameters()(0).ParameterType
        End If
        If Not ptype.IsAssignableFrom(type) Then
            Return Nothing
        End If
        Return mi
    End Function
    ''' <summary>
    ''' Collects every applicable extension method with the given name, ignoring case; an empty name
    ''' collects all of them, and a missing assembly yields an empty list rather than Nothing.
    ''' </summary>
    Public Function GetExtensionMethods(ByVal findextendcache As Dictionary(Of String, List(Of Type)), ByVal type As Type, ByVal importprefix As String, ByVal name As String) As List(Of MethodInfo)
        Dim methodinfos As New List(Of MethodInfo)
        If Not assembly_ Is Nothing Then
            Dim modules As List(Of Type) = GetExtensionModules(findextendcache, type, importprefix)
            If Not modules Is Nothing Then
                For Each extmodule In modules
                    Const flags As BindingFlags = BindingFlags.Static Or BindingFlags.Public
                    For Each candidate In extmodule.GetMethods(flags)
                        If String.IsNullOrEmpty(name) OrElse
                                String.Compare(name, candidate.Name, ignoreCase:=True) = 0 Then
                            Dim mi As MethodInfo = GetExtensionMethod(candidate, type)
                            If Not mi Is Nothing Then
                                methodinfos.Add(mi)
                            End If
                        End If
                    Next
                Next
            End If
        End If
        Return methodinfos
    End Function
    Private Function GetExtensionModules(ByVal findextendcache As Dictionary(Of String, List(Of Type)), ByVal type As Type, ByVal imp As String) As List(Of Type)
        ' Assemblies that contain extension methods carry the assembly-level Extension attribute,
        ' so others are skipped without scanning their types.
        Dim attrs() = assembly_.GetCustomAttributes(GetType(System.Runtime.CompilerServices.ExtensionAttribute), False)
        If attrs Is Nothing OrElse attrs.Length = 0 Then
            Return Nothing
        End If
        ' The cache is shared by the caller; empty results are stored too, so a repeated miss for
        ' the same assembly, type and import costs one dictionary lookup.
        Dim key As String = assembly_.FullName & "|" & type.AssemblyQualifiedName & "|" & imp
        Dim modules As List(Of Type) = Nothing
        If findextendcache.TryGetValue(key, modules) Then
            Return modules
        End If
        modules = New List(Of Type)
        Dim importedtype As Type = Nothing
        ' An import that names a type in this assembly restricts the search to that one module;
        ' otherwise the import is treated as a namespace prefix.
        If Not String.IsNullOrEmpty(imp) Then
            importedtype = assembly_.GetType(imp)
        End If
        If Not importedtype Is Nothing Then
            If IsExtensionModule(importedtype, type) AndAlso factory_.IsTypeAllowed(importedtype) Then
                modules.Add(importedtype)
            End If
        Else
            For Each tsearch As Type In AllowedTypes()
                If IsImportedModule(tsearch, imp) Then
                    If IsExtensionModule(tsearch, type) Then
                        modules.Add(tsearch)
                    End If
                End If
            Next
        End If
        findextendcache.Add(key, modules)
        Return modules
    End Function 'GetExtensionModules
    Public ReadOnly Property FullName() As String
        Get
            Return fullname_
        End Get
    End Property 'FullName
    Public ReadOnly Property GlobalAssemblyCache() As Boolean
        Get
            Return gac_
        End Get
    End Property
    ''' <summary>
    ''' Turns a key token into lowercase hex so two tokens can be compared as strings.
    ''' </summary>
    Private Shared Function ToHex(ByVal bytes As Byte()) As String
        ' A name without a key token gives Nothing, which VB compares equal to "".
        If bytes Is Nothing Then Return Nothing
        Dim sb As New StringBuilder
        For Each b In bytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' A loaded assembly can satisfy a load request only if it is valid, not a platform assembly,
    ''' and matches name, culture and key token with a version at least the requested one.
    ''' </summary>
    Public Function IsCompatible(ByVal load_name As String) As Boolean
        If Not Valid Then
            Return False
        End If
        If GlobalAssemblyCache Then
            Return False
        End If
        Dim assemblyname As New AssemblyName(fullname_)
        Dim name As New AssemblyName(load_name)
        If assemblyname.Name <> name.Name OrElse
            assemblyname.CultureInfo?.ToString() <> name.CultureInfo?.ToString() OrElse
            ToHex(assemblyname.GetPublicKeyToken()) <> ToHex(name.GetPublicKeyToken()) OrElse
            assemblyname.Version < name.Version Then
            Return False
        End If
        Return True
    End Function 'IsCompatible
    ''' <summary>
    ''' Compares dotted prefixes up to the shorter length, ignoring case: type
    ''' "System.Linq.Enumerable" and import "System.Linq" compare "System.Linq." to "System.Linq."
    ''' and match; an empty import compares "." with the first letter and never matches.
    ''' </summary>
    Private Shared Function IsImportedModule(ByVal t As Type, ByVal imp As String) As Boolean
        Dim s As String = t.FullName & "."
        imp = imp & "."
        Dim n As Integer = Len(s)
        If Len(imp) < n Then n = Len(imp)
        Return StrComp(Left(s, n), Left(imp, n), CompareMethod.Text) = 0
    End Function 'IsImportedModule
    ''' <summary>
    ''' Only public, top-level classes can hold extension methods; one applicable method is enough.
    ''' </summary>
    Private Shared Function IsExtensionModule(ByVal t As Type, ByVal type As Type) As Boolean
        If t.IsPublic AndAlso t.IsClass AndAlso Not t.IsNested Then
            Dim methodinfos As MethodInfo() = t.GetMethods(BindingFlags.Static Or BindingFlags.Public)
            For Each mi As MethodInfo In methodinfos
                If Not GetExtensionMethod(mi, type) Is Nothing Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Two references are the same if they are the same object or wrap assemblies with equal full
    ''' names.
    ''' </summary>
    Public Function IsSame(ByVal reference As _Reference) As Boolean
        Return reference Is Me OrElse Me.IsSameAssembly(reference.assembly_)
    End Function 'IsSame
    Public Function IsSameAssembly(ByVal assemb As System.Reflection.Assembly) As Boolean
        Return Not assemb Is Nothing AndAlso
            Not assembly_ Is Nothing AndAlso
            (assemb Is assembly_ OrElse
             assemb.FullName = assembly_.FullName)
    End Function
    Public ReadOnly Property Location() As String
        Get
            Return location_
        End Get
    End Property 'Location
    Public ReadOnly Property MissingReferences() As String()
        Get
            Return missingreferences_.ToArray()
        End Get
    End Property
    ''' <summary>
    ''' Throws if the reference has no assembly; check Valid or Assembly first.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return assembly_.GetName().Name
        End Get
    End Property
    Public ReadOnly Property Reference() As String
        Get
            Return reference_
        End Get
    End Property
    Public ReadOnly Property Assembly() As System.Reflection.Assembly
        Get
            Return assembly_
        End Get
    End Property
    Public ReadOnly Property Valid() As Boolean
        Get
            Return Not assembly_ Is Nothing AndAlso
                    missingreferences_.Count = 0
        End Get
    End Property
    Private factory_ As NetFactory
    Private assembly_ As System.Reflection.Assembly
    Private reference_ As String
    Private fullname_ As String
    Private location_ As String
    ''' <summary>
    ''' The core library assembly, found through Integer, identifies the reference that may serve
    ''' the internal debug and proxy types.
    ''' </summary>
    Private Shared ReadOnly mscorlibassembly_ As System.Reflection.Assembly = GetType(Integer).Assembly
    Private Shared ReadOnly thisassembly_ As System.Reflection.Assembly = GetType(_Debug).Assembly
    Private allowedtypes_ As Type()
    Private allowedtypesinitialized_ As Boolean
    Private gac_ As Boolean
    Private missingreferences_ As New SortedSet(Of String)
End Class '_Reference
''' <summary>
''' A collectible load context, so assemblies loaded into it can be unloaded with it.
''' </summary>
Friend Class _ReferenceAssemblyLoadContext : Inherits Runtime.Loader.AssemblyLoadContext

    Public Sub New()
        ' Interlocked gives each instance a distinct numbered name even when created from several
        ' threads at once.
        MyBase.New("FendaLinBasicIsolatedAssemblyLoadContext#" & Interlocked.Increment(index_), isCollectible:=True)
    End Sub

    ''' <summary>
    ''' Returning Nothing lets the runtime fall back to the default context for dependencies not
    ''' loaded explicitly into this one.
    ''' </summary>
    Protected Overrides Function Load(ByVal assemblyName As AssemblyName) As System.Reflection.Assembly
        Return Nothing
    End Function

    Private Shared index_ As Integer
End Class
