Imports Xunit

''' <summary>
''' The program on Connection Type="VistaDb", on the stand-in in stubs/VistaDB.
''' </summary>
Public Class rdSchedulerVistaDbTests

    <Fact>
    Public Sub TheTaskApiWorksOnVistaDb()
        ' Start returns the same program after starting it, so the Using block disposes of the
        ' started program; the table script is expected to give Tasks 17 columns.
        Using oProgram As rdSchedulerProgram = New rdSchedulerProgram(0, rdSchedulerProgram.sVistaDbTableScript).Start()
            Assert.Equal(17L, oProgram.Sql("SELECT COUNT(*) FROM pragma_table_info('Tasks')"))
            Dim oApi As rdScheduler = oProgram.Api()
            Dim oTask As rdScheduler.ScheduledTask = oApi.CreateTask("Vista")
            oTask.ApplicationID = "Vista"
            oTask.TaskName = "Nightly"
            oTask.RunAs = "bob"
            oTask.ScheduleXml = "<Schedule Type=""Daily"" StartDate=""2030-01-01"" FirstRunTime=""06:00""/>"
            oTask.ProcessXml = "<Process URL=""http://localhost:8085/app"" ProcessFile=""Report1"" TaskID=""R1""/>"
            oTask.Save()

            Dim oRead As rdScheduler.ScheduledTask = oApi.GetTask(oTask.TaskID)
            Assert.Equal("Nightly", oRead.TaskName)
            Assert.Equal("bob", oRead.RunAs)
            Assert.False(oRead.IsDisabled)
            Assert.Equal(oTask.ProcessXml, oRead.ProcessXml)
            ' TimeNextRun comes from the schedule's StartDate plus FirstRunTime, so 2030-01-01 at
            ' 06:00 gives 2030-01-01 06:00:00.
            Assert.Equal(New Date(2030, 1, 1, 6, 0, 0), oRead.TimeNextRun)

            Dim domResult As New Xml.XmlDocument
            domResult.LoadXml(oApi.QueryTasks("<Query ApplicationID=""Vista"" TaskName=""Nightly""/>"))
            Dim eleTask As Xml.XmlElement = Assert.Single(domResult.SelectNodes("/Tasks/Task").Cast(Of Xml.XmlElement))
            Assert.Equal(oTask.TaskID, eleTask.GetAttribute("TaskID"))
            ' QueryTasks writes dates as year-month-day and 24-hour time.
            Assert.Equal("2030-01-01 06:00:00", eleTask.GetAttribute("TimeNextRun"))
            Assert.StartsWith("At 6:00 AM every day", eleTask.GetAttribute("ScheduleDescription"))
            ' ProcessTaskID is the TaskID attribute of the Process XML ("R1"), which is separate
            ' from the scheduler's own TaskID.
            Assert.Equal("R1", eleTask.GetAttribute("ProcessTaskID"))

            ' Saving under a TaskID that has no row fails with this message.
            oRead.TaskID = "999999"
            Assert.Equal("TaskID not found.", Assert.Throws(Of Exception)(Sub() oRead.Save()).Message)

            oApi.DeleteTask(oTask.TaskID)
            ' Once the only task for the application is deleted, the query gives back an empty
            ' Tasks element.
            Assert.Equal("<Tasks />", oApi.QueryTasks("<Query ApplicationID=""Vista""/>"))
        End Using
    End Sub

    <Fact>
    Public Sub TheStartAddsTheMissingColumnsToAnOldTasksTable()
        ' Builds an older table by dropping each script line that starts with one of the four
        ' newer column names followed by a space.
        Dim sOldTable As String = String.Join(vbLf, rdSchedulerProgram.sVistaDbTableScript.Split(vbLf).Where(
            Function(sLine) Not System.Text.RegularExpressions.Regex.IsMatch(sLine, "^\s*(TaskResults|RunAs|IsRunning|TimeRunning) ")))
        ' Removes the comma after WasSuccessfulLastRun, which is left as the last column once the
        ' newer lines are gone.
        Using oProgram As New rdSchedulerProgram(0, sOldTable.Replace("WasSuccessfulLastRun BIT,", "WasSuccessfulLastRun BIT"))
            ' 17 columns minus the 4 dropped ones leaves 13.
            Assert.Equal(13L, oProgram.Sql("SELECT COUNT(*) FROM pragma_table_info('Tasks')"))
            oProgram.Start()
            Assert.Equal(17L, oProgram.Sql("SELECT COUNT(*) FROM pragma_table_info('Tasks')"))
            ' This query only succeeds if all four columns now exist; the null result comes from
            ' concatenating their values.
            Assert.Null(oProgram.Sql("SELECT TaskResults || RunAs || IsRunning || TimeRunning FROM Tasks"))
        End Using
    End Sub

End Class
