''' <summary>
''' The program: runs rdTaskDispatcher and serves rdScheduler to remote callers until it is stopped.
''' </summary>
Module rdSchedulerServer

    ''' <summary>
    ''' Starts the dispatcher's timer, runs the tasks whose files appear in RunNowTasks, and serves
    ''' rdScheduler as a client-activated type on /Setting/RemoteApi/@Port, so that each caller's
    ''' instance keeps its PassKey and the ScheduledTask it gets back saves in this process.
    ''' </summary>
    Sub Main()
        Dim oDispatcher As New rdTaskDispatcher

        Dim sRunNowPath As String = rdSchedulerUtil.GetBaseFolder & System.IO.Path.DirectorySeparatorChar & "RunNowTasks"
        System.IO.Directory.CreateDirectory(sRunNowPath)
        Dim oRunNowWatcher As New System.IO.FileSystemWatcher(sRunNowPath, "*.xml")
        AddHandler oRunNowWatcher.Created, AddressOf oDispatcher.subRunNowFileCreated
        oRunNowWatcher.EnableRaisingEvents = True

        Dim sPort As String = rdSchedulerUtil.GetSettingsXmlDocument.SelectSingleNode("/Setting/RemoteApi/@Port").Value
        System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(New System.Runtime.Remoting.Channels.Tcp.TcpChannel(CInt(sPort)), False)
        System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedServiceType(GetType(rdScheduler))

        oDispatcher._ServiceTimer.Start()
        rdTaskDispatcher.subWriteEvent("rdSchedulerApiServer started. The API is served on port " & sPort & ".", EventLogEntryType.Information, oDispatcher.iLoggingLevel)

        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
