Imports System.IO
Imports System.Net.Sockets

Public Class HistoryTests

    <Fact>
    Public Sub FailingHistoryWriteDoesNotStopPollRound()
        AppConfig.DataFolder = Path.Combine(Path.GetTempPath(), "g-history-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(AppConfig.DataFolder)
        ' The history cannot open here (its connection string and file name are hidden strings).
        Dim opening As Exception = Record.Exception(Sub() SqlCeCacheWriter.InitializeDatabase())
        Assert.NotNull(opening)

        Dim listener As New TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim definition As New SfoConfig.ServerSet With {.ID = Guid.NewGuid(), .Name = "history", .PollingMethod = SfoConfig.PollingMethod.TCP,
            .PollingConfig = New PollerTcpConfig With {.Port = CType(listener.LocalEndpoint, System.Net.IPEndPoint).Port}, .PollingIVGood = 3600, .PollingIVBad = 3600}
        Dim address As IpAddress = IpAddress.Parse("127.0.0.1")
        definition.Servers.Add(New SfoConfig.Server With {.PublicIP = address, .PollIP = address})
        Dim monitor As New MonitorService(definition)
        Try
            ' Started off the test's synchronization context, so that the runner does not wait for the loop.
            Task.Run(Sub() monitor.Start()).Wait()
            Dim deadline As Date = Date.UtcNow.AddSeconds(15)
            Do While (monitor.LastResult = ProbeResult.Unknown OrElse monitor.Status <> ProbeStatus.Idle) AndAlso Date.UtcNow < deadline
                Threading.Thread.Sleep(50)
            Loop
        Finally
            monitor.Stop()
            listener.Stop()
        End Try

        ' The round ran to its end and the failed write was logged with what it asked for.
        Assert.Equal(ProbeResult.Success, monitor.LastResult)
        Assert.Equal(ItemState.AlertLevel.Normal, monitor.Items(0)._state)
        Assert.Contains(TraceLog._entries, Function(e) e.Text.Contains("History write failed") AndAlso e.Text.Contains(definition.ID.ToString()))
    End Sub

End Class
