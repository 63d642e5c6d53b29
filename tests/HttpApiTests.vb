Imports System.IO
Imports System.Reflection

Public Class HttpApiTests

    Private Shared Function GetShared(name As String) As Object
        Return GetType(HttpApiServer).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Private Shared Function CountProblems(message As String) As Integer
        Return Logger.GetSnapshot().Elements.Where(Function(e) DirectCast(e, JhsObject).GetString("message", "") = message).Count()
    End Function

    Private Shared Function CountLines(path As String) As Integer
        Return File.ReadAllLines(path).Length
    End Function

    ' The listener's prefix gets a hidden string appended, so it cannot start here: the failure is
    ' one current problem and one notification; the timer's retry fails again and only updates it.
    <Fact>
    Public Sub StartFailureIsReportedOnceAndRetried()
        Dim marker As String = Path.GetTempFileName()
        ' Every event switch is off: only the Error severity that the failure is raised with passes.
        Dim notifier As New SfoConfig.NotifyHandler With {.Method = SfoConfig.NotifyMethod.CmdLine,
            .MethodConfig = New PluginCmdLineConfig With {.ExecFile = "/bin/sh", .ExecArgs = "-c ""echo x >> '" & marker & "'"""}}
        Dim options As SfoConfig.SfoOptions = AppConfig.AppConfig
        options.HttpEnable = True
        options.DefaultNotifiers.Add(notifier)
        Try
            HttpApiServer.Start()
            Dim first As Object = GetShared("_instance")
            Dim problem As LogEntry = DirectCast(GetShared("_currentSession"), LogEntry)
            Assert.NotNull(problem)
            Assert.Equal(LogEntry.LogLevel.Error, problem.Level)
            Assert.Equal(1, CountProblems(problem.Message))
            For i As Integer = 1 To 100
                If CountLines(marker) > 0 Then Exit For
                Threading.Thread.Sleep(50)
            Next
            Assert.Equal(1, CountLines(marker))

            GetType(HttpApiServer).GetMethod("OnTimerTick", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
            Assert.NotSame(first, GetShared("_instance"))
            Assert.Same(problem, GetShared("_currentSession"))
            Assert.Equal(1, CountProblems(problem.Message))
            Threading.Thread.Sleep(1000)
            Assert.Equal(1, CountLines(marker))
        Finally
            HttpApiServer.Stop(True)
            options.DefaultNotifiers.Remove(notifier)
            options.HttpEnable = False
            File.Delete(marker)
        End Try
    End Sub

End Class
