''' <summary>
''' Runs a program with its arguments, waits up to the timeout for its end and keeps its exit code
''' and output. A zero timeout starts the program without waiting.
''' </summary>
Friend NotInheritable Class ProbeSession
    Friend Class ProbeSessionException
        Inherits Exception

        Friend Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Private ReadOnly _file As String
    Private ReadOnly _arguments As String
    Private ReadOnly _timeout As TimeSpan
    Private _exitCode As Integer
    Private _output As String = String.Empty
    Private _error As String = String.Empty

    Friend Sub New(ByVal file As String, ByVal arguments As String, ByVal timeout As TimeSpan)
        _file = file
        _arguments = arguments
        _timeout = timeout
    End Sub

    Friend Async Function RunAsync() As Task
        Dim process As New Process()
        process.StartInfo = New ProcessStartInfo(_file, If(_arguments, String.Empty)) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Try
            process.Start()
        Catch ex As Exception
            process.Dispose()
            Throw New ProbeSessionException(ex)
        End Try
        Dim outputTask As Task(Of String) = process.StandardOutput.ReadToEndAsync()
        Dim errorTask As Task(Of String) = process.StandardError.ReadToEndAsync()
        If _timeout <= TimeSpan.Zero Then Return
        Dim exited As Task = Task.Run(Sub() process.WaitForExit())
        If Await Task.WhenAny(exited, Task.Delay(_timeout)) IsNot exited Then
            Try
                process.Kill()
            Catch
            End Try
            Throw New TimeoutException()
        End If
        _exitCode = process.ExitCode
        _output = Await outputTask
        _error = Await errorTask
        process.Dispose()
    End Function

    Friend Function GetExitCode() As Integer
        Return _exitCode
    End Function

    Friend Function GetOutput() As String
        Return _output
    End Function

    Friend Function GetErrorOutput() As String
        Return _error
    End Function
End Class
