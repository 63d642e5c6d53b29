Partial Friend NotInheritable Class DnsCheck
    Friend Settings As PollerDnsConfig

    Friend Sub New(ByVal settings As PollerDnsConfig)
        Me.Settings = settings
    End Sub

    Public Overrides Function DisplayName() As String
        Return "DNS " & If(Settings.QTypeAAAA, "AAAA ", "A ") & If(Settings.QName Is Nothing, String.Empty, Settings.QName.ToString(False))
    End Function
End Class
