Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' A script delegate as the host hands it over: a small IUnknown in unmanaged memory (a vtable of
''' QueryInterface, AddRef and Release) whose AddRef and Release count references.
''' </summary>
Friend NotInheritable Class ScriptDelegate
  Implements IDisposable

  ''' <summary>
  ''' Matches the COM QueryInterface slot: the object pointer, the interface id passed by reference,
  ''' and the out pointer.
  ''' </summary>
  Private Delegate Function QueryInterfaceFn(this As IntPtr, ByRef iid As Guid, ByRef ppv As IntPtr) As Integer
  ''' <summary>
  ''' AddRef and Release share this shape: they take the object pointer and return the new count.
  ''' </summary>
  Private Delegate Function CountFn(this As IntPtr) As Integer

  ''' <summary>
  ''' The delegates are kept in a Shared field so the garbage collector cannot reclaim them while
  ''' their function pointers sit in the vtable; their order is the IUnknown slot order.
  ''' </summary>
  Private Shared ReadOnly fns_ As [Delegate]() = {New QueryInterfaceFn(AddressOf QueryInterface), New CountFn(AddressOf AddRef), New CountFn(AddressOf Release)}
  ''' <summary>
  ''' Shared fields initialize in declaration order, so fns_ must come first; with the two lines
  ''' swapped, MakeVtable would read an uninitialized array.
  ''' </summary>
  Private Shared ReadOnly vtable_ As IntPtr = MakeVtable()

  ''' <summary>
  ''' Two pointer-sized slots: the vtable pointer first, as COM expects at offset zero, then the
  ''' reference count.
  ''' </summary>
  Public ReadOnly Ptr As IntPtr = Marshal.AllocHGlobal(2 * IntPtr.Size)

  Public Sub New()
    ' Every instance shares the one vtable; only the count slot differs between objects.
    Marshal.WriteIntPtr(Ptr, vtable_)
    ' Zeroes the whole count slot, so RefCount starts at 0 on both 32-bit and 64-bit processes.
    Marshal.WriteIntPtr(Ptr, IntPtr.Size, IntPtr.Zero)
  End Sub

  ''' <summary>
  ''' Reads the same four bytes AddRef and Release write, at offset IntPtr.Size from the object
  ''' pointer.
  ''' </summary>
  Public ReadOnly Property RefCount As Integer
    Get
      Return Marshal.ReadInt32(Ptr, IntPtr.Size)
    End Get
  End Property

  Private Shared Function MakeVtable() As IntPtr
    Dim vt = Marshal.AllocHGlobal(fns_.Length * IntPtr.Size)
    For i = 0 To fns_.Length - 1
      Marshal.WriteIntPtr(vt, i * IntPtr.Size, Marshal.GetFunctionPointerForDelegate(fns_(i)))
    Next
    Return vt
  End Function

  ''' <summary>
  ''' Refuses every interface and clears ppv, so the library can only AddRef and Release this
  ''' object.
  ''' </summary>
  Private Shared Function QueryInterface(this As IntPtr, ByRef iid As Guid, ByRef ppv As IntPtr) As Integer
    ppv = IntPtr.Zero
    Return &H80004002 ' E_NOINTERFACE
  End Function

  ''' <summary>
  ''' The count lives right after the vtable pointer; for example, a first AddRef reads 0, writes 1
  ''' and returns 1.
  ''' </summary>
  Private Shared Function AddRef(this As IntPtr) As Integer
    Dim n = Marshal.ReadInt32(this, IntPtr.Size) + 1
    Marshal.WriteInt32(this, IntPtr.Size, n)
    Return n
  End Function

  ''' <summary>
  ''' Reaching zero frees nothing here; the memory stays valid until Dispose, so a test can still
  ''' read RefCount after the last Release.
  ''' </summary>
  Private Shared Function Release(this As IntPtr) As Integer
    Dim n = Marshal.ReadInt32(this, IntPtr.Size) - 1
    Marshal.WriteInt32(this, IntPtr.Size, n)
    Return n
  End Function

  ''' <summary>
  ''' Frees only this object's memory; the shared vtable is not freed here.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Marshal.FreeHGlobal(Ptr)
  End Sub
End Class

''' <summary>
''' The count is ByRef so a handler can change the value the raiser reads back after RaiseEvent.
''' </summary>
Public Delegate Sub CountHandler(sender As Object, ByRef count As Integer)

Public Class Counter
  Public Event Counting As CountHandler

  ''' <summary>
  ''' Starts at 1 and returns whatever the handlers left in n, so with no handler attached Count
  ''' returns 1.
  ''' </summary>
  Public Function Count() As Integer
    Dim n = 1
    RaiseEvent Counting(Me, n)
    Return n
  End Function
End Class

Public Class EventTests
  ''' <summary>The host's steps: event info, one wrapper per delegate pointer, AddHandler.</summary>
  Private Shared Function Subscribe(host As TestHost, source As INetBox, name As String, sd As ScriptDelegate, ByRef delegates As INetBox) As INetBox
    Dim ei = source.GetEventInfo(name)
    Dim wrapper = host.Resolve("System.EventHandler").ManageNetDelegates(delegates, sd.Ptr, source)
    source.AddRemoveHandler(ei, wrapper, True)
    Return wrapper
  End Function

  <Fact>
  Public Sub DisposedReachesTheHostAndReleaseGivesTheDelegateBackOnce()
    Dim host As New TestHost()
    Dim comp As New Component()
    Dim source = host.Box(comp)
    Using sd As New ScriptDelegate()
      Dim delegates As INetBox = Nothing
      Dim w1 = Subscribe(host, source, "Disposed", sd, delegates)
      ' A second call with the same pointer returns the same wrapper and takes no second
      ' reference, so the count stays at 1.
      Dim w2 = host.Resolve("System.EventHandler").ManageNetDelegates(delegates, sd.Ptr, source)
      Assert.Same(w1.GetValueRaw(), w2.GetValueRaw())
      Assert.Equal(1, sd.RefCount)

      ' Component.Dispose raises Disposed on this thread, so the call reaches the host at once.
      comp.Dispose()

      Dim invocation = Assert.Single(host.Callback.Invocations)
      Assert.Equal(sd.Ptr, invocation.Pointer)
      Assert.True(invocation.IsAnEvent)
      Assert.Same(comp, invocation.Args(0).GetValueRaw())
      ' EventHandler's arguments arrive boxed in order: the sender, then EventArgs.Empty.
      Assert.Same(EventArgs.Empty, invocation.Args(1).GetValueRaw())

      delegates.ReleaseNetDelegates()
      ' Releasing drops the single reference taken for the wrapper, bringing the count back to 0.
      Assert.Equal(0, sd.RefCount)
    End Using
  End Sub

  <Fact>
  Public Sub EventRaisedOnAnotherThreadWaitsForFirePendingEvent()
    Dim host As New TestHost()
    Dim comp As New Component()
    Dim source = host.Box(comp)
    Using sd As New ScriptDelegate()
      Dim delegates As INetBox = Nothing
      Subscribe(host, source, "Disposed", sd, delegates)

      Dim worker As New Threading.Thread(Sub() comp.Dispose())
      worker.Start()
      worker.Join()
      ' An event raised on another thread does not call the host directly, so nothing is recorded
      ' when the worker finishes.
      Assert.Empty(host.Callback.Invocations)

      ' FirePendingEvent, called on the test thread, delivers the queued call; the test expects it
      ' to return False even though one event ran.
      Assert.False(host.Factory.FirePendingEvent())
      Assert.Same(comp, Assert.Single(host.Callback.Invocations).Args(0).GetValueRaw())
      delegates.ReleaseNetDelegates()
    End Using
  End Sub

  <Fact>
  Public Sub ByRefArgumentSetByTheHostComesBack()
    Dim host As New TestHost()
    Dim counter As New Counter()
    Dim source = host.Box(counter)
    ' Args(1) is the ByRef count; whatever the host writes here must travel back to the raiser.
    host.Callback.OnInvoke = Sub(args) args(1).SetValue(42)
    Using sd As New ScriptDelegate()
      Dim ei = source.GetEventInfo("Counting")
      Dim delegates As INetBox = Nothing
      ' Here the wrapper comes from the event info box instead of a type resolved by name.
      Dim wrapper = CType(ei, NetBox).ManageNetDelegates(delegates, sd.Ptr, source)
      source.AddRemoveHandler(ei, wrapper, True)

      ' Count starts n at 1, so 42 can only come from the value the host set in the ByRef
      ' argument.
      Assert.Equal(42, counter.Count())
      delegates.ReleaseNetDelegates()
      ' The handler is still attached, but a released delegate no longer reaches the host.
      counter.Count()
      ' The second Count call adds no invocation, so the list still holds only the first.
      Assert.Single(host.Callback.Invocations)
    End Using
  End Sub

  <Fact>
  Public Sub DelegateCalledFromAnotherThreadWithoutPumpingReturns()
    Dim host As New TestHost()
    Using sd As New ScriptDelegate()
      Dim delegates As INetBox = Nothing
      ' The type is named in reflection form, and no event source is passed because this delegate
      ' is not tied to an event.
      Dim wrapper = host.Resolve("System.Action`1[System.Int32]").ManageNetDelegates(delegates, sd.Ptr, Nothing)
      Dim f = DirectCast(wrapper.GetValueRaw().GetDelegate(), Action(Of Integer))
      ' The delegate is called on a thread-pool thread while the test thread does not run
      ' FirePendingEvent; the call must still return within the ten-second wait and reach no host.
      Dim caller = Task.Run(Sub() f(3))
      Assert.True(caller.Wait(10000))
      Assert.Empty(host.Callback.Invocations)
      delegates.ReleaseNetDelegates()
    End Using
  End Sub

  <Fact>
  Public Sub RemoteDelegateForOneByValueParameter()
    ' The type is not public, so reflection finds it by name and calls the Shared
    ' CreateGenericDelegate with Nothing as its first argument.
    Dim create = GetType(NetFactory).Assembly.GetType("FendaLin.Basic._DelegateRemoteTarget").GetMethod("CreateGenericDelegate")
    Dim handler = GetType(Action(Of Integer))
    ' The result must be a delegate of exactly the handler type given, Action(Of Integer).
    Assert.IsType(handler, create.Invoke(Nothing, {Nothing, handler, handler.GetMethod("Invoke")}))
  End Sub

  <Fact>
  Public Sub ValidateDelegateChecksTheParameters()
    Dim host As New TestHost()
    Dim handler = host.Resolve("System.EventHandler")
    Dim obj = host.Resolve("System.Object")
    Dim args = host.Resolve("System.EventArgs")
    Dim str = host.Resolve("System.String")

    ' EventHandler takes Object and EventArgs, so matching types and VTs pass; a String where
    ' EventArgs belongs must fail.
    Assert.True(handler.ValidateDelegate({Nothing, obj, args}, {0, obj.VT(), args.VT()}))
    Assert.False(handler.ValidateDelegate({Nothing, obj, str}, {0, obj.VT(), str.VT()}))
  End Sub

  <Fact>
  Public Sub ModuleCastGetsToTheComCall()
    Dim host As New TestHost()
    Using sd As New ScriptDelegate()
      ' The test expects PlatformNotSupportedException, which shows the cast got as far as the COM
      ' call.
      Assert.Throws(Of PlatformNotSupportedException)(
        Function() host.Factory.ModuleCast(sd.Ptr, host.Resolve("System.IComparable")))
      ' An interface that inherits IDisposable gets past the proxy's creation too.
      Assert.Throws(Of PlatformNotSupportedException)(
        Function() host.Factory.ModuleCast(sd.Ptr, host.Resolve("System.Collections.Generic.IEnumerator`1[System.Int32]")))
    End Using
  End Sub
End Class
