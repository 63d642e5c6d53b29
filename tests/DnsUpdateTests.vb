Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

<Collection("Port 53")>
Public Class DnsUpdateTests
    ' Answers every message on 127.0.0.1:53: queries with NOERROR and no records, updates with Code.
    Private Class UpdateResponder
        Inherits DnsResponder
        Friend Code As Byte
        Friend ReadOnly Updates As New List(Of Byte())

        Friend Sub New(code As Byte)
            Me.Code = code
            Answer = Function(data)
                         Dim isUpdate = (data(2) >> 3 And 15) = 5
                         If isUpdate Then SyncLock Updates : Updates.Add(data) : End SyncLock
                         Return New Byte() {data(0), data(1), CByte(data(2) Or &H80), If(isUpdate, Me.Code, CByte(0)), 0, 0, 0, 0, 0, 0, 0, 0}
                     End Function
        End Sub
    End Class

    Private Shared Function NewSet(order As SfoConfig.DnsHostOrder, ParamArray addresses As String()) As SfoConfig.ServerSet
        Dim definition = New SfoConfig.ServerSet With {.ID = Guid.NewGuid(), .Name = "dns", .UseDefaultNotify = False, .DnsHostOrder = order}
        For Each address In addresses
            definition.Servers.Add(New SfoConfig.Server With {.PublicIP = IpAddress.Parse(address), .PollIP = IpAddress.Parse(address)})
        Next
        definition.DnsHostNames.Add(DnsName.Parse("www.example.test", True))
        Return definition
    End Function

    Private Shared Function Run(definition As SfoConfig.ServerSet, method As SfoConfig.DnsUpdateMethod, config As IConfig, Optional rounds As Integer = 1) As MonitorService
        definition.DnsServers.Add(New SfoConfig.DnsServer With {.Host = ObjectReference.Parse("127.0.0.1"), .Method = method, .MethodConfig = config})
        Dim monitor = New MonitorService(definition)
        monitor.Items.ForEach(Sub(item) item._state = ItemState.AlertLevel.Normal)
        For round As Integer = 1 To rounds
            Assert.True(monitor.UpdateDnsAsync(False, CancellationToken.None).Wait(30000))
        Next
        Return monitor
    End Function

    Private Shared Function Status(monitor As MonitorService) As String
        Return monitor.GetDnsStatus().Elements.Cast(Of JhsObject).Single().Members.Values.OfType(Of JhsString).First(Function(v) [Enum].IsDefined(GetType(UpdateStatus), v.Value)).Value
    End Function

    Private Shared Function ReadName(data As Byte(), ByRef position As Integer) As String
        Dim labels As New List(Of String)
        Do While data(position) <> 0
            labels.Add(Text.Encoding.ASCII.GetString(data, position + 1, data(position)))
            position += data(position) + 1
        Loop
        position += 1
        Return String.Join(".", labels)
    End Function

    <Fact>
    Public Sub DnsUpdate_ReplacesTheRecordsInTheZoneSignedWithTsig()
        Using responder As New UpdateResponder(0)
            Dim config = New DnsUpdaterDnsConfig With {.UseTSIG = True, .TSIGAlgo = TSigSigner.Algo.SHA256, .TSIGKeyName = DnsName.Parse("upd.key", True), .TSIGKeyValue = New Byte() {1, 2, 3, 4}}
            Dim monitor = Run(NewSet(SfoConfig.DnsHostOrder.AllResponding, "127.0.0.1", "127.0.0.2"), SfoConfig.DnsUpdateMethod.DNS, config)
            Assert.Equal("Accepted", Status(monitor))
            Dim data = responder.Updates.Single()
            Assert.Equal(New Byte() {0, 1, 0, 0, 0, 3, 0, 2}, data.Skip(4).Take(8))
            Dim position = 12
            Assert.Equal("example.test", ReadName(data, position))
            position += 4
            Assert.Equal("www.example.test", ReadName(data, position))
            Assert.Equal(New Byte() {0, 1, 0, 255, 0, 0, 0, 0, 0, 0}, data.Skip(position).Take(10))
            position += 10
            For Each last In {1, 2}
                Assert.Equal("www.example.test", ReadName(data, position))
                Assert.Equal(New Byte() {0, 1, 0, 1, 0, 0, 0, 120, 0, 4, 127, 0, 0, last}, data.Skip(position).Take(14))
                position += 14
            Next
            Assert.Equal(New Byte() {0, 0, 41}, data.Skip(position).Take(3))
            position += 11
            Assert.Equal("upd.key", ReadName(data, position))
            position += 10
            Assert.Equal("hmac-sha256", ReadName(data, position))
            ' a result reported as failed leaves the name rejected
            Dim state As New ConnectionState With {._hostName = DnsName.Parse("www.example.test", True), ._status = UpdateStatus.Accepted}
            Call New CommandRunner(monitor, monitor.Definition.DnsServers(0), IpAddress.Parse("127.0.0.1"), state, {IpAddress.Parse("127.0.0.1")}, CancellationToken.None).ReportResult(False)
            Assert.Equal(UpdateStatus.Rejected, state._status)
        End Using
    End Sub

    <Fact>
    Public Sub DnsUpdate_RefusedRejectsTheNameAndRaisesOneEvent()
        Dim events = Path.GetTempFileName()
        File.Delete(events)
        Using responder As New UpdateResponder(5)
            Dim definition = NewSet(SfoConfig.DnsHostOrder.FirstResponding, "127.0.0.1")
            definition.Notifiers.Add(New SfoConfig.NotifyHandler With {.ID = Guid.NewGuid(), .Method = SfoConfig.NotifyMethod.CmdLine, .EvDnsUpdateFail = True,
                .MethodConfig = New PluginCmdLineConfig With {.ExecFile = "/bin/sh", .ExecArgs = "-c ""echo x >> " & events & """", .WaitForExit = True}})
            Dim monitor = Run(definition, SfoConfig.DnsUpdateMethod.DNS, New DnsUpdaterDnsConfig(), 2)
            Assert.Equal(2, responder.Updates.Count)
            Assert.Equal("Rejected", Status(monitor))
            Assert.Contains(Logger.GetSnapshot().Elements.Cast(Of JhsObject), Function(entry) entry.GetString("message").Contains("www.example.test"))
            For wait As Integer = 1 To 50
                If File.Exists(events) Then Exit For
                Thread.Sleep(100)
            Next
            Thread.Sleep(500)
            Assert.Equal(1, File.ReadAllLines(events).Length)
        End Using
        File.Delete(events)
    End Sub

    <Fact>
    Public Sub HttpUpdate_SendsTheCredentialsAndIsJudgedBySuccess()
        Dim port = 20000 + New Random().Next(20000)
        Dim listener = New HttpListener With {.AuthenticationSchemes = AuthenticationSchemes.Basic}
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim seen As String = Nothing
        Dim serve = Task.Run(Sub()
                                 Dim context = listener.GetContext()
                                 Dim identity = CType(context.User.Identity, HttpListenerBasicIdentity)
                                 seen = identity.Name & ":" & identity.Password & " " & context.Request.Url.PathAndQuery
                                 context.Response.StatusCode = 200
                                 context.Response.Close()
                             End Sub)
        Dim config = New BaseHttpConfig With {.URL = "http://127.0.0.1:" & port & "/update?h=www", .Authenticate = True, .AuthID = "user", .AuthPW = "secret"}
        Dim monitor = Run(NewSet(SfoConfig.DnsHostOrder.FirstResponding, "127.0.0.1"), SfoConfig.DnsUpdateMethod.Http, config)
        listener.Close()
        Assert.Equal("Accepted", Status(monitor))
        Assert.Equal("user:secret /update?h=www", seen)
    End Sub

    <Fact>
    Public Sub CommandLineUpdate_RunsTheCommandAndJudgesItsExitCode()
        Dim output = Path.GetTempFileName()
        Dim config = New PluginCmdLineConfig With {.ExecFile = "/bin/sh", .ExecArgs = "-c ""echo ran >> " & output & "; exit 3""", .WaitForExit = True, .WaitTime = 10, .ExitCodeComp = 1, .ExitCodeCompTo = 0}
        Dim monitor = Run(NewSet(SfoConfig.DnsHostOrder.FirstResponding, "127.0.0.1"), SfoConfig.DnsUpdateMethod.CmdLine, config)
        Assert.Equal("ran", File.ReadAllText(output).Trim())
        Assert.Equal("Rejected", Status(monitor))
        File.Delete(output)
    End Sub

    <Fact>
    Public Sub SelectAddresses_FollowsTheHostOrderRules()
        Dim definition = NewSet(SfoConfig.DnsHostOrder.FirstResponding, "10.0.0.1", "10.0.0.2", "10.0.0.3")
        definition.Servers(1).RRWeight = 0
        definition.Servers(2).RRWeight = 5
        Dim monitor = New MonitorService(definition)
        Dim pick = Function(order As SfoConfig.DnsHostOrder) As String
                       definition.DnsHostOrder = order
                       Return String.Join(",", monitor.SelectAddresses(False).Select(Function(a) a.ToString()))
                   End Function
        ' None responds: like all up, else the AllFailIP, else nothing.
        Assert.Equal("10.0.0.1", pick(SfoConfig.DnsHostOrder.FirstResponding))
        definition.AllFailLikeAllUp = False
        Assert.Equal("", pick(SfoConfig.DnsHostOrder.FirstResponding))
        definition.AllFailIP = IpAddress.Parse("10.9.9.9")
        Assert.Equal("10.9.9.9", pick(SfoConfig.DnsHostOrder.AllResponding))
        Assert.Empty(monitor.SelectAddresses(True))

        monitor.Items(2)._state = ItemState.AlertLevel.Normal
        Assert.True(monitor.UpdateDnsAsync(False, CancellationToken.None).Wait(5000))
        monitor.Items(0)._state = ItemState.AlertLevel.Normal
        monitor.Items(1)._state = ItemState.AlertLevel.Normal
        Assert.Equal("10.0.0.1", pick(SfoConfig.DnsHostOrder.FirstResponding))
        definition.SkipLow = True
        Assert.Equal("10.0.0.3", pick(SfoConfig.DnsHostOrder.FirstResponding))
        Assert.Equal("10.0.0.1,10.0.0.2,10.0.0.3", pick(SfoConfig.DnsHostOrder.AllResponding))
        Dim rotated = Enumerable.Range(0, 3).Select(Function(i) pick(SfoConfig.DnsHostOrder.SimpleRoundRobin)).ToList()
        Assert.Equal(3, rotated.Distinct().Count())
        Assert.All(Enumerable.Range(0, 20), Sub(i) Assert.NotEqual("10.0.0.2", pick(SfoConfig.DnsHostOrder.WeightedRoundRobin)))
        definition.SkipLow = False
        definition.Servers(0).Disabled = True
        Assert.Equal("10.0.0.2", pick(SfoConfig.DnsHostOrder.FirstResponding))
    End Sub

    <Fact>
    Public Sub TSigSigner_SignsTheMessageAndTheTsigVariables()
        Dim message = New Byte() {&H12, &H34, &H28, 0, 0, 1, 0, 0, 0, 0, 0, 0, 4, 116, 101, 115, 116, 0, 0, 6, 0, 1}
        Dim key = New Byte() {9, 8, 7, 6, 5, 4, 3, 2, 1}
        Dim signed = New TSigSigner(TSigSigner.Algo.SHA1, DnsName.Parse("My.Key", True), key).Sign(message, New Date(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc))
        ' key name, class ANY, TTL 0, hmac-sha1, time 1577836800 (0x5E0BE100), fudge 300, error 0, other length 0
        Dim variables = New Byte() {2, 109, 121, 3, 107, 101, 121, 0, 0, 255, 0, 0, 0, 0, 9, 104, 109, 97, 99, 45, 115, 104, 97, 49, 0, 0, 0, &H5E, &HB, &HE1, 0, 1, 44, 0, 0, 0, 0}
        Dim expected = New HMACSHA1(key).ComputeHash(message.Concat(variables).ToArray())
        Assert.Equal(1, CInt(signed(11)))
        Assert.Equal(message.Skip(12), signed.Skip(12).Take(message.Length - 12))
        Dim tail = signed.Skip(message.Length).ToArray()
        Assert.Equal(New Byte() {2, 109, 121, 3, 107, 101, 121, 0, 0, 250, 0, 255, 0, 0, 0, 0, 0, 11 + 6 + 4 + 20 + 6}, tail.Take(18))
        Assert.Equal(variables.Skip(14).Take(19), tail.Skip(18).Take(19))
        Assert.Equal(expected, tail.Skip(39).Take(20))
        Assert.Equal(New Byte() {&H12, &H34, 0, 0, 0, 0}, tail.Skip(59))
    End Sub
End Class
