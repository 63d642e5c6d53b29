''' <summary>
''' A check that runs a command line (Config) and judges its exit code and output.
''' </summary>
Partial Friend MustInherit Class ProbeEvaluator
    Inherits CheckBase

    Friend Config As PluginCmdLineConfig

    Public Overrides Function DisplayName() As String
        Return "Command line " & Config.ExecFile
    End Function
End Class
