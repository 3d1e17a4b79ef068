''' <summary>
''' Tests the path where App.exe downloads from a web service. StartService launches the service
''' under Mono on a free loopback port, serving the given folder, and the tests kill it in Finally.
''' The first test runs App.exe with a Client setting, the service address and its own HOME, and
''' expects the files in ApplicationData and Launcher started there. The second calls
''' ServiceClient.DownloadFileIfNeeded directly to check that a newer local copy is overwritten only
''' when forced.
''' </summary>
Public Class WebUpdateTests
    ' Starts the deploy service stand-in on a free loopback port, serving folder, and returns its address.
    Private Shared Function StartService(folder As String, ByRef service As Process) As String
        ' Port 0 lets the system pick a free port. The listener is stopped before the service
        ' starts, so that the service can bind that port itself.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim address As String = String.Format("http://127.0.0.1:{0}/Service.svc", CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
        listener.Stop()
        service = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2}", Path.Combine(Stubs, "DeployService", "DeployService.exe"), folder, address)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The first line the service prints is taken as the sign that it is listening; 30 seconds
        ' are allowed for it.
        Assert.True(service.StandardOutput.ReadLineAsync().Wait(30000), "the deploy service stand-in did not start")
        Return address
    End Function

    <Fact>
    Public Sub DownloadsEveryFileIntoApplicationDataAndStartsLauncherThere()
        Dim served As String = NewFolder()
        Dim framework As String = Path.Combine(served, "Sample", "_FrameworkRK")
        LayFramework(framework)
        Dim home As String = NewFolder()
        Dim work As String = NewFolder()
        Dim service As Process = Nothing
        Try
            ' RunApp sets HOME and clears XDG_CONFIG_HOME, so Mono's ApplicationData becomes
            ' home/.config, the root of the path checked below.
            RunApp(work, New Dictionary(Of String, String) From {{"Client", "Sample"}}, StartService(served, service), home)
        Finally
            If service IsNot Nothing Then service.Kill()
        End Try

        Dim local As String = Path.Combine(home, ".config", "DraroVo", "Sample", "_FrameworkRK")
        ' DraroVo.chm is only copied from the share.
        For Each name As String In FilesIn(framework).Where(Function(file) file <> "DraroVo.chm")
            Assert.Equal(File.ReadAllBytes(Path.Combine(framework, name)), File.ReadAllBytes(Path.Combine(local, name)))
        Next
        ' Launcher.txt lies beside the downloaded Launcher, yet it must name work, the folder it
        ' was started in.
        Assert.Equal(work, LauncherStartedIn(local))
    End Sub

    <Fact>
    Public Sub DownloadsOverANewerLocalCopyOnlyWhenForced()
        Dim served As String = NewFolder()
        ' Using the random folder name as the customer keeps this test's ApplicationData folder
        ' apart from any other.
        Dim customer As String = Path.GetFileName(served)
        Dim servedFile As String = Path.Combine(served, customer, "_FrameworkRK", "CustCommon.dll")
        Directory.CreateDirectory(Path.GetDirectoryName(servedFile))
        File.WriteAllText(servedFile, "served")
        ' The served file is a day older than the local one, so an unforced call should leave the
        ' local copy.
        File.SetLastWriteTimeUtc(servedFile, Date.UtcNow.AddDays(-1))
        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim localFile As String = Path.Combine(appData, "DraroVo", customer, "_FrameworkRK", "CustCommon.dll")
        Directory.CreateDirectory(Path.GetDirectoryName(localFile))
        File.WriteAllText(localFile, "local")
        Dim service As Process = Nothing
        Try
            Dim client As New ServiceClient(New BasicHttpBinding(), New EndpointAddress(StartService(served, service)))
            ' A failed call shows a dialog: wait for none longer than a minute.
            Assert.True(Task.Run(Sub() client.DownloadFileIfNeeded(customer, "CustCommon.dll")).Wait(60000))
            Assert.Equal("local", File.ReadAllText(localFile))
            Assert.True(Task.Run(Sub() client.DownloadFileIfNeeded(customer, "CustCommon.dll", True)).Wait(60000))
            Assert.Equal("served", File.ReadAllText(localFile))
        Finally
            If service IsNot Nothing Then service.Kill()
            ' This test uses the real ApplicationData of the test process, so its customer folder
            ' is removed there.
            Directory.Delete(Path.Combine(appData, "DraroVo", customer), True)
        End Try
    End Sub
End Class
