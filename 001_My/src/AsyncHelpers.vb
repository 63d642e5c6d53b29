Friend NotInheritable Class AsyncHelpers
    ''' <summary>The task's result, or TimeoutException when it is not done within the given seconds.</summary>
    Public Shared Async Function StartAsync(Of T)(ByVal task As Task(Of T), ByVal seconds As Integer) As Task(Of T)
        If Await System.Threading.Tasks.Task.WhenAny(task, System.Threading.Tasks.Task.Delay(seconds * 1000)) IsNot task Then
            Throw New TimeoutException()
        End If
        Return Await task
    End Function
End Class
