''' <summary>
''' Persists a DNS name with enabled, hidden and locked flags and an optional owner address as a
''' JhsObject, and rebuilds them in FromRecord.
''' </summary>
Friend NotInheritable Class StoredConfig
    Implements IConfig

    Friend _location As DnsName
    Friend _isEnabled As Boolean
    Friend _isHidden As Boolean
    Friend _owner As IpAddress
    Friend _isLocked As Boolean

    Public Function ToRecord() As JhsValue Implements IConfig.Serialize
        Dim record As New JhsObject

        record.Add(StringResolver.ResolveString(1776915555), _location.ToString(False))

        ' Enabled is stored as one of two resolved strings rather than a boolean. FromRecord
        ' treats it as True only on an exact match with the first, so a missing or unknown value
        ' reads as False.
        record.Add(StringResolver.ResolveString(1776915543), If(_isEnabled, StringResolver.ResolveString(1776928595), StringResolver.ResolveString(1776928619)))

        record.Add(StringResolver.ResolveString(1776915547), _isHidden)

        ' The owner key is written only when set; FromRecord reads it with a Nothing default and
        ' parses it only when present.
        If _owner IsNot Nothing Then
            record.Add(StringResolver.ResolveString(1776915521), _owner.ToString)
        End If

        record.Add(StringResolver.ResolveString(1776915891), _isLocked)

        Return record
    End Function
    Public Shared Function FromRecord(ByVal record As JhsObject) As StoredConfig
        Dim config As New StoredConfig

        config._location = DnsName.Parse(record.GetString(StringResolver.ResolveString(1776915555)), True)

        config._isEnabled = (record.GetString(StringResolver.ResolveString(1776915543), StringResolver.ResolveString(1776928619)) = StringResolver.ResolveString(1776928595))

        config._isHidden = record.GetBool(StringResolver.ResolveString(1776915547), False)

        Dim owner = record.GetString(StringResolver.ResolveString(1776915521), Nothing)
        If owner IsNot Nothing Then
            config._owner = IpAddress.Parse(owner)
        End If

        config._isLocked = record.GetBool(StringResolver.ResolveString(1776915891))

        Return config
    End Function
End Class
