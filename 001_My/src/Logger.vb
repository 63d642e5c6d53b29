''' <summary>
''' One current problem, shown until it is removed. Key is set when the problem belongs to one
''' DNS name on one DNS server of a set (see Logger.MakeKey), so it can be removed when it is over.
''' </summary>
Friend NotInheritable Class LogEntry
    Enum LogLevel
        Information
        Warning
        [Error]
    End Enum

    Friend Level As LogLevel
    Friend Message As String
    Friend Timestamp As Date = Date.UtcNow
    Friend Key As String
End Class

''' <summary>The list of current problems. Calls may come from any thread.</summary>
Friend NotInheritable Class Logger
    Private Shared ReadOnly _entries As New List(Of LogEntry)

    Public Shared Sub Add(ByVal entry As LogEntry)
        SyncLock _entries
            If Not _entries.Contains(entry) Then _entries.Add(entry)
        End SyncLock
    End Sub

    Public Shared Sub RemoveWhere(ByVal match As Predicate(Of LogEntry), ByVal broadcast As Boolean)
        SyncLock _entries
            _entries.RemoveAll(match)
        End SyncLock
    End Sub

    Public Shared Function GetSnapshot() As JhsArray
        Dim list As New JhsArray()
        SyncLock _entries
            For Each entry As LogEntry In _entries
                Dim item As New JhsObject()
                item.Add("level", entry.Level.ToString())
                item.Add("message", entry.Message)
                item.Add("time", entry.Timestamp)
                list.Elements.Add(item)
            Next
        End SyncLock
        Return list
    End Function

    Public Shared Function MakeKey(ByVal setId As Guid, ByVal host As ObjectReference, ByVal name As DnsName) As String
        Return setId.ToString("N") & "|" & host.ToFullName().ToLowerInvariant() & "|" & name.ToFullName().ToLowerInvariant()
    End Function

    ''' <summary>Removes the problem kept under this key: it is over.</summary>
    Public Shared Sub RemoveProblem(ByVal setId As Guid, ByVal host As ObjectReference, ByVal name As DnsName)
        Dim key As String = MakeKey(setId, host, name)
        RemoveWhere(Function(entry) entry.Key = key, True)
    End Sub
End Class
