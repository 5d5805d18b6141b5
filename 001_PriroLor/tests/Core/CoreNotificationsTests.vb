Imports System.Threading
Imports PriroLor.Util.Notifications

Public Class CoreNotificationsTests
    Private ReadOnly name As String = "core-" & Guid.NewGuid().ToString()
    Private calls As Integer

    Public Sub New()
        Gate.Open()
    End Sub

    Private Function Listener(e As EventArgs) As Boolean
        Interlocked.Increment(calls)
        Return True
    End Function

    <Fact>
    Public Sub FiredEventReachesListenersAndOneReturningFalseIsDropped()
        Dim ev = CreateNotificationEvent(Of EventArgs)(name)
        Dim other As Integer
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf Listener))
        Assert.True(ev.AddListener(Function(e)
                                       other += 1
                                       Return False
                                   End Function))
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
        Dim listener As Func(Of EventArgs, Boolean) = Function(e)
                                                          threadId = Thread.CurrentThread.ManagedThreadId
                                                          Return False
                                                      End Function
        ev.AddListener(listener)
        Assert.True(FireNotificationEvent(name, EventArgs.Empty, True))
        ' Once the listener is gone it can be added again.
        Assert.True(SpinWait.SpinUntil(Function() ev.AddListener(listener), 5000))
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, threadId)
        RemoveNotificationEvent(name)
    End Sub

    <Fact>
    Public Sub ListenerAddedBeforeTheEventIsAttachedWhenItIsCreated()
        Assert.True(AddNotificationListener(Of EventArgs)(name, AddressOf Listener))
        Assert.False(AddNotificationListener(Of EventArgs)(name, AddressOf Listener))
        Assert.False(FireNotificationEvent(name, EventArgs.Empty))
        Assert.NotNull(CreateNotificationEvent(Of EventArgs)(name))
        Assert.True(FireNotificationEvent(name, EventArgs.Empty))
        Assert.Equal(1, calls)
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
        Assert.False(RemoveNotificationEvent(name, False))
        CreateNotificationEvent(Of EventArgs)(name)
        FireNotificationEvent(name, EventArgs.Empty)
        Assert.Equal(expectedCalls, calls)
        RemoveNotificationEvent(name)
    End Sub

    <Fact>
    Public Sub NamesAreUniqueAndTypedAndEmptyNamesAreRefused()
        Assert.NotNull(CreateNotificationEvent(Of EventArgs)(name))
        Assert.Null(CreateNotificationEvent(Of EventArgs)(name))
        Assert.NotNull(GetNotificationEvent(Of EventArgs)(name))
        Assert.Null(GetNotificationEvent(Of UnhandledExceptionEventArgs)(name))
        Assert.False(FireNotificationEvent(name, New UnhandledExceptionEventArgs(Nothing, False)))
        Assert.Null(CreateNotificationEvent(Of EventArgs)(""))
        Assert.False(AddNotificationListener(Of EventArgs)(Nothing, AddressOf Listener))
        RemoveNotificationEvent(name)
    End Sub
End Class
