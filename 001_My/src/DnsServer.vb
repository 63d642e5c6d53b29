Imports System.Net
Imports System.Net.Sockets

Partial Public NotInheritable Class DnsServer

    Private Shared _forwarder As QueryForwarder
    Private Shared _listener As ClientListener

    'starts the UDP and TCP listeners, again when one of them has failed
    Friend Shared Sub Start()
        If _forwarder Is Nothing OrElse _forwarder._hasFailed Then
            _forwarder = New QueryForwarder()
        End If
        If _listener Is Nothing OrElse _listener._hasFailed Then
            _listener = New ClientListener()
        End If
    End Sub

    Friend Shared Sub [Stop]()
        If _forwarder IsNot Nothing Then
            _forwarder.Close()
            _forwarder = Nothing
        End If
        If _listener IsNot Nothing Then
            _listener.Close()
            _listener = Nothing
        End If
    End Sub

    'answers A and AAAA questions for the host names of the server sets; Nothing for a name no set holds
    Friend Shared Function BuildResponse(query As Byte(), length As Integer, endPoint As IPEndPoint, isTcp As Boolean) As Response
        ' Only a standard query (opcode 0) with one question is answered.
        If length < 12 OrElse query(4) <> 0 OrElse query(5) <> 1 OrElse (query(2) And 120) <> 0 Then
            Return Nothing
        End If
        Dim labels As New List(Of String)()
        Dim index As Integer = 12
        Do While index < length AndAlso query(index) <> 0
            If query(index) > 63 OrElse index + query(index) >= length Then
                Return Nothing
            End If
            labels.Add(System.Text.Encoding.ASCII.GetString(query, index + 1, query(index)))
            index += query(index) + 1
        Loop
        If index + 5 > length Then
            Return Nothing
        End If
        Dim qtype As Integer = query(index + 1) * 256 + query(index + 2)
        Dim name As DnsName = Nothing
        If query(index + 3) * 256 + query(index + 4) <> 1 OrElse Not DnsName.TryParse(String.Join(".", labels), name, True) Then
            Return Nothing
        End If
        For Each monitor As MonitorService In AppConfig.Monitors.Values
            If monitor.Definition.DnsHostNames.Contains(name) Then
                Dim addresses As IpAddress() = {}
                If qtype = AppConfig.DnsRecordType.A OrElse qtype = AppConfig.DnsRecordType.AAAA Then
                    addresses = monitor.SelectAddresses(qtype = AppConfig.DnsRecordType.AAAA)
                End If
                Return New Response(query, index + 5, addresses, monitor.Definition.DnsRecTTL, isTcp)
            End If
        Next
        Return Nothing
    End Function

    'a failure of the UDP or the TCP side stays among the current problems until that side binds again or is stopped
    Private Shared Sub ReportProblem(ByRef failure As LogEntry, message As String)
        TraceLog.Write(TraceLog.LogLevel.Error, message, Nothing)
        ClearProblem(failure)
        failure = New LogEntry With {.Level = LogEntry.LogLevel.Error, .Message = message}
        Logger.Add(failure)
    End Sub

    Private Shared Sub ClearProblem(ByRef failure As LogEntry)
        Dim current As LogEntry = failure
        If current IsNot Nothing Then
            Logger.RemoveWhere(Function(entry) entry Is current, True)
            failure = Nothing
        End If
    End Sub

    Private Shared Sub CloseSocket(socket As Socket)
        If socket Is Nothing Then
            Return
        End If
        Try
            socket.Close()
        Catch
        End Try
    End Sub

    'an authoritative answer: the query's id, RD and question, then one record per address
    Friend NotInheritable Class Response
        Private _data As Byte()

        Friend Sub New(query As Byte(), questionEnd As Integer, addresses As IpAddress(), ttl As Integer, isTcp As Boolean)
            ' An answer over 512 bytes does not fit a UDP reply: it goes without records and with TC
            ' set, so the client asks again over TCP.
            Dim truncated As Boolean = Not isTcp AndAlso questionEnd + addresses.Sum(Function(a) 12 + a.GetBytes().Length) > 512
            If truncated Then
                addresses = {}
            End If
            Dim writer As New PacketWriter()
            writer.WriteBytes(New Byte() {query(0), query(1), CByte(132 Or If(truncated, 2, 0) Or (query(2) And 1)), 0, 0, 1, CByte(addresses.Length >> 8), CByte(addresses.Length And 255), 0, 0, 0, 0})
            writer.WriteBytes(ByteUtils.Slice(query, 12, questionEnd - 12))
            For Each address As IpAddress In addresses
                Dim data As Byte() = address.GetBytes()
                ' The owner name is a pointer to the question's name at offset 12.
                writer.WriteBytes(New Byte() {192, 12, 0, CByte(If(data.Length = 4, AppConfig.DnsRecordType.A, AppConfig.DnsRecordType.AAAA)), 0, 1})
                writer.WriteInt32(ttl)
                writer.WriteBytes(New Byte() {0, CByte(data.Length)})
                writer.WriteBytes(data)
            Next
            _data = writer.ToArray()
        End Sub

        Friend Function GetLength() As Integer
            Return _data.Length
        End Function

        Friend Sub WriteTo(buffer As Byte(), offset As Integer)
            Array.Copy(_data, 0, buffer, offset, _data.Length)
        End Sub

        Friend Function ToArray() As Byte()
            Return _data
        End Function
    End Class

    'a query forwarded over UDP, waiting for the upstream reply
    Private NotInheritable Class PendingQuery
        Friend _id As Integer
        Friend _clientId As Integer
        Friend _clientEndPoint As EndPoint
        Friend _recursionDesired As Boolean

        Friend Function GetKey() As String
            Return _clientEndPoint.ToString() & "#" & _clientId.ToString()
        End Function
    End Class

    Partial Public NotInheritable Class ClientSession
        Friend _socket As Socket
        Friend _backupSocket As Socket
        Friend _isClosed As Boolean = False
        Friend _lastActivity As DateTime = DateTime.UtcNow

        Friend Sub New(socket As Socket)
            _socket = socket
            ReadFrames()
        End Sub

        Private Sub Serve()
            ConnectAndRelay()
            ' ReadFrames sends on _backupSocket as soon as this returns, so the connect started by
            ' ConnectAndRelay is waited for here (at most 5 seconds).
            If Not _isClosed AndAlso Not _backupSocket.Connected Then
                _backupSocket.Poll(5000000, SelectMode.SelectWrite)
            End If
        End Sub

        Friend Sub Close()
            If _isClosed Then
                Return
            End If
            _isClosed = True
            CloseSocket(_socket)
            CloseSocket(_backupSocket)
        End Sub
    End Class

    Partial Private NotInheritable Class QueryForwarder
        Private Shared _failure As LogEntry
        Private _receiveSocket As Socket
        Private _sendSocket As Socket
        Private _pendingById As New Dictionary(Of Integer, PendingQuery)()
        Private _pendingByKey As New Dictionary(Of String, PendingQuery)()
        Friend _hasFailed As Boolean = False
        Private _isClosed As Boolean = False

        Friend Sub New()
            UdpReceive()
        End Sub

        Friend Sub Close()
            Close(True)
        End Sub

        'report: the close is a deliberate stop, so a failure reported before is no longer a problem
        Friend Sub Close(report As Boolean)
            If report Then
                ClearCache()
            End If
            If _isClosed Then
                Return
            End If
            _isClosed = True
            CloseSocket(_receiveSocket)
            CloseSocket(_sendSocket)
            _pendingById.Clear()
            _pendingByKey.Clear()
        End Sub

        Private Sub ReportFailure(message As String)
            _hasFailed = True
            ReportProblem(_failure, message)
            Close(False)
        End Sub

        Private Sub ClearCache()
            ClearProblem(_failure)
        End Sub

        'sends a client's query upstream under an id of its own; a repeated query keeps the id it got
        Private Sub ForwardQuery(buffer As Byte(), length As Integer, remoteEndPoint As EndPoint)
            Dim query As New PendingQuery()
            query._clientId = buffer(0) * 256 + buffer(1)
            query._clientEndPoint = remoteEndPoint
            query._recursionDesired = (buffer(2) And 1) = 1
            Dim known As PendingQuery = Nothing
            If _pendingByKey.TryGetValue(query.GetKey(), known) Then
                query._id = known._id
            Else
                query._id = AppConfig.Random.Next(65536)
                ' An id still held by an unanswered query is taken over, so the tables stay bounded.
                If _pendingById.TryGetValue(query._id, known) Then
                    _pendingByKey.Remove(known.GetKey())
                End If
            End If
            _pendingById(query._id) = query
            _pendingByKey(query.GetKey()) = query
            buffer(0) = CByte(query._id >> 8)
            buffer(1) = CByte(query._id And 255)
            If AppConfig.AppConfig.DnsServFwCR Then
                buffer(2) = CByte(buffer(2) And 254)
            End If
            Try
                _sendSocket.SendTo(buffer, 0, length, SocketFlags.None, AppConfig.AppConfig.UpstreamEndPoint())
            Catch
            End Try
        End Sub
    End Class

    Partial Private NotInheritable Class ClientListener
        Private Shared _failure As LogEntry
        Private _listenSocket As Socket
        Private _sessions As New List(Of ClientSession)()
        Friend _hasFailed As Boolean = False
        Private _isClosed As Boolean = False

        Friend Sub New()
            AcceptLoop()
        End Sub

        Friend Sub Close()
            Close(True)
        End Sub

        'report: the close is a deliberate stop, so a failure reported before is no longer a problem
        Friend Sub Close(report As Boolean)
            If report Then
                ClearCache()
            End If
            If _isClosed Then
                Return
            End If
            _isClosed = True
            CloseSocket(_listenSocket)
            For Each session As ClientSession In _sessions
                session.Close()
            Next
            _sessions.Clear()
        End Sub

        Private Sub ReportFailure(message As String)
            _hasFailed = True
            ReportProblem(_failure, message)
            Close(False)
        End Sub

        Private Sub ClearCache()
            ClearProblem(_failure)
        End Sub

        'drops closed sessions and closes those idle for a minute
        Private Sub PruneSessions()
            Dim threshold As DateTime = DateTime.UtcNow.AddMinutes(-1)
            For Each session As ClientSession In _sessions
                If session._lastActivity < threshold Then
                    session.Close()
                End If
            Next
            _sessions.RemoveAll(Function(session) session._isClosed)
        End Sub
    End Class

End Class
