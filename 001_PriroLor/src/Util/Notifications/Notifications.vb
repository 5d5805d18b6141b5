' Named, typed notification events with callback listeners. NotificationsManager keeps events by
' name and, separately, a record of listeners per name, so a listener added before its event
' exists is attached when CreateNotificationEvent makes that event. Each NotificationEvent keeps
' its own listeners keyed by ListenerKey and calls them on FireEvent, either in turn on the
' caller's thread or each on a new thread; a callback that returns False is removed from that
' event. Callers must use the same type argument T for a name throughout, since stored events are
' cast back to NotificationEvent(Of T) on every lookup.
Imports System.Threading
Namespace Util.Notifications

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class NotificationEvent(Of T As EventArgs)

        Private name As String
        ''' <summary>
        ''' Keys come from ListenerKey: the delegate's type, its method with the declaring class and
        ''' the target object, so only a callback to the same method of the same object counts as
        ''' already registered.
        ''' </summary>
        Private listeners As Dictionary(Of String, Func(Of T, Boolean))
        ''' <summary>
        ''' Guards the listeners for adding, removing and firing, including removals made from the
        ''' threads that AsyncEvent starts.
        ''' </summary>
        Private lock As New Object

        ''' <summary>
        ''' Runs one callback on its own thread. If the callback returns False, it unregisters the
        ''' callback through RemoveListener, which waits for the event's lock.
        ''' </summary>
        Private Class AsyncEvent
            Private nEvent As NotificationEvent(Of T)
            Private cb As Func(Of T, Boolean)
            Private param As T
            Private thread As Thread

            Public Sub New(ByVal notificationEvent As NotificationEvent(Of T), ByVal callback As Func(Of T, Boolean), ByVal e As T)
                Me.nEvent = notificationEvent
                Me.cb = callback
                Me.param = e

                ' A new Thread is a foreground thread by default, so the process keeps running
                ' until such callbacks return.
                Me.thread = New Thread(AddressOf Run)
            End Sub

            Public Sub Start()
                Me.thread.Start()
            End Sub

            Private Sub Run()
                If Not Me.cb(Me.param) Then
                    Me.nEvent.RemoveListener(Me.cb)
                End If
            End Sub
        End Class

        Public Sub New(ByVal name As String)
            Me.name = name
            Me.listeners = New Dictionary(Of String, Func(Of T, Boolean))
        End Sub

        ''' <summary>
        ''' Returns False for Nothing or when a callback with the same ListenerKey is already
        ''' registered, so adding one callback twice keeps a single entry.
        ''' </summary>
        Public Function AddListener(ByVal callback As Func(Of T, Boolean)) As Boolean
            If callback Is Nothing Then Return False
            SyncLock Me.lock
                If Me.listeners.ContainsKey(ListenerKey(callback)) Then Return False
                Me.listeners.Add(ListenerKey(callback), callback)
                Return True
            End SyncLock
        End Function

        Public Function RemoveListener(ByVal callback As Func(Of T, Boolean)) As Boolean
            If callback Is Nothing Then Return False
            SyncLock Me.lock
                Return Me.listeners.Remove(ListenerKey(callback))
            End SyncLock
        End Function

        Public Function FireEvent(ByVal e As T, Optional ByVal asynch As Boolean = False) As Boolean
            SyncLock Me.lock
                ' ToList takes a snapshot so entries can be removed inside the loop. Synchronous
                ' callbacks run while the lock is held, so other threads adding, removing or
                ' firing on this event wait for them; asynchronous ones only start here.
                For Each c In listeners.Values.ToList
                    If Not asynch Then
                        If Not c(e) Then
                            Me.listeners.Remove(ListenerKey(c))
                        End If
                    Else
                        Dim a As New AsyncEvent(Me, c, e)
                        a.Start()
                    End If
                Next
            End SyncLock
            ' The result is True whether or not any listener ran.
            Return True
        End Function

    End Class

End Namespace

Namespace Util.Notifications

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Module NotificationsManager
        ''' <summary>
        ''' Values are NotificationEvent(Of T) for varying T, hence the Object type.
        ''' </summary>
        Private events As Dictionary(Of String, Object)
        ''' <summary>
        ''' Per event name, the listeners keyed by ListenerKey; this record is kept even while no
        ''' event of that name exists.
        ''' </summary>
        Private listeners As Dictionary(Of String, Dictionary(Of String, Object))
        Private lock As Object
        ''' <summary>
        ''' A number per listener target, held weakly, so ListenerKey tells apart the objects.
        ''' </summary>
        Private listenerTargets As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Object, Object)
        Private lastListenerTarget As Long

        Friend Function ListenerKey(ByVal callback As [Delegate]) As String
            ' Callbacks without a target, such as shared methods, use 0. Each target object gets
            ' the next number, counting from 1, the first time it is seen; for example, the same
            ' method on two objects yields 1 and 2 and therefore two keys. The weak table does not
            ' keep targets alive.
            Dim target As Object = If(callback.Target Is Nothing, 0L, listenerTargets.GetValue(callback.Target, Function(o) Interlocked.Increment(lastListenerTarget)))
            ' The delegate type, the declaring type, the method signature and the target number
            ' are concatenated and passed through GetSha1Base64String to form the key.
            Return New Security.AesShaEncrypter().GetSha1Base64String(callback.ToString() & callback.Method.DeclaringType?.AssemblyQualifiedName & callback.Method.ToString() & target.ToString())
        End Function

        Sub New()
            events = New Dictionary(Of String, Object)
            listeners = New Dictionary(Of String, Dictionary(Of String, Object))
            lock = New Object
        End Sub

        ''' <summary>
        ''' Create a new notifications event
        ''' </summary>
        ''' <param name="eventName">The name undar wich will be created the notification manager.</param>
        ''' <returns>The NotificationEvent created or Nothing, if the eventName is already in use.</returns>
        Public Function CreateNotificationEvent(Of T As EventArgs)(ByVal eventName As String) As NotificationEvent(Of T)
            If eventName Is Nothing OrElse eventName.Length = 0 Then Return Nothing

            SyncLock lock
                If events.ContainsKey(eventName) Then Return Nothing
                Dim n As New NotificationEvent(Of T)(eventName)
                events.Add(eventName, n)

                ' Listeners recorded for this name before the event existed are attached now.
                If listeners.ContainsKey(eventName) Then
                    For Each l In listeners(eventName).Values.ToList
                        Try
                            ' Assigning from Object performs a cast, so a callback recorded with
                            ' another type argument throws here. The empty Catch skips it, and it
                            ' stays in the record.
                            Dim c As Func(Of T, Boolean) = l
                            If c IsNot Nothing Then
                                ' Nothing was excluded above, so AddListener can refuse here only
                                ' a duplicate key; that record entry is then dropped.
                                If Not n.AddListener(c) Then
                                    'there is already
                                    listeners(eventName).Remove(ListenerKey(c))

                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If

                Return n
            End SyncLock
        End Function

        ''' <summary>
        ''' Remove a notifications event from manager
        ''' </summary>
        ''' <param name="eventName">The eventName to be removed.</param>
        ''' <returns>True if the event was removed, False if the eventName is not in use.</returns>
        Public Function RemoveNotificationEvent(ByVal eventName As String, Optional removeListeners As Boolean = True) As Boolean
            If eventName Is Nothing OrElse eventName.Length = 0 Then Return False
            SyncLock lock
                Dim status As Boolean = events.Remove(eventName)
                ' With removeListeners False the record stays, so a later CreateNotificationEvent
                ' for this name reattaches those listeners. The result reflects only whether the
                ' event existed.
                If removeListeners Then listeners.Remove(eventName)
                Return status
            End SyncLock
        End Function

        ''' <summary>
        ''' Obtain the NotificationEvent if the eventName is in use.
        ''' </summary>
        ''' <param name="eventName">The name of the notificationEvent to obtain.</param>
        ''' <returns>The NotificationEvent with Name = eventName or Nothing</returns>
        Public Function GetNotificationEvent(Of T As EventArgs)(ByVal eventName As String) As NotificationEvent(Of T)
            If eventName Is Nothing OrElse eventName.Length = 0 Then Return Nothing
            SyncLock lock
                If events.ContainsKey(eventName) Then
                    Try
                        ' A name created with a different T fails the cast and gives Nothing, as
                        ' if the event were absent.
                        Return CType(events(eventName), NotificationEvent(Of T))
                    Catch
                        Return Nothing
                    End Try
                Else
                    Return Nothing
                End If
            End SyncLock
        End Function

        Public Function AddNotificationListener(Of T As EventArgs)(ByVal eventName As String, ByVal callback As Func(Of T, Boolean)) As Boolean
            If eventName Is Nothing OrElse eventName.Length = 0 OrElse callback Is Nothing Then Return False
            SyncLock lock
                ' The listener is recorded even when no event exists yet, and True is returned, so
                ' it attaches when the event is created.
                If Not listeners.ContainsKey(eventName) Then listeners.Add(eventName, New Dictionary(Of String, Object))
                If Not listeners(eventName).ContainsKey(ListenerKey(callback)) Then
                    listeners(eventName).Add(ListenerKey(callback), callback)
                    If events.ContainsKey(eventName) Then
                        Try
                            ' If the event exists under another T, the cast fails and False is
                            ' returned, although the record entry stays.
                            Return CType(events(eventName), NotificationEvent(Of T)).AddListener(callback)
                        Catch
                            Return False
                        End Try
                    End If
                    Return True
                Else
                    ' The record outlives a listener that returned False, so the live event is
                    ' asked again; it refuses a listener it still holds.
                    Return events.ContainsKey(eventName) AndAlso If(TryCast(events(eventName), NotificationEvent(Of T))?.AddListener(callback), False)
                End If
            End SyncLock
        End Function

        Public Function RemoveNotificationListener(Of T As EventArgs)(ByVal eventName As String, ByVal callback As Func(Of T, Boolean)) As Boolean
            If eventName Is Nothing OrElse eventName.Length = 0 OrElse callback Is Nothing Then Return False
            SyncLock lock
                If Not listeners.ContainsKey(eventName) Then Return False
                ' Removal from the record comes first; the live event is updated only if the
                ' record held the key.
                If listeners(eventName).Remove(ListenerKey(callback)) Then
                    If events.ContainsKey(eventName) Then
                        Try
                            Return CType(events(eventName), NotificationEvent(Of T)).RemoveListener(callback)
                        Catch
                            Return False
                        End Try
                    End If
                    Return True
                Else
                    Return False
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Fire the NotificationEvent
        ''' </summary>
        ''' <param name="e">The argument passed.</param>
        ''' <returns>True if the eventName is registered and the manager has been fired, False otherwise.</returns>
        Public Function FireNotificationEvent(Of T As EventArgs)(ByVal eventName As String, ByVal e As T, Optional ByVal asynch As Boolean = False) As Boolean
            If eventName Is Nothing OrElse eventName.Length = 0 Then Return False
            Dim nEvent As NotificationEvent(Of T) = Nothing
            ' The lock covers only the lookup and firing happens outside it, so callbacks can call
            ' the manager without waiting on this lock.
            SyncLock lock
                If events.ContainsKey(eventName) Then
                    Try
                        nEvent = CType(events(eventName), NotificationEvent(Of T))
                    Catch
                        Return False
                    End Try
                Else
                    Return False
                End If
            End SyncLock

            If nEvent IsNot Nothing Then
                Return nEvent.FireEvent(e, asynch)
            Else
                Return False
            End If
        End Function

    End Module
End Namespace
