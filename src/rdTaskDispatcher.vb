' Polls a Tasks table on a timer and runs each task due in the current minute by requesting a web
' URL built from its ProcessXml. TimerFired first repairs state (subResetNextRunTimes when
' bOpenFailed is set, then CheckForHungTasks), then selects due rows and hands them to
' RunThisMinutesTasks on a background thread, which throttles by the shared
' rdScheduler.htRunningTaskThreads count and calls RunTask. RunTask claims the row through
' UpdateIsRunning's conditional update, then starts a worker running RunTaskInThread and a watcher
' running WatchTaskInThread, both registered under objSimpleHtLock in collections keyed
' "TaskID:GUID". The worker logs the result to an XML file and writes the outcome and the last and
' next run times back, while the watcher renews the TimeRunning lease each minute and unlocks the
' row if the worker dies. SQL text differs per database type (MySql, SqlServer, Oracle, Derby over
' OleDb, VistaDb with parameters), chosen from the string CheckConnectionElement returns.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml

''' <summary>
''' One instance owns the timer and the configuration, but the watcher collection, the two locks and
''' rdScheduler's running collection are reached through type names, so every instance in the
''' process works on the same running and watcher sets.
''' </summary>
Public Class rdTaskDispatcher
    ''' <summary>
    ''' Threshold passed as the last argument of every subWriteEvent call in this class; Warning by
    ''' default, so only Warning and Error entries are written until the settings say otherwise.
    ''' </summary>
    Friend iLoggingLevel As Integer = EventLogEntryType.Warning
    Private sDatabaseType As String = ""
    ''' <summary>
    ''' Used in two places: the HTTP Timeout and ReadWriteTimeout in RunTaskInThread (minutes ×
    ''' 60000, so 20 gives 1,200,000 ms) and the hung-task cutoff in CheckForHungTasks, which never
    ''' goes below 5 minutes.
    ''' </summary>
    Private mTaskTimeoutMinutes As Integer = 20
    ''' <summary>
    ''' RunThisMinutesTasks holds back the next launch while rdScheduler.htRunningTaskThreads has
    ''' this many entries or more.
    ''' </summary>
    Private mConcurrencyLimit As Integer = 5
    ''' <summary>
    ''' Pause after each launch in RunThisMinutesTasks; with the default of 1 second, ten due tasks
    ''' start over about ten seconds.
    ''' </summary>
    Private mStaggerSeconds As Integer = 1
    ''' <summary>
    ''' Timer interval in seconds; the constructor multiplies it by 1000, so the default 60 fires
    ''' once a minute, matching TimerFired's one-minute scan window.
    ''' </summary>
    Private mPollingFrequency As Integer = 60

    ''' <summary>
    ''' Passed to each CheckConnectionElement call, which reports the database type and supplies the
    ''' connection that the MySql, SqlServer and Oracle branches open.
    ''' </summary>
    Private _oDbProvider As New rdDataProvider
    ''' <summary>
    ''' One per thread, so that the timer, the task threads and their watchers never share a
    ''' command.
    ''' </summary>
    <ThreadStatic()> Private Shared _cmd As IDbCommand = Nothing
    ''' <summary>
    ''' Start of the last minute scanned. It begins as Date.MinValue, so the first TimerFired always
    ''' finds it more than 61 seconds old and runs subResetNextRunTimes before its first scan.
    ''' </summary>
    Private dtTimerLastFired As Date = Nothing
    Public _ServiceTimer As System.Timers.Timer
    ''' <summary>
    ''' Asks the next TimerFired to run subResetNextRunTimes. It is set when the timer fell behind,
    ''' when a scan connection would not open, when dtGetNextRunTime fails, and when a two-column
    ''' GetDataTable query never validates. TimerFired clears it after the reset.
    ''' </summary>
    Private bOpenFailed As Boolean = False
    ''' <summary>
    ''' Selects which rdBD key form non-Version10 requests send. When one task flips it after a
    ''' rejected key, every later task of this instance uses the new form.
    ''' </summary>
    Private bUseTimeZoneKey As Boolean = True

    ''' <summary>
    ''' Watcher threads keyed by their "TaskID:GUID" name; RunTask adds them, and RunTaskInThread
    ''' removes and aborts the matching one.
    ''' </summary>
    Public Shared htWatcherTaskThreads As New Collection
    ''' <summary>
    ''' Taken around adds and removes on htWatcherTaskThreads and rdScheduler.htRunningTaskThreads,
    ''' and around each step of the loops that walk them.
    ''' </summary>
    Public Shared objSimpleHtLock As New Object
    ''' <summary>
    ''' Serializes the whole of subResetNextRunTimes and the MySql, SqlServer and Oracle branches of
    ''' GetDataTable. Monitor locks are re-entrant, so the GetDataTable calls made from inside the
    ''' reset pass take it again without blocking.
    ''' </summary>
    Public Shared objSimpleDALock As New Object

    ''' <summary>
    ''' Reads /Setting/WebRequest and makes _ServiceTimer, which calls TimerFired every
    ''' PollingFrequency seconds once started. A missing setting, or one that is not a positive whole
    ''' number, keeps its default. A VistaDB Tasks table gets the columns it lacks.
    ''' </summary>
    Public Sub New()
        ' SelectSingleNode is called on the result directly, so a Nothing settings document throws
        ' out of the constructor.
        Dim settingsXmlDoc As XmlDocument = rdSchedulerUtil.GetSettingsXmlDocument()
        If Not IsNothing(settingsXmlDoc.SelectSingleNode("/Setting/WebRequest/@LoggingLevel")) Then
            ' rdScheduler's constructor maps LoggingLevel to a level.
            iLoggingLevel = New rdScheduler().iLoggingLevel
        End If
        ' The four tuning attributes live on this element; when it is absent, every field keeps
        ' its declared default.
        Dim eleWebRequest As XmlElement = settingsXmlDoc.SelectSingleNode("/Setting/WebRequest")
        If Not IsNothing(eleWebRequest) Then
            Dim iValue As Integer
            If Integer.TryParse(eleWebRequest.GetAttribute("TaskTimeoutMinutes"), iValue) AndAlso iValue > 0 Then mTaskTimeoutMinutes = iValue
            If Integer.TryParse(eleWebRequest.GetAttribute("ConcurrencyLimit"), iValue) AndAlso iValue > 0 Then mConcurrencyLimit = iValue
            If Integer.TryParse(eleWebRequest.GetAttribute("StaggerSeconds"), iValue) AndAlso iValue > 0 Then mStaggerSeconds = iValue
            If Integer.TryParse(eleWebRequest.GetAttribute("PollingFrequency"), iValue) AndAlso iValue > 0 Then mPollingFrequency = iValue
        End If

        ' Interval in milliseconds: 60 s gives 60000. The product is an Integer, so a
        ' PollingFrequency above 2147483 overflows and the constructor throws.
        _ServiceTimer = New System.Timers.Timer(mPollingFrequency * 1000)
        ' Elapsed runs TimerFired on a thread-pool thread, so if one tick runs longer than the
        ' interval, the next can start while it is still working.
        AddHandler _ServiceTimer.Elapsed, AddressOf TimerFired

        ' Only the returned type name is kept here; Nothing is passed for the connection, so any
        ' connection the call would fill is discarded.
        sDatabaseType = New rdSchedulerUtil().CheckConnectionElement(Nothing, _oDbProvider)
        ' Only VistaDb databases get the column upgrade; the other types get no column checks
        ' here.
        If sDatabaseType = "VistaDb" Then subDatabaseCompatibility()
    End Sub


    ''' <summary>
    ''' Opens its own VistaDB connection, lists the schema rows tied to the Tasks table, and adds
    ''' each of four columns whose name is not among them. Any exception is logged as an error and
    ''' ends the method, leaving columns already added in place.
    ''' </summary>
    Private Sub subDatabaseCompatibility()
        Try
            ' The inner SELECT picks the Tasks table's object id; the outer one returns the rows
            ' that reference it, whose name column is matched below.
            Dim sSql As String = _
            "SELECT * FROM [DATABASE SCHEMA] ds WHERE ds.typeId = 3 AND ds.foreignReference = (SELECT TOP 1 objectId FROM [DATABASE SCHEMA] WHERE typeId = 1 AND name = 'Tasks')"

            Dim oCon As New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
            oCon.Open()

            Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oCon)
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("Now", Now())

            Dim da As New VistaDB.Provider.VistaDBDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)

            ' Maps each column name to the type used in its ALTER statement.
            Dim htColumnList As New Dictionary(Of String, String)
            htColumnList.Add("TaskResults", "nvarchar(1000)")
            htColumnList.Add("RunAs", "nvarchar(50)")
            htColumnList.Add("IsRunning", "char(1)")
            htColumnList.Add("TimeRunning", "datetime")

            Dim sCol As String
            For Each sCol In htColumnList.Keys
                ' DataTable.Select filters the schema rows by name, and zero matches means the
                ' column is missing. For example, a table lacking RunAs gets "ALTER TABLE Tasks
                ' ADD RunAs nvarchar(50)".
                If dt.Select("name='" + sCol + "'").Length = 0 Then
                    sSql = "ALTER TABLE Tasks ADD " & sCol & " " & htColumnList(sCol)
                    cmd = New VistaDB.Provider.VistaDBCommand(sSql, oCon)
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                    ' Logged at Information, so the entry appears only when iLoggingLevel is
                    ' Information or SuccessAudit.
                    subWriteEvent("Column " & sCol & " added to Tasks table.", EventLogEntryType.Information, iLoggingLevel)
                End If
            Next


            oCon.Close()
        Catch ex As Exception
            subWriteEvent(ex.ToString, EventLogEntryType.Error, iLoggingLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Recomputes TimeNextRun for enabled, recurring tasks whose next run is null or already past,
    ''' and clears IsRunning on them. This gives tasks missed while the dispatcher was behind or cut
    ''' off from the database a future slot instead of a time that will never match TimerFired's
    ''' one-minute window. The whole pass holds objSimpleDALock and starts over after any exception
    ''' outside the per-row handler.
    ''' </summary>
    Private Sub subResetNextRunTimes()
        SyncLock objSimpleDALock
            Dim oVistaCon As VistaDB.Provider.VistaDBConnection = Nothing
            Dim iRetrys As Integer = 0
            ' 0 To 2000 allows up to 2001 passes; the Exit For at the end stops after the first
            ' pass that completes. With a 2-second sleep per failure, a database that stays down
            ' keeps the lock for over an hour.
            For iRetrys = 0 To 2000
                Try

                    ' Local time in the text form the SQL literals use; inside the row loop the
                    ' variable is reused to hold each task's next run time.
                    Dim sNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss")
                    Dim dt As New DataTable
                    Dim oUtil As New rdSchedulerUtil
                    Dim oCon As IDbConnection = Nothing
                    ' Each pass gets a fresh connection; the Derby and VistaDb branches build
                    ' their own connections below.
                    Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)
                    Select Case sConnectionType
                        Case "MySql"
                            ' If SafeOpen gives up after its retries, dt stays empty and the pass
                            ' ends normally with zero rows, so no retry follows.
                            If SafeOpen(oCon, "subResetNextRunTimes") Then
                                Dim sSql As String = "SELECT TaskID, TimeNextRun, " & _
                                    "ScheduleXml FROM Tasks WHERE (TimeNextRun < '" & _
                                    sNow & "' OR TimeNextRun IS NULL) AND IsDisabled = '0' "
                                _cmd = oCon.CreateCommand
                                _cmd.CommandText = sSql
                                _cmd.CommandType = System.Data.CommandType.Text
                                Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_cmd)
                                da.Fill(dt)
                            End If
                        Case "SqlServer"
                            Dim sSql As String = "SELECT TaskID, TimeNextRun, " & _
                                "ScheduleXml FROM Tasks WHERE (TimeNextRun < '" & _
                                sNow & "' OR TimeNextRun IS NULL) AND IsDisabled = '0' "
                            If SafeOpen(oCon, "subResetNextRunTimes") Then
                                _cmd = oCon.CreateCommand
                                _cmd.CommandText = sSql
                                _cmd.CommandType = System.Data.CommandType.Text
                                Dim da As New System.Data.SqlClient.SqlDataAdapter(_cmd)
                                da.Fill(dt)
                            End If
                        Case "Oracle"
                            Dim sSql As String = "SELECT TaskID, TimeNextRun, " & _
                                "ScheduleXml FROM Tasks WHERE (TimeNextRun < " & _
                                "TO_DATE('" & sNow & "','YYYY-MM-DD HH24:MI:SS') OR TimeNextRun IS NULL) AND IsDisabled = '0' "
                            If SafeOpen(oCon, "subResetNextRunTimes") Then
                                _cmd = oCon.CreateCommand
                                _cmd.CommandText = sSql
                                _cmd.CommandType = System.Data.CommandType.Text
                                Dim da As New System.Data.OracleClient.OracleDataAdapter(_cmd)
                                da.Fill(dt)
                            End If
                        Case "Derby"
                            Dim sSql As String = "SELECT TaskID, TimeNextRun, " & _
                                "ScheduleXml FROM Tasks WHERE (TimeNextRun < '" & _
                               sNow & "' OR TimeNextRun IS NULL) AND IsDisabled = '0' "
                            ' Derby is reached through the OleDb provider factory with the
                            ' scheduler's connection string.
                            Dim factory As System.Data.Common.DbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                            oCon = factory.CreateConnection
                            oCon.ConnectionString = rdSchedulerUtil.GetDbConnString()
                            oCon.Open()
                            _cmd = oCon.CreateCommand
                            _cmd.CommandText = sSql
                            _cmd.CommandType = CommandType.Text

                            Dim oOleDbAdapter As New System.Data.OleDb.OleDbDataAdapter(_cmd)
                            oOleDbAdapter.Fill(dt)
                        Case "VistaDb"
                            Dim sSql As String = "SELECT TaskID, TimeNextRun, " & _
                                            "ScheduleXml FROM Tasks WHERE (TimeNextRun < @Now OR TimeNextRun IS NULL) AND NOT IsDisabled "
                            oVistaCon = New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                            oVistaCon.Open()


                            Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oVistaCon)
                            cmd.CommandText = sSql
                            cmd.Parameters.AddWithValue("Now", Now())
                            Dim da As New VistaDB.Provider.VistaDBDataAdapter(cmd)
                            da.Fill(dt)

                    End Select
                    subWriteEvent("ResetNextRunTimes Found " & dt.Rows.Count() & " tasks.", EventLogEntryType.SuccessAudit, iLoggingLevel)

                    ' Rows.Count is used as a Boolean: any nonzero count enters the loop.
                    If dt.Rows.Count Then
                        For Each dr As DataRow In dt.Rows
                            If Not IsDBNull(dr("ScheduleXml")) Then
                                ' A schedule containing Type="Once" is left untouched, so a
                                ' one-off task whose time has passed keeps its old TimeNextRun and
                                ' is not rescheduled here.
                                If Not dr("ScheduleXml").contains("Type=""Once""") Then
                                    Try
                                        If sConnectionType <> "VistaDb" Then

                                            subWriteEvent("Task may have missed its last run time. TaskID: " & dr("TaskID"), EventLogEntryType.Warning, iLoggingLevel)
                                            Dim sTaskId As String = dr("TaskID")
                                            ' dtGetNextRunTime returns Date.MinValue when its
                                            ' lookup fails. That value formats as 0001-01-01
                                            ' 00:00:00, which the next step turns into NULL.
                                            sNow = dtGetNextRunTime(dr("TaskID")).ToString("yyyy-MM-dd HH:mm:ss")


                                            ' Makes sure the provider connection is open before
                                            ' the UPDATE is sent on it.
                                            If oCon.State <> ConnectionState.Open Then
                                                oCon.Open()
                                            End If
                                            Dim sTimeValue As String = Nothing
                                            ' Example: a failed lookup gives "0001-01-01
                                            ' 00:00:00", so the row gets TimeNextRun = NULL and
                                            ' TimerFired will not pick it until something else
                                            ' sets a time.
                                            If String.IsNullOrEmpty(sNow) OrElse sNow = "0001-01-01 00:00:00" Then
                                                sTimeValue = "TimeNextRun = NULL,IsRunning='0' "
                                            ElseIf sConnectionType = "Oracle" Then
                                                sTimeValue = "TimeNextRun = " & _
                                                 "TO_DATE('" & sNow & "','YYYY-MM-DD HH24:MI:SS'),IsRunning='0' "
                                            Else
                                                sTimeValue = "TimeNextRun = '" & sNow & "',IsRunning='0'"

                                            End If
                                            Dim sSqlUpdate As String
                                            If sConnectionType = "Oracle" Then
                                                sSqlUpdate = "UPDATE Tasks SET " & sTimeValue & _
                                               "WHERE TaskID = " & sTaskId
                                            Else
                                                sSqlUpdate = "UPDATE Tasks SET " & sTimeValue & _
                                               "WHERE TaskID = " & sTaskId
                                            End If
                                            _cmd = oCon.CreateCommand
                                            _cmd.CommandText = sSqlUpdate
                                            _cmd.CommandType = System.Data.CommandType.Text
                                            _cmd.ExecuteNonQuery()
                                        Else
                                            subWriteEvent("Task may have missed its last run time. TaskID: " & dr("TaskID"), EventLogEntryType.Warning, iLoggingLevel)
                                            ' The VistaDb path writes the same values through
                                            ' parameters, passing Nothing for TimeNextRun when the
                                            ' lookup returned Date.MinValue.
                                            Dim sSqlUpdate As String = "UPDATE Tasks SET TimeNextRun = @TimeNextRun, IsRunning = '0' WHERE TaskID = @TaskID "
                                            Dim cmd As New VistaDB.Provider.VistaDBCommand(sSqlUpdate, oVistaCon)
                                            cmd.CommandText = sSqlUpdate
                                            cmd.Parameters.AddWithValue("TaskID", dr("TaskID"))
                                            Dim dtNextRun As Date = dtGetNextRunTime(dr("TaskID"))
                                            If dtNextRun = Date.MinValue Then
                                                cmd.Parameters.AddWithValue("TimeNextRun", Nothing)
                                            Else
                                                cmd.Parameters.AddWithValue("TimeNextRun", dtNextRun)
                                            End If
                                            cmd.ExecuteNonQuery()
                                        End If
                                    Catch ex As Exception
                                        ' A failure on one task is logged and the loop moves on;
                                        ' it does not make the pass repeat.
                                        subWriteEvent("Unable to reset the TimeNextRun for TaskID: " & dr("TaskID") & "  " & ex.ToString(), EventLogEntryType.Error, iLoggingLevel)
                                    End Try
                                End If
                            End If
                        Next
                    End If

                    ' Closes whichever connection the branch used before leaving the retry loop.
                    If sConnectionType <> "VistaDb" Then
                        If oCon.State <> ConnectionState.Closed Then
                            oCon.Close()
                        End If
                    Else
                        oVistaCon.Close()
                    End If
                    Exit For
                Catch ex As Exception
                    ' Anything thrown outside the per-row handler (connection, select or close)
                    ' lands here. The Vista connection is closed, the thread sleeps 2 seconds and
                    ' the whole pass starts again, so rows already fixed are recomputed once more.
                    subWriteEvent("Unable to retrieve data to reset the TimeNextRun " & ex.ToString & " retry is " & iRetrys, EventLogEntryType.Warning, iLoggingLevel)
                    If Not IsNothing(oVistaCon) Then oVistaCon.Close()
                    System.Threading.Thread.Sleep(2000)
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs once per timer interval. It repairs state first (a reset pass if flagged, then the
    ''' hung-task unlock), then selects tasks whose TimeNextRun falls in the current minute. It
    ''' hands those rows to RunThisMinutesTasks on a background thread, so the handler returns
    ''' without waiting for any task. Exceptions are logged with the SQL text and swallowed, so the
    ''' timer keeps firing.
    ''' </summary>
    Private Sub TimerFired(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim dtTimeNowRoundedMinute As Date = Now
        ' Truncates to the start of the minute: a tick at 10:15:42 scans the window starting at
        ' 10:15:00.
        Dim dtTimeNowTruncateSeconds As New Date(dtTimeNowRoundedMinute.Year, _
                Now.Month, Now.Day, Now.Hour, Now.Minute, 0)
        ' True when at least one whole minute was skipped. If the last scan was 10:14:00 and now
        ' is 10:15:00, then 10:14:00 is not before 10:13:59 and there is no reset. If the last
        ' scan was 10:13:00, it is before 10:13:59, so the missed minute's tasks get fresh
        ' next-run times instead of running late.
        If dtTimerLastFired < dtTimeNowTruncateSeconds.AddSeconds(-61) Then
            'A case where the scheduler was held up for a time and is now behind. We only catch up within
            '  the last minute for regular tasks
            subWriteEvent("A delay in the system caused a minutes tasks to be skipped. Next run times are being reset. Previous time task check was " & _
                dtTimerLastFired.ToString("yyyy-MM-dd HH:mm:ss"), EventLogEntryType.Error, iLoggingLevel)
            bOpenFailed = True
        End If


        ' Declared outside the Try so the catch can log the statement that failed.
        Dim sSql As String = ""
        Try
            'Check if a connection got set to false earlier
            If bOpenFailed Then
                ' Runs before the scan so the scan sees the corrected TimeNextRun values.
                subResetNextRunTimes()
            End If
            ' Cleared before scanning; a failed open below or a failed next-run lookup sets it
            ' again for the next tick.
            bOpenFailed = False

            ' Check for any hung tasks and release them
            CheckForHungTasks()
            subWriteEvent("Checking for tasks with next run time = " & dtTimeNowTruncateSeconds.ToString("yyyy-MM-dd HH:mm:ss") & " previous time " & dtTimerLastFired.ToString("yyyy-MM-dd HH:mm:ss"), EventLogEntryType.Information, iLoggingLevel)

            ' Recorded before the query, so a tick whose query fails still counts as having
            ' checked this minute for the skip test above.
            dtTimerLastFired = dtTimeNowTruncateSeconds
            Dim dt As New DataTable
            Dim oUtil As New rdSchedulerUtil
            Dim oCon As IDbConnection = Nothing
            Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)
            If sConnectionType <> "VistaDb" Then

                Dim sNow As String = dtTimeNowTruncateSeconds.ToString("yyyy-MM-dd HH:mm:ss")
                ' From here dtTimeNowTruncateSeconds holds the window end; the window is
                ' half-open, e.g. >= 10:15:00 and < 10:16:00.
                dtTimeNowTruncateSeconds = dtTimeNowTruncateSeconds.AddMinutes(1)
                Dim sNowEnd As String = dtTimeNowTruncateSeconds.ToString("yyyy-MM-dd HH:mm:ss")

                Select Case sConnectionType
                    Case "MySql"
                        ' The MySql, SqlServer and Oracle queries return TimeNextRun as text, so
                        ' RunTask can pass it to UpdateIsRunning as an exact-match condition on
                        ' the claim.
                        sSql = "SELECT TaskID, ProcessXml, RunAs, DATE_FORMAT(TimeNextRun,'%Y-%m-%e %T') AS TimeNextRun FROM Tasks WHERE TimeNextRun >= '" & sNow & "' AND TimeNextRun < '" & sNowEnd & "' AND IsDisabled = '0' AND (IsRunning IS NULL OR IsRunning = '0')"
                    Case "SqlServer"
                        sSql = "SELECT TaskID, ProcessXml, RunAs, CONVERT(VARCHAR(19),TimeNextRun,20) AS TimeNextRun FROM Tasks WHERE TimeNextRun >= '" & sNow & "' AND TimeNextRun < '" & sNowEnd & "' AND IsDisabled = '0' AND (IsRunning IS NULL OR IsRunning = '0')"
                    Case "Oracle"
                        sSql = "SELECT TaskID, ProcessXml, RunAs, TO_CHAR(TimeNextRun,'YYYY-MM-DD HH24:MI:SS') as TimeNextRun FROM Tasks WHERE TimeNextRun >= TO_DATE('" & sNow & "','YYYY-MM-DD HH24:MI:SS') AND TimeNextRun < TO_DATE('" & sNowEnd & "','YYYY-MM-DD HH24:MI:SS') AND IsDisabled = '0' AND (IsRunning IS NULL OR IsRunning = '0')"
                    Case Else
                        ' Other non-VistaDb types return an empty TimeNextRun, so UpdateIsRunning
                        ' claims those tasks without the TimeNextRun match.
                        sSql = "SELECT TaskID, ProcessXml, RunAs, '' AS TimeNextRun FROM Tasks WHERE TimeNextRun >= '" & sNow & "' AND TimeNextRun < '" & sNowEnd & "' AND IsDisabled = '0' AND (IsRunning IS NULL OR IsRunning = '0')"
                End Select

            Else
                sSql = "SELECT TaskID, ProcessXml, RunAs, '' AS TimeNextRun FROM Tasks WHERE TimeNextRun >= @Now AND TimeNextRun = @NowEnd AND NOT IsDisabled AND (IsRunning IS NULL OR IsRunning = '0')"
            End If

            Select Case sConnectionType
                Case "MySql"
                    ' If SafeOpen gives up, no tasks run this minute, and bOpenFailed makes the
                    ' next tick reset next-run times, so the skipped tasks are rescheduled rather
                    ' than left in the past.
                    Dim bDataCheck As Boolean = SafeOpen(oCon, "TimerFired")
                    If bDataCheck Then
                        _cmd = oCon.CreateCommand
                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_cmd)
                        da.Fill(dt)
                        oCon.Close()
                        _cmd.Dispose()
                        oCon.Dispose()
                    Else
                        bOpenFailed = True
                    End If
                Case "SqlServer"
                    Dim bDataCheck As Boolean = SafeOpen(oCon, "TimerFired")
                    If bDataCheck Then
                        _cmd = oCon.CreateCommand
                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Dim da As New System.Data.SqlClient.SqlDataAdapter(_cmd)
                        da.Fill(dt)
                        oCon.Close()
                    Else
                        bOpenFailed = True
                    End If
                Case "Oracle"
                    Dim bDataCheck As Boolean = SafeOpen(oCon, "TimerFired")
                    If bDataCheck Then
                        _cmd = oCon.CreateCommand
                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Dim da As New System.Data.OracleClient.OracleDataAdapter(_cmd)
                        da.Fill(dt)
                        oCon.Close()
                    Else
                        bOpenFailed = True
                    End If
                ' Derby opens an OleDb connection directly, with no SafeOpen retries.
                Case "Derby"
                    oCon = New System.Data.OleDb.OleDbConnection(rdSchedulerUtil.GetDbConnString())
                    oCon.Open()
                    Dim cmd As New System.Data.OleDb.OleDbCommand(sSql, oCon)
                    cmd.CommandText = sSql
                    Dim da As New System.Data.OleDb.OleDbDataAdapter(cmd)
                    da.Fill(dt)
                    oCon.Close()
                Case "VistaDb"
                    ' The VistaDb scan applies no IsRunning filter; UpdateIsRunning's condition on
                    ' IsRunning still refuses to claim a task that is already running.
                    sSql = "SELECT TaskID, ProcessXml, RunAs, '' AS TimeNextRun FROM Tasks WHERE TimeNextRun >= @Now AND TimeNextRun < @NowEnd AND NOT IsDisabled "
                    oCon = New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                    oCon.Open()

                    Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oCon)
                    cmd.CommandText = sSql
                    ' Here dtTimeNowTruncateSeconds is still the window start, because the
                    ' AddMinutes above ran only on the non-VistaDb path.
                    cmd.Parameters.AddWithValue("Now", dtTimeNowTruncateSeconds)
                    cmd.Parameters.AddWithValue("NowEnd", dtTimeNowTruncateSeconds.AddMinutes(1))
                    Dim da As New VistaDB.Provider.VistaDBDataAdapter(cmd)
                    da.Fill(dt)

                    oCon.Close()
            End Select
            subWriteEvent("TimerFired Found " & dt.Rows.Count() & " tasks.", EventLogEntryType.Information, iLoggingLevel)

            ' Dispatch moves off the timer thread because RunThisMinutesTasks sleeps between
            ' launches and while the concurrency limit is reached; IsBackground lets the process
            ' exit without waiting for it.
            If dt.Rows.Count() Then
                Dim trt As New Threading.Thread(AddressOf RunThisMinutesTasks)
                trt.IsBackground = True
                trt.Start(dt)
            End If
        Catch ex As Exception
            subWriteEvent("TimerFired sql=" & sSql & ex.Message & ex.StackTrace, EventLogEntryType.Error, iLoggingLevel)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a whole number from Low to High inclusive. With Low 1 and High 6, 6 × Rnd() lies in
    ''' [0, 6), Int gives 0 to 5, and adding Low gives 1 to 6.
    ''' </summary>
    Public Function Rand(ByVal Low As Long, ByVal High As Long) As Long
        Rand = Int((High - Low + 1) * Rnd()) + Low
    End Function

    ''' <summary>
    ''' Opens a connection with up to five attempts, closing it first when it is Broken, Connecting,
    ''' Executing or Fetching; an already open connection returns True at once. A state that is
    ''' still not Open costs a 6-second wait and an exception a 2-second wait, so a dead server
    ''' costs 10 to 30 seconds. A Nothing connection throws inside the Try and ends as False after
    ''' five attempts.
    ''' </summary>
    Private Function SafeOpen(ByRef _con As IDbConnection, _
            Optional ByRef sCallingProc As String = "") As Boolean

        Dim _conOpen As Boolean = False
        Dim iRetries As Integer = 0
        Do Until _conOpen OrElse iRetries >= 5
            Try
                Select Case _con.State
                    Case ConnectionState.Closed
                        _con.Open()
                    Case ConnectionState.Broken
                        _con.Close()
                        _con.Open()
                    Case ConnectionState.Connecting
                        _con.Close()
                        _con.Open()
                    Case ConnectionState.Executing
                        _con.Close()
                        _con.Open()
                    Case ConnectionState.Fetching
                        _con.Close()
                        _con.Open()
                End Select
                If _con.State = ConnectionState.Open Then
                    _conOpen = True
                Else
                    iRetries += 1
                    subWriteEvent(sCallingProc & " retrying opening connection retry count=" & iRetries, EventLogEntryType.Warning, iLoggingLevel)
                    Threading.Thread.Sleep(6000)
                End If
            Catch ex As Exception
                iRetries += 1
                subWriteEvent(sCallingProc & " problem opening connection " & ex.Message & " retry count=" & iRetries, EventLogEntryType.Warning, iLoggingLevel)
                Threading.Thread.Sleep(2000)
            End Try
            ' CheckForHungTasks gets a single attempt, so the hung-task check delays a tick by at
            ' most one wait.
            If sCallingProc = "CheckForHungTasks" Then Exit Do
        Loop
        ' Reached only when all five attempts failed; the single-attempt exit above ends with a
        ' count of 1 and logs nothing here.
        If iRetries = 5 Then
            Dim msgErrorConnection As String = sCallingProc + " after 5 retries unable to establish a connection. Will try again on next timer event "
            subWriteEvent(msgErrorConnection, EventLogEntryType.Warning, iLoggingLevel)
        End If
        Return _conOpen
    End Function

    ''' <summary>
    ''' Runs on its own background thread, with the DataTable from TimerFired passed as Object, and
    ''' skips rows whose ProcessXml is NULL. Before each launch it polls every 5 seconds until fewer
    ''' than mConcurrencyLimit workers are registered, then calls RunTask with the row's TimeNextRun
    ''' text and pauses mStaggerSeconds. Example: with a limit of 5 and 5 workers registered, it
    ''' sleeps until a worker's RunTaskInThread removes its entry.
    ''' </summary>
    Friend Sub RunThisMinutesTasks(ByVal dtTasks)
        subWriteEvent("Entering RunThisMinutesTasks", EventLogEntryType.SuccessAudit, iLoggingLevel)

        Dim dt As DataTable = dtTasks
        For Each dr As DataRow In dt.Rows
            If Not IsDBNull(dr("ProcessXml")) Then
                While rdScheduler.htRunningTaskThreads.Count >= mConcurrencyLimit
                    subWriteEvent("Sleeping until other tasks complete. Task count " & rdScheduler.htRunningTaskThreads.Count, EventLogEntryType.Information, iLoggingLevel)
                    Threading.Thread.Sleep(5000)
                End While
                RunTask(dr("TaskID"), dr("TimeNextRun"))
                Threading.Thread.Sleep(mStaggerSeconds * 1000)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Finds rows marked IsRunning = '1' whose TimeRunning lease is older than the timeout and
    ''' passes each to UnlockTask. A claim sets TimeRunning five minutes ahead and the watcher
    ''' refreshes it each minute. With the default 20-minute timeout, a task claimed at 10:00 whose
    ''' watcher stops is released on the first tick after 10:25. Connection and query errors are
    ''' logged as warnings and swallowed, so TimerFired carries on.
    ''' </summary>
    Private Sub CheckForHungTasks()
        subWriteEvent("Checking for hung tasks", EventLogEntryType.SuccessAudit, iLoggingLevel)

        Dim dt As New DataTable
        Dim oUtil As New rdSchedulerUtil
        Dim oCon As IDbConnection = Nothing
        Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)

        ' iTimeout is the larger of 5 and mTaskTimeoutMinutes.
        Dim iTimeout As Integer = 5
        If mTaskTimeoutMinutes > 5 Then iTimeout = mTaskTimeoutMinutes
        Dim sTimeoutMinutesAgo As String = Now.AddMinutes(-iTimeout).ToString("yyyy-MM-dd HH:mm:ss")
        Try
            Select Case sConnectionType
                Case "MySql"
                    Dim sSql As String = "SELECT TaskID FROM Tasks WHERE TimeRunning < '" & sTimeoutMinutesAgo & "' AND IsRunning = '1' "
                    ' Passing "CheckForHungTasks" as the caller name limits SafeOpen to one
                    ' attempt; if it fails, nothing is unlocked this tick.
                    If SafeOpen(oCon, "CheckForHungTasks") Then
                        _cmd = oCon.CreateCommand
                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_cmd)
                        da.Fill(dt)
                        oCon.Close()
                    End If
                Case "SqlServer"
                    Dim sSql As String = "SELECT TaskID FROM Tasks WHERE TimeRunning < '" & sTimeoutMinutesAgo & "' AND IsRunning = '1' "
                    If SafeOpen(oCon, "CheckForHungTasks") Then
                        _cmd = oCon.CreateCommand
                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Dim da As New System.Data.SqlClient.SqlDataAdapter(_cmd)
                        da.Fill(dt)
                        oCon.Close()
                    End If
                Case "Oracle"
                    Dim sSql As String = "SELECT TaskID FROM Tasks WHERE TimeRunning < " & _
                            "TO_DATE('" & sTimeoutMinutesAgo & "','YYYY-MM-DD HH24:MI:SS') AND IsRunning = '1' "
                    If SafeOpen(oCon, "CheckForHungTasks") Then
                        _cmd = oCon.CreateCommand
                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Dim da As New System.Data.OracleClient.OracleDataAdapter(_cmd)
                        da.Fill(dt)
                        oCon.Close()
                    End If
                Case "Derby"
                    Dim sSql As String = "SELECT TaskID FROM Tasks WHERE TimeRunning < '" & _
                            sTimeoutMinutesAgo & "' AND IsRunning = '1' "
                    Dim factory As System.Data.Common.DbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                    oCon = factory.CreateConnection
                    oCon.ConnectionString = rdSchedulerUtil.GetDbConnString()
                    oCon.Open()
                    _cmd = oCon.CreateCommand
                    _cmd.CommandText = sSql
                    _cmd.CommandType = CommandType.Text

                    Dim oOleDbAdapter As New System.Data.OleDb.OleDbDataAdapter(_cmd)
                    oOleDbAdapter.Fill(dt)
                    oCon.Close()
                Case "VistaDb"
                    Dim sSql As String = "SELECT TaskID FROM Tasks WHERE TimeRunning < @Now AND IsRunning = @IsRunning "
                    oCon = New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                    oCon.Open()

                    Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oCon)
                    cmd.CommandText = sSql
                    ' The VistaDb cutoff is Now minus five minutes.
                    cmd.Parameters.AddWithValue("Now", Now.AddMinutes(-5))
                    cmd.Parameters.AddWithValue("IsRunning", "1")
                    Dim da As New VistaDB.Provider.VistaDBDataAdapter(cmd)
                    da.Fill(dt)
                    oCon.Close()
            End Select
            ' Rows with a NULL TaskID are skipped; each other one is released with
            ' WasSuccessfulLastRun = '0' and a recomputed next run.
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    If Not IsDBNull(dr("TaskID")) Then
                        Dim sTaskID As String = dr("TaskID")
                        subWriteEvent("Unlocking hung task: " & sTaskID, EventLogEntryType.Warning, iLoggingLevel)
                        UnlockTask(sTaskID)
                    End If
                Next
            End If
        Catch ex As Exception
            subWriteEvent("CheckForHungTasks " & ex.Message & " " & ex.StackTrace, EventLogEntryType.Warning, iLoggingLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Claims one task and starts its worker and watcher threads. The claim comes first:
    ''' UpdateIsRunning returns the number of rows it marked running. Zero means another dispatcher
    ''' or an earlier tick already holds the task, or, when sTimeNextRun is given, that its next run
    ''' moved after the scan. Only after the claim is the row read back and the ProcessXml parsed
    ''' and stamped with the keys both threads need. All failures end in the outer catch as a
    ''' warning and none reaches the caller.
    ''' </summary>
    Friend Sub RunTask(ByVal sTaskID As String, Optional ByVal sTimeNextRun As String = "")
        subWriteEvent("Entering RunTask TaskID=" & sTaskID, EventLogEntryType.SuccessAudit, iLoggingLevel)
        Try

            ' sTimeNextRun is the scan's text value from TimerFired, or empty when called from
            ' subRunNowFileCreated, which claims the task regardless of its scheduled time.
            Dim iIsRunningUpdated As Integer = UpdateIsRunning(sTaskID, sTimeNextRun)
            If iIsRunningUpdated = 0 Then
                'Arises when multiple processes are trying to lock this record
                subWriteEvent("Task contention detected on update on task " & sTaskID, EventLogEntryType.Information, iLoggingLevel)
                Return
            End If
            Dim sProcessXml As String = ""
            Dim sRunAs As String = ""
            Dim sIsRunning As String = ""
            Dim sThreadName As String = ""
            Dim sWatcherThreadName As String = ""
            Dim dt As New DataTable
            Dim sSql As String = "SELECT ProcessXml, RunAs, IsRunning FROM Tasks WHERE TaskID = " & sTaskID & _
                " AND IsDisabled='0'"
            ' Asks for exactly three columns; on MySql, SqlServer and Oracle, GetDataTable retries
            ' until they are ProcessXml, RunAs and IsRunning, in that order.
            GetDataTable(sSql, dt, 3)
            If dt.Rows.Count Then
                If Not IsDBNull(dt.Rows(0)(0)) Then
                    sProcessXml = dt.Rows(0)(0)
                End If
                If Not IsDBNull(dt.Rows(0)(1)) Then
                    sRunAs = dt.Rows(0)(1)
                End If
                If Not IsDBNull(dt.Rows(0)(2)) Then
                    sIsRunning = dt.Rows(0)(2)
                End If
                ' Only a row that reads back as running, i.e. the claim just made, is launched.
                If sIsRunning = 1 Then
                    Dim dom As New XmlDocument
                    Try
                        ' A parse failure is logged and rethrown to the outer catch. The row keeps
                        ' IsRunning = '1' with no watcher, so CheckForHungTasks releases it later.
                        dom.LoadXml(sProcessXml)
                    Catch ex As Exception
                        subWriteEvent("Task " & sTaskID & " has an invalid or missing ProcessXml value.", EventLogEntryType.Error, iLoggingLevel)
                        Throw
                    End Try
                    ' Keys have the form TaskID:GUID. WatchTaskInThread recovers the TaskID from
                    ' the text before the colon, and the GUID keeps keys unique when the same task
                    ' runs more than once.
                    sThreadName = sTaskID & ":" & System.Guid.NewGuid.ToString()
                    subWriteEvent("Launching TaskID:" & sTaskID & " key=" & sThreadName, EventLogEntryType.Information, iLoggingLevel)
                    ' Thread start takes a single object, so the task id and both keys travel as
                    ' attributes on the ProcessXml root; the same document goes to the worker and
                    ' the watcher.
                    dom.DocumentElement.SetAttribute("rdSchedulerTaskID", sTaskID)
                    dom.DocumentElement.SetAttribute("rdSchedulerThreadKey", sThreadName)

                    sWatcherThreadName = sTaskID & ":" & System.Guid.NewGuid.ToString()
                    dom.DocumentElement.SetAttribute("rdSchedulerWatcherThreadKey", sWatcherThreadName)

                    ' Length is used as a Boolean: an empty RunAs adds no attribute, and
                    ' RunTaskInThread then sends an empty rdRunAs.
                    If sRunAs.Length() Then
                        dom.DocumentElement.SetAttribute("rdRunAs", sRunAs)
                    End If

                    Dim th As New Threading.Thread(AddressOf RunTaskInThread)
                    th.Name = sThreadName
                    th.IsBackground = True
                    th.Start(dom)

                    ' This code is to change the race condition
                    If IsNothing(rdScheduler.htRunningTaskThreads) Then
                        subWriteEvent("Resetting null thread collection on Task " & sTaskID, EventLogEntryType.Warning, iLoggingLevel)
                        rdScheduler.htRunningTaskThreads = New Collection
                    End If
                    ' Up to six attempts (0 to 5). A failed Add replaces the whole collection with
                    ' an empty one, forgetting every registered worker, then waits 100 ms; the
                    ' sixth failure is rethrown to the outer catch.
                    Dim iRetries As Integer = 0
                    Do Until iRetries > 5
                        Try
                            SyncLock objSimpleHtLock
                                rdScheduler.htRunningTaskThreads.Add(th, sThreadName)
                                For Each thLoop As Threading.Thread In rdScheduler.htRunningTaskThreads
                                    If thLoop.IsAlive Then
                                    End If
                                Next
                            End SyncLock
                            Exit Do
                        Catch exH As Exception
                            subWriteEvent("Resetting invalid thread collection on adding thread for Task " & sTaskID & " " & exH.Message, EventLogEntryType.Warning, iLoggingLevel)
                            rdScheduler.htRunningTaskThreads = New Collection
                            If iRetries = 5 Then
                                Throw
                            End If
                            Threading.Thread.Sleep(100)
                        End Try
                        iRetries = iRetries + 1
                    Loop


                    Dim thWatcherTask As New Threading.Thread(AddressOf WatchTaskInThread)
                    thWatcherTask.Name = sWatcherThreadName
                    thWatcherTask.IsBackground = True
                    ' The watcher gets the same document, including the watcher key that
                    ' RunTaskInThread later uses to find and abort it.
                    thWatcherTask.Start(dom)

                    ' This code is to change the race condition
                    If IsNothing(htWatcherTaskThreads) Then
                        subWriteEvent("Resetting watcher thread collection on Task " & sTaskID, EventLogEntryType.Warning, iLoggingLevel)
                        htWatcherTaskThreads = New Collection
                    End If
                    ' Same six-attempt pattern as above, except that a failed Add leaves the
                    ' watcher collection as it is.
                    Dim iWatcherRetryCount As Integer = 0
                    Do Until iWatcherRetryCount > 5
                        Try
                            SyncLock objSimpleHtLock
                                htWatcherTaskThreads.Add(thWatcherTask, sWatcherThreadName)
                            End SyncLock
                            Exit Do
                        Catch ex As Exception
                            subWriteEvent("Retrying watcher thread add " & sTaskID & " err=" & ex.Message, EventLogEntryType.Warning, iLoggingLevel)
                            If iWatcherRetryCount = 5 Then
                                Throw
                            End If
                            Threading.Thread.Sleep(100)
                        End Try
                        iWatcherRetryCount = iWatcherRetryCount + 1
                    Loop

                    ' Both liveness checks only log; a worker that has already finished is
                    ' reported here as not started.
                    If Not th.IsAlive Then
                        subWriteEvent("Running Task did not start " & sThreadName, EventLogEntryType.Warning, iLoggingLevel)
                    End If
                    If Not thWatcherTask.IsAlive Then
                        subWriteEvent("Watcher Task did not start " & sWatcherThreadName, EventLogEntryType.Warning, iLoggingLevel)
                    End If

                Else
                    subWriteEvent("Task not updated to isRunning properly " & sTaskID, EventLogEntryType.Information, iLoggingLevel)
                End If
            Else
                subWriteEvent("The requested Task " & sTaskID & " does not exist in the TASKS table ", EventLogEntryType.Error, iLoggingLevel)
            End If
        Catch ex As Exception
            subWriteEvent("Possible error running task " & sTaskID & ex.Message & ex.StackTrace, EventLogEntryType.Warning, iLoggingLevel)
        End Try

    End Sub
    ''' <summary>
    ''' The claim is one conditional UPDATE. It sets IsRunning = '1' and TimeRunning five minutes
    ''' ahead only where IsRunning is NULL or '0' (VistaDb also accepts ''), and, when given, where
    ''' TimeNextRun still equals the scanned value. If two dispatchers send it for the same row,
    ''' only one changes a row. On the provider path it runs in a serializable transaction. An error
    ''' there rolls back and returns 0, which RunTask treats as contention, while a connection that
    ''' will not open throws.
    ''' </summary>
    Private Function UpdateIsRunning(ByVal sTaskId As String, _
        ByVal sTimeNextRun As String) As Integer
        'This function reports the number of updated rows. values smaller than 1 indicates 
        ' collision as the isRunning flag was already set when we came to update. Avoid
        'running things twice

        subWriteEvent("Entering UpdateIsRunning TaskID=" & sTaskId, EventLogEntryType.SuccessAudit, iLoggingLevel)
        Dim iUpdatedCount As Integer = 0

        Dim sSql As String
        ' Initial lease of five minutes from now. The watcher pushes it forward each minute, and
        ' CheckForHungTasks releases the row once it is older than the timeout.
        Dim dtMaxRunTime As Date = Now.AddMinutes(5)
        Dim oUtil As New rdSchedulerUtil
        Dim oCon As IDbConnection = Nothing
        Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)
        If sConnectionType = "VistaDb" Then
            sSql = "UPDATE Tasks SET IsRunning = @IsRunning, TimeRunning = @TimeRunning WHERE TaskID = @TaskID AND IsDisabled='0' AND (IsRunning = '' OR IsRunning = '0' OR IsRunning IS NULL)"

            Dim oVistaCon As New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
            oVistaCon.Open()
            Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oVistaCon)
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("TaskID", sTaskId)
            cmd.Parameters.AddWithValue("IsRunning", "1")
            cmd.Parameters.AddWithValue("TimeRunning", dtMaxRunTime)
            iUpdatedCount = cmd.ExecuteNonQuery()

            oVistaCon.Close()
        Else
            ' A scanned value adds an exact match on TimeNextRun, so a row rescheduled between the
            ' scan and this claim updates nothing and is not run.
            If Not String.IsNullOrEmpty(sTimeNextRun) Then
                If sConnectionType = "Oracle" Then
                    sTimeNextRun = " AND TimeNextRun = " & _
                        "TO_DATE('" & sTimeNextRun & "','YYYY-MM-DD HH24:MI:SS')"
                Else
                    sTimeNextRun = " AND TimeNextRun ='" & sTimeNextRun & "' "
                End If
            End If

            If sConnectionType = "Oracle" Then
                sSql = "UPDATE Tasks SET IsRunning = '1', TimeRunning = " & _
                    "TO_DATE('" & dtMaxRunTime.ToString("yyyy-MM-dd HH:mm:ss") & "','YYYY-MM-DD HH24:MI:SS') WHERE TaskID = " & _
                        sTaskId & " AND IsDisabled='0'AND (IsRunning IS NULL OR IsRunning = '0')" & sTimeNextRun
            Else
                sSql = "UPDATE Tasks SET IsRunning = '1', TimeRunning = '" & _
                    dtMaxRunTime.ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE TaskID = " & _
                        sTaskId & " AND IsDisabled='0' AND (IsRunning IS NULL OR IsRunning = '0')" & sTimeNextRun
            End If

            ' Derby gets a new, unopened OleDb connection here, which SafeOpen then opens.
            If sConnectionType = "Derby" Then
                Dim factory As System.Data.Common.DbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
                oCon = factory.CreateConnection
                oCon.ConnectionString = rdSchedulerUtil.GetDbConnString()

            End If
            If SafeOpen(oCon, "RunTaskInThread") Then

                _cmd = oCon.CreateCommand
                _cmd.CommandText = sSql
                _cmd.CommandType = CommandType.Text


                'serializing the transaction to get a lock on the table allows an implicit mutex
                Dim trans As IDbTransaction = _cmd.Connection.BeginTransaction(IsolationLevel.Serializable)
                Try
                    _cmd.Transaction = trans
                    iUpdatedCount = _cmd.ExecuteNonQuery()
                    trans.Commit()
                Catch ex As Exception
                    'This has been seen in a live environment where this code throws when another monitor has
                    'grabbed the database.
                    trans.Rollback()
                    iUpdatedCount = 0
                Finally
                    ' The connection is closed whether the update committed or rolled back.
                    oCon.Close()
                End Try
            Else
                ' RunTask's outer catch logs this; the task is not run and its row is unchanged.
                Throw New Exception("Unable open connection and mark task as running" & sTaskId)
            End If
        End If


        Return iUpdatedCount
    End Function

    ''' <summary>
    ''' Worker thread body for one claimed task. It builds the process URL from the stamped
    ''' ProcessXml, writes a start log file and issues a GET with the configured timeout. It then
    ''' records the response in the log, writes the outcome and next run time to the Tasks row,
    ''' removes its entry from the running set and aborts its watcher. The watcher step runs even
    ''' when an earlier step threw, as long as the watcher key was read.
    ''' </summary>
    Private Sub RunTaskInThread(ByVal xmlProcessObject)
        Dim sTaskId As String = ""
        Dim sThreadName As String = ""
        Dim sWatcherThreadName As String = ""
        ' Tracks how far the final removal got, for use in the catch below: NotTried before it,
        ' Trying inside the lock, False once the entry is gone.
        Dim htReturn As String = "NotTried"

        Try
            Dim oUtil As New rdSchedulerUtil
            Dim domProcess As XmlDocument = xmlProcessObject
            Dim eleRoot As XmlElement = domProcess.DocumentElement()
            sTaskId = eleRoot.GetAttribute("rdSchedulerTaskID")
            sThreadName = eleRoot.GetAttribute("rdSchedulerThreadKey")
            subWriteEvent("Entering RunTaskInThread task=" & sTaskId & " key=" & sThreadName, EventLogEntryType.Information, iLoggingLevel)

            Dim oVersion10Nodes As System.Xml.XmlNodeList
            Dim sTestUrl As String
            Dim bIsVersion10product As Boolean = False
            Dim sPasskey As String = ""
            Dim sApiUrl As String = eleRoot.GetAttribute("URL")
            ' Settings failures are ignored. A missing RemoteApi/@PassKey throws on .Value before
            ' the Version10Host loop, leaving sPasskey empty and the host treated as not
            ' Version10.
            Try
                Dim domSettings As XmlDocument = rdSchedulerUtil.GetSettingsXmlDocument()

                sPasskey = domSettings.SelectSingleNode("/Setting/RemoteApi/@PassKey").Value

                oVersion10Nodes = domSettings.SelectNodes("/Setting/Version10Host")

                For Each eleHost As System.Xml.XmlElement In oVersion10Nodes
                    sTestUrl = eleHost.GetAttribute("URL")
                    ' A host counts as Version10 only when its URL attribute equals the task's URL
                    ' exactly.
                    If sTestUrl = sApiUrl Then
                        bIsVersion10product = True
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
            Dim sKeyTimeZoneFragment As String = ""
            ' The base URL comes from the task's URL attribute; rdTaskID comes from the
            ' ProcessXml's own TaskID attribute, not from the stamped rdSchedulerTaskID.
            Dim sUrlTask As String = sApiUrl & "/rdProcess.aspx?rdCaller=rdScheduler"
            sUrlTask &= "&rdProcess=" & HttpUtility.UrlEncode(eleRoot.GetAttribute("ProcessFile"))
            sUrlTask &= "&rdTaskID=" & eleRoot.GetAttribute("TaskID")

            ' Version10 hosts get a key without a passkey. The other hosts get one of two key
            ' forms chosen by bUseTimeZoneKey, which is shared by all tasks of this dispatcher.
            Dim bSentTimeZone As Boolean = bUseTimeZoneKey
            If bIsVersion10product Then
                sUrlTask &= "&rdSchedulerKey=" & rdBD.sGetSchedulerKeyV10(1)
            Else
                If bSentTimeZone Then
                    ' The fragment is kept so the retry can Replace exactly this text in the URL.
                    sKeyTimeZoneFragment = "&rdSchedulerKey=" & _
                    rdBD.sGetSchedulerKey(1, sPasskey)
                    sUrlTask &= sKeyTimeZoneFragment
                Else
                    sKeyTimeZoneFragment = "&rdSchedulerKey=" & _
                     rdBD.sGetSchedulerKeyNoTimeZone(1, sPasskey)
                    sUrlTask &= sKeyTimeZoneFragment
                End If

            End If
            sUrlTask &= "&rdRunAs=" & eleRoot.GetAttribute("rdRunAs")
            Dim eleLinkParams As XmlElement = eleRoot.SelectSingleNode("LinkParams")
            If Not IsNothing(eleLinkParams) Then
                ' LinkParams attributes pass through with their names unencoded and their values
                ' URL-encoded; SessionParams below do the same with an rdSchSession- prefix on
                ' each name.
                For Each attParam As XmlAttribute In eleLinkParams.Attributes
                    sUrlTask &= "&" & attParam.Name & "=" & HttpUtility.UrlEncode(attParam.Value)
                Next
            End If
            Dim eleSessionParams As XmlElement = eleRoot.SelectSingleNode("SessionParams")
            If Not IsNothing(eleSessionParams) Then
                For Each attParam As XmlAttribute In eleSessionParams.Attributes
                    sUrlTask &= "&rdSchSession-" & attParam.Name & "=" & HttpUtility.UrlEncode(attParam.Value)
                Next
            End If

            Dim oCon As IDbConnection = Nothing
            ' Connection for the final status update; it is opened only at that point.
            Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)
            Dim dtTaskStart As Date = Now

            Dim domTaskXmlLog As New XmlDocument
            domTaskXmlLog.LoadXml("<ProcessTaskLog/>")
            ' The Date is converted to text by VB's implicit conversion in the current culture.
            domTaskXmlLog.DocumentElement.SetAttribute("StartTime", dtTaskStart)
            domTaskXmlLog.DocumentElement.SetAttribute("ProcessUrl", sUrlTask)
            Dim eleSource As XmlElement = domTaskXmlLog.CreateElement("Source")
            ' Copies the whole process element into the log, including the attributes stamped by
            ' RunTask.
            eleSource.InnerXml = eleRoot.OuterXml
            domTaskXmlLog.DocumentElement.AppendChild(eleSource)
            ' Each run gets a new file name, so runs of the same task never overwrite each other's
            ' log.
            Dim sLogFileName As String = sMakeLogFilename("rdSchedulerTask-" & sTaskId)
            subWriteEvent("RunTaskInThread " & sTaskId & " logfilename=" & _
                sLogFileName, EventLogEntryType.SuccessAudit, iLoggingLevel)
            ' Saved before the request so the file already exists when its name is sent in the
            ' URL; the ProcessUrl recorded in it therefore lacks the rdTaskLogFilename parameter.
            domTaskXmlLog.Save(sLogFileName)
            subWriteEvent("RunTaskInThread " & sTaskId & " logfilename=" & _
                sLogFileName & " saved", EventLogEntryType.SuccessAudit, iLoggingLevel)
            sUrlTask &= "&rdTaskLogFilename=" & _
                HttpUtility.UrlEncode(sLogFileName)

            sWatcherThreadName = domProcess.DocumentElement.GetAttribute("rdSchedulerWatcherThreadKey")

            '--------------------------------------------------------
            'Run the Url
            '--------------------------------------------------------
            Dim sCultureName As String = System.Globalization.CultureInfo.CurrentCulture.Name
            Dim oRes As System.Net.WebResponse = Nothing
            Dim sResponse As String = Nothing
            Dim wreq As HttpWebRequest = Nothing
            Dim oStreamReader As IO.StreamReader = Nothing

            Try
                wreq = HttpWebRequest.Create(sUrlTask)
                wreq.ReadWriteTimeout = 60000 * mTaskTimeoutMinutes
                ' Both timeouts are minutes × 60000 ms, so the default 20 gives 1,200,000 ms. The
                ' Integer arithmetic overflows for a setting above 35791 minutes.
                wreq.Timeout = 60000 * mTaskTimeoutMinutes
                ' The request sends the dispatcher's current culture name as Accept-Language.
                wreq.Headers.Add("Accept-Language:" & sCultureName)
                oRes = wreq.GetResponse()
                Dim oStream As Stream = oRes.GetResponseStream()
                oStreamReader = New IO.StreamReader(oStream, System.Text.Encoding.UTF8)
                sResponse = oStreamReader.ReadToEnd()

                ' check for a timezone issue only calling from rdProcess.aspx, not
                ' if we get a reponce back from an Apps server

                If Not bIsVersion10product AndAlso Not String.IsNullOrEmpty(sResponse) AndAlso sResponse.StartsWith("System.Exception: The rdSchedulerKey is invalid.") Then

                    'An error in time synchronization may cause this error. From now on, tasks use
                    ' the key form that this task did not send.

                    If bSentTimeZone Then
                        bUseTimeZoneKey = False
                    Else
                        bUseTimeZoneKey = True
                    End If
                    Dim sKeyTimeZoneFragment2 As String = ""
                    ' The replacement key is built in the form the shared flag now holds.
                    If bUseTimeZoneKey Then
                        sKeyTimeZoneFragment2 = "&rdSchedulerKey=" & _
                        rdBD.sGetSchedulerKey(1, sPasskey)
                    Else
                        sKeyTimeZoneFragment2 = "&rdSchedulerKey=" & _
                        rdBD.sGetSchedulerKeyNoTimeZone(1, sPasskey)
                    End If

                    subWriteEvent("RunTaskInThread " & sTaskId & " Scheduler Key validation retry", EventLogEntryType.Information, iLoggingLevel)

                    ' Swaps the rejected key fragment for the new one and repeats the request
                    ' once; if that response is rejected too, it becomes the task's failure text.
                    sUrlTask = sUrlTask.Replace(sKeyTimeZoneFragment, sKeyTimeZoneFragment2)
                    wreq = Nothing
                    wreq = HttpWebRequest.Create(sUrlTask)
                    wreq.ReadWriteTimeout = 60000 * mTaskTimeoutMinutes
                    wreq.Timeout = 60000 * mTaskTimeoutMinutes
                    wreq.Headers.Add("Accept-Language:" & sCultureName)
                    oRes = Nothing
                    ' The first reader and stream are closed before the second request is sent.
                    oStreamReader.Close()
                    oStream.Close()
                    oRes = wreq.GetResponse()
                    oStream = oRes.GetResponseStream()
                    oStreamReader = New IO.StreamReader(oStream, System.Text.Encoding.UTF8)
                    sResponse = oStreamReader.ReadToEnd()

                End If

            Catch ex As Exception
                ' If we have a 401 exception, try again using our own credentials. This is a
                ' work around for an apparent .net bug.
                If ex.Message.IndexOf("401") <> -1 Then

                    ' The 401 retry sends the process's default credentials; if it fails, its
                    ' message is prepended to any response already read and logged as an error.
                    Try
                        wreq = Nothing
                        wreq = HttpWebRequest.Create(sUrlTask)
                        wreq.Timeout = 60000 * mTaskTimeoutMinutes
                        wreq.Headers.Add("Accept-Language:" & sCultureName)
                        wreq.Credentials = CredentialCache.DefaultCredentials
                        oRes = wreq.GetResponse()
                        Dim oStream As Stream = oRes.GetResponseStream()
                        oStreamReader = New IO.StreamReader(oStream, System.Text.Encoding.UTF8)
                        sResponse = oStreamReader.ReadToEnd()
                    Catch e As Exception
                        If Not String.IsNullOrEmpty(e.Message) Then
                            sResponse = e.Message + sResponse
                        End If
                        subWriteEvent("Error getting a response from ProcessUrl  task=" & _
                        sTaskId & " " & sResponse, EventLogEntryType.Error, iLoggingLevel)
                    End Try
                Else
                    ' Other failures become the task's error text; an empty exception message gets
                    ' a hint about the web application URL.
                    If IsNothing(ex.Message) OrElse ex.Message.Trim().Length = 0 Then
                        sResponse = "Error getting a response from ProcessUrl request. The possible issue is wrong web application url. task=" & sTaskId
                        subWriteEvent(sResponse, EventLogEntryType.Error, iLoggingLevel)
                    Else
                        sResponse = "Error getting a response from ProcessUrl request. The error was: " & ex.Message & " task=" & sTaskId
                        ' A message containing 500 gets a pointer to the server's event log.
                        If ex.Message.Contains("500") Then
                            sResponse &= " Check the Garlanix server's Event Log for more details."
                        End If
                        subWriteEvent(sResponse, EventLogEntryType.Error, iLoggingLevel)
                    End If
                End If

                System.GC.Collect()
            Finally

                ' Runs on every path, so the most recent response and reader are closed even after
                ' a retry.
                If Not IsNothing(oRes) Then
                    oRes.Close()
                End If
                If Not IsNothing(oStreamReader) Then
                    oStreamReader.Close()
                End If
                wreq = Nothing

            End Try
            '----------------------------------------
            ' log results
            '----------------------------------------
            Dim bWasSuccessful As Boolean = False
            Dim sTaskErrors As String = ""
            Dim eleResults As XmlElement = domTaskXmlLog.CreateElement("TaskResults")
            ' Success means the response contains rdScheduler=OK anywhere; any other text,
            ' including an error built above, is stored as ErrorMsg and marks the run as failed.
            If sResponse.IndexOf("rdScheduler=OK") <> -1 Then
                eleResults.SetAttribute("Response", "OK")
                bWasSuccessful = True
            Else
                eleResults.SetAttribute("ErrorMsg", sResponse)
                sTaskErrors = sResponse
            End If
            eleResults.SetAttribute("Version", GetProductVersion)
            domTaskXmlLog.DocumentElement.AppendChild(eleResults)
            ' The log file is saved three times (at start, after the results and after Result and
            ' EndTime), so a failure midway leaves the latest stage on disk.
            domTaskXmlLog.Save(sLogFileName)

            If sTaskErrors.Length Then
                domTaskXmlLog.DocumentElement.SetAttribute("Result", "Failure")
                subWriteEvent("Task failed.   - TaskID: " & sTaskId & _
                    "  - Task Log File: " & sLogFileName & " Msg=" & sTaskErrors, EventLogEntryType.Error, iLoggingLevel)
            Else
                domTaskXmlLog.DocumentElement.SetAttribute("Result", "Success")
            End If
            domTaskXmlLog.DocumentElement.SetAttribute("EndTime", System.DateTime.Now.ToString())
            domTaskXmlLog.Save(sLogFileName)
            '-----------------------------------------
            ' update the database with the results
            '-----------------------------------------
            Dim dt As New DataTable
            Dim sWasSuccessful As String = "0"
            If bWasSuccessful Then sWasSuccessful = "1"
            Dim sNext As String = ""
            ' dtGetNextRunTime returns Date.MinValue for a Once schedule or a failed lookup.
            Dim dtNext As Date = dtGetNextRunTime(sTaskId)
            If Not IsNothing(dtNext) Then
                sNext = dtNext.ToString("yyyy-MM-dd HH:mm:ss")
            End If
            Dim sLogMessage As String = "RunTaskInThread " & sTaskId & " sNextRunTime =" & sNext
            subWriteEvent(sLogMessage, EventLogEntryType.Information, iLoggingLevel)
            Dim sTimeValue As String = Nothing
            ' Date.MinValue formats as 0001-01-01 00:00:00 and becomes TimeNextRun = NULL, so a
            ' Once task is not picked again after this run.
            If String.IsNullOrEmpty(sNext) OrElse sNext = "0001-01-01 00:00:00" Then

                sTimeValue = "TimeNextRun = NULL, "
            ElseIf sConnectionType = "Oracle" Then
                sTimeValue = "TimeNextRun = " & _
                                  "TO_DATE('" & sNext & "','YYYY-MM-DD HH24:MI:SS'), "
            Else
                sTimeValue = "TimeNextRun = '" & sNext & "', "
            End If
            Dim sSql As String = ""

            Select Case sConnectionType
                Case "MySql", "SqlServer", "Oracle"
                    If sConnectionType = "Oracle" Then
                        ' Single quotes in the log path are doubled so the SQL literal stays
                        ' intact; the same update clears IsRunning and TimeRunning, ending the
                        ' claim.
                        sSql = "UPDATE Tasks SET WasSuccessfulLastRun = '" & sWasSuccessful & "', " & _
                            "TimeLastRun = TO_DATE('" & dtTaskStart.ToString("yyyy-MM-dd HH:mm:ss") & _
                            "','YYYY-MM-DD HH24:MI:SS'), " & _
                            sTimeValue & _
                            "TaskResults = '" & sLogFileName.Replace("'", "''") & "', " & _
                            "IsRunning = '0', TimeRunning = NULL " & _
                            "WHERE TaskID = " & sTaskId
                    Else
                        sSql = "UPDATE Tasks SET WasSuccessfulLastRun = '" & sWasSuccessful & "', " & _
                            "TimeLastRun = '" & dtTaskStart.ToString("yyyy-MM-dd HH:mm:ss") & "', " & _
                            sTimeValue & _
                            "TaskResults = '" & sLogFileName.Replace("'", "''") & "', " & _
                            "TimeRunning = NULL, IsRunning = '0' " & _
                            "WHERE TaskID = " & sTaskId
                    End If
                    If SafeOpen(oCon, "RunTaskinThread") Then
                        _cmd = oCon.CreateCommand
                        ' Serializable, like the claim in UpdateIsRunning. A failed update is
                        ' rolled back and logged, which leaves the row marked running until
                        ' CheckForHungTasks releases it.
                        Dim trans As IDbTransaction = _cmd.Connection.BeginTransaction(IsolationLevel.Serializable)

                        _cmd.Transaction = trans

                        _cmd.CommandText = sSql
                        _cmd.CommandType = System.Data.CommandType.Text
                        Try
                            _cmd.ExecuteNonQuery()
                            trans.Commit()
                        Catch ex As Exception
                            subWriteEvent("RunTaskInThread unable to update after running " & sTaskId, EventLogEntryType.Error, iLoggingLevel)
                            trans.Rollback()
                        Finally
                            oCon.Close()
                        End Try
                    Else
                        subWriteEvent("RunTaskInThread unable open task on update after running " & sTaskId, EventLogEntryType.Error, iLoggingLevel)
                    End If

                ' Every other type goes through the VistaDB provider with parameters; the next-run
                ' parameter is Nothing in the same MinValue case.
                Case Else
                    sSql = "UPDATE Tasks SET WasSuccessfulLastRun = @WasSuccessful, " & _
                    "TimeLastRun = @TimeLastRun, " & _
                    "TimeNextRun = @TimeNextRun, " & _
                    "TaskResults = @LogFilename, " & _
                    "TimeRunning = @TimeRunning, " & _
                    "IsRunning = '0' " & _
                    "WHERE TaskID = @TaskID "


                    Dim oVistaCon As New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                    oVistaCon.Open()
                    Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oVistaCon)
                    cmd.CommandText = sSql
                    cmd.Parameters.AddWithValue("TaskID", sTaskId)
                    cmd.Parameters.AddWithValue("WasSuccessful", bWasSuccessful)
                    cmd.Parameters.AddWithValue("TimeLastRun", dtTaskStart)
                    cmd.Parameters.AddWithValue("TimeNextRun", IIf(String.IsNullOrEmpty(sNext) OrElse sNext = "0001-01-01 00:00:00", Nothing, sNext))
                    cmd.Parameters.AddWithValue("LogFilename", sLogFileName)
                    cmd.Parameters.AddWithValue("TimeRunning", Nothing)
                    cmd.Parameters.AddWithValue("IsRunning", "0")
                    cmd.ExecuteNonQuery()
                    oVistaCon.Close()
            End Select

            ' Removing the entry frees a slot in RunThisMinutesTasks' concurrency wait.
            SyncLock objSimpleHtLock
                htReturn = "Trying"
                If rdScheduler.htRunningTaskThreads.Contains(sThreadName) Then
                    rdScheduler.htRunningTaskThreads.Remove(sThreadName)
                    htReturn = "False"
                End If
            End SyncLock
        Catch ex As Exception
            ' Cleanup when something above threw. If removal had not started, it is tried now,
            ' with an empty collection as the fallback if that fails. If the throw came
            ' mid-removal, the collection is replaced outright, which also forgets other workers'
            ' entries.
            If htReturn = "NotTried" Then
                Try
                    SyncLock objSimpleHtLock
                        If rdScheduler.htRunningTaskThreads.Contains(sThreadName) Then
                            rdScheduler.htRunningTaskThreads.Remove(sThreadName)
                        End If
                    End SyncLock
                Catch htEx As Exception
                    rdScheduler.htRunningTaskThreads = New Collection
                End Try
            End If
            If htReturn = "Trying" Then
                rdScheduler.htRunningTaskThreads = New Collection
            End If

            ' Occasional IO errors when tasks try run on top of each other are ok
            subWriteEvent("RunTaskInThread task=" & sTaskId & " " & ex.Message & ex.StackTrace, EventLogEntryType.Error, iLoggingLevel)

        End Try

        '---------------------------------------
        'Terminate Wait watcher thread
        '---------------------------------------

        Dim bWatcherTaskTerminated As Boolean = False
        ' Without a watcher key no watcher is aborted here; WatchTaskInThread's own exit
        ' conditions are then the only way it ends.
        If sWatcherThreadName <> "" Then

            subWriteEvent("Watcher threads count:" & htWatcherTaskThreads.Count, EventLogEntryType.SuccessAudit, iLoggingLevel)
            ' Looks for the watcher whose thread name equals this task's watcher key, removes it
            ' from the collection and aborts it; unnamed entries are dropped along the way.
            For Each thWatcherLoop As Threading.Thread In htWatcherTaskThreads
                subWriteEvent("Watcher threads " & thWatcherLoop.Name, EventLogEntryType.SuccessAudit, iLoggingLevel)
                SyncLock objSimpleHtLock
                    Try
                        If IsNothing(thWatcherLoop) OrElse _
                            String.IsNullOrEmpty(thWatcherLoop.Name) Then
                            'Clean up any blank items
                            If htWatcherTaskThreads.Contains("") Then
                                htWatcherTaskThreads.Remove("")
                            End If
                            Continue For
                        End If
                        If thWatcherLoop.Name = sWatcherThreadName Then
                            If htWatcherTaskThreads.Contains(thWatcherLoop.Name) Then
                                htWatcherTaskThreads.Remove(thWatcherLoop.Name)
                            End If
                            Dim bThreadWasAlive As Boolean = thWatcherLoop.IsAlive()
                            Try
                                ' Abort raises ThreadAbortException in the watcher, which
                                ' WatchTaskInThread catches; any exception thrown by Abort here is
                                ' only logged.
                                thWatcherLoop.Abort()
                            Catch exAbort As Exception
                                Dim sThreadDeleteMsg As String = ""
                                If bThreadWasAlive Then
                                    sThreadDeleteMsg = "Task=" & sTaskId & " watcher task aborted normally " & _
                                        " threadkey=" & sWatcherThreadName
                                Else
                                    sThreadDeleteMsg = "Task=" & sTaskId & " watcher task aborted afterwards" & _
                                         " threadkey=" & sWatcherThreadName
                                End If
                                subWriteEvent(sThreadDeleteMsg, EventLogEntryType.SuccessAudit, iLoggingLevel)
                                ' intentionally ignore the exception, as it is normal
                                ' to see exceptions here.
                            End Try
                            bWatcherTaskTerminated = True
                            Exit For
                        End If
                    Catch exWatcher As Exception
                        Dim sMsg As String = "Watcher task deletion error " & " threadkey=" & sWatcherThreadName & exWatcher.StackTrace
                        subWriteEvent(sMsg, EventLogEntryType.SuccessAudit, iLoggingLevel)
                        ' An error while handling an entry also counts as handled, so the
                        ' not-found message below is not written as well.
                        bWatcherTaskTerminated = True
                    End Try
                End SyncLock
            Next
            If Not bWatcherTaskTerminated Then
                Dim sMsg As String = "Watcher task deletion failed. Thread not found threadkey=" & _
                    sWatcherThreadName
                subWriteEvent(sMsg, EventLogEntryType.SuccessAudit, iLoggingLevel)
            End If
        End If

        subWriteEvent("RunTaskInThread leaving TaskID:" & sTaskId, EventLogEntryType.Information, iLoggingLevel)
    End Sub

    ''' <summary>
    ''' Watcher for one worker. Each minute it finds the first registered worker whose name starts
    ''' with this task's id. A live one gets its TimeRunning lease renewed through KeepTaskAlive; a
    ''' dead one gets UnlockTask and ends the loop. It also stops when the running set is empty or
    ''' when RunTaskInThread aborts it. With a five-minute lease renewed every 60 seconds, a live
    ''' task's TimeRunning stays about four to five minutes ahead.
    ''' </summary>
    Private Sub WatchTaskInThread(ByVal xmlProcessObject)

        Dim domProcess As XmlDocument = xmlProcessObject
        Dim eleRoot As XmlElement = domProcess.DocumentElement()
        Dim sTaskId As String = eleRoot.GetAttribute("rdSchedulerTaskID")
        Dim sWatcherThreadName As String = domProcess.DocumentElement.GetAttribute("rdSchedulerWatcherThreadKey")
        subWriteEvent("Watching TaskID:" & sTaskId & " watcherkey=" & sWatcherThreadName, EventLogEntryType.SuccessAudit, iLoggingLevel)

        Dim bTaskWasTerminatedCleanly As Boolean = False

        Try
            Do Until bTaskWasTerminatedCleanly
                'The amount of time it takes to run a sql command should be returned on the 
                'Task, and communicated back. For when a task takes variable amounts of time
                'to run. Hundreds of times a day a timer of a minute or so should be used.

                Threading.Thread.Sleep(60000)
                ' An empty running set means no worker is left to watch.
                If rdScheduler.htRunningTaskThreads.Count() = 0 Then
                    subWriteEvent("WatcherTaskinThread threads deleted - exiting " & sTaskId, EventLogEntryType.SuccessAudit, iLoggingLevel)
                    Return
                End If

                If System.Threading.Thread.CurrentThread.ThreadState.ToString = "Aborted" Then
                    subWriteEvent("WatcherTaskinThread thread aborted - exiting " & sTaskId, EventLogEntryType.SuccessAudit, iLoggingLevel)
                    Return
                End If

                ' Matching is by task id, not by the exact worker key; if no entry matches, the
                ' loop sleeps again.
                For Each thTaskLoop As Threading.Thread In rdScheduler.htRunningTaskThreads
                    SyncLock objSimpleHtLock
                        If IsNothing(thTaskLoop) OrElse _
                            String.IsNullOrEmpty(thTaskLoop.Name) Then
                            Continue For
                        End If
                        ' Takes the text before the first colon of a TaskID:GUID key. A name
                        ' without a colon makes Substring throw, which ends the watcher through
                        ' the general catch and unlocks the task.
                        Dim sMyTaskID As String = thTaskLoop.Name.Substring(0, thTaskLoop.Name.IndexOf(":"))
                        If sMyTaskID = sTaskId Then
                            If thTaskLoop.IsAlive Then
                                subWriteEvent("Watcher TaskID keeping task alive " & thTaskLoop.Name, EventLogEntryType.SuccessAudit, iLoggingLevel)
                                KeepTaskAlive(sTaskId)
                            Else
                                subWriteEvent("Watched TaskID " & sTaskId & " has exited early" & thTaskLoop.Name, EventLogEntryType.Warning, iLoggingLevel)
                                UnlockTask(sTaskId)
                                ' Marks the task as already unlocked; the loop ends, and the catch
                                ' below skips its own unlock.
                                bTaskWasTerminatedCleanly = True
                            End If
                            Exit For
                        End If
                    End SyncLock
                Next
                subWriteEvent("Checking TaskID:" & sTaskId & " watcherkey=" & sWatcherThreadName & " state=" & System.Threading.Thread.CurrentThread.ThreadState.ToString(), EventLogEntryType.SuccessAudit, iLoggingLevel)
            Loop
        Catch ex As Threading.ThreadAbortException
            subWriteEvent("WatcherTaskinThread normal thread abort during sleep " & sTaskId, EventLogEntryType.SuccessAudit, iLoggingLevel)
            ' Normal operation no need to report an exception
        Catch exB As Exception
            ' A null reference is treated as a damaged running set: the collection is replaced
            ' with an empty one, which forgets every registered worker.
            If exB.Message.StartsWith("Object reference not set to an instance of an object") Then
                rdScheduler.htRunningTaskThreads = New Collection
                subWriteEvent("WatcherTaskinThread task= " & sTaskId & " resetting thread list " & exB.Message & exB.StackTrace, _
                     EventLogEntryType.Warning, iLoggingLevel)
            Else
                subWriteEvent("WatcherTaskinThread task= " & sTaskId & " " & exB.Message & exB.StackTrace, _
                      EventLogEntryType.Warning, iLoggingLevel)
            End If
            ' Any other unexpected end releases the task row so it is not left marked running.
            If Not bTaskWasTerminatedCleanly Then UnlockTask(sTaskId)

        End Try
    End Sub

    Private Sub UnlockTask(ByVal sTaskId As String)
        'returns tasks that are locked back to readiness
        'marks the task as NonSuccessfullLastRunTime
        ' updates it nextruntime
        'mainly used if the monitor is trying to release tasks. 

        Dim oUtil As New rdSchedulerUtil
        Dim oCon As IDbConnection = Nothing
        Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)
        ' Used only on the VistaDb path, which sets TimeRunning one minute ahead rather than NULL.
        Dim dtTimeRunning As Date = Now.AddMinutes(1)
        ' Computed before the Try; a failed lookup yields Date.MinValue, which becomes TimeNextRun
        ' = NULL on the provider path.
        Dim sNextRun As String = dtGetNextRunTime(sTaskId).ToString("yyyy-MM-dd HH:mm:ss")

        Try

            If sConnectionType = "MySql" OrElse sConnectionType = "SqlServer" OrElse _
                 sConnectionType = "Oracle" Then
                Dim sNextSqlWithField As String = Nothing
                If String.IsNullOrEmpty(sNextRun) OrElse sNextRun = "0001-01-01 00:00:00" Then
                    sNextSqlWithField = "TimeNextRun = NULL, "
                ElseIf sConnectionType = "Oracle" Then
                    sNextSqlWithField = "TimeNextRun = " & _
                       "TO_DATE('" & sNextRun & "','YYYY-MM-DD HH24:MI:SS'), "
                Else
                    sNextSqlWithField = "TimeNextRun = '" & sNextRun & "', "
                End If
                Dim sSql As String
                If sConnectionType = "Oracle" Then
                    sSql = "UPDATE Tasks SET WasSuccessfulLastRun = '0', " & sNextSqlWithField & _
                        "TimeRunning = NULL, IsRunning = '0' WHERE TaskID = " & sTaskId

                Else
                    sSql = "UPDATE Tasks SET WasSuccessfulLastRun = '0', " & sNextSqlWithField & _
                        "TimeRunning = NULL, IsRunning = '0' WHERE TaskID = " & sTaskId
                End If

                ' If SafeOpen gives up, the row stays locked and CheckForHungTasks finds it again
                ' on a later tick.
                If SafeOpen(oCon, "UnlockTask") Then

                    _cmd = oCon.CreateCommand
                    _cmd.CommandText = sSql
                    _cmd.CommandType = System.Data.CommandType.Text
                    _cmd.ExecuteNonQuery()
                    oCon.Close()
                End If

            Else
                ' in vista db
                Dim sSql As String = "UPDATE Tasks SET WasSuccessfulLastRun = @WasSuccessfulLastRun, TimeNextRun = @TimeNextRun, TimeRunning = @TimeRunning, IsRunning = @IsRunning WHERE TaskID = @TaskID "


                Dim oConVista As New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                oConVista.Open()
                Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oConVista)
                cmd.CommandText = sSql
                cmd.Parameters.AddWithValue("WasSuccessfulLastRun", "0")
                cmd.Parameters.AddWithValue("TimeNextRun", sNextRun)
                cmd.Parameters.AddWithValue("TimeRunning", dtTimeRunning)
                cmd.Parameters.AddWithValue("IsRunning", "0")
                cmd.Parameters.AddWithValue("TaskID", sTaskId)
                cmd.ExecuteNonQuery()
                oConVista.Close()
            End If
        Catch ex As Exception
            subWriteEvent("Unable to unlock task:" & sTaskId & ex.Message, EventLogEntryType.Warning, iLoggingLevel)
        End Try

    End Sub
    ''' <summary>
    ''' Pushes the task's TimeRunning to five minutes from now, renewing the lease that
    ''' CheckForHungTasks checks. Errors are logged as warnings, and the calling watcher keeps
    ''' running.
    ''' </summary>
    Private Sub KeepTaskAlive(ByVal sTaskId As String)
        subWriteEvent("Running KeepTaskAlive on task:" & sTaskId, EventLogEntryType.SuccessAudit, iLoggingLevel)
        Try
            Dim oUtil As New rdSchedulerUtil
            Dim oCon As IDbConnection = Nothing
            Dim sConnectionType As String = oUtil.CheckConnectionElement(oCon, _oDbProvider)
            Dim dtTimeRunning As Date = Now.AddMinutes(5)

            If sConnectionType = "MySql" OrElse sConnectionType = "SqlServer" OrElse _
                 sConnectionType = "Oracle" Then
                Dim sSql As String
                If sConnectionType = "Oracle" Then
                    sSql = "UPDATE Tasks SET TimeRunning = " & _
                       "TO_DATE('" & dtTimeRunning.ToString("yyyy-MM-dd HH:mm:ss") & "','YYYY-MM-DD HH24:MI:SS') " & _
                        "WHERE TaskID = " & sTaskId
                Else
                    sSql = "UPDATE Tasks SET TimeRunning = '" & dtTimeRunning.ToString("yyyy-MM-dd HH:mm:ss") & "' " & _
                        "WHERE TaskID = " & sTaskId
                End If
                ' An open failure skips this renewal; the next minute's call tries again.
                If SafeOpen(oCon, "KeepTaskAlive") Then
                    _cmd = oCon.CreateCommand
                    _cmd.CommandText = sSql
                    _cmd.CommandType = System.Data.CommandType.Text
                    _cmd.ExecuteNonQuery()
                    oCon.Close()
                End If
            Else
                Dim sSql1 As String = "UPDATE Tasks SET TimeRunning = @TimeRunning WHERE TaskID = @TaskID "


                Dim oConVista As New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                oConVista.Open()
                Dim cmd1 As New VistaDB.Provider.VistaDBCommand(sSql1, oConVista)
                cmd1.CommandText = sSql1
                cmd1.Parameters.AddWithValue("TaskID", sTaskId)
                cmd1.Parameters.AddWithValue("TimeRunning", dtTimeRunning)
                cmd1.ExecuteNonQuery()
                oConVista.Close()
            End If
        Catch ex As Exception
            ' Log a warning
            subWriteEvent("Unable to update TimeRunning on task:" & sTaskId & " " & ex.Message, EventLogEntryType.Warning, iLoggingLevel)
            ' Assume we will keep going
        End Try

        subWriteEvent("Leaving KeepTaskAlive on task:" & sTaskId, EventLogEntryType.SuccessAudit, iLoggingLevel)
    End Sub

    ''' <summary>
    ''' Reads the task's ScheduleXml and computes its next run with
    ''' rdSchedulerCalcRunTime.sCalculatetimeNextRun, converting the returned text to a Date; a Once
    ''' schedule yields Date.MinValue. A missing row, a NULL schedule or any parse error logs, sets
    ''' bOpenFailed and falls out of the function, returning the Date default, which is also
    ''' Date.MinValue. Callers treat that value as no next run.
    ''' </summary>
    Private Function dtGetNextRunTime(ByVal sTaskID As String) As Date
        Try

            Dim dt As New DataTable
            Dim sSql As String = "SELECT ScheduleXml, TimeNextRun FROM Tasks WHERE TaskID = " & sTaskID
            ' Two columns are requested, so GetDataTable validates them as ScheduleXml and
            ' TimeNextRun and sets bOpenFailed itself if they never validate.
            GetDataTable(sSql, dt, 2)
            If dt.Rows.Count Then

                Dim oSchedule As Object = dt.Rows(0)("ScheduleXml")
                Dim oTimeNextRun As Object = dt.Rows(0)("TimeNextRun")

                Dim sTimeNextRun As String = ""

                Dim sScheduleXml As String = ""
                If Not IsNothing(oTimeNextRun) AndAlso Not IsDBNull(oTimeNextRun) Then
                    sTimeNextRun = oTimeNextRun.ToString()
                End If

                If IsNothing(oSchedule) OrElse IsDBNull(oSchedule) Then
                    Throw New Exception("ScheduleXML is empty")
                Else
                    sScheduleXml = oSchedule.ToString()
                End If


                Dim domSched As New XmlDocument
                domSched.LoadXml(sScheduleXml)
                If domSched.DocumentElement.GetAttribute("Type") <> "Once" Then
                    sTimeNextRun = rdSchedulerCalcRunTime.sCalculatetimeNextRun(domSched, Date.MinValue)
                Else
                    sTimeNextRun = Date.MinValue
                End If

                ' CType parses the calculator's text as a Date; text it cannot parse throws and
                ' lands in the catch below.
                Return CType(sTimeNextRun, Date)

            Else
                subWriteEvent("dtGetNextRunTime unable to retrieve task " & sTaskID, EventLogEntryType.Error, iLoggingLevel)
                bOpenFailed = True
            End If
        Catch ex As Exception
            subWriteEvent("dtGetNextRunTime " & sTaskID & " " & ex.Message & ex.StackTrace, EventLogEntryType.Error, iLoggingLevel)
            bOpenFailed = True
        End Try
    End Function

    ''' <summary>
    ''' Fills dt with the result of sSql. On MySql, SqlServer and Oracle it retries until the result
    ''' has at least one row and exactly iColumnCount correctly named columns. Those paths hold
    ''' objSimpleDALock for up to six attempts, each with SafeOpen's own retries, so a database that
    ''' stays down can hold the lock for about 6 × 30 = 180 seconds. Derby and VistaDb run the query
    ''' once with no checks. An empty result is not an error; callers check Rows.Count.
    ''' </summary>
    Private Sub GetDataTable(ByRef sSql As String, ByRef dt As DataTable, ByRef iColumnCount As Integer)
        Dim oUtil As New rdSchedulerUtil
        Dim oSchedScanCon As IDbConnection = Nothing
        Dim sConnectionType As String = oUtil.CheckConnectionElement(oSchedScanCon, _oDbProvider)

        Dim bCheckColumnNames As Boolean = True

        Select Case sConnectionType
            Case "MySql"
                SyncLock objSimpleDALock

                    Dim iMaxRetries As Integer = 0
                    ' 0 To 5 is six attempts; Exit For leaves as soon as CheckColumnNames accepts
                    ' the result.
                    For iMaxRetries = 0 To 5


                        If SafeOpen(oSchedScanCon, "GetDataTable") Then
                            _cmd = oSchedScanCon.CreateCommand
                            _cmd.CommandText = sSql
                            _cmd.CommandType = System.Data.CommandType.Text

                            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(_cmd)

                            If Not IsNothing(da) Then
                                Try
                                    da.Fill(dt)
                                Catch ex As Exception
                                    subWriteEvent("Query returned bad data adapter  " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                End Try

                                ' A missing task row also lands here, so a lookup for a deleted
                                ' TaskID costs all six attempts and six warnings.
                                If dt.Rows.Count < 1 OrElse dt.Columns.Count <> iColumnCount Then

                                    subWriteEvent("Bad row or column count from from query " & sSql & " row count=" & dt.Rows.Count & " column count=" & dt.Columns.Count & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                    da.Dispose()
                                    oSchedScanCon.Close()

                                    Threading.Thread.Sleep(100)
                                Else
                                    If CheckColumnNames(dt, iColumnCount) Then
                                        da.Dispose()
                                        bCheckColumnNames = False
                                        Exit For
                                    Else
                                        da.Dispose()
                                        oSchedScanCon.Close()
                                    End If
                                    ' Go back up and retry
                                End If
                            Else

                                subWriteEvent("Connection is not available to run query " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                            End If
                        Else
                            subWriteEvent("Connection is not available to run query " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                            oSchedScanCon.Close()
                        End If
                    Next
                    oSchedScanCon.Close()
                End SyncLock


            Case "SqlServer"
                SyncLock objSimpleDALock

                    Dim iMaxRetries As Integer = 0
                    For iMaxRetries = 0 To 5


                        If SafeOpen(oSchedScanCon, "GetDataTable") Then
                            _cmd = oSchedScanCon.CreateCommand
                            _cmd.CommandText = sSql
                            _cmd.CommandType = System.Data.CommandType.Text

                            Dim da As New System.Data.SqlClient.SqlDataAdapter(_cmd)

                            If Not IsNothing(da) Then
                                Try
                                    da.Fill(dt)
                                Catch ex As Exception
                                    subWriteEvent("Query returned bad data adapter  " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                End Try
                                If dt.Rows.Count < 1 OrElse dt.Columns.Count <> iColumnCount Then

                                    subWriteEvent("Bad row or column count from from query " & sSql & " row count=" & dt.Rows.Count & " column count=" & dt.Columns.Count & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                    da.Dispose()
                                    oSchedScanCon.Close()
                                    ' On SqlServer, the rejected result's column names and rows
                                    ' are written to the log before the retry; errors while
                                    ' writing them out are ignored.
                                    Try
                                        Dim sColumns As String = ""
                                        If dt.Columns.Count > 0 Then
                                            For i As Integer = 0 To dt.Columns.Count - 1
                                                sColumns &= " name=" & dt.Columns(i).ColumnName
                                            Next
                                            subWriteEvent("columns  " & sColumns & vbNewLine & sSql, EventLogEntryType.Warning, iLoggingLevel)
                                        End If
                                        Dim sData As String = ""
                                        If dt.Rows.Count > 0 Then
                                            For iRowLoop As Integer = 0 To dt.Rows.Count - 1
                                                For iColLoop As Integer = 0 To dt.Columns.Count - 1

                                                    sData &= " data=" & dt.Rows(iRowLoop)(iColLoop).ToString()
                                                Next
                                                sData &= vbNewLine
                                            Next

                                            subWriteEvent("rows " & sData & vbNewLine & sSql, EventLogEntryType.Warning, iLoggingLevel)
                                        End If

                                    Catch ex As Exception

                                    End Try
                                    Threading.Thread.Sleep(100)
                                Else
                                    '  Process results
                                    If CheckColumnNames(dt, iColumnCount) Then
                                        bCheckColumnNames = False
                                        da.Dispose()
                                        Exit For
                                    Else
                                        da.Dispose()
                                        oSchedScanCon.Close()

                                    End If
                                    ' Go back up and retry
                                End If


                            Else

                                subWriteEvent("Query failed " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                oSchedScanCon.Close()
                            End If

                        Else
                            subWriteEvent("Connection is not available to run query " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)

                            oSchedScanCon.Close()
                        End If
                    Next
                    oSchedScanCon.Close()
                End SyncLock

            Case "Oracle"
                SyncLock objSimpleDALock

                    Dim iMaxRetries As Integer = 0
                    For iMaxRetries = 0 To 5


                        If SafeOpen(oSchedScanCon, "GetDataTable") Then
                            _cmd = oSchedScanCon.CreateCommand
                            _cmd.CommandText = sSql
                            _cmd.CommandType = System.Data.CommandType.Text

                            Dim da As New System.Data.OracleClient.OracleDataAdapter(_cmd)
                            da.Fill(dt)
                            If Not IsNothing(da) Then
                                Try
                                    da.Fill(dt)
                                Catch ex As Exception
                                    subWriteEvent("Query returned bad data adapter  " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                End Try
                                If dt.Rows.Count < 1 OrElse dt.Columns.Count <> iColumnCount Then

                                    subWriteEvent("Bad row or column count from from query " & sSql & " row count=" & dt.Rows.Count & " column count=" & dt.Columns.Count & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                    da.Dispose()
                                    oSchedScanCon.Close()
                                    Threading.Thread.Sleep(100)
                                Else
                                    '  Process results
                                    If CheckColumnNames(dt, iColumnCount) Then
                                        bCheckColumnNames = False
                                        da.Dispose()
                                        Exit For
                                    Else
                                        da.Dispose()
                                        oSchedScanCon.Close()

                                    End If
                                    ' Go back up and retry
                                End If

                            Else

                                subWriteEvent("Query failed " & sSql & " retrying", EventLogEntryType.Warning, iLoggingLevel)
                                oSchedScanCon.Close()
                            End If

                        Else
                            subWriteEvent("Connection is not available to run query " & sSql, EventLogEntryType.Warning, iLoggingLevel)

                        End If
                    Next
                    oSchedScanCon.Close()
                End SyncLock


            Case "Derby"
                ' Derby and VistaDb skip the name check, so the bOpenFailed test at the end never
                ' fires for them.
                bCheckColumnNames = False
                Dim oConLoop As New System.Data.OleDb.OleDbConnection(rdSchedulerUtil.GetDbConnString())
                oConLoop.Open()
                Dim cmdLoop As New System.Data.OleDb.OleDbCommand(sSql, oConLoop)
                cmdLoop.CommandText = sSql
                Dim daLoop As New System.Data.OleDb.OleDbDataAdapter(cmdLoop)
                If oConLoop.State = ConnectionState.Open Then
                    daLoop.Fill(dt)

                Else
                    subWriteEvent("Connection is not available to run query " & sSql, EventLogEntryType.Warning, iLoggingLevel)
                End If
                oConLoop.Close()
            Case "VistaDb"
                bCheckColumnNames = False
                Dim oVistaCon As New VistaDB.Provider.VistaDBConnection(rdSchedulerUtil.GetDbConnString())
                oVistaCon.Open()
                Dim cmd As New VistaDB.Provider.VistaDBCommand(sSql, oVistaCon)
                cmd.CommandText = sSql
                Dim da As New VistaDB.Provider.VistaDBDataAdapter(cmd)
                If oVistaCon.State = ConnectionState.Open Then
                    da.Fill(dt)

                Else
                    subWriteEvent("Connection is not available to run query " & sSql, EventLogEntryType.Warning, iLoggingLevel)
                End If
                oVistaCon.Close()
        End Select

        ' bCheckColumnNames stays True only when a validated path ran out of attempts; for the
        ' two-column next-run query, that tells the next tick to reset next-run times.
        If bCheckColumnNames And iColumnCount = 2 Then
            bOpenFailed = True
        End If
    End Sub

    ''' <summary>
    ''' Compares column names by position and without regard to case. Two columns must be
    ''' ScheduleXml and TimeNextRun; any other count is checked as ProcessXml, RunAs and IsRunning.
    ''' Callers reach it only after the column count matched, so the indexes exist.
    ''' </summary>
    Private Function CheckColumnNames(ByRef dt As DataTable, ByVal iColumnCount As Integer) As Boolean
        If iColumnCount = 2 Then
            'This is for get Task times, and next run times
            If dt.Columns(0).ColumnName.ToLower <> "schedulexml" OrElse dt.Columns(1).ColumnName.ToLower <> "timenextrun" Then
                subWriteEvent("Bad fields from dtGetNextRunTime query retrying", EventLogEntryType.Warning, iLoggingLevel)
                Return False
            End If

        Else
            ' This is for Scanning for and running tasks
            If dt.Columns(0).ColumnName.ToLower <> "processxml" OrElse dt.Columns(1).ColumnName.ToLower <> "runas" OrElse dt.Columns(2).ColumnName.ToLower <> "isrunning" Then
                subWriteEvent("Bad fields from RunTask query retrying", EventLogEntryType.Warning, iLoggingLevel)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' FileSystemEventArgs handler that runs a task on demand. An .xml file whose root TaskID
    ''' attribute is a whole number is passed to RunTask with no TimeNextRun, then deleted. The
    ''' extension test is case-sensitive, so a .XML file is ignored and left in place.
    ''' </summary>
    Public Sub subRunNowFileCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs)

        Try
            If Not e.FullPath.EndsWith(".xml") Then Exit Sub
            Dim sTaskId As String
            Dim domTask As New XmlDocument
            ' With no resolver, loading does not fetch any external DTD or entity the file refers
            ' to.
            domTask.XmlResolver = Nothing
            Try
                domTask.Load(e.FullPath)
            Catch ex As Exception
                ' A first load failure is treated as a file still being written: wait 5 seconds
                ' and load once more. A second failure goes to the catch, leaving the file
                ' undeleted.
                Threading.Thread.Sleep(5000)
                domTask.Load(e.FullPath)
            End Try
            sTaskId = domTask.DocumentElement.GetAttribute("TaskID")
            Dim lTaskId As Long
            ' Only an id that parses as a Long reaches RunTask, whose SQL text embeds it directly.
            If Long.TryParse(sTaskId, lTaskId) Then
                RunTask(sTaskId)
            Else
                subWriteEvent("Invalid TaskID in RunNow Task: " & e.FullPath, EventLogEntryType.Error, iLoggingLevel)
            End If

            ' Deleted after RunTask returns, which is once the threads are started rather than
            ' when the task finishes; files with an invalid id are deleted too.
            System.IO.File.Delete(e.FullPath)
        Catch ex As Exception
            subWriteEvent("Error processing RunNow Task: " & e.FullPath & vbNewLine & ex.Message & ex.StackTrace, EventLogEntryType.Error, iLoggingLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a unique path in the Log subfolder of the base folder, e.g.
    ''' rdSchedulerTask-42-&lt;guid&gt;.xml for task 42. A failure to create the folder is ignored
    ''' here and surfaces when the file is saved.
    ''' </summary>
    Private Function sMakeLogFilename(ByVal sTaskFilename As String) As String
        Dim sFilename As String = ""
        Dim sPath As String = rdSchedulerUtil.GetBaseFolder() & _
            System.IO.Path.DirectorySeparatorChar & "Log"
        Try
            ' Make sure subfolder exists
            System.IO.Directory.CreateDirectory(sPath)
        Catch ex As Exception
        End Try

        sFilename = sPath & System.IO.Path.DirectorySeparatorChar & _
        sTaskFilename & "-" & System.Guid.NewGuid.ToString & ".xml"

        Return sFilename

    End Function


    ''' <summary>
    ''' Writes to the Windows event log when EventType passes the threshold in iLoggingLevel. Error
    ''' writes only errors, Warning adds warnings, and Information adds information entries.
    ''' SuccessAudit writes every entry unprefixed and also echoes it to the console, while
    ''' FailureAudit writes nothing. Any exception, including a failed write, is swallowed, so
    ''' logging never breaks the caller.
    ''' </summary>
    Public Shared Sub subWriteEvent(ByVal sMsg As String, _
       Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, _
       Optional ByVal iLoggingLevel As EventLogEntryType = EventLogEntryType.Warning)
        If iLoggingLevel = EventLogEntryType.FailureAudit Then
            Return
        End If
        Try
            Dim bLog As Boolean = False
            ' Example: a SuccessAudit entry at the default Warning level matches no branch and is
            ' dropped; the same entry at SuccessAudit level is written.
            Select Case iLoggingLevel
                Case System.Diagnostics.EventLogEntryType.Error
                    If EventType = Diagnostics.EventLogEntryType.Error Then
                        bLog = True
                        sMsg = "Error: " & sMsg
                    End If
                Case System.Diagnostics.EventLogEntryType.Warning
                    If EventType = Diagnostics.EventLogEntryType.Warning OrElse EventType = Diagnostics.EventLogEntryType.Error Then
                        If EventType = Diagnostics.EventLogEntryType.Error Then
                            bLog = True
                            sMsg = "Error: " & sMsg
                        Else
                            bLog = True
                            sMsg = "Warning: " & sMsg
                        End If

                    End If
                Case System.Diagnostics.EventLogEntryType.Information
                    If EventType = Diagnostics.EventLogEntryType.Warning OrElse _
                        EventType = Diagnostics.EventLogEntryType.Error OrElse _
                        EventType = Diagnostics.EventLogEntryType.Information Then
                        If EventType = Diagnostics.EventLogEntryType.Error Then
                            bLog = True
                            sMsg = "Error: " & sMsg
                        ElseIf EventType = Diagnostics.EventLogEntryType.Warning Then
                            bLog = True
                            sMsg = "Warning: " & sMsg
                        Else
                            bLog = True

                        End If
                    End If
                Case System.Diagnostics.EventLogEntryType.SuccessAudit
                    bLog = True
            End Select


            If bLog Then
                Dim eventLogTmp As System.Diagnostics.EventLog
                Dim sLogName As String = System.Reflection.Assembly.GetExecutingAssembly.
                            GetName.Name()
                Try
                    ' The source is named after the executing assembly and created on first use;
                    ' when the existence check itself fails, the write below is attempted anyway.
                    If Not System.Diagnostics.EventLog.SourceExists(sLogName) Then
                        System.Diagnostics.EventLog.CreateEventSource(sLogName, "Garlanix Info")
                    End If
                Catch
                    ' Can't check for log existence, so assume it's already there.
                End Try
                eventLogTmp = New EventLog
                eventLogTmp.Source = sLogName


                ' Messages over 32761 characters are cut to their first 31500 before writing.
                If sMsg.Length > 32761 Then sMsg = sMsg.Substring(0, 31500)
                eventLogTmp.WriteEntry(sMsg, EventType)
            End If

            If iLoggingLevel = Diagnostics.EventLogEntryType.SuccessAudit Then
                'For debugging purposes, we want to be able to report any thrown exception
                Console.WriteLine(Now & ":  " & sMsg)
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Returns the version of the assembly that calls this method as four dotted numbers, or
    ''' Undefined if it cannot be read.
    ''' </summary>
    Public Shared Function GetProductVersion() As String
        Dim sBuildNumber As String = ""
        Try
            sBuildNumber = System.Reflection.Assembly.GetCallingAssembly().
                        GetName().Version.ToString()
        Catch e As Exception
            sBuildNumber = "Undefined"


        End Try

        Return sBuildNumber
    End Function

End Class
