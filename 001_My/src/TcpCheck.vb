Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' TCP poll: connects to the port and, when asked, reads the server's greeting and matches it.
''' </summary>
Friend NotInheritable Class TcpCheck
    Inherits CheckBase

    Private Const ConnectSeconds As Integer = 5
    Friend Settings As PollerTcpConfig

    Friend Sub New(ByVal settings As PollerTcpConfig)
        Me.Settings = settings
    End Sub

    Public Overrides Function DisplayName() As String
        Return "TCP port " & CStr(Settings.Port)
    End Function

    Public Overrides Async Function ExecuteAsync(ByVal address As IpAddress, ByVal token As CancellationToken) As Task(Of CheckOutcome)
        Dim result As New CheckOutcome
        Using socket As New Socket(address.GetAddressFamily(), SocketType.Stream, ProtocolType.Tcp)
            Try
                Await AsyncHelpers.StartAsync(ConnectAsync(socket, New IPEndPoint(address.ToIPAddress(), Settings.Port)), ConnectSeconds)
            Catch ex As TimeoutException
                result.Message = "No connection within " & CStr(ConnectSeconds) & " seconds"
                Return result
            Catch ex As Exception
                result.Message = ex.Message
                Return result
            End Try
            If Not Settings.WaitGreeting Then
                result.Successful = True
                result.Info = "Connected"
                Return result
            End If
            Dim greeting As String
            Try
                greeting = Await AsyncHelpers.StartAsync(ReadGreetingAsync(socket), Settings.WaitTimeOut)
            Catch ex As TimeoutException
                result.Message = "No greeting within " & CStr(Settings.WaitTimeOut) & " seconds"
                Return result
            Catch ex As Exception
                result.Message = ex.Message
                Return result
            End Try
            result.Info = greeting
            If greeting.Length = 0 Then
                result.Message = "Connection closed without a greeting"
            ElseIf Settings.MatchMode = 1 Then
                result.Successful = False
                For Each value As String In Settings.MatchString.Split(";"c)
                    If value.Length > 0 AndAlso greeting.StartsWith(value, StringComparison.Ordinal) Then
                        result.Successful = True
                        Exit For
                    End If
                Next
                If Not result.Successful Then result.Message = "Greeting does not match: " & greeting
            Else
                result.Successful = True
            End If
        End Using
        Return result
    End Function

    Private Shared Async Function ConnectAsync(ByVal socket As Socket, ByVal endPoint As IPEndPoint) As Task(Of Boolean)
        Await VarIntReader.ConnectAsync(socket, endPoint)
        Return True
    End Function

    ''' <summary>
    ''' Reads the first line the server sends (up to the line end or the first 512 bytes).
    ''' </summary>
    Private Shared Async Function ReadGreetingAsync(ByVal socket As Socket) As Task(Of String)
        Dim buffer(511) As Byte
        Dim count As Integer = 0
        Do While count < buffer.Length
            Dim chunk(buffer.Length - count - 1) As Byte
            Dim read As Integer
            Try
                read = Await VarIntReader.ReceiveAsync(socket, chunk)
            Catch ex As IO.EndOfStreamException
                Exit Do
            End Try
            Array.Copy(chunk, 0, buffer, count, read)
            count += read
            If Array.IndexOf(buffer, CByte(10), 0, count) >= 0 Then Exit Do
        Loop
        Dim text As String = Encoding.ASCII.GetString(buffer, 0, count)
        Dim lineEnd As Integer = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
        Return If(lineEnd >= 0, text.Substring(0, lineEnd), text)
    End Function
End Class
