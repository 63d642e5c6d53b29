' Keeps an event history in a SQL Server Compact database through one shared connection.
' InitializeDatabase opens that connection and Shutdown closes it, so InitializeDatabase must run
' before any insert, count or query. Writes store UTC timestamps with an EventKind code, and
' CountEvents and QueryEvents read rows back filtered by guid, address, kind and date range. A
' one-day timer started at initialization calls PurgeOldRecords.
Imports System.Data.SqlServerCe

Friend NotInheritable Class SqlCeCacheWriter
    Private Shared dbc As SqlCeConnection
    Private Shared purgeTimer As PendingStateContainer.PendingStateHelper

    ''' <summary>
    ''' Builds the daily purge helper once per process; it is started only in InitializeDatabase and
    ''' stopped in Shutdown.
    ''' </summary>
    Shared Sub New()
        Dim DailyKeepTime As New TimeSpan(1, 0, 0, 0)
        purgeTimer = New PendingStateContainer.PendingStateHelper(DailyKeepTime, AddressOf PurgeOldRecords)
    End Sub

#Region "Invocation"
    ''' <summary>
    ''' Members take the values 0 to 8 in declaration order, and those numbers are what gets stored
    ''' and appended to filters, so reordering changes the meaning of existing rows. ANY (0) means
    ''' no kind filter.
    ''' </summary>
    Enum EventKind
        [ANY]
        [PollSuccess]
        [PollFail]
        [SfoStart]
        [SfoStop]
        [SfoAllPause]
        [SfoAllResume]
        [SSPause]
        [SSResume]
    End Enum

    Public Shared Sub InitializeDatabase()
        Dim DbPath As String = AppConfig.GetDataFolder() + StringResolver.ResolveString(1776930779)
        Dim ConnStr As String = StringResolver.ResolveString(1776930611) + DbPath
        dbc = New SqlCeConnection(ConnStr)
        Dim alCmd As SqlCeCommand

        ' An existing file is reused: the scalar from the resolved query goes to
        ' LicenseActivator.cwa as a date, any failure of the query or conversion is ignored, and
        ' old rows are purged. A missing file is created and set up by two resolved commands.
        If IO.File.Exists(DbPath) Then
            dbc.Open()
            Dim lastCmd As String = StringResolver.ResolveString(1776930606)
            alCmd = dbc.CreateCommand
            alCmd.CommandText = lastCmd

            Try
                LicenseActivator.cwa(CDate(alCmd.ExecuteScalar()))
            Catch
                ' no need to do anything if last clean date is inaccessible
            End Try

            PurgeOldRecords()
        Else
            Dim ssdb As New SqlCeEngine(ConnStr)
            ssdb.CreateDatabase()
            ssdb.Dispose()
            dbc.Open()
            alCmd = dbc.CreateCommand
            alCmd.CommandText = StringResolver.ResolveString(1776930680)
            alCmd.ExecuteNonQuery()

            alCmd.CommandText = StringResolver.ResolveString(1776928885)
            alCmd.ExecuteNonQuery()
        End If

        ' Starts the purge only after dbc is open, since PurgeOldRecords runs its command on dbc.
        purgeTimer.Start()
    End Sub

    Public Shared Sub Shutdown()
        ' The timer is stopped before the connection closes.
        purgeTimer.Stop()
        dbc.Close()
    End Sub

    Private Shared Function FormatNetAddress(ip As System.Net.IPAddress) As String
        Dim ipb As Byte() = ip.GetAddressBytes()

        ' Four bytes are joined as decimals. Otherwise bytes are read in pairs at offsets 0, 2 and
        ' so on up to 14, giving eight groups, each high*256+low in uppercase hex without leading
        ' zeros: bytes 0x20 and 0x01 give 8193, written 2001. Each group is prefixed with a
        ' separator, and Substring(1) drops the first one.
        If ipb.Length = 4 Then
            Return ipb(0) & StringResolver.ResolveString(1776930317) & ipb(1) & StringResolver.ResolveString(1776930317) & ipb(2) & StringResolver.ResolveString(1776930317) & ipb(3)
        Else
            Dim ipsb As String = String.Empty
            Dim ctr As Integer

            While ctr <= 14
                ipsb += StringResolver.ResolveString(1776933968) + Hex(CInt(ipb(ctr)) * 256 + CInt(ipb(ctr + 1)))
                ctr += 2
            End While

            Return ipsb.Substring(1)
        End If
    End Function

    ''' <summary>
    ''' Uses the same rule as FormatNetAddress, so an address filter can match text stored by
    ''' InsertRequestLog.
    ''' </summary>
    Private Shared Function FormatStationAddress(sta As IpAddress) As String
        Dim ipb As Byte() = sta.GetBytes()

        If ipb.Length = 4 Then
            Return ipb(0) & StringResolver.ResolveString(1776930317) & ipb(1) & StringResolver.ResolveString(1776930317) & ipb(2) & StringResolver.ResolveString(1776930317) & ipb(3)
        Else
            Dim ipsb As String = String.Empty
            Dim ctr As Integer

            While ctr <= 14
                ipsb += StringResolver.ResolveString(1776933968) + Hex(CInt(ipb(ctr)) * 256 + CInt(ipb(ctr + 1)))
                ctr += 2
            End While

            Return ipsb.Substring(1)
        End If
    End Function

    Public Shared Sub InsertRequestLog(guid As Guid, ip As System.Net.IPAddress, statinfo As CheckOutcome)
        ' -- inserts 1 row into the db for each IP polled (successful or not), removes everything over n days old during maintenance
        Dim cmd As SqlCeCommand = dbc.CreateCommand

        cmd.CommandText = StringResolver.ResolveString(1776928836)
        ' Successful maps to PollSuccess and anything else to PollFail; Info and Message become
        ' empty when Nothing and are cut to their first 100 characters.
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), If(statinfo.Successful = True, EventKind.[PollSuccess], EventKind.[PollFail]))
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929237), System.DateTime.UtcNow)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929243), guid)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929217), FormatNetAddress(ip))
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929079), Left(If(statinfo.Info IsNot Nothing, statinfo.Info, String.Empty), 100))
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929085), Left(If(statinfo.Message IsNot Nothing, statinfo.Message, String.Empty), 100))
        cmd.ExecuteNonQuery()
    End Sub

    Public Shared Sub InsertPauseEvent(guid As Guid, resumed As Boolean)
        Dim cmd As SqlCeCommand = dbc.CreateCommand

        cmd.CommandText = StringResolver.ResolveString(1776929059)
        ' resumed picks SSResume, otherwise SSPause; only kind, UTC time and guid are passed.
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), If(resumed, EventKind.[SSResume], EventKind.[SSPause]))
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929237), System.DateTime.UtcNow)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929243), guid)
        cmd.ExecuteNonQuery()
    End Sub

    Public Shared Sub InsertStatusEvent(instance As EventKind)
        Dim cmd As SqlCeCommand = dbc.CreateCommand

        cmd.CommandText = StringResolver.ResolveString(1776929125)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), instance)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929237), System.DateTime.UtcNow)
        cmd.ExecuteNonQuery()
    End Sub

    Public Shared Sub RemoveSession(guid As Guid)
        Dim cmd As SqlCeCommand = dbc.CreateCommand

        cmd.CommandText = StringResolver.ResolveString(1776929456)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), guid)
        cmd.ExecuteNonQuery()
    End Sub

    Friend Shared Function CountEvents(guid As Guid, sta As IpAddress, wap As EventKind, after As DateTime, before As DateTime) As Integer
        Dim sql As String = StringResolver.ResolveString(1776929433)

        ' The kind filter is appended as literal text, with CStr of the enum giving its number, so
        ' PollFail adds 2; ANY leaves it off.
        If wap <> EventKind.ANY Then
            sql += StringResolver.ResolveString(1776929285) + CStr(wap)
        End If

        Dim cmdf As SqlCeCommand = dbc.CreateCommand
        cmdf.CommandText = sql
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929396), after)
        ' The upper bound is one day after before, so a before at midnight reaches midnight of the
        ' next day.
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), before.AddDays(1))
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929237), guid)
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929243), FormatStationAddress(sta))
        Return CInt(cmdf.ExecuteScalar())
    End Function

    Friend Shared Sub QueryEvents(guid As Guid, sta As IpAddress, wap As EventKind, after As DateTime, before As DateTime, iskip As Integer, icount As Integer, irecs As PacketWriter)
        Dim sql As String = StringResolver.ResolveString(1776929402)

        If wap <> EventKind.ANY Then
            sql += StringResolver.ResolveString(1776929285) + CStr(wap)
        End If

        sql += StringResolver.ResolveString(1776929747)

        ' A skip clause is added whenever either limit is set. iskip 0 with icount 20 gives a skip
        ' of 0 and then a count of 20, while iskip 10 with icount 0 skips 10 and returns every
        ' remaining row.
        If (iskip > 0) Or (icount > 0) Then
            sql += StringResolver.ResolveString(1776929737) + CStr(iskip) + StringResolver.ResolveString(1776929594)
        End If

        If icount > 0 Then
            sql += StringResolver.ResolveString(1776929582) + CStr(icount) + StringResolver.ResolveString(1776929563)
        End If

        Dim cmdf As SqlCeCommand = dbc.CreateCommand
        cmdf.CommandText = sql
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929396), after)
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), before.AddDays(1))
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929237), guid)
        cmdf.Parameters.AddWithValue(StringResolver.ResolveString(1776929243), FormatStationAddress(sta))
        Dim readr As SqlCeDataReader = cmdf.ExecuteReader()

        ' Each row is written as date, byte, string, string, and whoever reads the packet must use
        ' that order; this loop writes no row count.
        While readr.Read()
            irecs.WriteDate(CDate(readr.Item(StringResolver.ResolveString(1776929546))))
            irecs.WriteByte(CByte(readr.Item(StringResolver.ResolveString(1776929663))))
            irecs.WriteString(CStr(readr.Item(StringResolver.ResolveString(1776929636))))
            irecs.WriteString(CStr(readr.Item(StringResolver.ResolveString(1776929621))))
        End While

        readr.Close()
    End Sub

    Friend Shared Sub PurgeOldRecords()
        ' Zero or a negative day count turns purging off; with 30, the cutoff passed is UTC now
        ' minus 30 days.
        If AppConfig.AppConfig.HistoryPurgeDays <= 0 Then Exit Sub

        Dim cmd As SqlCeCommand = dbc.CreateCommand
        cmd.CommandText = StringResolver.ResolveString(1776929606)
        cmd.Parameters.AddWithValue(StringResolver.ResolveString(1776929263), System.DateTime.UtcNow.AddDays(-AppConfig.AppConfig.HistoryPurgeDays))
        cmd.ExecuteNonQuery()
    End Sub
#End Region

    ' A write that fails is logged; the job that wrote goes on without its history.
    Friend Shared Sub TryWrite(ByVal write As Action, ByVal source As String)
        ' Every exception from write is caught, not only database ones, and only its message is
        ' kept.
        Try
            write()
        Catch ex As Exception
            TraceLog.Write(TraceLog.LogLevel.Warning, "History write failed: " & ex.Message, source)
        End Try
    End Sub

End Class
