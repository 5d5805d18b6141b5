Imports System.Threading
Imports PriroLor.Util.Notifications

Public Class CoreNotificationsTests
    ''' <summary>
    ''' Events are kept by name in a shared registry, and Create refuses a name already in use, so
    ''' each test instance takes a fresh GUID name.
    ''' </summary>
    Private ReadOnly name As String = "core-" & Guid.NewGuid().ToString()
    ''' <summary>
    ''' Counts Listener calls; Interlocked keeps the count correct when listeners run on other
    ''' threads.
    ''' </summary>
    Private calls As Integer

    Public Sub New()
        Gate.Open()
    End Sub

    ''' <summary>
    ''' Returning True keeps the listener registered for later fires.
    ''' </summary>
    Private Function Listener(e As EventArgs) As Boolean
        Interlocked.Increment(calls)
        Return True
    End Function

    Private Class Counter
        Public Calls As Integer
        ''' <summary>
        ''' Setting Keep to False makes OnEvent ask to be dropped after its call.
        ''' </summary>
        Public Keep As Boolean = True
        Public Function OnEvent(e As EventArgs) As Boolean
            Calls += 1
            Return Keep
        End Function
    End Class

    <Fact>
    Public Sub TheSameMethodOfTwoObjectsMakesTwoListeners()
        ' The returned event object and the name-based functions act on the same registration.
        Dim ev = CreateNotificationEvent(Of EventArgs)(name)
        Dim a As New Counter(), b As New Counter()
        ' A listener is matched by method and target object: a.OnEvent and b.OnEvent are two
        ' listeners, while adding a.OnEvent again is refused.
        Assert.True(ev.AddListener(AddressOf a.OnEvent))
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf b.OnEvent))
        Assert.False(ev.AddListener(AddressOf a.OnEvent))
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal({1, 1}, {a.Calls, b.Calls})
        ' Removal uses the same match, so b stays and is the only one to receive the next fire.
        Assert.True(ev.RemoveListener(AddressOf a.OnEvent))
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal({1, 2}, {a.Calls, b.Calls})
        RemoveNotificationEvent(name)
    End Sub

    <Fact>
    Public Sub AListenerThatLeftJoinsAgainThroughTheManager()
        CreateNotificationEvent(Of EventArgs)(name)
        Dim c As New Counter() With {.Keep = False}
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf c.OnEvent))
        ' The first fire drops c because it returned False, so the second fire does not reach it.
        FireNotificationEvent(name, EventArgs.Empty)
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal(1, c.Calls)
        ' Once dropped, c can be added again, and a second add is again refused as a duplicate.
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf c.OnEvent))
        Assert.False(AddNotificationListener(Of EventArgs)(name, AddressOf c.OnEvent))
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal(2, c.Calls)
        RemoveNotificationEvent(name)
    End Sub

    <Fact>
    Public Sub FiredEventReachesListenersAndOneReturningFalseIsDropped()
        Dim ev = CreateNotificationEvent(Of EventArgs)(name)
        Dim other As Integer
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf Listener))
        Assert.True(ev.AddListener(Function(e)
                                       other += 1
                                       Return False
                                   End Function))
        ' Fire returns True because the event exists; the lambda that returns False is called on
        ' the first fire only, so other ends at 1 while Listener counts 2.
        Assert.True(FireNotificationEvent(name, EventArgs.Empty))
        Assert.True(FireNotificationEvent(name, EventArgs.Empty))
        Assert.Equal(2, calls)
        Assert.Equal(1, other)
        Assert.True(RemoveNotificationEvent(name))
    End Sub

    <Fact>
    Public Sub AsyncFireRunsListenersOnOtherThreadsAndDropsThoseReturningFalse()
        Dim ev = CreateNotificationEvent(Of EventArgs)(name)
        Dim threadId As Integer = -1
        ' The delegate is kept in a variable so that the very same delegate can be added again
        ' once it has been dropped.
        Dim listener As Func(Of EventArgs, Boolean) = Function(e)
                                                          threadId = Thread.CurrentThread.ManagedThreadId
                                                          Return False
                                                      End Function
        ev.AddListener(listener)
        ' With True the listener runs on another thread, as the thread id check below shows.
        Assert.True(FireNotificationEvent(name, EventArgs.Empty, True))
        ' Once the listener is gone it can be added again.
        Assert.True(SpinWait.SpinUntil(Function() ev.AddListener(listener), 5000))
        ' threadId is set before the listener returns False, so once re-adding succeeds it holds
        ' the listener's thread.
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, threadId)
        RemoveNotificationEvent(name)
    End Sub

    <Fact>
    Public Sub ListenerAddedBeforeTheEventIsAttachedWhenItIsCreated()
        ' Before the event exists the listener is held by name: the add succeeds, a duplicate is
        ' refused, and a fire returns False.
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf Listener))
        Assert.False(AddNotificationListener(Of EventArgs)(name, AddressOf Listener))
        Assert.False(FireNotificationEvent(name, EventArgs.Empty))
        ' Creating the event attaches the held listener, so the next fire reaches it.
        Assert.NotNull(CreateNotificationEvent(Of EventArgs)(name))
        Assert.True(FireNotificationEvent(name, EventArgs.Empty))
        Assert.Equal(1, calls)
        ' After removal by name, fires no longer reach the listener.
        Assert.True(RemoveNotificationListener(Of EventArgs)(name, AddressOf Listener))
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal(1, calls)
        RemoveNotificationEvent(name)
    End Sub

    <Theory>
    <InlineData(True, 0)>
    <InlineData(False, 1)>
    Public Sub RemovedEventKeepsItsListenersOnlyWhenAsked(removeListeners As Boolean, expectedCalls As Integer)
        CreateNotificationEvent(Of EventArgs)(name)
        AddNotificationListener(Of EventArgs)(name, AddressOf Listener)
        Assert.True(RemoveNotificationEvent(name, removeListeners))
        ' Removing an event that is already gone returns False.
        Assert.False(RemoveNotificationEvent(name, False))
        CreateNotificationEvent(Of EventArgs)(name)
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal(expectedCalls, calls)
        RemoveNotificationEvent(name)
    End Sub

    <Fact>
    Public Sub NamesAreUniqueAndTypedAndEmptyNamesAreRefused()
        Assert.NotNull(CreateNotificationEvent(Of EventArgs)(name))
        ' A second Create with the same name returns Nothing.
        Assert.Null(CreateNotificationEvent(Of EventArgs)(name))
        Assert.NotNull(GetNotificationEvent(Of EventArgs)(name))
        ' Get with another argument type finds nothing, and a fire with that type returns False.
        Assert.Null(GetNotificationEvent(Of UnhandledExceptionEventArgs)(name))
        Assert.False(FireNotificationEvent(name, New UnhandledExceptionEventArgs(Nothing, False)))
        ' Empty and Nothing names are refused, by Create and by AddNotificationListener.
        Assert.Null(CreateNotificationEvent(Of EventArgs)(""))
        Assert.False(AddNotificationListener(Of EventArgs)(Nothing, AddressOf Listener))
        RemoveNotificationEvent(name)
    End Sub
End Class
