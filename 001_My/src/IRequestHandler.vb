''' <summary>
''' This is the contract for the check handlers that CommandRunner creates and caches by definition.
''' </summary>
Public Interface IRequestHandler
    Function IsReady() As Boolean
    Function ExecuteAsync(ByVal context As RequestContext, ByVal target As String, ByVal cancellationToken As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of CheckOutcome)

    NotInheritable Class RequestContext
        Friend _endpoint As DnsName
        Friend _targets() As IpAddress
        Friend _index As Integer
        Friend _source As DnsName
    End Class
End Interface
