Imports System.Threading
Imports Mono.Unix
Imports Mono.Unix.Native

''' <summary>
''' The service's start: App.exe &lt;data folder&gt; [GUI session port]. Runs until Ctrl+C or SIGTERM.
''' </summary>
Friend Module Program
    Private _guiPort As Integer = 8101

    Friend Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: App.exe <data folder> [GUI session port]")
            Return 2
        End If
        AppConfig.DataFolder = IO.Path.GetFullPath(args(0))
        IO.Directory.CreateDirectory(AppConfig.DataFolder)
        If args.Length > 1 Then _guiPort = CInt(args(1))

        ' Every callback of the async code runs through this context, one at a time.
        Dim context As New SingleThreadSyncContext()
        Dim signals As UnixSignal() = {New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)}
        context.Post(AddressOf StartService, Nothing)
        UnixSignal.WaitAny(signals)

        Dim stopped As New ManualResetEvent(False)
        context.Post(Sub(state)
                         StopService()
                         stopped.Set()
                     End Sub, Nothing)
        stopped.WaitOne(TimeSpan.FromSeconds(30))
        context.Shutdown()
        Return 0
    End Function

    Private Sub StartService(ByVal state As Object)
        TraceLog.Write(TraceLog.LogLevel.Information, "Starting with data folder " & AppConfig.DataFolder, Nothing)
        AppConfig.Load()
        LicenseActivator.LoadLicense()
        Try
            SqlCeCacheWriter.InitializeDatabase()
        Catch ex As Exception
            TraceLog.Write(TraceLog.LogLevel.Warning, "History not available: " & ex.Message, Nothing)
        End Try
        SqlCeCacheWriter.TryWrite(Sub() SqlCeCacheWriter.InsertStatusEvent(SqlCeCacheWriter.EventKind.SfoStart), Nothing)
        AppConfig.StartMonitors()
        If AppConfig.AppConfig.HttpEnable Then HttpApiServer.Start()
        If AppConfig.AppConfig.DnsServEnable Then DnsServer.Start()
        SessionRegistry.Start(_guiPort)
        TraceLog.Write(TraceLog.LogLevel.Information, "Running: " & CStr(AppConfig.Monitors.Count) & " server sets", Nothing)
    End Sub

    Private Sub StopService()
        AppConfig.IsShuttingDown = True
        TraceLog.Write(TraceLog.LogLevel.Information, "Stopping", Nothing)
        SessionRegistry.Stop()
        DnsServer.Stop()
        HttpApiServer.Stop(True)
        AppConfig.StopMonitors()
        SqlCeCacheWriter.TryWrite(Sub() SqlCeCacheWriter.InsertStatusEvent(SqlCeCacheWriter.EventKind.SfoStop), Nothing)
        Try
            SqlCeCacheWriter.Shutdown()
        Catch ex As Exception
            TraceLog.Write(TraceLog.LogLevel.Warning, "History not closed: " & ex.Message, Nothing)
        End Try
        TraceLog.Write(TraceLog.LogLevel.Information, "Stopped", Nothing)
    End Sub
End Module
