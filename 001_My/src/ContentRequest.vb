Imports System.IO
Imports System.Net

''' <summary>
''' Delivers an event as an HTTP request to the configured URL, judged by its success settings.
''' </summary>
Friend NotInheritable Class ContentRequest
    Inherits LoggingProvider

    Private _config As BaseHttpConfig

    Friend Sub New(ByVal config As BaseHttpConfig)
        _config = config
    End Sub

    Friend Overrides Async Function SendAsync(ByVal item As LogEvent) As Task(Of CheckOutcome)
        Dim result As New CheckOutcome
        Try
            Dim request = CType(WebRequest.Create(MacroProcessor.ExpandMacros(_config.URL, item, True)), HttpWebRequest)
            If _config.Authenticate Then request.Credentials = New NetworkCredential(_config.AuthID, _config.AuthPW)
            request.KeepAlive = False
            Dim response As HttpWebResponse
            Try
                response = CType(Await request.GetResponseAsync(), HttpWebResponse)
            Catch e As WebException When e.Status = WebExceptionStatus.ProtocolError
                response = CType(e.Response, HttpWebResponse)
            End Try
            Dim body As String = String.Empty
            If _config.Success.ReadsBody Then
                Using reader As New StreamReader(response.GetResponseStream())
                    body = Await reader.ReadToEndAsync()
                End Using
            End If
            Dim errorText As String = String.Empty
            result.Successful = _config.Success.Validate(response, body, errorText)
            result.Message = errorText
            response.Close()
        Catch e As Exception
            result.Successful = False
            result.Message = e.Message
        End Try
        Return result
    End Function
End Class
