Imports System.IO

''' <summary>
''' The program started as the README starts it, as its own process, from a folder of its own that
''' holds a copy of the build and a settings file changed for the test. Disposing stops it.
''' </summary>
Public Class rdSchedulerProgram
    Implements IDisposable

    Public ReadOnly sFolder As String = Path.Combine(Path.GetTempPath(), "rdScheduler-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly domSettings As New Xml.XmlDocument
    Private ReadOnly oProcess As Process

    ''' <summary>
    ''' subChangeSettings gets the shipped settings; the API port is set to a free one.
    ''' </summary>
    Public Sub New(Optional ByVal subChangeSettings As Action(Of Xml.XmlDocument) = Nothing)
        Directory.CreateDirectory(sFolder)
        For Each sFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(sFile, Path.Combine(sFolder, Path.GetFileName(sFile)))
        Next
        domSettings.Load(Path.Combine(sFolder, "rdSchedulerSettings.xml"))
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        CType(domSettings.SelectSingleNode("/Setting/RemoteApi"), Xml.XmlElement).SetAttribute("Port", CType(oListener.LocalEndpoint, Net.IPEndPoint).Port)
        oListener.Stop()
        If Not IsNothing(subChangeSettings) Then subChangeSettings(domSettings)
        domSettings.Save(Path.Combine(sFolder, "rdSchedulerSettings.xml"))

        oProcess = Process.Start(New ProcessStartInfo("mono", Path.Combine(sFolder, "rdSchedulerApiServer.exe")) With {.UseShellExecute = False})
        Dim dtGiveUp As Date = Now.AddSeconds(30)
        Do
            Try
                Using oClient As New Net.Sockets.TcpClient("localhost", Port)
                End Using
                Exit Do
            Catch ex As Net.Sockets.SocketException
                If Now > dtGiveUp OrElse oProcess.HasExited Then Throw New Exception("The program did not start.", ex)
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public ReadOnly Property Port As String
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

    Public Sub Dispose() Implements IDisposable.Dispose
        oProcess.Kill()
        oProcess.WaitForExit()
        Directory.Delete(sFolder, True)
    End Sub

End Class
