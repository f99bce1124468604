' Stand-in for the web application that a task's ProcessXml URL names, a host program that cannot
' be had here. It serves rdProcess.aspx on localhost, on the port given on its command line, prints
' each call, and answers as the dispatcher expects without running anything.

''' <summary>
''' Answers "rdScheduler=OK" to a GET of .../rdProcess.aspx that carries an rdSchedulerKey and names
''' an existing log file in rdTaskLogFilename; otherwise one line that says which is missing.
''' </summary>
Module rdProcessWebApp

    Sub Main(ByVal sArgs As String())
        Dim oListener As New System.Net.HttpListener
        oListener.Prefixes.Add("http://localhost:" & sArgs(0) & "/")
        oListener.Start()
        Console.WriteLine("Serving rdProcess.aspx on http://localhost:" & sArgs(0) & "/")
        Do
            Dim oContext As System.Net.HttpListenerContext = oListener.GetContext()
            Dim oRequest As System.Net.HttpListenerRequest = oContext.Request
            Dim sAnswer As String = "Not found: " & oRequest.Url.AbsolutePath
            If oRequest.HttpMethod = "GET" AndAlso oRequest.Url.AbsolutePath.EndsWith("/rdProcess.aspx") Then
                Console.WriteLine(oRequest.Url.AbsolutePath & oRequest.Url.Query)
                If String.IsNullOrEmpty(oRequest.QueryString("rdSchedulerKey")) Then
                    sAnswer = "The rdSchedulerKey is missing."
                ElseIf Not System.IO.File.Exists(oRequest.QueryString("rdTaskLogFilename")) Then
                    sAnswer = "The log file named by rdTaskLogFilename is missing."
                Else
                    sAnswer = "rdScheduler=OK"
                End If
            Else
                oContext.Response.StatusCode = 404
            End If
            Dim aAnswer As Byte() = System.Text.Encoding.UTF8.GetBytes(sAnswer)
            oContext.Response.OutputStream.Write(aAnswer, 0, aAnswer.Length)
            oContext.Response.Close()
        Loop
    End Sub

End Module
