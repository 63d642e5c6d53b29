Imports System.IO
Imports System.Net.Sockets

Public Class GuiSessionTests

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(System.Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, System.Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ' Reads one message as the GUI does: count, then kind + payload.
    Private Shared Function ReadMessage(stream As Stream) As Byte()
        Dim count As Integer = VarIntReader.ReadVarIntAsync(stream).Result
        Return VarIntReader.ReadBytesAsync(stream, count).Result
    End Function

    <Fact>
    Public Sub MessagesAreFramedBothWays()
        Dim listener As New TcpListener(System.Net.IPAddress.Loopback, 0)
        listener.Start()
        Using client As New TcpClient()
            client.Connect(CType(listener.LocalEndpoint, System.Net.IPEndPoint))
            client.ReceiveTimeout = 10000
            Dim session As New GuiSession(listener.AcceptTcpClient())
            listener.Stop()
            Dim stream As NetworkStream = client.GetStream()

            ' Service to GUI: a payload longer than 127 bytes needs a two-byte count.
            Dim payload(199) As Byte
            payload(0) = 7
            payload(199) = 9
            session.Send(MessageKind.LicenseState, payload)
            Dim message As Byte() = ReadMessage(stream)
            Assert.Equal(201, message.Length)
            Assert.Equal(CByte(MessageKind.LicenseState), message(0))
            Assert.Equal(payload, message.Skip(1).ToArray())

            ' GUI to service: a history request, framed the same way, is read field by field and
            ' answered; the history is not open here, so the answer is an error message.
            session.RunAsync()
            Dim request As New PacketWriter()
            request.WriteByte(CByte(MessageKind.HistoryCount))
            request.WriteGuid(Guid.NewGuid())
            request.WriteAddress(IpAddress.Parse("127.0.0.1"))
            request.WriteByte(CByte(SqlCeCacheWriter.EventKind.PollFail))
            request.WriteDate(Date.UtcNow.AddDays(-1))
            request.WriteDate(Date.UtcNow)
            Dim body As Byte() = request.ToArray()
            Dim frame As New PacketWriter()
            frame.WriteVarInt(body.Length)
            frame.WriteBytes(body)
            Dim data As Byte() = frame.ToArray()
            stream.Write(data, 0, data.Length)
            message = ReadMessage(stream)
            Dim reader As New PacketReader(message)
            Assert.Equal(CByte(MessageKind.Error), reader.ReadByte())
            Assert.NotEmpty(reader.ReadString())

            ' A licence key that does not decode is refused before any server is asked.
            request = New PacketWriter()
            request.WriteByte(CByte(MessageKind.ValidateLicense))
            request.WriteString("not-a-key")
            body = request.ToArray()
            frame = New PacketWriter()
            frame.WriteVarInt(body.Length)
            frame.WriteBytes(body)
            data = frame.ToArray()
            stream.Write(data, 0, data.Length)
            reader = New PacketReader(ReadMessage(stream))
            Assert.Equal(CByte(MessageKind.ValidateLicense), reader.ReadByte())
            Assert.Equal(CByte(0), reader.ReadByte())
            session.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DnsEventReachesConnectedSession()
        Dim port As Integer = FreePort()
        SessionRegistry.Start(port)
        Try
            Using client As New TcpClient()
                client.Connect(System.Net.IPAddress.Loopback, port)
                client.ReceiveTimeout = 10000
                Dim waited As Integer = 0
                Do While SessionRegistry.Sessions.Count = 0 AndAlso waited < 5000
                    Threading.Thread.Sleep(20)
                    waited += 20
                Loop
                Dim setId As Guid = Guid.NewGuid()
                Dim state As New ConnectionState()
                state._hostName = DnsName.Parse("www.example.test", True)
                state.SetStatus(True, Nothing)
                SessionRegistry.BroadcastEvent(setId, New ObjectReference(IpAddress.Parse("127.0.0.1")), state)

                Dim reader As New PacketReader(ReadMessage(client.GetStream()))
                Assert.Equal(CByte(MessageKind.DnsEvent), reader.ReadByte())
                Assert.Equal(setId, reader.ReadGuid())
                Assert.Equal("127.0.0.1", ObjectReference.Read(reader).ToFullName())
                Dim record As JhsObject = DirectCast(JhsValue.Parse(reader.ReadString()), JhsObject)
                Assert.Equal(state.ToRecord().Serialize(False, 0), record.Serialize(False, 0))
            End Using
        Finally
            SessionRegistry.Stop()
        End Try
    End Sub

End Class
