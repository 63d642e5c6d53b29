Imports System.IO

''' <summary>
''' The program's running log: each line goes to the console, the last ALogSize lines are kept
''' for the GUI and the HTTP API, and with LogWrite set the line is appended to a log file in
''' LogDir (the data folder when empty), one file, a file a day or a file a month (LogCreate 0, 1
''' or 2). Writes may come from any thread.
''' </summary>
Friend NotInheritable Class TraceLog
    Enum LogLevel
        Information
        Warning
        [Error]
    End Enum

    Friend NotInheritable Class Entry
        Friend Time As Date
        Friend Text As String
    End Class

    Private Shared ReadOnly _lock As New Object()
    Private Shared ReadOnly _recent As New List(Of Entry)

    ''' <summary>A copy of the kept lines, oldest first.</summary>
    Friend Shared ReadOnly Property _entries As List(Of Entry)
        Get
            SyncLock _lock
                Return New List(Of Entry)(_recent)
            End SyncLock
        End Get
    End Property

    ''' <summary>Source is the name of the server set the line concerns, or Nothing.</summary>
    Public Shared Sub Write(ByVal level As LogLevel, ByVal text As String, ByVal source As String)
        Dim options = AppConfig.AppConfig
        Dim now As Date = Date.UtcNow
        Dim stamp As Date = If(options.LogLocalTime, now.ToLocalTime(), now)
        Dim message As String = level.ToString() & "  " & If(String.IsNullOrEmpty(source), "", "[" & source & "] ") & text
        Dim line As String = stamp.ToString("yyyy-MM-dd HH:mm:ss") & "  " & message

        SyncLock _lock
            Console.WriteLine(line)

            _recent.Add(New Entry With {.Time = now, .Text = message})
            Dim excess As Integer = _recent.Count - Math.Max(options.ALogSize, 0)
            If excess > 0 Then _recent.RemoveRange(0, excess)

            If options.LogWrite Then
                Try
                    File.AppendAllText(GetLogFilePath(options, stamp), line & Environment.NewLine)
                Catch ex As Exception
                    Console.Error.WriteLine("Log file write failed: " & ex.Message)
                End Try
            End If
        End SyncLock
    End Sub

    Private Shared Function GetLogFilePath(ByVal options As SfoConfig.SfoOptions, ByVal stamp As Date) As String
        Dim folder As String = If(String.IsNullOrEmpty(options.LogDir), AppConfig.GetDataFolder(), options.LogDir)
        Dim name As String
        Select Case options.LogCreate
            Case 1
                name = "log-" & stamp.ToString("yyyy-MM-dd") & ".txt"
            Case 2
                name = "log-" & stamp.ToString("yyyy-MM") & ".txt"
            Case Else
                name = "log.txt"
        End Select
        Return Path.Combine(folder, name)
    End Function
End Class
