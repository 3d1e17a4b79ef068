' Runs App.exe as users do: with Deploy.dll in a new working folder, under Mono, with its own App.exe.config.
Public Module AppRunner
    Public ReadOnly Stubs As String = FindStubs()

    Private Function FindStubs() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder)
        End While
        Return Path.Combine(folder, "stubs")
    End Function

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ' Lays the sample framework files of stubs/framework in folder, with the Launcher stand-in.
    Public Sub LayFramework(folder As String)
        Dim source As String = Path.Combine(Stubs, "framework")
        For Each file As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target As String = folder & file.Substring(source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        IO.File.Copy(Path.Combine(Stubs, "Launcher", "Launcher.exe"), Path.Combine(folder, "Launcher.exe"))
    End Sub

    ' The files of folder, by their path inside it.
    Public Function FilesIn(folder As String) As IEnumerable(Of String)
        Return Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Select(Function(file) file.Substring(folder.Length + 1))
    End Function

    ' Runs App.exe in work with the shipped App.exe.config, its appSettings replaced by settings,
    ' and waits until it ends; address is the deploy service's, home the HOME it sees.
    Public Sub RunApp(work As String, settings As Dictionary(Of String, String), Optional address As String = Nothing, Optional home As String = Nothing)
        Dim built As String = AppDomain.CurrentDomain.BaseDirectory
        For Each name As String In {"App.exe", "Deploy.dll"}
            File.Copy(Path.Combine(built, name), Path.Combine(work, name), True)
        Next
        Dim config As XDocument = XDocument.Load(Path.Combine(built, "App.exe.config"))
        Dim appSettings As XElement = config.Root.Element("appSettings")
        appSettings.RemoveNodes()
        For Each setting In settings
            appSettings.Add(New XElement("add", New XAttribute("key", setting.Key), New XAttribute("value", setting.Value)))
        Next
        If address IsNot Nothing Then config.Descendants("endpoint").Single().SetAttributeValue("address", address)
        config.Save(Path.Combine(work, "App.exe.config"))

        Dim start As New ProcessStartInfo("mono", "App.exe") With {.WorkingDirectory = work, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("LD_LIBRARY_PATH") = Path.Combine(Stubs, "user32")
        If home IsNot Nothing Then
            start.EnvironmentVariables("HOME") = home
            start.EnvironmentVariables.Remove("XDG_CONFIG_HOME")
        End If
        Using app As Process = Process.Start(start)
            If Not app.WaitForExit(60000) Then
                app.Kill()
                Throw New TimeoutException("App.exe did not end: a dialog is open")
            End If
        End Using
    End Sub

    ' What the Launcher stand-in wrote beside itself in folder: the folder it was started in.
    Public Function LauncherStartedIn(folder As String) As String
        Dim file As String = Path.Combine(folder, "Launcher.txt")
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While (Not IO.File.Exists(file) OrElse New FileInfo(file).Length = 0) AndAlso watch.ElapsedMilliseconds < 30000
            Threading.Thread.Sleep(100)
        End While
        Return IO.File.ReadAllText(file)
    End Function
End Module
