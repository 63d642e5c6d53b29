''' <summary>
''' Settings of the DNS UPDATE method, optionally signed with TSIG.
''' </summary>
Friend Class DnsUpdaterDnsConfig
    Implements IConfig

    Friend UseTSIG As Boolean
    Friend TSIGAlgo As TSigSigner.Algo = TSigSigner.Algo.MD5
    Friend TSIGKeyName As DnsName
    Friend TSIGKeyValue As Byte()

    Friend Function Serialize() As JhsValue Implements IConfig.Serialize
        Dim jo As New JhsObject
        jo.Add("UseTSIG", UseTSIG)
        If UseTSIG Then
            jo.Add("TSIGAlgo", TSIGAlgo.ToString)
            jo.Add("TSIGKeyName", TSIGKeyName.ToString(False))
            jo.Add("TSIGKeyValue", Convert.ToBase64String(TSIGKeyValue))
        End If
        Return jo
    End Function

    Friend Shared Function DeSerialize(o As JhsObject) As DnsUpdaterDnsConfig
        Dim c As New DnsUpdaterDnsConfig
        c.UseTSIG = o.GetBool("UseTSIG")
        If c.UseTSIG Then
            c.TSIGAlgo = CType([Enum].Parse(GetType(TSigSigner.Algo), o.GetString("TSIGAlgo"), True), TSigSigner.Algo)
            c.TSIGKeyName = DnsName.Parse(o.GetString("TSIGKeyName"), True)
            c.TSIGKeyValue = Convert.FromBase64String(o.GetString("TSIGKeyValue"))
        End If
        Return c
    End Function
End Class

''' <summary>
''' An HTTP request: DNS updating by URL and notification by URL.
''' </summary>
Friend Class BaseHttpConfig
    Implements IConfig

    Friend URL As String = ""
    Friend Authenticate As Boolean
    Friend AuthID As String = ""
    Friend AuthPW As String = ""
    Friend Success As New HttpSuccessConfig

    Friend Function Serialize() As JhsValue Implements IConfig.Serialize
        Dim jo As New JhsObject
        jo.Add("URL", URL)
        jo.Add("Authenticate", Authenticate)
        If Not String.IsNullOrEmpty(AuthID) Then
            jo.Add("AuthID", AuthID)
            jo.Add("AuthPW", SfoConfig.ScramblePassword(AuthPW))
        End If
        jo.Add("Success", Success.Serialize)
        Return jo
    End Function

    Friend Shared Function DeSerialize(o As JhsObject) As BaseHttpConfig
        Dim c As New BaseHttpConfig
        c.URL = o.GetString("URL")
        c.Authenticate = o.GetBool("Authenticate")
        If o.Members.ContainsKey("AuthID") Then
            c.AuthID = o.GetString("AuthID")
            c.AuthPW = SfoConfig.DeScramblePassword(o.GetString("AuthPW"))
        End If
        c.Success = HttpSuccessConfig.DeSerialize(o.GetObject("Success"))
        Return c
    End Function
End Class

''' <summary>
''' Microsoft DNS updating through the updater service on the DNS server: its TCP port and shared key.
''' </summary>
Friend Class DnsUpdaterMsConfig
    Implements IConfig

    Friend Remote As Boolean
    Friend Port As Integer
    Friend Key As String = ""

    Friend Function Serialize() As JhsValue Implements IConfig.Serialize
        Dim jo As New JhsObject
        jo.Add("Remote", Remote)
        jo.Add("Port", Port)
        jo.Add("Key", SfoConfig.ScramblePassword(Key))
        Return jo
    End Function

    Friend Shared Function DeSerialize(o As JhsObject) As DnsUpdaterMsConfig
        Dim c As New DnsUpdaterMsConfig
        c.Remote = o.GetBool("Remote", False)
        c.Port = o.GetInt("Port", 0)
        c.Key = SfoConfig.DeScramblePassword(o.GetString("Key", ""))
        Return c
    End Function
End Class
