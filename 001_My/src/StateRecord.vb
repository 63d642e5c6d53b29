''' <summary>
''' Holds a name, a local flag and a set of HTTP success entries, converted to and from a JhsObject.
''' </summary>
Friend NotInheritable Class StateRecord
    Implements IConfig

    Friend _name As String
    Friend _isLocal As Boolean
    Friend _entries As HttpSuccessConfig

    Public Sub New()
        _entries = New HttpSuccessConfig()
    End Sub

    Public Function ToRecord() As JhsValue Implements IConfig.Serialize
        Dim record As New JhsObject

        record.Add(StringResolver.ResolveString(1776934642), _name)

        ' The local flag is written only when True; FromRecord defaults it to False, so both cases
        ' round-trip.
        If _isLocal Then
            record.Add(StringResolver.ResolveString(1776915855), _isLocal)
        End If

        record.Add(StringResolver.ResolveString(1776934434), _entries.Serialize)

        Return record
    End Function
    Public Shared Function FromRecord(ByVal record As JhsObject) As StateRecord
        Dim state As New StateRecord

        ' Ensure that the record version is correct.
        If record.GetInt(StringResolver.ResolveString(1776934535), 2) <> 2 Then
            Throw New Exception(StringResolver.ResolveString(1776942291))
        End If

        state._name = record.GetString(StringResolver.ResolveString(1776934642))

        state._isLocal = record.GetBool(StringResolver.ResolveString(1776915855), False)

        state._entries = HttpSuccessConfig.DeSerialize(record.GetObject(StringResolver.ResolveString(1776934434)))

        Return state
    End Function
End Class
