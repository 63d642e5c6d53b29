Imports System.Net

Partial Friend Class SfoConfig

    ''' <summary>
    ''' Warnings of the version-1 conversion, one a line.
    ''' </summary>
    Friend Shared IssueList As New System.Text.StringBuilder

    Partial Class SfoOptions

        Friend Function ListenEndPoint() As IPEndPoint
            Return New IPEndPoint(If(DnsServIP IsNot Nothing, DnsServIP.ToIPAddress, System.Net.IPAddress.Any), DnsServPort)
        End Function

        Friend Function UpstreamEndPoint() As IPEndPoint
            If DnsServFwIP Is Nothing Then Return Nothing
            Return New IPEndPoint(DnsServFwIP.ToIPAddress, DnsServFwPort)
        End Function

    End Class

    Partial Friend Class ServerSet

        Friend Function IsSingleTarget() As Boolean
            Return Servers.Count = 1
        End Function

        Friend Shared Function DeSerialize(o As JhsObject) As ServerSet
            Dim ss As New ServerSet
            If o.GetInt("v", 2) <> 2 Then Throw New ArgumentException("Unknown configuration data version")
            ss.ID = Guid.Parse(o.GetString("ID"))
            ss.Created = o.GetDate("Created")
            ss.Name = o.GetString("Name")
            ss.Notes = o.GetString("Notes", "")
            For Each ov As JhsValue In o.GetArray("Servers").Elements
                ss.Servers.Add(Server.DeSerialize(DirectCast(ov, JhsObject)))
            Next
            ss.SkipLow = o.GetBool("SkipLow", False)
            ss.PollingIVGood = o.GetInt("PollingIVAllUp")
            ss.PollingIVBad = o.GetInt("PollingIVSomeDown")
            ss.PollingRetries = o.GetInt("PollingRetries")
            ss.PollingIVRetry = o.GetInt("PollingIVRetry")
            ss.PollingMethod = CType(FindEnumValue(PollingMethodID, o.GetString("PollingMethod")), PollingMethod)
            Select Case ss.PollingMethod
                Case PollingMethod.PING
                    ss.PollingConfig = New EmptyConfig
                Case PollingMethod.TCP
                    ss.PollingConfig = PollerTcpConfig.DeSerialize(o.GetObject("PollingConfig"))
                Case PollingMethod.HTTP
                    ss.PollingConfig = PollerHttpConfig.DeSerialize(o.GetObject("PollingConfig"))
                Case PollingMethod.DNS
                    ss.PollingConfig = PollerDnsConfig.DeSerialize(o.GetObject("PollingConfig"))
                Case PollingMethod.CmdLine
                    ss.PollingConfig = PluginCmdLineConfig.DeSerialize(o.GetObject("PollingConfig"))
            End Select
            For Each ov As JhsValue In o.GetArray("HostNames").Elements
                ss.DnsHostNames.Add(DnsName.Parse(DirectCast(ov, JhsString).Value, True))
            Next
            ss.DnsHostOrder = CType(FindEnumValue(DnsHostOrderID, o.GetString("DnsIpOrder")), DnsHostOrder)
            ss.AllFailLikeAllUp = o.GetBool("DnsAllFailLikeAllUp")
            If o.Members.ContainsKey("DnsAllFailIP") Then ss.AllFailIP = IpAddress.Parse(o.GetString("DnsAllFailIP"))
            ss.DnsRecTTL = o.GetInt("DnsRecTTL")
            ss.UpdateDefaultDns = o.GetBool("DnsUpdateDefault")
            For Each ov As JhsValue In o.GetArray("DnsServers").Elements
                ss.DnsServers.Add(DnsServer.DeSerialize(DirectCast(ov, JhsObject)))
            Next
            ss.UseDefaultNotify = o.GetBool("NotifyDefault")
            For Each ov As JhsValue In o.GetArray("Notify").Elements
                ss.Notifiers.Add(NotifyHandler.DeSerialize(DirectCast(ov, JhsObject)))
            Next
            Return ss
        End Function

    End Class

    Partial Friend Class NotifyHandler

        Friend Shared Function DeSerialize(o As JhsObject) As NotifyHandler
            Dim n As New NotifyHandler
            If o.GetInt("v", 2) <> 2 Then Throw New ArgumentException("Unknown configuration data version")
            n.ID = Guid.Parse(o.GetString("ID"))
            n.Method = CType(FindEnumValue(NotifyMethodID, o.GetString("Method")), NotifyMethod)
            n.EvServerDown = o.GetBool("EventServerDown")
            n.EvServerRecover = o.GetBool("EventServerRecover")
            n.EvDnsUpdateFail = o.GetBool("EventDnsUpdateFail")
            n.EvDnsUpdateRecover = o.GetBool("EventDnsUpdateRecover")
            n.EvGeneral = o.GetBool("EventGeneral")
            Select Case n.Method
                Case NotifyMethod.Email
                    n.MethodConfig = NotifierEmailConfig.DeSerialize(o.GetObject("MethodConfig"))
                Case NotifyMethod.WinEvent
                    n.MethodConfig = New EmptyConfig
                Case NotifyMethod.Http
                    n.MethodConfig = BaseHttpConfig.DeSerialize(o.GetObject("MethodConfig"))
                Case NotifyMethod.CmdLine
                    n.MethodConfig = PluginCmdLineConfig.DeSerialize(o.GetObject("MethodConfig"))
            End Select
            n.Notes = o.GetString("Notes", "")
            Return n
        End Function

    End Class

End Class
