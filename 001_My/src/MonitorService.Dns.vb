Imports System.Threading

Partial Friend NotInheritable Class MonitorService

    Private ReadOnly _dnsStates As New Dictionary(Of String, ConnectionState)
    Private ReadOnly _dnsLastRun As New Dictionary(Of Guid, Date)
    Private _publishedAddresses As IpAddress() = New IpAddress() {}
    Private _roundRobin As Integer

    Private Function GetDnsServers() As List(Of SfoConfig.DnsServer)
        Return If(Definition.UpdateDefaultDns, AppConfig.AppConfig.DefaultDNSServers, Definition.DnsServers)
    End Function

    Private Function GetDnsState(ByVal server As SfoConfig.DnsServer, ByVal name As DnsName) As ConnectionState
        Dim key = server.ID.ToString() & " " & name.ToString(True)
        Dim state As ConnectionState = Nothing
        SyncLock _dnsStates
            If Not _dnsStates.TryGetValue(key, state) Then
                state = New ConnectionState With {._hostName = name}
                _dnsStates.Add(key, state)
            End If
        End SyncLock
        Return state
    End Function

    ''' <summary>
    ''' Updates each host name on each DNS server when the addresses to publish changed, when the
    ''' DNS server's ReCheckDns seconds passed, when its last update failed, or when forced.
    ''' </summary>
    Friend Async Function UpdateDnsAsync(ByVal force As Boolean, ByVal token As CancellationToken) As Task
        If Definition.Servers.Count = 0 OrElse Definition.DnsHostNames.Count = 0 Then Return
        Dim addresses = SelectAddresses(Definition.IPv6)
        If addresses.Length = 0 Then Return
        Dim changed = Not addresses.OrderBy(Function(address) address).SequenceEqual(_publishedAddresses.OrderBy(Function(address) address))
        Dim runs As New List(Of Task)
        Using slots As New SemaphoreSlim(Math.Max(1, AppConfig.AppConfig.MaxCCDnsUpdaters))
            For Each server In GetDnsServers()
                Dim last As Date
                Dim due = force OrElse changed OrElse Not _dnsLastRun.TryGetValue(server.ID, last) OrElse Date.UtcNow >= last.AddSeconds(server.ReCheckDns)
                For Each name In Definition.DnsHostNames
                    Dim state = GetDnsState(server, name)
                    If due OrElse state._isPending Then
                        runs.Add(RunDnsUpdateAsync(server, state, addresses, slots, token))
                    End If
                Next
                If due Then _dnsLastRun(server.ID) = Date.UtcNow
            Next
            Await Task.WhenAll(runs)
        End Using
        _publishedAddresses = addresses
    End Function

    Private Async Function RunDnsUpdateAsync(ByVal server As SfoConfig.DnsServer, ByVal state As ConnectionState, ByVal addresses As IpAddress(), ByVal slots As SemaphoreSlim, ByVal token As CancellationToken) As Task
        Await slots.WaitAsync()
        Dim address As IpAddress = Nothing
        Try
            If token.IsCancellationRequested Then Return
            If server.Host.HasHandle Then
                address = server.Host.GetHandle()
            Else
                Try
                    address = IpAddress.FromIPAddress((Await System.Net.Dns.GetHostAddressesAsync(server.Host.GetLocation().ToString(False)))(0))
                Catch ex As Exception
                    ReportDnsFailure(server, Nothing, addresses(0).GetIpVersion() = 6, UpdateFailure.Unreachable, ex.Message, state, Nothing)
                    Return
                End Try
            End If
            Await New CommandRunner(Me, server, address, state, addresses, token).RunAsync()
        Catch ex As Exception
            ReportDnsFailure(server, address, addresses(0).GetIpVersion() = 6, UpdateFailure.Error, ex.Message, state, Nothing)
        Finally
            slots.Release()
        End Try
    End Function

    ''' <summary>
    ''' The addresses to publish now, of one IP version, as DnsHostOrder picks them among the
    ''' responding servers. With none responding, AllFailLikeAllUp takes every enabled server,
    ''' otherwise AllFailIP is published when set.
    ''' </summary>
    Friend Function SelectAddresses(ByVal ipv6 As Boolean) As IpAddress()
        Dim version = If(ipv6, 6, 4)
        Dim up As New List(Of SfoConfig.Server)
        For Each item In Items
            If item.IsResponding() AndAlso item._source.PublicIP.GetIpVersion() = version Then up.Add(item._source)
        Next
        If up.Count = 0 Then
            If Definition.AllFailLikeAllUp Then
                up = Definition.Servers.Where(Function(server) Not server.Disabled AndAlso server.PublicIP.GetIpVersion() = version).ToList()
            ElseIf Definition.AllFailIP IsNot Nothing AndAlso Definition.AllFailIP.GetIpVersion() = version Then
                Return New IpAddress() {Definition.AllFailIP}
            End If
            If up.Count = 0 Then Return New IpAddress() {}
        End If

        Select Case Definition.DnsHostOrder
            Case SfoConfig.DnsHostOrder.AllResponding
                Return up.Select(Function(server) server.PublicIP).ToArray()
            Case SfoConfig.DnsHostOrder.SimpleRoundRobin
                Dim position = Interlocked.Increment(_roundRobin) And Integer.MaxValue
                Return New IpAddress() {up((position - 1) Mod up.Count).PublicIP}
            Case SfoConfig.DnsHostOrder.WeightedRoundRobin
                Dim total = up.Sum(Function(server) Math.Max(0, server.RRWeight))
                Dim pick = If(total > 0, AppConfig.Random.Next(total), 0)
                For Each server In up
                    pick -= Math.Max(0, server.RRWeight)
                    If pick < 0 Then Return New IpAddress() {server.PublicIP}
                Next
                Return New IpAddress() {up(0).PublicIP}
            Case Else
                ' SkipLow: a server still responding keeps the name; one earlier in the list that
                ' comes back does not take it over.
                If Definition.SkipLowReally AndAlso _publishedAddresses.Length = 1 AndAlso up.Any(Function(server) server.PublicIP = _publishedAddresses(0)) Then
                    Return _publishedAddresses
                End If
                Return New IpAddress() {up(0).PublicIP}
        End Select
    End Function

    Friend Function GetDnsStatus() As JhsArray
        Dim list As New JhsArray
        For Each server In GetDnsServers()
            For Each name In Definition.DnsHostNames
                Dim record = GetDnsState(server, name).ToRecord()
                record.Add("Server", server.Host.ToDisplayName(False))
                list.Elements.Add(record)
            Next
        Next
        Return list
    End Function

    ''' <summary>
    ''' An update failed: the state turns Rejected, the problem is logged and kept as the current
    ''' one for this name and DNS server, and an event is raised when it was not failing already.
    ''' </summary>
    Friend Sub ReportDnsFailure(ByVal server As SfoConfig.DnsServer, ByVal address As IpAddress, ByVal ipv6 As Boolean, ByVal kind As UpdateFailure, ByVal message As String, ByVal state As ConnectionState, ByVal detail As String)
        Dim wasRejected = (state._status = UpdateStatus.Rejected)
        Dim reason = If(String.IsNullOrEmpty(detail), message, message & " (" & detail & ")")
        state.SetStatus(False, reason)
        Dim target = server.Host.ToDisplayName(False) & If(address Is Nothing OrElse server.Host.HasHandle, String.Empty, " (" & address.ToString() & ")")
        Dim text = "Could not update the " & If(ipv6, "AAAA", "A") & " records of " & state._hostName.ToString(False) & " on " & target & ": " & reason
        TraceLog.Write(TraceLog.LogLevel.Warning, text, Definition.Name)
        Logger.RemoveProblem(Definition.ID, server.Host, state._hostName)
        Logger.Add(New LogEntry With {.Key = Logger.MakeKey(Definition.ID, server.Host, state._hostName), .Level = If(kind = UpdateFailure.Refused, LogEntry.LogLevel.Warning, LogEntry.LogLevel.Error), .Message = text})
        If Not wasRejected Then
            NotifyEvent(New LogEvent With {.Severity = EventSeverity.Failure, .Message = text, .ServerSetName = Definition.Name, .ServerSetId = Definition.ID, .Detail = reason, .DnsServerHost = server.Host, .HostName = state._hostName})
        End If
        SessionRegistry.BroadcastEvent(Definition.ID, server.Host, state)
        DnsUpdateFinished(False)
    End Sub

    ''' <summary>
    ''' One update is over: the sessions get the set's state, which holds the DNS status.
    ''' </summary>
    Friend Sub DnsUpdateFinished(ByVal success As Boolean)
        SessionRegistry.BroadcastStateChange(Me)
    End Sub
End Class
