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
        Try
            Return Await HttpUpdateHandler.RequestAsync(_config, MacroProcessor.ExpandMacros(_config.URL, item, True), Threading.CancellationToken.None)
        Catch e As Exception
            Return New CheckOutcome With {.Successful = False, .Message = e.Message}
        End Try
    End Function
End Class
