Imports System.Threading

Partial Public NotInheritable Class TcpProbeClient

    Private ReadOnly _config As DnsUpdaterMsConfig
    Private ReadOnly _address As IpAddress

    Friend Sub New(ByVal address As IpAddress, ByVal config As DnsUpdaterMsConfig)
        _address = address
        _config = config
    End Sub

    Public Function IsReady() As Boolean Implements IRequestHandler.IsReady
        Return True
    End Function

    Public Async Function ExecuteAsync(ByVal context As IRequestHandler.RequestContext, ByVal target As String, ByVal cancellationToken As CancellationToken) As Task(Of CheckOutcome) Implements IRequestHandler.ExecuteAsync
        If _config.Remote Then
            Return Await TcpExchange(context)
        End If
        Return Await BatchQuery(context)
    End Function

    ''' <summary>
    ''' Runs one command line on this machine: the first word is the program, the rest its
    ''' arguments. A non-zero exit code fails with the command's output.
    ''' </summary>
    Private Async Function RunCommandAsync(ByVal commandLine As String) As Task(Of OperationResult)
        Dim text = commandLine.Trim()
        Dim split = text.IndexOf(" "c)
        Dim session = New ProbeSession(If(split < 0, text, text.Substring(0, split)), If(split < 0, String.Empty, text.Substring(split + 1)), TimeSpan.FromSeconds(30))
        Try
            Await session.RunAsync()
        Catch ex As TimeoutException
            Return OperationResult.Fail("no exit within 30 seconds")
        Catch ex As Exception
            Return OperationResult.Fail(ex.Message)
        End Try
        If session.GetExitCode() <> 0 Then
            Return OperationResult.Fail((session.GetOutput() & " " & session.GetErrorOutput()).Trim())
        End If
        Return OperationResult.Success
    End Function
End Class
