''' <summary>
''' Contract for an update handler: callers check IsReady before ExecuteAsync, which receives a
''' RequestContext carrying host name, addresses, TTL and zone.
''' </summary>
Public Interface IRequestHandler
    Function IsReady() As Boolean
    Function ExecuteAsync(ByVal context As RequestContext, ByVal target As String, ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of CheckOutcome)

    NotInheritable Class RequestContext
        Friend _hostName As DnsName
        Friend _addresses() As IpAddress
        Friend _ttl As Integer
        Friend _zone As DnsName
    End Class
End Interface
