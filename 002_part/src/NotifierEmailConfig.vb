' Holds the email notifier settings and converts them to and from a JhsObject, writing only keys
' whose values differ from the empty or default state. Serialize and DeSerialize mirror each
' other: server port, SSL and login values are only written and only read back when a server host
' is set, so a config without ServHost loses them on a round trip. The password is scrambled by
' SfoConfig on the way out and descrambled on the way in.
Imports System.Text
Imports JhSerializer

Friend Class NotifierEmailConfig
  Implements IConfig

#Region "Config data"
  Friend ToEmail As String
  Friend FromEmail As String
  Friend Subject As String
  Friend Body As String
  Friend ServHost As ObjectReference
  Friend ServPort As Integer = 25
  Friend ServSSL As Boolean = False
  Friend ServAuthID As String = ""
  Friend ServAuthPW As String = ""
#End Region

#Region "Ser/Des"
  Friend Function Serialize() As JhsValue Implements IConfig.Serialize
    Dim oJ As New JhsObject()
    If Not String.IsNullOrEmpty(ToEmail) Then
      oJ.Add("ToEmail", ToEmail)
    End If

    If Not String.IsNullOrEmpty(FromEmail) Then
      oJ.Add("FromEmail", FromEmail)
    End If

    If Not String.IsNullOrEmpty(Subject) Then
      oJ.Add("Subject", Subject)
      ' Body is only stored alongside a non-empty Subject, so a body with no subject is dropped.
      oJ.Add("Body", Body)
    End If

    If ServHost IsNot Nothing Then
      oJ.Add("ServHost", ServHost.ToDisplayName(False))

      ' Port 25 is left out because DeSerialize falls back to 25; for example, 587 is stored but
      ' 25 is not.
      If ServPort <> 25 Then
        oJ.Add("ServPort", CLng(ServPort))
      End If

      If ServSSL Then
        oJ.Add("ServSSL", ServSSL)
      End If

      If Not String.IsNullOrEmpty(ServAuthID) Then
        oJ.Add("ServAuthID", ServAuthID)
        oJ.Add("ServAuthPW", SfoConfig.ScramblePassword(ServAuthPW))
      End If
    End If

    Return oJ
  End Function

  Public Shared Function DeSerialize(ByVal o As JhsObject) As NotifierEmailConfig
    Dim nec As New NotifierEmailConfig()

    ' Serialize never writes "v", so a missing key counts as version 2 and passes this check.
    If o.GetInt("v", 2) <> 2 Then Throw New System.Exception("Unknown configuration data version")

    nec.ToEmail = o.GetString("ToEmail", Nothing)
    nec.FromEmail = o.GetString("FromEmail", Nothing)
    nec.Subject = o.GetString("Subject", Nothing)
    nec.Body = o.GetString("Body", Nothing)

    If o.Members.ContainsKey("ServHost") Then
      nec.ServHost = ObjectReference.Parse(o.GetString("ServHost"))
      nec.ServPort = o.GetInt("ServPort", 25)
      nec.ServSSL = o.GetBool("ServSSL", False)

      If o.Members.ContainsKey("ServAuthID") Then
        nec.ServAuthID = o.GetString("ServAuthID")
        nec.ServAuthPW = SfoConfig.DeScramblePassword(o.GetString("ServAuthPW"))
      End If
    End If

    Return nec
  End Function

#End Region


End Class
