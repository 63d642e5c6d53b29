Imports System.Net
Imports System.Net.Sockets

Public Class DnsServerTests

    Private Shared Function Query(id As Integer, name As String, qtype As Integer, rd As Boolean) As Byte()
        Dim data As New List(Of Byte) From {CByte(id >> 8), CByte(id And 255), CByte(If(rd, 1, 0)), 0, 0, 1, 0, 0, 0, 0, 0, 0}
        For Each label In name.Split("."c)
            data.Add(CByte(label.Length))
            data.AddRange(Text.Encoding.ASCII.GetBytes(label))
        Next
        data.AddRange({0, 0, CByte(qtype), 0, 1})
        Return data.ToArray()
    End Function

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(System.Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function HeldSet() As MonitorService
        Dim definition As New SfoConfig.ServerSet With {.ID = Guid.NewGuid(), .Name = "web", .DnsRecTTL = 77, .DnsHostOrder = SfoConfig.DnsHostOrder.AllResponding}
        definition.DnsHostNames.Add(DnsName.Parse("www.example.test", True))
        For Each ip In {"127.0.0.2", "127.0.0.3", "127.0.0.4"}
            definition.Servers.Add(New SfoConfig.Server With {.PublicIP = IpAddress.Parse(ip), .PollIP = IpAddress.Parse(ip)})
        Next
        Dim monitor As New MonitorService(definition)
        monitor.Items(0)._state = ItemState.AlertLevel.Normal
        monitor.Items(1)._state = ItemState.AlertLevel.Critical
        monitor.Items(2)._state = ItemState.AlertLevel.Normal
        AppConfig.Monitors(definition.ID) = monitor
        Return monitor
    End Function

    Private Shared Sub UseOptions(forward As Boolean, upstreamPort As Integer)
        AppConfig.AppConfig = New SfoConfig.SfoOptions With {.DnsServEnable = True, .DnsServIP = IpAddress.Parse("127.0.0.1"), .DnsServPort = FreePort(),
            .DnsServForward = forward, .DnsServFwIP = IpAddress.Parse("127.0.0.1"), .DnsServFwPort = upstreamPort, .DnsServFwCR = True}
    End Sub

    Private Shared Function Ask(data As Byte()) As Byte()
        Using client As New UdpClient(New IPEndPoint(System.Net.IPAddress.Loopback, 0))
            client.Client.ReceiveTimeout = 3000
            client.Send(data, data.Length, New IPEndPoint(System.Net.IPAddress.Loopback, AppConfig.AppConfig.DnsServPort))
            Return client.Receive(Nothing)
        End Using
    End Function

    <Fact>
    Public Sub HeldNameGetsRespondingAddresses()
        Dim monitor = HeldSet()
        Try
            Dim response = DnsServer.BuildResponse(Query(&H4321, "WWW.example.test", 1, True), 34, Nothing, False).ToArray()
            Assert.Equal({&H43, &H21, 133, 0, 0, 1, 0, 2, 0, 0, 0, 0}, response.Take(12).Select(Function(b) CInt(b)).ToArray())
            Assert.Equal(Query(&H4321, "WWW.example.test", 1, True).Skip(12), response.Skip(12).Take(22))
            ' two records: pointer to the name, A, IN, TTL 77, 4 bytes of address
            Assert.Equal(New Byte() {192, 12, 0, 1, 0, 1, 0, 0, 0, 77, 0, 4, 127, 0, 0, 2}, response.Skip(34).Take(16).ToArray())
            Assert.Equal(New Byte() {127, 0, 0, 4}, response.Skip(62).ToArray())
            ' a held name with another type: authoritative, no error, no records
            response = DnsServer.BuildResponse(Query(7, "www.example.test", 15, False), 34, Nothing, False).ToArray()
            Assert.Equal({0, 7, 132, 0, 0, 1, 0, 0}, response.Take(8).Select(Function(b) CInt(b)).ToArray())
            Assert.Equal(34, response.Length)
            Assert.Null(DnsServer.BuildResponse(Query(7, "other.example.test", 1, False), 36, Nothing, False))
        Finally
            AppConfig.Monitors.Remove(monitor.Definition.ID)
        End Try
    End Sub

    <Fact>
    Public Sub UnheldNameIsForwardedWithRecursionCleared()
        Using upstream As New UdpClient(New IPEndPoint(System.Net.IPAddress.Loopback, 0))
            upstream.Client.ReceiveTimeout = 3000
            UseOptions(True, CType(upstream.Client.LocalEndPoint, IPEndPoint).Port)
            DnsServer.Start()
            Try
                Dim seen As Byte() = Nothing
                Dim responder = Task.Run(Sub()
                                             Dim from As IPEndPoint = Nothing
                                             seen = upstream.Receive(from)
                                             Dim reply = CType(seen.Clone(), Byte())
                                             reply(2) = CByte(reply(2) Or 128)
                                             reply(3) = 128
                                             upstream.Send(reply, reply.Length, from)
                                         End Sub)
                Dim answer = Ask(Query(&H1234, "other.test", 1, True))
                responder.Wait(3000)
                Assert.Equal(0, seen(2) And 1)
                Assert.Equal({&H12, &H34, 129, 0}, answer.Take(4).Select(Function(b) CInt(b)).ToArray())
            Finally
                DnsServer.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnheldNameIsRefusedWithoutForwarding()
        UseOptions(False, 53)
        DnsServer.Start()
        Try
            Dim answer = Ask(Query(&H55, "other.test", 1, True))
            Assert.Equal({0, &H55, 129, 5}, answer.Take(4).Select(Function(b) CInt(b)).ToArray())
        Finally
            DnsServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TcpAnswersTwoFramesSentInOneWrite()
        Dim monitor = HeldSet()
        UseOptions(False, 53)
        DnsServer.Start()
        Try
            Using client As New TcpClient()
                client.Connect(System.Net.IPAddress.Loopback, AppConfig.AppConfig.DnsServPort)
                client.ReceiveTimeout = 3000
                Dim first = Query(1, "www.example.test", 1, False)
                Dim second = Query(2, "other.test", 1, False)
                Dim frames As New List(Of Byte) From {0, CByte(first.Length)}
                frames.AddRange(first)
                frames.AddRange({0, CByte(second.Length)})
                frames.AddRange(second)
                Dim stream = client.GetStream()
                stream.Write(frames.ToArray(), 0, frames.Count)
                Dim reader As New IO.BinaryReader(stream)
                Dim answer = reader.ReadBytes(reader.ReadByte() * 256 + reader.ReadByte())
                Assert.Equal({0, 1, 132, 0, 0, 1, 0, 2}, answer.Take(8).Select(Function(b) CInt(b)).ToArray())
                answer = reader.ReadBytes(reader.ReadByte() * 256 + reader.ReadByte())
                Assert.Equal({0, 2, 128, 5}, answer.Take(4).Select(Function(b) CInt(b)).ToArray())
            End Using
        Finally
            DnsServer.Stop()
            AppConfig.Monitors.Remove(monitor.Definition.ID)
        End Try
    End Sub

    <Fact>
    Public Sub TcpSessionClosesWhenTheClientOrTheUpstreamCloses()
        Dim upstream As New TcpListener(System.Net.IPAddress.Loopback, 0)
        upstream.Start()
        UseOptions(True, CType(upstream.LocalEndpoint, IPEndPoint).Port)
        DnsServer.Start()
        Try
            Using client As New TcpClient()
                client.Connect(System.Net.IPAddress.Loopback, AppConfig.AppConfig.DnsServPort)
                client.ReceiveTimeout = 3000
                client.Client.Shutdown(SocketShutdown.Send)
                Assert.Equal(0, client.GetStream().Read(New Byte(0) {}, 0, 1))
            End Using
            ' the upstream reads the forwarded query, then closes
            Dim closer = Task.Run(Sub()
                                      Using peer = upstream.AcceptSocket()
                                          peer.Receive(New Byte(511) {})
                                      End Using
                                  End Sub)
            Using client As New TcpClient()
                client.Connect(System.Net.IPAddress.Loopback, AppConfig.AppConfig.DnsServPort)
                client.ReceiveTimeout = 3000
                Dim forwarded = Query(3, "other.test", 1, True)
                Dim frame As New List(Of Byte) From {0, CByte(forwarded.Length)}
                frame.AddRange(forwarded)
                client.GetStream().Write(frame.ToArray(), 0, frame.Count)
                Assert.True(closer.Wait(3000))
                Assert.Equal(0, client.GetStream().Read(New Byte(0) {}, 0, 1))
            End Using
        Finally
            DnsServer.Stop()
            upstream.Stop()
        End Try
    End Sub

End Class
