''' <summary>
''' Runs posted callbacks one at a time. The first post when no run is active executes on the
''' posting thread, and posts arriving during that run are queued and executed by the same loop.
''' While draining, the context installs itself as current, so awaits inside callbacks post back
''' here.
''' </summary>
Friend NotInheritable Class SingleThreadSyncContext
    Inherits System.Threading.SynchronizationContext

    Private _isRunning As Boolean = False
    Private _isShutDown As Boolean = False
    Private ReadOnly _queue As New Queue(Of QueuedCallback)()

    Public Sub New()
    End Sub

    Public Overrides Sub Post(ByVal callback As System.Threading.SendOrPostCallback, ByVal state As Object)
        Dim item As New QueuedCallback With {._callback = callback, ._state = state}
        SyncLock Me
            ' After Shutdown, new posts are discarded, and a running loop stops after its current
            ' callback, leaving queued ones unrun.
            If _isShutDown Then Exit Sub
            If _isRunning Then
                _queue.Enqueue(item)
                Exit Sub
            End If
            _isRunning = True
        End SyncLock

        ' The previous context is saved so it can be restored when the run ends.
        Dim previousContext = System.Threading.SynchronizationContext.Current
        System.Threading.SynchronizationContext.SetSynchronizationContext(Me)
        While True
            Try
                item._callback(item._state)
            Catch
                ' A callback that throws ends this run as an empty queue does, so later posts run.
                SyncLock Me
                    System.Threading.SynchronizationContext.SetSynchronizationContext(previousContext)
                    _isRunning = False
                End SyncLock
                Throw
            End Try

            SyncLock Me
                If _isShutDown OrElse _queue.Count = 0 Then
                    System.Threading.SynchronizationContext.SetSynchronizationContext(previousContext)
                    _isRunning = False
                    Exit While
                End If
                item = _queue.Dequeue()
            End SyncLock
        End While
    End Sub

    Public Sub Shutdown()
        _isShutDown = True
    End Sub

    ''' <summary>
    ''' Returns the same instance, so copies share one queue and one set of flags.
    ''' </summary>
    Public Overrides Function CreateCopy() As System.Threading.SynchronizationContext
        Return Me
    End Function

    Public NotInheritable Class QueuedCallback
        Friend _callback As System.Threading.SendOrPostCallback
        Friend _state As Object
    End Class
End Class
