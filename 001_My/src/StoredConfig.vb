Friend NotInheritable Class StoredConfig
    Inherits jm

    Friend _location As DnsName
    Friend _isEnabled As Boolean
    Friend _isHidden As Boolean
    Friend _owner As IpAddress
    Friend _isLocked As Boolean

    Public Function ToRecord() As ab.ao
        Dim record As New ab.NameValuePair

        record.sd(StringResolver.ResolveString(1776915555), _location.mb(False))

        ' Stored as one of two resolved strings. FromRecord treats only the first string as
        ' enabled.
        record.sd(StringResolver.ResolveString(1776915543), If(_isEnabled, StringResolver.ResolveString(1776928595), StringResolver.ResolveString(1776928619)))

        record.sa(StringResolver.ResolveString(1776915547), _isHidden)

        If _owner IsNot Nothing Then
            record.sd(StringResolver.ResolveString(1776915521), _owner.ToString)
        End If

        record.sa(StringResolver.ResolveString(1776915891), _isLocked)

        Return record
    End Function
    Public Shared Function FromRecord(ByVal record As ab.NameValuePair) As StoredConfig
        Dim config As New StoredConfig

        config._location = DnsName.nd(record.so(StringResolver.ResolveString(1776915555)), True)

        ' A missing value defaults to the second string, so it reads as disabled.
        config._isEnabled = (record.sp(StringResolver.ResolveString(1776915543), StringResolver.ResolveString(1776928619)) = StringResolver.ResolveString(1776928595))

        config._isHidden = record.sh(StringResolver.ResolveString(1776915547), False)

        ' A missing owner leaves _owner as Nothing, and a present value goes to IpAddress.Parse.
        Dim owner = record.sp(StringResolver.ResolveString(1776915521), Nothing)
        If owner IsNot Nothing Then
            config._owner = IpAddress.Parse(owner)
        End If

        config._isLocked = record.sg(StringResolver.ResolveString(1776915891))

        Return config
    End Function
End Class
