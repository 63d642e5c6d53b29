Friend NotInheritable Class StateRecord
    Inherits jm

    Friend _name As String
    Friend _isLocal As Boolean
    Friend _entries As ju

    ''' <summary>
    ''' Starts with empty entries, so a new record never holds Nothing. FromRecord replaces them.
    ''' </summary>
    Public Sub New()
        _entries = New ju()
    End Sub

    Public Function ToRecord() As ab.ao
        Dim record As New ab.NameValuePair

        record.sd(StringResolver.ResolveString(1776934642), _name)

        ' The flag is written only when True. FromRecord reads a missing flag as False, so the
        ' value round-trips.
        If _isLocal Then
            record.sa(StringResolver.ResolveString(1776915855), _isLocal)
        End If

        record.sf(StringResolver.ResolveString(1776934434), _entries.dan)

        Return record
    End Function
    Public Shared Function FromRecord(ByVal record As ab.NameValuePair) As StateRecord
        Dim state As New StateRecord

        ' Ensure that the record version is correct.
        If record.sl(StringResolver.ResolveString(1776934535), 2) <> 2 Then
            Throw New Exception(StringResolver.ResolveString(1776942291))
        End If

        state._name = record.so(StringResolver.ResolveString(1776934642))

        state._isLocal = record.sh(StringResolver.ResolveString(1776915855), False)

        state._entries = ju.dao(record.st(StringResolver.ResolveString(1776934434)))

        Return state
    End Function
End Class
