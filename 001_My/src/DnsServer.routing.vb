' Routes DNS traffic between clients and an upstream resolver over TCP and UDP. A TCP listener
' accepts sockets and wraps each one in a ClientSession, whose ReadFrames splits the client stream
' into length-prefixed queries. Each query is answered locally by BuildResponse, forwarded
' upstream over a per-session TCP socket, or refused; ConnectAndRelay copies that socket's replies
' back to the client unchanged. The UDP forwarder binds the listen endpoint and answers or refuses
' datagrams the same way, or hands them to ForwardQuery, while UdpReply matches upstream answers
' to pending queries by ID. Every loop stops once _isClosed is set and closes its owner on socket
' errors.
Imports System.Net
Imports System.Net.Sockets

Partial Public NotInheritable Class DnsServer

    Partial Public NotInheritable Class ClientSession

        'connects to the upstream server and relays its replies back to the client
        Private Async Function ConnectAndRelay() As Task
            ' The upstream socket takes the upstream endpoint's address family, so IPv4 and IPv6
            ' upstreams both work; it is stored in _backupSocket, which ReadFrames checks to
            ' decide whether the upstream path still needs setting up.
            _backupSocket = New Socket(AppConfig.AppConfig.UpstreamEndPoint().AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            Try
                Await VarIntReader.ConnectAsync(_backupSocket, AppConfig.AppConfig.UpstreamEndPoint())
            Catch
                Close()
                Return
            End Try
            ' Close can run on another path while an await is pending, so the flag is checked
            ' after every await before the sockets are used again.
            If _isClosed Then
                Return
            End If
            _lastActivity = DateTime.UtcNow
            ' Bytes are relayed without parsing: upstream TCP replies already carry their two-byte
            ' length prefix, so each chunk goes to the client exactly as received, even if it
            ' holds part of a frame or several frames.
            Dim buffer As Byte() = New Byte(2047) {}
            Do
                Dim count As Integer
                Try
                    count = Await VarIntReader.ReceiveAsync(_backupSocket, buffer)
                Catch
                    Close()
                    Return
                End Try
                If _isClosed Then
                    Return
                End If
                _lastActivity = DateTime.UtcNow
                Try
                    ' A blocking Send is used, so the next upstream read starts only after the
                    ' chunk has been handed to the client socket.
                    _socket.Send(buffer, 0, count, SocketFlags.None)
                Catch
                    Close()
                    Return
                End Try
                _lastActivity = DateTime.UtcNow
            Loop
        End Function

        'reads length-prefixed queries from the client and answers, forwards or refuses each one
        Private Async Function ReadFrames() As Task
            ' pending gathers stream bytes across reads, because TCP can split one query or join
            ' several in a single receive; pendingLength is how much of it is valid.
            Dim receiveBuffer As Byte() = New Byte(2047) {}
            Dim pending As Byte() = Nothing
            Dim pendingLength As Integer = 0
            Do
                Dim count As Integer
                Try
                    count = Await VarIntReader.ReceiveAsync(_socket, receiveBuffer)
                Catch
                    Close()
                    Return
                End Try
                If _isClosed Then
                    Return
                End If
                _lastActivity = DateTime.UtcNow
                ' The array grows to exactly the needed size and never shrinks, keeping earlier
                ' bytes; e.g. 5 held bytes plus a 40-byte read give a 45-byte array.
                If pending Is Nothing OrElse pending.Length < pendingLength + count Then
                    ReDim Preserve pending(pendingLength + count - 1)
                End If
                Array.Copy(receiveBuffer, 0, pending, pendingLength, count)
                pendingLength += count

                Do While pendingLength >= 2 AndAlso Not _isClosed
                    ' The frame length is the big-endian two-byte prefix; bytes 0x01 0x2C give
                    ' 300, so 302 bytes must be pending before the frame is handled.
                    Dim frameLength As Integer = pending(0) * 256 + pending(1)
                    ' Anything shorter than the 12-byte DNS header cannot be a query, and the
                    ' stream cannot be resynchronised, so the session is closed.
                    If frameLength < 12 Then
                        Close()
                        Return
                    End If
                    ' An incomplete frame stays in the buffer until the next read supplies the
                    ' rest.
                    If pendingLength < 2 + frameLength Then
                        Exit Do
                    End If
                    ' Offset 4 is the first flag byte after the prefix; its top bit (QR) marks a
                    ' response, which a client must not send, so the session ends.
                    If (pending(4) And 128) = 128 Then
                        Close()
                        Return
                    End If

                    ' The message is passed without its length prefix; True marks the TCP path,
                    ' where the UDP caller passes False. A Nothing result means there is no local
                    ' answer.
                    Dim response = DnsServer.BuildResponse(ByteUtils.Slice(pending, 2, frameLength), frameLength, CType(_socket.RemoteEndPoint, IPEndPoint), True)
                    If response IsNot Nothing Then
                        count = response.GetLength()
                        ' The reply is framed with its own big-endian length; e.g. a 300-byte
                        ' response gives prefix bytes 1 and 44 in a 302-byte frame.
                        Dim frame As Byte() = New Byte(count + 1) {}
                        frame(0) = CByte(count >> 8)
                        frame(1) = CByte(count And 255)
                        response.WriteTo(frame, 2)
                        Try
                            Await VarIntReader.SendAsync(_socket, frame, 0, frame.Length)
                        Catch
                            Close()
                            Return
                        End Try
                        If _isClosed Then
                            Return
                        End If
                    ElseIf AppConfig.AppConfig.DnsServForward Then
                        ' The first forwarded query in a session calls Serve, and the session may
                        ' have been closed during that call.
                        If _backupSocket Is Nothing Then
                            Serve()
                            If _isClosed Then
                                Return
                            End If
                        End If
                        ' With DnsServFwCR set, the recursion-desired bit is cleared in the bytes
                        ' that are sent upstream.
                        If AppConfig.AppConfig.DnsServFwCR Then
                            pending(4) = CByte(pending(4) And 254)
                        End If
                        Try
                            ' The frame keeps its prefix because the upstream link is TCP as well;
                            ' its replies come back through ConnectAndRelay, not here.
                            Await VarIntReader.SendAsync(_backupSocket, pending, 0, frameLength + 2)
                        Catch
                            Close()
                            Return
                        End Try
                        If _isClosed Then
                            Return
                        End If
                        _lastActivity = DateTime.UtcNow
                    Else
                        'no upstream, refuse the query
                        pending(4) = CByte(pending(4) Or 128)
                        ' Setting the whole second flag byte to 5 gives reply code 5 (refused) and
                        ' clears the other bits in that byte; with QR set above, the query itself
                        ' is echoed back as the answer.
                        pending(5) = 5
                        Try
                            Await VarIntReader.SendAsync(_socket, pending, 0, frameLength + 2)
                        Catch
                            Close()
                            Return
                        End Try
                        If _isClosed Then
                            Return
                        End If
                    End If

                    ' The handled frame is removed by shifting the rest to the front; Array.Copy
                    ' handles the overlapping ranges, so a second query already read is processed
                    ' in the next pass.
                    pendingLength = pendingLength - 2 - frameLength
                    If pendingLength > 0 Then
                        Array.Copy(pending, frameLength + 2, pending, 0, pendingLength)
                    End If
                Loop
            Loop While Not _isClosed
        End Function

    End Class

    Partial Private NotInheritable Class QueryForwarder

        'receives queries from clients over UDP
        Private Async Function UdpReceive() As Task
            ' One buffer is reused for every datagram, so each reply is built or sent from it
            ' before the next receive overwrites it.
            Dim buffer As Byte() = New Byte(16383) {}
            _receiveSocket = New Socket(AppConfig.AppConfig.ListenEndPoint().AddressFamily, SocketType.Dgram, ProtocolType.Udp)
            Try
                _receiveSocket.Bind(AppConfig.AppConfig.ListenEndPoint())
            Catch ex As Exception
                ' A bind failure after Close is part of shutdown and is not reported.
                If _isClosed Then
                    Return
                End If
                ReportFailure(StringResolver.ResolveString(1776928390) & AppConfig.AppConfig.ListenEndPoint().ToString() & StringResolver.ResolveString(1776933526) & ex.Message)
                Return
            End Try

            If AppConfig.AppConfig.DnsServForward Then
                _sendSocket = New Socket(AppConfig.AppConfig.UpstreamEndPoint().AddressFamily, SocketType.Dgram, ProtocolType.Udp)
                Try
                    ' Binding to the wildcard address of the upstream's family with port 0 lets
                    ' the system choose a local port, and UdpReply reads upstream answers from
                    ' this socket.
                    _sendSocket.Bind(New IPEndPoint(If(AppConfig.AppConfig.UpstreamEndPoint().AddressFamily = AddressFamily.InterNetwork, System.Net.IPAddress.Any, System.Net.IPAddress.IPv6Any), 0))
                Catch ex As Exception
                    If _isClosed Then
                        Return
                    End If
                    ReportFailure(StringResolver.ResolveString(1776928470) & ex.Message)
                    Return
                End Try
                ' UdpReply is started without being awaited, so it runs alongside this receive
                ' loop and shares _sendSocket with it.
                UdpReply()
            End If

            TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776928293) & AppConfig.AppConfig.ListenEndPoint().ToString(), Nothing)
            ClearCache()

            Do
                Dim result As VarIntReader.ReceiveResult
                Try
                    result = Await VarIntReader.ReceiveFromAsync(_receiveSocket, buffer)
                Catch ex As Exception When _isClosed
                    Return
                Catch ex As SocketException When ex.ErrorCode = 10054
                    Continue Do
                Catch ex As SocketException When ex.ErrorCode = 10052
                    Continue Do
                Catch ex As Exception
                    If _isClosed Then
                        Return
                    End If
                    _hasFailed = True
                    TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776928267) & ex.Message, Nothing)
                    Close(False)
                    Return
                End Try
                If _isClosed Then
                    Return
                End If

                ' Datagrams shorter than the 12-byte header are dropped silently.
                If result.ReceivedBytes >= 12 Then
                    'only queries, responses are ignored
                    If (buffer(2) And 128) = 0 Then
                        ' UDP has no length prefix, so the flag bytes sit at offsets 2 and 3 here,
                        ' not 4 and 5 as on the TCP path.
                        Dim response = DnsServer.BuildResponse(buffer, result.ReceivedBytes, CType(result.RemoteEndPoint, IPEndPoint), False)
                        If response IsNot Nothing Then
                            Dim data As Byte() = response.ToArray()
                            Try
                                ' Sends are started without waiting for completion and their
                                ' failures are ignored, so one bad client address cannot stop the
                                ' loop.
                                _receiveSocket.BeginSendTo(data, 0, data.Length, SocketFlags.None, result.RemoteEndPoint, Nothing, Nothing)
                            Catch
                            End Try
                        ElseIf AppConfig.AppConfig.DnsServForward Then
                            ForwardQuery(buffer, result.ReceivedBytes, result.RemoteEndPoint)
                        Else
                            'no upstream, refuse the query
                            buffer(2) = CByte(buffer(2) Or 128)
                            ' As on TCP, QR is set and byte 3 becomes 5, refusing the query; only
                            ' the received length is sent back.
                            buffer(3) = 5
                            Try
                                _receiveSocket.BeginSendTo(ByteUtils.Slice(buffer, 0, result.ReceivedBytes), 0, result.ReceivedBytes, SocketFlags.None, result.RemoteEndPoint, Nothing, Nothing)
                            Catch
                            End Try
                        End If
                    End If
                End If
            Loop
        End Function

        'receives upstream replies and passes them back to the client that asked
        Private Async Function UdpReply() As Task
            Dim buffer As Byte() = New Byte(16383) {}
            Do
                Dim count As Integer
                Try
                    count = Await VarIntReader.ReceiveAsync(_sendSocket, buffer)
                Catch ex As Exception
                    If _isClosed Then
                        Return
                    End If
                    _hasFailed = True
                    TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776928350) & ex.Message, Nothing)
                    Close(False)
                    Return
                End Try
                If _isClosed Then
                    Return
                End If

                ' Only replies of at least header size with QR set are matched; anything else is
                ' ignored.
                If count >= 12 Then
                    If (buffer(2) And 128) <> 0 Then
                        ' The upstream ID is read big-endian, e.g. bytes 0x12 0x34 give 4660, and
                        ' is looked up among forwarded queries; unknown or already answered IDs
                        ' are dropped.
                        Dim id As Integer = buffer(0) * 256 + buffer(1)
                        Dim pending As PendingQuery = Nothing
                        If Not _pendingById.TryGetValue(id, pending) Then
                            Continue Do
                        End If
                        ' Both lookup entries are removed, so a duplicate reply with the same ID
                        ' is ignored afterwards.
                        _pendingByKey.Remove(pending.GetKey())
                        _pendingById.Remove(id)
                        ' The client's own query ID is written back big-endian, e.g. 171 becomes
                        ' bytes 0 and 171.
                        buffer(0) = CByte(pending._clientId >> 8)
                        buffer(1) = CByte(pending._clientId And 255)
                        If AppConfig.AppConfig.DnsServFwCR Then
                            ' This undoes the change made when forwarding: the client's
                            ' recursion-desired bit is restored and the recursion-available bit is
                            ' cleared.
                            buffer(2) = CByte((buffer(2) And 254) Or If(pending._recursionDesired, 1, 0))
                            buffer(3) = CByte(buffer(3) And 127)
                        End If
                        Try
                            ' The reply goes out through the listening socket, so the client
                            ' receives it from the address it queried.
                            _receiveSocket.BeginSendTo(ByteUtils.Slice(buffer, 0, count), 0, count, SocketFlags.None, pending._clientEndPoint, Nothing, Nothing)
                        Catch
                        End Try
                    End If
                End If
            Loop
        End Function

    End Class

    Partial Private NotInheritable Class ClientListener

        'accepts TCP clients, at most 25 sessions at a time
        Private Async Function AcceptLoop() As Task
            _listenSocket = New Socket(AppConfig.AppConfig.ListenEndPoint().AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            Try
                _listenSocket.Bind(AppConfig.AppConfig.ListenEndPoint())
                ' The backlog of 5 only limits connections waiting to be accepted; the session cap
                ' is applied separately below.
                _listenSocket.Listen(5)
            Catch ex As Exception
                ReportFailure(StringResolver.ResolveString(1776928017) & AppConfig.AppConfig.ListenEndPoint().ToString() & StringResolver.ResolveString(1776933526) & ex.Message)
                Return
            End Try

            TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776928097) & AppConfig.AppConfig.ListenEndPoint().ToString(), Nothing)
            ClearCache()

            Dim client As Socket = Nothing
            Do
                Try
                    client = Await VarIntReader.AcceptAsync(_listenSocket)
                Catch ex As Exception
                    If _isClosed Then
                        Return
                    End If
                    _hasFailed = True
                    TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776928439) & ex.Message, Nothing)
                    Close(False)
                    Return
                End Try
                If _isClosed Then
                    Return
                End If

                ' Finished sessions are pruned before counting so that they do not hold any of the
                ' 25 slots; when all 25 are in use, the new connection is closed at once.
                PruneSessions()
                If _sessions.Count >= 25 Then
                    Try
                        client.Close()
                    Catch
                    End Try
                Else
                    _sessions.Add(New ClientSession(client))
                End If
            Loop
        End Function

    End Class

End Class
