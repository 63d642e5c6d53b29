''' <summary>
''' Kinds of event. MacroProcessor.Dispatch maps each to a notifier switch, and Error passes all of them.
''' </summary>
Friend Enum EventSeverity
    Information
    Warning
    Failure
    Recovery
    Escalation
    [Error]
End Enum

''' <summary>
''' One event to be delivered to the notifiers.
''' </summary>
Friend NotInheritable Class LogEvent
    Friend Severity As EventSeverity
    Friend Message As String
    Friend ServerSetName As String
    Friend ServerSetId As Guid
    Friend ServerAddress As IpAddress
    Friend ServerName As String
    Friend Detail As String
    Friend CreatedUtc As Date = Date.UtcNow
    Friend DnsServerHost As ObjectReference
    Friend HostName As DnsName

    Friend Function GetTimeText() As String
        Return CreatedUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Friend Function GetSummary() As String
        Return If(ServerSetName Is Nothing, "", ServerSetName & ": ") & SeverityNames.GetName(CInt(Severity)) & " - " & Message
    End Function

    Friend Function GetDetails() As String
        Dim text As New System.Text.StringBuilder
        text.AppendLine("Time: " & GetTimeText())
        If ServerSetName IsNot Nothing Then text.AppendLine("Server set: " & ServerSetName & " (" & ServerSetId.ToString() & ")")
        If ServerAddress IsNot Nothing OrElse ServerName IsNot Nothing Then text.AppendLine("Server: " & ServerName & If(ServerAddress Is Nothing, "", " [" & ServerAddress.ToString() & "]"))
        If DnsServerHost IsNot Nothing Then text.AppendLine("DNS server: " & DnsServerHost.ToDisplayName(False))
        If HostName IsNot Nothing Then text.AppendLine("Host name: " & HostName.ToString(False))
        If Detail IsNot Nothing Then text.AppendLine(Detail)
        Return text.ToString()
    End Function
End Class

Friend NotInheritable Class SeverityNames
    Friend Shared Function GetName(ByVal severity As Integer) As String
        Return CType(severity, EventSeverity).ToString()
    End Function
End Class
