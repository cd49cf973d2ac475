' Serves a copy of the built example site with example/run, on a free loopback port.
' Its word list holds one word on every line, so that the answer is known.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Every line of the word list is this word, so it answers any picture drawn.
    ''' </summary>
    Public Const Word As String = "deneme"
    Public ReadOnly Url As String
    ''' <summary>
    ''' Made when the fixture is built and deleted with its contents in Dispose.
    ''' </summary>
    Private ReadOnly Site As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Server As Process

    Public Sub New()
        ' Four levels up from the test output folder is taken as the folder holding example.
        Dim root = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
        Dim example = Path.Combine(root, "example")
        FileIO.FileSystem.CopyDirectory(Path.Combine(example, "bin"), Path.Combine(Site, "bin"))
        File.Copy(Path.Combine(example, "Default.aspx"), Path.Combine(Site, "Default.aspx"))
        Directory.CreateDirectory(Path.Combine(Site, "images/capt"))
        Directory.CreateDirectory(Path.Combine(Site, "App_Data"))
        File.WriteAllLines(Path.Combine(Site, "App_Data/Kelimeler.txt"), Enumerable.Repeat(Word, 3))

        ' Port 0 lets the system choose a free port; the listener is stopped so the server can
        ' bind it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & "/"
        Server = Process.Start("bash", {Path.Combine(example, "run"), Site, port.ToString()})

        Using client As New HttpClient()
            ' Polls once a second, up to 120 times; connection errors surface as
            ' AggregateException from Result and are ignored.
            For i = 1 To 120
                Try
                    If client.GetAsync(Url).Result.IsSuccessStatusCode Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
        Dispose()
        Throw New TimeoutException("The example site did not answer at " & Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends the default signal to the bash process and waits for it, so the copied site is no
        ' longer served when it is deleted.
        Process.Start("kill", Server.Id.ToString()).WaitForExit()
        Server.WaitForExit()
        Directory.Delete(Site, True)
    End Sub
End Class
