Imports System.IO
Imports System.Xml

Public Class ConfigTests

    <Fact>
    Public Sub JsonTextRoundTripAndParseError()
        Dim text = "{""a"":1,""b"":[true,false,null,-2.5],""c"":""q\""b\\n\n"",""d"":{},""e"":[]}"
        Dim v = JhsValue.Parse(text)
        Assert.Equal(text, v.Serialize(False, 0))
        Dim pretty = v.Serialize(True, 0)
        Assert.Contains(vbCrLf, pretty)
        Assert.Equal(text, JhsValue.Parse(pretty).Serialize(False, 0))
        Dim o = DirectCast(v, JhsObject)
        Assert.Equal("q""b\n" & vbLf, o.GetString("c"))
        Assert.Equal(7, o.GetInt("x", 7))
        Assert.Throws(Of KeyNotFoundException)(Function() o.GetInt("x"))

        Dim bad As JhsValue = Nothing
        Assert.False(JhsValue.TryParse("{""a"":1,}", bad))
        Assert.False(JhsValue.TryParse("""open", bad))
        Dim ex = Assert.Throws(Of FormatException)(Function() JhsValue.Parse("[1 2]"))
        Assert.Contains("3", ex.Message)
    End Sub

    Private Shared Function Notifier(method As SfoConfig.NotifyMethod, config As IConfig) As SfoConfig.NotifyHandler
        Return New SfoConfig.NotifyHandler With {.Method = method, .MethodConfig = config, .EvServerDown = True, .EvGeneral = True, .Notes = "n"}
    End Function

    Private Shared Function Dns(host As String, method As SfoConfig.DnsUpdateMethod, config As IConfig) As SfoConfig.DnsServer
        Return New SfoConfig.DnsServer With {.Host = ObjectReference.Parse(host), .Method = method, .MethodConfig = config}
    End Function

    <Fact>
    Public Sub ConfigurationRoundTrip()
        Dim cmd As New PluginCmdLineConfig With {.ExecFile = "/bin/true", .ExecArgs = "$Host$", .WaitForExit = True, .ExitCodeComp = 1, .StdOutComp = 2, .StdOutCompTo = "ok"}
        Dim httpSet As New SfoConfig.ServerSet With {.ID = Guid.NewGuid, .Created = Date.UtcNow, .Name = "web", .Notes = "two",
            .PollingMethod = SfoConfig.PollingMethod.HTTP, .PollingConfig = New PollerHttpConfig With {.URL = "http://127.0.0.1:8080/", .Head = True},
            .PollingIVGood = 60, .PollingIVBad = 20, .PollingRetries = 2, .PollingIVRetry = 15,
            .DnsHostOrder = SfoConfig.DnsHostOrder.WeightedRoundRobin, .AllFailIP = IpAddress.Parse("::1")}
        httpSet.Servers.Add(New SfoConfig.Server With {.PublicIP = IpAddress.Parse("127.0.0.1"), .PollIP = IpAddress.Parse("127.0.0.2"), .RRWeight = 3, .DisplayName = "one"})
        httpSet.Servers.Add(New SfoConfig.Server With {.PublicIP = IpAddress.Parse("::1"), .PollIP = IpAddress.Parse("::1"), .Disabled = True})
        httpSet.DnsHostNames.Add(DnsName.Parse("www.example.test", True))
        httpSet.DnsServers.Add(Dns("127.0.0.1", SfoConfig.DnsUpdateMethod.DNS, New DnsUpdaterDnsConfig With {.UseTSIG = True, .TSIGAlgo = TSigSigner.Algo.SHA256, .TSIGKeyName = DnsName.Parse("key.test", True), .TSIGKeyValue = {1, 2, 3}}))
        httpSet.DnsServers.Add(Dns("ns.example.test", SfoConfig.DnsUpdateMethod.Http, New BaseHttpConfig With {.URL = "http://127.0.0.1/u", .Authenticate = True, .AuthID = "id", .AuthPW = "pw"}))
        httpSet.DnsServers.Add(Dns("127.0.0.1", SfoConfig.DnsUpdateMethod.CmdLine, cmd))
        httpSet.DnsServers.Add(Dns("127.0.0.1", SfoConfig.DnsUpdateMethod.MS, New DnsUpdaterMsConfig With {.Remote = True, .Port = 5353, .Key = "k"}))
        httpSet.Notifiers.Add(Notifier(SfoConfig.NotifyMethod.Email, New NotifierEmailConfig With {.ToEmail = "a@test", .ServHost = ObjectReference.Parse("127.0.0.1"), .ServAuthID = "u", .ServAuthPW = "p"}))
        httpSet.Notifiers.Add(Notifier(SfoConfig.NotifyMethod.WinEvent, New EmptyConfig))
        httpSet.Notifiers.Add(Notifier(SfoConfig.NotifyMethod.Http, New BaseHttpConfig With {.URL = "http://127.0.0.1/n"}))
        httpSet.Notifiers.Add(Notifier(SfoConfig.NotifyMethod.CmdLine, cmd))
        Dim dnsSet As New SfoConfig.ServerSet With {.ID = Guid.NewGuid, .Name = "dns", .PollingMethod = SfoConfig.PollingMethod.DNS,
            .PollingConfig = New PollerDnsConfig With {.QName = DnsName.Parse("q.test", True), .MatchIP = IpAddress.Parse("127.0.0.1")}}
        dnsSet.Servers.Add(New SfoConfig.Server With {.PublicIP = IpAddress.Parse("127.0.0.1"), .PollIP = IpAddress.Parse("127.0.0.1")})
        Dim cfg As New SfoConfig With {.Options = New SfoConfig.SfoOptions With {.HttpPassword = "secret", .DnsServIP = IpAddress.Parse("127.0.0.1")},
            .DefaultEmailConfig = New NotifierEmailConfig With {.Subject = "s", .Body = "b"}, .ServerSets = New List(Of SfoConfig.ServerSet) From {httpSet, dnsSet}}
        cfg.Options.DefaultNotifiers.Add(Notifier(SfoConfig.NotifyMethod.WinEvent, New EmptyConfig))
        cfg.Options.DefaultDNSServers.Add(Dns("127.0.0.1", SfoConfig.DnsUpdateMethod.DNS, New DnsUpdaterDnsConfig))

        Dim text = cfg.Serialize.Serialize(True, 0)
        Dim back = SfoConfig.DeSerialize(DirectCast(JhsValue.Parse(text), JhsObject))
        Assert.Equal(text, back.Serialize.Serialize(True, 0))
        Assert.Equal("secret", back.Options.HttpPassword)
        Assert.DoesNotContain("secret", text)
    End Sub

    Private Const V1Xml As String =
        "<Config><Options WinEventLog=""1"" EnableHTTP=""True"" HTTPPort=""8200"" HTTPPW=""$pw"">" &
        "<DefaultDNS><DNSServer IP=""127.0.0.1"" UpdateMethod=""MSWMI""/><DNSServer IP=""127.0.0.2"" UpdateMethod=""DNS""/></DefaultDNS>" &
        "<EmailNotification SMTPServer=""127.0.0.1"" BCC=""bcc@test"" Subject=""S $ERR$"">Body $ERR$</EmailNotification></Options>" &
        "<ServerSet Domain=""www.example.test"" ServerType=""HTTP"" Port=""8080"" URLPath=""x"" StatusCodes=""302;200"">" &
        "<Server IP=""127.0.0.1""/><DNSUpdate RRobin=""True""><DNSServer IP=""127.0.0.3"" UpdateMethod=""SCRIPT""/>" &
        "<DNSAlias>alias.example.test</DNSAlias></DNSUpdate><EmailNotify Address=""ops@test""/><Notes>a" & vbLf & "b</Notes></ServerSet>" &
        "<ServerSet Domain=""mail.example.test"" ServerType=""SMTP"" ResponseTimeout=""7""><Server IP=""::1""/></ServerSet>" &
        "<ServerSet Domain=""ping.example.test"" ServerType=""PING""/><ServerSet Domain=""x.test"" ServerType=""GOPHER""/></Config>"

    <Fact>
    Public Sub Version1Conversion()
        SfoConfig.IssueList.Clear()
        Dim cfg As New SfoConfig
        Using rdr = XmlReader.Create(New StringReader(V1Xml))
            rdr.MoveToContent()
            cfg.V1Load(rdr)
        End Using
        Dim issues = SfoConfig.IssueList.ToString
        Assert.Contains("'Microsoft DNS via WMI'", issues)
        Assert.Contains("'Scripting'", issues)
        Assert.Contains("GOPHER", issues)

        Dim o = cfg.Options
        Assert.Equal("http://127.0.0.1:8200", o.HttpPrefix)
        Assert.Equal("pw", o.HttpPassword)
        Assert.Equal(1, o.DefaultDNSServers.Count)
        Assert.Equal({SfoConfig.NotifyMethod.Email, SfoConfig.NotifyMethod.WinEvent}, o.DefaultNotifiers.Select(Function(n) n.Method).ToArray)
        Dim bcc = o.DefaultNotifiers(0)
        Assert.Equal("bcc@test", DirectCast(bcc.MethodConfig, NotifierEmailConfig).ToEmail)
        Assert.False(bcc.EvServerRecover)
        Assert.Equal("Body $ErrorMessage$", cfg.DefaultEmailConfig.Body)

        Assert.Equal({"www.example.test", "mail.example.test", "ping.example.test"}, cfg.ServerSets.Select(Function(s) s.Name).ToArray)
        Dim web = cfg.ServerSets(0)
        Dim http = DirectCast(web.PollingConfig, PollerHttpConfig)
        Assert.Equal("http://www.example.test:8080/x", http.URL)
        Assert.Equal(302, http.Success.StatusCode)
        Assert.Equal(SfoConfig.DnsHostOrder.SimpleRoundRobin, web.DnsHostOrder)
        Assert.Equal(2, web.DnsHostNames.Count)
        Assert.Empty(web.DnsServers)
        Assert.Equal("ops@test", DirectCast(web.Notifiers.Single.MethodConfig, NotifierEmailConfig).ToEmail)
        Assert.Equal("a" & vbCrLf & "b", web.Notes)
        Dim smtp = DirectCast(cfg.ServerSets(1).PollingConfig, PollerTcpConfig)
        Assert.Equal(25, smtp.Port)
        Assert.Equal(7, smtp.WaitTimeOut)
        Assert.Equal("220", smtp.MatchString)
        Assert.IsType(Of EmptyConfig)(cfg.ServerSets(2).PollingConfig)

        Dim text = cfg.Serialize.Serialize(True, 0)
        Assert.Equal(text, SfoConfig.DeSerialize(DirectCast(JhsValue.Parse(text), JhsObject)).Serialize.Serialize(True, 0))
    End Sub

    <Fact>
    Public Sub PasswordScrambling()
        Dim pw = "pässwort longer than the key"
        Dim s = SfoConfig.ScramblePassword(pw)
        Assert.NotEqual(pw, s)
        Assert.Equal(pw, SfoConfig.DeScramblePassword(s))
        Assert.Equal("plain", SfoConfig.DeScramblePassword("*plain"))
    End Sub

    <Fact>
    Public Sub Version1PasswordDecoding()
        Assert.Equal("", SfoConfig.V1PWDecrypt(""))
        Assert.Equal("clear", SfoConfig.V1PWDecrypt("$clear"))

        Dim plain = "Secret-Password_42"
        Dim key = Text.Encoding.ASCII.GetBytes("<V1_PASSWORD_KEY>")
        Dim b(plain.Length - 1) As Byte
        Dim prev = 88
        For i = 0 To plain.Length - 1
            prev = AscW(plain(i)) Xor prev Xor key(i Mod key.Length)
            b(b.Length - 1 - i) = CByte(prev)
        Next
        Dim s = Convert.ToBase64String(b)
        Assert.Equal(plain, SfoConfig.V1PWDecrypt(s.Substring(3) & s.Substring(0, 3)))
    End Sub

End Class
