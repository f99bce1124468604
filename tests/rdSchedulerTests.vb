Imports Xunit

''' <summary>
''' The task API on the database that the shipped rdSchedulerSettings.xml names.
''' </summary>
Public Class rdSchedulerTests

    ''' <summary>
    ''' The schedule starts in 2030, so its next run is the fixed first run whatever day the test
    ''' runs.
    ''' </summary>
    Private Const sSchedule As String = "<Schedule Type=""Daily"" StartDate=""2030-01-01"" FirstRunTime=""06:00"" RunEveryXDays=""1""/>"
    ''' <summary>
    ''' The LinkParams attributes are expected back as attributes of the task in query results; see
    ''' Region in QueryTasksFiltersAndDescribes.
    ''' </summary>
    Private Const sProcess As String = "<Process URL=""http://localhost:8085/app"" ProcessFile=""Report1"" TaskID=""R1""><LinkParams Region=""West""/></Process>"

    Private Shared Function NewApi() As rdScheduler
        Dim oApi As New rdScheduler
        ' The API is used in this process, with the same PassKey that the settings file gives
        ' remote callers.
        oApi.PassKey = rdSchedulerUtil.GetSettingsXmlDocument.SelectSingleNode("/Setting/RemoteApi/@PassKey").Value
        Return oApi
    End Function

    Private Shared Function NewAppID() As String
        ' Each test gets its own ApplicationID, "T" plus 12 hex digits, so rows left in the shared
        ' database by other tests or runs never match its queries.
        Return "T" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    Private Shared Function SaveTask(ByVal oApi As rdScheduler, ByVal sAppID As String, ByVal sName As String) As rdScheduler.ScheduledTask
        Dim oTask As rdScheduler.ScheduledTask = oApi.CreateTask(sAppID)
        oTask.ApplicationID = sAppID
        oTask.TaskName = sName
        oTask.RunAs = "admin"
        oTask.CustomColumn1 = "c1"
        oTask.ScheduleXml = sSchedule
        oTask.ProcessXml = sProcess
        ' Save writes every field set above, and TimeNextRun comes from the schedule, as
        ' SavedTaskReadsBack checks.
        oTask.Save()
        Return oTask
    End Function

    <Fact>
    Public Sub SavedTaskReadsBack()
        Dim oApi As rdScheduler = NewApi()
        Dim oSaved As rdScheduler.ScheduledTask = SaveTask(oApi, NewAppID(), "Nightly")

        ' The task is read back by its TaskID, so every field below must have made the round trip
        ' through the database.
        Dim oTask As rdScheduler.ScheduledTask = oApi.GetTask(oSaved.TaskID)
        Assert.Equal(oSaved.TaskID, oTask.TaskID)
        Assert.Equal(oSaved.ApplicationID, oTask.ApplicationID)
        Assert.Equal("Nightly", oTask.TaskName)
        Assert.Equal("admin", oTask.RunAs)
        Assert.Equal("c1", oTask.CustomColumn1)
        Assert.False(oTask.IsDisabled)
        Assert.Equal(sSchedule, oTask.ScheduleXml)
        Assert.Equal(sProcess, oTask.ProcessXml)
        Assert.Equal(New Date(2030, 1, 1, 6, 0, 0), oTask.TimeNextRun)
        Assert.StartsWith("At 6:00 AM every day, starting ", oTask.NextRunPhrase)
    End Sub

    <Fact>
    Public Sub QueryTasksFiltersAndDescribes()
        Dim oApi As rdScheduler = NewApi()
        Dim sAppID As String = NewAppID()
        Dim oWanted As rdScheduler.ScheduledTask = SaveTask(oApi, sAppID, "Wanted")
        SaveTask(oApi, sAppID, "Other")
        ' The same name under another ApplicationID, and another name under this one, must both be
        ' filtered out, so the single match proves both filters apply.
        SaveTask(oApi, NewAppID(), "Wanted")

        Dim domResult As New Xml.XmlDocument
        domResult.LoadXml(oApi.QueryTasks("<Query ApplicationID=""" & sAppID & """ TaskName=""Wanted""/>"))
        Dim eleTask As Xml.XmlElement = Assert.Single(domResult.SelectNodes("/Tasks/Task").Cast(Of Xml.XmlElement))
        Assert.Equal(oWanted.TaskID, eleTask.GetAttribute("TaskID"))
        Assert.StartsWith("At 6:00 AM every day", eleTask.GetAttribute("ScheduleDescription"))
        Assert.Equal("http://localhost:8085/app", eleTask.GetAttribute("ProcessUrl"))
        Assert.Equal("Report1", eleTask.GetAttribute("ProcessFile"))
        Assert.Equal("R1", eleTask.GetAttribute("ProcessTaskID"))
        Assert.Equal("West", eleTask.GetAttribute("Region"))
        ' IsRunning comes back as the text "False", not as a number.
        Assert.Equal("False", eleTask.GetAttribute("IsRunning"))
    End Sub

    <Fact>
    Public Sub DeleteTaskRemovesTheRow()
        Dim oApi As rdScheduler = NewApi()
        Dim sAppID As String = NewAppID()
        Dim oTask As rdScheduler.ScheduledTask = SaveTask(oApi, sAppID, "Gone")

        oApi.DeleteTask(oTask.TaskID)

        ' With no matching rows, the result is just the empty Tasks element.
        Assert.Equal("<Tasks />", oApi.QueryTasks("<Query ApplicationID=""" & sAppID & """/>"))
    End Sub

    <Fact>
    Public Sub WrongPassKeyIsRefused()
        Dim oApi As New rdScheduler
        oApi.PassKey = "wrong"
        ' Both CreateTask and QueryTasks check the PassKey and throw the same message.
        Assert.Equal("Invalid PassKey.", Assert.Throws(Of Exception)(Sub() oApi.CreateTask(NewAppID())).Message)
        Assert.Equal("Invalid PassKey.", Assert.Throws(Of Exception)(Sub() oApi.QueryTasks()).Message)
    End Sub

    <Fact>
    Public Sub OverlongTaskNameFailsSaveAndDropsTheNewRow()
        Dim oApi As rdScheduler = NewApi()
        Dim sAppID As String = NewAppID()
        Dim oTask As rdScheduler.ScheduledTask = oApi.CreateTask(sAppID)
        oTask.ApplicationID = sAppID
        oTask.TaskName = New String("x"c, 51)
        oTask.ScheduleXml = sSchedule
        oTask.ProcessXml = sProcess

        ' Only the start of the message is compared, so text after it does not matter. The second
        ' assertion shows that the failed Save also removes the row CreateTask added.
        Assert.StartsWith("TaskName cannnot be more than 50 characters.", Assert.Throws(Of Exception)(Sub() oTask.Save()).Message)
        Assert.Equal("<Tasks />", oApi.QueryTasks("<Query ApplicationID=""" & sAppID & """/>"))
    End Sub

    <Fact>
    Public Sub GetTaskRefusesATaskIDThatIsNotANumber()
        ' A TaskID that is not a number is refused with its own message.
        Assert.Equal("Invalid TaskID.", Assert.Throws(Of Exception)(Sub() NewApi().GetTask("abc")).Message)
    End Sub

End Class
