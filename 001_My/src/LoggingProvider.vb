''' <summary>
''' Base of the notification senders. The queue hands each event to DeliverAsync, which keeps its header,
''' body and severity for the sender and delivers it through the sender's SendAsync.
''' </summary>
Friend MustInherit Class LoggingProvider
    ' When set, the queue URL-escapes the values it hands to DeliverAsync.
    Friend UrlEncode As Boolean
    Private _header As String
    Private _body As String
    Private _severity As EventSeverity

    Friend ReadOnly Property Channel As LoggingProvider
        Get
            Return Me
        End Get
    End Property

    Friend Async Function DeliverAsync(ByVal item As LogEvent, ByVal message As String, ByVal detail As String, ByVal severityName As String, ByVal setName As String, ByVal setId As String, ByVal serverAddress As String, ByVal serverName As String, ByVal dnsServer As String, ByVal hostName As String, ByVal timestamp As String, ByVal summary As String, ByVal note As String, ByVal summaryCopy As String) As Task(Of Boolean)
        _header = message
        _body = detail
        _severity = item.Severity
        Return (Await SendAsync(item)).Successful
    End Function

    Friend MustOverride Function SendAsync(ByVal item As LogEvent) As Task(Of CheckOutcome)

    Friend ReadOnly Property Severity As EventSeverity
        Get
            Return _severity
        End Get
    End Property

    Friend Function GetHeader() As String
        Return _header
    End Function

    Friend Function GetBody() As String
        Return _body
    End Function
End Class
