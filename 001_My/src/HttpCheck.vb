Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Partial Friend NotInheritable Class HttpCheck
    Inherits CheckBase

    Public Overrides Async Function ExecuteAsync(ByVal Address As IpAddress, ByVal Token As CancellationToken) As Task(Of CheckOutcome)
        Dim sURL As Uri
        Dim sEndpoint As String
        Dim hWR As HttpWebRequest
        Dim hWP As HttpWebResponse
        Dim enEncoding As Encoding = Nothing
        sURL = New Uri(Me.Settings.URL)
        ' The resolved address replaces the host while the scheme, port, path and query are kept.
        ' Uri.Port supplies the scheme's default when none is given. IPv4 goes in bare, and other
        ' families get extra text around the address.
        sEndpoint = sURL.Scheme & StringResolver.ResolveString(1776939221) & If(Address.GetAddressFamily() = AddressFamily.InterNetwork, Address.ToString(), StringResolver.ResolveString(1776936716) & Address.ToString() & StringResolver.ResolveString(1776915877)) & StringResolver.ResolveString(1776933968) & CStr(sURL.Port) & sURL.PathAndQuery
        hWR = CType(WebRequest.Create(sEndpoint), HttpWebRequest)
        If Me.Settings.Head Then hWR.Method = StringResolver.ResolveString(1776940302)
        ' The connection goes to the chosen address, but the server still sees the configured
        ' authority as Host.
        hWR.Host = sURL.Authority
        ' Redirects are not followed, so the status of this exact endpoint is what gets validated.
        hWR.AllowAutoRedirect = False
        hWR.CachePolicy = New RequestCachePolicy(RequestCacheLevel.BypassCache)
        hWR.UserAgent = StringResolver.ResolveString(1776933976) & My.Application.Info.Version.ToString()
        ' No proxy is used, so the request reaches the probed address directly.
        hWR.Proxy = Nothing
        hWR.KeepAlive = False
        Dim FunctionReturn As New CheckOutcome
        Try
            hWP = CType(Await hWR.GetResponseAsync(), HttpWebResponse)
        Catch e As WebException
            ' A ProtocolError still carries the server's response. Error statuses are therefore
            ' handed to the validator instead of failing here.
            If e.Status <> WebExceptionStatus.ProtocolError Then
                FunctionReturn.Successful = False
                FunctionReturn.Message = e.Message
                Return FunctionReturn
            End If
            hWP = CType(e.Response, HttpWebResponse)
        Catch e As Exception
            FunctionReturn.Successful = False
            FunctionReturn.Message = e.Message
            Return FunctionReturn
        End Try
        FunctionReturn.Info = CStr(CInt(hWP.StatusCode)) & StringResolver.ResolveString(1776934241) & hWP.StatusDescription
        Dim sResponseBody As String = String.Empty
        ' The body is read only when ContentLength is positive. An unknown length (-1) leaves the
        ' body empty.
        If hWP.ContentLength > 0L AndAlso Me.Settings.Success.ReadsBody Then
            Try
                ' A missing or unrecognised charset falls back to ASCII.
                enEncoding = Encoding.GetEncoding(hWP.CharacterSet)
            Catch
                enEncoding = Encoding.ASCII
            End Try
            Try
                sResponseBody = Await New StreamReader(hWP.GetResponseStream, enEncoding).ReadToEndAsync()
            Catch e As Exception
                FunctionReturn.Successful = False
                FunctionReturn.Message = e.Message
                Return FunctionReturn
            End Try
        End If
        Dim sValueError As String = String.Empty
        If Not Me.Settings.Success.Validate(hWP, sResponseBody, sValueError) Then
            FunctionReturn.Message = sValueError
            FunctionReturn.Successful = False
        Else
            FunctionReturn.Successful = True
        End If
        hWP.Close()
        Return FunctionReturn
    End Function
End Class
