Imports System.Net.NetworkInformation
Imports System.Threading

Friend NotInheritable Class PingCheck
    Inherits CheckBase

    Public Overrides Function DisplayName() As String
        Return "PING"
    End Function

    ''' <summary>
    ''' Pings a remote IP address without returning any exceptions.
    ''' </summary>
    ''' <param name="Address"></param>
    ''' <returns></returns>
    Public Overrides Async Function ExecuteAsync(ByVal Address As IpAddress, ByVal Token As CancellationToken) As Task(Of CheckOutcome)
        ' Any exception from the ping becomes a failed outcome instead of propagating. The token
        ' is not passed to the ping.
        Dim piSender As Ping
        Dim piReply As PingReply
        Dim psStatus As IPStatus
        piSender = New Ping
        Try
            piReply = Await piSender.SendPingAsync(Address.ToIPAddress())
        Catch e As Exception
            Dim piResult As CheckOutcome = Nothing
            piResult.Successful = False
            piResult.Message = "Ping failed: " & e.Message
            Return piResult
        End Try
        psStatus = piReply.Status
        If psStatus = IPStatus.Success Then
            Dim piResult As CheckOutcome = Nothing
            piResult.Successful = True
            ' RoundtripTime is in milliseconds and only describes successful replies.
            piResult.Info = String.Concat("Round-trip time: ", CStr(piReply.RoundtripTime), " milliseconds")
            Return piResult
        Else
            Dim piResult As CheckOutcome = Nothing
            piResult.Successful = False
            ' A failure is reported as the status name followed by its numeric value.
            piResult.Message = String.Concat(psStatus.ToString, StringResolver.ResolveString(1776933543), CStr(CInt(piReply.Status)), StringResolver.ResolveString(1776933550))
            Return piResult
        End If
    End Function
End Class
