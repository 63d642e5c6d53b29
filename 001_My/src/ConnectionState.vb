''' <summary>
''' Tracks the last DNS update outcome for one host name. SetStatus records success or failure with
''' a timestamp, and ToRecord and FromRecord move the status and failure reason to and from a
''' JhsObject.
''' </summary>
Public NotInheritable Class ConnectionState
    Friend _hostName As DnsName
    Friend _status As UpdateStatus = UpdateStatus.Pending
    Friend _failureReason As String
    Friend _isPending As Boolean = True
    Friend _lastUpdated As Date = New Date(630822816000000000L)

    ''' <summary>
    ''' Success clears the reason and the pending flag; failure stores the reason and sets pending
    ''' again, so a state leaves pending only through a success.
    ''' </summary>
    Public Sub SetStatus(ByVal success As Boolean, ByVal reason As String)
        _lastUpdated = Date.UtcNow

        If success Then
            Me._status = UpdateStatus.Accepted
            Me._failureReason = Nothing
            Me._isPending = False
        Else
            Me._status = UpdateStatus.Rejected
            Me._failureReason = reason
            Me._isPending = True
        End If
    End Sub

    Friend Function ToRecord() As JhsObject
        Dim record As New JhsObject
        record.Add(StringResolver.ResolveString(1776940249), _hostName.ToString(False))
        record.Add(StringResolver.ResolveString(1776940238), UpdateStatusText.Format(_status))
        ' The reason key is written only for Rejected, which matches FromRecord reading it only in
        ' that case.
        If _status = UpdateStatus.Rejected Then
            record.Add(StringResolver.ResolveString(1776940081), _failureReason)
        End If
        Return record
    End Function
    ''' <summary>
    ''' Only the status and the reason are restored. _hostName, _isPending and _lastUpdated keep
    ''' their current values.
    ''' </summary>
    Public Sub FromRecord(ByVal record As JhsObject)
        _status = UpdateStatusText.Read(record, StringResolver.ResolveString(1776940238))
        If _status = UpdateStatus.Rejected Then
            _failureReason = record.GetString(StringResolver.ResolveString(1776940081))
        End If
    End Sub
End Class
