' Keeps a tree of .NET lookup contexts, each with its own system and user assembly references and
' import prefixes, and answers name queries against them. It resolves type and member names, lists
' names and member prototypes, and describes types as key=value text. Every lookup walks this
' context's references, system list first, then the parent chain. Results go into per-context
' caches, which ClearCaches, AddAssembly, AddImport and AttachParent reset down the child tree.
' NetNames picks a mode from the low five bits of Flags, rewrites the prefix into .NET type-name
' form, and lets BuildNetNames fill one case-insensitive dictionary for this context and each
' ancestor.
#If _NET
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Xml

Public Class NetContext
	Inherits NetDef
	Implements INetContext

#Region "Member Data"

	''' <summary>
	''' Formats type names, filters members and types, supplies proxy types and loads assemblies for
	''' every lookup in this context.
	''' </summary>
	Private factory_ As NetFactory

	''' <summary>
	''' Next context searched when a lookup finds nothing here. It is set only through AttachParent,
	''' which also keeps the parent's childcontexts_ in step.
	''' </summary>
	Private parentcontext_ As NetContext

	Private name_ As String

	''' <summary>
	''' Contexts whose parent is this one. ClearCache and ClearImportsDefsCache recurse into them
	''' because their lookups fall through to this context.
	''' </summary>
	Private childcontexts_ As New List(Of NetContext)

	''' <summary>
	''' Two reference lists indexed by the User argument of AddAssembly: slot 0 holds system
	''' references and slot 1 holds user references. Every search walks slot 0 before slot 1.
	''' </summary>
	Private references_ As List(Of _Reference)() = {New List(Of _Reference)(), New List(Of _Reference)()}

	''' <summary>
	''' Number of leading entries in slot 0 that count as system references. Resetting slot 0
	''' truncates back to this count, and GAC lists only these entries.
	''' </summary>
	Private syscount_ As Integer

	''' <summary>
	''' Index in slot 1 where references added with User = 2 begin; Integer.MaxValue means there are
	''' none. ResolveAssembly and AnyPathBasedAssemblies ignore entries from this index on.
	''' </summary>
	Private firstdyn_ As Integer = Integer.MaxValue

	''' <summary>
	''' Import prefixes declared on this context alone; AllImportDefs merges them with those of
	''' every ancestor.
	''' </summary>
	Private importdefs_ As New _ImportDefs("", False)

	''' <summary>
	''' Merged import sets: slot 0 holds them without the default imports, slot 1 with them. Nothing
	''' means the slot is rebuilt on next use.
	''' </summary>
	Private allimportdefscache_(1) As _ImportDefs

	''' <summary>
	''' Type lookups keyed by the name exactly as passed to FindType, ';' marker included. A failed
	''' lookup is stored as Nothing, so it is not repeated until the caches are cleared.
	''' </summary>
	Private findtypecache_ As New Dictionary(Of String, System.Type)

	''' <summary>
	''' Member lookups made with this context's full merged import list, including the default
	''' imports.
	''' </summary>
	Private findmembercache_ As New Dictionary(Of String, System.Type)

	''' <summary>
	''' Joined form of the import list last passed to the two-argument FindMember. A different list
	''' empties globalfindmembercache_.
	''' </summary>
	Private globalimports_ As String

	Private globalfindmembercache_ As New Dictionary(Of String, System.Type)

	''' <summary>
	''' Handed to each reference's extension-method searches, and cleared together with the other
	''' lookup caches.
	''' </summary>
	Private findextendcache_ As New Dictionary(Of String, List(Of Type))

	''' <summary>
	''' Assembly whose XML documentation is currently held in docxdoccache_; only the most recently
	''' loaded one is kept.
	''' </summary>
	Private docassembcache_ As Assembly

	Private docxdoccache_ As XmlDocument

	Private Shared ReadOnly thisassembly_ As Assembly = GetType(_Debug).Assembly

#End Region

#Region "Constructors"

	''' <summary>
	''' Starts detached, with no parent, references or imports; AttachParent, AddAssembly and
	''' AddImport fill these in.
	''' </summary>
	Friend Sub New(ByVal factory As NetFactory, ByVal name As String)
		MyBase.New()
		factory_ = factory
		name_ = name
	End Sub

#End Region

#Region "Methods"

	''' <summary>
	''' Empties every lookup cache in this context and its descendants. This is needed whenever
	''' references, imports or the parent change, because cached results, including cached Nothing
	''' entries, would otherwise outlive them.
	''' </summary>
	Private Sub ClearCache()
		findtypecache_.Clear()
		findmembercache_.Clear()
		findextendcache_.Clear()
		globalfindmembercache_.Clear()
		allimportdefscache_(0) = Nothing
		allimportdefscache_(1) = Nothing
		For Each child As NetContext In childcontexts_
			child.ClearCache()
		Next
	End Sub

	''' <summary>
	''' Drops only the merged import sets, here and in every descendant, so the next AllImportDefs
	''' call rebuilds them from the current imports.
	''' </summary>
	Private Sub ClearImportsDefsCache()
		allimportdefscache_(0) = Nothing
		allimportdefscache_(1) = Nothing
		For Each child As NetContext In childcontexts_
			child.ClearImportsDefsCache()
		Next
	End Sub

	Private Shared Function FindComma(ByVal s As String, ByVal i As Integer) As Integer
		Dim p As Integer
		Do While i < Len(s)
			Select Case s.Chars(i - 1)
				Case "("c
					p += 1
				Case ")"c
					p -= 1
					If p < 0 Then Exit Do
				Case ","c
					If p = 0 Then
						Return i
					End If
			End Select
			i += 1
		Loop
		Return 0
	End Function

	''' <summary>
	''' For an imported COM type, returns the first of its interfaces that carries a
	''' CoClassAttribute, or Nothing. The interface itself is returned, not the coclass;
	''' BuildNetNames then lists that interface's name in place of the type's.
	''' </summary>
	Friend Shared Function GetCoClass(ByVal type As System.Type) As System.Type
		If Not type.IsImport Then Return Nothing
		For Each i As Type In type.GetInterfaces()
			If GetCoClassImplementation(i) IsNot Nothing Then
				Return i
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Reads only a CoClassAttribute declared directly on the type (inherit is False) and returns
	''' the class it names, or Nothing when there is none.
	''' </summary>
	Friend Shared Function GetCoClassImplementation(ByVal type As System.Type) As System.Type
		Dim attrs() As Object = type.GetCustomAttributes(GetType(CoClassAttribute), False)
		If attrs IsNot Nothing AndAlso attrs.Length > 0 Then
			Dim coclass As CoClassAttribute = CType(attrs(0), CoClassAttribute)
			Return coclass.CoClass
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Searches with this context's merged imports, without the default ones.
	''' </summary>
	Friend Function GetExtensionMethod(ByVal type As Type, ByVal name As String, ByVal pts() As Type, ByVal InvokeKind As Short) As System.Reflection.MethodInfo
		Return GetExtensionMethod(type, AllImportDefs(False).Imps, name, pts, InvokeKind)
	End Function

	''' <summary>
	''' Returns the first match found: system references first, then user references, then each
	''' ancestor with the same prefixes. Returns Nothing when nothing matches.
	''' </summary>
	Private Function GetExtensionMethod(ByVal type As Type, ByVal importprefixs As List(Of String), ByVal name As String, ByVal pts() As Type, ByVal InvokeKind As Short) As System.Reflection.MethodInfo
		For select_ As Integer = 0 To 1
			For Each r As _Reference In references_(select_)
				Dim method As System.Reflection.MethodInfo = r.GetExtensionMethod(findextendcache_, type, importprefixs, name, pts, InvokeKind)
				If method IsNot Nothing Then Return method
			Next
		Next
		If parentcontext_ IsNot Nothing Then
			Return parentcontext_.GetExtensionMethod(type, importprefixs, name, pts, InvokeKind)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Unlike GetExtensionMethod, gathers every match for one import prefix from all references of
	''' this context and every ancestor, in the order system, user, then ancestors.
	''' </summary>
	Private Function GetExtensionMethods(ByVal type As Type, ByVal importprefix As String, ByVal name As String) As List(Of MethodInfo)
		Dim ms As New List(Of MethodInfo)
		For select_ As Integer = 0 To 1
			For Each r As _Reference In references_(select_)
				ms.AddRange(r.GetExtensionMethods(findextendcache_, type, importprefix, name))
			Next
		Next
		If parentcontext_ IsNot Nothing Then
			ms.AddRange(parentcontext_.GetExtensionMethods(type, importprefix, name))
		End If
		Return ms
	End Function

	''' <summary>
	''' Builds one of two merged import sets lazily and caches it. With AddDefault = True, slot 1 is
	''' used and the default imports are added after the merge. With False, slot 0 holds exactly the
	''' imports declared on this context and its ancestors.
	''' </summary>
	Private Function AllImportDefs(ByVal AddDefault As Boolean) As _ImportDefs
		Dim cache As Integer = IIf(AddDefault, 1, 0)
		If allimportdefscache_(cache) Is Nothing Then
			allimportdefscache_(cache) = New _ImportDefs("", False)
			BuildImportDefs(allimportdefscache_(cache))
			If AddDefault Then
				allimportdefscache_(cache).AddDefault()
			End If
		End If
		Return allimportdefscache_(cache)
	End Function

	''' <summary>
	''' With useallimports False the lookup sees only the empty prefix, so names must be fully
	''' qualified to resolve.
	''' </summary>
	Private Function AllImportPrefixs(ByVal useallimports As Boolean) As List(Of String)
		If useallimports Then
			Return AllImportDefs(True).Imps
		Else
			Return New List(Of String)(New String() {""})
		End If
	End Function

	''' <summary>
	''' AssemblyResolve handler. It returns the assembly of the first reference compatible with the
	''' requested name, searching the system list first. Returning Nothing tells the runtime this
	''' handler did not resolve the request.
	''' </summary>
	Public Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
		For select_ As Integer = 0 To 1
			Dim len As Integer = references_(select_).Count
			' User entries from firstdyn_ on are never offered. For example, with five user
			' entries and firstdyn_ = 3, only indexes 0 to 2 are tried.
			If select_ = 1 AndAlso firstdyn_ < len Then len = firstdyn_
			For i As Integer = 0 To len - 1
				Dim r As _Reference = references_(select_)(i)
				If r.IsCompatible(args.Name) Then
					Return r.Assembly
				End If
			Next
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Adds this context's imports first, then the parent's, then the grandparent's, walking up the
	''' whole chain.
	''' </summary>
	Private Sub BuildImportDefs(ByVal importdefs As _ImportDefs)
		importdefs.Add(importdefs_)
		If parentcontext_ IsNot Nothing Then
			parentcontext_.BuildImportDefs(importdefs)
		End If
	End Sub

	''' <summary>
	''' Lists the members of type t into dict. Static or instance members are chosen from the flags.
	''' For COM types and interfaces it also recurses into the inherited interfaces, because
	''' reflection does not flatten interface inheritance.
	''' </summary>
	Private Sub AddNetMembers(ByVal dict As Dictionary(Of String, String), ByVal importdefs As _ImportDefs, ByVal flags As Integer, ByVal t As Type, ByVal extend As Boolean)
		Dim bf As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
		' Bit 2048 asks for both static and instance members, bit 65536 for static members only,
		' and otherwise instance members only.
		If CBool(flags And 2048) Then
			bf = bf Or (BindingFlags.Static Or BindingFlags.Instance)
		ElseIf CBool(flags And 65536) Then
			bf = bf Or BindingFlags.Static
		Else
			bf = bf Or BindingFlags.Instance
		End If
		If Not t.IsCOMObject Then
			For Each m As MemberInfo In t.GetMembers(bf)
				Dim show As Boolean = factory_.IsMemberAllowed(t, m)
				' Nested types are kept only when bit 65536 is set.
				If Not CBool(flags And 65536) Then
					Select Case m.MemberType
						Case MemberTypes.NestedType
							show = False
					End Select
				End If
				If show Then
					' If the developer has decided to suppress this member, then don't show it
					Dim attrs() As Object = m.GetCustomAttributes(GetType(System.ComponentModel.EditorBrowsableAttribute), True)
					For Each oattr As Object In attrs
						Dim attr As System.ComponentModel.EditorBrowsableAttribute = CType(oattr, System.ComponentModel.EditorBrowsableAttribute)
						If attr.State = System.ComponentModel.EditorBrowsableState.Never Then
							show = False
							Exit For
						End If
					Next
					If show Then
						' Bit 262144 selects events only; without it, events are excluded. Bit
						' 1048576 chooses full prototypes over bare names.
						If (m.MemberType = MemberTypes.Event) = CBool(flags And 262144) Then
							If CBool(flags And 1048576) Then
								AddNetMemberPrototype(dict, importdefs, flags, "", m, False, t, extend)
							Else
								AddNetMemberName(dict, importdefs, flags, m, t, extend)
							End If
						End If
					End If
				End If
			Next
		End If
		' COM objects skip reflecting their own members and are described only through their
		' interfaces. COM event-source interfaces are skipped unless events are requested.
		If t.IsCOMObject OrElse t.IsInterface Then
			For Each i As Type In t.GetInterfaces()
				If i.IsPublic AndAlso i.IsVisible Then
					If CBool(flags And 262144) OrElse Not NetType.IsComEventInterface(i) Then
						AddNetMembers(dict, importdefs, flags, i, False)
					End If
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Variant used when the caller names a member: it looks up the members of t matching prefix
	''' instead of listing all members. The part before the first '.' is dropped unless the prefix
	''' holds a '`', so 'Button1.Click' searches for 'Click' while the full prefix still goes to the
	''' prototype.
	''' </summary>
	Private Sub AddNetMembers(ByVal dict As Dictionary(Of String, String), ByVal importdefs As _ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal needparams As Boolean, ByVal t As Type, ByVal extend As Boolean)
		If Not t.IsCOMObject Then
			Dim name As String = prefix
			Dim i As Integer = name.IndexOf("`"c)
			If i = -1 Then
				i = name.IndexOf("."c)
				If i <> -1 Then
					name = name.Substring(i + 1)
				End If
			End If
			' Only bit 65536 is passed to the member lookup, so bit 2048 does not widen the search
			' here.
			For Each m As MemberInfo In NetType.GetMember(t, name, CBool(flags And 65536))
				If (m.MemberType = MemberTypes.Event) = CBool(flags And 262144) Then
					If CBool(flags And 1048576) Then
						AddNetMemberPrototype(dict, importdefs, flags, prefix, m, needparams, t, False)
					Else
						AddNetMemberName(dict, importdefs, flags, m, t, extend)
					End If
				End If
			Next
		End If
		If t.IsCOMObject OrElse t.IsInterface Then
			For Each i As Type In t.GetInterfaces()
				If i.IsPublic AndAlso i.IsVisible Then
					If CBool(flags And 262144) OrElse Not NetType.IsComEventInterface(i) Then
						AddNetMembers(dict, importdefs, flags, prefix, needparams, i, extend)
					End If
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' Adds a bare member name, tagged by kind through GetMemberName and qualified with the
	''' adjusted type name unless bit 4096 is set. For enum types only fields pass, so an enum's
	''' values are listed without its methods.
	''' </summary>
	Private Sub AddNetMemberName(ByVal dict As Dictionary(Of String, String), ByVal importdefs As _ImportDefs, ByVal flags As Integer, ByVal m As MemberInfo, ByVal t As System.Type, ByVal extend As Boolean)
		If t Is Nothing OrElse Not t.IsEnum OrElse m.MemberType = MemberTypes.Field Then
			' With bit 8192, only a delegate's Invoke method is kept; every other member returns
			' early.
			If CBool(flags And 8192) And (Not NetType.IsDelegate(t) Or m.Name <> "Invoke") Then Exit Sub
			Dim propertyfield As Boolean = m.MemberType = MemberTypes.Property OrElse m.MemberType = MemberTypes.Field
			Dim propertymethods As Boolean = CBool(flags And 524288)
			Dim legacymethods As Boolean = CBool(flags And 8388608)
			' Bit 524288 keeps only properties and fields, and bit 8388608 keeps only the other
			' kinds. With neither bit or both bits set, every kind passes.
			If (Not propertymethods AndAlso Not legacymethods) OrElse (propertymethods AndAlso propertyfield) OrElse (legacymethods AndAlso Not propertyfield) Then
				Dim name As String = GetMemberName(m, flags, t, extend)
				If name IsNot Nothing Then
					If Not CBool(flags And 4096) Then name = factory_.AdjustedTypeName(t, Nothing, importdefs, flags, True, True) & "." & name
					' dict is created case-insensitive in NetNames, so names differing only in
					' case are listed once.
					If Not dict.ContainsKey(name) Then
						dict.Add(name, Nothing)
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Adds a member's signature as a key. In mode 12 it also stores the declaring type's full
	''' name, adjusted with no imports, as the value; NetNames reports that value as type_name.
	''' </summary>
	Private Sub AddNetMemberPrototype(ByVal dict As Dictionary(Of String, String), ByVal importdefs As _ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal m As MemberInfo, ByVal needparams As Boolean, ByVal t As System.Type, ByVal extend As Boolean)
		If CBool(flags And 8192) And (Not NetType.IsDelegate(t) Or m.Name <> "Invoke") Then Exit Sub
		Dim prototype As String = GetPrototype(importdefs, flags, prefix, m, needparams, t, False, extend)
		' When bits 1048576 and 2097152 are both set (together 3145728), the signature is turned
		' into a declaration by putting keywords in front.
		If prototype IsNot Nothing AndAlso (flags And 3145728) = 3145728 Then
			Dim shared_ As Boolean = False
			Dim const_ As Boolean = False
			' Events become 'Event', or 'Sub' without bit 268435456, and methods become 'Sub' or
			' 'Function' by return type. Properties get ReadOnly or WriteOnly when one accessor is
			' missing. Fields get no kind keyword, and any other member kind adds no entry at all.
			Select Case m.MemberType
				Case MemberTypes.Event
					If CBool(flags And 268435456) Then
						prototype = "Event " & prototype
					Else
						prototype = "Sub " & prototype
					End If
				Case MemberTypes.Method
					Dim mi As MethodInfo = CType(m, MethodInfo)
					shared_ = mi.IsStatic
					If mi.ReturnType Is GetType(Void) Then
						prototype = "Sub " & prototype
					Else
						prototype = "Function " & prototype
					End If
				Case MemberTypes.Field
					Dim fi As FieldInfo = CType(m, FieldInfo)
					shared_ = fi.IsStatic
					const_ = fi.IsLiteral
				Case MemberTypes.Property
					Dim pi As PropertyInfo = CType(m, PropertyInfo)
					' A property counts as shared if either of its public accessors is static; the
					' parameterless GetGetMethod and GetSetMethod return public accessors only.
					shared_ = (pi.GetGetMethod() IsNot Nothing AndAlso pi.GetGetMethod().IsStatic) OrElse (pi.GetSetMethod() IsNot Nothing AndAlso pi.GetSetMethod().IsStatic)
					If Not pi.CanWrite Then
						prototype = "ReadOnly Property " & prototype
					ElseIf Not pi.CanRead Then
						prototype = "WriteOnly Property " & prototype
					Else
						prototype = "Property " & prototype
					End If
				Case Else
					Exit Sub
			End Select
			' Access bit 16777216 alone gives Private and bit 33554432 alone gives Friend. Both
			' bits together, or neither, give Public.
			Select Case flags And 50331648
				Case 16777216
					prototype = "Private " & prototype
				Case 33554432
					prototype = "Friend " & prototype
				Case 50331648
					prototype = "Public " & prototype
				Case Else
					prototype = "Public " & prototype
			End Select

			' Const or Shared is put in front last, and only when bit 2048 mixes static and
			' instance members, so the text reads for example 'Shared Public Function Parse(...)'.
			If CBool(flags And 2048) Then
				If const_ Then
					prototype = "Const " & prototype
				ElseIf shared_ Then
					prototype = "Shared " & prototype
				End If
			End If
		End If
		If prototype IsNot Nothing Then
			If Not dict.ContainsKey(prototype) Then
				Dim secondary As String = Nothing
				' Only mode 12 records a value; all other modes store Nothing.
				If (flags And 31) = 12 Then
					Dim emptyimports As New _ImportDefs("", False)
					secondary = factory_.AdjustedTypeName(t, Nothing, emptyimports, flags, True, True)
				End If
				dict.Add(prototype, secondary)
			End If
		End If
	End Sub

	''' <summary>
	''' Adds the name unless it is Nothing or already present.
	''' </summary>
	Private Sub AddNetTypeName(ByVal dict As Dictionary(Of String, String), ByVal name As String)
		If name IsNot Nothing AndAlso Not dict.ContainsKey(name) Then
			dict.Add(name, Nothing)
		End If
	End Sub

	''' <summary>
	''' Fills dict with names drawn from this context's references, according to the mode in the low
	''' five bits of Flags. imps is the query's own import list, and importdefs holds the merged
	''' imports used for formatting. It returns Nothing in every mode but 10, where the first
	''' matching namespace or type returns its description at once and ends the caller's walk up the
	''' parent chain.
	''' </summary>
	Private Function BuildNetNames(ByVal Flags As Integer, ByVal Prefix As String, ByVal imps As List(Of String), ByVal importdefs As _ImportDefs, ByVal dict As Dictionary(Of String, String)) As String
		Dim apptype As Integer = Flags And 31
		' In modes 4 and 12, static mode with an empty prefix lists constructors. A prototype
		' prefix ending in '*' asks for instance members, and the '*' is removed. Prototypes with
		' the prefix '*', or with an empty prefix outside static mode, list every member.
		Dim defaultinstances As Boolean = CBool(Flags And 65536) AndAlso String.IsNullOrEmpty(Prefix)
		Dim instancemembers As Boolean = CBool(Flags And 1048576) AndAlso Not defaultinstances AndAlso Prefix.EndsWith("*")
		Dim includeall As Boolean = CBool(Flags And 1048576) AndAlso (Prefix = "*" Or (Not CBool(Flags And 65536) AndAlso String.IsNullOrEmpty(Prefix)))
		If instancemembers Then
			Prefix = Left(Prefix, Len(Prefix) - 1)
		End If
		For select_ As Integer = 0 To 1
			Dim references As Integer = 0
			For Each r As _Reference In references_(select_)
				' Invalid references are listed only in modes 1, 2 and 9 and contribute nothing
				' otherwise.
				If Not r.Valid Then
					Select Case apptype
						Case 1, 2
							' When diagnosing missing references look for assemblies with missing references
							If Prefix = "" Then
								If r.Assembly Is Nothing Then
									' " O" is appended to each "!" entry. A reference named twice
									' is listed once.
									Dim name As String = "!" & r.Reference & " O"
									AddNetTypeName(dict, name)
								End If
								For Each mr As String In r.MissingReferences
									' Each missing reference name is cut at its first comma, which
									' keeps only the simple assembly name.
									mr = mr.Substring(0, mr.IndexOf(","c))
									Dim name As String = "!" & r.Name & " *requires missing reference for* " & mr & " O"
									AddNetTypeName(dict, name)
								Next
							End If
						' Mode 9 lists a failed user reference by its reference text, unless bit
						' 4096 is set.
						Case 9
							If (Flags And 4096) = 0 AndAlso select_ = 1 Then
								Dim name As String = "!" & r.Reference
								If Not dict.ContainsKey(name) Then
									dict.Add(name, Nothing)
								End If
							End If
					End Select
				Else
					Select Case apptype
						Case 4, 12
							' A query ending in '*' matches generic type definitions whose full
							' name, up to the '`' arity marker, equals an import joined to the
							' text before the '*'. For example, import
							' 'System.Collections.Generic' and query 'List*' match
							' System.Collections.Generic.List`1.
							If imps(0).EndsWith("*") Then
								Dim searchtext As String = Left(imps(0), Len(imps(0)) - 1)
								' Special case for generic types with use of parameters such as "System.Collections.Generic.Dictionary`2(Of "
								' The user might just specify "Dic*"
								For Each t As Type In r.AllowedTypes
									If t.IsGenericTypeDefinition AndAlso t.IsVisible Then
										For Each imp As String In importdefs.Imps
											If Not String.IsNullOrEmpty(imp) Then imp &= "."
											imp &= searchtext
											Dim match_ As String = t.FullName
											Dim i As Integer = InStr(match_, "`")
											If i > 0 Then match_ = Left(match_, i - 1)
											If String.Compare(match_, imp, True) = 0 Then
												match_ = factory_.AdjustedTypeName(t, Nothing, importdefs, Flags, True, False)
												AddNetTypeName(dict, match_)
											End If
										Next
									End If
								Next
							Else
								' Otherwise each name in imps is resolved as a type or nested type
								' in this reference, and its members are listed in one of the
								' three ways below.
								For Each cname As String In imps
									Dim t As Type = r.FindTypeOrSubType(cname)
									If t IsNot Nothing Then
										If includeall Then
											'add all prototypes
											For Each m As MemberInfo In t.GetMembers()
												AddNetMemberPrototype(dict, importdefs, Flags, "", m, True, t, False)
											Next
										ElseIf defaultinstances Then
											For Each c As ConstructorInfo In t.GetConstructors()
												AddNetMemberPrototype(dict, importdefs, Flags, "", c, False, t, False)
											Next
										Else
											AddNetMembers(dict, importdefs, Flags, Prefix, instancemembers, t, False)
											' Reflection does not return Object's members for an
											' interface, so they are added separately.
											If t.IsInterface Then
												AddNetMembers(dict, importdefs, Flags, "", instancemembers, GetType(Object), False)
											End If
										End If
									End If
								Next
							End If
						' Mode 3 lists member names. With bit 131072 it instead lists the allowed
						' nested types of the named type, tagged with their kind.
						Case 3
							For Each cname As String In imps
								Dim t As Type = r.FindTypeOrSubType(cname)
								If t IsNot Nothing Then
									If CBool(Flags And 131072) Then
										For Each n As Type In t.GetNestedTypes()
											If factory_.IsTypeAllowed(n) Then
												Dim name As String = n.Name & GetNetTypeKind(n)
												If Not dict.ContainsKey(name) Then
													dict.Add(name, Nothing)
												End If
											End If
										Next
									Else
										AddNetMembers(dict, importdefs, Flags, t, False)
										' Bit 4194304 suppresses Object's members for interfaces.
										If t.IsInterface AndAlso Not CBool(Flags And 4194304) Then
											AddNetMembers(dict, importdefs, Flags, GetType(Object), False)
										End If
									End If
								End If
							Next
						' Mode 7 lists the adjusted names of system-list assemblies only.
						Case 7
							If select_ = 0 Then
								Dim name As String = r.AdjustedAssemblyName(Nothing)
								If Not dict.ContainsKey(name) Then
									dict.Add(name, Nothing)
								End If
							End If

						Case 9
							' Mode 9 lists references unless bit 256 is set, and bit 512 leaves
							' out the user list. With bit 4096 each line is 'location|name';
							' otherwise it is a ''#Reference' line in which '$' marks a system
							' reference.
							If (Flags And 256) = 0 AndAlso ((select_ = 0 AndAlso references >= 0) OrElse ((Flags And 512) = 0 AndAlso select_ = 1 AndAlso references < Integer.MaxValue)) Then
								Dim name As String = Nothing
								If Not CBool(Flags And 4096) Then
									Dim sel As String = If(select_ = 0, "$", "")
									name = "'#Reference " & sel & "@" & r.AdjustedAssemblyName(Prefix)
								Else
									name = r.Location & "|" & r.AdjustedAssemblyName(Prefix)
								End If
								If Not dict.ContainsKey(name) Then
									dict.Add(name, Nothing)
								End If
							End If
						' Mode 10 joins each import with the query and converts the result to .NET
						' form. It returns the first allowed type whose namespace equals that
						' text, described as a namespace, or whose adjusted name equals it up to
						' the end or up to a '('.
						Case 10
							For Each imp As String In importdefs.Imps
								If Not String.IsNullOrEmpty(imp) Then imp = imp & "."
								imp = imp & imps(0)
								AdjustToNetTypeName(imp, New List(Of String))
								Dim implen As Integer = Len(imp)
								For Each t As Type In r.AllowedTypes
									If StrComp(t.Namespace, imp, CompareMethod.Text) = 0 Then
										Dim sb As New StringBuilder
										Dim nom As String = t.Namespace
										Dim j As Integer = nom.LastIndexOf("."c)
										If j <> -1 Then nom = nom.Substring(j + 1)
										sb.AppendLine()
										sb.AppendLine("symbol_kind=Namespace")
										sb.AppendLine("symbol_name=" & nom)
										sb.AppendLine("net_version=" & (6).ToString())
										sb.AppendLine("type_name=" & t.Namespace)
										sb.AppendLine("assembly_name=" & t.Assembly.FullName)
										Return sb.ToString()
									Else
										Dim adjustedname As String = factory_.AdjustedTypeName(t, Nothing, importdefs, Flags, False, False)
										Dim match_ As Boolean = False
										If adjustedname.StartsWith(imp, StringComparison.InvariantCultureIgnoreCase) Then
											Dim adjustedlen As Integer = Len(adjustedname)
											' For example, an adjusted name equal to the query
											' followed by '(Of T)' matches, while one followed by
											' 'Box' does not, because the next character must be
											' '(' or the name must end.
											If implen = adjustedlen OrElse (implen < adjustedlen AndAlso adjustedname.Chars(implen) = "("c) Then
												match_ = True
											End If
										End If
										If match_ Then
											Dim sb As New StringBuilder
											' symbol_name is the last dotted segment of the
											' matched part, which excludes any generic suffix
											' after it.
											Dim nom As String = Left(adjustedname, implen)
											Dim j As Integer = nom.LastIndexOf("."c)
											If j <> -1 Then nom = nom.Substring(j + 1)
											sb.AppendLine()
											sb.AppendLine("symbol_kind=Type")
											sb.AppendLine("symbol_name=" & nom)
											sb.AppendLine("net_version=" & (6).ToString())
											sb.AppendLine("type_name=" & adjustedname)
											sb.AppendLine("assembly_name=" & t.Assembly.FullName)
											Return sb.ToString()
										End If
									End If

								Next
							Next
						' Mode 6 adds nothing for valid references.
						Case 6
						Case Else
							Dim ts As Type() = r.AllowedTypes
							Dim addtypekind As Boolean = apptype = 15
							For Each t As Type In ts
								Dim name As String = factory_.AdjustedTypeName(t, Nothing, importdefs, Flags, False, addtypekind)
								' Skips _Debug and compiler-generated types, whose names start
								' with '<'.
								If name = "FendaLin.Basic._Debug" OrElse name(0) = "<"c Then Continue For
								Dim namelen As Integer = Len(name)
								Select Case apptype
									' Mode 1 lists the level just below Prefix: a namespace
									' segment tagged ' O', or a type tagged with its kind. With
									' bit 16384 it instead lists the namespace part of each type
									' name.
									Case 1
										Dim secondary As String = Nothing
										If CBool(Flags And 16384) Then
											Dim i As Integer = InStrRev(name, ".")
											If i > 0 Then
												secondary = Left(name, i - 1)
											End If
										Else
											Dim plen As Integer = Len(Prefix)
											If plen = 0 Then
												Dim i As Integer = InStr(name, ".")
												If i > 0 Then
													secondary = Left(name, i - 1) & " O"
												End If
											ElseIf plen < namelen AndAlso name.Chars(plen) = "."c AndAlso StrComp(Prefix, Left(name, plen), CompareMethod.Text) = 0 Then
												Dim i As Integer = InStr(plen + 2, name, ".")
												If i > 0 Then
													secondary = Mid(name, plen + 2, i - plen - 2) & " O"
												Else
													Dim j As Integer = InStr(plen + 2, name, "+")
													If j = 0 Then
														secondary = Mid(name, plen + 2) & GetNetTypeKind(t)
													Else
														' A child namespace is being declared within the current namespace -- so do not declare it as another namespace.  It will be declared as part of the current namespace in due course
													End If
												End If
											End If
										End If
										AddNetTypeName(dict, secondary)
									Case 2
										' Bit 268435456 keeps interfaces only. Bit 256 keeps types
										' that can be created and shows imported COM types by
										' their coclass interface's name. Otherwise every type is
										' kept.
										If CBool(Flags And 268435456) Then
											If Not t.IsInterface Then
												Continue For
											End If
										ElseIf CBool(Flags And 256) Then
											' Types on which you can call New.  Exclude:
											' 1. virtual classes
											' 2. primitives and others with no constructors
											' 3. special tricky objects with no constructors
											If t.GetNestedTypes().Length = 0 AndAlso (t.IsAbstract OrElse t.GetConstructors().Length = 0) Then
												Continue For
											End If
											Dim ct As Type = GetCoClass(t)
											If ct IsNot Nothing Then
												name = factory_.AdjustedTypeName(ct, Nothing, importdefs, Flags, False, addtypekind)
											Else
												' Leave name as is
											End If
										Else
											' Show everything
										End If
										' With bit 16384, only direct children of Prefix are
										' listed: top-level types when Prefix is empty, otherwise
										' names one segment below it. Public nested types are
										' added too when bit 2048 is set, with '+' shown as '.'.
										If CBool(Flags And 16384) Then
											Dim plen As Integer = Len(Prefix)
											If plen = 0 Then
												If Not t.IsNested AndAlso Not name.Contains(".") Then
													AddNetTypeName(dict, name & GetNetTypeKind(t))
												End If
											ElseIf StrComp(Prefix & ".", Left(name, plen + 1), CompareMethod.Text) = 0 Then
												Dim child As String = Mid(name, plen + 2)
												If Not t.IsNested AndAlso Not child.Contains(".") Then
													AddNetTypeName(dict, child & GetNetTypeKind(t))
												ElseIf t.IsNestedPublic AndAlso CBool(Flags And 2048) Then
													AddNetTypeName(dict, child.Replace("+"c, "."c) & GetNetTypeKind(t))
												End If
											End If
										Else
											' Otherwise each import decides what is listed. A
											' trailing '*' matches generic definitions, an empty
											' import lists first segments, and any other import
											' lists the segment just below it.
											For Each imp As String In imps
												Dim match_ As String = Nothing
												Dim implen As Integer = Len(imp)
												If Right(imp, 1) = "*" Then
													' The '*' must fall where the name has its '('. For
													' example, imp 'List*' has length 5, so a generic
													' name whose fifth character is '(' matches when its
													' first four characters equal 'List'. The part after
													' the last '.' or '+' is then listed.
													If t.IsGenericTypeDefinition AndAlso Mid(name, implen, 1) = "(" Then
														implen -= 1
														If StrComp(Left(name, implen), Left(imp, implen), CompareMethod.Text) = 0 Then
															' Get last occurrence of both '.' and '+' - take the greater of the two
															Dim i As Integer = InStrRev(name, ".", implen)
															Dim j As Integer = InStrRev(name, "+", implen)
															If j > i Then
																i = j
															End If
															If i > 0 Then
																match_ = Mid(name, i + 1) & GetNetTypeKind(t)
															ElseIf InStr(implen + 2, name, "+") = 0 Then
																match_ = name & GetNetTypeKind(t)
															End If
														End If
													End If
												ElseIf implen = 0 Then
													' An empty import gives each name's first segment,
													' tagged ' O' when more segments follow.
													Dim i As Integer = InStr(name, ".")
													If i > 0 Then
														match_ = Left(name, i - 1) & " O"
													Else
														match_ = name & GetNetTypeKind(t)
													End If
												ElseIf implen < namelen AndAlso name.Chars(implen) = "."c AndAlso StrComp(Left(name, implen), imp, CompareMethod.Text) = 0 Then
													Dim i As Integer = InStr(implen + 2, name, ".")
													If i > 0 Then
														match_ = Mid(name, implen + 2, i - implen - 2) & " O"
													Else
														Dim j As Integer = InStr(implen + 2, name, "+")
														If j = 0 Then
															' E.g. My.Forms
															match_ = Mid(name, implen + 2) & GetNetTypeKind(t)
														Else
															' E.g. FendaLin.Basic.Manager+Event
															' A child namespace is being declared within the current namespace -- so do not declare it as another namespace.  It will be declared as part of the current namespace in due course
														End If
													End If
												End If
												AddNetTypeName(dict, match_)
											Next
										End If
									' Mode 15 lists, for non-abstract types only, the segment
									' right below each non-empty import.
									Case 15
										If Not t.IsAbstract Then
											For Each imp As String In imps
												Dim implen As Integer = Len(imp)
												If 0 < implen AndAlso implen < namelen AndAlso name.Chars(implen) = "."c AndAlso StrComp(Left(name, implen), imp, CompareMethod.Text) = 0 Then
													Dim match_ As String = Nothing
													Dim i As Integer = InStr(implen + 2, name, ".")
													If i = 0 Then
														match_ = Mid(name, implen + 2) & GetNetTypeKind(t)
													Else
														match_ = Mid(name, implen + 2, i - implen - 2) & " O"
													End If
													AddNetTypeName(dict, match_)
												End If
											Next
										End If
								End Select
							Next
					End Select
					' Counts the valid references handled in the current list; the counter
					' restarts for each list.
					references += 1
				End If

			Next
		Next
		' Extension methods are added only in modes 3, 4 and 12, outside static and event queries,
		' and not when listing every member. The type named by imps(0) is looked up without
		' imports, and each merged import is converted to a namespace to search.
		If Not CBool(Flags And 65536) AndAlso Not CBool(Flags And 262144) And Not includeall Then
			' Add any matching extension methods
			If apptype = 3 OrElse apptype = 4 OrElse apptype = 12 Then
				Dim extendtype As Type = FindTypeForExtensions(imps(0))
				If extendtype IsNot Nothing Then
					For Each imp As String In importdefs.Imps
						AdjustToNetTypeName(imp, New List(Of String))
						Dim ms As List(Of MethodInfo) = GetExtensionMethods(extendtype, imp, Prefix)
						If ms IsNot Nothing Then
							For Each mi As MethodInfo In ms
								If CBool(Flags And 1048576) Then
									' The static bit is forced on and extend is True, so the
									' extension's first parameter is dropped from the prototype
									' and its name gets the extension tag.
									AddNetMemberPrototype(dict, importdefs, Flags Or 65536, Prefix, mi, False, mi.DeclaringType, True)
								Else
									AddNetMemberName(dict, importdefs, Flags Or 65536, mi, mi.DeclaringType, True)
								End If
							Next
						End If
					Next
				End If
			End If
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Resolves a member name with this context's full imports and caches the result, Nothing
	''' included, until the caches are cleared.
	''' </summary>
	Friend Function FindMember(ByVal Name As String) As Type
		Dim t As Type = Nothing
		If findmembercache_.TryGetValue(Name, t) Then Return t
		FindMemberNoCache(Name, AllImportPrefixs(True), t)
		findmembercache_.Add(Name, t)
		Return t
	End Function

	''' <summary>
	''' Same lookup with an explicit import list. Its cache serves one list at a time: the list is
	''' joined as 'imp|imp|', so {'System','System.IO'} gives 'System|System.IO|', and any change
	''' empties the cache.
	''' </summary>
	Friend Function FindMember(ByVal Name As String, ByVal ImportPrefixs As List(Of String)) As Type
		Dim sb As New StringBuilder()
		For Each imp As String In ImportPrefixs
			sb.Append(imp)
			sb.Append("|")
		Next
		Dim strimports As String = sb.ToString()
		If strimports <> globalimports_ Then
			globalimports_ = strimports
			globalfindmembercache_.Clear()
		End If

		Dim t As Type = Nothing
		If globalfindmembercache_.TryGetValue(Name, t) Then Return t
		FindMemberNoCache(Name, ImportPrefixs, t)
		globalfindmembercache_.Add(Name, t)
		Return t
	End Function

	''' <summary>
	''' Each reference receives the current t by reference and may set it. The scan stops as soon as
	''' a reference reports an ambiguous match; otherwise it goes through all references and then
	''' the ancestors.
	''' </summary>
	Friend Sub FindMemberNoCache(ByVal Name As String, ByVal ImportPrefixs As List(Of String), ByRef t As Type)
		For select_ As Integer = 0 To 1
			For Each r As _Reference In references_(select_)
				r.FindMember(Name, ImportPrefixs, t)
				If t Is GetType(_AmbiguousType) Then
					Exit Sub
				End If
			Next
		Next
		If parentcontext_ IsNot Nothing Then
			parentcontext_.FindMemberNoCache(Name, ImportPrefixs, t)
		End If
	End Sub

	Friend Function FindType(ByVal TypeName As String) As Type
		' A leading ";" means the lookup uses only the empty import prefix. The ";" is stripped
		' from the name looked up but kept in the cache key, so the two lookups are cached apart.
		Dim key As String = TypeName
		Dim useimports As Boolean = Not TypeName.StartsWith(";")
		If Not useimports Then TypeName = Mid(TypeName, 2)
		Dim t As Type = Nothing
		If findtypecache_.TryGetValue(key, t) Then Return t
		FindTypeNoCache(TypeName, AllImportPrefixs(useimports), t)
		findtypecache_.Add(key, t)
		Return t
	End Function

	''' <summary>
	''' Same walk as FindMemberNoCache, but for type names.
	''' </summary>
	Private Sub FindTypeNoCache(ByVal TypeName As String, ByVal ImportPrefixs As List(Of String), ByRef t As Type)
		For select_ As Integer = 0 To 1
			For Each r As _Reference In references_(select_)
				r.FindType(TypeName, ImportPrefixs, t)
				If t Is GetType(_AmbiguousType) Then
					Exit Sub
				End If
			Next
		Next
		If parentcontext_ IsNot Nothing Then
			parentcontext_.FindTypeNoCache(TypeName, ImportPrefixs, t)
		End If
	End Sub

	''' <summary>
	''' Returns the first reference's match for the exact name, with no imports, no ambiguity check
	''' and no caching.
	''' </summary>
	Private Function FindTypeForExtensions(ByVal TypeName As String) As System.Type
		For select_ As Integer = 0 To 1
			For Each r As _Reference In references_(select_)
				Dim t As System.Type = r.FindType(TypeName)
				If t IsNot Nothing Then
					Return t
				End If
			Next
		Next
		If parentcontext_ IsNot Nothing Then
			Return parentcontext_.FindTypeForExtensions(TypeName)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Returns the member's name with a kind tag, or Nothing when the member is filtered out.
	''' Constructors never get a name. Methods must match the static mode of bit 65536 and be
	''' visible, and generic method definitions end in '(Of A' instead of ' A'.
	''' </summary>
	Private Function GetMemberName(ByVal m As MemberInfo, ByVal flags As Integer, ByVal t As Type, ByVal extend As Boolean) As String
		If Not factory_.IsMemberAllowed(t, m) Then Return Nothing

		Select Case m.MemberType
			Case MemberTypes.Constructor
				Return Nothing
			Case MemberTypes.Method
				Dim mi As MethodInfo = CType(m, MethodInfo)
				If mi.IsStatic <> CBool(flags And 65536) Then
					Return Nothing
				End If
				If Not IsMethodVisible(mi, t) Then
					Return Nothing
				End If
				If extend Then Return m.Name & " R"
				If mi.IsGenericMethodDefinition Then
					Return m.Name & "(Of A"
				Else
					Return m.Name & " A"
				End If
			Case MemberTypes.Property
				Return m.Name & " B"
			Case MemberTypes.Field
				' Enum fields are tagged ' E'; other fields share the ' B' tag with properties.
				Return m.Name & IIf(t.IsEnum, " E", " B")
			Case MemberTypes.Event
				Return m.Name & " D"
			Case MemberTypes.NestedType
				Return m.Name & GetNetTypeKind(CType(m, Type))
			Case Else
				Return Nothing
		End Select

	End Function

	''' <summary>
	''' The order matters: primitives and enums are value types too, so they are tested before the
	''' general value-type case. Generic value-type definitions fall through to the later tests.
	''' </summary>
	Private Function GetNetTypeKind(ByVal t As Type) As String
		If t.IsPrimitive Then
			Return " G"
		ElseIf t.IsEnum Then
			Return " F"
		ElseIf t.IsValueType AndAlso Not t.IsGenericTypeDefinition Then
			Return " J"
		ElseIf t.IsInterface Then
			Return " K"
		ElseIf NetType.IsDelegate(t) Then
			Return " L"
		Else
			Return " H"
		End If
	End Function

	Private Function GetNetTypeName(ByVal t As Type) As String
		Return factory_.AdjustedTypeName(t, Nothing, AllImportDefs(False), 0, True, True) & GetNetTypeKind(t)
	End Function

	''' <summary>
	''' Looks for '&lt;assembly name&gt;.xml' next to the assembly, in the current directory, in the
	''' reference-assembly folders under ProgramFiles, and in a culture subfolder of the framework
	''' directory. Returns the first path that exists, or Nothing.
	''' </summary>
	Public Function GetDocFile(ByVal assemb As Assembly) As String
		Dim path As String = IO.Path.GetDirectoryName(assemb.Location)
		Dim name As String = IO.Path.GetFileNameWithoutExtension(assemb.Location) + ".xml"
		Dim progfiles As String = Environment.GetEnvironmentVariable("ProgramFiles")
		For p As Integer = 0 To 8
			Select Case p
				' Case 0 keeps the assembly's own directory.
				Case 0
				Case 1
					path = CurDir()
				Case 2
					path = progfiles & " (x86)\Reference Assemblies\Microsoft\Framework\v4.0"
				Case 3
					path = progfiles & "\Reference Assemblies\Microsoft\Framework\v4.0"
				Case 4
					path = progfiles & " (x86)\Reference Assemblies\Microsoft\Framework\v3.5"
				Case 5
					path = progfiles & "\Reference Assemblies\Microsoft\Framework\v3.5"
				Case 6
					path = progfiles & " (x86)\Reference Assemblies\Microsoft\Framework\v3.0"
				Case 7
					path = progfiles & "\Reference Assemblies\Microsoft\Framework\v3.0"
				Case 8
					path = Environment.GetEnvironmentVariable("SystemRoot") & "\Microsoft.NET\Framework\v2.0.50727\" & Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
			End Select
			If IO.File.Exists(path & "\" & name) Then
				Return path & "\" & name
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Builds the parameter part of an XML documentation member ID, such as
	''' '(System.String,System.Int32)'. A member without parameters gets no parentheses at all,
	''' because Nothing concatenates as empty.
	''' </summary>
	Private Function GetDocParameters(ByVal pis() As System.Reflection.ParameterInfo) As String
		Dim parameters As String = Nothing
		If pis Is Nothing OrElse pis.Length = 0 Then
			Return Nothing
		End If
		For Each pi As ParameterInfo In pis
			If parameters <> Nothing Then
				parameters &= ","
			End If
			parameters &= GetDocTypeName(pi.ParameterType)
		Next
		Return "(" & parameters & ")"
	End Function

	''' <summary>
	''' Maps the member to its documentation ID, the prefix M:, E:, F: or P: followed by the
	''' declaring type's full name; constructors use '#ctor'.
	''' </summary>
	Private Function GetDocSummary(ByVal m As MemberInfo, ByVal t As Type) As String
		Dim summary As String = Nothing
		Dim typename As String = GetDocTypeName(t)
		Dim assemb As Assembly = t.Assembly
		Select Case m.MemberType
			Case MemberTypes.Constructor
				Dim ci As ConstructorInfo = CType(m, ConstructorInfo)
				summary = GetDocSummary(assemb, "M:" & typename & ".#ctor" & GetDocParameters(ci.GetParameters()))
			Case MemberTypes.Event
				summary = GetDocSummary(assemb, "E:" & typename & "." & m.Name)
			Case MemberTypes.Method
				Dim mi As MethodInfo = CType(m, MethodInfo)
				summary = GetDocSummary(assemb, "M:" & typename & "." & m.Name & GetDocParameters(mi.GetParameters()))
			Case MemberTypes.Field
				summary = GetDocSummary(assemb, "F:" & typename & "." & m.Name)
			Case MemberTypes.Property
				summary = GetDocSummary(assemb, "P:" & typename & "." & m.Name)
			Case MemberTypes.Constructor Or MemberTypes.Event
		End Select
		Return summary
	End Function

	''' <summary>
	''' Only the last loaded documentation file is cached, so alternating between assemblies reloads
	''' their files.
	''' </summary>
	Private Function GetDocSummary(ByVal assemb As Assembly, ByVal key As String) As String
		Dim xdoc As XmlDocument = docxdoccache_
		If docassembcache_ IsNot assemb Then
			Dim path As String = GetDocFile(assemb)
			If Not String.IsNullOrEmpty(path) Then
				xdoc = New XmlDocument
				' With no resolver, loading does not fetch DTDs or other external resources the
				' file refers to.
				xdoc.XmlResolver = Nothing
				Try
					' A file that fails to load gives Nothing and leaves the cache unchanged.
					xdoc.Load(path)
					docassembcache_ = assemb
					docxdoccache_ = xdoc
				Catch
					Return Nothing
				End Try
			End If
			If xdoc Is Nothing Then Return Nothing
		End If
		Dim node As XmlNode = xdoc.SelectSingleNode("doc/members/member[@name='" & key & "']/summary")
		If node Is Nothing Then Return Nothing
		Dim summary As String = node.InnerText
		' Tabs and line breaks become spaces, then double spaces are collapsed until the length
		' stops changing. For example, 'a', CR LF and two spaces, then 'b' becomes 'a b'.
		summary = Replace(summary, vbTab, " ")
		summary = Replace(summary, vbCr, " ")
		summary = Replace(summary, vbLf, " ")
		Dim prevlen As Integer
		Do
			prevlen = Len(summary)
			summary = Replace(summary, "  ", " ")
		Loop While Len(summary) <> prevlen
		Return Trim(summary)
	End Function

	Private Function GetDocTypeName(ByVal t As Type) As String
		' Remove the assembly full name specified by the GetType operator - e.g. "System.String, mscorlib, ..."
		Return Split(t.FullName, ",", 2)(0)
	End Function

	''' <summary>
	''' Returns a member's signature, or Nothing when the member is filtered out or does not
	''' qualify. needparams limits the result to members that can take an argument list: methods
	''' with parameters or an array return, indexed or array-typed properties, and array fields.
	''' </summary>
	Private Function GetPrototype(ByVal importdefs As _ImportDefs, ByVal flags As Integer, ByVal prefix As String, ByVal m As MemberInfo, ByVal needparams As Boolean, ByVal t As Type, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
		Dim prototype As String = Nothing
		If Not factory_.IsMemberAllowed(t, m) Then Return Nothing

		Select Case m.MemberType
			Case MemberTypes.Constructor
				' Constructors qualify only with bit 2048 or 65536, and only when no parameter
				' list is required.
				If CBool(flags And 2048) OrElse CBool(flags And 65536) Then
					If Not needparams Then
						prototype = GetPrototype(importdefs, CType(m, ConstructorInfo), flags, abbrev)
					End If
				End If
			Case MemberTypes.Event
				' An event is shown with its delegate's Invoke signature. When prefix has a '.',
				' the name becomes the prefix with '.' replaced by '_', so 'Button1.Click' gives
				' 'Button1_Click', and bit 16384 appends ' Handles Button1.Click'.
				Dim d As MethodInfo = CType(m, EventInfo).EventHandlerType.GetMethod("Invoke")
				Dim eventprefix As String = m.Name
				Dim prop As Integer = InStr(prefix, ".")
				If prop <> 0 Then eventprefix = Replace(prefix, ".", "_")
				prototype = GetPrototype(importdefs, eventprefix, d, flags, abbrev, extend)
				If prop <> 0 AndAlso CBool(flags And 16384) Then
					prototype = prototype & " Handles " & prefix
				End If
			Case MemberTypes.Method
				Dim mi As MethodInfo = CType(m, MethodInfo)
				If CBool(flags And 2048) OrElse mi.IsStatic = CBool(flags And 65536) Then
					' With needparams set, a method still qualifies through an array return type.
					If Not needparams OrElse mi.GetParameters().Length > 0 OrElse mi.ReturnType IsNot Nothing AndAlso mi.ReturnType.IsArray Then
						If IsMethodVisible(mi, t) Then
							prototype = GetPrototype(importdefs, m.Name, mi, flags, abbrev, extend)
						End If
					End If
				End If
			Case MemberTypes.Field
				Dim fi As FieldInfo = CType(m, FieldInfo)
				' AndAlso binds tighter than OrElse. A field qualifies when its static-ness fits
				' the flags and no parameters are needed, or whenever its type is an array.
				If (CBool(flags And 2048) OrElse fi.IsStatic = CBool(flags And 65536)) AndAlso Not needparams OrElse fi.FieldType.IsArray Then
					prototype = GetPrototype(importdefs, m.Name, fi, flags, abbrev)
				End If
			Case MemberTypes.Property
				Dim pi As PropertyInfo = CType(m, PropertyInfo)
				Dim shared_ As Boolean = (pi.GetGetMethod() IsNot Nothing AndAlso pi.GetGetMethod().IsStatic) OrElse (pi.GetSetMethod() IsNot Nothing AndAlso pi.GetSetMethod().IsStatic)
				' Same grouping: a property qualifies with a matching scope and no needparams, or
				' whenever it is indexed or array-typed.
				If (CBool(flags And 2048) OrElse shared_ = CBool(flags And 65536)) AndAlso Not needparams OrElse pi.GetIndexParameters().Length > 0 OrElse pi.PropertyType.IsArray Then
					prototype = GetPrototype(importdefs, m.Name, pi, flags, abbrev)
				End If
		End Select
		Return prototype
	End Function

	''' <summary>
	''' A constructor prototype is the declaring type's short name followed by the parameter list.
	''' </summary>
	Private Function GetPrototype(ByVal importdefs As _ImportDefs, ByVal c As ConstructorInfo, ByVal flags As Integer, ByVal abbrev As Boolean) As String
		Dim prototype As New StringBuilder
		prototype.Append(c.DeclaringType.Name)
		prototype.Append(GetPrototype(importdefs, c.GetParameters(), flags, abbrev, False))
		Return prototype.ToString()
	End Function

	Private Function GetPrototype(ByVal importdefs As _ImportDefs, ByVal name As String, ByVal f As FieldInfo, ByVal flags As Integer, ByVal abbrev As Boolean) As String
		Dim prototype As New StringBuilder

		prototype.Append(name)
		If Not abbrev Then
			prototype.Append(" As ")
			prototype.Append(factory_.AdjustedTypeName(f.FieldType, Nothing, importdefs, flags, True, True))
		End If
		Return prototype.ToString()
	End Function

	''' <summary>
	''' Generic method definitions get their type parameters as '(Of T, U)' before the parameter
	''' list. The return type follows ' As ' unless the form is abbreviated or the method returns
	''' nothing.
	''' </summary>
	Private Function GetPrototype(ByVal importdefs As _ImportDefs, ByVal name As String, ByVal m As MethodInfo, ByVal flags As Integer, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
		Dim prototype As New StringBuilder
		prototype.Append(name)
		If m.IsGenericMethodDefinition Then
			Dim first As Boolean = True
			prototype.Append("(Of ")
			For Each t As Type In m.GetGenericArguments()
				If first Then
					first = False
				Else
					prototype.Append(", ")
				End If
				prototype.Append(factory_.AdjustedTypeName(t, Nothing, importdefs, flags, True, True))
			Next
			prototype.Append(")"c)
		End If
		prototype.Append(GetPrototype(importdefs, m.GetParameters(), flags, abbrev, extend))
		If Not abbrev AndAlso m.ReturnType IsNot GetType(Void) Then
			prototype.Append(" As ")
			prototype.Append(factory_.AdjustedTypeName(m.ReturnType, Nothing, importdefs, flags, True, True))
		End If
		Return prototype.ToString()
	End Function

	Private Function GetPrototype(ByVal importdefs As _ImportDefs, ByVal name As String, ByVal p As PropertyInfo, ByVal flags As Integer, ByVal abbrev As Boolean) As String
		Dim prototype As New StringBuilder
		prototype.Append(name)
		If p.GetIndexParameters() IsNot Nothing AndAlso p.GetIndexParameters().Length > 0 Then
			prototype.Append(GetPrototype(importdefs, p.GetIndexParameters(), flags, abbrev, False))
		End If
		If Not abbrev Then
			prototype.Append(" As " & factory_.AdjustedTypeName(p.PropertyType, Nothing, importdefs, flags, True, True))
		End If
		Return prototype.ToString()
	End Function

	''' <summary>
	''' Formats a parameter list. The full form, such as '(ByVal a As Integer, Optional ByVal b As
	''' String)', always has parentheses. The abbreviated form lists types only, such as
	''' '(Integer,String)', and is empty when there are no parameters.
	''' </summary>
	Private Function GetPrototype(ByVal importdefs As _ImportDefs, ByVal ps() As ParameterInfo, ByVal flags As Integer, ByVal abbrev As Boolean, ByVal extend As Boolean) As String
		Dim prototype As New StringBuilder
		Dim comma As String = ""
		If Not abbrev OrElse ps.Length > 0 Then
			prototype.Append("("c)
		End If
		' count is decremented first, so it reaches 0 at the last parameter, the only one checked
		' for ParamArray. That keyword replaces Optional and ByVal or ByRef.
		Dim count As Integer = ps.Length
		For Each p As ParameterInfo In ps
			count -= 1
			' A return-value parameter is skipped.
			If p.IsRetval Then Continue For
			If extend Then
				' Drop first parameter in an extend method
				extend = False
				Continue For
			End If
			prototype.Append(comma)
			If Not abbrev Then
				If count = 0 AndAlso NetType.IsParamArray(p) Then
					prototype.Append("ParamArray ")
				Else
					If p.IsOptional Then prototype.Append("Optional ")
					If p.ParameterType.IsByRef Then
						prototype.Append("ByRef ")
					Else
						prototype.Append("ByVal ")
					End If
				End If
				prototype.Append(p.Name)
				prototype.Append(" As ")
			End If
			prototype.Append(factory_.AdjustedTypeName(p.ParameterType, Nothing, importdefs, flags, Not abbrev, True))
			If Not abbrev Then
				comma = ", "
			Else
				comma = ","
			End If
		Next
		If Not abbrev OrElse ps.Length > 0 Then
			prototype.Append(")"c)
		End If
		Return prototype.ToString()
	End Function

	''' <summary>
	''' Hides accessors, operators and other special-name methods, and hides Object's basic methods
	''' on _Debug.
	''' </summary>
	Private Function IsMethodVisible(ByVal m As MethodInfo, ByVal t As Type) As Boolean
		If t Is GetType(_Debug) Then
			Select Case m.Name
				Case "GetType", "Equals", "GetHashCode", "ToString"
					Return False
			End Select
		End If
		Return Not m.IsSpecialName
	End Function

	' Any dynamic path based assemblies (not GAC based)
	Private Function AnyPathBasedAssemblies() As Boolean
		' Dynamic user entries from firstdyn_ on are ignored here, as in ResolveAssembly.
		For select_ As Integer = 0 To 1
			Dim len As Integer = references_(select_).Count
			If select_ = 1 AndAlso firstdyn_ < len Then len = firstdyn_
			For i As Integer = 0 To len - 1
				Dim r As _Reference = references_(select_)(i)
				If r.Valid AndAlso Not r.GlobalAssemblyCache Then
					Return True
				End If
			Next
		Next
		Return False
	End Function

	''' <summary>
	''' Returns the 1-based position of the first ',' or unmatched ')' at depth 0 and outside double
	''' quotes, scanning from first; returns 0 if there is none. For example, in 'A(Of B, C)'
	''' scanning from after '(Of ' finds the ',' after B, and the next scan finds the final ')'.
	''' </summary>
	Private Shared Function FindSep(ByVal first As Integer, ByVal s As String) As Integer
		Dim q As Boolean = False
		Dim b As Integer = 0
		For i As Integer = first To Len(s)
			Select Case Mid(s, i, 1)
				Case """"
					q = Not q
				Case "("
					If Not q Then b += 1
				Case ")"
					If Not q Then
						If b = 0 Then Return i
						b -= 1
					End If
				Case ","
					If Not q AndAlso b = 0 Then
						Return i
					End If
			End Select
		Next
		Return 0
	End Function

	''' <summary>
	''' True when an equal reference is already held by this context or any ancestor.
	''' </summary>
	Private Function FindReference(ByVal reference As _Reference) As Boolean
		For select_ As Integer = 0 To 1
			For Each r As _Reference In references_(select_)
				If r.IsSame(reference) Then
					Return True
				End If
			Next
		Next
		If parentcontext_ IsNot Nothing Then
			Return parentcontext_.FindReference(reference)
		End If
		Return False
	End Function

	''' <summary>
	''' Resolves a type name in order: through the references and imports, then VB alias names, then
	''' the _Debug and _TypeProxy types by name, then proxy types from the factory. An ambiguous
	''' match gives Nothing at once, with no fallback.
	''' </summary>
	Private Function FindTypeNoCache_(ByRef Prefix As String, ByVal ImportPrefixs As List(Of String), ByVal lookup As Boolean, ByRef proxyindex As Integer) As Type
		Dim t As Type = Nothing
		FindTypeNoCache(Prefix, ImportPrefixs, t)
		If t Is GetType(_AmbiguousType) Then Return Nothing
		If t IsNot Nothing Then Return t
		t = factory_.VBAlias(Prefix)
		If t IsNot Nothing Then Return t

		If Prefix = "FendaLin.Basic._Debug" OrElse Prefix.StartsWith("FendaLin.Basic._TypeProxy") Then
			Return Type.GetType(Prefix)
		End If

		' A trailing array suffix is split off unless the name ends in ']]', which marks
		' assembly-qualified generic arguments. For example, 'Foo[,]' has its last '[' at index 3
		' and length 6, so rank = 2.
		Dim ix As Integer = -1
		If Not Prefix.EndsWith("]]") Then
			ix = Prefix.LastIndexOf("["c)
		End If
		If ix < 0 Then
			Return factory_.GetProxyType(Prefix, lookup, proxyindex)
		End If
		Dim name As String = Prefix.Substring(0, ix)
		Dim basetype As Type = factory_.GetProxyType(name, True, proxyindex)
		Dim rank As Integer = Prefix.Length - ix - 1
		' MakeArrayType() gives a one-dimensional zero-based array type, which differs from
		' MakeArrayType(1), so rank 1 uses the parameterless form.
		If rank = 1 Then
			Return basetype.MakeArrayType()
		Else
			Return basetype.MakeArrayType(rank)
		End If
	End Function

	Private Shared Function TrimTab(ByVal s As String) As String
		Return Trim(Replace(s, vbTab, " "))
	End Function

	''' <summary>
	''' Converts prefix in place into .NET type-name form, with the proxy index discarded.
	''' </summary>
	Private Sub AdjustToNetTypeName(ByRef prefix As String, ByVal importprefixs As List(Of String))
		Dim dummyproxyindex As Integer = 0
		AdjustToNetTypeName_(prefix, importprefixs, False, dummyproxyindex)
	End Sub

	''' <summary>
	''' Rewrites prefix in place. A plain name becomes the full name of the type it resolves to,
	''' '$FendaLin(' markers become proxy types' qualified names, and '(Of ...)' syntax becomes CLR
	''' generic syntax. A plain name that resolves to nothing is left as it is.
	''' </summary>
	Private Sub AdjustToNetTypeName_(ByRef prefix As String, ByVal importprefixs As List(Of String), ByVal lookup As Boolean, ByRef proxyindex As Integer)
		Dim i As Integer = InStr(prefix, "(Of ")
		If i = 0 Then
			i = InStr(prefix, "$FendaLin(")
			If i = 0 Then
				If Not String.IsNullOrEmpty(prefix) Then
					Dim t As Type = FindTypeNoCache_(prefix, importprefixs, lookup, proxyindex)
					If t IsNot Nothing Then
						prefix = t.FullName
					End If
				End If
			Else
				Do
					Dim j As Integer = InStr(i, prefix, ")")
					If j = 0 Then Exit Sub
					Dim p As Integer = InStr(i, prefix, "=")
					If p = 0 OrElse p > j Then Exit Sub
					' "$FendaLin(" is 10 characters long. The proxy type name is the text between it
					' and "=". The whole marker, up to ")", is replaced by that proxy's assembly
					' qualified name, or by Object's when no proxy is found.
					Dim typename As String = Mid(prefix, i + 10, p - i - 10)
					Dim t As Type = factory_.GetProxyType(typename, lookup, proxyindex)
					prefix = Left(prefix, i - 1) & (If(t, GetType(Object))).AssemblyQualifiedName & Mid(prefix, j + 1)
					i = InStr(prefix, "$FendaLin(")
				Loop While i <> 0
			End If
		Else
			' For example, 'List(Of Integer)' is split at each top-level ',' and at the closing
			' ')'. Each type argument is converted recursively and resolved, or replaced by Object
			' when unresolved, giving 'List`1[[<qualified name>]]'. Text after the ')' has each
			' '.' turned into '+', as for a nested type of the generic.
			Dim arity As Integer = 0
			Dim p As Integer = i + 4
			Dim arglist As String = ""
			Do
				Dim s As Integer = FindSep(p, prefix)
				' Text with no closing separator leaves prefix unchanged.
				If s = 0 Then Exit Sub
				Dim typearg As String = TrimTab(Mid(prefix, p, s - p))
				Dim last As Boolean = Mid(prefix, s, 1) = ")"
				AdjustToNetTypeName_(typearg, importprefixs, True, proxyindex)
				Dim t As Type = FindTypeNoCache_(typearg, importprefixs, True, proxyindex)
				arglist &= "[" & (If(t, GetType(Object))).AssemblyQualifiedName & "]"
				arity += 1
				p = s + 1
				If last Then Exit Do
				arglist &= ","
			Loop
			prefix = TrimTab(Left(prefix, i - 1)) & "`" & CStr(arity) & Replace(TrimTab(Mid(prefix, p)), ".", "+") & "[" & arglist & "]"
			' A short generic name is looked up under the imports, as the non-generic branch does.
			Dim gt As Type = Nothing
			FindTypeNoCache(prefix, importprefixs, gt)
			If gt IsNot Nothing AndAlso gt IsNot GetType(_AmbiguousType) Then
				prefix = gt.FullName
			End If
		End If
	End Sub

	''' <summary>
	''' Adds the core runtime assemblies, and the WPF ones when asked, to the system list, skipping
	''' any that are already present.
	''' </summary>
	Public Sub AddSystemAssemblies(ByVal UseWPF As Boolean) Implements INetContext.AddSystemAssemblies
		Dim asmbs As New List(Of Assembly)
		asmbs.Add(GetType(Integer).Assembly)
		asmbs.Add(GetType(SortedSet(Of )).Assembly)
		asmbs.Add(GetType(System.IO.File).Assembly)
		asmbs.Add(GetType(System.Text.RegularExpressions.Regex).Assembly)
		asmbs.Add(GetType(System.Xml.XmlAttribute).Assembly)
		If UseWPF Then AddWpfAssemblies(asmbs)
		For Each asmb As System.Reflection.Assembly In asmbs
			If Not references_(0).Any(Function(reference As _Reference) reference.IsSameAssembly(asmb)) Then
				Dim r As _Reference = New _Reference(factory_, asmb, asmb.ToString())
				references_(0).Add(r)
			End If
		Next
		' Every entry now in slot 0 counts as a system reference, including any that were added
		' before this call.
		syscount_ = references_(0).Count
	End Sub

	''' <summary>
	''' The JIT resolves every type a method names when it compiles it, so WPF's types stand apart here
	''' and are resolved only when UseWPF asks for them.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Private Shared Sub AddWpfAssemblies(ByVal asmbs As List(Of Assembly))
		asmbs.Add(GetType(System.Windows.Point).Assembly)
		asmbs.Add(GetType(System.Windows.Window).Assembly)
		asmbs.Add(GetType(System.Windows.Input.CommandBinding).Assembly)
		asmbs.Add(GetType(System.Xaml.XamlException).Assembly)
		asmbs.Add(GetType(System.Windows.Forms.Integration.ElementHost).Assembly)
	End Sub

	''' <summary>
	''' Moves this context from its old parent's child list to the new parent's; passing Nothing
	''' detaches it.
	''' </summary>
	Public Sub AttachParent(ByVal ParentContext As INetContext) Implements INetContext.AttachParent
		If parentcontext_ IsNot Nothing Then
			parentcontext_.childcontexts_.Remove(Me)
		End If
		parentcontext_ = CType(ParentContext, NetContext)
		If parentcontext_ IsNot Nothing Then
			parentcontext_.childcontexts_.Add(Me)
		End If
		' Names resolved through the old parent no longer hold.
		ClearCache()
	End Sub

	''' <summary>
	''' Adds entries to the reference lists, or removes them when the value is not a usable
	''' reference. User 0 targets the system list and 1 the user list; 2 appends dynamic entries to
	''' the user list starting at firstdyn_. Returns True when an addition found the list empty;
	''' removals compute the result per branch below.
	''' </summary>
	Public Function AddAssembly(ByVal Sys As Boolean, ByVal User As Short, ByVal Box As INetBox) As Boolean Implements INetContext.AddAssembly
		Dim value As Object = NetBox.Value(Box)
		Dim a As Assembly = TryCast(value, Assembly)
		Dim s As String = TryCast(value, String)
		' Box may hold Nothing, an Assembly or a non-empty string; anything else throws.
		If value IsNot Nothing AndAlso a Is Nothing AndAlso String.IsNullOrEmpty(s) Then
			Throw New Exception("Not an assembly")
		End If
		Dim r As New _Reference(factory_, a, s)
		Dim anypathbased As Boolean = AnyPathBasedAssemblies()
		Dim ret As Boolean
		' A reference that has Reference text is appended to list User with no duplicate check.
		If r.Reference IsNot Nothing Then
			ret = references_(User).Count = 0
			references_(User).Add(r)
		ElseIf r.Valid Then
			' A user reference whose full name starts with 'System, ' is refused.
			If User = 1 AndAlso Left(r.FullName, 8) = "System, " Then
				Return False
			End If
			Select Case User
				Case 2
					User = 1
					' Only the first dynamic addition sets firstdyn_, marking where the dynamic
					' entries start.
					If firstdyn_ = Integer.MaxValue Then
						firstdyn_ = references_(1).Count
					End If
				Case Else
					' For every User value other than 2, a reference already present here or in an
					' ancestor is refused.
					If Not FindReference(r) Then
						Exit Select
					End If
					Return False
			End Select
			ret = references_(User).Count = 0
			references_(User).Add(r)
			If User = 0 AndAlso Sys Then
				syscount_ += 1
			End If
		Else
			' For removals, Sys on the system list zeroes syscount_, so the loop below removes
			' every entry. User 2 truncates the user list back to firstdyn_, and User 1 clears it.
			If User = 0 AndAlso Sys Then
				syscount_ = 0
			End If
			If User = 2 Then
				If firstdyn_ <> Integer.MaxValue Then
					Do While references_(1).Count > firstdyn_
						references_(1).RemoveAt(references_(1).Count - 1)
					Loop
					firstdyn_ = Integer.MaxValue
				End If
			ElseIf User = 1 Then
				ret = references_(User).Count > 0
				references_(User).Clear()
				firstdyn_ = Integer.MaxValue
			Else
				' User 0 without Sys removes only the entries after the system ones. For example,
				' syscount_ = 5 with seven entries removes two and returns False, while syscount_
				' = 0 with entries removes all and returns True.
				ret = syscount_ = 0 AndAlso references_(0).Count > 0
				Do While references_(0).Count > syscount_
					references_(0).RemoveAt(references_(0).Count - 1)
				Loop
			End If
		End If
		' Any change invalidates cached lookups here, in child contexts and in the factory.
		ClearCaches()
		Dim newanypathbased As Boolean = AnyPathBasedAssemblies()
		' The resolve handler is registered only while some valid reference outside the GAC
		' exists, and removed when the last one goes.
		If newanypathbased <> anypathbased Then
			If newanypathbased Then
				AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
			Else
				RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssembly
			End If
		End If
		Return ret
	End Function

	''' <summary>
	''' An empty prefix resets this context's imports, and '*' is accepted but not stored.
	''' </summary>
	Public Function AddImport(ByVal Prefix As String) As Boolean Implements INetContext.AddImport
		ClearCaches()
		If String.IsNullOrEmpty(Prefix) Then
			' Empty string matches use of Nothing for resetting the import prefix
			importdefs_.Clear()
			ClearImportsDefsCache()
		ElseIf Prefix <> "*" Then
			importdefs_.Add(Prefix)
		End If
		Return True
	End Function

	''' <summary>
	''' Answers a name query with newline-separated text. Bit 32768 starts from an empty import set
	''' instead of the merged imports. Modes 5, 10 and 14 may answer directly; the others convert
	''' Prefix into .NET form and gather names through BuildNetNames over this context and its
	''' ancestors.
	''' </summary>
	Public Function NetNames(ByVal Flags As Integer, ByVal Prefix As String) As String Implements INetContext.NetNames
		Dim importdefs As _ImportDefs = Nothing
		If CBool(Flags And 32768) Then
			importdefs = New _ImportDefs("", True)
		Else
			importdefs = Me.AllImportDefs(True)
		End If

		Dim namenets As Boolean = False
		Dim proxyindex As Integer = 0
		Select Case Flags And 31
			Case 5
				' Special case for passing imports as part of the prefix
				If Left(Prefix, 1) <> ":" Then GoTo default_
				' The first line of Prefix, colon included, is the member name, and the text after
				' the CRLF is the import list used for the lookup; a missing or ambiguous match
				' gives ''.
				Dim parts As String() = Split(Prefix, vbCrLf, 2)
				If parts.Length <> 2 Then Return ""
				importdefs = New _ImportDefs(parts(1), False)
				Dim match As Type = FindMember(parts(0), importdefs.Imps)
				If match Is Nothing OrElse match Is GetType(_AmbiguousType) Then Return ""
				Dim name As String
				' Bit 8192 returns the assembly-qualified name; otherwise bit 16384 asks for the
				' shortened form.
				If CBool(Flags And 8192) Then
					name = match.AssemblyQualifiedName
				Else
					Dim shorten As Boolean = CBool(Flags And 16384)
					name = factory_.AdjustedTypeName(match, Nothing, importdefs, Flags, Not shorten, Not shorten)
				End If
				Return name & GetNetTypeKind(match)
			' 'type|...' describes one type found directly; the text after '|' is not used in this
			' branch.
			Case 10
				Dim j As Integer = InStr(Prefix, "|")
				If j = 0 Then GoTo default_
				' Find the type directly, without use of imports
				Dim rawtype As String = Left(Prefix, j - 1)
				Dim foundtype As Type = Nothing
				FindTypeNoCache(rawtype, importdefs.Imps, foundtype)
				If foundtype Is Nothing OrElse foundtype Is GetType(_AmbiguousType) Then Return ""
				Dim emptyimports As New _ImportDefs("", False)
				Dim withns As Boolean = (Flags And 16384) = 0

				rawtype = factory_.AdjustedTypeName(foundtype, Nothing, emptyimports, Flags, withns, True)
				Dim typename As String = rawtype
				j = typename.LastIndexOf("."c)
				If j <> -1 Then typename = typename.Substring(j + 1)
				Dim sb As New StringBuilder
				sb.AppendLine()
				' A class without public constructors is reported as Module. Anything that is
				' neither an enum, a class nor a value type stays Interface.
				Dim symbolkind As String = "Interface"
				If foundtype.IsEnum Then
					symbolkind = "Enum"
				ElseIf foundtype.IsClass Then
					If NetType.IsDelegate(foundtype) Then
						symbolkind = "Delegate"
					ElseIf foundtype.GetConstructors().Length = 0 Then
						symbolkind = "Module"
					Else
						symbolkind = "Class"
					End If
				ElseIf foundtype.IsValueType Then
					symbolkind = "Structure"
				End If
				sb.AppendLine("symbol_kind=" & symbolkind)
				sb.AppendLine("symbol_name=" & typename)
				sb.AppendLine("net_version=" & (6).ToString())
				sb.AppendLine("type_name=" & rawtype)
				sb.AppendLine("assembly_name=" & foundtype.Assembly.FullName)
				' The sign bit of Flags limits the answer to this header.
				If (Flags And Integer.MinValue) <> 0 Then Return sb.ToString()
				If foundtype.IsEnum Then
					Dim enumutype As String = "Integer"
					' Enum members are listed with the VB name of the underlying integer type,
					' Integer when the type code matches none of the cases.
					Select Case Type.GetTypeCode(foundtype.UnderlyingSystemType)
						Case TypeCode.Byte
							enumutype = "Byte"
						Case TypeCode.SByte
							enumutype = "SByte"
						Case TypeCode.Int16
							enumutype = "Short"
						Case TypeCode.UInt16
							enumutype = "UShort"
						Case TypeCode.Int32
							enumutype = "Integer"
						Case TypeCode.UInt32
							enumutype = "UInteger"
						Case TypeCode.Int64
							enumutype = "Long"
						Case TypeCode.UInt64
							enumutype = "ULong"
					End Select
					For Each nm As String In [Enum].GetNames(foundtype)
						sb.AppendLine("*members=" & nm & " As " & enumutype)
					Next
				Else
					Dim constructors As New StringBuilder
					Dim members As New StringBuilder
					Dim events As New StringBuilder
					' Constructors, members and events are collected separately and emitted in
					' that order. Only public members are listed, and in a Module no member is
					' marked Shared.
					For Each mi As MemberInfo In foundtype.GetMembers()
						Select Case mi.MemberType
							Case MemberTypes.Constructor
								Dim ci As ConstructorInfo = CType(mi, ConstructorInfo)
								If Not ci.IsPublic Then Continue For
								constructors.AppendLine("*constructors=" & GetPrototype(importdefs, ci, Flags, False))
							Case MemberTypes.Field
								Dim fi As FieldInfo = CType(mi, FieldInfo)
								If Not fi.IsPublic Then Continue For
								Dim shared_ As String = If(symbolkind = "Module" Or Not fi.IsStatic, "", "Shared ")
								members.AppendLine("*members=" & shared_ & GetPrototype(importdefs, fi.Name, fi, Flags, False))
							Case MemberTypes.Property
								Dim pi As PropertyInfo = CType(mi, PropertyInfo)
								If pi.IsSpecialName Then Continue For
								Dim shared_ As String = ""
								If symbolkind <> "Module" Then
									Dim method As MethodInfo = pi.GetGetMethod()
									If method Is Nothing Then method = pi.GetSetMethod()
									If method IsNot Nothing AndAlso method.IsStatic Then
										shared_ = "Shared "
									End If
								End If
								' A property is skipped when neither of its accessors is public.
								If (pi.GetGetMethod() Is Nothing OrElse Not pi.GetGetMethod().IsPublic) AndAlso (pi.GetSetMethod() Is Nothing OrElse Not pi.GetSetMethod().IsPublic) Then Continue For
								members.AppendLine("*members=" & shared_ & GetPrototype(importdefs, pi.Name, pi, Flags, False))
							Case MemberTypes.Method
								Dim mim As MethodInfo = CType(mi, MethodInfo)
								If Not mim.IsPublic OrElse mim.IsSpecialName Then Continue For
								Dim shared_ As String = If(symbolkind = "Module" Or Not mim.IsStatic, "", "Shared ")
								members.AppendLine("*members=" & shared_ & GetPrototype(importdefs, mim.Name, mim, Flags, False, False))
							Case MemberTypes.Event
								Dim ei As EventInfo = CType(mi, EventInfo)
								If ei.IsSpecialName Then Continue For
								Dim d As MethodInfo = ei.EventHandlerType.GetMethod("Invoke")
								Dim shared_ As String = If(symbolkind = "Module" Or Not d.IsStatic, "", "Shared ")
								events.AppendLine("*events=" & shared_ & GetPrototype(importdefs, ei.Name, d, Flags, False, False))
						End Select
					Next
					sb.Append(constructors)
					sb.Append(members)
					sb.Append(events)
				End If
				Return sb.ToString()
			Case 12
				namenets = True
				GoTo default_
			Case 14
				Return importdefs.ToString()
			Case Else
default_:
				' If GUI is specifying namespace to access then convert using import aliases (e.g. FendaLin.Basic.Screen)
				' If Prefix ends with "*" then don't do any adjustment
				If (Flags And 31) <> 2 AndAlso (Flags And 31) <> 1 AndAlso Flags <> 16386 Then
					If (Flags And 31) <> 5 AndAlso Not String.IsNullOrEmpty(Prefix) AndAlso (Flags And 31) <> 9 Then
						Dim imp As String = ""
						Dim sep As Integer = InStr(Prefix, "|")
						If sep = 0 Then
							If Not Prefix.EndsWith("*") Then
								AdjustToNetTypeName_(Prefix, importdefs.Imps, False, proxyindex)
							End If
							imp = Prefix
							Prefix = ""
						Else
							Dim typeprefix As String = Left(Prefix, sep - 1)
							AdjustToNetTypeName_(typeprefix, importdefs.Imps, True, proxyindex)
							Prefix = Mid(Prefix, sep + 1)
							imp = typeprefix
						End If
						importdefs = New _ImportDefs(imp, True)
					Else
						AdjustToNetTypeName_(Prefix, importdefs.Imps, False, proxyindex)
					End If
				End If
		End Select


		' Case-insensitive keys make names that differ only in case appear once.
		Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

		' Mode 5 returns the resolved type's name with its kind tag, or '' when nothing resolves.
		If (Flags And 31) = 5 Then
			Dim doingsnav As Boolean = False
			Dim declaringprefix As String = Nothing
			Dim doingsparams As String = Nothing
			Dim type As Type = Nothing
			If doingsnav Then
				Dim k As Integer = InStr(Prefix, "|")
				If k <> 0 Then
					doingsparams = Mid(Prefix, k + 1)
					Prefix = Left(Prefix, k - 1)
					k = InStr(doingsparams, "(")
					If k <> 0 Then
						declaringprefix = Left(doingsparams, k - 1)
					Else
						declaringprefix = doingsparams
					End If
				End If
			End If
			type = FindTypeNoCache_(Prefix, importdefs.Imps, False, proxyindex)
			If type Is Nothing Then Return ""
			If doingsnav Then
				If declaringprefix Is Nothing Then
					Return GetDocSummary(type.Assembly, "T:" & GetDocTypeName(type))
				Else
					Do
						For Each m As MemberInfo In type.GetMember(declaringprefix)
							If GetPrototype(importdefs, 0, "", m, False, type, False, True) = doingsparams Then
								Return GetDocSummary(m, type)
							End If
						Next
						type = type.BaseType
					Loop Until type Is Nothing
					Return ""
				End If
			Else
				Dim name As String = Nothing
				If CBool(Flags And 8192) Then
					name = type.AssemblyQualifiedName
				Else
					Dim shorten As Boolean = CBool(Flags And 16384)
					name = factory_.AdjustedTypeName(type, Nothing, importdefs, Flags, Not shorten, Not shorten)
				End If
				Return name & GetNetTypeKind(type)
			End If
		End If

		Dim apptype As Integer = Flags And 31
		' Mode 2 without bit 16384 folds Prefix into the imports and lists names from there.
		If apptype = 2 AndAlso (Flags And 16384) = 0 AndAlso Not String.IsNullOrEmpty(Prefix) Then
			importdefs = New _ImportDefs(importdefs, Prefix)
			Prefix = ""
		End If
		Dim allimportdefs As _ImportDefs = If(CBool(Flags And 32768), New _ImportDefs("", True), Me.AllImportDefs(True))
		' BuildNetNames returns Nothing in every mode except a mode 10 hit, so each ancestor adds
		' its names to the same dict until one of them returns text.
		Dim result As String = BuildNetNames(Flags, Prefix, importdefs.Imps, allimportdefs, dict)
		Dim defcontext As NetContext = parentcontext_
		Do While result Is Nothing AndAlso defcontext IsNot Nothing
			result = defcontext.BuildNetNames(Flags, Prefix, importdefs.Imps, allimportdefs, dict)
			defcontext = defcontext.parentcontext_
		Loop
		If result IsNot Nothing Then
			Return result
		End If

		Dim output As New StringBuilder
		If dict.Count > 0 Then
			If CBool(Flags And 4096) Then
				' Remove the longest matching import from every name

				' Given the first key, get the longest matching import
				Dim firstkey As String = ""
				For Each k As String In dict.Keys
					firstkey = k
					Exit For
				Next
				Dim start As Integer = 1
				For Each imp As String In importdefs.Imps
					Dim impdot As String = imp & "."
					Dim impdotlen As Integer = Len(impdot)
					' start is the 1-based start that Mid uses, and 1 keeps the whole name. With
					' import "System.IO" and first key "System.IO.File", impdot is 10 characters long,
					' so start = 11 and "File" is emitted. The cut length comes from the first key
					' only and is applied to every key.
					If impdotlen > start AndAlso StrComp(impdot, Left(firstkey, impdotlen), CompareMethod.Text) = 0 Then
						start = impdotlen + 1
					End If
				Next

				For Each k As String In dict.Keys
					output.AppendLine(Mid(k, start))
				Next
			Else
				' Mode 12 output starts with a header. symbol_kind is Type for a '*' query and
				' Method or Event otherwise, symbol_name is the first key up to a space or '(',
				' and type_name comes from the first key's stored value.
				If namenets Then
					output.AppendLine()
					If Prefix.EndsWith("*") Then
						output.AppendLine("symbol_kind=Type")
					Else
						If (Flags And 262144) = 0 Then
							output.AppendLine("symbol_kind=Method")
						Else
							output.AppendLine("symbol_kind=Event")

						End If
					End If
					Dim symtyp As String = Nothing
					Dim symname As String = Nothing
					For Each k As String In dict.Keys
						If symtyp Is Nothing Then
							symtyp = dict(k)
						End If
						If symname Is Nothing Then
							' For example, the key 'Parse(ByVal s As String) As Integer' gives
							' symbol_name 'Parse'.
							Dim len As Integer = k.IndexOfAny(New Char() {" "c, "("c})
							If len <> -1 Then
								symname = Left(k, len)
								Exit For
							End If
							symname = k
							Exit For
						End If
					Next
					output.AppendLine("symbol_name=" & symname)
					If symtyp IsNot Nothing Then
						output.AppendLine("net_version=" & (6).ToString())
						output.AppendLine("type_name=" & symtyp)
					End If
				End If

				' With the sign bit set and an empty Prefix, only the header is returned.
				If (Flags And Integer.MinValue) = 0 OrElse Not String.IsNullOrEmpty(Prefix) Then
					For Each k As String In dict.Keys
						If namenets Then
							If CBool(Flags And 262144) Then
								output.Append("*events=")
							Else
								output.Append("*members=")
							End If
						End If
						output.AppendLine(k)
					Next

				End If
			End If
		End If
		Return output.ToString()
	End Function

	''' <summary>
	''' Resolves a name to a type wrapper. Matches is 0 when nothing is found, 1 for one type and 2
	''' when the name is ambiguous. Names containing ':' resolve as members. In other names each
	''' '$FendaLin(' marker is replaced by the next proxy type before the lookup, and the indexes
	''' read from the markers go to the factory.
	''' </summary>
	Public Function ResolveNetType(ByVal Name As String, ByRef Matches As Integer) As INetType Implements INetContext.ResolveNetType
		Matches = 0
		If String.IsNullOrEmpty(Name) Then
			Return Nothing
		End If
		Dim t As Type = Nothing
		Dim proxyindexes() As Integer = Nothing
		' Try looking inside a member
		If InStr(Name, ":") <> 0 Then
			t = FindMember(Name)
			If t Is Nothing Then
				Return Nothing
			End If
		Else
			If Not Name.Contains("$FendaLin(") Then
				' Try looking at a type
				t = FindType(Name)
			Else
				Dim proxyindexlist As New List(Of Integer)
				Dim proxyindex As Integer = 0
				Dim expandedname As String = Name
				Dim p As Integer
				Do
					p = InStr(expandedname, "$FendaLin(")
					If p = 0 Then
						Exit Do
					End If
					Dim e As Integer = InStr(p, expandedname, ")")
					If e = 0 OrElse e < p Then
						Return Nothing
					End If
					' key is the text inside "$FendaLin(...)", in the form "name=index". Only the
					' integer after "=" is kept, and it goes into proxyindexes in order of
					' appearance. A missing "=" or a non-integer index makes the whole name
					' unresolvable.
					Dim key As String = Mid(expandedname, p + 9, e - p - 9)
					Dim n As Integer = InStr(key, "=")
					If n = 0 Then
						Return Nothing
					End If
					Dim index As Integer = 0
					If Not Integer.TryParse(Mid(key, n + 1), index) Then
						Return Nothing
					End If
					Dim proxytype As System.Type = _TypeProxy.GetNextProxyType(proxyindex)
					' A '[' right after the marker makes it an array type. The rank is the number
					' of characters between the brackets, so '[]' gives rank 1 and '[,]' gives
					' rank 2.
					If Mid(expandedname, e + 1, 1) = "[" Then
						Dim bracketend As Integer = InStr(e, expandedname, "]")
						If bracketend = 0 Then
							Return Nothing
						End If
						Dim rank As Integer = bracketend - e - 1
						If rank = 1 Then
							proxytype = proxytype.MakeArrayType()
						Else
							proxytype = proxytype.MakeArrayType(rank)
						End If
						e = bracketend
					End If
					expandedname = Left(expandedname, p - 1) & proxytype.AssemblyQualifiedName & Mid(expandedname, e + 1)
					proxyindexlist.Add(index)
				Loop
				proxyindexes = proxyindexlist.ToArray()
				t = FindType(expandedname)
			End If
		End If
		If t IsNot Nothing Then
			If t Is GetType(_AmbiguousType) Then
				Matches = 2
				Return Nothing
			End If
			Matches = 1
			Return factory_.FindOrCreateNetType(t, proxyindexes)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Clears the factory's caches, then every cache in this context and its descendants.
	''' </summary>
	Public Sub ClearCaches() Implements INetContext.ClearCaches
		factory_.ClearCaches()
		ClearCache()
	End Sub

	''' <summary>
	''' Returns the full name with ', processorArchitecture=&lt;arch&gt;' appended, when it is not
	''' already there and the architecture is known.
	''' </summary>
	Friend Shared Function AdjustAssemblyName(ByVal assemb As Assembly) As String
		Dim name As String = assemb.FullName
		If InStr(name, ", processorArchitecture=") = 0 Then
			Dim arch As ProcessorArchitecture = assemb.GetName().ProcessorArchitecture
			If arch <> ProcessorArchitecture.None Then
				name &= ", processorArchitecture=" & arch.ToString()
			End If
		End If
		Return name
	End Function

	Public Function GAC() As String Implements INetContext.GAC
		' Assemblies are listed in '#Reference form (@name)
		Dim sb As New StringBuilder
		' The sorted set orders the names and drops duplicates across all three sources.
		Dim shortnames As New SortedSet(Of String)
		Dim i As Integer = 0
		For Each r As _Reference In references_(0)
			' Stops at index syscount_. Entries added later through User = 0 without Sys are
			' not listed.
			If i >= syscount_ Then Exit For
			If r.Valid Then
				shortnames.Add(AdjustAssemblyName(r.Assembly))
			End If
			i += 1
		Next
		' Add .NET runtime assemblies - as per https://learn.microsoft.com/en-us/dotnet/core/extensions/metapackages-runtime
		Using scope As System.Runtime.Loader.AssemblyLoadContext.ContextualReflectionScope = System.Runtime.Loader.AssemblyLoadContext.EnterContextualReflection(Nothing)
			' The runtime reports its platform assembly paths as one string separated by the path
			' separator. Each path that loads is listed, and any load failure is skipped.
			Dim trustedAssembliesAppContext As Object = AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES")
			For Each part As Object In trustedAssembliesAppContext.Split(IO.Path.PathSeparator)
				Try
					Dim assem As Assembly = factory_.LoadAssemblyFrom(CStr(part))
					shortnames.Add(AdjustAssemblyName(assem))
				Catch ex As Exception
				End Try
			Next
			' Every '.dll' in the factory's desktop directory, when one is set, is loaded and
			' listed the same way.
			Dim desktop As String = factory_.DesktopAppDir
			If desktop IsNot Nothing Then
				For Each partpath As String In IO.Directory.EnumerateFiles(desktop)
					If IO.Path.GetExtension(partpath).ToLowerInvariant() = ".dll" Then
						Try
							Dim assem As Assembly = factory_.LoadAssemblyFrom(partpath)
							shortnames.Add(AdjustAssemblyName(assem))
						Catch ex As Exception
						End Try
					End If
				Next
			End If
		End Using
		' Each name is written as '@name' on its own line.
		For Each assemb As String In shortnames
			sb.Append("@"c)
			sb.Append(assemb)
			sb.Append(vbCrLf)
		Next
		Return sb.ToString()
	End Function

#End Region

End Class
#End If
