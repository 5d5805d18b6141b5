Imports System.Threading
Imports PriroLor.Util.SelnoviaThreading

Public Class CoreSelnoviaThreadingTests
    ''' <summary>
    ''' Each test runs on a new instance, so the gate is opened before every one.
    ''' </summary>
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub StartNewRaisesThreadStartedOnANewThreadWithTheValue()
        Dim th As New SelnoviaThread()
        Dim got As Object = Nothing, onThread As Integer = -1
        Using done As New ManualResetEventSlim()
            ' The handler keeps the value and the id of the thread it runs on, then signals the
            ' test thread.
            AddHandler th.ThreadStarted, Sub(v)
                                             got = v
                                             onThread = Thread.CurrentThread.ManagedThreadId
                                             done.Set()
                                         End Sub
            Assert.True(th.StartNew("payload"))
            ' The wait is bounded at 5 s, so a missing event fails the test rather than hanging
            ' it.
            Assert.True(done.Wait(5000))
        End Using
        Assert.Equal("payload", got)
        ' A thread id other than the test's own shows that the event was raised on another thread.
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, onThread)
    End Sub

    <Fact>
    Public Sub SafeSleepSleepsOrReportsABadDuration()
        Dim th As New SelnoviaThread()
        Assert.True(th.SafeSleep(1))
        ' A negative duration returns False instead of sleeping.
        Assert.False(th.SafeSleep(-5))
    End Sub

    <Fact>
    Public Sub SyncKeepsConcurrentUpdatesUnderItsLock()
        Dim s As New Sync(Of Integer)(0)
        ' Four threads each add 1 five thousand times, reading Item and writing ItemSync inside
        ' SyncLock s.Lock; the total reaches 4 × 5000 = 20000 only if no update is lost.
        Dim workers = Enumerable.Range(0, 4).Select(Function(i) New Thread(Sub()
                                                                               For n = 1 To 5000
                                                                                   SyncLock s.Lock
                                                                                       s.ItemSync = s.Item + 1
                                                                                   End SyncLock
                                                                               Next
                                                                           End Sub)).ToList()
        workers.ForEach(Sub(w) w.Start())
        workers.ForEach(Sub(w) w.Join())
        Assert.Equal(20000, s.ItemSync)
    End Sub

    <Fact>
    Public Sub SyncEqualityComparesItemsAndNothingIsNeverEqual()
        Assert.True(New Sync(Of String)("a") = New Sync(Of String)("a"))
        Assert.True(New Sync(Of String)("a") <> New Sync(Of String)("b"))
        ' Two empty Syncs are not equal and <> is True for them, so Nothing never equals Nothing
        ' here.
        Assert.False(New Sync(Of String)() = New Sync(Of String)())
        Assert.True(New Sync(Of String)() <> New Sync(Of String)())
        ' A Sync compared with Nothing is not equal.
        Assert.False(New Sync(Of String)("a") = Nothing)
    End Sub
End Class
