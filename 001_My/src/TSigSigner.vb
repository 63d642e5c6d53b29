Imports System.Security.Cryptography

''' <summary>
''' Signs a DNS message with a transaction signature (RFC 2845): an HMAC over the message and the
''' TSIG variables, appended as a TSIG record.
''' </summary>
Friend NotInheritable Class TSigSigner
    Friend Enum Algo
        MD5 = 1
        SHA1 = 2
        SHA256 = 3
    End Enum

    Friend Const Fudge As Integer = 300
    Private ReadOnly _algo As Algo
    Private ReadOnly _keyName As DnsName
    Private ReadOnly _key As Byte()

    Public Sub New(ByVal algo As Algo, ByVal keyName As DnsName, ByVal key As Byte())
        _algo = algo
        _keyName = keyName
        _key = key
    End Sub

    Friend Shared Function AlgorithmName(ByVal algo As Algo) As DnsName
        Select Case algo
            Case Algo.MD5
                Return DnsName.Parse("hmac-md5.sig-alg.reg.int", True)
            Case Algo.SHA1
                Return DnsName.Parse("hmac-sha1", True)
            Case Else
                Return DnsName.Parse("hmac-sha256", True)
        End Select
    End Function

    Private Function CreateHmac() As HMAC
        Select Case _algo
            Case Algo.MD5
                Return New HMACMD5(_key)
            Case Algo.SHA1
                Return New HMACSHA1(_key)
            Case Else
                Return New HMACSHA256(_key)
        End Select
    End Function

    ''' <summary>
    ''' Returns the message with the TSIG record appended and the additional count raised by one.
    ''' </summary>
    Friend Function Sign(ByVal message As Byte(), ByVal signedAt As Date) As Byte()
        Dim keyName = DnsName.Parse(_keyName.ToString(False).ToLowerInvariant(), True).ToWire()
        Dim algName = AlgorithmName(_algo).ToWire()
        Dim seconds = CLng((signedAt.ToUniversalTime() - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
        Dim time = New Byte() {CByte(seconds >> 40 And 255), CByte(seconds >> 32 And 255), CByte(seconds >> 24 And 255), CByte(seconds >> 16 And 255), CByte(seconds >> 8 And 255), CByte(seconds And 255)}

        Dim writer = New PacketWriter()
        writer.WriteBytes(message)
        writer.WriteBytes(keyName)
        writer.WriteBytes(New Byte() {0, 255, 0, 0, 0, 0})
        writer.WriteBytes(algName)
        writer.WriteBytes(time)
        writer.WriteBytes(New Byte() {CByte(Fudge >> 8), CByte(Fudge And 255), 0, 0, 0, 0})
        Dim mac As Byte()
        Using hmac = CreateHmac()
            mac = hmac.ComputeHash(writer.ToArray())
        End Using

        writer = New PacketWriter()
        writer.WriteBytes(algName)
        writer.WriteBytes(time)
        writer.WriteBytes(New Byte() {CByte(Fudge >> 8), CByte(Fudge And 255), CByte(mac.Length >> 8), CByte(mac.Length And 255)})
        writer.WriteBytes(mac)
        writer.WriteBytes(New Byte() {message(0), message(1), 0, 0, 0, 0})
        Dim rdata = writer.ToArray()

        Dim signed = CType(message.Clone(), Byte())
        Dim count = (CInt(signed(10)) << 8) + signed(11) + 1
        signed(10) = CByte(count >> 8)
        signed(11) = CByte(count And 255)
        writer = New PacketWriter()
        writer.WriteBytes(signed)
        writer.WriteBytes(keyName)
        writer.WriteBytes(New Byte() {0, 250, 0, 255, 0, 0, 0, 0, CByte(rdata.Length >> 8), CByte(rdata.Length And 255)})
        writer.WriteBytes(rdata)
        Return writer.ToArray()
    End Function
End Class
