' Holds the TCP poller's port and optional greeting check and maps them to and from a JhsObject.
' Timeout and match settings are only written and read back when WaitGreeting is set.
Imports JhSerializer

Class PollerTcpConfig
  Implements IConfig

#Region "Config data"
  Friend Port As Integer
  Friend WaitGreeting As Boolean = False
  Friend WaitTimeOut As Integer = 5
  Friend MatchMode As Integer = 0
  Friend MatchString As String = ""
#End Region

#Region "Ser/Des"
  Public Function Serialize() As JhsValue Implements IConfig.Serialize
    Dim oJ As New JhsObject
    oJ.Add("Port", CLng(Port))

    oJ.Add("WaitGreeting", WaitGreeting)

    If WaitGreeting Then
      ' The timeout is stored under the key "TimeOut", not under the field name.
      oJ.Add("TimeOut", CLng(WaitTimeOut))
      oJ.Add("MatchMode", CLng(MatchMode))

      ' With MatchMode 0 no text is stored, and DeSerialize then reads MatchText with an
      ' empty-string default.
      If MatchMode > 0 Then
        oJ.Add("MatchText", MatchString)
      End If
    End If

    Return oJ
  End Function

  Public Shared Function DeSerialize(ByVal o As JhsObject) As PollerTcpConfig
    Dim c As New PollerTcpConfig

    If o.GetInt("v", 2) <> 2 Then Throw New System.Exception("Unknown config version")

    c.Port = o.GetInt("Port")

    c.WaitGreeting = o.GetBool("WaitGreeting")

    If c.WaitGreeting Then
      c.WaitTimeOut = o.GetInt("TimeOut")
      c.MatchMode = o.GetInt("MatchMode")
      c.MatchString = o.GetString("MatchText", "")
    End If

    Return c
  End Function
#End Region
End Class
