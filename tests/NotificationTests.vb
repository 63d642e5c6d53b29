Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class NotificationTests

    Private Shared Function NewEvent(ByVal severity As EventSeverity) As LogEvent
        Return New LogEvent With {.Severity = severity, .Message = "server down", .ServerSetName = "set one", .ServerName = "web1"}
    End Function

    Private Shared Function Handler(ByVal method As SfoConfig.NotifyMethod, ByVal config As IConfig) As SfoConfig.NotifyHandler
        Return New SfoConfig.NotifyHandler With {.Method = method, .MethodConfig = config, .EvServerDown = True}
    End Function

    ' An SMTP receiver for one message: greets, accepts every command, collects the data until ".".
    Private Shared Async Function ReceiveMailAsync(ByVal listener As TcpListener) As Task(Of String)
        Using client = Await listener.AcceptTcpClientAsync(), stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim data As New StringBuilder
            Await writer.WriteLineAsync("220 test")
            Do
                Dim line = Await reader.ReadLineAsync()
                If line Is Nothing OrElse line.StartsWith("QUIT") Then Exit Do
                If line.StartsWith("DATA") Then
                    Await writer.WriteLineAsync("354 go on")
                    Do
                        line = Await reader.ReadLineAsync()
                        If line Is Nothing OrElse line = "." Then Exit Do
                        data.AppendLine(line)
                    Loop
                End If
                Await writer.WriteLineAsync("250 ok")
            Loop
            Await writer.WriteLineAsync("221 bye")
            Return data.ToString()
        End Using
    End Function

    Private Shared Function Bounded(Of T)(ByVal work As Task(Of T)) As T
        Assert.True(work.Wait(TimeSpan.FromSeconds(20)), "nothing was delivered")
        Return work.Result
    End Function

    <Fact>
    Public Sub EmailReachesSmtpServer()
        Dim listener As New TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim received = ReceiveMailAsync(listener)
            Dim settings As New NotifierEmailConfig With {.ToEmail = "ops@example.test", .FromEmail = "sfo@example.test", .Subject = "Alert", .Body = "Body text",
                .ServHost = ObjectReference.Parse("127.0.0.1"), .ServPort = CType(listener.LocalEndpoint, IPEndPoint).Port}
            MacroProcessor.Dispatch(NewEvent(EventSeverity.Information), Handler(SfoConfig.NotifyMethod.Email, settings))
            Dim data = Bounded(received)
            Assert.Contains("Subject: Alert", data)
            Assert.Contains("Body text", data)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EventLogEntryIsWritten()
        ' Mono writes event log entries to files only when MONO_EVENTLOG_TYPE says so; otherwise it drops them.
        Dim folder = Path.Combine(Path.GetTempPath(), "evlog-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
        Try
            Dim evt = NewEvent(EventSeverity.Failure)
            Dim h = Handler(SfoConfig.NotifyMethod.WinEvent, New EmptyConfig())
            h.EvDnsUpdateFail = True
            MacroProcessor.Dispatch(evt, h)
            Dim logs = Directory.GetFiles(folder, "*.log", SearchOption.AllDirectories)
            Assert.Single(logs)
            Dim entry = File.ReadAllText(logs(0))
            Assert.Contains("InstanceID: 102", entry)
            Assert.Contains("EntryType: 2", entry)
            Assert.Contains(evt.GetSummary(), entry)
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub HttpRequestReachesEndpoint()
        Dim probe As New TcpListener(System.Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim prefix = "http://127.0.0.1:" & CStr(CType(probe.LocalEndpoint, IPEndPoint).Port) & "/"
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add(prefix)
            listener.Start()
            Dim context = listener.GetContextAsync()
            MacroProcessor.Dispatch(NewEvent(EventSeverity.Information), Handler(SfoConfig.NotifyMethod.Http, New BaseHttpConfig With {.URL = prefix & "notify?kind=down"}))
            Dim request = Bounded(context)
            Assert.Equal("/notify?kind=down", request.Request.RawUrl)
            request.Response.StatusCode = 200
            request.Response.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CommandLineRuns()
        Dim target = Path.GetTempFileName()
        Try
            Dim settings As New PluginCmdLineConfig With {.ExecFile = "/bin/sh", .ExecArgs = "-c ""echo delivered > '" & target & "'""", .WaitForExit = True, .WaitTime = 10}
            MacroProcessor.Dispatch(NewEvent(EventSeverity.Information), Handler(SfoConfig.NotifyMethod.CmdLine, settings))
            Dim deadline = Date.UtcNow.AddSeconds(20)
            Do While File.ReadAllText(target).Length = 0 AndAlso Date.UtcNow < deadline
                Threading.Thread.Sleep(50)
            Loop
            Assert.Equal("delivered", File.ReadAllText(target).Trim())
        Finally
            File.Delete(target)
        End Try
    End Sub

    ' Fails the first delivery it is given, then delivers.
    Friend NotInheritable Class CountingSender
        Inherits LoggingProvider
        Friend FailFirst As Boolean
        Friend Attempts As Integer
        Friend Delivered As New List(Of String)

        Friend Overrides Function SendAsync(ByVal item As LogEvent) As Task(Of CheckOutcome)
            Attempts += 1
            If FailFirst AndAlso Attempts = 1 Then Return Task.FromResult(New CheckOutcome With {.Successful = False})
            Delivered.Add(GetHeader())
            Return Task.FromResult(New CheckOutcome With {.Successful = True})
        End Function
    End Class

    Private Shared Function Register(ByVal h As SfoConfig.NotifyHandler, ByVal sender As CountingSender) As SfoConfig.NotifyHandler
        MacroProcessor._sinks.Add(h.ID, New MacroProcessor.DispatchQueue With {._sender = sender})
        Return h
    End Function

    <Fact>
    Public Sub EventWhoseSwitchIsOffReachesNothing()
        Dim sender As New CountingSender
        Dim h = Register(New SfoConfig.NotifyHandler With {.Method = SfoConfig.NotifyMethod.WinEvent, .EvServerRecover = True, .EvGeneral = False}, sender)
        MacroProcessor.Dispatch(NewEvent(EventSeverity.Information), h)
        MacroProcessor.Dispatch(NewEvent(EventSeverity.Escalation), h)
        Assert.Equal(0, sender.Attempts)
        Dim recovered = NewEvent(EventSeverity.Warning)
        MacroProcessor.Dispatch(recovered, h)
        MacroProcessor.Dispatch(NewEvent(EventSeverity.Error), h)
        Assert.Equal({recovered.GetSummary(), NewEvent(EventSeverity.Error).GetSummary()}, sender.Delivered)
    End Sub

    <Fact>
    Public Sub FailedDeliveryIsRetried()
        Dim sender As New CountingSender With {.FailFirst = True}
        Dim h = Register(Handler(SfoConfig.NotifyMethod.WinEvent, New EmptyConfig()), sender)
        Dim evt = NewEvent(EventSeverity.Information)
        MacroProcessor.Dispatch(evt, h)
        Assert.Equal(2, sender.Attempts)
        Assert.Equal({evt.GetSummary()}, sender.Delivered)
    End Sub
End Class
