''' <summary>
''' Tests the path where App.exe copies from a share: each test lays sample framework files in a new
''' share folder, points FM_Path at it, runs App.exe in a new work folder and checks the result. The
''' first test checks that the ShellCmd commands run before the copy, that backup is emptied and
''' that the share's files arrive byte for byte. The second checks that a file is copied only when
''' its write time differs from the share's, and that files absent on the share are skipped. Both
''' then read Launcher.txt to confirm Launcher started in work.
''' </summary>
Public Class ShareUpdateTests
    <Fact>
    Public Sub RunsTheCommandsEmptiesBackupCopiesTheShareAndStartsLauncher()
        Dim share As String = NewFolder()
        LayFramework(share)
        ' The commands lay these on the share: they are copied only if the commands run before the copy.
        Dim laidByCommands As String() = {"DraroVo.chm", "ClosedXML.dll", "ReportViewer.dll"}
        For Each name As String In laidByCommands
            File.Delete(Path.Combine(share, name))
        Next
        Dim work As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(work, "backup"))
        ' This file must be gone after the run, which shows that backup is emptied.
        File.WriteAllText(Path.Combine(work, "backup", "RKbaseCommon.dll"), "old")

        ' Each ShellCmd setting touches one file deleted above, so that file reaches work only if
        ' its command ran before the copy.
        RunApp(work, New Dictionary(Of String, String) From {
            {"FM_Path", share},
            {"ShellCmd", "touch " & Path.Combine(share, laidByCommands(0))},
            {"ShellCmd0", "touch " & Path.Combine(share, laidByCommands(1))},
            {"ShellCmd1", "touch " & Path.Combine(share, laidByCommands(2))}})

        Assert.Empty(Directory.GetFiles(Path.Combine(work, "backup")))
        ' Ionic.Zip.dll is only downloaded from the web service.
        For Each name As String In FilesIn(share).Where(Function(file) file <> "Ionic.Zip.dll")
            ' Contents are compared byte for byte, so a file that exists but was only partly
            ' copied still fails.
            Assert.Equal(File.ReadAllBytes(Path.Combine(share, name)), File.ReadAllBytes(Path.Combine(work, name)))
        Next
        Assert.All(laidByCommands, Sub(name) Assert.True(File.Exists(Path.Combine(work, name)), name))
        Assert.Equal(work, LauncherStartedIn(work))
    End Sub

    <Fact>
    Public Sub CopiesOnlyFilesWhoseWriteTimeDiffersAndSkipsThoseMissingOnTheShare()
        Dim share As String = NewFolder()
        LayFramework(share)
        ' Without OxyPlot.dll on the share, work must end without it, and the run must still reach
        ' Launcher.
        File.Delete(Path.Combine(share, "OxyPlot.dll"))
        Dim work As String = NewFolder()
        For Each name As String In {"RKbaseCommon.dll", "CustCommon.dll"}
            File.WriteAllText(Path.Combine(work, name), "local")
        Next
        ' The share's CustCommon.dll keeps the time it was laid at.
        For Each file As String In {Path.Combine(share, "RKbaseCommon.dll"), Path.Combine(work, "RKbaseCommon.dll"), Path.Combine(work, "CustCommon.dll")}
            ' RKbaseCommon.dll gets the same write time on both sides, so it should stay as is,
            ' while CustCommon.dll's time differs from the share's and it should be replaced.
            IO.File.SetLastWriteTime(file, New Date(2026, 1, 1))
        Next

        RunApp(work, New Dictionary(Of String, String) From {{"FM_Path", share}})

        Assert.Equal("local", File.ReadAllText(Path.Combine(work, "RKbaseCommon.dll")))
        Assert.Equal(File.ReadAllText(Path.Combine(share, "CustCommon.dll")), File.ReadAllText(Path.Combine(work, "CustCommon.dll")))
        Assert.False(File.Exists(Path.Combine(work, "OxyPlot.dll")))
        Assert.Equal(work, LauncherStartedIn(work))
    End Sub
End Class
