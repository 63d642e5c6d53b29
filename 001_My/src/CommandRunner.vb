' Performs one DNS update for a host name against one configured server and reports the result to
' the owning MonitorService. The constructor reuses or builds the request handler for the server
' definition. RunAsync then fills a RequestContext, looks up the zone for the DNS and MS methods,
' and runs the handler. Every path through RunAsync ends in ReportResult or ReportFailure, which
' update the shared ConnectionState and notify the service.
Imports System.Threading

Friend NotInheritable Class CommandRunner
    Private ReadOnly _service As MonitorService
    Private ReadOnly _definition As SfoConfig.DnsServer
    Private ReadOnly _address As IpAddress
    Private ReadOnly _state As ConnectionState
    Private ReadOnly _addresses As IpAddress()
    Private ReadOnly _cancellationToken As System.Threading.CancellationToken
    Private ReadOnly _handler As IRequestHandler
    ''' <summary>
    ''' This is shared by every instance and keyed by the definition's ID, so each handler is built
    ''' once and then reused.
    ''' </summary>
    Friend Shared Handlers As New Dictionary(Of Guid, IRequestHandler)
    Public Sub New(ByVal service As MonitorService, ByVal definition As SfoConfig.DnsServer, ByVal address As IpAddress, ByVal state As ConnectionState, ByVal addresses As IpAddress(), ByVal cancellationToken As System.Threading.CancellationToken)
        _service = service
        _definition = definition
        _address = address
        _state = state
        _addresses = addresses
        _cancellationToken = cancellationToken

        ' On a cache hit the handler keeps the address it was first built with; the address
        ' argument is used here only when the handler is created.
        If Not Handlers.TryGetValue(_definition.ID, _handler) Then
            Select Case _definition.Method
                Case SfoConfig.DnsUpdateMethod.DNS
                    ' The MethodConfig payload must be of the type matching Method, or DirectCast throws.
                    _handler = New DnsUpdateHandler(address, DirectCast(definition.MethodConfig, DnsUpdaterDnsConfig))
                Case SfoConfig.DnsUpdateMethod.Http
                    _handler = New HttpUpdateHandler(address, DirectCast(definition.MethodConfig, BaseHttpConfig))
                Case SfoConfig.DnsUpdateMethod.CmdLine
                    _handler = New CmdLineUpdateHandler(address, DirectCast(definition.MethodConfig, PluginCmdLineConfig))
                Case SfoConfig.DnsUpdateMethod.MS
                    _handler = New TcpProbeClient(address, DirectCast(definition.MethodConfig, DnsUpdaterMsConfig))
                Case Else
                    ' Any other Method value stops construction with an exception, and nothing is
                    ' cached for the ID.
                    Throw New System.Exception(StringResolver.ResolveString(1776928535))
            End Select

            Handlers.Add(_definition.ID, _handler)
        End If
    End Sub
    ''' <summary>
    ''' Runs the update once: ReportResult on success, ReportFailure on failure. A handler that is not
    ''' ready is reported as not updated.
    ''' </summary>
    Friend Async Function RunAsync() As Task
        Dim context = New IRequestHandler.RequestContext
        context._hostName = _state._hostName
        context._addresses = _addresses
        context._ttl = _service.Definition.DnsRecTTL
        Dim update = TryCast(_handler, DnsUpdateHandler)
        ' EDNS0 is set on every run, so a cached DnsUpdateHandler picks up the current
        ' definition's flag before it executes.
        If update IsNot Nothing Then update.UseEdns0 = _definition.UseEDNS0
        ' A handler that is not ready goes through ReportResult(False), which logs a warning and
        ' marks the state Rejected with no reason, rather than through ReportDnsFailure.
        If Not _handler.IsReady() Then
            ReportResult(False)
            Return
        End If
        Dim outcome As CheckOutcome
        Try
            ' Only the DNS and MS methods need the zone; for Http and CmdLine, context._zone stays
            ' Nothing.
            If _definition.Method = SfoConfig.DnsUpdateMethod.DNS OrElse _definition.Method = SfoConfig.DnsUpdateMethod.MS Then
                context._zone = Await DnsUpdateHandler.FindZoneAsync(_address, _state._hostName)
            End If
            outcome = Await _handler.ExecuteAsync(context, String.Join(" ", _addresses.Select(Function(address) address.ToString())), _cancellationToken)
        Catch ex As Exception
            ' Exceptions from the zone lookup or the handler are classed by type:
            ' TimeoutException, SocketException and WebException become Unreachable, anything else
            ' becomes Error, and no detail is passed.
            ReportFailure(ex.Message, If(TypeOf ex Is TimeoutException OrElse TypeOf ex Is System.Net.Sockets.SocketException OrElse TypeOf ex Is System.Net.WebException, UpdateFailure.Unreachable, UpdateFailure.Error), Nothing)
            Return
        End Try
        If outcome.Successful Then
            ReportResult(True)
        Else
            ' A completed call that reports no success counts as Refused and carries the handler's
            ' Info as detail.
            ReportFailure(outcome.Message, UpdateFailure.Refused, outcome.Info)
        End If
    End Function
    ''' <summary>
    ''' Clears any recorded problem for this host and logs at Information or Warning. It emits a
    ''' recovery event when the previous status was Rejected, then stores and broadcasts the new
    ''' status.
    ''' </summary>
    Friend Sub ReportResult(ByVal success As Boolean)
        Dim target As String
        ' The server is shown by its address when the host is one; otherwise its name is followed
        ' by the address this runner targets.
        If _definition.Host.HasHandle Then
            target = _definition.Host.GetHandle.ToString
        Else
            target = _definition.Host.GetLocation.ToFullName & StringResolver.ResolveString(1776933543) & _address.ToString & StringResolver.ResolveString(1776933550)
        End If

        Logger.RemoveProblem(_service.Definition.ID, _definition.Host, _state._hostName)

        If success Then
            ' The IP version word comes from the first address only, so _addresses must not be
            ' empty.
            TraceLog.Write(TraceLog.LogLevel.Information, StringResolver.ResolveString(1776928631) & (If(_addresses(0).GetIpVersion = 6, StringResolver.ResolveString(1776928595), StringResolver.ResolveString(1776928619))) & StringResolver.ResolveString(1776932896) & _state._hostName.ToFullName & StringResolver.ResolveString(1776928600) & target, _service.Definition.Name)
        Else
            TraceLog.Write(TraceLog.LogLevel.Warning, StringResolver.ResolveString(1776926909) & (If(_addresses(0).GetIpVersion = 6, StringResolver.ResolveString(1776928595), StringResolver.ResolveString(1776928619))) & StringResolver.ResolveString(1776932896) & _state._hostName.ToFullName & StringResolver.ResolveString(1776928600) & target & StringResolver.ResolveString(1776926865), _service.Definition.Name)
        End If

        ' This test must come before SetStatus below, because it reads the status left by the
        ' previous run.
        If _state._status = UpdateStatus.Rejected Then
            Dim statusEvent = New LogEvent
            statusEvent.ServerSetId = _service.Definition.ID
            statusEvent.ServerSetName = _service.Definition.Name
            statusEvent.Severity = EventSeverity.Recovery
            statusEvent.Message = If(success, StringResolver.ResolveString(1776926922), StringResolver.ResolveString(1776926967))
            statusEvent.DnsServerHost = _definition.Host
            statusEvent.HostName = _state._hostName

            _service.NotifyEvent(statusEvent)
        End If

        _state.SetStatus(success, Nothing)
        SessionRegistry.BroadcastEvent(_service.Definition.ID, _definition.Host, _state)

        _service.DnsUpdateFinished(success)
    End Sub
    Friend Sub ReportFailure(ByVal message As String, ByVal kind As UpdateFailure, ByVal detail As String)
        _service.ReportDnsFailure(_definition, _address, _addresses(0).GetIpVersion = 6, kind, message, _state, detail)
    End Sub
End Class
