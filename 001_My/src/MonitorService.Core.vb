Imports System.Threading

Partial Friend NotInheritable Class MonitorService
    Friend Definition As SfoConfig.ServerSet
    Friend Status As ProbeStatus = ProbeStatus.Idle
    Friend LastResult As ProbeResult = ProbeResult.Unknown
    Friend Items As New List(Of ItemState)
    Friend NextRunUtc As Date
    Friend Cancellation As CancellationTokenSource

    Friend Sub New(ByVal definition As SfoConfig.ServerSet)
        Me.Definition = definition
        For Each server As SfoConfig.Server In definition.Servers
            Me.Items.Add(New ItemState(server))
        Next
    End Sub

    Friend Sub Start()
        If Me.Status = ProbeStatus.Disabled Then
            SqlCeCacheWriter.TryWrite(Sub() SqlCeCacheWriter.InsertPauseEvent(Me.Definition.ID, True), Me.Definition.Name)
        End If
        Me.Status = ProbeStatus.Idle
        Me.Restart()
    End Sub

    Friend Sub [Stop]()
        If Me.Cancellation IsNot Nothing Then Me.Cancellation.Cancel()
        Me.Status = ProbeStatus.Disabled
    End Sub

    ''' <summary>
    ''' Stops the set and records the pause in the history.
    ''' </summary>
    Friend Sub StopMonitoring()
        Me.Stop()
        SqlCeCacheWriter.TryWrite(Sub() SqlCeCacheWriter.InsertPauseEvent(Me.Definition.ID, False), Me.Definition.Name)
    End Sub

    ''' <summary>
    ''' Starts the loop afresh so that its next round begins now.
    ''' </summary>
    Friend Sub CheckNow()
        Me.Restart()
    End Sub

    Private Sub Restart()
        If Me.Cancellation IsNot Nothing Then Me.Cancellation.Cancel()
        Me.Cancellation = New CancellationTokenSource()
        Me.NextRunUtc = DateTime.UtcNow
        Dim running As Task = Me.RunLoggedAsync()
    End Sub

    Private Async Function RunLoggedAsync() As Task
        Try
            Await Me.RunLoopAsync()
        Catch ex As Exception
            TraceLog.Write(TraceLog.LogLevel.Error, "Monitoring stopped: " & ex.Message, Me.Definition.Name)
            Me.Status = ProbeStatus.Idle
        End Try
    End Function

    Friend Function GetCheck() As CheckBase
        Select Case Me.Definition.PollingMethod
            Case SfoConfig.PollingMethod.PING
                Return New PingCheck()
            Case SfoConfig.PollingMethod.TCP
                Return New TcpCheck(CType(Me.Definition.PollingConfig, PollerTcpConfig))
            Case SfoConfig.PollingMethod.HTTP
                Return New HttpCheck(CType(Me.Definition.PollingConfig, PollerHttpConfig))
            Case SfoConfig.PollingMethod.DNS
                Return New DnsCheck(CType(Me.Definition.PollingConfig, PollerDnsConfig))
            Case SfoConfig.PollingMethod.CmdLine
                Return New ProbeRequestSender With {.Config = CType(Me.Definition.PollingConfig, PluginCmdLineConfig)}
        End Select
        Throw New InvalidOperationException("Unknown polling method " & CStr(CInt(Me.Definition.PollingMethod)))
    End Function

    Private Async Function ProbeSingleAsync(ByVal token As CancellationToken) As Task
        If Not Me.Items(0)._source.Disabled Then Await Me.PollItemAsync(Me.Items(0), token)
        Me.SetLastResult()
    End Function

    Private Async Function ProbeAllAsync(ByVal token As CancellationToken) As Task
        Dim throttle As New SemaphoreSlim(Math.Max(1, AppConfig.AppConfig.MaxCCPollers))
        Dim polls As New List(Of Task)
        For Each item As ItemState In Me.Items
            If item._source.Disabled Then Continue For
            polls.Add(Me.PollThrottledAsync(item, throttle, token))
        Next
        Await Task.WhenAll(polls)
        Me.SetLastResult()
    End Function

    Private Async Function PollThrottledAsync(ByVal item As ItemState, ByVal throttle As SemaphoreSlim, ByVal token As CancellationToken) As Task
        Await throttle.WaitAsync()
        Try
            Await Me.PollItemAsync(item, token)
        Finally
            throttle.Release()
        End Try
    End Function

    ''' <summary>
    ''' Polls one server, retrying while it fails, and sets its state from the last outcome.
    ''' A cancelled poll leaves the state as it was.
    ''' </summary>
    Private Async Function PollItemAsync(ByVal item As ItemState, ByVal token As CancellationToken) As Task
        Dim onlyChanges As Boolean = AppConfig.AppConfig.HistoryOnlyChanges
        Dim attempt As Integer = 0
        Dim outcome As CheckOutcome = Await Me.ProbeAsync(item, attempt, token)
        If token.IsCancellationRequested Then Return
        If Not onlyChanges Then Me.WriteHistory(item, outcome)
        Do While Not outcome.Successful AndAlso attempt < Me.Definition.PollingRetries
            Await PendingStateContainer.DelayAsync(TimeSpan.FromSeconds(Me.Definition.PollingIVRetry))
            If token.IsCancellationRequested Then Return
            attempt += 1
            outcome = Await Me.ProbeAsync(item, attempt, token)
            If token.IsCancellationRequested Then Return
            If Not onlyChanges Then Me.WriteHistory(item, outcome)
        Loop
        Dim state As ItemState.AlertLevel = If(outcome.Successful, ItemState.AlertLevel.Normal, ItemState.AlertLevel.Critical)
        If onlyChanges AndAlso state <> item._state Then Me.WriteHistory(item, outcome)
        item._state = state
        item._outcome = outcome
    End Function

    Private Sub WriteHistory(ByVal item As ItemState, ByVal outcome As CheckOutcome)
        SqlCeCacheWriter.TryWrite(Sub() SqlCeCacheWriter.InsertRequestLog(Me.Definition.ID, item._source.PollIP.ToIPAddress(), outcome), Me.Definition.Name)
    End Sub

    Private Sub SetLastResult()
        Me.LastResult = ProbeResult.Success
        For Each item As ItemState In Me.Items
            If Not item._source.Disabled AndAlso Not item.IsResponding() Then
                Me.LastResult = ProbeResult.Failure
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Raises an event for each server that went down or came back since the last round, then
    ''' updates the DNS servers.
    ''' </summary>
    Friend Async Function EvaluateAsync(ByVal token As CancellationToken) As Task
        For Each item As ItemState In Me.Items
            If item._state = item._reported Then Continue For
            If item._state = ItemState.AlertLevel.Critical Then
                Me.NotifyEvent(Me.MakeEvent(item, EventSeverity.Information, "Server down: " & item._outcome.Message))
            ElseIf item._state = ItemState.AlertLevel.Normal AndAlso item._reported = ItemState.AlertLevel.Critical Then
                Me.NotifyEvent(Me.MakeEvent(item, EventSeverity.Warning, "Server up" & If(String.IsNullOrEmpty(item._outcome.Info), String.Empty, ": " & item._outcome.Info)))
            End If
            item._reported = item._state
        Next
        Await Me.UpdateDnsAsync(False, token)
    End Function

    Private Function MakeEvent(ByVal item As ItemState, ByVal severity As EventSeverity, ByVal message As String) As LogEvent
        Return New LogEvent With {.Severity = severity, .Message = message, .ServerSetName = Me.Definition.Name, .ServerSetId = Me.Definition.ID,
            .ServerAddress = item._source.PublicIP, .ServerName = item._source.DisplayName}
    End Function

    Friend Function GetStatus(ByVal full As Boolean) As JhsObject
        Dim status As New JhsObject()
        status.Add("id", Me.Definition.ID.ToString())
        status.Add("name", Me.Definition.Name)
        status.Add("status", Me.Status.ToString())
        status.Add("result", Me.LastResult.ToString())
        status.Add("next", Me.NextRunUtc)
        Dim servers As New JhsArray()
        For Each item As ItemState In Me.Items
            Dim server As New JhsObject()
            server.Add("ip", item._source.PublicIP.ToString())
            server.Add("pollIp", item._source.PollIP.ToString())
            server.Add("name", item._source.DisplayNameAndOrIP)
            server.Add("disabled", item._source.Disabled)
            server.Add("state", item._state.ToString())
            server.Add("info", item._outcome.Info)
            server.Add("message", item._outcome.Message)
            servers.Elements.Add(server)
        Next
        status.Add("servers", servers)
        status.Add("dns", Me.GetDnsStatus())
        If full Then status.Add("definition", Me.Definition.Serialize())
        Return status
    End Function
End Class
