Partial Friend NotInheritable Class MailSender
    Friend Smtp As NotifierEmailConfig

    Friend Sub New(ByVal settings As NotifierEmailConfig)
        Smtp = settings
    End Sub
End Class
