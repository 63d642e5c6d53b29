Imports System.Net.Mail

Partial Friend NotInheritable Class MailSender
	Inherits LoggingProvider

	Friend Overrides Async Function SendAsync(item As LogEvent) As Task(Of CheckOutcome)

		Try

			Dim message As MailMessage = New MailMessage
			message.To.Add(New MailAddress(Smtp.ToEmail))

			message.From = New MailAddress(If(String.IsNullOrEmpty(Smtp.FromEmail), AppConfig.Config.DefaultEmailConfig.FromEmail, Smtp.FromEmail))

			If String.IsNullOrEmpty(Smtp.Subject) Then
				message.Subject = MacroProcessor.ExpandMacros(AppConfig.Config.DefaultEmailConfig.Subject, item, False)
				message.Body = MacroProcessor.ExpandMacros(AppConfig.Config.DefaultEmailConfig.Body, item, False)
			Else
				message.Subject = MacroProcessor.ExpandMacros(Smtp.Subject, item, False)
				message.Body = MacroProcessor.ExpandMacros(Smtp.Body, item, False)
			End If

			Dim clientSettings As NotifierEmailConfig = If(Smtp.ServHost Is Nothing, AppConfig.Config.DefaultEmailConfig, Smtp)

			Dim client As SmtpClient = New SmtpClient(clientSettings.ServHost.ToDisplayName(False), clientSettings.ServPort)

			If Not String.IsNullOrEmpty(clientSettings.ServAuthID) Then
				client.Credentials = New Net.NetworkCredential(clientSettings.ServAuthID, clientSettings.ServAuthPW)
			End If

			If clientSettings.ServSSL Then
				client.EnableSsl = True
			End If

			Await client.SendMailAsync(message)

		Catch exception As Exception
			Return New CheckOutcome With {
				.Successful = False,
				.Message = exception.Message
			}
		End Try

		Return New CheckOutcome With {
			.Successful = True
		}

	End Function

End Class
