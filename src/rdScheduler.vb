' Stores and reads scheduled tasks in a Tasks table, either through an IDbConnection for the
' MySql, SqlServer or Oracle types or through VistaDB for any other type string that
' rdSchedulerUtil.CheckConnectionElement returns. A caller sets PassKey and calls CreateTask to
' insert a bare row and receive a ScheduledTask carrying the new ID. The caller then fills that
' object and calls its Save to write the remaining columns. GetTask and QueryTasks read rows back;
' QueryTasks returns a Tasks XML string enriched with derived attributes such as IsRunning and
' ScheduleDescription. Settings read in the constructor set the logging threshold and a shared
' maximum field length that Save also uses, and a failed Save deletes its row only while
' TimeCreated still equals TimeModified and ProcessXml is null. RunTaskNow leaves the database
' alone and writes a request file into a RunNowTasks folder.
Imports rdHash
Imports System.Security.Cryptography
Imports System.Web
Imports VistaDB.Provider
Imports MySql.Data.Types

''' <summary>
''' Provides methods for task scheduling
''' </summary>
Public Class rdScheduler
    Inherits System.MarshalByRefObject


    ''' <summary>
    ''' Threshold passed with every event to rdTaskDispatcher.subWriteEvent; the constructor sets it
    ''' from the EventLogEntryType numbering (Error 1, Warning 2, Information 4, SuccessAudit 8), or
    ''' to 16 for NONE.
    ''' </summary>
    Public iLoggingLevel As Integer = 0

    ''' <summary>
    ''' Shared by every instance and by ScheduledTask.Save, so a MaxFieldLength setting read by any
    ''' constructor changes the limit for all later saves; 4000 applies until then.
    ''' </summary>
    Protected Shared _maxFieldLength As Integer = 4000

    ''' <summary>
    ''' Holds the command of the most recent database call on this instance; AddDbParameter attaches
    ''' parameters to it, so the command that executes must be the one those parameters were added
    ''' to.
    ''' </summary>
    Protected _cmd As IDbCommand = Nothing
    Protected _oDbProvider As New rdDataProvider
    ''' <summary>
    ''' When True, DeleteTask skips the PassKey check and deletes only a row that still looks
    ''' freshly created; Save sets it on a throwaway instance after an error.
    ''' </summary>
    Public bSaveFailure As Boolean = False

    ''' <summary>
    ''' Shared collection of task threads; bIsTaskRunning matches a thread to a task by the part of
    ''' Thread.Name before the first colon, so a name such as "42:..." belongs to TaskID 42.
    ''' </summary>
    Public Shared htRunningTaskThreads As Microsoft.VisualBasic.Collection = New Collection

    ''' <summary>
    ''' Reads the LoggingLevel and MaxFieldLength attributes of /Setting/WebRequest; a missing
    ''' attribute or an unrecognised level leaves the current value in place.
    ''' </summary>
    Public Sub New()
        Dim settingsXmlDoc As System.Xml.XmlDocument = rdSchedulerUtil.GetSettingsXmlDocument
        Dim settingsXmlAttrib As System.Xml.XmlAttribute
        settingsXmlAttrib = CType(settingsXmlDoc.SelectSingleNode("/Setting/WebRequest/@LoggingLevel"), System.Xml.XmlAttribute)
        If Not IsNothing(settingsXmlAttrib) Then
            ' Upper-casing makes the match case-insensitive, so "warning" and "Warning" both
            ' select EventLogEntryType.Warning.
            Dim sAttrib As String = settingsXmlAttrib.Value.ToUpper
            Select Case sAttrib
                Case "ERROR"
                    Me.iLoggingLevel = EventLogEntryType.Error
                Case "WARNING"
                    Me.iLoggingLevel = EventLogEntryType.Warning
                Case "INFO"
                    Me.iLoggingLevel = EventLogEntryType.Information
                Case "DEBUG"
                    Me.iLoggingLevel = EventLogEntryType.SuccessAudit
                Case "NONE"
                    Me.iLoggingLevel = 16
            End Select
        End If
        settingsXmlAttrib = CType(settingsXmlDoc.SelectSingleNode("/Setting/WebRequest/@MaxFieldLength"), System.Xml.XmlAttribute)
        If Not IsNothing(settingsXmlAttrib) Then
            Dim iMaxFieldLength As Integer = 0
            ' A non-numeric, zero or negative value leaves TryParse's result at 0 or below, and
            ' the check below then keeps the previous limit.
            Integer.TryParse(settingsXmlAttrib.Value, iMaxFieldLength)
            If iMaxFieldLength > 0 Then
                _maxFieldLength = iMaxFieldLength
            End If
        End If

        ' ScheduledTask.Save has no rdScheduler instance to read the level from, so it uses this
        ' shared copy; whichever instance was constructed last decides it.
        util.iLoggingLevel = Me.iLoggingLevel
    End Sub

    Private myPassKey As String = ""

    Private Sub subValidatePassKey()
        Dim sPassKey As String = ""

        Try
            Dim XmlDoc As System.Xml.XmlDocument = rdSchedulerUtil.GetSettingsXmlDocument
            sPassKey = XmlDoc.SelectSingleNode("/Setting/RemoteApi/@PassKey").Value
        Catch
        End Try

        If sPassKey <> PassKey Then
            Throw New Exception("Invalid PassKey.")
        End If
    End Sub

    Public Property PassKey() As String
        Get
            Return myPassKey
        End Get
        Set(ByVal Value As String)
            myPassKey = Value
        End Set
    End Property


    ''' <summary>
    ''' Data object for one Tasks row, marked Serializable and derived from MarshalByRefObject so it
    ''' can be handed across a remoting boundary. CreateTask and GetTask fill it, and Save writes it
    ''' back; it keeps its own command and provider, apart from the outer class.
    ''' </summary>
    <Serializable()> Public Class ScheduledTask
        Inherits System.MarshalByRefObject

        Protected _cmd As IDbCommand = Nothing
        Protected _oDbProvider As New rdDataProvider

        Dim mTaskID As String
        Dim mApplicationID As String
        Dim mTaskName As String
        Dim mCustomColumn1 As String
        Dim mCustomColumn2 As String
        Dim mRunAs As String
        Dim mIsDisabled As Boolean
        Dim mScheduleXml As String
        Dim mProcessXml As String
        Dim mTimeCreated As Date
        Dim mTimeModified As Date
        Dim mTimeLastRun As Date
        Dim mTimeNextRun As Date
        Public Property TaskID() As String
            Get
                Return mTaskID
            End Get
            Set(ByVal Value As String)
                mTaskID = Value
            End Set
        End Property
        Public Property ApplicationID() As String
            Get
                Return mApplicationID
            End Get
            Set(ByVal Value As String)
                mApplicationID = Value
            End Set
        End Property

        Public Property TaskName() As String
            Get
                Return mTaskName
            End Get
            Set(ByVal Value As String)
                mTaskName = Value
            End Set
        End Property

        Public Property CustomColumn1() As String
            Get
                Return mCustomColumn1
            End Get
            Set(ByVal Value As String)
                mCustomColumn1 = Value
            End Set
        End Property

        Public Property CustomColumn2() As String
            Get
                Return mCustomColumn2
            End Get
            Set(ByVal Value As String)
                mCustomColumn2 = Value
            End Set
        End Property

        Public Property RunAs() As String
            Get
                Return mRunAs
            End Get
            Set(ByVal Value As String)
                mRunAs = Value
            End Set
        End Property

        Public Property IsDisabled() As Boolean
            Get
                Return mIsDisabled
            End Get
            Set(ByVal Value As Boolean)
                mIsDisabled = Value
            End Set
        End Property

        Public Property ScheduleXml() As String
            Get
                Return mScheduleXml
            End Get
            Set(ByVal Value As String)
                mScheduleXml = Value
            End Set
        End Property

        Public Property ProcessXml() As String
            Get
                Return mProcessXml
            End Get
            Set(ByVal Value As String)
                mProcessXml = Value
            End Set
        End Property

        Public Property TimeCreated() As Date
            Get
                Return mTimeCreated
            End Get
            Set(ByVal Value As Date)
                mTimeCreated = Value
            End Set
        End Property

        Public Property TimeModified() As Date
            Get
                Return mTimeModified
            End Get
            Set(ByVal Value As Date)
                mTimeModified = Value
            End Set
        End Property

        Public Property TimeLastRun() As Date
            Get
                Return mTimeLastRun
            End Get
            Set(ByVal Value As Date)
                mTimeLastRun = Value
            End Set
        End Property

        Public Property TimeNextRun() As Date
            Get
                Return mTimeNextRun
            End Get
            Set(ByVal Value As Date)
                mTimeNextRun = Value
            End Set
        End Property


        Dim mNextRunPhrase As String = ""
        ''' <summary>
        ''' Computes the schedule phrase on first read and caches it; once non-empty, the cached
        ''' text is returned as is on later reads, whatever ScheduleXml holds then.
        ''' </summary>
        Public ReadOnly Property NextRunPhrase() As String
            Get
                Try
                    If mNextRunPhrase = String.Empty Then
                        mNextRunPhrase = rdSchedulerCalcRunTime.GetSchedulePhrase(Me.ScheduleXml)
                    End If
                Catch ex As Exception
                    Console.WriteLine("NextRunPhrase ERROR " & ex.Message)
                End Try
                Return mNextRunPhrase
            End Get
        End Property

        Dim sPrefix As String = "N'"
        ''' <summary>
        ''' Writes every editable column of the task identified by TaskID and recomputes TimeNextRun
        ''' from ScheduleXml. All length checks run before any SQL is built, so an over-long value
        ''' throws before the database is touched. On any error the row is deleted through a fresh
        ''' rdScheduler if it still matches the freshly created pattern, and then the original
        ''' exception is rethrown.
        ''' </summary>
        Public Sub Save()
            rdTaskDispatcher.subWriteEvent("Entering Save " & TaskName, EventLogEntryType.SuccessAudit, rdScheduler.util.iLoggingLevel)
            Dim sSql As String = ""


            Try

                Dim oUtil As New rdSchedulerUtil
                Dim _setConn As IDbConnection = Nothing
                ' CheckConnectionElement fills _setConn for the ADO types and returns the type
                ' string that picks the branch below; the same string decides parameter markers in
                ' AddDbParameter.
                Dim sSetType As String = oUtil.CheckConnectionElement(_setConn, Me._oDbProvider)

                ' Fixed limits of 20 characters for ApplicationID and 50 for RunAs and TaskName;
                ' the text columns use the configurable shared limit.
                rdScheduler.util.subValidateLength("ApplicationID", ApplicationID, 20, sSetType)
                rdScheduler.util.subValidateLength("CustomColumn1", CustomColumn1, rdScheduler._maxFieldLength, sSetType)
                rdScheduler.util.subValidateLength("CustomColumn2", CustomColumn2, rdScheduler._maxFieldLength, sSetType)
                rdScheduler.util.subValidateLength("RunAs", RunAs, 50, sSetType)
                rdScheduler.util.subValidateLength("TaskName", TaskName, 50, sSetType)

                ' Taken once so the stored TimeModified and the value copied back onto this object
                ' match exactly.
                Dim dtUpdate As Date = Now
                '01/17/07
                Dim oTimeNextRun As Date = rdSchedulerCalcRunTime.sCalculatetimeNextRun(ScheduleXml, Nothing)

                rdScheduler.util.subValidateLength("ScheduleXml", ScheduleXml, rdScheduler._maxFieldLength, sSetType)
                rdScheduler.util.subValidateLength("ProcessXml", ProcessXml, rdScheduler._maxFieldLength, sSetType)

                ' TaskID is concatenated into the WHERE clause on this path, so it must parse as
                ' an integer first; a value such as "12a" throws "Invalid TaskID." before any
                ' command is created.
                If sSetType <> "VistaDb" Then
                    Dim iTaskIDCheck As Integer
                    If Not Integer.TryParse(TaskID, iTaskIDCheck) Then
                        Throw New Exception("Invalid TaskID.")
                    End If
                    Me._cmd = _setConn.CreateCommand
                    Dim sIsRunningValue As String = ""
                    ' Disabling a task also clears its IsRunning column in the same update.
                    If IsDisabled Then sIsRunningValue = "IsRunning = '', "
                    Dim sIsDisabledValue As String = "0"
                    If IsDisabled Then sIsDisabledValue = "1"
                    Dim sTimeNextRun As String
                    Dim sTimeNextRunValue As String = oTimeNextRun.ToString("yyyy-MM-dd HH:mm:ss")
                    ' An unset Date formats as "0001-01-01 00:00:00", and that value is written as
                    ' SQL NULL rather than as a literal date.
                    If String.IsNullOrEmpty(sTimeNextRunValue) OrElse sTimeNextRunValue = "0001-01-01 00:00:00" Then
                        sTimeNextRun = "TimeNextRun = NULL "
                    ElseIf sSetType = "Oracle" Then
                        sTimeNextRun = "TimeNextRun = TO_DATE('" & sTimeNextRunValue & "','YYYY-MM-DD HH24:MI:SS') "
                    Else
                        sTimeNextRun = "TimeNextRun = '" & sTimeNextRunValue & "' "
                    End If
                    Dim sCustomColumn2Value As String = CustomColumn2
                    ' Outside SqlServer, CustomColumn2 is stored with one trailing space appended,
                    ' so "abc" is written as "abc ".
                    If sSetType <> "SqlServer" Then sCustomColumn2Value = CustomColumn2 & " "
                    ' Each helper call adds a parameter to _cmd and returns its marker, for
                    ' example ":pTaskName" for Oracle or "@pTaskName" otherwise, which is spliced
                    ' into the SQL text below.
                    Dim sApplicationIDParam As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pApplicationID", ApplicationID)
                    Dim sTaskNameParam As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pTaskName", TaskName)
                    Dim sCustomColumn1Param As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pCustomColumn1", CustomColumn1)
                    Dim sCustomColumn2Param As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pCustomColumn2", sCustomColumn2Value)
                    Dim sRunAsParam As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pRunAs", RunAs)
                    Dim sScheduleXmlParam As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pScheduleXml", ScheduleXml)
                    Dim sProcessXmlParam As String = rdScheduler.AddDbParameter(Me._cmd, sSetType, "pProcessXml", ProcessXml)
                    If sSetType = "Oracle" Then
                        sSql = "UPDATE Tasks SET " & sIsRunningValue & "ApplicationID = " & sApplicationIDParam & ", TaskName = " & sTaskNameParam & ", CustomColumn1 = " & sCustomColumn1Param & ", CustomColumn2 = " & sCustomColumn2Param & ", RunAs = " & sRunAsParam & ", IsDisabled = '" & sIsDisabledValue & "', ScheduleXml = " & sScheduleXmlParam & ", ProcessXml = " & sProcessXmlParam & ", TimeModified = TO_DATE('" & dtUpdate.ToString("yyyy-MM-dd HH:mm:ss") & "','YYYY-MM-DD HH24:MI:SS'), " & sTimeNextRun & "WHERE TaskID = " & TaskID
                    Else
                        sSql = "UPDATE Tasks SET " & sIsRunningValue & "ApplicationID = " & sApplicationIDParam & ", TaskName = " & sTaskNameParam & ", CustomColumn1 = " & sCustomColumn1Param & ", CustomColumn2 = " & sCustomColumn2Param & ", RunAs = " & sRunAsParam & ", IsDisabled = '" & sIsDisabledValue & "', ScheduleXml = " & sScheduleXmlParam & ", ProcessXml = " & sProcessXmlParam & ", TimeModified = '" & dtUpdate.ToString("yyyy-MM-dd HH:mm:ss") & "', " & sTimeNextRun & "WHERE TaskID = " & TaskID
                    End If
                End If
                ' Only these three types execute the SQL built above; any other type, VistaDb
                ' included, goes to the VistaDB branch, which builds its own query.
                If sSetType = "MySql" OrElse sSetType = "SqlServer" OrElse sSetType = "Oracle" Then
                    _setConn.Open()
                    Me._cmd.CommandType = CommandType.Text
                    Me._cmd.CommandText = sSql
                    Dim iUpdated As Integer
                    ' The row count is not checked here, so an UPDATE that matches no row returns
                    ' without error on this path.
                    iUpdated = Me._cmd.ExecuteNonQuery

                    _setConn.Close()
                    _setConn.Dispose()


                Else
                    ' The VistaDB branch binds every value, TaskID and dates included, as named
                    ' parameters instead of formatted text.
                    Dim sIsRunningValue As String = ""
                    If IsDisabled Then
                        sIsRunningValue = "IsRunning = @IsRunning, "
                    End If
                    Dim setConnection As New VistaDBConnection(rdSchedulerUtil.GetDbConnString)

                    ' build query
                    Dim setCommand As VistaDBCommand
                    setConnection.Open()
                    ' The command is created before the query text exists; CommandText is replaced
                    ' with the built UPDATE a few lines down.
                    setCommand = New VistaDBCommand(sSql, setConnection)
                    sSql = "UPDATE Tasks SET " & sIsRunningValue & "ApplicationID = @ApplicationID, TaskName = @TaskName, CustomColumn1 = @CustomColumn1, CustomColumn2 = @CustomColumn2, RunAs = @RunAs, IsDisabled = @IsDisabled, ScheduleXml = @ScheduleXml, ProcessXml = @ProcessXml, TimeModified = @TimeModified, TimeNextRun = @TimeNextRun WHERE TaskID = @TaskID "
                    setCommand.CommandText = sSql
                    If IsDisabled Then
                        setCommand.Parameters.AddWithValue("IsRunning", "")
                    End If
                    setCommand.Parameters.AddWithValue("TaskID", Me.TaskID)
                    setCommand.Parameters.AddWithValue("ApplicationID", Me.ApplicationID)
                    setCommand.Parameters.AddWithValue("TaskName", Me.TaskName)
                    setCommand.Parameters.AddWithValue("CustomColumn1", Me.CustomColumn1)
                    setCommand.Parameters.AddWithValue("CustomColumn2", Me.CustomColumn2)
                    setCommand.Parameters.AddWithValue("RunAs", Me.RunAs)
                    setCommand.Parameters.AddWithValue("IsDisabled", Me.IsDisabled)
                    setCommand.Parameters.AddWithValue("ScheduleXml", Me.ScheduleXml)
                    setCommand.Parameters.AddWithValue("ProcessXml", Me.ProcessXml)
                    setCommand.Parameters.AddWithValue("TimeModified", dtUpdate)
                    ' Here an unset next run time is passed as a Date value, not turned into NULL
                    ' as in the ADO branch.
                    setCommand.Parameters.AddWithValue("TimeNextRun", oTimeNextRun)

                    Dim iCount As Integer = setCommand.ExecuteNonQuery

                    ' Anything other than exactly one updated row counts as a missing task; the
                    ' connection is closed before throwing so it is not left open.
                    If iCount <> 1 Then
                        setConnection.Close()
                        Throw New Exception("TaskID not found.")
                    End If

                    setConnection.Close()

                End If

                ' The object's own times are updated only after the write succeeds; on failure
                ' they keep their old values.
                Me.TimeModified = dtUpdate
                Me.TimeNextRun = oTimeNextRun
            Catch ex As Exception
                rdTaskDispatcher.subWriteEvent("Save failed " & ex.Message & sSql & ex.StackTrace, EventLogEntryType.Error, rdScheduler.util.iLoggingLevel)
                ' A new rdScheduler is built only to run the delete; its bSaveFailure flag lets
                ' DeleteTask skip the PassKey and restrict the delete to a row whose TimeCreated
                ' equals TimeModified and whose ProcessXml is null.
                Dim oApi As New rdScheduler
                Try
                    oApi.bSaveFailure = True
                    oApi.DeleteTask(Me.TaskID)
                Catch
                End Try
                ' A bare Throw keeps the original stack trace for the caller, whatever happened in
                ' the cleanup delete.
                Throw
            End Try
            rdTaskDispatcher.subWriteEvent("Leaving Save " & TaskName, EventLogEntryType.SuccessAudit, rdScheduler.util.iLoggingLevel)

        End Sub
    End Class

    ''' <summary>
    ''' Create a new scheduled task
    ''' </summary>
    ''' <returns>New scheduled task
    ''' </returns>
    Public Function CreateTask(ByVal sApplicationID As String) As ScheduledTask

        ' Inserts a Tasks row holding only ApplicationID, TimeCreated and TimeModified, both times
        ' set to the same instant, and returns a ScheduledTask with the new ID and those times.
        ' That equality is what a failing Save later relies on to recognise the row as unsaved.
        ' The caller is expected to fill the object and call Save.
        rdTaskDispatcher.subWriteEvent("Entering CreateTask " & sApplicationID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)

        Me.subValidatePassKey()

        Dim oUtil As New rdSchedulerUtil
        Dim setconn As IDbConnection = Nothing
        Dim sSetType As String = oUtil.CheckConnectionElement(setconn, Me._oDbProvider)

        Dim oResult As New ScheduledTask
        Dim sNewTaskID As String = ""

        ' save result
        Try
            'Validate the lengths of the values...

            rdScheduler.util.subValidateLength("ApplicationID", sApplicationID, 20, sSetType)

            Dim dtUpdate As Date = Now

            ' The INSERT and the identity query run on one connection and inside one transaction,
            ' so the ID read back belongs to this session's insert.
            If sSetType = "Oracle" OrElse sSetType = "SqlServer" OrElse sSetType = "MySql" Then

                Dim sSql As String
                Me._cmd = setconn.CreateCommand
                Dim sApplicationIDParam As String = AddDbParameter(Me._cmd, sSetType, "pApplicationID", sApplicationID)
                If sSetType = "Oracle" Then

                    ' The application ID is bound as a parameter, while both timestamps are
                    ' formatted inline as yyyy-MM-dd HH:mm:ss text, wrapped in TO_DATE for Oracle.
                    sSql = "INSERT INTO Tasks (ApplicationID, TimeCreated, TimeModified) VALUES   ( " & sApplicationIDParam & ", TO_DATE('" & dtUpdate.ToString("yyyy-MM-dd HH:mm:ss") & "','YYYY-MM-DD HH24:MI:SS'),TO_DATE('" & dtUpdate.ToString("yyyy-MM-dd HH:mm:ss") & "','YYYY-MM-DD HH24:MI:SS'))"
                Else


                    sSql = "INSERT INTO Tasks   (ApplicationID, TimeCreated, TimeModified) VALUES   ( " & sApplicationIDParam & ", '" & dtUpdate.ToString("yyyy-MM-dd HH:mm:ss") & "' ,'" & dtUpdate.ToString("yyyy-MM-dd HH:mm:ss") & "')"


                End If
                setconn.Open()
                Dim trans As IDbTransaction = setconn.BeginTransaction
                Me._cmd.CommandText = sSql
                Me._cmd.Transaction = trans
                Me._cmd.CommandType = CommandType.Text
                ' Each type fetches the generated key its own way: LAST_INSERT_ID for MySql, the
                ' TASKS_SEQ sequence's currval for Oracle, @@Identity for SqlServer.
                Select Case sSetType
                    Case "MySql"
                        Me._cmd.ExecuteNonQuery()
                        Me._cmd.CommandText = "SELECT LAST_INSERT_ID() as Last_Value"
                    Case "Oracle"
                        Me._cmd.ExecuteNonQuery()
                        Me._cmd.CommandText = "SELECT TASKS_SEQ.currval FROM dual"
                    Case "SqlServer"
                        Me._cmd.ExecuteNonQuery()
                        Me._cmd.CommandText = "Select @@Identity"

                End Select

                ' The identity query has no markers, so the ApplicationID parameter left from the
                ' INSERT is removed before it runs.
                Me._cmd.Parameters.Clear()
                Dim oTempId As Object = Me._cmd.ExecuteScalar

                ' A null scalar leaves sNewTaskID unset, and the task is returned without an ID
                ' read from the database.
                If Not IsNothing(oTempId) Then
                    sNewTaskID = oTempId.ToString
                End If
                trans.Commit()

                setconn.Close()
                setconn.Dispose()
            Else

                ' VistaDB runs the insert and LASTIDENTITY in one batch, so ExecuteScalar returns
                ' the new TaskID directly.
                Dim sSql As String = "INSERT INTO Tasks   (ApplicationID, TimeCreated, TimeModified) VALUES   (@ApplicationID, @TimeCreated, @TimeModified); SELECT LASTIDENTITY(TaskID,Tasks) as NewTaskID "
                Dim setConnection As New VistaDBConnection(rdSchedulerUtil.GetDbConnString)
                ' build query

                Dim setCommand As VistaDBCommand

                setConnection.Open()
                setCommand = New VistaDBCommand(sSql, setConnection)
                setCommand.CommandText = sSql
                setCommand.Parameters.AddWithValue("ApplicationID", sApplicationID)
                setCommand.Parameters.AddWithValue("TimeCreated", dtUpdate)
                setCommand.Parameters.AddWithValue("TimeModified", dtUpdate)
                sNewTaskID = CStr(setCommand.ExecuteScalar)
                setConnection.Close()

            End If

            oResult.TaskID = sNewTaskID
            oResult.TimeCreated = dtUpdate
            oResult.TimeModified = dtUpdate

        Catch ex As Exception
            rdTaskDispatcher.subWriteEvent("CreateTask " & ex.Message & " " & ex.StackTrace, EventLogEntryType.Error, Me.iLoggingLevel)
            ' Closing the connection also rolls back an insert that was not committed.
            If Not IsNothing(setconn) Then setconn.Close()
            Throw
        End Try

        rdTaskDispatcher.subWriteEvent("Leaving CreateTask new TaskID=" & sNewTaskID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)

        Return oResult
    End Function


    ''' <summary>
    ''' Deletes one task by ID. A value that fails Integer.TryParse is only logged, not thrown, and
    ''' the flag is reset. Surrounding spaces are accepted, so "  42" deletes TaskID 42. After
    ''' parsing, the ID is concatenated as an integer, not as the raw string.
    ''' </summary>
    Public Sub DeleteTask(ByVal sTaskID As String)

        rdTaskDispatcher.subWriteEvent("Entering DeleteTask " & sTaskID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)
        ' save result
        Try
            Dim iID As Integer
            If Integer.TryParse(sTaskID, iID) Then
                If Me.bSaveFailure = False Then
                    Me.subValidatePassKey()
                End If
                Dim setconn As IDbConnection = Nothing


                ' don't delete unless saved
                Dim oUtil As New rdSchedulerUtil

                Dim sSetType As String = oUtil.CheckConnectionElement(setconn, Me._oDbProvider)
                Dim sSql As String
                sSql = "DELETE FROM Tasks WHERE TaskID = " & iID
                ' In save-failure mode the extra conditions keep the delete from removing a task
                ' that an earlier Save had already written.
                If Me.bSaveFailure = True Then

                    sSql = sSql & " AND TimeCreated = TimeModified AND ProcessXml IS NULL"
                Else
                    Me.bSaveFailure = False
                End If

                If sSetType = "Oracle" OrElse sSetType = "MySql" OrElse sSetType = "SqlServer" Then
                    setconn.Open()
                    Me._cmd = setconn.CreateCommand
                    Me._cmd.CommandText = sSql
                    Me._cmd.CommandType = CommandType.Text
                    Dim iDeleted As Integer
                    iDeleted = Me._cmd.ExecuteNonQuery

                    setconn.Close()
                Else
                    Dim setConnection As New VistaDBConnection(rdSchedulerUtil.GetDbConnString)
                    ' build query

                    Dim setCommand As VistaDBCommand
                    setConnection.Open()
                    setCommand = New VistaDBCommand(sSql, setConnection)
                    setCommand.CommandText = sSql
                    Dim iDeleted As Integer
                    iDeleted = setCommand.ExecuteNonQuery
                    setConnection.Close()
                End If

            Else
                Me.bSaveFailure = False
                rdTaskDispatcher.subWriteEvent(String.Format("Invalid TaskID - '{0}'", sTaskID), EventLogEntryType.Error, Me.iLoggingLevel)
            End If

        Catch ex As Exception
            rdTaskDispatcher.subWriteEvent("Delete " & ex.StackTrace, EventLogEntryType.Error, Me.iLoggingLevel)
            Throw
        End Try
        rdTaskDispatcher.subWriteEvent("Leaving DeleteTask " & sTaskID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)

    End Sub

    ''' <summary>
    ''' Loads one task by ID. The ID must parse as an integer and be non-zero; it is then normalised
    ''' through Val, so " 007" becomes "7" before it is placed in the SQL.
    ''' </summary>
    Public Function GetTask(ByVal sTaskID As String) As ScheduledTask

        rdTaskDispatcher.subWriteEvent("Entering GetTask " & sTaskID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)
        Me.subValidatePassKey()

        Dim iIDCheck As Integer
        If String.IsNullOrEmpty(sTaskID) OrElse Integer.TryParse(sTaskID, iIDCheck) = False Then
            Throw New Exception("Invalid TaskID.")
        Else
            sTaskID = Val(sTaskID.Replace(" ", ""))
            ' Compared numerically, so "0" and "-0" are both rejected.
            If sTaskID = 0 Then
                Throw New Exception("Invalid TaskID.")
            End If
        End If

        Dim oResult As New ScheduledTask

        Dim sSql As String
        sSql = "SELECT TaskID,ApplicationID,TaskName,CustomColumn1,CustomColumn2,RunAs,IsDisabled,ScheduleXml,ProcessXml,TimeCreated,TimeModified,TimeLastRun,TimeNextRun FROM Tasks WHERE TaskID = " & _
        sTaskID

        Dim oUtil As New rdSchedulerUtil
        Dim setconn As IDbConnection = Nothing
        Dim sSetType As String = oUtil.CheckConnectionElement(setconn, Me._oDbProvider)

        Try
            '09/02/09
            If sSetType = "MySql" OrElse sSetType = "SqlServer" OrElse sSetType = "Oracle" Then

                setconn.Open()
                Me._cmd = setconn.CreateCommand
                Me._cmd.CommandText = sSql
                Me._cmd.CommandType = CommandType.Text
                ' The return value of Read is not checked; if no row matches, the first column
                ' access throws, and the catch below logs and rethrows it.
                Dim dr As IDataReader = Me._cmd.ExecuteReader(CommandBehavior.SingleRow)
                dr.Read()
                ' TaskID must come back as a 32-bit integer; the other columns pass through the
                ' FixNull helpers, so NULLs become empty strings, False or an unset Date.
                oResult.TaskID = dr.GetInt32(0)
                oResult.ApplicationID = FixNullObjectToString(dr.GetValue(1))
                oResult.TaskName = FixNullObjectToString(dr.GetValue(2))
                oResult.CustomColumn1 = FixNullObjectToString(dr.GetValue(3))
                oResult.CustomColumn2 = FixNullObjectToString(dr.GetValue(4))
                oResult.RunAs = FixNullObjectToString(dr.GetValue(5))
                oResult.IsDisabled = FixNullObjectToBoolean(dr.GetValue(6))
                oResult.ScheduleXml = FixNullObjectToString(dr.GetValue(7))
                oResult.ProcessXml = FixNullObjectToString(dr.GetValue(8))
                oResult.TimeCreated = FixNullObjectToDateTime(dr.GetValue(9))
                oResult.TimeModified = FixNullObjectToDateTime(dr.GetValue(10))
                oResult.TimeLastRun = FixNullObjectToDateTime(dr.GetValue(11))
                oResult.TimeNextRun = FixNullObjectToDateTime(dr.GetValue(12))
                dr.Close()
                setconn.Close()


            Else


                Dim setConnection As New VistaDBConnection(rdSchedulerUtil.GetDbConnString)
                ' build query

                Dim setCommand As VistaDBCommand
                setConnection.Open()
                setCommand = New VistaDBCommand(sSql, setConnection)
                setCommand.CommandText = sSql
                Dim dap As VistaDBDataAdapter = New VistaDBDataAdapter(setCommand)
                Dim dt As New DataTable

                dap.Fill(dt)

                ' VistaDB reports a missing row with its own "TaskID not found." error.
                If dt.Rows.Count = 0 Then
                    Throw New Exception("TaskID not found.")
                Else
                    oResult.TaskID = dt.Rows(0).Item("TaskID")
                    oResult.ApplicationID = dt.Rows(0).Item("ApplicationID").ToString
                    oResult.TaskName = dt.Rows(0).Item("TaskName").ToString
                    oResult.CustomColumn1 = dt.Rows(0).Item("CustomColumn1").ToString
                    oResult.CustomColumn2 = dt.Rows(0).Item("CustomColumn2").ToString
                    oResult.RunAs = dt.Rows(0).Item("RunAs").ToString
                    '01/15/07
                    oResult.IsDisabled = IIf(IsDBNull(dt.Rows(0).Item("IsDisabled")), False, dt.Rows(0).Item("IsDisabled"))
                    oResult.ScheduleXml = dt.Rows(0).Item("ScheduleXml").ToString
                    oResult.ProcessXml = dt.Rows(0).Item("ProcessXml").ToString
                    oResult.TimeCreated = IIf(IsDBNull(dt.Rows(0).Item("TimeCreated")), Nothing, dt.Rows(0).Item("TimeCreated"))
                    oResult.TimeModified = IIf(IsDBNull(dt.Rows(0).Item("TimeModified")), Nothing, dt.Rows(0).Item("TimeModified"))
                    oResult.TimeLastRun = IIf(IsDBNull(dt.Rows(0).Item("TimeLastRun")), Nothing, dt.Rows(0).Item("TimeLastRun"))
                    oResult.TimeNextRun = IIf(IsDBNull(dt.Rows(0).Item("TimeNextRun")), Nothing, dt.Rows(0).Item("TimeNextRun"))
                End If

                setConnection.Close()

            End If

        Catch ex As Exception
            rdTaskDispatcher.subWriteEvent("GetTask " & ex.Message & " " & ex.StackTrace, EventLogEntryType.Error, Me.iLoggingLevel)
            Throw
        End Try
        rdTaskDispatcher.subWriteEvent("Leaving GetTask " & sTaskID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)

        Return oResult

    End Function

    ''' <summary>
    ''' Returns the value's text, or an empty string for Nothing or DBNull.
    ''' </summary>
    Private Function FixNullObjectToString(ByVal oStr As Object) As String
        Dim sResult As String = ""
        If Not IsNothing(oStr) AndAlso Not IsDBNull(oStr) Then
            sResult = oStr.ToString

        End If
        Return sResult

    End Function

    ''' <summary>
    ''' Only "1" or "T" (any case, since the text is upper-cased) give True; Nothing, DBNull and any
    ''' other text, "TRUE" included, give False.
    ''' </summary>
    Private Function FixNullObjectToBoolean(ByVal oBool As Object) As Boolean
        Dim bRes As Boolean = False
        If Not IsNothing(oBool) AndAlso Not IsDBNull(oBool) Then
            Select Case oBool.ToString.ToUpper
                Case "1", "T"
                    bRes = True
                Case Else
                    bRes = False
            End Select
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' Nothing and DBNull yield an unset Date. A MySql.Data MySqlDateTime, detected by its type
    ''' name, is converted through GetDateTime; any other value is converted to Date by late
    ''' binding.
    ''' </summary>
    Private Function FixNullObjectToDateTime(ByVal oDateTime As Object) As Date
        Dim oResult As New Date
        If Not IsNothing(oDateTime) AndAlso Not IsDBNull(oDateTime) Then
            Dim oDt As MySqlDateTime
            If oDateTime.GetType.Name = "MySqlDateTime" Then

                oDt = CType(oDateTime, MySqlDateTime)
                oResult = oDt.GetDateTime
            Else
                oResult = oDateTime
            End If

        End If

        Return oResult
    End Function

    Private Function FixNullString(ByVal str As String) As String
        Dim sResult As String = ""
        If Not String.IsNullOrEmpty(str) Then
            sResult = str
        End If
        Return sResult
    End Function
    Private Function FixNullBoolean(ByVal str As String) As Boolean
        Dim bRes As Boolean = False
        If Not String.IsNullOrEmpty(str) Then
            Select Case str
                Case "1", "T"
                    bRes = True
                Case Else
                    bRes = False
            End Select
        End If
        Return bRes
    End Function

    Private Shared Function AddDbParameter(ByVal cmd As IDbCommand, ByVal sSetType As String, ByVal sName As String, ByVal sValue As String) As String
        Dim oParam As IDbDataParameter = cmd.CreateParameter()
        Dim sMarker As String = If(sSetType = "Oracle", ":", "@") & sName
        oParam.ParameterName = If(sSetType = "Oracle", sName, sMarker)
        oParam.Value = If(sValue, "")
        cmd.Parameters.Add(oParam)
        Return sMarker
    End Function

    ''' <summary>
    ''' Queues an immediate run and returns; each request gets its own file, named RunNow_ plus a
    ''' new GUID, so simultaneous requests never overwrite each other.
    ''' </summary>
    Public Sub RunTaskNow(ByVal sTaskID As String)
        'Add an XML file to the "RunNowTasks" folder so the task will run now.

        rdTaskDispatcher.subWriteEvent("Running task now " & sTaskID, EventLogEntryType.SuccessAudit, Me.iLoggingLevel)

        Me.subValidatePassKey()

        Dim sPath As String = rdSchedulerUtil.GetBaseFolder & _
                System.IO.Path.DirectorySeparatorChar & "RunNowTasks"

        Dim XmlDoc As New System.Xml.XmlDocument
        ' The TaskID is placed into the attribute text as given; LoadXml throws if it breaks the
        ' markup, before any file is written.
        XmlDoc.LoadXml("<RunRow TaskID=""" & sTaskID & """ />")
        Dim sFilename As String = rdSchedulerUtil.GetBaseFolder & _
            System.IO.Path.DirectorySeparatorChar & "RunNowTasks" & _
            System.IO.Path.DirectorySeparatorChar & _
            "RunNow_" & System.Guid.NewGuid.ToString & ".xml"
        ' XmlDocument.Save throws if the RunNowTasks folder does not exist under the base folder.
        XmlDoc.Save(sFilename)
    End Sub


    ''' <summary>
    ''' Returns "&lt;Tasks&gt;" with one Task element per matching row. The optional sQueryXml root
    ''' element may carry TaskID, ApplicationID, TaskName, CustomColumn1, CustomColumn2 and RunAs
    ''' filters, combined with AND, plus IncludeTaskResultErrorMessage. An empty argument becomes
    ''' "&lt;Query /&gt;" and returns every task. Each element's attributes are the row's columns,
    ''' then ProcessQueryTask adds derived values.
    ''' </summary>
    Public Function QueryTasks(Optional ByVal sQueryXml As String = "") As String
        rdTaskDispatcher.subWriteEvent("Entering Querytasks ", EventLogEntryType.SuccessAudit, Me.iLoggingLevel)
        ' save result
        Me.subValidatePassKey()

        Dim docResult As New System.Xml.XmlDocument
        docResult.LoadXml("<Tasks />")

        Try
            Dim setconn As IDbConnection = Nothing
            Dim elTask As System.Xml.XmlElement

            If sQueryXml.Length = 0 Then
                sQueryXml = "<Query />"
            End If

            Dim docQuery As New System.Xml.XmlDocument
            ' With no resolver, external references in the query XML are not fetched while
            ' parsing.
            docQuery.XmlResolver = Nothing
            docQuery.LoadXml(sQueryXml)

            Dim sTaskID As String = docQuery.DocumentElement.GetAttribute("TaskID")
            Dim sAppID As String = docQuery.DocumentElement.GetAttribute("ApplicationID")
            Dim sTaskName As String = docQuery.DocumentElement.GetAttribute("TaskName")
            Dim sCustomColumn1 As String = docQuery.DocumentElement.GetAttribute("CustomColumn1")
            Dim sCustomColumn2 As String = docQuery.DocumentElement.GetAttribute("CustomColumn2")
            Dim sRunAs As String = docQuery.DocumentElement.GetAttribute("RunAs")

            Dim sIncludeTaskResultErrorMessage As String = docQuery.DocumentElement.GetAttribute("IncludeTaskResultErrorMessage")
            Dim bIncludeTaskResultErrorMessage As Boolean = False
            ' Boolean.TryParse accepts "true" or "false" in any case; anything else, or a missing
            ' attribute, leaves it False.
            Boolean.TryParse(sIncludeTaskResultErrorMessage, bIncludeTaskResultErrorMessage)

            Dim oUtil As New rdSchedulerUtil
            Dim sSetType As String = oUtil.CheckConnectionElement(setconn, Me._oDbProvider)

            Dim bUseParameters As Boolean = (sSetType = "Oracle" OrElse sSetType = "MySql" OrElse sSetType = "SqlServer")
            If bUseParameters Then Me._cmd = setconn.CreateCommand
            Dim sWhere As String = "WHERE "
            ' For VistaDb the TaskID filter is an escaped quoted string; for the other types it
            ' must parse as an integer, and "0" means no TaskID filter.
            If sSetType = "VistaDb" Then
                If sTaskID.Length <> 0 Then sWhere &= "TaskID='" & sTaskID.Replace("'", "''") & "' AND "
            Else
                If sTaskID.Length <> 0 AndAlso sTaskID <> "0" Then
                    Dim iQueryTaskID As Integer
                    If Not Integer.TryParse(sTaskID, iQueryTaskID) Then Throw New Exception("Invalid TaskID.")
                    sWhere &= "TaskID=" & sTaskID & " AND "
                End If
            End If

            ' Text filters become parameters for the three ADO types; otherwise single quotes are
            ' doubled inside a quoted literal, so O'Brien becomes 'O''Brien'.
            If sAppID.Length <> 0 Then sWhere &= "ApplicationID=" & If(bUseParameters, AddDbParameter(Me._cmd, sSetType, "pApplicationID", sAppID), "'" & sAppID.Replace("'", "''") & "'") & " AND "
            If sTaskName.Length <> 0 Then sWhere &= "TaskName=" & If(bUseParameters, AddDbParameter(Me._cmd, sSetType, "pTaskName", sTaskName), "'" & sTaskName.Replace("'", "''") & "'") & " AND "
            If sCustomColumn1.Length <> 0 Then sWhere &= "CustomColumn1=" & If(bUseParameters, AddDbParameter(Me._cmd, sSetType, "pCustomColumn1", sCustomColumn1), "'" & sCustomColumn1.Replace("'", "''") & "'") & " AND "
            If sCustomColumn2.Length <> 0 Then sWhere &= "CustomColumn2=" & If(bUseParameters, AddDbParameter(Me._cmd, sSetType, "pCustomColumn2", sCustomColumn2), "'" & sCustomColumn2.Replace("'", "''") & "'") & " AND "
            If sRunAs.Length <> 0 Then sWhere &= "RunAs=" & If(bUseParameters, AddDbParameter(Me._cmd, sSetType, "pRunAs", sRunAs), "'" & sRunAs.Replace("'", "''") & "'") & " AND "

            ' Removes the last "AND " (four characters), so "WHERE RunAs=@pRunAs AND " becomes
            ' "WHERE RunAs=@pRunAs ". With no filter, "WHERE " does not end in "AND " and is
            ' dropped entirely.
            If sWhere.EndsWith("AND ") Then
                sWhere = sWhere.Substring(0, sWhere.Length - 4)
            Else
                sWhere = ""
            End If

            Dim sSql As String
            sSql = "SELECT TaskID, ApplicationID, TaskName, CustomColumn1, CustomColumn2, IsDisabled, ScheduleXml, ProcessXml, TimeCreated, TimeModified, TimeLastRun, TimeNextRun, WasSuccessfulLastRun, TaskResults, RunAs FROM Tasks " & sWhere

            If sSetType = "Oracle" OrElse sSetType = "MySql" OrElse sSetType = "SqlServer" Then
                setconn.Open()
                Me._cmd.CommandText = sSql
                Me._cmd.CommandType = CommandType.Text
                Dim drr As IDataReader = Me._cmd.ExecuteReader()
                Dim sVal As String = ""
                While drr.Read
                    elTask = CType(docResult.DocumentElement.AppendChild(docResult.CreateElement("Task")), System.Xml.XmlElement)

                    For i As Integer = 0 To drr.FieldCount - 1
                        Dim oTemp As Object = drr.GetValue(i)
                        ' A DBNull is not Nothing, so NULL columns still produce an attribute
                        ' whose value is empty.
                        If Not IsNothing(oTemp) Then
                            Dim sCol As String = drr.GetName(i)
                            sVal = oTemp.ToString

                            ' Column names are normalised because providers may return them
                            ' upper-cased; date and flag values are converted at the same time.
                            FixColumnCase(sCol, sVal)
                            elTask.SetAttribute(sCol, sVal)
                        End If
                    Next

                    ProcessQueryTask(elTask, bIncludeTaskResultErrorMessage)

                End While

                drr.Close()
                setconn.Close()

            Else
                ' VistaDB selects every column and skips DBNull values, so NULL columns produce no
                ' attribute on this path.
                sSql = "SELECT * FROM Tasks " & sWhere


                Dim setConnection As New VistaDBConnection(rdSchedulerUtil.GetDbConnString)
                ' build query

                Dim setCommand As VistaDBCommand
                setConnection.Open()
                setCommand = New VistaDBCommand(sSql, setConnection)
                setCommand.CommandText = sSql
                Dim dap As VistaDBDataAdapter = New VistaDBDataAdapter(setCommand)
                Dim dt As New DataTable

                dap.Fill(dt)

                For Each dr As DataRow In dt.Rows
                    elTask = CType(docResult.DocumentElement.AppendChild(docResult.CreateElement("Task")), System.Xml.XmlElement)

                    For Each dc As DataColumn In dt.Columns
                        If Not IsDBNull(dr(dc)) Then
                            Dim sVal As String = CStr(dr(dc))
                            ' DateTime columns are rewritten in the same yyyy-MM-dd HH:mm:ss form
                            ' the ADO branch produces through FixColumnCase.
                            If dc.DataType.ToString = "System.DateTime" Then
                                sVal = ConvertToISODateFormat(sVal)
                            End If
                            elTask.SetAttribute(dc.ColumnName, sVal)
                        End If
                    Next

                    ProcessQueryTask(elTask, bIncludeTaskResultErrorMessage)

                Next

                setConnection.Close()

            End If

        Catch ex As Exception
            rdTaskDispatcher.subWriteEvent("QueryTasks " & ex.Message & ex.StackTrace, EventLogEntryType.Error, Me.iLoggingLevel)

            Throw
        End Try

        rdTaskDispatcher.subWriteEvent("Leaving QueryTasks ", EventLogEntryType.SuccessAudit, Me.iLoggingLevel)

        Return docResult.OuterXml
    End Function

    ''' <summary>
    ''' Maps an upper-cased column name to the casing used in the output XML, for example
    ''' TIMENEXTRUN to TimeNextRun, and converts that column's value. Unlisted names stay
    ''' upper-cased. For the two flag columns only the exact text "1" becomes "True"; anything else,
    ''' including an empty value, becomes "False".
    ''' </summary>
    Private Sub FixColumnCase(ByRef sCol As String, ByRef sValue As String)
        sCol = sCol.ToUpper
        Select Case sCol
            Case "TASKID"
                sCol = "TaskID"
            Case "APPLICATIONID"
                sCol = "ApplicationID"
            Case "TASKNAME"
                sCol = "TaskName"
            Case "CUSTOMCOLUMN1"
                sCol = "CustomColumn1"
            Case "CUSTOMCOLUMN2"
                sCol = "CustomColumn2"
            Case "SCHEDULEXML"
                sCol = "ScheduleXml"
            Case "PROCESSXML"
                sCol = "ProcessXml"
            Case "TIMEMODIFIED"
                sCol = "TimeModified"
                sValue = ConvertToISODateFormat(sValue)
            Case "TIMELASTRUN"
                sCol = "TimeLastRun"
                sValue = ConvertToISODateFormat(sValue)
            Case "TIMENEXTRUN"
                sCol = "TimeNextRun"
                sValue = ConvertToISODateFormat(sValue)
            Case "TIMECREATED"
                sCol = "TimeCreated"
                sValue = ConvertToISODateFormat(sValue)
            Case "TASKRESULTS"
                sCol = "TaskResults"
            Case "RUNAS"
                sCol = "RunAs"
            Case "WASSUCCESSFULLASTRUN"
                sCol = "WasSuccessfulLastRun"
                If sValue = "1" Then
                    sValue = "True"
                Else
                    sValue = "False"
                End If
            Case "ISDISABLED"
                sCol = "IsDisabled"
                If sValue = "1" Then
                    sValue = "True"
                Else
                    sValue = "False"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds derived attributes to one Task element: IsRunning from the live thread list, an
    ''' always-present TimeLastRun, ScheduleDescription, a defaulted WasSuccessfulLastRun, an
    ''' optional ErrorMsg, and values lifted from ProcessXml. Parse errors in the stored XML are
    ''' swallowed, leaving the attributes they would have set unset or empty.
    ''' </summary>
    Private Sub ProcessQueryTask(ByRef eleTask As System.Xml.XmlElement, ByVal bIncludeTaskResultErrorMessage As Boolean)

        eleTask.SetAttribute("IsRunning", bIsTaskRunning(eleTask.GetAttribute("TaskID")))

        ' Guarantees a TimeLastRun attribute, even an empty one, on the VistaDB path where NULL
        ' columns are skipped.
        If Not eleTask.HasAttribute("TimeLastRun") Then
            eleTask.Attributes.Append(eleTask.OwnerDocument.CreateAttribute("TimeLastRun"))
        End If

        Dim sSchedulePhrase As String = String.Empty
        If Not String.IsNullOrEmpty(eleTask.GetAttribute("ScheduleXml")) Then
            Dim Xmldoc As New System.Xml.XmlDocument
            Try
                Xmldoc.LoadXml(eleTask.GetAttribute("ScheduleXml"))
                sSchedulePhrase = rdSchedulerCalcRunTime.GetSchedulePhrase(Xmldoc.OuterXml)
            Catch
            End Try
        End If
        eleTask.SetAttribute("ScheduleDescription", sSchedulePhrase)
        Dim oSuccess As Object
        oSuccess = eleTask.GetAttribute("WasSuccessfulLastRun")


        ' GetAttribute returns an empty string, not Nothing, for a missing attribute, so the empty
        ' check below is the one that supplies "False".
        If IsNothing(oSuccess) Then
            eleTask.SetAttribute("WasSuccessfulLastRun", "False")
        Else
            Dim sSuccess = oSuccess.ToString

            If String.IsNullOrEmpty(sSuccess) Then

                eleTask.SetAttribute("WasSuccessfulLastRun", "False")
            End If
        End If

        Dim sTaskResults As String
        Dim sTaskResultsContent As String
        If bIncludeTaskResultErrorMessage Then
            sTaskResults = eleTask.GetAttribute("TaskResults")
            sTaskResultsContent = ""
            ' TaskResults is treated as a file path; a missing file is skipped silently, while
            ' read or parse errors are logged as warnings.
            If Not String.IsNullOrEmpty(sTaskResults) AndAlso IO.File.Exists(sTaskResults) Then
                Try
                    Dim XmlReader As New System.Xml.XmlTextReader(sTaskResults)
                    XmlReader.XmlResolver = Nothing
                    XmlReader.MoveToContent()
                    sTaskResultsContent = XmlReader.ReadOuterXml

                    XmlReader.Close()
                    Dim XmlDoc As New System.Xml.XmlDocument
                    XmlDoc.LoadXml(sTaskResultsContent)

                    ' Only the first TaskResults element in that file is consulted, and its
                    ' ErrorMsg is copied only when non-empty.
                    Dim eleTaskResult As System.Xml.XmlElement = CType(XmlDoc.GetElementsByTagName("TaskResults")(0), System.Xml.XmlElement)

                    If Not IsNothing(eleTaskResult) Then

                        Dim sErrorMsg As String = eleTaskResult.GetAttribute("ErrorMsg")
                        If Not String.IsNullOrEmpty(sErrorMsg) Then

                            eleTask.SetAttribute("ErrorMsg", sErrorMsg)
                        End If
                    End If

                Catch ex As Exception
                    rdTaskDispatcher.subWriteEvent("Unable to set ErrorMsg" & ex.Message & " task=" & eleTask.GetAttribute("TaskID"), EventLogEntryType.Warning, Me.iLoggingLevel)
                End Try

            End If


        End If


        Dim sScheduleXml As String = String.Empty
        Dim sProcessParams As String = String.Empty
        Dim sProcessXml As String = String.Empty
        If Not String.IsNullOrEmpty(eleTask.GetAttribute("ProcessXml")) Then
            Dim Xmldoc As New System.Xml.XmlDocument
            Try
                Xmldoc.LoadXml(eleTask.GetAttribute("ProcessXml"))

                ' The ProcessXml root's URL, ProcessFile and TaskID attributes are exposed as
                ' ProcessUrl, ProcessFile and ProcessTaskID; a missing one gives an empty
                ' attribute.
                eleTask.SetAttribute("ProcessUrl", Xmldoc.DocumentElement.GetAttribute("URL"))
                eleTask.SetAttribute("ProcessFile", Xmldoc.DocumentElement.GetAttribute("ProcessFile"))
                eleTask.SetAttribute("ProcessTaskID", Xmldoc.DocumentElement.GetAttribute("TaskID"))

                Dim eleAttribs As System.Xml.XmlElement
                eleAttribs = CType(Xmldoc.DocumentElement.SelectSingleNode("LinkParams"), System.Xml.XmlElement)

                If Not IsNothing(eleAttribs) Then

                    eleTask.SetAttribute("ProcessParams", eleAttribs.OuterXml)
                    sProcessParams = eleAttribs.OuterXml

                    ''18 May 2008
                    ''Add all "ProcessAttributes of the task to the process parameters.
                    Dim ProcessAttribute As System.Xml.XmlAttribute
                    ' Each LinkParams attribute is copied onto the task only when the task has no
                    ' attribute of that name, so row columns win: TaskName in LinkParams is
                    ' ignored, a new Region attribute is added.
                    For Each ProcessAttribute In eleAttribs.Attributes
                        If IsNothing(eleTask.Attributes.ItemOf(ProcessAttribute.Name)) Then
                            eleTask.SetAttribute(ProcessAttribute.Name, ProcessAttribute.Value)
                        End If
                    Next
                End If

            Catch
            End Try

        End If



    End Sub
    ''' <summary>
    ''' Returns True only if the first thread whose name prefix equals sTaskID is alive; the search
    ''' stops at that first match. The collection is read while holding
    ''' rdTaskDispatcher.objSimpleHtLock, so the read is serialized with any other code holding the
    ''' same lock.
    ''' </summary>
    Private Function bIsTaskRunning(ByVal sTaskID As String)

        Dim bResult As Object = False
        Dim bHasTasks As Boolean = False
        SyncLock rdTaskDispatcher.objSimpleHtLock
            Try
                For Each oThread As Threading.Thread In htRunningTaskThreads
                    bHasTasks = True
                    If Not IsNothing(oThread) Then
                        If String.IsNullOrEmpty(oThread.Name) Then
                        Else
                            ' A non-empty name with no colon makes IndexOf return -1 and Substring
                            ' throw; the catch logs it, and the result stays False.
                            Dim sName As String = oThread.Name.Substring(0, oThread.Name.IndexOf(":"))

                            If sName = sTaskID Then
                                If oThread.IsAlive Then
                                    bResult = True
                                Else
                                    bResult = False
                                End If
                                Exit For
                            End If
                        End If
                    End If

                Next
            Catch ex As Exception
                Dim sMsg As String = "bIsTaskRunning  "
                ' bHasTasks is still False only if the exception came before the first element was
                ' reached, for example when the shared collection is Nothing; only then is it
                ' replaced with an empty one.
                If bHasTasks = False Then
                    sMsg &= " resetting null thread collection "
                    htRunningTaskThreads = New Microsoft.VisualBasic.Collection
                End If

                sMsg &= ex.Message & ex.StackTrace
                rdTaskDispatcher.subWriteEvent(sMsg, EventLogEntryType.Warning, Me.iLoggingLevel)
            End Try

        End SyncLock
        Return bResult

    End Function

    ''' <summary>
    ''' Reformats a date string parsed with the current culture as yyyy-MM-dd HH:mm:ss, so a 2:07:09
    ''' PM time becomes 14:07:09. Text that does not parse is returned unchanged, and Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Function ConvertToISODateFormat(ByVal sValue As String) As String
        Try
            If Not String.IsNullOrEmpty(sValue) Then
                Dim dt As New Date
                If Date.TryParse(sValue, dt) = True Then
                    sValue = dt.ToString("yyyy-MM-dd HH:mm:ss")
                End If
            Else
                sValue = ""
            End If
        Catch

        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Shared helpers reachable from the nested ScheduledTask, which has no rdScheduler instance of
    ''' its own.
    ''' </summary>
    Private Class util
        Friend Shared iLoggingLevel As Integer = 0
        ''' <summary>
        ''' Throws when sValue is longer than nMaxLength, naming the field and echoing the value;
        ''' Nothing passes. With a limit of 50, a 51-character TaskName throws, and a 50-character
        ''' one passes.
        ''' </summary>
        Friend Shared Sub subValidateLength(ByVal sName As String, ByRef sValue As String, ByVal nMaxLength As Integer, Optional ByVal sType As String = "")
            If Not IsNothing(sValue) AndAlso sValue.Length > nMaxLength Then
                Throw New Exception(sName & " cannnot be more than " & nMaxLength & " characters. The value is: " & sValue)
            End If

        End Sub

    End Class
End Class
