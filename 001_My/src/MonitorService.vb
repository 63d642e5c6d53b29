Imports System.Threading

Partial Friend NotInheritable Class MonitorService

    ''' <summary>
    ''' This loop runs until the token is cancelled or a stop-on-failure target goes critical.
    ''' </summary>
    Private Async Function RunLoopAsync() As Task
        If AppConfig.IsShuttingDown OrElse Me.Status = ProbeStatus.Disabled Then Return
        Dim Token As CancellationToken = Me.Cancellation.Token
        Do While True
            ' A zero or negative wait starts the round immediately.
            Dim tsWait As TimeSpan = Me.NextRunUtc.Subtract(DateTime.UtcNow)
            If tsWait > TimeSpan.Zero Then
                Await PendingStateContainer.DelayAsync(tsWait)
                If Token.IsCancellationRequested Then Return
            End If
            ' The next run is timed from the round's start. With a 60 s interval and a 10 s round,
            ' the next round begins 50 s after this one ends.
            Dim Started As DateTime = DateTime.UtcNow
            Me.Status = ProbeStatus.Running
            SessionRegistry.BroadcastStateChange(Me)
            If Me.Definition.IsSingleTarget() Then
                Await Me.ProbeSingleAsync(Token)
            Else
                Await Me.ProbeAllAsync(Token)
            End If
            If Token.IsCancellationRequested Then Return
            Await Me.EvaluateAsync(Token)
            If Token.IsCancellationRequested Then Return
            Dim Healthy As Boolean
            If Me.Definition.IsSingleTarget() Then
                ' One target counts as healthy only when Normal. With several targets, only a
                ' Critical one makes the round unhealthy.
                Healthy = Me.Items(0)._state = ItemState.AlertLevel.Normal
            Else
                Healthy = True
                For Each Item As ItemState In Me.Items
                    If Item._state = ItemState.AlertLevel.Critical Then
                        Healthy = False
                        Exit For
                    End If
                Next
            End If
            Me.NextRunUtc = Started.AddSeconds(If(Healthy, Me.Definition.PollingIVGood, Me.Definition.PollingIVBad))
            Me.Status = ProbeStatus.Idle
            For Each Item As ItemState In Me.Items
                ' The first critical target with StopOnFailure stops monitoring and returns
                ' without a final broadcast.
                If Item._state = ItemState.AlertLevel.Critical AndAlso Item._source.PauseOnFail Then
                    TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776916258) & Item._source.DisplayNameAndOrIP & StringResolver.ResolveString(1776916233), Me.Definition.Name)
                    Me.StopMonitoring()
                    Return
                End If
            Next
            SessionRegistry.BroadcastStateChange(Me)
        Loop
    End Function

    ''' <summary>
    ''' Returns Nothing if cancelled before or after the check, so callers must allow for that. An
    ''' attempt above 0 is added to the log line.
    ''' </summary>
    Private Async Function ProbeAsync(ByVal Item As ItemState, ByVal Attempt As Integer, ByVal Token As CancellationToken) As Task(Of CheckOutcome)
        If Token.IsCancellationRequested Then Return Nothing
        TraceLog.Write(TraceLog.LogLevel.Information, Me.GetCheck().DisplayName() & StringResolver.ResolveString(1776934241) & Item._source.DisplayNameAndOrIP & If(Attempt > 0, StringResolver.ResolveString(1776916347) & CStr(Attempt) & StringResolver.ResolveString(1776933550), String.Empty), Me.Definition.Name)
        Dim Outcome As CheckOutcome = Await Me.GetCheck().ExecuteAsync(Item._source.PollIP, Token)
        If Token.IsCancellationRequested Then Return Nothing
        If Outcome.Successful Then
            TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776916310) & Item._source.DisplayNameAndOrIP & If(String.IsNullOrEmpty(Outcome.Info), String.Empty, StringResolver.ResolveString(1776914611) & Outcome.Info), Me.Definition.Name)
        Else
            TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776914607) & Item._source.DisplayNameAndOrIP & StringResolver.ResolveString(1776933526) & Outcome.Message, Me.Definition.Name)
        End If
        Return Outcome
    End Function
End Class
