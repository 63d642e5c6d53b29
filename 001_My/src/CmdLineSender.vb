''' <summary>
''' Delivers an event by running a command line, its arguments filled from the event. Without
''' WaitForExit, starting the program counts as delivered.
''' </summary>
Friend NotInheritable Class CmdLineSender
    Inherits LoggingProvider

    Private _config As PluginCmdLineConfig

    Friend Sub New(ByVal config As PluginCmdLineConfig)
        _config = config
    End Sub

    Friend Overrides Async Function SendAsync(ByVal item As LogEvent) As Task(Of CheckOutcome)
        Try
            Await New ProbeSession(_config.ExecFile, MacroProcessor.ExpandMacros(_config.ExecArgs, item, False), If(_config.WaitForExit, TimeSpan.FromSeconds(_config.WaitTime), TimeSpan.Zero)).RunAsync()
        Catch ex As Exception
            Return New CheckOutcome With {.Successful = False, .Message = ex.Message}
        End Try
        Return New CheckOutcome With {.Successful = True}
    End Function
End Class
