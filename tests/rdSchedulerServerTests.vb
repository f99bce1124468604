Imports Xunit

''' <summary>
''' The API as a remote caller reaches it in the running program.
''' </summary>
Public Class rdSchedulerServerTests

    <Fact>
    Public Sub ARemoteCallerCreatesSavesAndQueriesATask()
        ' Start runs the server as its own process on a free port, and leaving the Using block
        ' kills it and deletes its folder.
        Using oProgram As rdSchedulerProgram = New rdSchedulerProgram().Start()
            Dim oApi As rdScheduler = oProgram.Api()
            Dim sAppID As String = "R" & Guid.NewGuid.ToString("N").Substring(0, 12)
            Dim oTask As rdScheduler.ScheduledTask = oApi.CreateTask(sAppID)
            ' The task is a proxy to an object in the server, so the property sets and Save below
            ' run in that process.
            Assert.True(Runtime.Remoting.RemotingServices.IsTransparentProxy(oTask))
            oTask.ApplicationID = sAppID
            oTask.TaskName = "Remote"
            oTask.ScheduleXml = "<Schedule Type=""Once"" StartDate=""2030-01-01"" FirstRunTime=""06:00""/>"
            oTask.ProcessXml = "<Process URL=""http://localhost:8085/app"" ProcessFile=""Report1"" TaskID=""R1""/>"
            oTask.Save()

            Dim domResult As New Xml.XmlDocument
            domResult.LoadXml(oApi.QueryTasks("<Query ApplicationID=""" & sAppID & """/>"))
            Dim eleTask As Xml.XmlElement = domResult.SelectSingleNode("/Tasks/Task")
            Assert.Equal(oTask.TaskID, eleTask.GetAttribute("TaskID"))
            Assert.Equal("Remote", eleTask.GetAttribute("TaskName"))
            ' Query results carry the next run as text in year-month-day 24-hour form.
            Assert.Equal("2030-01-01 06:00:00", eleTask.GetAttribute("TimeNextRun"))
        End Using
    End Sub

    <Fact>
    Public Sub ARemoteCallerWithAWrongPassKeyIsRefused()
        Using oProgram As rdSchedulerProgram = New rdSchedulerProgram().Start()
            ' The server refuses the wrong PassKey, and its exception reaches the caller across
            ' the channel with the same message.
            Assert.Equal("Invalid PassKey.", Assert.Throws(Of Exception)(Sub() oProgram.Api("wrong").QueryTasks()).Message)
        End Using
    End Sub

End Class
