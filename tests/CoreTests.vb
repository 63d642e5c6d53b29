Imports System.IO

Public Class CoreTests

    <Fact>
    Public Sub IpV4ParsesAndRejects()
        Dim ip = IpAddress.Parse("192.168.1.10")
        Assert.Equal(New Byte() {192, 168, 1, 10}, ip.GetBytes())
        Assert.Equal(4, ip.GetIpVersion())
        Assert.Equal("192.168.1.10", ip.ToString())
        For Each bad In {"", "1.2.3", "1.2.3.256", "1.2.3.4.5", "1..2.3", "a.b.c.d", "1.2.3.4 "}
            Dim result As IpAddress = Nothing
            Assert.False(IpAddress.TryParse(bad, result), bad)
        Next
    End Sub

    <Fact>
    Public Sub IpV6ParsesFormatsAndRejects()
        Assert.Equal("2001:db8::1", IpAddress.Parse("2001:0DB8:0:0:0:0:0:1").ToString())
        Assert.Equal("::", IpAddress.Parse("::").ToString())
        Assert.Equal("1:0:0:2::3", IpAddress.Parse("1:0:0:2:0:0:0:3").ToString())
        Assert.Equal("fe80::1:0:0:1", IpAddress.Parse("fe80:0:0:0:1:0:0:1").ToString())
        Dim mapped = IpAddress.Parse("::ffff:10.0.0.1")
        Assert.Equal(6, mapped.IpVersion)
        Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 255, 255, 10, 0, 0, 1}, mapped.GetBytes())
        For Each bad In {"1::2::3", "12345::", "1:2:3:4:5:6:7:8:9", "1:2:3:4:5:6:7", ":::", "::g", ":1::", "1:2:3:4:5:6:7:8::", "::1.2.3"}
            Dim result As IpAddress = Nothing
            Assert.False(IpAddress.TryParse(bad, result), bad)
        Next
    End Sub

    <Fact>
    Public Sub IpOrderingAndEquality()
        Dim list = {"::1", "10.0.0.10", "10.0.0.2", "1.2.3.4"}.Select(Function(s) IpAddress.Parse(s)).ToList()
        list.Sort()
        Assert.Equal({"1.2.3.4", "10.0.0.2", "10.0.0.10", "::1"}, list.Select(Function(a) a.ToString()).ToArray())
        Assert.True(IpAddress.Parse("::0:1") = IpAddress.Parse("::1"))
        Assert.True(IpAddress.Parse("::1") <> Nothing)
        Assert.Equal(IpAddress.Parse("::1").GetHashCode(), IpAddress.Parse("0::0:1").GetHashCode())
    End Sub

    <Fact>
    Public Sub DnsNameParsesAndRejects()
        Dim name = DnsName.Parse("www.Example.com.", False)
        Assert.Equal(3, name.LabelCount())
        Assert.Equal("www.Example.com", name.ToString())
        Assert.Equal("www.Example.com.", name.ToFullName())
        Assert.True(DnsName.Parse("_sip._tcp.example.com", True) IsNot Nothing)
        Assert.True(DnsName.Parse("*.example.com", True) IsNot Nothing)
        Dim result As DnsName = Nothing
        For Each bad In {"_sip.example.com", "*.example.com"}
            Assert.False(DnsName.TryParse(bad, result, False), bad)
        Next
        For Each bad In {"", "a..b", ".a", "a b.com", New String("x"c, 64) & ".com", String.Join(".", Enumerable.Repeat(New String("x"c, 62), 4)) & ".ab"}
            Assert.False(DnsName.TryParse(bad, result, True), bad)
        Next
        Assert.True(DnsName.TryParse(New String("x"c, 63) & ".com", result, True))
    End Sub

    <Fact>
    Public Sub DnsNameOrderingAndSubNames()
        Dim canonical = {"example", "a.example", "yljkjljk.a.example", "Z.a.example", "zABC.a.EXAMPLE", "z.example", "*.z.example"}
        Dim list = canonical.Reverse().Select(Function(s) DnsName.Parse(s, True)).ToList()
        list.Sort()
        Assert.Equal(canonical, list.Select(Function(n) n.ToString()).ToArray())
        Dim host = DnsName.Parse("www.Example.COM", True)
        Dim zone = DnsName.Parse("example.com.", True)
        Assert.True(host.IsSubNameOf(zone) AndAlso zone.IsSubNameOf(zone))
        Assert.False(zone.IsSubNameOf(host) OrElse host.IsSubNameOf(DnsName.Parse("ample.com", True)))
        Assert.Equal("www", host.SubName(0, host.LabelCount() - zone.LabelCount()).ToString())
        Assert.True(DnsName.Parse("EXAMPLE.com", True) = zone)
        Assert.Equal(New Byte() {1, 97, 2, 98, 99, 0}, DnsName.Parse("a.bc", True).ToWire())
    End Sub

    <Fact>
    Public Sub ByteUtilsConvertAndCompare()
        Dim bytes As Byte() = Nothing
        Assert.True(ByteUtils.TryHexToBytes("0aFF7f", bytes))
        Assert.Equal(New Byte() {10, 255, 127}, bytes)
        For Each bad In {"", "abc", "zz", "0g"}
            Assert.False(ByteUtils.TryHexToBytes(bad, bytes), bad)
            Assert.Equal(3, bytes.Length)
        Next
        Dim index = 1
        Assert.Equal(300, ByteUtils.ReadVarInt(New Byte() {9, 172, 2, 9}, index))
        Assert.Equal(3, index)
        Assert.False(ByteUtils.BytesEqual(New Byte() {1, 2}, New Byte() {1, 2, 3}))
        Assert.True(ByteUtils.BytesEqual(New Byte() {}, New Byte() {}))
        Assert.Equal(New Byte() {2, 3}, ByteUtils.Slice(New Byte() {1, 2, 3, 4}, 1, 2))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, ByteUtils.ConcatThreeArrays(New Byte() {1}, New Byte() {2, 3}, New Byte() {4, 5}))
    End Sub

    <Fact>
    Public Async Function VarIntReaderDecodesAndStopsAtEnd() As Task
        Using stream As New MemoryStream(New Byte() {172, 2, 5, 1, 2, 3})
            Assert.Equal(300, Await VarIntReader.ReadVarIntAsync(stream))
            Assert.Equal(5, Await VarIntReader.ReadVarIntAsync(stream))
            Assert.Equal(New Byte() {1, 2}, Await VarIntReader.ReadBytesAsync(stream, 2))
            Await Assert.ThrowsAsync(Of EndOfStreamException)(Function() VarIntReader.ReadBytesAsync(stream, 2))
        End Using
        Using stream As New MemoryStream(New Byte() {128})
            Await Assert.ThrowsAsync(Of EndOfStreamException)(Function() VarIntReader.ReadVarIntAsync(stream))
        End Using
    End Function

    <Fact>
    Public Async Function PacketWriterRoundTripsThroughHp() As Task
        Dim writer As New PacketWriter()
        Call New ObjectReference(IpAddress.Parse("2001:db8::5")).WriteTo(writer)
        Call New ObjectReference(DnsName.Parse("Host.example.com", True)).WriteTo(writer)
        writer.WriteVarInt(300)
        writer.WriteString("grüße")
        writer.WriteInt32(-2)
        writer.WriteDate(New Date(2024, 2, 29, 13, 14, 15))
        Dim id = Guid.NewGuid()
        writer.WriteGuid(id)
        Dim data = writer.ToArray()

        Dim reader As New PacketReader(data)
        Assert.Equal("2001:db8::5", ObjectReference.Read(reader).ToFullName())
        Assert.Equal("Host.example.com.", ObjectReference.Read(reader).ToFullName())
        Dim rest = reader.Remaining()
        Using stream As New MemoryStream(data, data.Length - rest, rest)
            Assert.Equal(300, Await VarIntReader.ReadVarIntAsync(stream))
        End Using
        Assert.Equal(300, reader.ReadVarInt())
        Assert.Equal("grüße", reader.ReadString())
        Assert.Equal(-2, reader.ReadInt32())
        Assert.Equal(New Date(2024, 2, 29, 13, 14, 15), reader.ReadDate())
        Assert.Equal(id, reader.ReadGuid())
        Assert.Equal(0, reader.Remaining())
        Assert.Throws(Of EndOfStreamException)(Function() reader.ReadByte())
    End Function

    <Fact>
    Public Sub SyncContextRunsLaterPostsAfterACallbackThrows()
        Dim context As New SingleThreadSyncContext()
        Dim before = Threading.SynchronizationContext.Current
        Assert.Throws(Of InvalidOperationException)(Sub() context.Post(Sub(state) Throw New InvalidOperationException(), Nothing))
        Assert.Same(before, Threading.SynchronizationContext.Current)
        Dim ran = False
        context.Post(Sub(state) ran = True, Nothing)
        Assert.True(ran)
    End Sub

End Class
