' Holds the program's whole configuration and converts it to and from a JhsObject tree marked with
' version 2. That configuration covers global options, default email settings, and a list of
' server sets with their servers, DNS servers and notifiers. The root Serialize and DeSerialize
' call the matching method of each nested class, and enum values are stored as short strings
' through the *ID tables and FindEnumValue. A separate path, V1Load, reads the older XML format
' through V1Load_Options and the V1FromXML methods. It builds the same objects, appends warnings
' to IssueList for settings it cannot convert, and drops sets and DNS servers whose method stays
' Unknown.
Imports JhSerializer
Imports JhSocketHelper

Friend Class SfoConfig
#Region "Config - New Serialization"

    ''' <summary>
    ''' Must be assigned before Serialize runs, because Serialize calls Options.Serialize without a
    ''' null check.
    ''' </summary>
    Friend Options As SfoOptions
    ''' <summary>
    ''' Nothing means no email defaults: Serialize then omits the "EmailDefaults" key, and
    ''' DeSerialize leaves this Nothing when the key is absent.
    ''' </summary>
    Friend DefaultEmailConfig As NotifierEmailConfig
    Friend ServerSets As List(Of ServerSet)

    ''' <summary>
    ''' The numeric values double as indexes into PollingMethodID, so a new member needs a matching
    ''' string at the same index. For example, CmdLine = 5 maps to "CMD".
    ''' </summary>
    Friend Enum PollingMethod As Integer
        PING = 1
        TCP = 2
        HTTP = 3
        DNS = 4
        CmdLine = 5
        Unknown = 999
    End Enum

    ''' <summary>
    ''' Values index into DnsUpdateMethodID, so LOCMS is slot 4 and MS is slot 6. LocalMS and
    ''' RemoteMS are still recognised on load but are converted to MS by DnsServer.DeSerialize.
    ''' </summary>
    Friend Enum DnsUpdateMethod As Integer
        DNS = 1
        Http = 2
        CmdLine = 3
        LocalMS = 4
        RemoteMS = 5
        MS = 6                      'Either local or remote
        Unknown = 999
    End Enum

    ''' <summary>
    ''' Values index into DnsHostOrderID. For example, SimpleRoundRobin = 3 is stored as "SimpleRR".
    ''' </summary>
    Public Enum DnsHostOrder As Integer
        FirstResponding = 1
        AllResponding = 2
        SimpleRoundRobin = 3
        WeightedRoundRobin = 4
    End Enum

    ''' <summary>
    ''' Values index into NotifyMethodID. Unknown (999) has no slot, so it can never be serialized.
    ''' </summary>
    Friend Enum NotifyMethod As Integer
        Email = 1
        WinEvent = 2
        Http = 3
        CmdLine = 4
        Unknown = 999
    End Enum

    ''' <summary>
    ''' Slot 0 of each table is an empty placeholder, so the enum value can be used directly as the
    ''' index. FindEnumValue starts its search at 1, so an empty stored value is never matched.
    ''' </summary>
    Friend Shared DnsHostOrderID() As String = {"", "First", "All", "SimpleRR", "WeightedRR"}
    Friend Shared PollingMethodID() As String = {"", "PING", "TCP", "HTTP", "DNS", "CMD"}
    Friend Shared DnsUpdateMethodID() As String = {"", "DNS", "HTTP", "CMD", "LOCMS", "REMMS", "MS"}
    Friend Shared NotifyMethodID() As String = {"", "Email", "WinEvent", "HTTP", "CMD"}

    ''' <summary>
    ''' Writes the version marker first and then each part; each server set is appended to the
    ''' "ServerSets" array in list order.
    ''' </summary>
    Friend Function Serialize() As JhsObject
        Dim jo As New JhsObject
        jo.Add("v", 2)

        jo.Add("Options", Options.Serialize)

        If DefaultEmailConfig IsNot Nothing Then jo.Add("EmailDefaults", DefaultEmailConfig.Serialize)

        Dim a As New JhsArray
        jo.Add("ServerSets", a)

        For Each sj As ServerSet In ServerSets
            a.Elements.Add(sj.Serialize)
        Next

        Return jo
    End Function

    Friend Shared Function DeSerialize(o As JhsObject) As SfoConfig
        ' A missing "v" key is read with the fallback 2, so only an explicit different version is
        ' rejected.
        If o.GetInt("v", 2) <> 2 Then Throw New Exception("Unknown config version")

        Dim cfg As New SfoConfig
        ' Starts with no email defaults and an empty set list so that a document without those
        ' keys still yields a usable object.
        cfg.DefaultEmailConfig = Nothing
        cfg.ServerSets = New List(Of ServerSet)

        cfg.Options = SfoOptions.DeSerialize(o.GetObject("Options"))

        ' Checks with ContainsKey rather than reading directly, because Serialize omits this key
        ' when there are no defaults.
        If o.Members.ContainsKey("EmailDefaults") Then cfg.DefaultEmailConfig = NotifierEmailConfig.DeSerialize(o.GetObject("EmailDefaults"))

        Dim a As JhsArray = o.GetArray("ServerSets")
        For Each ov As JhsValue In a.Elements
            ' Each array element is cast to JhsObject; any other element type makes DirectCast
            ' throw.
            cfg.ServerSets.Add(ServerSet.DeSerialize(DirectCast(ov, JhsObject)))
        Next

        Return cfg
    End Function

    ''' <summary>
    ''' Global settings. The field initialisers are the defaults used by a fresh instance and by
    ''' V1Load before it overwrites them from the older XML.
    ''' </summary>
    Public Class SfoOptions
        Implements IConfig

        Public AutoRunUI As Boolean = True
        Public ProblemTrayPopup As Boolean = True
        Public ProblemSound As Boolean = False
        Public ProblemSoundFile As String = ""
        ''' <summary>
        ''' Upper limit on concurrent pollers; the older XML loader uses its own fallback of 10
        ''' instead of this 50.
        ''' </summary>
        Public MaxCCPollers As Integer = 50
        Public HistoryOnlyChanges As Boolean = True
        Public HistoryPurgeDays As Integer = 90
        Public DefaultNotifiers As New List(Of NotifyHandler)
        Public MaxCCDnsUpdaters As Integer = 50
        Public DnsIPv6 As Boolean = False
        Public DefaultDNSServers As New List(Of DnsServer)
        Public DnsServEnable As Boolean = False
        ''' <summary>
        ''' Nothing means no address is set; Serialize then omits the key, and DeSerialize restores
        ''' Nothing when the key is absent.
        ''' </summary>
        Public DnsServIP As IpAddress
        Public DnsServPort As Integer = 53
        Public DnsServForward As Boolean = False
        Public DnsServFwIP As IpAddress
        Public DnsServFwPort As Integer = 53
        Public DnsServFwCR As Boolean = False
        Public ALogSize As Integer = 100
        Public LogWrite As Boolean = False
        Public LogDir As String = ""
        ''' <summary>
        ''' Stored as the integer "LogFileCreate" with fallback 2; only the number itself is handled
        ''' here.
        ''' </summary>
        Public LogCreate As Integer = 2
        Public LogLocalTime As Boolean = False
        Public HttpEnable As Boolean = False
        Public HttpPrefix As String = "http://127.0.0.1:8100"
        Public HttpPassword As String = ""
        Public HttpLog As Boolean = False


        ''' <summary>
        ''' Several optional values are written only when they differ from their defaults, for
        ''' example DnsServPort only when it is not 53. DeSerialize supplies the same defaults, so
        ''' the round trip restores them.
        ''' </summary>
        Friend Function Serialize() As JhsValue Implements IConfig.Serialize
            Dim jo As New JhsObject
            jo.Add("AutoRunUI", AutoRunUI)
            jo.Add("ProblemTrayPopup", ProblemTrayPopup)
            jo.Add("ProblemSound", ProblemSound)
            jo.Add("ProblemSoundFile", ProblemSoundFile)

            ' Integer settings are widened with CLng before being stored, except the two DNS
            ' server ports below.
            jo.Add("MaxCCPollers", CLng(MaxCCPollers))
            jo.Add("HistoryOnlyChanges", HistoryOnlyChanges)
            jo.Add("HistoryPurgeDays", CLng(HistoryPurgeDays))
            Dim a As New JhsArray
            jo.Add("DefaultNotify", a)
            For Each sn As NotifyHandler In DefaultNotifiers
                a.Elements.Add(sn.Serialize)
            Next

            jo.Add("MaxCCDnsUpdaters", CLng(MaxCCDnsUpdaters))
            jo.Add("DefaultDNS", Me.SerializeDefaultDNS)
            jo.Add("UseDnsIPv6", DnsIPv6)

            jo.Add("DnsServEnable", DnsServEnable)
            If DnsServIP IsNot Nothing Then jo.Add("DnsServIP", DnsServIP.ToString)
            If DnsServPort <> 53 Then jo.Add("DnsServPort", DnsServPort)
            If DnsServForward Then jo.Add("DnsServForward", DnsServForward)
            If DnsServFwIP IsNot Nothing Then jo.Add("DnsServFwIP", DnsServFwIP.ToString)
            If DnsServFwPort <> 53 Then jo.Add("DnsServFwPort", DnsServFwPort)
            If DnsServFwCR Then jo.Add("DnsServFwCR", DnsServFwCR)

            jo.Add("LogGuiLines", CLng(ALogSize))
            jo.Add("LogFileWrite", LogWrite)
            jo.Add("LogDirectory", LogDir)
            jo.Add("LogFileCreate", CLng(LogCreate))
            jo.Add("LogLocalTime", LogLocalTime)

            jo.Add("HttpApiEnable", HttpEnable)
            jo.Add("HttpApiPrefix", HttpPrefix)
            ' An empty password writes no key at all. On load, the "" fallback then flows through
            ' DeScramblePassword, which returns an empty string.
            If HttpPassword.Length > 0 Then jo.Add("HttpApiPassword", ScramblePassword(HttpPassword))
            jo.Add("HttpApiLog", HttpLog)

            Return jo
        End Function

        ''' <summary>
        ''' Kept separate from Serialize so the default DNS server list can be produced as an array
        ''' on its own; each entry comes from DnsServer.Serialize.
        ''' </summary>
        Friend Function SerializeDefaultDNS() As JhsArray

            Dim a As New JhsArray
            For Each si As DnsServer In DefaultDNSServers
                a.Elements.Add(si.Serialize)
            Next

            Return a
        End Function

        ''' <summary>
        ''' The first group of keys is read without a fallback, while keys given one may be absent,
        ''' as Serialize omits several of them at their defaults.
        ''' </summary>
        Friend Shared Function DeSerialize(o As JhsObject) As SfoOptions
            Dim sf As New SfoOptions

            sf.AutoRunUI = o.GetBool("AutoRunUI")
            sf.ProblemTrayPopup = o.GetBool("ProblemTrayPopup")
            sf.ProblemSound = o.GetBool("ProblemSound")
            sf.ProblemSoundFile = o.GetString("ProblemSoundFile")

            sf.MaxCCPollers = o.GetInt("MaxCCPollers")
            sf.HistoryOnlyChanges = o.GetBool("HistoryOnlyChanges")
            sf.HistoryPurgeDays = o.GetInt("HistoryPurgeDays")
            Dim ja As JhsArray = o.GetArray("DefaultNotify")
            For Each ov As JhsValue In ja.Elements
                sf.DefaultNotifiers.Add(NotifyHandler.DeSerialize(DirectCast(ov, JhsObject)))
            Next

            sf.DnsServEnable = o.GetBool("DnsServEnable")
            ' Reads the address only when the key exists, mirroring the conditional write in
            ' Serialize.
            sf.DnsServIP = If(o.Members.ContainsKey("DnsServIP"), IpAddress.Parse(o.GetString("DnsServIP")), Nothing)
            sf.DnsServPort = o.GetInt("DnsServPort", 53)
            sf.DnsServForward = o.GetBool("DnsServForward", False)
            sf.DnsServFwIP = If(o.Members.ContainsKey("DnsServFwIP"), IpAddress.Parse(o.GetString("DnsServFwIP")), Nothing)
            sf.DnsServFwPort = o.GetInt("DnsServFwPort", 53)
            sf.DnsServFwCR = o.GetBool("DnsServFwCR", False)

            ja = o.GetArray("DefaultDNS")
            For Each ov As JhsValue In ja.Elements
                sf.DefaultDNSServers.Add(DnsServer.DeSerialize(DirectCast(ov, JhsObject)))
            Next
            sf.DnsIPv6 = o.GetBool("UseDnsIPv6", False)
            sf.MaxCCDnsUpdaters = o.GetInt("MaxCCDnsUpdaters")
            sf.ALogSize = o.GetInt("LogGuiLines", 100)
            sf.LogWrite = o.GetBool("LogFileWrite", False)
            sf.LogDir = o.GetString("LogDirectory", "")
            sf.LogCreate = o.GetInt("LogFileCreate", 2)
            sf.LogLocalTime = o.GetBool("LogLocalTime", False)
            sf.HttpEnable = o.GetBool("HttpApiEnable", False)
            ' The fallback is the field's own initial value, so a missing prefix keeps the
            ' built-in default.
            sf.HttpPrefix = o.GetString("HttpApiPrefix", sf.HttpPrefix)
            sf.HttpPassword = DeScramblePassword(o.GetString("HttpApiPassword", ""))
            sf.HttpLog = o.GetBool("HttpApiLog", False)
            Return sf
        End Function
        ''' <summary>
        ''' Fills these options from an older "Options" XML element. It returns two results that do
        ''' not belong in SfoOptions through ByRef: whether Windows event logging was on, and the
        ''' default email settings.
        ''' </summary>
        Friend Sub V1Load_Options(rdr As Xml.XmlReader, ByRef WinEventLog As Boolean, ByRef DefEmail As NotifierEmailConfig)

            WinEventLog = ReadAttrBool(rdr, "WinEventLog", False)
            ALogSize = ReadAttrInt(rdr, "ALogSize", 100)
            MaxCCPollers = ReadAttrInt(rdr, "CCPolls", 10)
            ' Forced on, because no older attribute is read for it.
            AutoRunUI = True
            ProblemTrayPopup = ReadAttrBool(rdr, "TrayBalloon", False)
            HttpEnable = ReadAttrBool(rdr, "EnableHTTP", False)
            ' The port, address and password are read only when the HTTP interface is enabled;
            ' otherwise the field defaults stay.
            If HttpEnable Then
                Dim port As Integer = ReadAttrInt(rdr, "HTTPPort", 8100)
                Dim ip As String = ReadAttrStr(rdr, "HTTPIP", "127.0.0.1")
                HttpPrefix = "http://" & ip & If(port <> 80, ":" & port, "")
                HttpPassword = V1PWDecrypt(ReadAttrStr(rdr, "HTTPPW", ""))
            End If

            Dim xmr As New XmlReaderMarker(rdr)
            ' Visits each child element of Options in turn; element names not listed in the Select
            ' are skipped.
            Do Until Not xmr.MoveToNextChildElement
                Select Case rdr.Name
                    Case "DefaultDNS"
                        Dim dxmr As New XmlReaderMarker(rdr)
                        ' Only "DNSServer" children are taken; servers whose update method could
                        ' not be converted come back as Unknown and are dropped here, after their
                        ' warning has been logged.
                        Do Until Not dxmr.MoveToNextChildElement("DNSServer")
                            Dim dns As DnsServer = DnsServer.V1FromXML(rdr, Nothing)
                            If dns.Method <> DnsUpdateMethod.Unknown Then
                                DefaultDNSServers.Add(dns)
                            End If
                        Loop
                    Case "EmailNotification"
                        ' Read before the other attributes because it becomes a separate notifier
                        ' rather than part of DefEmail.
                        Dim bccEmail As String = ReadAttrStr(rdr, "BCC", "")
                        DefEmail = New NotifierEmailConfig
                        With DefEmail
                            .ServHost = ObjectReference.Parse(ReadAttrStr(rdr, "SMTPServer", ""))
                            .ServPort = ReadAttrInt(rdr, "SMTPPort", 25)
                            .ServAuthID = ReadAttrStr(rdr, "UserID", "")
                            .ServAuthPW = V1PWDecrypt(ReadAttrStr(rdr, "Password", ""))
                            ' The older format has no SSL setting, so SSL is always off after
                            ' conversion.
                            .ServSSL = False
                        End With
                        DefEmail.FromEmail = ReadAttrStr(rdr, "From", "")
                        ' The older "$ERR$" placeholder is renamed to "$ErrorMessage$" in both the
                        ' subject and the body.
                        DefEmail.Subject = ReadAttrStr(rdr, "Subject", "").Replace("$ERR$", "$ErrorMessage$")
                        ' Attribute reads can leave the reader on an attribute, so it is moved
                        ' back to the element before ReadString takes the element's text as the
                        ' body.
                        rdr.MoveToElement()
                        DefEmail.Body = rdr.ReadString.Replace("$ERR$", "$ErrorMessage$")
                        ' A BCC address becomes a default email notifier for server-down,
                        ' DNS-update-failure and general events; recoveries are not sent.
                        If Not String.IsNullOrEmpty(bccEmail) Then
                            Dim bccNot As New NotifyHandler
                            bccNot.EvServerDown = True
                            bccNot.EvServerRecover = False
                            bccNot.EvDnsUpdateFail = True
                            bccNot.EvDnsUpdateRecover = False
                            bccNot.EvGeneral = True
                            bccNot.Method = NotifyMethod.Email
                            bccNot.MethodConfig = New NotifierEmailConfig With {.ToEmail = bccEmail} ' Overrides all other email config
                            DefaultNotifiers.Add(bccNot)
                        End If
                    Case "Scripting"
                        ' Scripting has no converted equivalent; each enabled option only adds a
                        ' warning to IssueList.
                        If ReadAttrBool(rdr, "LogEvents", False) Then IssueList.AppendLine("WARNING: The v. 1 configuration has 'Scripting for log events' enabled. This is not supported in v. 2.")
                        If ReadAttrBool(rdr, "ServerStatusEvents", False) Then IssueList.AppendLine("WARNING: The v. 1 configuration has 'Scripting for server status events' enabled. This is not directly supported in v. 2. You can achieve something very similar through notification via command line, but this cannot be converted automatically.")
                        If ReadAttrBool(rdr, "ProblemEvents", False) Then IssueList.AppendLine("WARNING: The v. 1 configuration has 'Scripting for problem events' enabled. This is not directly supported in v. 2. You can achieve something very similar through notification via command line, but this cannot be converted automatically.")
                End Select
            Loop

        End Sub

    End Class

    Partial Friend Class ServerSet
        Implements IConfig
        Implements IConfigNotes

        ''' <summary>
        ''' Decided by the first server's public address alone, so the set must contain at least one
        ''' server when this is read.
        ''' </summary>
        Public ReadOnly Property IPv6 As Boolean
            Get
                Return (Servers(0).PublicIP.IpVersion = 6)
            End Get
        End Property

        Public ID As System.Guid
        Public Created As DateTime
        Public Name As String
        Public Servers As New List(Of Server)
        ''' <summary>
        ''' Stored only when true; its effect is taken through SkipLowReally.
        ''' </summary>
        Friend SkipLow As Boolean

        Public PollingMethod As PollingMethod
        Public PollingConfig As IConfig
        ''' <summary>
        ''' Polling interval while all servers are up; it is stored under "PollingIVAllUp".
        ''' </summary>
        Public PollingIVGood As Integer
        ''' <summary>
        ''' Polling interval while some servers are down; it is stored under "PollingIVSomeDown".
        ''' </summary>
        Public PollingIVBad As Integer
        Public PollingRetries As Integer
        Public PollingIVRetry As Integer

        Public DnsHostNames As New List(Of DnsName)
        Public DnsHostOrder As DnsHostOrder = DnsHostOrder.FirstResponding
        Public AllFailLikeAllUp As Boolean = True
        ''' <summary>
        ''' Nothing means no fallback address; the key is then omitted on save.
        ''' </summary>
        Public AllFailIP As IpAddress
        Public DnsRecTTL As Integer = 120
        ''' <summary>
        ''' When set, the older loader discards this set's own DNS servers.
        ''' </summary>
        Public UpdateDefaultDns As Boolean
        Public DnsServers As New List(Of DnsServer)
        Public UseDefaultNotify As Boolean = True
        Public Notifiers As New List(Of NotifyHandler)

        ''' <summary>
        ''' SkipLow takes effect only with FirstResponding order; under any other order this returns
        ''' False, whatever SkipLow holds.
        ''' </summary>
        Public ReadOnly Property SkipLowReally As Boolean
            Get
                Return (SkipLow AndAlso DnsHostOrder = DnsHostOrder.FirstResponding)
            End Get
        End Property

        ''' <summary>
        ''' Serializes servers, polling, DNS settings and notifiers in that order. Optional parts
        ''' (Notes, SkipLow, PollingConfig, AllFailIP) are written only when present or set.
        ''' </summary>
        Friend Function Serialize() As JhsValue Implements IConfig.Serialize
            Dim jo As New JhsObject
            jo.Add("ID", ID.ToString)
            jo.Add("Created", Created)
            jo.Add("Name", Name)
            If Not String.IsNullOrEmpty(Me.Notes) Then jo.Add("Notes", Me.Notes)

            Dim a As JhsArray

            a = New JhsArray
            jo.Add("Servers", a)
            For Each si As Server In Servers
                a.Elements.Add(si.Serialize)
            Next
            If SkipLow Then jo.Add("SkipLow", True)

            jo.Add("PollingIVAllUp", CLng(PollingIVGood))
            jo.Add("PollingIVSomeDown", CLng(PollingIVBad))
            jo.Add("PollingRetries", CLng(PollingRetries))
            jo.Add("PollingIVRetry", CLng(PollingIVRetry))
            ' The PollingMethodID lookup throws for Unknown. V1Load drops such sets before they
            ' get here.
            jo.Add("PollingMethod", PollingMethodID(PollingMethod))
            If PollingConfig IsNot Nothing Then jo.Add("PollingConfig", PollingConfig.Serialize)

            a = New JhsArray
            jo.Add("HostNames", a)
            For Each dn As DnsName In DnsHostNames
                ' Host names are stored as plain strings produced by ToString(False).
                a.Elements.Add(New JhsString(dn.ToString(False)))
            Next
            jo.Add("DnsIpOrder", DnsHostOrderID(DnsHostOrder))
            jo.Add("DnsAllFailLikeAllUp", AllFailLikeAllUp)
            If AllFailIP IsNot Nothing Then jo.Add("DnsAllFailIP", AllFailIP.ToString)
            jo.Add("DnsRecTTL", CLng(DnsRecTTL))
            jo.Add("DnsUpdateDefault", UpdateDefaultDns)
            a = New JhsArray
            jo.Add("DnsServers", a)
            For Each si As DnsServer In DnsServers
                a.Elements.Add(si.Serialize)
            Next

            jo.Add("NotifyDefault", UseDefaultNotify)

            a = New JhsArray
            jo.Add("Notify", a)
            For Each sn As NotifyHandler In Notifiers
                a.Elements.Add(sn.Serialize)
            Next

            Return jo
        End Function

        ''' <summary>
        ''' Exposed to the IConfigNotes interface through the private property below, so interface
        ''' callers and direct callers share one value.
        ''' </summary>
        Public Notes As String = ""

        Private Property IConfigNotes_Notes As String Implements IConfigNotes.Notes
            Get
                Return Notes
            End Get
            Set(value As String)
                Notes = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a server set from an older "ServerSet" element. The "Domain" attribute is used as
        ''' both the set name and its first DNS host name. The "ServerType" attribute chooses the
        ''' polling method and configuration.
        ''' </summary>
        Friend Shared Function V1FromXML(rdr As Xml.XmlReader) As ServerSet
            Dim ss As New ServerSet
            ss.ID = System.Guid.NewGuid
            ss.UseDefaultNotify = True
            ss.Created = System.DateTime.UtcNow
            ss.Name = ReadAttrStr(rdr, "Domain", "")
            ss.DnsHostNames.Add(DnsName.Parse(ss.Name, True))
            ' The older response timeout is used as the greeting wait for the TCP-based service
            ' types; it falls back to 0.
            Dim rxt As Integer = JhXmlRdrWtr.ReadAttrInt(rdr, "ResponseTimeout", 0)
            Select Case JhXmlRdrWtr.ReadAttrStr(rdr, "ServerType", "")
                Case "HTTP"
                    ss.PollingMethod = SfoConfig.PollingMethod.HTTP
                    Dim c As New PollerHttpConfig
                    c.Head = True
                    Dim iport As Integer = ReadAttrInt(rdr, "Port", 80)
                    Dim urlpath As String = ReadAttrStr(rdr, "URLPath", "")
                    ' Builds the URL from the set name, the port and the path, adding ":port" only
                    ' when the port is not 80. For example, port 8080 with path "ping" gives the
                    ' name followed by ":8080/ping".
                    c.URL = "http://" & ss.Name & If(iport <> 80, ":" & iport, "") & "/" & urlpath
                    Dim statusCodes As String = ReadAttrStr(rdr, "StatusCodes", "200")
                    ' Only the first code of a semicolon list is kept; for example, "200;301"
                    ' becomes 200. If the remaining text is not an integer, StatusCode keeps its
                    ' default. The variable x serves first as the index and then as the parse
                    ' result.
                    Dim x As Integer = statusCodes.IndexOf(";"c)
                    If x >= 0 Then statusCodes = statusCodes.Substring(0, x)
                    If Integer.TryParse(statusCodes, x) Then c.Success.StatusCode = x
                    ss.PollingConfig = c
                ' The FTP, SMTP, POP3, NNTP and IMAP types become TCP polls that wait for a
                ' greeting on the service's standard port. They match the greeting against the
                ' "StatusCodes" text as written, so NNTP keeps "200;201" unsplit.
                Case "FTP"
                    ss.PollingMethod = SfoConfig.PollingMethod.TCP
                    ss.PollingConfig = New PollerTcpConfig With {
                            .Port = 21, .WaitGreeting = True, .MatchMode = 1,
                            .MatchString = ReadAttrStr(rdr, "StatusCodes", "220"),
                            .WaitTimeOut = rxt}
                Case "SMTP"
                    ss.PollingMethod = SfoConfig.PollingMethod.TCP
                    ss.PollingConfig = New PollerTcpConfig With {
                            .Port = 25, .WaitGreeting = True, .MatchMode = 1,
                            .MatchString = ReadAttrStr(rdr, "StatusCodes", "220"),
                            .WaitTimeOut = rxt}
                Case "POP3"
                    ss.PollingMethod = SfoConfig.PollingMethod.TCP
                    ss.PollingConfig = New PollerTcpConfig With {
                            .Port = 110, .WaitGreeting = True, .MatchMode = 1,
                            .MatchString = ReadAttrStr(rdr, "StatusCodes", "+OK"),
                            .WaitTimeOut = rxt}
                Case "NNTP"
                    ss.PollingMethod = SfoConfig.PollingMethod.TCP
                    ss.PollingConfig = New PollerTcpConfig With {
                            .Port = 119, .WaitGreeting = True, .MatchMode = 1,
                            .MatchString = ReadAttrStr(rdr, "StatusCodes", "200;201"),
                            .WaitTimeOut = rxt}
                Case "IMAP"
                    ss.PollingMethod = SfoConfig.PollingMethod.TCP
                    ss.PollingConfig = New PollerTcpConfig With {
                            .Port = 143, .WaitGreeting = True, .MatchMode = 1,
                            .MatchString = ReadAttrStr(rdr, "StatusCodes", "*OK"),
                            .WaitTimeOut = rxt}
                Case "TCP"
                    ss.PollingMethod = SfoConfig.PollingMethod.TCP
                    ' A plain TCP check only connects, without waiting for a greeting; a missing
                    ' Port falls back to 0.
                    ss.PollingConfig = New PollerTcpConfig With {
                            .Port = ReadAttrInt(rdr, "Port", 0), .WaitGreeting = False}
                Case "PING"
                    ss.PollingMethod = SfoConfig.PollingMethod.PING
                    ss.PollingConfig = New EmptyConfig
                ' The children are still read below, which keeps the reader in step. V1Load then
                ' discards the set.
                Case Else
                    ss.PollingMethod = SfoConfig.PollingMethod.Unknown
                    IssueList.AppendLine("WARNING: ServerSet '" & ss.Name & "' not upgraded - unknown server polling method '" & JhXmlRdrWtr.ReadAttrStr(rdr, "ServerType", "") & "'")
            End Select
            ' The older attributes provide the good and bad intervals, with fallbacks of 300 and
            ' 120; the retry interval has no older equivalent and is fixed at 15.
            ss.PollingIVGood = ReadAttrInt(rdr, "PollingIV", 300)
            ss.PollingIVBad = ReadAttrInt(rdr, "RetryIV", 120)
            ss.PollingRetries = ReadAttrInt(rdr, "MaxFailedPolls", 0)
            ' AcceptFailed, when present, overrides MaxFailedPolls after adding one. For example,
            ' MaxFailedPolls=3 with no AcceptFailed gives (3-1)+1 = 3; AcceptFailed=4 gives 5;
            ' neither attribute gives 0.
            ss.PollingRetries = ReadAttrInt(rdr, "AcceptFailed", ss.PollingRetries - 1) + 1
            ss.PollingIVRetry = 15
            ss.SkipLow = ReadAttrBool(rdr, "SkipLow", False)

            Dim xmr As New XmlReaderMarker(rdr)
            Do Until Not xmr.MoveToNextChildElement

                Select Case rdr.Name
                    Case "Server"
                        ' The older format has one address per server, so the public and poll
                        ' addresses are parsed separately from the same "IP" attribute.
                        ss.Servers.Add(New Server With {.PublicIP = IpAddress.Parse(ReadAttrStr(rdr, "IP", "")), .PollIP = IpAddress.Parse(ReadAttrStr(rdr, "IP", "")), .DisplayName = "", .Notes = ""})

                    Case "DNSUpdate"
                        ss.UpdateDefaultDns = ReadAttrBool(rdr, "UseDefault", False)
                        ' The older round-robin flag maps to SimpleRoundRobin; otherwise the order
                        ' is FirstResponding.
                        ss.DnsHostOrder = If(ReadAttrBool(rdr, "RRobin", False), SfoConfig.DnsHostOrder.SimpleRoundRobin, SfoConfig.DnsHostOrder.FirstResponding)
                        ss.DnsRecTTL = ReadAttrInt(rdr, "RecTTL", 120)
                        Dim xmrd As New XmlReaderMarker(rdr)
                        Do Until Not xmrd.MoveToNextChildElement
                            Select Case rdr.Name
                                Case "DNSServer"
                                    ' Each DNS server is still parsed when the default DNS is
                                    ' used, so its conversion warnings are still logged, but it is
                                    ' added only when the set keeps its own servers and the method
                                    ' is known.
                                    Dim ds As DnsServer = DnsServer.V1FromXML(rdr, ss.Name)
                                    If Not ss.UpdateDefaultDns AndAlso ds.Method <> DnsUpdateMethod.Unknown Then
                                        ss.DnsServers.Add(ds)
                                    End If
                                ' Each alias adds a further DNS host name after the one taken from
                                ' "Domain".
                                Case "DNSAlias"
                                    ss.DnsHostNames.Add(DnsName.Parse(rdr.ReadString, True))
                            End Select
                        Loop

                    Case "EmailNotify"
                        Dim s As String = ReadAttrStr(rdr, "Address", "").Trim
                        ' A blank or all-space address adds no notifier; unlike the BCC default
                        ' notifier, this one does not report general events.
                        If s.Length > 0 Then
                            Dim bnot As New NotifyHandler
                            bnot.EvServerDown = True
                            bnot.EvServerRecover = False
                            bnot.EvDnsUpdateFail = True
                            bnot.EvDnsUpdateRecover = False
                            bnot.EvGeneral = False
                            bnot.Method = NotifyMethod.Email
                            bnot.MethodConfig = New NotifierEmailConfig With {.ToEmail = s}
                            ss.Notifiers.Add(bnot)
                        End If

                    Case "Notes"
                        ' Normalises line endings in three steps: CRLF to LF, any remaining CR to
                        ' LF, then every LF to CRLF, before trimming. For example, a lone CR
                        ' between lines and a CRLF both end up as CRLF.
                        ss.Notes = JhXmlRdrWtr.ReadInnerString(rdr).Replace(vbCrLf, vbLf).Replace(ControlChars.Cr, ControlChars.Lf).Replace(vbLf, vbCrLf).Trim

                End Select


            Loop

            Return ss
        End Function

    End Class


    ''' <summary>
    ''' One monitored machine. PublicIP is its reported address, PollIP the address that is polled,
    ''' and RRWeight its weight in round-robin order.
    ''' </summary>
    Friend Class Server
        Implements IConfig
        Implements IConfigNotes

        Public PublicIP As IpAddress
        Public PollIP As IpAddress
        Public RRWeight As Integer = 1
        Public DisplayName As String

        ''' <summary>
        ''' Returns the bare address when there is no display name, otherwise "name (address)".
        ''' PublicIP must be set.
        ''' </summary>
        Public ReadOnly Property DisplayNameAndOrIP As String
            Get
                Return If(String.IsNullOrEmpty(DisplayName), PublicIP.ToString, DisplayName & " (" & PublicIP.ToString & ")")
            End Get
        End Property
        Public PauseOnFail As Boolean
        Public Disabled As Boolean
        Public Notes As String

        Private Property IConfigNotes_Notes As String Implements IConfigNotes.Notes
            Get
                Return Notes
            End Get
            Set(value As String)
                Notes = value
            End Set
        End Property

        ''' <summary>
        ''' Writes only non-default values: PollIP when it differs from PublicIP, RRWeight when it
        ''' is not 1, and the flags only when true.
        ''' </summary>
        Public Function Serialize() As JhsValue Implements IConfig.Serialize
            Dim jo As New JhsObject
            jo.Add("IP", PublicIP.ToString)
            If PollIP <> PublicIP Then jo.Add("PollIP", PollIP.ToString)
            If Not String.IsNullOrEmpty(DisplayName) Then jo.Add("DisplayName", DisplayName)
            If RRWeight <> 1 Then jo.Add("RRWeight", CLng(RRWeight))
            If PauseOnFail Then jo.Add("PauseOnFail", PauseOnFail)
            If Disabled Then jo.Add("Disabled", Disabled)
            If Not String.IsNullOrEmpty(Notes) Then jo.Add("Notes", Notes)
            Return jo
        End Function

        Public Shared Function DeSerialize(o As JhsObject) As Server
            Dim s As New Server
            ' Serialize writes no "v" key, so the fallback 2 lets its output through; only an
            ' explicit other version is rejected.
            If o.GetInt("v", 2) <> 2 Then Throw New ArgumentException("Unknown configuration data version")
            s.PublicIP = IpAddress.Parse(o.GetString("IP"))
            ' A missing "PollIP" falls back to the public address's text, so a server saved with
            ' equal addresses is restored with equal addresses.
            s.PollIP = IpAddress.Parse(o.GetString("PollIP", s.PublicIP.ToString))
            s.RRWeight = o.GetInt("RRWeight", 1)
            s.DisplayName = o.GetString("DisplayName", "")
            s.PauseOnFail = o.GetBool("PauseOnFail", False)
            s.Disabled = o.GetBool("Disabled", False)
            s.Notes = o.GetString("Notes", "")
            Return s
        End Function

    End Class


    ''' <summary>
    ''' A DNS server that receives updates. Method selects which kind of object MethodConfig holds,
    ''' and DeSerialize relies on that pairing to choose the config parser.
    ''' </summary>
    Friend Class DnsServer
        Implements IConfig
        Implements IConfigNotes

        ''' <summary>
        ''' A new identifier is made for every instance; Serialize does not write it, so each load
        ''' produces a fresh one.
        ''' </summary>
        Public ID As System.Guid = System.Guid.NewGuid
        Public Host As ObjectReference
        ''' <summary>
        ''' 60*60*12 = 43200; it is stored as "ReCheck".
        ''' </summary>
        Public ReCheckDns As Integer = 60 * 60 * 12
        Public IgnoreTTL As Boolean = False
        Public UseEDNS0 As Boolean = True
        Public Method As DnsUpdateMethod
        Public MethodConfig As IConfig      ' Varies by method
        Public Property Notes As String Implements IConfigNotes.Notes

        Friend Function Serialize() As JhsValue Implements IConfig.Serialize
            Dim jo As New JhsObject
            ' The host is stored as its display text and read back with ObjectReference.Parse.
            jo.Add("Host", Host.ToDisplayName(False))
            jo.Add("ReCheck", CLng(ReCheckDns))
            If IgnoreTTL Then jo.Add("IgnoreTTL", IgnoreTTL)
            ' Only the non-default false is written; DeSerialize uses True as the fallback.
            If Not UseEDNS0 Then jo.Add("EDNS0", UseEDNS0)
            jo.Add("UpdateMethod", DnsUpdateMethodID(Method))
            ' MethodConfig must be set before saving, because it is serialized without a null
            ' check.
            jo.Add("MethodConfig", MethodConfig.Serialize)
            If Not String.IsNullOrEmpty(Notes) Then jo.Add("Notes", Notes)
            Return jo
        End Function

        Friend Shared Function DeSerialize(o As JhsObject) As DnsServer
            Dim s As New DnsServer
            If o.GetInt("v", 2) <> 2 Then Throw New ArgumentException("Unknown configuration data version")
            s.Host = ObjectReference.Parse(o.GetString("Host"))
            s.ReCheckDns = o.GetInt("ReCheck")
            s.IgnoreTTL = o.GetBool("IgnoreTTL", False)
            s.UseEDNS0 = o.GetBool("EDNS0", True)
            ' Converts the stored text back to an enum through the table index; unrecognised text
            ' makes FindEnumValue throw.
            s.Method = CType(FindEnumValue(DnsUpdateMethodID, o.GetString("UpdateMethod")), DnsUpdateMethod)
            Select Case s.Method
                Case DnsUpdateMethod.DNS
                    s.MethodConfig = DnsUpdaterDnsConfig.DeSerialize(o.GetObject("MethodConfig"))
                Case DnsUpdateMethod.Http
                    s.MethodConfig = BaseHttpConfig.DeSerialize(o.GetObject("MethodConfig"))
                Case DnsUpdateMethod.CmdLine
                    s.MethodConfig = PluginCmdLineConfig.DeSerialize(o.GetObject("MethodConfig"))
                Case DnsUpdateMethod.MS
                    s.MethodConfig = DnsUpdaterMsConfig.DeSerialize(o.GetObject("MethodConfig"))
                ' No config is read for the LocalMS form; it becomes MS with a fresh non-remote
                ' config, so after loading Method is never LocalMS or RemoteMS.
                Case DnsUpdateMethod.LocalMS ' Backwards compatibility
                    s.Method = DnsUpdateMethod.MS
                    s.MethodConfig = New DnsUpdaterMsConfig With {.Remote = False}
                Case DnsUpdateMethod.RemoteMS ' Backwards compatibility
                    s.Method = DnsUpdateMethod.MS
                    Dim msconfig As DnsUpdaterMsConfig = DnsUpdaterMsConfig.DeSerialize(o.GetObject("MethodConfig"))
                    msconfig.Remote = True
                    s.MethodConfig = msconfig
                Case Else
                    Throw New Exception("Unknown DNS update method")
            End Select
            s.Notes = o.GetString("Notes", "")
            Return s
        End Function

        ''' <summary>
        ''' Converts an older "DNSServer" element. ssName is only used in warning text, where
        ''' Nothing or empty names the Options default list instead of a server set. Unsupported
        ''' methods return with Method Unknown for the caller to drop.
        ''' </summary>
        Public Shared Function V1FromXML(rdr As Xml.XmlReader, ssName As String) As DnsServer

            Dim ds As New DnsServer
            ds.Host = ObjectReference.Parse(JhXmlRdrWtr.ReadAttrStr(rdr, "IP", ""))
            ' Upper-cased so the older method names match regardless of letter case.
            Select Case JhXmlRdrWtr.ReadAttrStr(rdr, "UpdateMethod", "").ToUpper
                Case "DNS"
                    ds.Method = DnsUpdateMethod.DNS
                    Dim c As New DnsUpdaterDnsConfig
                    c.UseTSIG = False
                    ds.MethodConfig = c
                Case "DNSTSIG"
                    ds.Method = DnsUpdateMethod.DNS
                    Dim c As New DnsUpdaterDnsConfig
                    c.UseTSIG = True
                    ' TSIG entries from the older format are always given MD5, and the key value
                    ' is Base64-decoded from the "KeyValue" attribute.
                    c.TSIGAlgo = TSigSigner.Algo.MD5
                    c.TSIGKeyName = DnsName.Parse(JhXmlRdrWtr.ReadAttrStr(rdr, "KeyName", ""), True)
                    c.TSIGKeyValue = Convert.FromBase64String(JhXmlRdrWtr.ReadAttrStr(rdr, "KeyValue", ""))
                    ds.MethodConfig = c
                Case "HTTP"
                    ds.Method = DnsUpdateMethod.Http
                    Dim c As New BaseHttpConfig
                    c.URL = JhXmlRdrWtr.ReadAttrStr(rdr, "UpdateURL", "")
                    c.AuthID = JhXmlRdrWtr.ReadAttrStr(rdr, "UserID", "")
                    c.AuthPW = V1PWDecrypt(JhXmlRdrWtr.ReadAttrStr(rdr, "Password", ""))
                    ' Authentication is enabled only when a user ID is present, and response
                    ' matching only when success text is present.
                    c.Authenticate = c.AuthID.Length > 0
                    c.Success.RespText = JhXmlRdrWtr.ReadAttrStr(rdr, "SuccessText", "")
                    c.Success.MatchStatus = False
                    c.Success.MatchResp = c.Success.RespText.Length > 0
                    c.Success.RespMode = 1 ' Contains
                    ds.MethodConfig = c
                Case "MSWMI"
                    ds.Method = DnsUpdateMethod.Unknown
                    IssueList.AppendLine("WARNING: Could not convert DNS server " & ds.Host.ToDisplayName(False) & If(String.IsNullOrEmpty(ssName), " from Options dialog / Default DNS servers section", " from Server Set '" & ssName & "'") & " - the DNS update method 'Microsoft DNS via WMI' is not directly supported in v. 2. It is still possible to do this using DNS update via command line, but this cannot be converted automatically.")
                Case "SCRIPT"
                    ds.Method = DnsUpdateMethod.Unknown
                    IssueList.AppendLine("WARNING: Could not convert DNS server " & ds.Host.ToDisplayName(False) & If(String.IsNullOrEmpty(ssName), " from Options dialog / Default DNS servers section", " from Server Set '" & ssName & "'") & " - the DNS update method 'Scripting' is not directly supported in v. 2. It is still possible to do this using DNS update via command line, but this cannot be converted automatically.")
                Case Else
                    ds.Method = DnsUpdateMethod.Unknown
                    IssueList.AppendLine("WARNING: Could not convert DNS server " & ds.Host.ToDisplayName(False) & If(String.IsNullOrEmpty(ssName), " from Options dialog / Default DNS servers section", " from Server Set '" & ssName & "'") & " - unknown DNS update method '" & JhXmlRdrWtr.ReadAttrStr(rdr, "UpdateMethod", "") & "'")
            End Select
            Return ds
        End Function

    End Class

    Partial Friend Class NotifyHandler
        Implements IConfig
        Implements IConfigNotes

        ''' <summary>
        ''' The ID is generated when the object is created and is written by Serialize as text.
        ''' </summary>
        Public ID As System.Guid = System.Guid.NewGuid
        Public Method As NotifyMethod
        Public EvServerDown As Boolean
        Public EvServerRecover As Boolean
        Public EvDnsUpdateFail As Boolean
        Public EvDnsUpdateRecover As Boolean
        Public EvGeneral As Boolean
        Public MethodConfig As IConfig
        Public Property Notes As String Implements IConfigNotes.Notes

        Friend Function Serialize() As JhsValue Implements IConfig.Serialize
            Dim jo As New JhsObject
            jo.Add("ID", ID.ToString)
            ' NotifyMethodID has no slot for Unknown, so Method must be a real method before
            ' saving.
            jo.Add("Method", NotifyMethodID(Method))
            jo.Add("EventServerDown", EvServerDown)
            jo.Add("EventServerRecover", EvServerRecover)
            jo.Add("EventDnsUpdateFail", EvDnsUpdateFail)
            jo.Add("EventDnsUpdateRecover", EvDnsUpdateRecover)
            jo.Add("EventGeneral", EvGeneral)
            jo.Add("MethodConfig", MethodConfig.Serialize)
            If Not String.IsNullOrEmpty(Notes) Then jo.Add("Notes", Notes)
            Return jo
        End Function

        ''' <summary>
        ''' Returns a short label for the notifier. For email it is the recipient, for Windows
        ''' events it is Nothing, and for HTTP it is the URL cut to 50 characters. For a command
        ''' line it is the executable's file name. MethodConfig must hold the class matching Method,
        ''' or DirectCast throws.
        ''' </summary>
        Friend Function Caption() As String

            Select Case Method
                Case NotifyMethod.Email
                    Dim c As NotifierEmailConfig = DirectCast(MethodConfig, NotifierEmailConfig)
                    Return c.ToEmail
                Case NotifyMethod.WinEvent
                    Return Nothing
                Case NotifyMethod.Http
                    Dim c As BaseHttpConfig = DirectCast(MethodConfig, BaseHttpConfig)
                    Dim s As String = c.URL
                    ' Longer URLs keep 47 characters plus "..." for exactly 50; for example, a
                    ' 60-character URL becomes 47 characters plus the ellipsis.
                    If s.Length > 50 Then s = s.Substring(0, 47) & "..."
                    Return s
                Case NotifyMethod.CmdLine
                    Dim c As PluginCmdLineConfig = DirectCast(MethodConfig, PluginCmdLineConfig)
                    Dim f As String = c.ExecFile
                    ' Strips everything up to the last backslash, so "dir\run.exe" gives
                    ' "run.exe"; a name without a backslash is returned unchanged.
                    Dim i As Integer = f.LastIndexOf("\")
                    If i >= 0 Then f = f.Substring(i + 1)
                    Return f
                Case Else
                    Throw New Exception("Unknown notify method")
            End Select

        End Function
    End Class


#End Region

#Region "Utilities"

    ''' <summary>
    ''' Returns the index of the matching table entry, comparing without regard to case, for example
    ''' "locms" in DnsUpdateMethodID gives 4. Slot 0 is skipped, and text not found throws instead
    ''' of returning a default.
    ''' </summary>
    Friend Shared Function FindEnumValue(values As String(), val As String) As Integer

        For i As Integer = 1 To values.Length - 1
            If String.Equals(values(i), val, StringComparison.InvariantCultureIgnoreCase) Then Return i
        Next
        Throw New Exception("Enum value not found")
    End Function

    ''' <summary>
    ''' XORs each UTF-8 byte with the repeating key (byte i uses key byte i Mod key length) and
    ''' Base64-encodes the result. DeScramblePassword applies the same XOR to reverse it.
    ''' </summary>
    Friend Shared Function ScramblePassword(s As String) As String

        Dim b() As Byte = Text.Encoding.UTF8.GetBytes(s)
        Dim k() As Byte = Text.Encoding.UTF8.GetBytes("r6l1D(b#%")
        For i As Integer = 0 To b.Length - 1 : b(i) = b(i) Xor k(i Mod k.Length) : Next
        Return Convert.ToBase64String(b)

    End Function

    Friend Shared Function DeScramblePassword(s As String) As String
        ' New format currently starting with "*" - will never happen in old configurations 
        ' because all passwords are scrambled in a Base64 safe alphabet
        If s.StartsWith("*") Then Return s.Substring(1)

        ' A string that is not valid Base64 makes FromBase64String throw.
        Dim b() As Byte = Convert.FromBase64String(s)
        Dim k() As Byte = Text.Encoding.UTF8.GetBytes("r6l1D(b#%")
        For i As Integer = 0 To b.Length - 1 : b(i) = b(i) Xor k(i Mod k.Length) : Next
        Return Text.Encoding.UTF8.GetString(b, 0, b.Length)

    End Function


#End Region

#Region "Config v. 1 - to be discarded later"

    ''' <summary>
    ''' Reads an older XML configuration into this object. The server set list is replaced, and
    ''' "Options" and each "ServerSet" child are converted in document order. Options is assigned
    ''' only when an "Options" element is present.
    ''' </summary>
    Friend Sub V1Load(rdr As Xml.XmlReader)

        ServerSets = New List(Of ServerSet)
        Dim xmr As New XmlReaderMarker(rdr)
        Dim x As NotifierEmailConfig = Nothing

        Do Until Not xmr.MoveToNextChildElement

            Select Case rdr.Name
                Case "Options"
                    Options = New SfoOptions
                    Dim winEventLog As Boolean
                    ' DefaultEmailConfig is passed ByRef, so the email defaults read from the
                    ' older options land directly in this object's field.
                    Options.V1Load_Options(rdr, winEventLog, DefaultEmailConfig)
                    ' Windows event logging in the older format becomes a default notifier for
                    ' server-down and DNS-update-failure events.
                    If winEventLog Then
                        Dim vn As New NotifyHandler
                        vn.EvServerDown = True
                        vn.EvServerRecover = False
                        vn.EvDnsUpdateFail = True
                        vn.EvDnsUpdateRecover = False
                        vn.EvGeneral = False
                        vn.Method = NotifyMethod.WinEvent
                        vn.MethodConfig = New EmptyConfig
                        Options.DefaultNotifiers.Add(vn)
                    End If

                Case "ServerSet"
                    Dim ss As ServerSet = ServerSet.V1FromXML(rdr)
                    ' Sets whose polling type could not be converted are dropped here; their
                    ' warning is already in IssueList.
                    If ss.PollingMethod <> PollingMethod.Unknown Then
                        ServerSets.Add(ss)
                    End If

            End Select

        Loop

    End Sub


    ''' <summary>
    ''' Decodes older-format passwords. Empty input gives "", and a leading "$" marks plain text
    ''' that is returned without it. Otherwise the last three characters are moved to the front and
    ''' the result is Base64-decoded. The bytes are then walked from the end, each XORed with the
    ''' preceding encoded byte (88 for the first) and the repeating key.
    ''' </summary>
    Friend Shared Function V1PWDecrypt(FromStr As String) As String 'Only for decryption of v. 1 passwords
        If String.IsNullOrEmpty(FromStr) Then Return ""
        If FromStr(0) = "$"c Then Return FromStr.Substring(1)
        Dim crypt0 As Integer
        Dim b() As Byte
        Dim s As Text.StringBuilder
        Dim key() As Byte
        ' For example, an encoded string ending in "xyz" is rotated so "xyz" comes first before
        ' decoding.
        Dim Fromstr2 As String = FromStr.Substring(FromStr.Length - 3, 3) & FromStr.Substring(0, FromStr.Length - 3)
        b = Convert.FromBase64String(Fromstr2)
        key = Text.Encoding.ASCII.GetBytes("<V1_PASSWORD_KEY>")
        s = New Text.StringBuilder(b.Length)
        crypt0 = 88
        For i As Integer = 0 To b.Length - 1
            ' Each output character combines three values: the previous encoded byte in walk
            ' order, the current byte counted from the end, and key byte i Mod key length. The
            ' loop then stores the current encoded byte for the next step.
            s.Append(ChrW(crypt0 Xor b(b.Length - 1 - i) Xor key(i Mod key.Length)))
            crypt0 = b(b.Length - 1 - i)
        Next
        Return s.ToString
    End Function

#End Region

End Class
