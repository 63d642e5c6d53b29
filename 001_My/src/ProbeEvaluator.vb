''' <summary>
''' A check that runs a command line (qc) and judges its exit code and output.
''' </summary>
Partial Friend MustInherit Class ProbeEvaluator
    Inherits CheckBase

    Friend qc As PluginCmdLineConfig

    Public Overrides Function DisplayName() As String
        Return "Command line " & qc.ExecFile
    End Function
End Class
