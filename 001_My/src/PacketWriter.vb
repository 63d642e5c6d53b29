Imports System.IO

''' <summary>
''' Builds a byte packet. Numbers are big-endian except var-ints, which are written 7 bits a byte,
''' low bits first, with the high bit set while more bytes follow. PacketReader reads the same forms
''' back.
''' </summary>
Friend NotInheritable Class PacketWriter
    Private ReadOnly _stream As New MemoryStream()

    Public Sub New()
    End Sub

    Public Sub WriteByte(ByVal value As Byte)
        _stream.WriteByte(value)
    End Sub

    Public Sub WriteBytes(ByVal bytes As Byte())
        _stream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub WriteVarInt(ByVal value As Integer)
        Dim rest As Long = value And &HFFFFFFFFL
        Do
            Dim low As Byte = CByte(rest And 127)
            rest >>= 7
            If rest = 0 Then
                WriteByte(low)
                Exit Do
            End If
            WriteByte(CByte(low Or 128))
        Loop
    End Sub

    Public Sub WriteInt32(ByVal value As Integer)
        WriteByte(CByte((value >> 24) And 255))
        WriteByte(CByte((value >> 16) And 255))
        WriteByte(CByte((value >> 8) And 255))
        WriteByte(CByte(value And 255))
    End Sub

    Public Sub WriteString(ByVal value As String)
        Dim bytes As Byte() = Utf8Codec.EncodeUtf8(value)
        WriteVarInt(bytes.Length)
        WriteBytes(bytes)
    End Sub

    Public Sub WriteDate(ByVal value As Date)
        Dim ticks As Long = value.Ticks
        For shift As Integer = 56 To 0 Step -8
            WriteByte(CByte((ticks >> shift) And 255))
        Next
    End Sub

    Public Sub WriteGuid(ByVal value As Guid)
        WriteBytes(value.ToByteArray())
    End Sub

    Public Sub WriteAddress(ByVal address As IpAddress)
        Dim bytes As Byte() = address.GetBytes()
        WriteByte(CByte(bytes.Length))
        WriteBytes(bytes)
    End Sub

    Public Function ToArray() As Byte()
        Return _stream.ToArray()
    End Function
End Class

''' <summary>
''' Reads what PacketWriter writes. Reading past the end throws EndOfStreamException.
''' </summary>
Friend NotInheritable Class PacketReader
    Private ReadOnly _data As Byte()
    Private _position As Integer

    Public Sub New(ByVal data As Byte())
        _data = data
    End Sub

    Public Function Remaining() As Integer
        Return _data.Length - _position
    End Function

    Public Function ReadByte() As Byte
        Return ReadBytes(1)(0)
    End Function

    Public Function ReadAddress() As IpAddress
        Return IpAddress.FromBytes(ReadBytes(ReadByte()))
    End Function

    ''' <summary>Reads a name in wire form: labels with a length byte each, ending with 0.</summary>
    Public Function ReadDnsName() As DnsName
        Dim labels As New List(Of String)
        Do
            Dim length As Byte = ReadByte()
            If length = 0 Then Exit Do
            labels.Add(System.Text.Encoding.ASCII.GetString(ReadBytes(length)))
        Loop
        Return New DnsName(labels.ToArray())
    End Function

    Public Function ReadVarInt() As Integer
        Dim value As Integer = 0
        Dim shift As Integer = 0
        Do
            Dim b As Byte = ReadByte()
            value = value Or ((CInt(b) And 127) << shift)
            shift += 7
            If (b And 128) = 0 Then Return value
        Loop
    End Function

    Public Function ReadInt32() As Integer
        Dim b As Byte() = ReadBytes(4)
        Return (CInt(b(0)) << 24) Or (CInt(b(1)) << 16) Or (CInt(b(2)) << 8) Or b(3)
    End Function

    Public Function ReadString() As String
        Return Utf8Codec.DecodeUtf8(ReadBytes(ReadVarInt()))
    End Function

    Public Function ReadDate() As Date
        Dim ticks As Long = 0
        For Each b As Byte In ReadBytes(8)
            ticks = (ticks << 8) Or b
        Next
        Return New Date(ticks)
    End Function

    Public Function ReadGuid() As Guid
        Return New Guid(ReadBytes(16))
    End Function

    Public Function ReadBytes(ByVal count As Integer) As Byte()
        If count < 0 OrElse count > Remaining() Then Throw New EndOfStreamException()
        Dim result(count - 1) As Byte
        Array.Copy(_data, _position, result, 0, count)
        _position += count
        Return result
    End Function
End Class

Friend NotInheritable Class Utf8Codec
    Public Shared Function EncodeUtf8(ByVal text As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(text)
    End Function

    Public Shared Function DecodeUtf8(ByVal bytes As Byte()) As String
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function

    Public Shared Function DecodeUtf8Range(ByVal bytes As Byte(), ByVal index As Integer, ByVal count As Integer) As String
        Return System.Text.Encoding.UTF8.GetString(bytes, index, count)
    End Function
End Class
