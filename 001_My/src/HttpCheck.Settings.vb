Partial Friend NotInheritable Class HttpCheck
    Friend Settings As PollerHttpConfig

    Friend Sub New(ByVal settings As PollerHttpConfig)
        Me.Settings = settings
    End Sub

    Public Overrides Function DisplayName() As String
        Return If(Settings.Head, "HTTP HEAD ", "HTTP GET ") & Settings.URL
    End Function
End Class
