Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' The state of one host name on one DNS server.
''' </summary>
Public Enum UpdateStatus
    Pending
    Accepted
    Rejected
End Enum

Friend NotInheritable Class UpdateStatusText
    Friend Shared Function Format(ByVal status As UpdateStatus) As String
        Return status.ToString()
    End Function

    Friend Shared Function Read(ByVal record As JhsObject, ByVal key As String) As UpdateStatus
        Return CType([Enum].Parse(GetType(UpdateStatus), record.GetString(key)), UpdateStatus)
    End Function
End Class

''' <summary>
''' Why a DNS update failed: the DNS server answered no, it could not be reached, or the update
''' could not be run at all.
''' </summary>
Friend Enum UpdateFailure
    Refused
    Unreachable
    [Error]
End Enum

''' <summary>
''' DNS UPDATE (RFC 2136) over UDP to port 53 of the DNS server: deletes the name's A or AAAA
''' records and adds one per address, signed with TSIG when configured.
''' </summary>
Friend NotInheritable Class DnsUpdateHandler
    Implements IRequestHandler

    Private ReadOnly _address As IpAddress
    Private ReadOnly _config As DnsUpdaterDnsConfig
    Friend UseEdns0 As Boolean = True

    Public Sub New(ByVal address As IpAddress, ByVal config As DnsUpdaterDnsConfig)
        _address = address
        _config = config
    End Sub

    Public Function IsReady() As Boolean Implements IRequestHandler.IsReady
        Return True
    End Function

    Public Async Function ExecuteAsync(ByVal context As IRequestHandler.RequestContext, ByVal target As String, ByVal cancellationToken As CancellationToken) As Task(Of CheckOutcome) Implements IRequestHandler.ExecuteAsync
        Dim message = BuildUpdate(context, AppConfig.Random.Next(65536))
        If _config.UseTSIG Then
            message = New TSigSigner(_config.TSIGAlgo, _config.TSIGKeyName, _config.TSIGKeyValue).Sign(message, Date.UtcNow)
        End If
        Dim reply = Await ExchangeAsync(message, cancellationToken)
        Dim code = New DnsMessageReader(reply).GetResponseCode()
        Dim result As New CheckOutcome
        result.Successful = (code = DnsMessageReader.DnsResponseCode.NoError)
        If Not result.Successful Then
            result.Message = "the DNS server answered " & code.ToString()
        End If
        Return result
    End Function

    Friend Function BuildUpdate(ByVal context As IRequestHandler.RequestContext, ByVal id As Integer) As Byte()
        Dim type = CByte(If(context._addresses(0).GetIpVersion() = 6, AppConfig.DnsRecordType.AAAA, AppConfig.DnsRecordType.A))
        Dim name = context._hostName.ToWire()
        Dim updates = context._addresses.Length + 1
        Dim writer = New PacketWriter()
        writer.WriteBytes(New Byte() {CByte(id >> 8 And 255), CByte(id And 255), &H28, 0, 0, 1, 0, 0, CByte(updates >> 8), CByte(updates And 255), 0, CByte(If(UseEdns0, 1, 0))})
        writer.WriteBytes(context._zone.ToWire())
        writer.WriteBytes(New Byte() {0, CByte(AppConfig.DnsRecordType.SOA), 0, 1})
        ' Class ANY with no data deletes the whole RRset.
        writer.WriteBytes(name)
        writer.WriteBytes(New Byte() {0, type, 0, 255, 0, 0, 0, 0, 0, 0})
        For Each address In context._addresses
            Dim data = address.GetBytes()
            writer.WriteBytes(name)
            writer.WriteBytes(New Byte() {0, type, 0, 1, CByte(context._ttl >> 24 And 255), CByte(context._ttl >> 16 And 255), CByte(context._ttl >> 8 And 255), CByte(context._ttl And 255), 0, CByte(data.Length)})
            writer.WriteBytes(data)
        Next
        If UseEdns0 Then
            writer.WriteBytes(New Byte() {0, 0, 41, 16, 0, 0, 0, 0, 0, 0, 0})
        End If
        Return writer.ToArray()
    End Function

    Private Async Function ExchangeAsync(ByVal message As Byte(), ByVal cancellationToken As CancellationToken) As Task(Of Byte())
        Using client As New UdpClient(_address.GetAddressFamily())
            Using cancellationToken.Register(Sub() client.Close())
                client.Connect(New IPEndPoint(_address.ToIPAddress(), 53))
                Await client.SendAsync(message, message.Length)
                For attempt As Integer = 1 To 5
                    Dim received = Await AsyncHelpers.StartAsync(client.ReceiveAsync(), 10)
                    Dim data = received.Buffer
                    If data.Length >= 12 AndAlso data(0) = message(0) AndAlso data(1) = message(1) Then
                        Return data
                    End If
                Next
            End Using
        End Using
        Throw New TimeoutException()
    End Function

    ''' <summary>
    ''' Asks the DNS server for the SOA of the name and then of its parents; the zone is the owner
    ''' of the SOA found. Falls back to the parent of the name.
    ''' </summary>
    Friend Shared Async Function FindZoneAsync(ByVal server As IpAddress, ByVal name As DnsName) As Task(Of DnsName)
        For index As Integer = 0 To name.LabelCount() - 2
            Dim candidate = If(index = 0, name, name.SubName(index, name.LabelCount() - index))
            Dim response = Await DnsClient.QueryAsync(server, candidate, AppConfig.DnsRecordType.SOA, False)
            If Not String.IsNullOrEmpty(response.ErrorMessage) Then Exit For
            Dim zone = ReadSoaOwner(response.Value, name)
            If zone IsNot Nothing Then
                Return If(zone = name, name, zone)
            End If
        Next
        Return name.SubName(1, name.LabelCount() - 1)
    End Function

    Private Shared Function ReadSoaOwner(ByVal reader As DnsMessageReader, ByVal name As DnsName) As DnsName
        For section As Integer = 1 To 2
            If Not reader.ValidateResponse(section) Then Return Nothing
            For i As Integer = 0 To reader.GetSectionCount(section) - 1
                Dim owner As String = Nothing
                If Not reader.ReadDomainName(owner, False) OrElse reader.GetRemaining() < 10 Then Return Nothing
                Dim type As Integer = reader.ReadUInt16()
                reader.ReadUInt16()
                reader.ReadInt32()
                reader.Skip(reader.ReadUInt16())
                Dim zone As DnsName = Nothing
                If type = AppConfig.DnsRecordType.SOA AndAlso DnsName.TryParse(owner, zone, True) AndAlso zone.LabelCount() > 0 AndAlso name.IsSubNameOf(zone) Then
                    Return zone
                End If
            Next
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' DNS update by an HTTP request, judged by its success settings.
''' </summary>
Friend NotInheritable Class HttpUpdateHandler
    Implements IRequestHandler

    Private ReadOnly _address As IpAddress
    Private ReadOnly _config As BaseHttpConfig

    Public Sub New(ByVal address As IpAddress, ByVal config As BaseHttpConfig)
        _address = address
        _config = config
    End Sub

    Public Function IsReady() As Boolean Implements IRequestHandler.IsReady
        Return True
    End Function

    ''' <summary>
    ''' The event macros fill in the update: the first address, all addresses (as the detail), the
    ''' host name and the DNS server.
    ''' </summary>
    Friend Shared Function ExpandTemplate(ByVal template As String, ByVal context As IRequestHandler.RequestContext, ByVal target As String, ByVal server As IpAddress, ByVal urlEncode As Boolean) As String
        Dim evt = New LogEvent With {.ServerAddress = context._addresses(0), .Detail = target, .DnsServerHost = New ObjectReference(server), .HostName = context._hostName}
        Return MacroProcessor.ExpandMacros(template, evt, urlEncode)
    End Function

    Public Function ExecuteAsync(ByVal context As IRequestHandler.RequestContext, ByVal target As String, ByVal cancellationToken As CancellationToken) As Task(Of CheckOutcome) Implements IRequestHandler.ExecuteAsync
        Return RequestAsync(_config, ExpandTemplate(_config.URL, context, target, _address, True), cancellationToken)
    End Function

    ''' <summary>
    ''' One request to the URL with the settings' authentication, judged by their success rules
    ''' (the DNS update and the HTTP notifier send it alike).
    ''' </summary>
    Friend Shared Async Function RequestAsync(ByVal config As BaseHttpConfig, ByVal url As String, ByVal cancellationToken As CancellationToken) As Task(Of CheckOutcome)
        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Proxy = Nothing
        request.KeepAlive = False
        If config.Authenticate Then
            request.Credentials = New NetworkCredential(config.AuthID, config.AuthPW)
        End If
        Dim response As HttpWebResponse
        Using cancellationToken.Register(Sub() request.Abort())
            Try
                response = CType(Await AsyncHelpers.StartAsync(request.GetResponseAsync(), 30), HttpWebResponse)
            Catch ex As WebException When ex.Status = WebExceptionStatus.ProtocolError
                response = CType(ex.Response, HttpWebResponse)
            End Try
        End Using
        Dim result As New CheckOutcome
        Using response
            Dim body = String.Empty
            If config.Success.ReadsBody Then
                Using reader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    body = Await reader.ReadToEndAsync()
                End Using
            End If
            result.Info = CStr(CInt(response.StatusCode)) & " " & response.StatusDescription
            Dim errorText = String.Empty
            result.Successful = config.Success.Validate(response, body, errorText)
            result.Message = errorText
        End Using
        Return result
    End Function
End Class

''' <summary>
''' DNS update by a command line, judged like the command-line poll.
''' </summary>
Friend NotInheritable Class CmdLineUpdateHandler
    Inherits ProbeEvaluator
    Implements IRequestHandler

    Private ReadOnly _address As IpAddress

    Public Sub New(ByVal address As IpAddress, ByVal config As PluginCmdLineConfig)
        _address = address
        Me.Config = config
    End Sub

    Public Overrides Function ExecuteAsync(ByVal address As IpAddress, ByVal token As CancellationToken) As Task(Of CheckOutcome)
        Return PerformTest(Config.ExecArgs, False)
    End Function

    Public Function IsReady() As Boolean Implements IRequestHandler.IsReady
        Return True
    End Function

    Public Function UpdateAsync(ByVal context As IRequestHandler.RequestContext, ByVal target As String, ByVal cancellationToken As CancellationToken) As Task(Of CheckOutcome) Implements IRequestHandler.ExecuteAsync
        Return PerformTest(HttpUpdateHandler.ExpandTemplate(Config.ExecArgs, context, target, _address, False), False)
    End Function
End Class
