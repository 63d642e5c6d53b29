Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class MonitoringTests
    ' Sends Greeting (Nothing: nothing) to each connection on 127.0.0.1.
    Private Class GreetingServer
        Implements IDisposable
        Friend Greeting As String
        Friend ReadOnly Listener As New TcpListener(System.Net.IPAddress.Loopback, 0)

        Friend Sub New(greeting As String)
            Me.Greeting = greeting
            Listener.Start()
            Dim serve As New Thread(Sub()
                Try
                    Do
                        Dim client = Listener.AcceptTcpClient()
                        Dim line = Volatile.Read(Me.Greeting)
                        If line IsNot Nothing Then client.GetStream().Write(Text.Encoding.ASCII.GetBytes(line & vbCrLf), 0, line.Length + 2)
                        Task.Delay(2000).ContinueWith(Sub(t) client.Close())
                    Loop
                Catch
                End Try
            End Sub) With {.IsBackground = True}
            serve.Start()
        End Sub

        Friend Function Port() As Integer
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
        End Sub
    End Class

    ' The reply to a query: response code, AA flag and records named by a pointer to the question.
    Private Shared Function Reply(query As Byte(), rcode As Integer, aa As Boolean, ParamArray records As Byte()()) As Byte()
        Dim data As New List(Of Byte)(query)
        data(2) = CByte(&H80 Or If(aa, 4, 0) Or (query(2) And 1))
        data(3) = CByte(rcode)
        data(7) = CByte(records.Length)
        For Each rr In records
            data.AddRange(New Byte() {&HC0, 12, 0, rr(0), 0, 1, 0, 0, 0, 60, 0, CByte(rr.Length - 1)}.Concat(rr.Skip(1)))
        Next
        Return data.ToArray()
    End Function

    Private Shared Function Outcome(check As CheckBase) As CheckOutcome
        Return check.ExecuteAsync(IpAddress.Parse("127.0.0.1"), CancellationToken.None).Result
    End Function

    Private Shared Function Command(script As String, exitComp As Integer, exitTo As Integer, outComp As Integer, outTo As String, Optional wait As Integer = 5) As CheckBase
        Return New ProbeRequestSender With {.Config = New PluginCmdLineConfig With {.ExecFile = "/bin/sh", .ExecArgs = "-c """ & script & """",
            .WaitForExit = True, .WaitTime = wait, .ExitCodeComp = exitComp, .ExitCodeCompTo = exitTo, .StdOutComp = outComp, .StdOutCompTo = outTo}}
    End Function

    <Fact>
    Public Sub PingPollsLoopback()
        Dim result = Outcome(New PingCheck())
        Assert.True(result.Successful, result.Message)
    End Sub

    <Fact>
    Public Sub TcpPollConnectsAndMatchesGreeting()
        Using server As New GreetingServer("220 ready")
            Assert.True(Outcome(New TcpCheck(New PollerTcpConfig With {.Port = server.Port()})).Successful)
            Dim tcp As New PollerTcpConfig With {.Port = server.Port(), .WaitGreeting = True, .WaitTimeOut = 3, .MatchMode = 1, .MatchString = "200;220"}
            Assert.True(Outcome(New TcpCheck(tcp)).Successful)
            tcp.MatchString = "+OK"
            Assert.False(Outcome(New TcpCheck(tcp)).Successful)
            tcp.MatchMode = 0
            server.Greeting = "whatever"
            Assert.True(Outcome(New TcpCheck(tcp)).Successful)
            server.Greeting = Nothing
            Assert.False(Outcome(New TcpCheck(tcp)).Successful)
        End Using
        Dim closed As New GreetingServer(Nothing)
        closed.Dispose()
        Assert.False(Outcome(New TcpCheck(New PollerTcpConfig With {.Port = closed.Port()})).Successful)
    End Sub

    <Fact>
    Public Sub DnsPollChecksAnswers()
        Dim a As Byte() = {1, 127, 0, 0, 9}
        Dim other As Byte() = {1, 127, 0, 0, 8}
        Dim dns As New PollerDnsConfig With {.QName = DnsName.Parse("www.example.test", True), .MatchIP = IpAddress.Parse("127.0.0.9"), .MatchAA = True}
        Using responder As New DnsResponder()
            responder.Answer = Function(q) Reply(q, 0, True, New Byte() {5}.Concat(DnsName.Parse("other.test", True).ToWire()).ToArray(), a)
            Assert.False(Outcome(New DnsCheck(dns)).Successful)
            responder.Answer = Function(q) Reply(q, 0, True, other, a)
            Dim result = Outcome(New DnsCheck(dns))
            Assert.True(result.Successful, result.Message)
            responder.Answer = Function(q) Reply(q, 0, False, a)
            Assert.False(Outcome(New DnsCheck(dns)).Successful)
            responder.Answer = Function(q) Reply(q, 0, True, other)
            Assert.False(Outcome(New DnsCheck(dns)).Successful)
            dns.MatchIP = Nothing
            responder.Answer = Function(q) Reply(q, 3, True)
            Assert.True(Outcome(New DnsCheck(dns)).Successful)
            responder.Answer = Function(q) Reply(q, 5, True)
            Assert.False(Outcome(New DnsCheck(dns)).Successful)
        End Using
    End Sub

    <Fact>
    Public Sub CommandLinePollJudgesExitCodeAndOutput()
        Assert.True(Outcome(Command("echo hello; exit 3", 1, 3, 1, "hello")).Successful)
        Assert.False(Outcome(Command("echo hello; exit 3", 2, 3, 0, "")).Successful)
        Assert.True(Outcome(Command("exit 3", 3, 2, 0, "")).Successful)
        Assert.False(Outcome(Command("exit 3", 4, 2, 0, "")).Successful)
        Assert.False(Outcome(Command("echo hello", 0, 0, 2, "hello")).Successful)
        Assert.True(Outcome(Command("echo hello", 0, 0, 3, "^hel+o")).Successful)
        Assert.False(Outcome(Command("echo hello", 0, 0, 4, "^hel+o")).Successful)
        Assert.False(Outcome(Command("sleep 5", 0, 0, 0, "", 1)).Successful)
        Dim missing = CType(Command("", 0, 0, 0, ""), ProbeRequestSender)
        missing.Config.ExecFile = "/nonexistent/probe"
        Assert.False(Outcome(missing).Successful)
    End Sub

    ' HttpCheck itself cannot reach 127.0.0.1 here (its request address is built from hidden strings).
    <Fact>
    Public Sub HttpSuccessRules()
        Dim port As Integer
        Using free As New GreetingServer(Nothing)
            port = free.Port()
        End Using
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Try
            listener.GetContextAsync().ContinueWith(Sub(t)
                t.Result.Response.ContentLength64 = 11
                t.Result.Response.OutputStream.Write(Text.Encoding.ASCII.GetBytes("hello world"), 0, 11)
                t.Result.Response.Close()
            End Sub)
            Using response = CType(WebRequest.Create("http://127.0.0.1:" & port & "/").GetResponse(), HttpWebResponse)
                Dim message As String = Nothing
                Dim valid = Function(rule As HttpSuccessConfig) rule.Validate(response, "hello world", message)
                Assert.True(valid(New HttpSuccessConfig()))
                Assert.False(valid(New HttpSuccessConfig With {.StatusCode = 201}))
                Assert.False(valid(New HttpSuccessConfig With {.MatchLength = True, .LengthMax = 5}))
                Assert.True(valid(New HttpSuccessConfig With {.MatchLength = True, .LengthMin = 11, .LengthMax = 20}))
                Assert.True(valid(New HttpSuccessConfig With {.MatchResp = True, .RespMode = 1, .RespText = "world"}))
                Assert.False(valid(New HttpSuccessConfig With {.MatchResp = True, .RespMode = 2, .RespText = "world"}))
                Assert.True(valid(New HttpSuccessConfig With {.MatchResp = True, .RespMode = 3, .RespText = "^hel+o"}))
                Assert.False(valid(New HttpSuccessConfig With {.MatchResp = True, .RespMode = 4, .RespText = "^hel+o"}))
                Assert.False(valid(New HttpSuccessConfig With {.MatchResp = True, .RespMode = 3, .RespText = "("}))
            End Using
        Finally
            listener.Close()
        End Try
    End Sub

    ' Runs one round of a monitor for the given poll addresses and waits for its end.
    Private Shared Function RunRound(method As SfoConfig.PollingMethod, config As IConfig, disabled As Boolean, ParamArray polls As String()) As MonitorService
        Dim serverSet As New SfoConfig.ServerSet With {.ID = Guid.NewGuid(), .Name = "test", .PollingMethod = method, .PollingConfig = config,
            .PollingIVGood = 300, .PollingIVBad = 30, .PollingRetries = 2, .PollingIVRetry = 0}
        For Each poll In polls
            serverSet.Servers.Add(New SfoConfig.Server With {.PublicIP = IpAddress.Parse(poll), .PollIP = IpAddress.Parse(poll), .Disabled = disabled AndAlso poll <> polls(0)})
        Next
        Dim monitor As New MonitorService(serverSet)
        monitor.Start()
        Dim deadline = Date.UtcNow.AddSeconds(20)
        Do Until (monitor.LastResult <> ProbeResult.Unknown AndAlso monitor.Status = ProbeStatus.Idle) OrElse Date.UtcNow > deadline
            Thread.Sleep(50)
        Loop
        monitor.Stop()
        Return monitor
    End Function

    <Fact>
    Public Sub FailingPollIsRetriedThenCritical()
        Dim file = IO.Path.GetTempFileName()
        Try
            Dim config As New PluginCmdLineConfig With {.ExecFile = "/bin/sh", .ExecArgs = "-c ""echo x >> " & file & "; exit 1""", .WaitForExit = True, .WaitTime = 5, .ExitCodeComp = 1}
            Dim monitor = RunRound(SfoConfig.PollingMethod.CmdLine, config, False, "127.0.0.1")
            Assert.Equal(3, IO.File.ReadAllLines(file).Length)
            Assert.Equal(ItemState.AlertLevel.Critical, monitor.Items(0)._state)
            Assert.Equal(ProbeResult.Failure, monitor.LastResult)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub OneCriticalServerMovesToFailingInterval()
        Using server As New GreetingServer(Nothing)
            Dim started = Date.UtcNow
            Dim monitor = RunRound(SfoConfig.PollingMethod.TCP, New PollerTcpConfig With {.Port = server.Port()}, False, "127.0.0.1", "127.0.0.2")
            Assert.Equal({ItemState.AlertLevel.Normal, ItemState.AlertLevel.Critical}, monitor.Items.Select(Function(i) i._state).ToArray())
            Assert.Equal(ProbeResult.Failure, monitor.LastResult)
            Assert.InRange(monitor.NextRunUtc, started.AddSeconds(29), started.AddSeconds(60))
            Dim status = monitor.GetStatus(True)
            Assert.Equal("Critical", CType(status.GetArray("servers").Elements(1), JhsObject).GetString("state"))
            Assert.True(status.Members.ContainsKey("definition"))
            monitor = RunRound(SfoConfig.PollingMethod.TCP, New PollerTcpConfig With {.Port = server.Port()}, True, "127.0.0.1", "127.0.0.2")
            Assert.Equal(ProbeResult.Success, monitor.LastResult)
            Assert.True(monitor.NextRunUtc > started.AddSeconds(290))
        End Using
    End Sub
End Class

' Answers DNS messages on 127.0.0.1:53 (where DnsCheck and the DNS updater send) through Answer.
Friend Class DnsResponder
    Implements IDisposable
    Friend Answer As Func(Of Byte(), Byte())
    Private ReadOnly _udp As UdpClient

    Friend Sub New()
        Dim deadline = Date.UtcNow.AddSeconds(15)
        Do
            Try
                _udp = New UdpClient(New IPEndPoint(System.Net.IPAddress.Loopback, 53))
                Exit Do
            Catch ex As SocketException When Date.UtcNow < deadline
                Thread.Sleep(250)
            End Try
        Loop
        Dim serve As New Thread(Sub()
            Try
                Do
                    Dim remote As IPEndPoint = Nothing
                    Dim query = _udp.Receive(remote)
                    Dim reply = Volatile.Read(Answer)(query)
                    _udp.Send(reply, reply.Length, remote)
                Loop
            Catch
            End Try
        End Sub) With {.IsBackground = True}
        serve.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _udp.Close()
    End Sub
End Class
