Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' The kind byte that follows the count of every message between the service and a GUI session.
''' A request and its answer carry the same kind; a failed request is answered with [Error].
''' </summary>
Friend Enum MessageKind As Byte
    LicenseState = 1
    StateChange = 2
    DnsEvent = 3
    HistoryCount = 4
    HistoryQuery = 5
    ValidateLicense = 6
    DownloadLicense = 7
    [Error] = 8
End Enum

''' <summary>
''' The GUI sessions connected on 127.0.0.1, and the broadcasts the service sends them.
''' </summary>
Friend NotInheritable Class SessionRegistry

    Friend Shared Sessions As New List(Of GuiSession)
    Private Shared _listener As TcpListener

    Friend Shared Sub Start(port As Integer)
        If _listener IsNot Nothing Then
            Return
        End If
        _listener = New TcpListener(System.Net.IPAddress.Loopback, port)
        Try
            _listener.Start()
        Catch ex As Exception
            _listener = Nothing
            TraceLog.Write(TraceLog.LogLevel.Error, "GUI session port " & CStr(port) & ": " & ex.Message, Nothing)
            Return
        End Try
        TraceLog.Write(TraceLog.LogLevel.Information, "GUI sessions on " & _listener.LocalEndpoint.ToString(), Nothing)
        AcceptAsync(_listener)
    End Sub

    Friend Shared Sub [Stop]()
        If _listener IsNot Nothing Then
            _listener.Stop()
            _listener = Nothing
        End If
        For Each session As GuiSession In Sessions.ToArray()
            session.Close()
        Next
    End Sub

    Private Shared Async Sub AcceptAsync(listener As TcpListener)
        Do
            Dim client As TcpClient
            Try
                client = Await listener.AcceptTcpClientAsync()
            Catch ex As Exception
                Return
            End Try
            Dim session As New GuiSession(client)
            SyncLock Sessions
                Sessions.Add(session)
            End SyncLock
            session.RunAsync()
        Loop
    End Sub

    Friend Shared Sub Remove(session As GuiSession)
        SyncLock Sessions
            Sessions.Remove(session)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Payload: the set's ID, then its status (MonitorService.GetStatus) as JSON text.
    ''' </summary>
    Friend Shared Sub BroadcastStateChange(monitor As MonitorService)
        If Sessions.Count = 0 Then
            Return
        End If
        Dim writer As New PacketWriter()
        writer.WriteGuid(monitor.Definition.ID)
        writer.WriteString(monitor.GetStatus(False).Serialize(False, 0))
        Broadcast(MessageKind.StateChange, writer.ToArray())
    End Sub

    ''' <summary>
    ''' Payload: the set's ID, the DNS server (ObjectReference.WriteTo), then the host's update
    ''' state (ConnectionState.ToRecord) as JSON text.
    ''' </summary>
    Friend Shared Sub BroadcastEvent(setId As Guid, host As ObjectReference, state As ConnectionState)
        If Sessions.Count = 0 Then
            Return
        End If
        Dim writer As New PacketWriter()
        writer.WriteGuid(setId)
        host.WriteTo(writer)
        writer.WriteString(state.ToRecord().Serialize(False, 0))
        Broadcast(MessageKind.DnsEvent, writer.ToArray())
    End Sub

    Private Shared Sub Broadcast(kind As MessageKind, payload As Byte())
        For Each session As GuiSession In Sessions.ToArray()
            session.Send(kind, payload)
        Next
    End Sub

End Class

''' <summary>
''' One connected GUI. Each message is a variable-length count, then the kind byte and the payload;
''' the count covers the kind and the payload.
''' </summary>
Friend NotInheritable Class GuiSession

    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _closed As Boolean = False

    Friend Sub New(client As TcpClient)
        _client = client
        _stream = client.GetStream()
    End Sub

    Friend Sub Send(kind As MessageKind, payload As Byte())
        Dim writer As New PacketWriter()
        writer.WriteVarInt(payload.Length + 1)
        writer.WriteByte(CByte(kind))
        writer.WriteBytes(payload)
        Dim data As Byte() = writer.ToArray()
        Try
            SyncLock Me
                _stream.Write(data, 0, data.Length)
            End SyncLock
        Catch ex As Exception
            ' Closing ends the read loop, which removes the session: a caller may be going through Sessions.
            _client.Close()
        End Try
    End Sub

    Friend Sub Close()
        If _closed Then
            Return
        End If
        _closed = True
        SessionRegistry.Remove(Me)
        _client.Close()
    End Sub

    Friend Async Sub RunAsync()
        Try
            Do
                Dim count As Integer = Await ReadVarIntAsync(_stream)
                Dim data As Byte() = Await ReadBytesAsync(_stream, count)
                Await HandleAsync(New PacketReader(data))
            Loop
        Catch ex As Exception
        End Try
        Close()
    End Sub

    ''' <summary>
    ''' History requests carry the set's ID, the server address, the event kind byte and the two
    ''' dates; a query adds the rows to skip and the most rows to return (0 = all).
    ''' </summary>
    Friend Async Function HandleAsync(reader As PacketReader) As Task
        Dim kind As MessageKind = CType(reader.ReadByte(), MessageKind)
        Dim answer As New PacketWriter()
        Select Case kind
            Case MessageKind.HistoryCount, MessageKind.HistoryQuery
                Dim setId As Guid = reader.ReadGuid()
                Dim address As IpAddress = reader.ReadAddress()
                Dim eventKind As SqlCeCacheWriter.EventKind = CType(reader.ReadByte(), SqlCeCacheWriter.EventKind)
                Dim after As Date = reader.ReadDate()
                Dim before As Date = reader.ReadDate()
                Try
                    If kind = MessageKind.HistoryCount Then
                        answer.WriteVarInt(SqlCeCacheWriter.CountEvents(setId, address, eventKind, after, before))
                    Else
                        Dim skip As Integer = reader.ReadVarInt()
                        Dim count As Integer = reader.ReadVarInt()
                        SqlCeCacheWriter.QueryEvents(setId, address, eventKind, after, before, skip, count, answer)
                    End If
                Catch ex As Exception
                    TraceLog.Write(TraceLog.LogLevel.Warning, "History request failed: " & ex.Message, Nothing)
                    SendError(ex.Message)
                    Return
                End Try
            Case MessageKind.ValidateLicense
                Dim result As ValidationResult = Await LicenseActivator.ValidateLicenseAsync(reader.ReadString())
                answer.WriteByte(If(result.Success, CByte(1), CByte(0)))
                answer.WriteString(If(result.Message, String.Empty))
            Case MessageKind.DownloadLicense
                Dim result As OperationResult = Await LicenseActivator.DownloadLicenseAsync()
                answer.WriteByte(If(result.qb(), CByte(1), CByte(0)))
                answer.WriteString(If(result.pz, String.Empty))
            Case Else
                SendError("Unknown request " & CStr(CInt(kind)))
                Return
        End Select
        Send(kind, answer.ToArray())
    End Function

    Private Sub SendError(message As String)
        Dim writer As New PacketWriter()
        writer.WriteString(message)
        Send(MessageKind.Error, writer.ToArray())
    End Sub

End Class
