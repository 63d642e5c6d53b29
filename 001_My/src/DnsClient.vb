Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Sends one DNS query over UDP and hands back the reply for reading.
''' </summary>
Friend NotInheritable Class DnsClient
    Private Const TimeoutSeconds As Integer = 5

    Friend Class Envelope(Of T)
        Friend Value As T
        Friend ErrorMessage As String
        Friend IsAuthoritative As Boolean
    End Class

    Friend Shared Async Function QueryAsync(ByVal server As IpAddress, ByVal name As DnsName, ByVal type As AppConfig.DnsRecordType, ByVal recursionDesired As Boolean, Optional ByVal port As Integer = 53) As Task(Of Envelope(Of DnsMessageReader))
        Dim result As New Envelope(Of DnsMessageReader)
        Dim id As Integer = AppConfig.Random.Next(0, 65536)
        Dim query As New List(Of Byte) From {CByte(id >> 8), CByte(id And 255), CByte(If(recursionDesired, 1, 0)), 0, 0, 1, 0, 0, 0, 0, 0, 0}
        query.AddRange(name.ToWire())
        query.AddRange({CByte(CInt(type) >> 8), CByte(CInt(type) And 255), 0, 1})
        Dim data As Byte() = query.ToArray()
        Try
            Using client As New UdpClient(server.GetAddressFamily())
                client.Connect(New IPEndPoint(server.ToIPAddress(), port))
                Await client.SendAsync(data, data.Length)
                Dim deadline As Date = Date.UtcNow.AddSeconds(TimeoutSeconds)
                Do
                    Dim remaining As Integer = CInt(Math.Ceiling(deadline.Subtract(Date.UtcNow).TotalSeconds))
                    If remaining <= 0 Then Throw New TimeoutException()
                    Dim reply As UdpReceiveResult = Await AsyncHelpers.StartAsync(client.ReceiveAsync(), remaining)
                    Dim reader As New DnsMessageReader(reply.Buffer)
                    ' Replies to other queries (another ID or not a response) are passed over.
                    If reader.IsValid() AndAlso reader.GetId() = id AndAlso reader.IsResponse() Then
                        result.Value = reader
                        result.IsAuthoritative = reader.IsAuthoritative()
                        Return result
                    End If
                Loop
            End Using
        Catch ex As TimeoutException
            result.ErrorMessage = "No reply within " & CStr(TimeoutSeconds) & " seconds"
        Catch ex As Exception
            result.ErrorMessage = ex.Message
        End Try
        Return result
    End Function
End Class

''' <summary>
''' Reads a DNS message: header, response code, section counts, names (with compression) and the
''' integer and byte fields of its records.
''' </summary>
Friend NotInheritable Class DnsMessageReader
    Friend Enum DnsResponseCode
        NoError = 0
        FormatError = 1
        ServerFailure = 2
        NameError = 3
        NotImplemented = 4
        Refused = 5
        YXDomain = 6
        YXRRSet = 7
        NXRRSet = 8
        NotAuth = 9
        NotZone = 10
    End Enum

    Private ReadOnly _data As Byte()
    Private _position As Integer

    Friend Sub New(ByVal data As Byte())
        _data = data
        _position = 12
    End Sub

    Friend Function IsValid() As Boolean
        Return _data.Length >= 12
    End Function

    Friend Function GetId() As Integer
        Return (CInt(_data(0)) << 8) Or _data(1)
    End Function

    Friend Function IsResponse() As Boolean
        Return (_data(2) And &H80) <> 0
    End Function

    Friend Function IsAuthoritative() As Boolean
        Return (_data(2) And &H4) <> 0
    End Function

    Friend Function IsTruncated() As Boolean
        Return (_data(2) And &H2) <> 0
    End Function

    Friend Function GetResponseCode() As DnsResponseCode
        Return CType(_data(3) And &HF, DnsResponseCode)
    End Function

    ''' <summary>
    ''' 0 question, 1 answer, 2 authority, 3 additional.
    ''' </summary>
    Friend Function GetSectionCount(ByVal section As Integer) As Integer
        Return (CInt(_data(4 + section * 2)) << 8) Or _data(5 + section * 2)
    End Function

    ''' <summary>
    ''' Puts the reader at the first entry of the section, passing over the ones before it.
    ''' False when the message ends or a name is malformed on the way.
    ''' </summary>
    Friend Function ValidateResponse(ByVal section As Integer) As Boolean
        Dim skipped As String = Nothing
        _position = 12
        For current As Integer = 0 To section - 1
            For index As Integer = 1 To GetSectionCount(current)
                If Not ReadDomainName(skipped, False) Then Return False
                If current = 0 Then
                    If GetRemaining() < 4 Then Return False
                    _position += 4
                Else
                    If GetRemaining() < 10 Then Return False
                    _position += 8
                    Dim length As Integer = ReadUInt16()
                    If GetRemaining() < length Then Return False
                    _position += length
                End If
            Next
        Next
        Return _position <= _data.Length
    End Function

    ''' <summary>
    ''' Reads the name at the reader's place and moves past it. Compression pointers are followed;
    ''' full adds the trailing dot.
    ''' </summary>
    Friend Function ReadDomainName(ByRef name As String, ByVal full As Boolean) As Boolean
        Dim builder As New System.Text.StringBuilder()
        Dim position As Integer = _position
        Dim afterPointer As Integer = -1
        Dim jumps As Integer = 0
        Do
            If position >= _data.Length Then Return False
            Dim length As Integer = _data(position)
            If length = 0 Then
                position += 1
                Exit Do
            ElseIf (length And &HC0) = &HC0 Then
                If position + 1 >= _data.Length Then Return False
                jumps += 1
                If jumps > 64 Then Return False
                If afterPointer < 0 Then afterPointer = position + 2
                position = ((length And &H3F) << 8) Or _data(position + 1)
            ElseIf (length And &HC0) <> 0 Then
                Return False
            Else
                If position + 1 + length > _data.Length Then Return False
                If builder.Length > 0 Then builder.Append("."c)
                builder.Append(System.Text.Encoding.ASCII.GetString(_data, position + 1, length))
                position += 1 + length
            End If
        Loop
        _position = If(afterPointer >= 0, afterPointer, position)
        If full Then builder.Append("."c)
        name = builder.ToString()
        Return True
    End Function

    Friend Function GetRemaining() As Integer
        Return _data.Length - _position
    End Function

    Friend Function ReadUInt16() As Integer
        Dim value As Integer = (CInt(_data(_position)) << 8) Or _data(_position + 1)
        _position += 2
        Return value
    End Function

    Friend Function ReadInt32() As Integer
        Dim value As Integer = (CInt(_data(_position)) << 24) Or (CInt(_data(_position + 1)) << 16) Or (CInt(_data(_position + 2)) << 8) Or _data(_position + 3)
        _position += 4
        Return value
    End Function

    Friend Sub Skip(ByVal count As Integer)
        _position += count
    End Sub

    Friend Function ReadBytes(ByVal count As Integer) As Byte()
        Dim value(count - 1) As Byte
        Array.Copy(_data, _position, value, 0, count)
        _position += count
        Return value
    End Function

    ''' <summary>
    ''' The name of a response code, as the poll's failure message shows it next to the number.
    ''' </summary>
    Friend Shared Function GetRecordTypeName(ByVal code As Byte) As String
        Return CType(code, DnsResponseCode).ToString()
    End Function
End Class
