Imports System.Net.Mail

Partial Friend NotInheritable Class MailSender
	Inherits LoggingProvider

	Friend Async Function SendAsync(item As CheckItem) As Task(Of CheckOutcome)

		Try

			Dim message As MailMessage = New MailMessage
			message.To.Add(New MailAddress(Smtp.Recipient))

			message.From = New MailAddress(If(String.IsNullOrEmpty(Smtp.Sender), AppConfig.DefaultSmtp.Sender, Smtp.Sender))

			If String.IsNullOrEmpty(Smtp.Subject) Then
				message.Subject = MacroProcessor.ExpandMacros(AppConfig.DefaultSmtp.Subject, item, False)
				message.Body = MacroProcessor.ExpandMacros(AppConfig.DefaultSmtp.Body, item, False)
			Else
				message.Subject = MacroProcessor.ExpandMacros(Smtp.Subject, item, False)
				message.Body = MacroProcessor.ExpandMacros(Smtp.Body, item, False)
			End If

			Dim clientSettings As SmtpSettings = If(Smtp.Host Is Nothing, AppConfig.DefaultSmtp, Smtp)

			Dim client As SmtpClient = New SmtpClient(clientSettings.Host.Resolve(False), clientSettings.Port)

			If Not String.IsNullOrEmpty(clientSettings.UserName) Then
				client.Credentials = New Net.NetworkCredential(clientSettings.UserName, clientSettings.Password)
			End If

			If clientSettings.UseSsl Then
				client.EnableSsl = True
			End If

			Await client.SendMailAsync(message)

		Catch exception As Exception
			Return New CheckOutcome With {
				.aqj = False,
				.aql = exception.Message
			}
		End Try

		Return New CheckOutcome With {
			.aqj = True
		}

	End Function

End Class
