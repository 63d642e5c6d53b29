Imports System.Threading

Friend NotInheritable Class PendingStateContainer
    Public Shared Function DelayAsync(ByVal wait As TimeSpan) As Task
        Return Task.Delay(wait)
    End Function

    ''' <summary>
    ''' A repeating timer. The callback runs every interval on the synchronization context that
    ''' was current when Start was called. Start while running begins the interval again; Stop
    ''' ends it.
    ''' </summary>
    Friend NotInheritable Class PendingStateHelper
        Private ReadOnly _interval As TimeSpan
        Private ReadOnly _callback As Action
        Private _generation As Integer

        Public Sub New(ByVal interval As TimeSpan, ByVal callback As Action)
            _interval = interval
            _callback = callback
        End Sub

        Public Sub Start()
            Dim generation As Integer = Interlocked.Increment(_generation)
            Dim ignored As Task = RunAsync(generation)
        End Sub

        Public Sub [Stop]()
            Interlocked.Increment(_generation)
        End Sub

        Private Async Function RunAsync(ByVal generation As Integer) As Task
            Do
                Await Task.Delay(_interval)
                If generation <> Volatile.Read(_generation) Then Return
                Try
                    _callback()
                Catch ex As Exception
                    TraceLog.Write(TraceLog.LogLevel.Warning, ex.Message, Nothing)
                End Try
            Loop
        End Function
    End Class
End Class
