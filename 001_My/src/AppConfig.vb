''' <summary>
''' The service's configuration at run time: the options in force, the whole configuration as it is
''' saved in the data folder, and a monitor for each server set.
''' </summary>
Friend NotInheritable Class AppConfig

    Friend Enum DnsRecordType
        A = 1
        NS = 2
        CName = 5
        SOA = 6
        AAAA = 28
    End Enum

    Private Const ConfigFileName As String = "config.json"
    Private Const V1ConfigFileName As String = "config.xml"

    Friend Shared AppConfig As New SfoConfig.SfoOptions
    Friend Shared Config As SfoConfig = NewConfig()
    Friend Shared Monitors As New Dictionary(Of Guid, MonitorService)
    Friend Shared IsShuttingDown As Boolean
    Friend Shared Random As New Random()
    Friend Shared DataFolder As String = ""

    Friend Shared Function GetDataFolder() As String
        Dim folder As String = DataFolder
        If Not folder.EndsWith(IO.Path.DirectorySeparatorChar) Then folder &= IO.Path.DirectorySeparatorChar
        Return folder
    End Function

    Private Shared Function NewConfig() As SfoConfig
        Return New SfoConfig With {.Options = New SfoConfig.SfoOptions, .ServerSets = New List(Of SfoConfig.ServerSet), .DefaultEmailConfig = New NotifierEmailConfig}
    End Function

    ''' <summary>
    ''' Reads config.json; without it converts a version-1 config.xml (and saves the result), or
    ''' starts empty. Makes a monitor for each server set but starts none.
    ''' </summary>
    Friend Shared Sub Load()
        Dim path As String = GetDataFolder() & ConfigFileName
        Dim v1Path As String = GetDataFolder() & V1ConfigFileName
        Dim cfg As SfoConfig
        Dim converted As Boolean = False

        If IO.File.Exists(path) Then
            cfg = SfoConfig.DeSerialize(DirectCast(JhsValue.Parse(IO.File.ReadAllText(path)), JhsObject))
        ElseIf IO.File.Exists(v1Path) Then
            cfg = NewConfig()
            cfg.DefaultEmailConfig = Nothing
            SfoConfig.IssueList.Clear()
            Using rdr As XmlReader = XmlReader.Create(v1Path)
                rdr.MoveToContent()
                cfg.V1Load(rdr)
            End Using
            For Each line As String In SfoConfig.IssueList.ToString.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                TraceLog.Write(TraceLog.LogLevel.Warning, line, Nothing)
            Next
            converted = True
        Else
            cfg = NewConfig()
        End If

        If cfg.Options Is Nothing Then cfg.Options = New SfoConfig.SfoOptions
        If cfg.DefaultEmailConfig Is Nothing Then cfg.DefaultEmailConfig = New NotifierEmailConfig
        Config = cfg
        AppConfig = cfg.Options

        Monitors.Clear()
        For Each serverSet As SfoConfig.ServerSet In cfg.ServerSets
            Monitors(serverSet.ID) = New MonitorService(serverSet)
        Next

        If converted Then
            Save(Nothing)
            TraceLog.Write(TraceLog.LogLevel.Information, "Converted " & v1Path & " to " & path, Nothing)
        End If
    End Sub

    Friend Shared Sub StartMonitors()
        For Each monitor As MonitorService In Monitors.Values
            monitor.Start()
        Next
    End Sub

    Friend Shared Sub StopMonitors()
        For Each monitor As MonitorService In Monitors.Values
            monitor.Stop()
        Next
    End Sub

    Friend Shared Sub Reload(session As Object)
        StopMonitors()
        Load()
        StartMonitors()
    End Sub

    Friend Shared Sub Save(session As Object)
        IO.File.WriteAllText(GetDataFolder() & ConfigFileName, Config.Serialize.Serialize(True, 0))
    End Sub

    ''' <summary>
    ''' Puts new options in force, restarts the HTTP API and the DNS server as their switches say,
    ''' and saves.
    ''' </summary>
    Friend Shared Sub ApplySettings(options As SfoConfig.SfoOptions)
        Dim previous As SfoConfig.SfoOptions = AppConfig
        AppConfig = options
        Config.Options = options

        If Not options.HttpEnable Then
            HttpApiServer.Stop(True)
        ElseIf Not previous.HttpEnable OrElse previous.HttpPrefix <> options.HttpPrefix Then
            HttpApiServer.Stop(True)
            HttpApiServer.Start()
        End If

        DnsServer.Stop()
        If options.DnsServEnable Then DnsServer.Start()

        Save(Nothing)
    End Sub

    ''' <summary>
    ''' Adds (isNew) or replaces a server set, runs a new monitor for it and saves.
    ''' </summary>
    Friend Shared Function SaveMonitor(serverSet As SfoConfig.ServerSet, isNew As Boolean, ByRef errorMessage As String) As Boolean
        Dim index As Integer = Config.ServerSets.FindIndex(Function(s) s.ID = serverSet.ID)
        If isNew AndAlso index >= 0 Then
            errorMessage = "A server set with ID " & serverSet.ID.ToString & " exists already"
            Return False
        End If
        If Not isNew AndAlso index < 0 Then
            errorMessage = "There is no server set with ID " & serverSet.ID.ToString
            Return False
        End If

        If index >= 0 Then
            Config.ServerSets(index) = serverSet
        Else
            Config.ServerSets.Add(serverSet)
        End If

        Dim monitor As MonitorService = Nothing
        If Monitors.TryGetValue(serverSet.ID, monitor) Then monitor.Stop()
        monitor = New MonitorService(serverSet)
        Monitors(serverSet.ID) = monitor
        monitor.Start()

        Save(Nothing)
        Return True
    End Function

    Friend Shared Sub RemoveMonitor(id As Guid)
        Dim monitor As MonitorService = Nothing
        If Monitors.TryGetValue(id, monitor) Then
            monitor.Stop()
            Monitors.Remove(id)
        End If
        Config.ServerSets.RemoveAll(Function(s) s.ID = id)

        Try
            SqlCeCacheWriter.RemoveSession(id)
        Catch ex As Exception
            TraceLog.Write(TraceLog.LogLevel.Warning, "History of the server set not removed: " & ex.Message, Nothing)
        End Try

        Save(Nothing)
    End Sub

End Class
