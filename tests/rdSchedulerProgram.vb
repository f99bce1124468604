Imports System.IO

''' <summary>
''' The program started as the README starts it, as its own process, from a folder of its own that
''' holds a copy of the build and a settings file changed for the test. Disposing stops it.
''' </summary>
Public Class rdSchedulerProgram
    Implements IDisposable

    Public Shared ReadOnly sVistaDbTableScript As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tasks.VistaDb.sql"))

    Public ReadOnly sFolder As String = Path.Combine(Path.GetTempPath(), "rdScheduler-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly domSettings As New Xml.XmlDocument
    Private oProcess As Process

    ''' <summary>
    ''' The shipped settings with a free API port, a tick every iPollingFrequency seconds where it is
    ''' given, and, where sVistaDbTableScript is given, Connection Type="VistaDb" on an SQLite file in
    ''' the folder, with the table that the script makes. Start starts the program.
    ''' </summary>
    Public Sub New(Optional ByVal iPollingFrequency As Integer = 0, Optional ByVal sVistaDbTableScript As String = Nothing)
        Directory.CreateDirectory(sFolder)
        For Each sFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(sFile, Path.Combine(sFolder, Path.GetFileName(sFile)))
        Next
        domSettings.Load(Path.Combine(sFolder, "rdSchedulerSettings.xml"))
        CType(domSettings.SelectSingleNode("/Setting/RemoteApi"), Xml.XmlElement).SetAttribute("Port", FreePort())
        If iPollingFrequency > 0 Then
            CType(domSettings.SelectSingleNode("/Setting/WebRequest"), Xml.XmlElement).SetAttribute("PollingFrequency", iPollingFrequency)
        End If
        If Not IsNothing(sVistaDbTableScript) Then
            Dim eleConnection As Xml.XmlElement = domSettings.SelectSingleNode("/Setting/Connection")
            eleConnection.SetAttribute("Type", "VistaDb")
            eleConnection.SetAttribute("ConnectionString", "Data Source=" & Path.Combine(sFolder, "Tasks.db"))
            Sql(sVistaDbTableScript)
        End If
        domSettings.Save(Path.Combine(sFolder, "rdSchedulerSettings.xml"))
    End Sub

    Public Function Start() As rdSchedulerProgram
        oProcess = StartMono(Path.Combine(sFolder, "rdSchedulerApiServer.exe"), Port)
        Return Me
    End Function

    Public Shared Function FreePort() As Integer
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
    End Function

    ''' <summary>
    ''' Starts sExe under Mono with the given arguments and waits until iPort takes connections.
    ''' </summary>
    Public Shared Function StartMono(ByVal sExe As String, ByVal iPort As Integer, Optional ByVal sArguments As String = "") As Process
        Dim oStarted As Process = Process.Start(New ProcessStartInfo("mono", sExe & " " & sArguments) With {.UseShellExecute = False})
        Dim dtGiveUp As Date = Now.AddSeconds(30)
        Do
            Try
                Using oClient As New Net.Sockets.TcpClient("localhost", iPort)
                End Using
                Return oStarted
            Catch ex As Net.Sockets.SocketException
                If Now > dtGiveUp OrElse oStarted.HasExited Then Throw New Exception(sExe & " did not start.", ex)
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Function

    Public ReadOnly Property Port As Integer
        Get
            Return domSettings.SelectSingleNode("/Setting/RemoteApi/@Port").Value
        End Get
    End Property

    ''' <summary>
    ''' A new rdScheduler in the program, reached as a remote caller, with the given PassKey or the
    ''' one of the settings.
    ''' </summary>
    Public Function Api(Optional ByVal sPassKey As String = Nothing) As rdScheduler
        Dim oApi As rdScheduler = Activator.CreateInstance(GetType(rdScheduler), Nothing, {New Runtime.Remoting.Activation.UrlAttribute("tcp://localhost:" & Port)})
        oApi.PassKey = If(sPassKey, domSettings.SelectSingleNode("/Setting/RemoteApi/@PassKey").Value)
        Return oApi
    End Function

    ''' <summary>
    ''' Runs sSql on the program's database, with the values as @p0, @p1 and so on, and returns the
    ''' first column of the first row.
    ''' </summary>
    Public Function Sql(ByVal sSql As String, ByVal ParamArray aValues() As Object) As Object
        Dim eleConnection As Xml.XmlElement = domSettings.SelectSingleNode("/Setting/Connection")
        Using oCon As IDbConnection = New rdDataProvider().GetConnection(eleConnection.GetAttribute("Type"), eleConnection.GetAttribute("ConnectionString"))
            oCon.Open()
            Dim oCmd As IDbCommand = oCon.CreateCommand()
            oCmd.CommandText = sSql
            For iValue As Integer = 0 To aValues.Length - 1
                Dim oParam As IDbDataParameter = oCmd.CreateParameter()
                oParam.ParameterName = "@p" & iValue
                oParam.Value = aValues(iValue)
                oCmd.Parameters.Add(oParam)
            Next
            Return oCmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(oProcess) Then
            oProcess.Kill()
            oProcess.WaitForExit()
        End If
        Directory.Delete(sFolder, True)
    End Sub

End Class

''' <summary>
''' The stand-in web application from stubs/rdProcessWebApp, started on a free port.
''' </summary>
Public Class rdProcessWebAppProgram
    Implements IDisposable

    Public ReadOnly iPort As Integer = rdSchedulerProgram.FreePort()
    Private ReadOnly oProcess As Process = rdSchedulerProgram.StartMono(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rdProcessWebApp.exe"), iPort, iPort)

    Public Sub Dispose() Implements IDisposable.Dispose
        oProcess.Kill()
        oProcess.WaitForExit()
    End Sub

End Class
