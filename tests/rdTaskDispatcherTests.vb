Imports System.IO
Imports Xunit

''' <summary>
''' Dispatch through the running program, with the stand-in web application.
''' </summary>
Public Class rdTaskDispatcherTests

    ''' <summary>
    ''' Starts in the past and repeats every minute, so the task falls due within a minute of being
    ''' saved.
    ''' </summary>
    Private Const sEveryMinute As String = "<Schedule Type=""Minutes"" StartDate=""2020-01-01"" FirstRunTime=""00:00"" RunEveryXMinutes=""1""/>"
    ''' <summary>
    ''' Lies years ahead, so a task with this schedule runs only through RunTaskNow.
    ''' </summary>
    Private Const sLater As String = "<Schedule Type=""Daily"" StartDate=""2030-01-01"" FirstRunTime=""06:00"" RunEveryXDays=""1""/>"

    ''' <summary>
    ''' Saves a task that calls the web application on the given port; its LinkParams and
    ''' SessionParams must come back in the dispatched URL.
    ''' </summary>
    Friend Shared Function SaveTask(ByVal oApi As rdScheduler, ByVal sScheduleXml As String, ByVal iPort As Integer) As rdScheduler.ScheduledTask
        Dim oTask As rdScheduler.ScheduledTask = oApi.CreateTask("Dispatch")
        oTask.ApplicationID = "Dispatch"
        oTask.TaskName = "Report"
        oTask.RunAs = "bob"
        oTask.ScheduleXml = sScheduleXml
        oTask.ProcessXml = "<Process URL=""http://localhost:" & iPort & "/app"" ProcessFile=""Report1"" TaskID=""R1""><LinkParams Region=""West""/><SessionParams User=""u1""/></Process>"
        oTask.Save()
        Return oTask
    End Function

    ''' <summary>
    ''' Returns the single Task element for the TaskID, with ErrorMsg included; SelectSingleNode
    ''' gives Nothing if there is no such task.
    ''' </summary>
    Friend Shared Function QueryTask(ByVal oApi As rdScheduler, ByVal sTaskID As String) As Xml.XmlElement
        Dim domResult As New Xml.XmlDocument
        domResult.LoadXml(oApi.QueryTasks("<Query TaskID=""" & sTaskID & """ IncludeTaskResultErrorMessage=""True""/>"))
        Return domResult.SelectSingleNode("/Tasks/Task")
    End Function

    ''' <summary>
    ''' Polls every 250 ms and fails the test with sWhat once iSeconds have passed; a condition that
    ''' already holds returns without sleeping.
    ''' </summary>
    Friend Shared Sub WaitUntil(ByVal fnDone As Func(Of Boolean), ByVal iSeconds As Integer, ByVal sWhat As String)
        Dim dtGiveUp As Date = Now.AddSeconds(iSeconds)
        Do Until fnDone()
            Assert.True(Now < dtGiveUp, "Waited in vain for: " & sWhat)
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    ''' <summary>
    ''' Waits for the task's result and returns its Task element.
    ''' </summary>
    Friend Shared Function WaitForRun(ByVal oApi As rdScheduler, ByVal sTaskID As String, ByVal iSeconds As Integer) As Xml.XmlElement
        ' GetAttribute returns an empty string while TimeLastRun is missing, so this waits for the
        ' first recorded run.
        WaitUntil(Function() QueryTask(oApi, sTaskID).GetAttribute("TimeLastRun") <> "", iSeconds, "a run of task " & sTaskID)
        Return QueryTask(oApi, sTaskID)
    End Function

    ''' <summary>
    ''' Runs once on the default connection and once on the VistaDb table script.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ADueTaskCallsItsWebApplicationAndRecordsTheResult(ByVal bOnVistaDb As Boolean)
        Using oWebApp As New rdProcessWebAppProgram, oProgram As rdSchedulerProgram = New rdSchedulerProgram(1, If(bOnVistaDb, rdSchedulerProgram.sVistaDbTableScript, Nothing)).Start()
            Dim oApi As rdScheduler = oProgram.Api()
            Dim oTask As rdScheduler.ScheduledTask = SaveTask(oApi, sEveryMinute, oWebApp.iPort)
            Try
                ' Read before the run, because the run moves TimeNextRun on.
                Dim dtDue As Date = oTask.TimeNextRun
                Dim eleTask As Xml.XmlElement = WaitForRun(oApi, oTask.TaskID, 90)
                Assert.Equal("True", eleTask.GetAttribute("WasSuccessfulLastRun"))
                ' The run must start within the due minute, e.g. due 10:05:00 allows a TimeLastRun
                ' from 10:05:00 to 10:05:59.
                Assert.InRange(CDate(eleTask.GetAttribute("TimeLastRun")), dtDue, dtDue.AddSeconds(59))
                ' The next run counts from the due time, not the run time: due 10:05:00 gives
                ' 10:06:00 even if the run began at 10:05:20.
                Assert.Equal(dtDue.AddMinutes(1), CDate(eleTask.GetAttribute("TimeNextRun")))
                ' The running flag must be cleared once the run is recorded.
                Assert.Equal("0", oProgram.Sql("SELECT IsRunning FROM Tasks WHERE TaskID = @p0", oTask.TaskID))

                ' TaskResults holds the path of the XML log file, which is written in the
                ' program's Log folder.
                Dim sLogFilename As String = eleTask.GetAttribute("TaskResults")
                Assert.Equal(Path.Combine(oProgram.sFolder, "Log"), Path.GetDirectoryName(sLogFilename))
                Dim domLog As New Xml.XmlDocument
                domLog.Load(sLogFilename)
                Assert.Equal("Success", domLog.DocumentElement.GetAttribute("Result"))
                Assert.Equal("OK", domLog.SelectSingleNode("/ProcessTaskLog/TaskResults/@Response").Value)
                Assert.Equal(oTask.TaskID, domLog.SelectSingleNode("/ProcessTaskLog/Source/Process/@rdSchedulerTaskID").Value)
                Dim sUrl As String = domLog.DocumentElement.GetAttribute("ProcessUrl")
                ' LinkParams appear as plain query parameters, and SessionParams appear with the
                ' rdSchSession- prefix, next to the process file, process TaskID, key and RunAs
                ' values.
                For Each sPart As String In {"/app/rdProcess.aspx?", "&rdProcess=Report1&", "&rdTaskID=R1&", "&rdSchedulerKey=", "&rdRunAs=bob&", "&Region=West&", "&rdSchSession-User=u1"}
                    Assert.Contains(sPart, sUrl)
                Next
            Finally
                ' Deleting in Finally keeps a due every-minute task from staying in the table when
                ' an assertion fails.
                oApi.DeleteTask(oTask.TaskID)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AFailedCallIsRecordedWithItsErrorMessage()
        Using oProgram As rdSchedulerProgram = New rdSchedulerProgram().Start()
            Dim oApi As rdScheduler = oProgram.Api()
            ' No web application is started on this port, so the call cannot get a response.
            Dim oTask As rdScheduler.ScheduledTask = SaveTask(oApi, sLater, rdSchedulerProgram.FreePort())
            Try
                oApi.RunTaskNow(oTask.TaskID)
                Dim eleTask As Xml.XmlElement = WaitForRun(oApi, oTask.TaskID, 30)
                Assert.Equal("False", eleTask.GetAttribute("WasSuccessfulLastRun"))
                Assert.StartsWith("Error getting a response from ProcessUrl request.", eleTask.GetAttribute("ErrorMsg"))
            Finally
                oApi.DeleteTask(oTask.TaskID)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RunTaskNowRunsTheTaskAtOnce()
        Using oWebApp As New rdProcessWebAppProgram, oProgram As rdSchedulerProgram = New rdSchedulerProgram().Start()
            Dim oApi As rdScheduler = oProgram.Api()
            Dim oTask As rdScheduler.ScheduledTask = SaveTask(oApi, sLater, oWebApp.iPort)
            ' Each RunTaskNow request is left as a file in this folder and is removed once it has
            ' been handled.
            Dim sRunNowPath As String = Path.Combine(oProgram.sFolder, "RunNowTasks")
            Try
                oApi.RunTaskNow(oTask.TaskID)
                Dim eleTask As Xml.XmlElement = WaitForRun(oApi, oTask.TaskID, 30)
                Assert.Equal("True", eleTask.GetAttribute("WasSuccessfulLastRun"))
                ' A forced run leaves the scheduled TimeNextRun as it was.
                Assert.Equal("2030-01-01 06:00:00", eleTask.GetAttribute("TimeNextRun"))
                WaitUntil(Function() Directory.GetFiles(sRunNowPath).Length = 0, 10, "the run-now file to go")

                ' A TaskID that is not a number runs nothing, and its file goes too.
                File.WriteAllText(Path.Combine(sRunNowPath, "RunNow_Bad.xml"), "<RunRow TaskID=""" & oTask.TaskID & " OR 1=1"" />")
                ' The TaskID here is not a number, so the file must be removed without running
                ' anything.
                WaitUntil(Function() Directory.GetFiles(sRunNowPath).Length = 0, 20, "the bad run-now file to go")
                ' An unchanged TimeLastRun shows that the bad file caused no run.
                Assert.Equal(eleTask.GetAttribute("TimeLastRun"), QueryTask(oApi, oTask.TaskID).GetAttribute("TimeLastRun"))
            Finally
                oApi.DeleteTask(oTask.TaskID)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub HungAndMissedTasksAreRecoveredOnTheFirstTick()
        ' The program is not started yet, so the rows below are in place before its first tick.
        Using oProgram As New rdSchedulerProgram(1)
            ' The parameters are, in order, ScheduleXml, IsDisabled, TimeNextRun, IsRunning and
            ' TimeRunning; LAST_INSERT_ID returns the new TaskID.
            Const sInsert As String = "INSERT INTO Tasks (ApplicationID, TaskName, ScheduleXml, ProcessXml, IsDisabled, TimeNextRun, IsRunning, TimeRunning, WasSuccessfulLastRun) " &
                "VALUES ('Dispatch', 'Recover', @p0, '<Process URL=""http://localhost:1/app""/>', @p1, @p2, @p3, @p4, '1'); SELECT LAST_INSERT_ID()"
            ' Hung task: marked running 30 minutes ago, with a TimeNextRun of 2035 that does not
            ' match its schedule.
            Dim sHungID As String = oProgram.Sql(sInsert, sLater, "0", New Date(2035, 1, 1), "1", Now.AddMinutes(-30))
            Dim sMissedID As String = oProgram.Sql(sInsert, "<Schedule Type=""Daily"" StartDate=""2020-01-01"" FirstRunTime=""06:00""/>", "0", New Date(2020, 6, 1), "0", DBNull.Value)
            Dim sMissedOnceID As String = oProgram.Sql(sInsert, "<Schedule Type=""Once"" StartDate=""2020-06-01"" FirstRunTime=""06:00""/>", "0", New Date(2020, 6, 1), "0", DBNull.Value)
            Dim sMissedDisabledID As String = oProgram.Sql(sInsert, sLater, "1", New Date(2020, 6, 1), "0", DBNull.Value)
            Try
                oProgram.Start()
                ' On recovery the hung task is unlocked, marked failed, gets a TimeNextRun
                ' recomputed from its schedule (2030-01-01 06:00, not 2035), and has its
                ' TimeRunning cleared.
                WaitUntil(Function() oProgram.Sql("SELECT IsRunning FROM Tasks WHERE TaskID = @p0", sHungID) = "0", 20, "the hung task to be unlocked")
                Assert.Equal("0", oProgram.Sql("SELECT WasSuccessfulLastRun FROM Tasks WHERE TaskID = @p0", sHungID))
                Assert.Equal(New Date(2030, 1, 1, 6, 0, 0), oProgram.Sql("SELECT TimeNextRun FROM Tasks WHERE TaskID = @p0", sHungID))
                Assert.IsType(Of DBNull)(oProgram.Sql("SELECT TimeRunning FROM Tasks WHERE TaskID = @p0", sHungID))

                ' The missed daily task is moved to the next 06:00 within a day, not run for each
                ' day it missed.
                Dim dtMissedNext As Date = oProgram.Sql("SELECT TimeNextRun FROM Tasks WHERE TaskID = @p0", sMissedID)
                Assert.InRange(dtMissedNext, Now, Now.AddDays(1))
                Assert.Equal(New TimeSpan(6, 0, 0), dtMissedNext.TimeOfDay)
                ' The missed Once task and the disabled task keep their past TimeNextRun.
                Assert.Equal(New Date(2020, 6, 1), oProgram.Sql("SELECT TimeNextRun FROM Tasks WHERE TaskID = @p0", sMissedOnceID))
                Assert.Equal(New Date(2020, 6, 1), oProgram.Sql("SELECT TimeNextRun FROM Tasks WHERE TaskID = @p0", sMissedDisabledID))
            Finally
                ' These rows bypass the API, so they are removed by their shared TaskName.
                oProgram.Sql("DELETE FROM Tasks WHERE TaskName = 'Recover'")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheWatcherKeepsARunningTaskLeased()
        ' This web application takes the call and never answers it.
        Dim oSilent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oSilent.Start()
        Dim oCall As Task(Of Net.Sockets.TcpClient) = oSilent.AcceptTcpClientAsync()
        Using oProgram As rdSchedulerProgram = New rdSchedulerProgram().Start()
            Dim oApi As rdScheduler = oProgram.Api()
            Dim oTask As rdScheduler.ScheduledTask = SaveTask(oApi, sLater, CType(oSilent.LocalEndpoint, Net.IPEndPoint).Port)
            Try
                oApi.RunTaskNow(oTask.TaskID)
                WaitUntil(Function() QueryTask(oApi, oTask.TaskID).GetAttribute("IsRunning") = "True", 20, "the task to run")
                ' TimeRunning is the task's lease; the watcher must move it forward while the call
                ' is still open.
                Dim dtLease As Date = oProgram.Sql("SELECT TimeRunning FROM Tasks WHERE TaskID = @p0", oTask.TaskID)
                WaitUntil(Function() oProgram.Sql("SELECT TimeRunning FROM Tasks WHERE TaskID = @p0", oTask.TaskID) > dtLease, 90, "the lease to move on")
                Assert.Equal("True", QueryTask(oApi, oTask.TaskID).GetAttribute("IsRunning"))

                ' Result waits until the connection is accepted; closing it ends the call without
                ' a response, so the run is recorded as failed and the running flag is cleared.
                oCall.Result.Close()
                Assert.Equal("False", WaitForRun(oApi, oTask.TaskID, 30).GetAttribute("WasSuccessfulLastRun"))
                Assert.Equal("False", QueryTask(oApi, oTask.TaskID).GetAttribute("IsRunning"))
            Finally
                ' The listener is stopped before the delete so that nothing is left listening on
                ' its port.
                oSilent.Stop()
                oApi.DeleteTask(oTask.TaskID)
            End Try
        End Using
    End Sub

End Class
