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
    Friend agu As String
    Friend agv As Guid
    Friend agw As IpAddress
    Friend agx As String
    Friend agy As String
    Friend agz As Date = Date.UtcNow
    Friend aha As ObjectReference
    Friend ahb As DnsName

    Friend Function ahc() As String
        Return agz.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Friend Function ahd() As String
        Return If(agu Is Nothing, "", agu & ": ") & dt.apa(CInt(Severity)) & " - " & Message
    End Function

    Friend Function ahe() As String
        Dim text As New System.Text.StringBuilder
        text.AppendLine("Time: " & ahc())
        If agu IsNot Nothing Then text.AppendLine("Server set: " & agu & " (" & agv.ToString() & ")")
        If agw IsNot Nothing OrElse agx IsNot Nothing Then text.AppendLine("Server: " & agx & If(agw Is Nothing, "", " [" & agw.ToString() & "]"))
        If aha IsNot Nothing Then text.AppendLine("DNS server: " & aha.ToDisplayName(False))
        If ahb IsNot Nothing Then text.AppendLine("Host name: " & ahb.ToString(False))
        If agy IsNot Nothing Then text.AppendLine(agy)
        Return text.ToString()
    End Function
End Class

Friend NotInheritable Class dt
    Friend Shared Function apa(ByVal severity As Integer) As String
        Return CType(severity, EventSeverity).ToString()
    End Function
End Class
