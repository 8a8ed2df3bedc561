Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Start, references, type descriptions, exceptions, tasks and
''' cleanup, through NetUtil and a test callback as the host joins them.
''' </summary>
Public Class StartTests
  <Fact>
  Public Sub StartChecksTheEngineVersionAndMakesFactories()
    Dim util As INetUtil = New NetUtil()
    ' The engine accepts its own version and refuses both an older version and a string that does
    ' not parse as a version.
    Assert.True(util.CompatibilityCheck(util.Version()))
    Assert.False(util.CompatibilityCheck("0.1.0.0"))
    Assert.False(util.CompatibilityCheck("not a version"))
    ' falc reaches CreateNetFactory as a pointer value, here 1 instead of the default 0.
    Dim host As New TestHost(falc:=1)
    Assert.Equal("System.Int32", host.Resolve("System.Int32").Name())
  End Sub

  <Fact>
  Public Sub SecondFactoryAfterAFileLoadedThroughTheReferenceContext()
    ' On a thread of its own, so no earlier type check has filled the thread's caches.
    Dim failure As Exception = Nothing
    Dim worker As New Thread(
      Sub()
        Try
          Dim util As New NetUtil()
          ' A factory made with pointer 1 loads this test assembly by file path; the second
          ' factory, made with pointer zero, must still be created afterwards.
          Assert.NotNull(util.CreateNetFactory(New IntPtr(1)).LoadAssemblyFile(GetType(StartTests).Assembly.Location))
          Assert.NotNull(util.CreateNetFactory(IntPtr.Zero))
        Catch e As Exception
          failure = e
        End Try
      End Sub)
    worker.Start()
    worker.Join()
    ' Assert failures on the worker thread would not fail the test, so the exception is caught
    ' there and checked here on the test thread.
    Assert.Null(failure)
  End Sub

  <Fact>
  Public Sub PolicyFromInitDataRefusesAType()
    Dim host As New TestHost()
    Dim initdata = DirectCast(host.Factory.GetInitData(), Hashtable)
    ' The factory's init data is a Hashtable; an AllowType predicate put in it refuses Random, so
    ' that type does not resolve while other types still do.
    initdata("AllowType") = New Func(Of Type, Boolean)(Function(t) t IsNot GetType(Random))
    Assert.Null(host.Resolve("System.Random"))
    Assert.NotNull(host.Resolve("System.Text.StringBuilder"))
  End Sub

  <Fact>
  Public Sub LoadedAssemblyAddedToContextMakesItsTypesResolvable()
    Dim host As New TestHost()
    ' TestHost adds only the system assemblies, and they do not include HttpUtility until its
    ' assembly is loaded and added.
    Assert.Null(host.Resolve("System.Web.HttpUtility"))
    Dim assembly = host.Factory.LoadAssembly("System.Web.HttpUtility")
    Assert.True(host.Context.AddAssembly(False, 1, assembly))
    Assert.Equal("System.Web.HttpUtility", host.Resolve("System.Web.HttpUtility").Name())
    ' An unknown assembly name gives Nothing instead of an exception.
    Assert.Null(host.Factory.LoadAssembly("No.Such.Assembly"))
  End Sub

  <Fact>
  Public Sub TypeDescriptions()
    Dim host As New TestHost()
    Dim str = host.Resolve("System.String")
    Dim comparable = host.Resolve("System.IComparable")
    ' The host gives each type its own descriptor; IsA takes equal ones as the same type.
    str.SetTypeDesc(1)
    comparable.SetTypeDesc(2)
    ' String implements IComparable, so IsA holds one way only.
    Assert.True(str.IsA(comparable))
    Assert.False(comparable.IsA(str))
    Assert.True(comparable.IsInterface())
    Assert.False(str.Createable() AndAlso str.IsInterface())
    Dim nullable = host.Resolve("System.Nullable`1[System.Int32]")
    ' The VT reported for Nullable(Of Int32) is the VT of its underlying Int32.
    Assert.Equal(host.Resolve("System.Int32").VT(), nullable.NullableVT())
    Dim list = host.Resolve("System.Collections.Generic.List`1[System.Int32]")
    Assert.Equal(1, list.GetGenericArgumentTypeCount())
    Assert.Equal("System.Int32", list.GetGenericArgumentType(0).Name())
  End Sub

  <Fact>
  Public Sub ExceptionsFromHResultsAndForTheHost()
    Dim host As New TestHost()
    ' A failing HRESULT is turned into the matching .NET exception, and a zero HRESULT gives
    ' Nothing because it is no error.
    Assert.IsType(Of UnauthorizedAccessException)(host.Factory.GetException(&H80070005, IntPtr.Zero).GetValueRaw())
    Assert.Null(host.Factory.GetException(0, IntPtr.Zero))
    Dim com = DirectCast(host.Factory.CreateCOMException(&H800A0005, "script", "bad call", "help.chm", 42).GetValueRaw(), Exception)
    Assert.Equal("script", com.Source)
    ' The help file and help context are joined with "#": "help.chm" and 42 give "help.chm#42".
    Assert.Equal("help.chm#42", com.HelpLink)
    Assert.Equal(&H800A0005, com.HResult)
    Dim nested = host.Box(New Exception("A" & vbCrLf & "B", New Exception("C")))
    ' Line breaks in the message become spaces, and the inner exception's message follows after "
    ' // Inner Exception: ".
    Assert.Equal("A B // Inner Exception: C", nested.GetExceptionDesc())
  End Sub

  <Fact>
  Public Sub TaskResultsFaultsAndCancellation()
    Dim host As New TestHost()
    Dim ex As INetBox = Nothing
    Dim done = DirectCast(host.Box(Task.FromResult(7)), NetBox)
    Assert.True(done.TaskIsCompleted())
    Assert.Equal(7, done.TaskGetResult(ex).GetValueRaw())
    Assert.Null(ex)
    Dim faulted = DirectCast(host.Box(Task.FromException(Of Integer)(New TimeoutException("late"))), NetBox)
    ' A faulted task returns Nothing and hands back its own TimeoutException in ex.
    Assert.Null(faulted.TaskGetResult(ex))
    Assert.IsType(Of TimeoutException)(ex.GetValueRaw())
    ex = Nothing
    Dim delay = Task.Delay(10)
    delay.Wait()
    ' A plain Task that completes has no result, so Nothing comes back with no exception.
    Assert.Null(DirectCast(host.Box(delay), NetBox).TaskGetResult(ex))
    Assert.Null(ex)

    Dim token = DirectCast(host.Factory.CancellationToken().GetValueRaw(), CancellationToken)
    ' Cancel trips the token handed out earlier; the next CancellationToken call returns a new
    ' token that is not cancelled, so the source is replaced after each cancel.
    host.Factory.CancellationTokenSourceCancel()
    Assert.True(token.IsCancellationRequested)
    Assert.False(DirectCast(host.Factory.CancellationToken().GetValueRaw(), CancellationToken).IsCancellationRequested)
    Dim cancelled = DirectCast(host.Box(Task.FromCanceled(Of Integer)(token)), NetBox)
    Assert.Null(cancelled.TaskGetResult(ex))
    ' A cancelled task gives Nothing and an exception whose message must match this text exactly.
    Assert.Equal("Task did Not run To completion.", DirectCast(ex.GetValueRaw(), Exception).Message)
  End Sub

  <Fact>
  Public Sub CleanupWithoutHostDoEventsRunsAtOnce()
    Dim host As New TestHost()
    ' With no host DoEvents, Cleanup finishes at once and returns True for both arguments.
    Assert.True(host.Factory.Cleanup(0))
    Assert.True(host.Factory.Cleanup(1))
    host.Context.ClearCaches()
    ' Clearing the caches leaves resolution working; types are looked up again.
    Assert.NotNull(host.Resolve("System.Int32"))
  End Sub
End Class
