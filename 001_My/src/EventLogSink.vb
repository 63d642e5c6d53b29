' Writes a log event to the system event log under a fixed source name, with the header and body
' joined by a separator. Warning and Failure severities become Warning entries and all others
' Information, with event ID 100 plus the severity value. A write exception yields an unsuccessful
' CheckOutcome carrying its message.
Partial Friend NotInheritable Class EventLogSink
    Inherits LoggingProvider

    'writes the entry to the system event log
    Friend Overrides Async Function SendAsync(item As LogEvent) As Task(Of CheckOutcome)
        Dim entryType As EventLogEntryType
        Try
            Select Case Severity
                Case EventSeverity.Warning, EventSeverity.Failure
                    entryType = EventLogEntryType.Warning
                Case Else
                    entryType = EventLogEntryType.Information
            End Select
            EventLog.WriteEntry(StringResolver.ResolveString(1776942134), GetHeader() & StringResolver.ResolveString(1776938593) & GetBody(), entryType, 100 + CInt(Severity))
        Catch ex As Exception
            Return New CheckOutcome With {.Successful = False, .Message = ex.Message}
        End Try
        Return New CheckOutcome With {.Successful = True}
    End Function

End Class
