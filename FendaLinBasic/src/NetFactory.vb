' Bridges a COM-side caller to .NET: it loads assemblies, boxes values in NetBox, builds and
' caches NetType descriptors through the attached ICOMCallback, casts COM objects to .NET types
' through ComProxy, and renders VB-style type names. AttachCallback must run before any method
' that touches comcallback_, and it also hooks AppDomain.AssemblyResolve. Access checks run in
' layers: reflection filters first, then host delegates read once from initdata_ by Initialize,
' and otherwise a default that restricts only assemblies and types carrying the scriptable
' attribute guid. Events are queued for the creating thread and drained by FirePendingEvent, and
' Cleanup runs garbage collection in polled stages.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Text
Imports System.Runtime.CompilerServices
Imports System.Runtime.Loader

Public Class NetFactory
  Inherits NetDef
  Implements INetFactory

#Region "NetFactory"
  Private ReadOnly netutil_ As NetUtil
  Private comcallback_ As ICOMCallback
  ''' <summary>
  ''' Alias names map to types case-insensitively. CreateAliasNetType adds an alias only once, so
  ''' the first type registered under an alias keeps it.
  ''' </summary>
  Private ReadOnly vbaliases_ As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Captured when the factory is constructed. EnqueueEvent queues an event only when its thread id
  ''' equals this value.
  ''' </summary>
  Private ReadOnly threadid_ As Integer = Threading.Thread.CurrentThread.ManagedThreadId
  ''' <summary>
  ''' The host fills this table through GetInitData. Initialize reads it once and then sets it to
  ''' Nothing, so entries added after the first policy check are never seen.
  ''' </summary>
  Private initdata_ As New Hashtable
  ''' <summary>
  ''' Each policy delegate left Nothing makes the matching Allow* method fall back to its default
  ''' scriptable-attribute rules.
  ''' </summary>
  Private isdynamicallowed_ As Func(Of Type, String, Boolean)
  Private allowbuiltin_ As Func(Of String, Boolean)
  Private allowmember_ As Func(Of Type, MemberInfo, Boolean)
  Private allowtype_ As Func(Of Type, Boolean)
  Private throwterminatedexception_ As Action(Of Exception)
  Private netcoredoevents_ As Action

  ''' <summary>
  ''' Chosen in the constructor. When it is Nothing, ALC returns Nothing and LoadAssemblyFrom falls
  ''' back to Assembly.LoadFrom.
  ''' </summary>
  Private falc_ As Func(Of AssemblyLoadContext)

  ''' <summary>
  ''' ThreadStatic, so each thread gets its own reference load context, shared by every factory on
  ''' that thread.
  ''' </summary>
  <ThreadStatic>
  Private Shared ralc_ As _ReferenceAssemblyLoadContext
  <ThreadStatic>
  Private Shared ralc_wr_ As WeakReference
  ''' <summary>
  ''' Per-thread memo for IsScriptable(Assembly). ResetRALC clears it so the dictionary keys stop
  ''' holding assemblies from the unloaded context.
  ''' </summary>
  <ThreadStatic>
  Private Shared scriptableassembcache_ As Dictionary(Of Assembly, Boolean)
  ''' <summary>
  ''' Matched against Attribute.TypeId in ScriptableAttributeExists to recognise the scriptable
  ''' marker attribute.
  ''' </summary>
  Private Shared ReadOnly scriptableguid_ As New Guid("542F6A10-6097-445A-B09E-A248863C2873")

  ''' <summary>
  ''' Eight slots, indexed by the last digit of a _TypeProxy type name, and filled by GetProxyType
  ''' or SetRealnames.
  ''' </summary>
  Private ReadOnly realnames_(7) As String
  ''' <summary>
  ''' Memo of AllowTypeUncached results, emptied by ClearCaches.
  ''' </summary>
  Private ReadOnly allowedtypes_ As New Dictionary(Of Type, Boolean)
  ''' <summary>
  ''' Types whose AllowType check is still running. A recursive check that reaches one of them again
  ''' answers True instead of looping.
  ''' </summary>
  Private ReadOnly allowtypebusy_ As New Dictionary(Of Type, Boolean)
  ''' <summary>
  ''' Single-level guard: an AllowMember call made while another one is being evaluated returns
  ''' False.
  ''' </summary>
  Private allowmemberbusy_ As Boolean
  Private cleanupthread_ As Threading.Thread

  Private ReadOnly appdomain_ As AppDomain
  Private ReadOnly name_ As String
  Private dlldir_ As String
  Private desktopappdir_ As String
  ''' <summary>
  ''' Compiled DLL assemblies keyed by DllName, case-insensitive. ResolveAssembly also searches them
  ''' by full name.
  ''' </summary>
  Private ReadOnly dynassembs_ As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Used as a stack whose top is index 0; see ResolveAssemblyPathPush and ResolveAssemblyPathPop.
  ''' </summary>
  Private resolveassemblyreferences_ As New List(Of _Reference)
  ''' <summary>
  ''' Guarded by _PendingEvent.PendingEventsLock in both EnqueueEvent and FirePendingEvent.
  ''' </summary>
  Private ReadOnly pendingevents_ As New Queue(Of _PendingEvent)
  ''' <summary>
  ''' Replaced by CancellationToken once it has been cancelled, so later requests get a fresh,
  ''' uncancelled token.
  ''' </summary>
  Private cts_ As New Threading.CancellationTokenSource

  Public ReadOnly Property Name As String Implements INetFactory.Name
    Get
      Return name_
    End Get
  End Property

  Friend ReadOnly Property NetUtil As NetUtil
    Get
      Return netutil_
    End Get
  End Property

  Private Function ALC() As AssemblyLoadContext
    Return If(falc_ Is Nothing, Nothing, falc_.Invoke())
  End Function

  ''' <summary>
  ''' Lazily creates this thread's reference context and records the weak reference that ResetRALC
  ''' waits on.
  ''' </summary>
  Private Function RALC() As AssemblyLoadContext
    If ralc_ Is Nothing Then
      ralc_ = New _ReferenceAssemblyLoadContext
      ralc_wr_ = New WeakReference(ralc_, True)
    End If
    Return ralc_
  End Function

  Private Sub DoEvents()
    ' Static locals in an instance method are per instance. needlookup is cleared before the lookup,
    ' so the WinForms lookup is never retried.
    Static needlookup As Boolean = True
    Static doeventsmethod As Reflection.MethodInfo = Nothing

    If needlookup Then
      needlookup = False
      Dim wfass = Assembly.Load("System.Windows.Forms")
      If wfass IsNot Nothing Then
        Dim apptype = wfass.GetType("System.Windows.Forms.Application")
        If apptype IsNot Nothing Then
          doeventsmethod = apptype.GetMethod("DoEvents")
        End If
      End If
    End If
    If doeventsmethod IsNot Nothing Then
      doeventsmethod.Invoke(Nothing, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Does nothing unless RALC has created a context on this thread. ralc_ and ralc_wr_ are set and
  ''' cleared together, so ralc_ is not Nothing here.
  ''' </summary>
  Private Sub ResetRALC()
    If ralc_wr_ IsNot Nothing Then
      scriptableassembcache_?.Clear()
      ralc_.Unload()
      ralc_ = Nothing
      ' An unloaded context is only released after its last reference has been collected. Up to
      ' ten collect-and-finalize passes are made, stopping early as soon as the weak reference
      ' dies, so a lingering reference cannot hang construction.
      For ix = 1 To 10
        If Not ralc_wr_.IsAlive Then
          Exit For
        End If
        GC.Collect()
        GC.WaitForPendingFinalizers()
      Next
      ralc_wr_ = Nothing
    End If
  End Sub

  Friend Sub New(ByVal netutil As NetUtil, ByVal falc As IntPtr)
    netutil_ = netutil
    ' The context is ThreadStatic, so a context left on this thread by an earlier factory is
    ' unloaded before this factory picks its own.
    ResetRALC()

    ' Zero means no custom context and value 1 means the per-thread reference context. Values 2 to
    ' 9 leave falc_ Nothing, and any other value is taken as a COM pointer to a delegate that
    ' supplies the context.
    If falc <> IntPtr.Zero Then
      Select Case falc.ToInt64()
        Case 1
          falc_ = New Func(Of AssemblyLoadContext)(AddressOf RALC)
        Case 2 To 9
        ' future:  predefined alc varieties
        Case Else
          ' unmanaged ALC using IAssemblyLoadContext
          falc_ = DirectCast(Marshal.GetObjectForIUnknown(falc), Func(Of AssemblyLoadContext))
      End Select
    End If

    ' Maps the core library folder to the desktop runtime folder beside it, for example
    ' "...\shared\Microsoft.NETCore.App\6.0.5" to "...\shared\Microsoft.WindowsDesktop.App", and
    ' keeps the highest version subfolder. If the path has no such segment, or the desktop folder
    ' is missing, desktopappdir_ stays Nothing and assembly resolution later probes "\" alone.
    Dim desktopdir = IO.Path.GetDirectoryName(GetType(Integer).Assembly.Location)
    Dim ix = desktopdir.IndexOf("\Microsoft.NETCore.App\")
    If ix <> -1 Then
      desktopdir = desktopdir.Substring(0, ix) & "\Microsoft.WindowsDesktop.App"
      Dim bestver As String = Nothing
      ' GetVersion returns zero-padded strings, so an ordinal string comparison orders the
      ' versions. bestver starts as Nothing, which VB compares as an empty string, so the first
      ' subfolder always wins at first.
      For Each subdir In If(IO.Directory.Exists(desktopdir), IO.Directory.EnumerateDirectories(desktopdir), Enumerable.Empty(Of String)())
        Dim ver = GetVersion(IO.Path.GetFileName(subdir))
        If ver IsNot Nothing AndAlso ver > bestver Then
          bestver = ver
          desktopappdir_ = subdir
        End If
      Next
    End If
    ' appdomain_ is the domain whose AssemblyResolve event AttachCallback subscribes to.
    appdomain_ = AppDomain.CurrentDomain
    name_ = appdomain_.FriendlyName
  End Sub

  ''' <summary>
  ''' Builds a VB-syntax type name. Proxy types take their recorded real name. An array appends "("
  ''' plus rank-1 commas plus ")", so a rank 2 array of Integer ends in "(,)". ByRef types drop the
  ''' reference marker. Generic types are rewritten as "(Of ...)". Other types use their vbAlias or
  ''' an import alias when usevbalias is set.
  ''' </summary>
  Friend Overloads Function AdjustedTypeName(ByVal t As Type, ByVal typemap() As Integer, ByVal importdefs As _ImportDefs, ByVal flags As Integer, ByVal usevbalias As Boolean, ByVal fixnested As Boolean) As String
    Dim tn As String
    Dim nn As String
    If GetType(_TypeProxy).IsAssignableFrom(t) Then
      ' Proxy type names end in a single digit, which selects the matching slot of realnames_.
      Dim ix = CInt(t.Name.Substring(t.Name.Length - 1))
      tn = realnames_(ix)

    ElseIf t.IsArray Then
      tn = AdjustedTypeName(t.GetElementType(), typemap, importdefs, flags, usevbalias, fixnested) _
           & "(" & StrDup(t.GetArrayRank() - 1, ",") & ")"

    ElseIf t.IsByRef Then
      tn = AdjustedTypeName(t.GetElementType(), typemap, importdefs, flags, usevbalias, fixnested)

    Else
      ' FullName is Nothing for some generic types built on open parameters, and then the short
      ' Name is used.
      nn = If(t.FullName, t.Name)
      If fixnested AndAlso t.IsNested Then
        nn = Replace(nn, "+", ".")
      End If

      If t.IsGenericType Then
        ' For "Outer`1+Inner[[...]]", the arity digits after the tick are skipped, and the text up
        ' to "[" becomes the suffix ".Inner", which is appended after the "(Of ...)" list.
        Dim tickpos = InStr(nn, "`")
        If tickpos > 0 Then
          Dim pos = tickpos + 1
          Do While Mid(nn, pos, 1) >= "0" AndAlso Mid(nn, pos, 1) <= "9"
            pos += 1
          Loop
          Dim suffix As String = ""
          Dim bpos = InStr(pos, nn, "[")
          If bpos > 0 Then
            suffix = Replace(Mid(nn, pos, bpos - pos), "+", ".")
          End If
          nn = Left(nn, tickpos - 1)
          Dim tas = t.GetGenericArguments()
          nn &= "(Of "
          For ix = 0 To UBound(tas)
            If ix > 0 Then
              nn &= ", "
            End If
            ' For a generic definition the parameter names are emitted, for example "Dictionary(Of
            ' TKey, TValue)". Otherwise each argument is rendered recursively with the same
            ' options.
            If t.IsGenericTypeDefinition OrElse tas(ix).IsGenericTypeDefinition Then
              nn &= tas(ix).Name
            Else
              nn &= AdjustedTypeName(tas(ix), typemap, importdefs, flags, usevbalias, fixnested)
            End If
          Next
          nn &= ")" & suffix
        End If
        If usevbalias Then
          tn = importdefs.UseAlias(comcallback_, nn)
        Else
          tn = nn
        End If

      Else
        ' Diagnostics.Debug is swapped for _Debug so that alias and NetType lookups use the _Debug
        ' type instead.
        If GetType(Diagnostics.Debug) Is t Then
          t = GetType(_Debug)
        End If

        If usevbalias Then
          ' A non-empty vbAlias on a registered NetType, such as one created by
          ' CreateAliasNetType, returns immediately and skips the import-alias path.
          Dim nt = FindNetType(t, typemap)
          If nt IsNot Nothing Then
            Dim vbalias = nt.vbAlias()
            If Not String.IsNullOrEmpty(vbalias) Then
              tn = vbalias
              Return tn
            End If
          End If

          ' Flag bit &H8000000 prefixes the imported name with "@".
          tn = IIf((flags And &H8000000) = 0, "", "@") & importdefs.UseAlias(comcallback_, nn)

        Else
          tn = nn
        End If
      End If
    End If

    Return tn
  End Function

  ''' <summary>
  ''' Steps, in order: the source type must pass policy, an assignable value is returned unchanged,
  ''' a delegate target is wrapped through the callback, a COM source is tried as a module proxy and
  ''' then probed for the interface, and any other source gives Nothing or InvalidCastException,
  ''' depending on ThrowError.
  ''' </summary>
  Friend Overloads Function Cast(ByVal value As Object, ByVal t As Type, ByVal typemap() As Integer, ByVal sourcetype As Type, ByVal ThrowError As Boolean) As Object
    If Not IsTypeAllowed(sourcetype) Then
      Throw New Exception(String.Format("Type {0} is not allowed.", sourcetype.FullName))
    End If
    If NetType.IsAssignableFrom(t, sourcetype) Then
      Return value
    End If
    If NetType.IsDelegate(t) Then
      ' GetIUnknownForObject adds a COM reference, which is released after CreateNetDelegate
      ' whatever its result.
      Dim punk = Marshal.GetIUnknownForObject(value)
      Dim box = CreateNetDelegate(punk, t)
      Marshal.Release(punk)
      If box IsNot Nothing Then
        Dim wrapper = TryCast(box.GetValueRaw(), _DelegateWrapper)
        If wrapper IsNot Nothing Then
          Return wrapper.GetDelegate()
        End If
      End If
    End If
    If sourcetype.IsCOMObject Then
      ' GetComInterfaceForObject needs an interface type, so a class target is replaced by the
      ' first interface it implements. A class with no interfaces is kept as is.
      If Not t.IsInterface Then
        Dim ifs = t.GetInterfaces()
        If ifs IsNot Nothing AndAlso ifs.Length >= 1 Then
          t = ifs(0)
        End If
      End If
      Dim v = ModuleCast(value, t, typemap, False)
      If v IsNot Nothing Then
        Return v
      End If
      ' Check if supported. Note Marshal.Release is requested here
      ' if no exception is thrown.
      Try
        Marshal.Release(Marshal.GetComInterfaceForObject(value, t))

      Catch ex As Exception
        If ThrowError Then
          Throw
        End If
        ' With ThrowError False, a COM object that lacks the interface yields Nothing instead of
        ' an exception.
        value = Nothing
      End Try
      Return value

    ElseIf Not ThrowError Then
      Return Nothing
    End If
    Throw New InvalidCastException()
  End Function

  ''' <summary>
  ''' An existing box is updated in place. A missing box is created only for a non-Nothing value,
  ''' and because box is ByRef, the caller's array slot receives the new box.
  ''' </summary>
  Private Overloads Sub CopyBack(ByRef box As INetBox, ByVal value As Object)
    If box IsNot Nothing Then
      box.SetValue(value)
    ElseIf value IsNot Nothing Then
      box = CreateBox(value)
    End If
  End Sub

  ''' <summary>
  ''' Bit ix of byrefs marks parameter ix as ByRef. With extension set, values(0) is the receiver,
  ''' so values are shifted by one: byrefs=&amp;H5 copies values(1) into boxes(0) and values(3) into
  ''' boxes(2). Each copy swallows its own exceptions, so one failure does not stop the rest.
  ''' </summary>
  Friend Overloads Sub CopyBack(ByVal boxes() As INetBox, ByVal values() As Object, ByVal byrefs As Integer, ByVal extension As Boolean)
    If values Is Nothing OrElse values.Length = 0 Then
      Return
    End If
    Dim offset = If(extension, 1, 0)
    Dim lastix = If(boxes Is Nothing, -1, UBound(boxes))
    For ix = 0 To lastix
      ' An Integer shift count is masked to five bits, so 1 << 32 would equal 1 again. Indices
      ' above 31 are therefore always copied instead of being tested against the mask.
      If (ix > 31 OrElse (byrefs And (1 << ix)) <> 0) AndAlso boxes(ix) IsNot Nothing Then
        Try
          CopyBack(boxes(ix), values(ix + offset))
        Catch
        End Try
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns Nothing for a Nothing value, unlike the parameterless public CreateBox, which returns
  ''' an empty box.
  ''' </summary>
  Friend Overloads Function CreateBox(ByVal value As Object) As NetBox
    If value Is Nothing Then
      Return Nothing
    End If
    Return New NetBox(Me, value)
  End Function

  Friend Overloads Function CreateBox(ByVal ex As Exception, ByVal useInner As Boolean) As NetBox
    Return New NetBox(Me, ex, useInner)
  End Function

  Friend Overloads Function CreateNetDelegate(ByVal ComDelegate As IntPtr, ByVal t As Type) As NetBox
    Dim nt = FindOrCreateNetType(t, Nothing)
    ' TryCast gives Nothing when the callback returns anything other than a NetBox.
    Return TryCast(comcallback_.CreateNetDelegate(ComDelegate, nt), NetBox)
  End Function

  Friend Overloads Function CreateNetType(ByVal t As Type, ByVal typemap() As Integer) As NetType
    ' An array of rank 1 to 6 whose element type is already registered, and whose element VT has
    ' none of the &H9000000 bits set, reuses that VT with the rank in bits 28 and up. For example,
    ' rank 2 ORs in &H20000000.
    If t.IsArray AndAlso t.GetArrayRank() > 0 AndAlso t.GetArrayRank() < 7 Then
      Dim nt = FindNetType(t.GetElementType(), typemap)
      If nt IsNot Nothing AndAlso (nt.VT() And &H9000000) = 0 Then
        Return New NetType(Me, t, nt.VT() Or (t.GetArrayRank() << 28), LookupName(t, typemap))
      End If
    End If
    Return New NetType(Me, t, typemap, LookupName(t, typemap))
  End Function

  Friend Overloads Function EnqueueEvent(ByVal threadid As Integer,
         ByVal dw As _DelegateWrapper, ByVal Args() As Object,
         ByVal ewhstarted As Threading.EventWaitHandle,
         ByVal ewhcompleted As Threading.EventWaitHandle) As _PendingEvent
    Dim pevent As _PendingEvent = Nothing
    ' Only events aimed at the thread that created the factory are queued. For any other thread id
    ' the result is Nothing, and the caller has to handle that case.
    If threadid = threadid_ Then
      pevent = New _PendingEvent(dw, Args, ewhstarted, ewhcompleted)
      SyncLock _PendingEvent.PendingEventsLock
        pendingevents_.Enqueue(pevent)
      End SyncLock
    End If
    Return pevent
  End Function

  Friend Overloads Function FindNetType(ByVal t As Type, ByVal typemap() As Integer) As NetType
    ' Keyed by LookupName, so one type used with different typemaps gives separate registry
    ' entries.
    Return comcallback_.FindNetType(LookupName(t, typemap))
  End Function

  Friend Overloads Function FindOrCreateNetType(ByVal t As Type, ByVal typemap() As Integer) As NetType
    Dim nt = FindNetType(t, typemap)
    If nt IsNot Nothing Then
      Return nt
    End If
    Return CreateNetType(t, typemap)
  End Function

  Friend Function GetComCallback() As ICOMCallback
    Return comcallback_
  End Function

  ''' <summary>
  ''' Arrays recurse on the element type and OR the rank, shifted left 28, into its VT, so rank 3
  ''' adds &amp;H30000000. Ranks above 7 are rejected.
  ''' </summary>
  Friend Overloads Function GetNetType(ByVal t As Type) As NetType
    If Not t.IsArray Then
      Return FindOrCreateNetType(t, Nothing)
    End If
    If t.GetArrayRank() > 7 Then
      Throw New Exception("Type has too many indicies.")
    End If
    Dim VT = GetNetType(t.GetElementType()).VT() Or (t.GetArrayRank() << 28)
    Return New NetType(Me, t, VT, Nothing)
  End Function

  Friend Function GetProxyType(ByVal realname As String, ByVal lookup As Boolean, ByRef proxyindex As Integer) As Type
    If Not lookup Then
      Return Nothing
    End If
    Dim ix = proxyindex
    ' The slot index is taken before GetNextProxyType advances proxyindex. The real name is stored
    ' only when a proxy type, rather than Object, comes back.
    Dim pt = _TypeProxy.GetNextProxyType(proxyindex)
    If pt IsNot GetType(Object) Then
      realnames_(ix) = realname
    End If
    Return pt
  End Function

  ''' <summary>
  ''' Runs once. Keys that are missing give Nothing delegates and so the default policy. A
  ''' DirectCast failure is swallowed, leaving every later delegate in this sequence unset.
  ''' initdata_ is cleared even after a failure, so the read is never retried.
  ''' </summary>
  Private Sub Initialize()
    If initdata_ Is Nothing Then
      Return
    End If
    Try
      allowbuiltin_ = DirectCast(initdata_("AllowBuiltin"), Func(Of String, Boolean))
      allowmember_ = DirectCast(initdata_("AllowMember"), Func(Of Type, MemberInfo, Boolean))
      allowtype_ = DirectCast(initdata_("AllowType"), Func(Of Type, Boolean))
      isdynamicallowed_ = DirectCast(initdata_("IsDynamicAllowed"), Func(Of Type, String, Boolean))
      throwterminatedexception_ = DirectCast(initdata_("ThrowTerminatedException"), Action(Of Exception))
      netcoredoevents_ = DirectCast(initdata_("NetCoreDoEvents"), Action)
      ' SetCallbacks, if the host supplied it, receives this factory's own check methods so the
      ' host can call them.
      Dim setcallbacks = DirectCast(initdata_("SetCallbacks"), Action(Of Hashtable))
      If setcallbacks IsNot Nothing Then
        Dim cbs = New Hashtable From {
              {"IsBuiltinAllowed", New Func(Of String, Boolean)(AddressOf IsBuiltinAllowed)},
              {"IsMemberAllowed", New Func(Of Type, MemberInfo, Boolean)(AddressOf IsMemberAllowed)},
              {"IsResultAllowed", New Func(Of Type, Boolean)(AddressOf IsResultAllowed)},
              {"IsTypeAllowed", New Func(Of Type, Boolean)(AddressOf IsTypeAllowed)}
            }
        setcallbacks.Invoke(cbs)
      End If
    Catch
    End Try
    initdata_ = Nothing
  End Sub

  ''' <summary>
  ''' Turns a runtime folder name into a sortable string of six-digit fields. "6.0.5" becomes
  ''' "000006.000000.000005.999999". "7.0.0-preview.3" becomes "...000000.000000.000003", and
  ''' "7.0.0-rc.1" becomes "...000000.000001.000001", so previews sort before release candidates,
  ''' which sort before the release.
  ''' </summary>
  Private Shared Function GetVersion(ByVal subdir As String) As String
    subdir = subdir.ToLowerInvariant()
    If subdir.Contains("-preview.") Then
      subdir = subdir.Replace("-preview.", ".0.")
    ElseIf subdir.Contains("-rc.") Then
      subdir = subdir.Replace("-rc.", ".1.")
    Else
      subdir &= ".999999"
    End If
    Dim fields = subdir.Split("."c)
    For ix = 0 To fields.Length - 1
      ' Right keeps the last six characters, so a field longer than six digits is cut to its low
      ' six.
      fields(ix) = Right("00000" & fields(ix), 6)
    Next
    Return String.Join("."c, fields)
  End Function

  Friend Function IsDynamicAllowed(ByVal type As Type, ByVal name As String) As Boolean
    Initialize()
    Return AllowDynamic(type, name)
  End Function

  Friend Function IsBuiltinAllowed(ByVal name As String) As Boolean
    Initialize()
    Return AllowBuiltin(name)
  End Function

  ''' <summary>
  ''' Reflection-level filters run before the policy. Non-public and special-name members are always
  ''' refused, except op_* operator methods. A property passes if either accessor is public.
  ''' </summary>
  Friend Function IsMemberAllowed(ByVal type As Type, ByVal memberinfo As MemberInfo) As Boolean
    Select Case memberinfo.MemberType
      Case MemberTypes.Constructor
        If Not DirectCast(memberinfo, ConstructorInfo).IsPublic Then
          Return False
        End If
      Case MemberTypes.Method
        Dim minfo = DirectCast(memberinfo, MethodInfo)
        If Not minfo.IsPublic OrElse (minfo.IsSpecialName AndAlso Not minfo.Name.StartsWith("op_")) Then
          Return False
        End If
      Case MemberTypes.Field
        Dim finfo = DirectCast(memberinfo, FieldInfo)
        If Not finfo.IsPublic OrElse finfo.IsSpecialName Then
          Return False
        End If
      Case MemberTypes.Property
        Dim pinfo = DirectCast(memberinfo, PropertyInfo)
        If pinfo.IsSpecialName Then
          Return False
        End If
        If (pinfo.GetGetMethod() Is Nothing OrElse Not pinfo.GetGetMethod().IsPublic) AndAlso
           (pinfo.GetSetMethod() Is Nothing OrElse Not pinfo.GetSetMethod().IsPublic) Then
          Return False
        End If
      Case MemberTypes.Event
        Dim ievent = DirectCast(memberinfo, EventInfo)
        If ievent.IsSpecialName Then
          Return False
        End If
      Case MemberTypes.NestedType
        Dim nt = DirectCast(memberinfo, Type)
        If Not nt.IsVisible Then
          Return False
        End If
    End Select

    ' Member kinds not listed above skip the reflection filters and go straight to the policy.
    Initialize()
    Return AllowMember(type, memberinfo)
  End Function

  ''' <summary>
  ''' Nothing is always acceptable. A COM object that the callback reports as a macro object passes
  ''' without a type check, and the extra reference from GetIUnknownForObject is released straight
  ''' away.
  ''' </summary>
  Friend Overloads Function IsResultAllowed(ByVal obj As Object) As Boolean
    If obj Is Nothing Then
      Return True
    End If

    Dim t = obj.GetType()
    If t.IsCOMObject Then
      Dim punk = Marshal.GetIUnknownForObject(obj)
      Dim vbobject = comcallback_.IsMacroObject(punk)
      Marshal.Release(punk)
      If vbobject Then
        Return True
      End If
    End If
    Return IsResultAllowed(t)
  End Function

  Friend Overloads Function IsResultAllowed(ByVal type As Type) As Boolean
    ' Unlike IsTypeAllowed, this path has no visibility or special-name filter before the policy.
    If GetType(_TypeProxy).IsAssignableFrom(type) Then
      Return True
    End If
    Initialize()
    Return AllowType(type)
  End Function

  Friend Overloads Function IsTypeAllowed(ByVal type As Type) As Boolean
    ' Only one ByRef level is removed. A nested type must be nested-public, so a Friend type
    ' inside a public class is refused before the policy is asked.
    If type.IsByRef Then
      type = type.GetElementType()
    End If
    If GetType(_TypeProxy).IsAssignableFrom(type) Then
      Return True
    End If
    If type.IsSpecialName Then
      Return False
    End If
    If (If(type.IsNested, type.IsNestedPublic, type.IsPublic)) = False Then
      Return False
    End If
    Initialize()
    Return AllowType(type)
  End Function

  ''' <summary>
  ''' Without a typemap, the key is just the assembly-qualified name. With typemap {3, 8}, it is
  ''' that name followed by ";3;8;" and the assembly-qualified name of the deproxied type.
  ''' </summary>
  Public Shared Function LookupName(ByVal t As Type, ByVal typemap() As Integer) As String
    Dim s = t.AssemblyQualifiedName
    If typemap IsNot Nothing Then
      For Each n In typemap
        s &= ";" & CStr(n)
      Next
      s &= ";" & NetType.Deproxy(t, typemap).AssemblyQualifiedName
    End If
    Return s
  End Function

  Public Sub SetRealnames(ByVal typemap() As Integer)
    If typemap Is Nothing Then
      Return
    End If
    For ix = 0 To UBound(typemap)
      Dim vt = typemap(ix)
      ' Typemap entry ix fills realnames_(ix). The value &HBB00000 is named "Object", and any
      ' other value is named through the callback.
      realnames_(ix) = If(vt = &HBB00000, "Object", comcallback_.GetVTName(vt))
    Next
  End Sub

  Friend Sub ThrowTerminatedException(ByVal ex As Exception)
    Initialize()
    ' With no host delegate, nothing is thrown and the call simply returns.
    If throwterminatedexception_ IsNot Nothing Then
      throwterminatedexception_(ex)
    End If
  End Sub

  Friend Function VBAlias(ByVal name As String) As Type
    Dim dt As Type = Nothing
    If vbaliases_.TryGetValue(name, dt) Then
      Return dt
    End If
    Return Nothing
  End Function
#End Region

#Region "NetType"
  ''' <summary>
  ''' Forces a no-argument read lookup by clearing the set flags and adding invoke and get.
  ''' ResultType stays Nothing when no member is found, or when the member is not a field, method or
  ''' property.
  ''' </summary>
  Friend Function NoParamMember(ByVal t As Type, ByVal typemap() As Integer, ByVal bf As BindingFlags,
         ByVal MemberName As String, ByRef ResultType As Type) As MemberInfo
    ResultType = Nothing
    bf = bf And (Not BindingFlags.SetField) And (Not BindingFlags.SetProperty)
    bf = bf Or (BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty)
    ' An empty argument-type array makes the method binder match only parameterless overloads.
    Dim mi = FindMember_(t, typemap, bf, MemberName, {}, &H4000S, False)
    If mi Is Nothing Then
      Return Nothing
    End If
    Select Case mi.MemberType
      Case MemberTypes.Field
        ResultType = DirectCast(mi, FieldInfo).FieldType
      Case MemberTypes.Method
        ResultType = DirectCast(mi, MethodInfo).ReturnType
      Case MemberTypes.Property
        ResultType = DirectCast(mi, PropertyInfo).PropertyType
    End Select
    Return mi
  End Function

  ''' <summary>
  ''' Same lookup as NoParamMember, but returns only the result type.
  ''' </summary>
  Friend Function NoParamMemberResultType(ByVal t As Type, ByVal typemap() As Integer, ByVal bf As BindingFlags,
         ByVal MemberName As String) As Type
    bf = bf And (Not BindingFlags.SetField) And (Not BindingFlags.SetProperty)
    bf = bf Or (BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty)
    Dim mi = FindMember_(t, typemap, bf, MemberName, {}, &H4000S, False)
    If mi Is Nothing Then
      Return Nothing
    End If
    Select Case mi.MemberType
      Case MemberTypes.Field
        Return DirectCast(mi, FieldInfo).FieldType
      Case MemberTypes.Method
        Return DirectCast(mi, MethodInfo).ReturnType
      Case MemberTypes.Property
        Return DirectCast(mi, PropertyInfo).PropertyType
    End Select
    Return Nothing
  End Function

  Friend Function FindMember_(ByVal t As Type, ByVal typemap() As Integer, ByVal bf As BindingFlags,
         ByVal MemberName As String, ByVal ts() As Type, ByVal InvokeKind As Short, ByVal extension As Boolean) As MemberInfo
    ' With CreateInstance, only a constructor whose parameters exactly match ts is considered, and
    ' it must also be invokable for InvokeKind.
    If (bf And BindingFlags.CreateInstance) <> 0 Then
      Dim ci = t.GetConstructor(ts)
      If Not NetType.Invokable(ci, InvokeKind, False) Then
        Return Nothing
      End If
      Return ci
    End If

    Dim mi As MethodInfo = Nothing
    Dim binder = New _Binder(Me, t, typemap)
    Dim isasync = False
    ' Values &H5000, &H6000 and &H7000 in bits &H7000 select the async path. 0 and &H4000 leave it
    ' off, and other values also leave isasync False.
    Select Case InvokeKind And &H7000S
      Case &H5000S
        isasync = True
      Case &H6000S
        isasync = True
      Case &H7000S
        isasync = True
      Case 0, &H4000S
    End Select

    If (bf And BindingFlags.InvokeMethod) <> 0 Then
      ' Both method and (property or field) names can be the same, requests
      ' method first, property second at Invoke() time.
      ' Name-only method search does not work with many-to-1 overloads (same
      ' argument types or fewer types than maximum). Bypass for async.

      If isasync Then
        ' The first method whose name matches case-insensitively and that is invokable wins.
        ' Overload resolution by argument types is not attempted here.
        For Each info In t.GetMethods(bf)
          If String.Compare(info.Name, MemberName, True) = 0 AndAlso NetType.Invokable(info, InvokeKind, extension) Then
            mi = info
            Exit For
          End If
        Next
      Else
        Try
          mi = t.GetMethod(MemberName, bf, binder, ts, Nothing)
        Catch ex As AmbiguousMatchException
          ' On ambiguity, the search retries with DeclaredOnly and without FlattenHierarchy, so
          ' only members declared on t itself are considered, for example a member redeclared to
          ' hide a base one.
          Dim declaredflags = bf And (Not BindingFlags.FlattenHierarchy)
          declaredflags = declaredflags Or BindingFlags.DeclaredOnly
          Try
            mi = t.GetMethod(MemberName, declaredflags, binder, ts, Nothing)
          Catch
          End Try
        Catch
        End Try
        If mi IsNot Nothing AndAlso Not NetType.Invokable(mi, InvokeKind, extension) Then
          ' Only parameters maybe in error.
          mi = Nothing
        End If
      End If
    End If

    Dim fi As FieldInfo = Nothing
    ' In async mode, fields and properties are never looked up, so only a method can be returned.
    If Not isasync AndAlso (bf And (BindingFlags.SetField Or BindingFlags.GetField)) <> 0 Then
      Try
        fi = t.GetField(MemberName, bf)
      Catch ex As AmbiguousMatchException
        Dim declaredflags = bf And (Not BindingFlags.FlattenHierarchy)
        declaredflags = declaredflags Or BindingFlags.DeclaredOnly
        Try
          fi = t.GetField(MemberName, declaredflags)
        Catch
        End Try
      Catch
      End Try
    End If

    Dim pi As PropertyInfo = Nothing
    If Not isasync AndAlso (bf And (BindingFlags.SetProperty Or BindingFlags.GetProperty)) <> 0 Then
      Try
        pi = t.GetProperty(MemberName, bf, binder, Nothing, ts, Nothing)
      Catch ex As AmbiguousMatchException
        Dim declaredflags = bf And (Not BindingFlags.FlattenHierarchy)
        declaredflags = declaredflags Or BindingFlags.DeclaredOnly
        Try
          pi = t.GetProperty(MemberName, declaredflags, binder, Nothing, ts, Nothing)
        Catch ex2 As AmbiguousMatchException
          If pi Is Nothing AndAlso ts.Length = 0 Then
            ' Can occur with override of IndexOf(Object), failing with IndexOf()
            ' and overload of IndexOf(String, int). If all of these fail, may not
            ' be getting exact property, but better than nothing. The only valid
            ' properties at this point are without indicies or with default
            ' property 'indicies':
            Dim piis = t.GetProperties(bf)
            If piis.Length > 0 Then
              For Each ppi In piis
                If ppi.DeclaringType Is t AndAlso
                   ppi.GetIndexParameters().Length = 0 AndAlso
                   String.Compare(MemberName, ppi.Name, True) = 0 Then
                  pi = ppi
                  Exit For
                End If
              Next
            End If
          End If
        Catch
        End Try
      Catch
      End Try
    End If

    ' A member is returned only when exactly one of method, field and property was found and it is
    ' not special-name. If a name matches both a method and a property, the result is Nothing.
    If mi IsNot Nothing AndAlso Not mi.IsSpecialName AndAlso fi Is Nothing AndAlso pi Is Nothing Then
      Return mi
    ElseIf mi Is Nothing AndAlso fi IsNot Nothing AndAlso Not fi.IsSpecialName AndAlso pi Is Nothing Then
      Return fi
    ElseIf mi Is Nothing AndAlso fi Is Nothing AndAlso pi IsNot Nothing AndAlso Not pi.IsSpecialName Then
      Return pi
    End If

    Return Nothing
  End Function
#End Region

#Region "INetFactory"
  ''' <summary>
  ''' The previous callback is fully released before it is replaced. A non-Nothing callback
  ''' subscribes ResolveAssembly, and Nothing unsubscribes it.
  ''' </summary>
  Public Sub AttachCallback(ByVal callbackimpl As ICOMCallback) Implements INetFactory.AttachCallback
    If comcallback_ IsNot Nothing Then
      Marshal.FinalReleaseComObject(comcallback_)
    End If
    comcallback_ = callbackimpl
    If comcallback_ IsNot Nothing Then
      AddHandler appdomain_.AssemblyResolve, AddressOf ResolveAssembly
    Else
      RemoveHandler appdomain_.AssemblyResolve, AddressOf ResolveAssembly
    End If
  End Sub

  ''' <summary>
  ''' Expected sequence: stage 0 starts the collection, stage 1 is polled until it returns True, and
  ''' any other stage abandons the work. Without a host DoEvents delegate, stage 0 collects
  ''' synchronously and finishes at once.
  ''' </summary>
  Public Function Cleanup(ByVal stage As Integer) As Boolean Implements INetFactory.Cleanup
    Select Case stage
      Case 0
        If cleanupthread_ IsNot Nothing Then
          Return True
        End If
        Initialize()
        If netcoredoevents_ Is Nothing Then
          Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
          Catch ex As Exception
          End Try
          Return True
        End If
        ' The collection runs on a separate thread so this thread stays free to pump host events
        ' through netcoredoevents_ during stage 1 polling.
        cleanupthread_ = New Threading.Thread(Sub()
                                                Try
                                                  GC.Collect()
                                                  GC.WaitForPendingFinalizers()
                                                  GC.Collect()
                                                  GC.WaitForPendingFinalizers()
                                                Catch ex As Exception
                                                End Try
                                              End Sub)
        cleanupthread_.Start()
        Return True

      Case 1
        If cleanupthread_ Is Nothing Then
          Return True
        End If
        If netcoredoevents_ IsNot Nothing Then
          netcoredoevents_.Invoke()
        End If
        ' Stage 1 pumps once per call and reports completion only after the worker thread has
        ' ended.
        If cleanupthread_.IsAlive = False Then
          cleanupthread_ = Nothing
        End If
        Return cleanupthread_ Is Nothing

      Case Else
        If cleanupthread_ IsNot Nothing Then
          cleanupthread_.Interrupt()
          cleanupthread_ = Nothing
        End If
        Return True
    End Select
  End Function

  Public Overloads Function CreateBox() As INetBox Implements INetFactory.CreateBox
    Return New NetBox(Me, Nothing)
  End Function

  Public Function CreateNetContext(ByVal Name As String) As INetContext Implements INetFactory.CreateNetContext
    Return New NetContext(Me, Name)
  End Function

  Public Function CreateNetDllName(ByVal ProjectPath As String, ByVal CompileId As String, ByVal LibName As String,
                                   ByVal References As String, ByVal WWVersion As String, ByVal EntryPoint As String,
                                   ByVal Debug As Boolean, ByVal CodeId As Integer) As INetDllName Implements INetFactory.CreateNetDllName
    Return New NetDllName(Me, ProjectPath, CompileId, LibName, References, WWVersion, EntryPoint, Debug, CodeId)
  End Function

  Public ReadOnly Property DesktopAppDir As String Implements INetFactory.DesktopAppDir
    Get
      Return desktopappdir_
    End Get
  End Property

  ''' <summary>
  ''' Failures are reported in the return value as "Error=" followed by the innermost exception's
  ''' message, instead of being thrown.
  ''' </summary>
  Public Function GetAssemblyName(ByVal Path As String, ByVal AppDir As String) As String Implements INetFactory.GetAssemblyName
    Try
      Dim reference = New _Reference(Me, LoadAssemblyFrom(Path), Nothing)
      Return reference.AdjustedAssemblyName(AppDir)
    Catch ex As Exception
      While ex.InnerException IsNot Nothing
        ex = ex.InnerException
      End While
      Return "Error=" & ex.Message
    End Try
  End Function

  Public Function LoadAssembly(ByVal AssemblyName As String) As INetBox Implements INetFactory.LoadAssembly
    Try
      Dim ass As Assembly = Nothing
      ' Only the exact lowercase "system.dll" is special-cased; it maps to the assembly that
      ' defines Regex.
      If AssemblyName = "system.dll" Then
        ass = GetType(System.Text.RegularExpressions.Regex).Assembly
      Else
        ' The processorArchitecture in the display name is rewritten to match the process bitness.
        ' A 32-bit process turns AMD64 into x86, and a 64-bit process turns X86 or x86 into AMD64.
        If IntPtr.Size = 4 Then
          AssemblyName = Replace(AssemblyName, ", processorArchitecture=AMD64",
                                 ", processorArchitecture=x86")
        Else
          AssemblyName = Replace(AssemblyName, ", processorArchitecture=X86",
                                 ", processorArchitecture=AMD64")
          AssemblyName = Replace(AssemblyName, ", processorArchitecture=x86",
                                 ", processorArchitecture=AMD64")
        End If
        ass = Assembly.Load(AssemblyName)
      End If
      Return New NetBox(Me, ass)
    Catch
      Return Nothing
    End Try
  End Function

  Public Function LoadAssemblyFile(ByVal Path As String) As INetBox Implements INetFactory.LoadAssemblyFile
    Try
      Return New NetBox(Me, LoadAssemblyFrom(Path))
    Catch
      Return Nothing
    End Try
  End Function

  Public Function LoadAssemblyCompiledDll(ByVal DllName As INetDllName) As INetBox Implements INetFactory.LoadAssemblyCompiledDll
    Dim ass As Assembly = Nothing
    ' Assemblies are cached per DllName. A failed load returns Nothing and is not cached, so the
    ' next call tries again. InitializeDll runs on every call, including cache hits.
    If Not dynassembs_.TryGetValue(DllName.DllName(), ass) Then
      Try
        ass = LoadAssemblyFrom(_DynamicDllManager.GetDllPath(DllName))
      Catch ex As Exception
      End Try
      If ass Is Nothing Then
        Return Nothing
      End If
      dynassembs_.Add(DllName.DllName(), ass)
    End If
    _DynamicDllManager.InitializeDll(DllName, ass, comcallback_)
    Return New NetBox(Me, ass)
  End Function

  Public Sub UnloadAssemblyCompiledDll(ByVal DllName As INetDllName) Implements INetFactory.UnloadAssemblyCompiledDll
    Dim ass As Assembly = Nothing
    ' TerminateDll is called, but the assembly stays in dynassembs_, so a later
    ' LoadAssemblyCompiledDll reuses it.
    If dynassembs_.TryGetValue(DllName.DllName(), ass) Then
      _DynamicDllManager.TerminateDll(DllName, ass)
    End If
  End Sub

  Public Function CreateAliasNetType(ByVal name As String, ByVal vbalias As String, ByVal vt As Integer) As INetType Implements INetFactory.CreateAliasNetType
    ' The type is looked up in the core library first, then in the assembly that defines
    ' IDynamicMetaObjectProvider. A NetType is returned even when the alias was already registered
    ' to another type.
    Dim t = GetType(Object).Assembly.GetType(name)
    If t Is Nothing Then
      t = GetType(Dynamic.IDynamicMetaObjectProvider).Assembly.GetType(name)
      If t Is Nothing Then
        Return Nothing
      End If
    End If
    Dim mapped As Type = Nothing
    If Not vbaliases_.TryGetValue(vbalias, mapped) Then
      vbaliases_.Add(vbalias, t)
    End If
    Return New NetType(Me, t, vt, vbalias)
  End Function

  Public Function CreateCOMException(ByVal err As Integer, ByVal source As String, ByVal message As String,
                                      ByVal helpfile As String, ByVal context As Integer) As INetBox Implements INetFactory.CreateCOMException
    Dim exception = New COMException(message, err)
    exception.Source = source
    ' HelpLink joins the help file and context as "file#context", so "help.chm" with context 42
    ' gives "help.chm#42".
    exception.HelpLink = helpfile & "#" & context
    Return New NetBox(Me, exception)
  End Function

  Public Function COMInteropPath(ByVal typelib As System.Runtime.InteropServices.ComTypes.ITypeLib,
                                 ByVal name As String) As String Implements INetFactory.COMInteropPath
    Return _DynamicDllManager.COMInteropPath(typelib, name)
  End Function

  Public Function FirePendingEvent() As Boolean Implements INetFactory.FirePendingEvent
    Dim hasmore As Boolean = False
    Dim pevent As _PendingEvent = Nothing
    SyncLock _PendingEvent.PendingEventsLock
      ' Aborted events are dequeued and discarded until a live one is found or the queue runs out.
      ' For the queue [aborted, live, live], the second is invoked and True is returned.
      Do
        If pendingevents_.Count > 0 Then
          pevent = pendingevents_.Dequeue()
          If pevent.Aborted Then
            pevent = Nothing
          End If
          hasmore = pendingevents_.Count > 0
        End If
      Loop While pevent Is Nothing AndAlso hasmore
    End SyncLock
    ' The event is invoked outside the lock, so a handler can enqueue further events without
    ' blocking on PendingEventsLock.
    If pevent IsNot Nothing Then
      pevent.Invoke()
    End If
    Return hasmore
  End Function

  Public Function GetException(ByVal hresult As Integer, ByVal errinfo As IntPtr) As INetBox Implements INetFactory.GetException
    ' An hresult of zero means success and gives Nothing instead of a boxed exception.
    If hresult = 0 Then
      Return Nothing
    End If
    Return New NetBox(Me, Marshal.GetExceptionForHR(hresult, errinfo))
  End Function

  Public Function ModuleCast(ByVal punk As IntPtr, ByVal NetType As INetType) As INetBox Implements INetFactory.ModuleCast
    ' CreateBox turns a missing proxy into Nothing rather than an empty box.
    Return CreateBox(ModuleCast_(punk, DirectCast(NetType, NetType)))
  End Function

  Friend Function ModuleCast(ByVal value As Object, ByVal type As Type, ByVal typemap() As Integer, ByVal unproxied As Boolean) As Object
    ' Applies only when value is a COM object and the target type is not. When unproxied is set,
    ' the callback's proxy registry is tried as a second lookup. Nothing means "not handled", and
    ' Cast then goes on to probe the interface.
    If Not type.IsCOMObject AndAlso value IsNot Nothing AndAlso value.GetType().IsCOMObject Then
      Dim nettype = FindNetType(type, typemap)
      If nettype Is Nothing Then
        If unproxied Then
          nettype = comcallback_.FindProxyNetType(LookupName(type, typemap))
        End If
      End If
      If nettype IsNot Nothing Then
        Dim punk = Marshal.GetIUnknownForObject(value)
        value = ModuleCast_(punk, nettype)
        Marshal.Release(punk)
        Return value
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' A ComProxy implementing nettype's interface that forwards each call to the script object
  ''' behind punk, with nettype's VT in the member names; Nothing for no nettype.
  ''' </summary>
  Private Function ModuleCast_(ByVal punk As IntPtr, ByVal nettype As NetType) As Object
    If nettype Is Nothing Then
      Return Nothing
    End If
    Dim t = CType(nettype.BoxedType().GetValueRaw(), Type)
    Return ComProxy.CreateProxy(Me, punk, t, nettype.VT())
  End Function

  Public Function GetInitData() As Object Implements INetFactory.GetInitData
    ' Returns the live table for the host to fill before the first policy check. After Initialize
    ' has run, it returns Nothing.
    Return initdata_
  End Function

  Public Function CreateDynamic(ByVal names As String, ByVal Args() As INetBox) As INetBox Implements INetFactory.CreateDynamic
    Dim values = NetBox.Values(Args)
    Dim ob As Object
    ' Without names, the values become a _DynamicArray. With names, they become a
    ' _DynamicStructure with those member names.
    If names Is Nothing Then
      ob = _DynamicArray.Create(Me, values)
    Else
      ob = _DynamicStructure.Create(Me, names, values)
    End If
    Return CreateBox(ob)
  End Function

  Public Function IsTokenAllowed(ByVal name As String) As Boolean Implements INetFactory.IsTokenAllowed
    ' Passes a Nothing type, so without a host delegate AllowDynamic allows every token.
    Return IsDynamicAllowed(Nothing, name)
  End Function

  Public Sub SetDllDir(ByVal dir As String) Implements INetFactory.SetDllDir
    dlldir_ = dir
  End Sub

  Public Function CancellationToken() As INetBox Implements INetFactory.CancellationToken
    ' Calls made before a cancel share one token. After a cancel, the next call gets a new source,
    ' while tokens handed out earlier stay cancelled.
    If cts_.IsCancellationRequested Then
      cts_ = New Threading.CancellationTokenSource
    End If
    Return CreateBox(cts_.Token)
  End Function

  Public Sub CancellationTokenSourceCancel() Implements INetFactory.CancellationTokenSourceCancel
    cts_.Cancel()
  End Sub
#End Region

#Region "Private"
  ''' <summary>
  ''' Returns Nothing for a Nothing or empty argument array, not an empty array.
  ''' </summary>
  Friend Function WrapArray(ByVal Args() As Object) As Object()
    Dim wargs() As Object = Nothing
    If Args IsNot Nothing AndAlso Args.Length > 0 Then
      ReDim wargs(UBound(Args))
      For ix = 0 To UBound(Args)
        wargs(ix) = WrapObject(Args(ix))
      Next
    End If
    Return wargs
  End Function

  ''' <summary>
  ''' Object arrays, reference types and primitives pass through unchanged. A non-primitive value
  ''' type is turned into a _DynamicStructure whose members are its public instance fields and then
  ''' its non-indexed public properties, in reflection order, so fields X and Y give the names "X
  ''' Y". A struct with no eligible member becomes Nothing.
  ''' </summary>
  Friend Function WrapObject(ByVal value As Object) As Object
    If value Is Nothing Then
      Return Nothing
    End If
    If TypeOf value Is Object() Then
      Return value
    End If
    Dim t = value.GetType()
    If t.IsValueType AndAlso Not t.IsPrimitive Then
      Dim names = New StringBuilder
      Dim values = New List(Of Object)
      Dim fis = t.GetFields()
      For Each info In fis
        If Not info.IsStatic AndAlso info.IsPublic AndAlso
           Not info.IsSpecialName AndAlso IsMemberAllowed(t, info) Then
          If names.Length > 0 Then
            names.Append(" "c)
          End If
          names.Append(info.Name)
          values.Add(info.GetValue(value))
        End If
      Next
      Dim pis = t.GetProperties()
      For Each info In pis
        Dim gmi = info.GetGetMethod()

        If Not gmi.IsStatic AndAlso gmi.IsPublic AndAlso
           Not info.IsSpecialName AndAlso
           info.GetIndexParameters().Length = 0 AndAlso IsMemberAllowed(t, info) Then
          If names.Length > 0 Then
            names.Append(" "c)
          End If
          names.Append(info.Name)
          values.Add(info.GetValue(value, Nothing))
        End If
      Next
      If names.Length > 0 Then
        value = _DynamicStructure.Create(Me, names.ToString(), values.ToArray())
      Else
        value = Nothing
      End If
    End If
    Return value
  End Function

  ''' <summary>
  ''' Drops the memoized type decisions and the in-progress guards. The per-thread
  ''' scriptable-assembly cache is left as it is.
  ''' </summary>
  Friend Sub ClearCaches()
    allowedtypes_.Clear()
    allowtypebusy_.Clear()
  End Sub

  Private Function AllowBuiltin(ByVal name As String) As Boolean
    If allowbuiltin_ IsNot Nothing Then
      Return allowbuiltin_(name)
    End If
    Return True
  End Function

  ''' <summary>
  ''' A host delegate decides when one is set. Otherwise, members of types from assemblies without
  ''' the scriptable attribute are allowed, and others go through AllowMemberHelper under the
  ''' single-level guard.
  ''' </summary>
  Private Function AllowMember(ByVal type As Type, ByVal memberInfo As MemberInfo) As Boolean
    If allowmember_ IsNot Nothing Then
      Return allowmember_(type, memberInfo)
    End If
    If Not IsScriptable(type.Assembly()) Then
      Return True
    End If
    If allowmemberbusy_ Then
      Return False
    End If
    allowmemberbusy_ = True
    Dim allowed = AllowMemberHelper(type, memberInfo)
    allowmemberbusy_ = False
    Return allowed
  End Function

  ''' <summary>
  ''' The reflected type and every signature type must pass. Enum members and members whose
  ''' declaring type has the attribute are allowed. An inherited member is checked again against its
  ''' declaring type, and a member declared on an unmarked type is refused.
  ''' </summary>
  Private Function AllowMemberHelper(ByVal type As Type, ByVal memberInfo As MemberInfo) As Boolean
    If Not IsTypeAllowed(type) Then
      Return False
    End If
    Select Case memberInfo.MemberType
      Case MemberTypes.Constructor
        Dim ctor = DirectCast(memberInfo, ConstructorInfo)
        If Not AllowParameters(ctor.GetParameters()) Then
          Return False
        End If
      Case MemberTypes.Method
        Dim method = DirectCast(memberInfo, MethodInfo)
        If Not IsTypeAllowed(method.ReturnType) Then
          Return False
        End If
        If Not AllowParameters(method.GetParameters()) Then
          Return False
        End If
      Case MemberTypes.Field
        Dim field = DirectCast(memberInfo, FieldInfo)
        If Not IsTypeAllowed(field.FieldType()) Then
          Return False
        End If
      Case MemberTypes.Property
        Dim prop = DirectCast(memberInfo, PropertyInfo)
        If Not IsTypeAllowed(prop.PropertyType()) Then
          Return False
        End If
    End Select

    If memberInfo.DeclaringType.IsEnum Then
      Return True
    End If
    If IsScriptable(memberInfo.DeclaringType()) Then
      Return True
    End If
    If type Is memberInfo.DeclaringType Then
      Return False
    End If
    Return AllowMemberHelper(memberInfo.DeclaringType(), memberInfo)
  End Function

  Private Function AllowParameters(ByVal pis() As ParameterInfo) As Boolean
    If pis IsNot Nothing Then
      For Each pi In pis
        Dim pt = pi.ParameterType()
        If Not IsTypeAllowed(pt) Then
          Return False
        End If
        ' A ByRef Object parameter is refused even when Object itself passes the type check.
        If pt.IsByRef AndAlso pt.GetElementType() Is GetType(Object) Then
          Return False
        End If
      Next
    End If
    Return True
  End Function

  Private Function AllowType(ByVal type As Type) As Boolean
    If allowtype_ IsNot Nothing Then
      Return allowtype_(type)
    End If
    ' Arrays are judged by their element type, one level deep.
    If type.IsArray Then
      type = type.GetElementType()
    End If
    If Not IsScriptable(type.Assembly()) Then
      Return True
    End If
    ' A type whose check is already in progress answers True, which stops cycles through
    ' self-referencing signatures.
    If allowtypebusy_.ContainsKey(type) Then
      Return True
    End If
    allowtypebusy_.Add(type, True)
    Dim allowed = AllowTypeHelper(type)
    allowtypebusy_.Remove(type)
    Return allowed
  End Function

  Private Function AllowTypeHelper(ByVal type As Type) As Boolean
    Dim allowed As Boolean = False
    If allowedtypes_.TryGetValue(type, allowed) Then
      Return allowed
    End If
    allowed = AllowTypeUncached(type)
    allowedtypes_.Add(type, allowed)
    Return allowed
  End Function

  Private Function AllowTypeUncached(ByVal type As Type) As Boolean
    If type.IsGenericParameter Then
      Return False
    End If
    ' Generic arguments are checked only when the generic definition is allowed. The final answer
    ' still depends on the constructed type carrying the attribute.
    If type.IsGenericType AndAlso Not type.IsGenericTypeDefinition AndAlso IsTypeAllowed(type.GetGenericTypeDefinition()) Then
      For Each at In type.GetGenericArguments()
        If Not IsTypeAllowed(at) Then
          Return False
        End If
      Next
    End If
    Return IsScriptable(type)
  End Function

  ''' <summary>
  ''' Without a host delegate, a Nothing type and types from unmarked assemblies are allowed.
  ''' Otherwise the type must pass, at least one member must have the name, and every member with
  ''' that name must pass IsMemberAllowed.
  ''' </summary>
  Private Function AllowDynamic(ByVal type As Type, ByVal name As String) As Boolean
    If isdynamicallowed_ IsNot Nothing Then
      Return isdynamicallowed_(type, name)
    End If
    If type Is Nothing Then
      Return True
    End If
    If Not IsScriptable(type.Assembly()) Then
      Return True
    End If
    If Not IsTypeAllowed(type) Then
      Return False
    End If
    Dim members = type.GetMember(name)
    If members Is Nothing OrElse members.Length = 0 Then
      Return False
    End If
    For Each member In members
      If Not IsMemberAllowed(type, member) Then
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' The cache is per thread because the field is ThreadStatic, and it is created on first use on
  ''' each thread.
  ''' </summary>
  Public Shared Function IsScriptable(ByVal assemb As Assembly) As Boolean
    If scriptableassembcache_ Is Nothing Then
      scriptableassembcache_ = New Dictionary(Of Assembly, Boolean)
    End If
    Dim allowed As Boolean = False
    If Not scriptableassembcache_.TryGetValue(assemb, allowed) Then
      allowed = ScriptableAttributeExists(assemb)
      scriptableassembcache_.Add(assemb, allowed)
    End If
    Return allowed
  End Function

  ''' <summary>
  ''' Type-level checks are not cached here. AllowTypeHelper memoizes them for AllowType instead.
  ''' </summary>
  Private Shared Function IsScriptable(ByVal type As Type) As Boolean
    Return ScriptableAttributeExists(type)
  End Function

  Friend Function LoadAssemblyFrom(ByVal path As String) As Assembly
    ' A custom context, when present, loads the assembly first. Assembly.LoadFrom is used when
    ' there is no context or it returns Nothing, and exceptions propagate to the caller.
    Dim asm = ALC()?.LoadFromAssemblyPath(path)
    If asm IsNot Nothing Then
      Return asm
    End If
    Return Assembly.LoadFrom(path)
  End Function

  Friend Sub ResolveAssemblyPathPop()
    ' Removes the newest entry and expects a matching earlier push.
    resolveassemblyreferences_.RemoveAt(0)
  End Sub

  Friend Sub ResolveAssemblyPathPush(ByVal reference As _Reference)
    resolveassemblyreferences_.Insert(0, reference)
  End Sub

  Private Function ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
    If args.Name = Assembly.GetExecutingAssembly().FullName Then
      Return Assembly.GetExecutingAssembly()
    End If

    ' Check internally generated assemblies for name.
    For Each kvp In dynassembs_
      If kvp.Value.FullName = args.Name Then
        Return kvp.Value
      End If
    Next

    Dim dir As String = Nothing
    Dim reqname = args.Name.Split(","c)(0)
    If reqname = "Microsoft.CodeAnalysis" OrElse reqname = "Microsoft.CodeAnalysis.VisualBasic" Then
      ' The two Roslyn assemblies load from a bitness-specific subfolder of dlldir_, for example
      ' "\Roslyn\x64\" in a 64-bit process.
      dir = dlldir_ & "\Roslyn\" & IIf(IntPtr.Size = 4, "x86\", "x64\")
    Else
      dir = desktopappdir_ & "\"
    End If
    Dim ass = LoadAssembly(dir, reqname)
    If ass IsNot Nothing Then
      Return ass
    End If

    For Each reference In resolveassemblyreferences_
      ass = LoadAssembly(IO.Path.GetDirectoryName(reference.Assembly.Location) & "\", reqname)
      If ass IsNot Nothing Then
        Exit For
      End If
    Next
    If ass IsNot Nothing Then
      Return ass
    End If
    If resolveassemblyreferences_.Count > 0 Then
      resolveassemblyreferences_(0).AddMissingReference(args.Name)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns Nothing when the file is absent or fails to load, so the caller can keep searching.
  ''' </summary>
  Private Function LoadAssembly(ByVal dir As String, ByVal name As String) As Assembly
    If IO.File.Exists(dir & name & ".dll") Then
      Try
        Return Assembly.LoadFrom(dir & name & ".dll")
      Catch
      End Try
    End If
    Return Nothing
  End Function
#End Region

#Region "Public Shared"
  Public Shared Function ScriptableAttributeExists(ByVal cap As ICustomAttributeProvider) As Boolean
    ' Only attributes declared directly on the element are read, because the inherit argument is
    ' False. By default Attribute.TypeId returns the attribute's Type, so only an attribute whose
    ' TypeId returns this Guid matches.
    Dim attrs = cap.GetCustomAttributes(False)
    If attrs IsNot Nothing AndAlso attrs.Length > 0 Then
      For Each attr In attrs
        Dim cattr = TryCast(attr, Attribute)
        If cattr IsNot Nothing Then
          Dim id = cattr.TypeId
          If id IsNot Nothing AndAlso TypeOf id Is Guid AndAlso DirectCast(id, Guid) = scriptableguid_ Then
            Return True
          End If
        End If
      Next
    End If
    Return False
  End Function
#End Region

End Class
