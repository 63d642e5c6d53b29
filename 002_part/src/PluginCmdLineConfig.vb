' Holds the command-line plugin settings and maps them to and from a JhsObject. The wait-related
' values are only written, and only read back, when WaitForExit is set. Each comparison target is
' only kept when its mode is above zero, so zero acts as no comparison.
Imports JhSerializer

Friend Class PluginCmdLineConfig
  Implements IConfig

#Region "Config data"
  Friend ExecFile As String
  Friend ExecArgs As String
  Friend WaitForExit As Boolean = False
  Friend WaitTime As Integer = 15
  Friend ExitCodeComp As Integer = 0
  Friend ExitCodeCompTo As Integer = 0
  Friend StdOutComp As Integer = 0
  Friend StdOutCompTo As String = ""
#End Region

#Region "Ser/Des"
  Friend Function Serialize() As JhsValue Implements IConfig.Serialize
    Dim oJ As New JhsObject()
    oJ.Add("ExecFile", ExecFile)
    oJ.Add("ExecArgs", ExecArgs)
    oJ.Add("WaitForExit", WaitForExit)

    If WaitForExit Then
      oJ.Add("WaitTime", CLng(WaitTime))
      oJ.Add("ExitCodeComp", CLng(ExitCodeComp))

      ' When ExitCodeComp is 0, no target is stored, and DeSerialize then leaves ExitCodeCompTo at
      ' its default of 0.
      If ExitCodeComp > 0 Then
        oJ.Add("ExitCodeCompTo", CLng(ExitCodeCompTo))
      End If

      oJ.Add("StdOutComp", CLng(StdOutComp))
      If StdOutComp > 0 Then
        oJ.Add("StdOutCompTo", StdOutCompTo)
      End If
    End If

    Return oJ
  End Function

  Friend Shared Function DeSerialize(ByVal o As JhsObject) As PluginCmdLineConfig
    Dim pc As New PluginCmdLineConfig

    If o.GetInt("v", 2) <> 2 Then Throw New System.Exception("Unknown config version")

    pc.ExecFile = o.GetString("ExecFile")
    pc.ExecArgs = o.GetString("ExecArgs")
    ' These reads pass no default, so every key that Serialize writes unconditionally must be
    ' present in the input.
    pc.WaitForExit = o.GetBool("WaitForExit")

    If pc.WaitForExit Then
      pc.WaitTime = o.GetInt("WaitTime")
      pc.ExitCodeComp = o.GetInt("ExitCodeComp")
      If pc.ExitCodeComp > 0 Then
        pc.ExitCodeCompTo = o.GetInt("ExitCodeCompTo")
      End If
      pc.StdOutComp = o.GetInt("StdOutComp")
      If pc.StdOutComp > 0 Then
        pc.StdOutCompTo = o.GetString("StdOutCompTo")
      End If
    End If

    Return pc
  End Function

#End Region
End Class
