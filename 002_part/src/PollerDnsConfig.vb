' Holds the DNS poller's query and match settings and maps them to and from a JhsObject.
' DeSerialize reads no "v" version key.
Imports JhSerializer

Class PollerDnsConfig
  Implements IConfig

#Region "Config data"
  Friend QName As DnsName
  Friend QTypeAAAA As Boolean
  Friend QRD As Boolean
  Friend MatchIP As IpAddress = Nothing
  Friend MatchAA As Boolean
#End Region

#Region "Ser/Des"
  Public Function Serialize() As JhsValue Implements IConfig.Serialize
    Dim oJ As New JhsObject
    oJ.Add("QName", QName.ToString(False))
    ' The query type is stored as text, and DeSerialize treats anything other than "AAAA",
    ' including a missing key, as an A query.
    oJ.Add("QType", If(QTypeAAAA, "AAAA", "A"))

    oJ.Add("QRD", QRD)
    ' MatchIP is left out when unset, and DeSerialize leaves it Nothing when the key is absent.
    If MatchIP IsNot Nothing Then oJ.Add("MatchIP", MatchIP.ToString())
    oJ.Add("MatchAA", MatchAA)

    Return oJ
  End Function

  Public Shared Function DeSerialize(ByVal o As JhsObject) As PollerDnsConfig
    Dim c As New PollerDnsConfig

    c.QName = DnsName.Parse(o.GetString("QName"), True)
    c.QTypeAAAA = (o.GetString("QType", "A") = "AAAA")

    c.QRD = o.GetBool("QRD", False)

    Dim mip As String = o.GetString("MatchIP", Nothing)
    If mip IsNot Nothing Then
      c.MatchIP = IpAddress.Parse(mip)
    End If

    c.MatchAA = o.GetBool("MatchAA")

    Return c
  End Function
#End Region


End Class
