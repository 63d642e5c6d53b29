' Sends one update made of a zone, a host name, a TTL and a list of addresses, in one of two ways.
' TcpExchange writes a binary request over TCP to _address on _config.Port and signs it with SHA-1
' over the body, _config.Key and a challenge from the server. BatchQuery sends text commands one
' after another through RunCommandAsync. Both read the update from IRequestHandler.RequestContext
' and take the address type from the first address only.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Partial Public NotInheritable Class TcpProbeClient
    Implements IRequestHandler

    ''' <summary>
    ''' The steps run in a fixed order: connect, read an 8-byte greeting, read a 16-byte challenge,
    ''' send the signed request, then read a length-prefixed reply. Every failure sets Message and
    ''' jumps to CloseSocket, so Successful stays False unless the status byte is 0.
    ''' </summary>
    Private Async Function TcpExchange(ByVal update As IRequestHandler.RequestContext) As Task(Of CheckOutcome)
        Dim result = New CheckOutcome()
        result.Successful = False
        Dim socket As Socket = Nothing

        Try
            socket = New Socket(_address.GetAddressFamily(), SocketType.Stream, ProtocolType.Tcp)
            Await VarIntReader.ConnectAsync(socket, New IPEndPoint(_address.ToIPAddress(), _config.Port))
        Catch ex As Exception
            result.Message = StringResolver.ResolveString(1776927540) + ex.Message
            GoTo CloseSocket
        End Try

        Dim buffer As Byte()
        Try
            ' Each receive goes through AsyncHelpers.StartAsync with 10. A TimeoutException there
            ' gets its own message, separate from other receive errors.
            buffer = Await AsyncHelpers.StartAsync(VarIntReader.ReceiveExactAsync(socket, 8), 10)
        Catch ex As TimeoutException
            result.Message = StringResolver.ResolveString(1776927513)
            GoTo CloseSocket
        Catch ex As Exception
            result.Message = StringResolver.ResolveString(1776927575) + ex.Message
            GoTo CloseSocket
        End Try

        ' The first seven greeting bytes must match a fixed ASCII text and the eighth must be 1;
        ' otherwise the exchange stops before the challenge is read.
        If Encoding.ASCII.GetString(buffer, 0, 7) <> StringResolver.ResolveString(1776929959) Then
            result.Message = StringResolver.ResolveString(1776929961)
            GoTo CloseSocket
        End If

        If buffer(7) <> 1 Then
            result.Message = StringResolver.ResolveString(1776930022) + CStr(buffer(7)) + StringResolver.ResolveString(1776930014)
            GoTo CloseSocket
        End If

        Dim challenge As Byte()
        Try
            ' The 16 challenge bytes are never sent back; they only enter the hash, which ties the
            ' signature to this connection.
            challenge = Await AsyncHelpers.StartAsync(VarIntReader.ReceiveExactAsync(socket, 16), 10)
        Catch ex As TimeoutException
            result.Message = StringResolver.ResolveString(1776927513)
            GoTo CloseSocket
        Catch ex As Exception
            result.Message = StringResolver.ResolveString(1776927575) + ex.Message
            GoTo CloseSocket
        End Try

        Dim writer = New PacketWriter()
        Dim text = update._zone.ToString()
        ' Each name is written as a one-byte length followed by its ASCII bytes. CByte throws
        ' OverflowException above 255, and nothing in the packet building catches it.
        writer.WriteByte(CByte(text.Length))
        writer.WriteBytes(Encoding.ASCII.GetBytes(text))
        ' When the counts from LabelCount() match, the host part is written as length 0.
        If update._hostName.LabelCount() = update._zone.LabelCount() Then
            writer.WriteByte(0)
        Else
            ' The host part is made of the leading labels that the zone does not cover. For
            ' example, 4 host labels and 2 zone labels give SubName(0, 2).
            text = update._hostName.SubName(0, update._hostName.LabelCount() - update._zone.LabelCount()).ToString()
            writer.WriteByte(CByte(text.Length))
            writer.WriteBytes(Encoding.ASCII.GetBytes(text))
        End If
        ' _ttl as 4 bytes, high byte first, e.g. 3600 gives 00 00 0E 10.
        writer.WriteByte(CByte(update._ttl >> 24))
        writer.WriteByte(CByte(update._ttl >> 16 And 255))
        writer.WriteByte(CByte(update._ttl >> 8 And 255))
        writer.WriteByte(CByte(update._ttl And 255))
        ' The type byte comes only from the first address, so _addresses must hold at least one.
        writer.WriteByte(CByte(update._addresses(0).GetIpVersion()))
        ' The count is a single byte, so more than 255 addresses make CByte throw. The address
        ' bytes follow each other with no separator.
        writer.WriteByte(CByte(update._addresses.Length))
        For i As Integer = 0 To update._addresses.Length - 1
            writer.WriteBytes(update._addresses(i).GetBytes())
        Next
        Dim body = writer.ToArray()

        ' The hash input is the body, then the UTF-8 key, then the challenge. The key itself never
        ' goes on the wire, only the 20-byte SHA-1 digest.
        writer = New PacketWriter()
        writer.WriteBytes(body)
        writer.WriteBytes(Utf8Codec.EncodeUtf8(_config.Key))
        writer.WriteBytes(challenge)
        Dim sha = SHA1.Create()
        Dim hash = sha.ComputeHash(writer.ToArray())

        ' The big-endian length counts its own two bytes. For example, a 30-byte body and a
        ' 20-byte hash give 2+30+20 = 52, written as 00 34.
        Dim length = 2 + body.Length + hash.Length
        writer = New PacketWriter()
        writer.WriteByte(CByte(length >> 8))
        writer.WriteByte(CByte(length And 255))
        writer.WriteBytes(body)
        writer.WriteBytes(hash)
        buffer = writer.ToArray()

        Try
            Await VarIntReader.SendAsync(socket, buffer, 0, buffer.Length)
        Catch ex As Exception
            result.Message = StringResolver.ResolveString(1776929814) + ex.Message
            GoTo CloseSocket
        End Try

        Try
            buffer = Await AsyncHelpers.StartAsync(VarIntReader.ReceiveExactAsync(socket, 2), 10)
        Catch ex As TimeoutException
            result.Message = StringResolver.ResolveString(1776927513)
            GoTo CloseSocket
        Catch ex As Exception
            result.Message = StringResolver.ResolveString(1776927575) + ex.Message
            GoTo CloseSocket
        End Try

        ' The reply uses the same self-counting length, so only length - 2 more bytes are read.
        ' For example, 00 05 means three more bytes.
        length = (CInt(buffer(0)) << 8) + buffer(1)

        Try
            buffer = Await AsyncHelpers.StartAsync(VarIntReader.ReceiveExactAsync(socket, length - 2), 10)
        Catch ex As TimeoutException
            result.Message = StringResolver.ResolveString(1776927513)
            GoTo CloseSocket
        Catch ex As Exception
            result.Message = StringResolver.ResolveString(1776927575) + ex.Message
            GoTo CloseSocket
        End Try

        ' Status byte: 0 success, 3 carries UTF-8 text after it. Unlisted values fail with the
        ' status in the message.
        Select Case buffer(0)
            Case 0
                result.Successful = True
            Case 1
                result.Message = StringResolver.ResolveString(1776929914)
            Case 2
                result.Message = StringResolver.ResolveString(1776930209)
            Case 3
                ' The bytes after the status are decoded as UTF-8 and become the message.
                result.Message = Encoding.UTF8.GetString(buffer, 1, buffer.Length - 1)
            Case Else
                result.Message = StringResolver.ResolveString(1776930294) + CStr(buffer(0)) + StringResolver.ResolveString(1776933550)
        End Select

' Every path ends here. Close errors are swallowed, including the case where the Socket
' constructor threw and socket is still Nothing.
CloseSocket:
        Try
            socket.Close()
        Catch
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Each RunCommandAsync call is awaited before the next. The first response whose qb() is False
    ''' ends the method with response.pz appended, and commands that already ran are not undone.
    ''' </summary>
    Private Async Function BatchQuery(ByVal update As IRequestHandler.RequestContext) As Task(Of CheckOutcome)
        ' Only the first address's GetIpVersion() chooses the record type for all commands.
        Dim recordType = If(update._addresses(0).GetIpVersion() = 6, StringResolver.ResolveString(1776928595), StringResolver.ResolveString(1776928619))
        ' TcpExchange compares label counts, but this line uses reference equality (Is), so only
        ' the very _zone object gets the fixed host text; any other name uses its leading labels
        ' outside the zone.
        Dim host = If(update._zone Is update._hostName, StringResolver.ResolveString(1776927239), update._hostName.SubName(0, update._hostName.LabelCount() - update._zone.LabelCount()).ToString())

        ' The first command carries the zone and host, and the second adds the record type. After
        ' that, each address gets its own command with TTL, type and address.
        Dim response = Await RunCommandAsync(StringResolver.ResolveString(1776927247) + update._zone.ToString() + StringResolver.ResolveString(1776934241) + host + StringResolver.ResolveString(1776927354))
        If Not response.qb() Then
            Return New CheckOutcome With {.Successful = False, .Message = StringResolver.ResolveString(1776927338) + response.pz}
        End If

        response = Await RunCommandAsync(StringResolver.ResolveString(1776927247) + update._zone.ToString() + StringResolver.ResolveString(1776934241) + host + StringResolver.ResolveString(1776934241) + recordType + StringResolver.ResolveString(1776927674))
        If Not response.qb() Then
            Return New CheckOutcome With {.Successful = False, .Message = StringResolver.ResolveString(1776927648) + recordType + StringResolver.ResolveString(1776927631) + response.pz}
        End If

        ' Addresses are sent in array order, and a failure on one skips the rest.
        For Each address In update._addresses
            response = Await RunCommandAsync(StringResolver.ResolveString(1776927742) + update._zone.ToString() + StringResolver.ResolveString(1776934241) + host + StringResolver.ResolveString(1776934241) + CStr(update._ttl) + StringResolver.ResolveString(1776934241) + recordType + StringResolver.ResolveString(1776934241) + address.ToString())
            If Not response.qb() Then
                Return New CheckOutcome With {.Successful = False, .Message = StringResolver.ResolveString(1776927724) + recordType + StringResolver.ResolveString(1776927687) + address.ToString() + StringResolver.ResolveString(1776933993) + response.pz}
            End If
        Next

        Return New CheckOutcome With {.Successful = True}
    End Function

End Class
