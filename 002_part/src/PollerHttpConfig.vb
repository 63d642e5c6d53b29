' Holds the HTTP poller settings, keeping the checks that decide success in a nested
' HttpSuccessConfig written under the "Success" key. Each class maps itself to and from a
' JhsObject, and PollerHttpConfig hands the nested object to HttpSuccessConfig in both directions.
Imports JhSerializer

Class PollerHttpConfig
  Implements IConfig

#Region "Config data"
  Friend URL As String
  Friend Head As Boolean
  Friend Success As New HttpSuccessConfig
#End Region

#Region "Serialization"
  Public Function Serialize() As JhsValue Implements IConfig.Serialize
    Dim oJ As New JhsObject
    oJ.Add("URL", URL)
    ' Head is only written when true, and DeSerialize defaults a missing key to False.
    If Head Then oJ.Add("Head", Head)
    oJ.Add("Success", Success.Serialize)
    Return oJ
  End Function

  Public Shared Function DeSerialize(ByVal o As JhsObject) As PollerHttpConfig
    Dim c As New PollerHttpConfig

    If o.GetInt("v", 2) <> 2 Then Throw New System.Exception("Unknown config version")

    c.URL = o.GetString("URL")
    c.Head = o.GetBool("Head", False)
    c.Success = HttpSuccessConfig.DeSerialize(o.GetObject("Success"))

    Return c
  End Function
#End Region

End Class

''' <summary>
''' Success criteria for an HTTP poll: status code, body length range and response text, each gated
''' by its own Match flag.
''' </summary>
Class HttpSuccessConfig
#Region "Config data"
  ' Status code
  Friend MatchStatus As Boolean = True
  Friend StatusCode As Integer = 200

  ' Length
  Friend MatchLength As Boolean = False
  Friend LengthMin As Integer = 0
  Friend LengthMax As Integer = 9999999

  ' Response text
  Friend MatchResp As Boolean = False
  Friend RespMode As Integer = 1
  Friend RespText As String = ""
#End Region

#Region "Serialization"
  Friend Function Serialize() As JhsObject
    Dim oJ As New JhsObject
    oJ.Add("MatchStatus", MatchStatus)
    ' Detail values are written only when their Match flag is set.
    If MatchStatus Then
      oJ.Add("StatusCode", CLng(StatusCode))
    End If

    oJ.Add("MatchLength", MatchLength)
    If MatchLength Then
      oJ.Add("LengthMin", CLng(LengthMin))
      oJ.Add("LengthMax", CLng(LengthMax))
    End If

    ' The stored key names differ from the field names: "MatchResponse", "ResponseMode" and
    ' "ResponseText".
    oJ.Add("MatchResponse", MatchResp)
    If MatchResp Then
      oJ.Add("ResponseMode", CLng(RespMode))
      oJ.Add("ResponseText", RespText)
    End If

    Return oJ
  End Function

  Friend Shared Function DeSerialize(ByVal o As JhsObject) As HttpSuccessConfig
    Dim c As New HttpSuccessConfig()

    If o.GetInt("v", 2) <> 2 Then Throw New System.Exception("Unknown config version")

    c.MatchStatus = o.GetBool("MatchStatus")
    ' Missing keys fall back to the field initializers, so a config saved with its flags False
    ' reads back StatusCode 200, LengthMin 0 and LengthMax 9999999.
    c.StatusCode = o.GetInt("StatusCode", c.StatusCode)
    c.MatchLength = o.GetBool("MatchLength")
    c.LengthMin = o.GetInt("LengthMin", c.LengthMin)
    c.LengthMax = o.GetInt("LengthMax", c.LengthMax)
    c.MatchResp = o.GetBool("MatchResponse")
    c.RespMode = o.GetInt("ResponseMode", c.RespMode)
    c.RespText = o.GetString("ResponseText", c.RespText)

    Return c
  End Function

#End Region

End Class
