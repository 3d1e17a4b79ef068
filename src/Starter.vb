Imports System.IO
Imports System.Windows.Forms
Imports System.Configuration
Imports FenveZa.ServiceClient

Namespace FenveZa
    ''' <summary>
    ''' Entry point of the program: it prepares the UI environment, runs configured shell commands,
    ''' clears old backups, brings the framework files up to date from either a web profile or a
    ''' network path, and then starts Launcher.exe.
    ''' </summary>
    Class Starter
        ''' <summary>
        ''' SetProcessDPIAware exists only on Windows Vista and later, so Main calls it only when
        ''' the OS major version is 6 or higher.
        ''' </summary>
        Private Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean
        ''' <summary>
        ''' Any exception from the steps below is shown with its full stack trace in an error box,
        ''' and the process then ends without starting the launcher.
        ''' </summary>
        <STAThread()> _
        Shared Sub Main(ByVal arguments() As String)
            Try
                If System.Environment.OSVersion.Version.Major >= 6 Then
                    SetProcessDPIAware()
                End If
                Application.EnableVisualStyles()
                ' This must run before any window is created, or WinForms throws, so it stays
                ' ahead of every step that can open a message box.
                Application.SetCompatibleTextRenderingDefault(False)

                ' Shell commands run before any file is copied, so they see the previous set of
                ' files.
                ExecuteShellCmd()

                CleanBackupFolder()
                ' The web source is chosen only when the "Client" key exists with exactly one
                ' value; a missing key or several values fall through to the network copy.
                If Not ConfigurationManager.AppSettings.GetValues("Client") Is Nothing AndAlso ConfigurationManager.AppSettings.GetValues("Client").Length = 1 Then
                    DownloadFromWeb(force:=True)
                Else
                    DownloadFromLocalNetwork()
                End If

            Catch ex As Exception
                MessageBox.Show(ex.ToString(), "DraroVo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the plain "ShellCmd" key first, then "ShellCmd0", "ShellCmd1" and so on, stopping
        ''' at the first missing index, so with keys 0, 1 and 3 the command under 3 never runs.
        ''' </summary>
        Private Shared Sub ExecuteShellCmd()
            Dim idx As Integer = 0
            Dim key As String = "ShellCmd"
            If ConfigurationManager.AppSettings.GetValues(key) IsNot Nothing Then
                ' Only the first value of each key is used; the command runs hidden, and Shell
                ' waits at most 1000 ms for it before moving on.
                Shell(CmdText(ConfigurationManager.AppSettings.GetValues(key)(0)), AppWinStyle.Hide, True, 1000)
            End If
            key = String.Format("ShellCmd{0}", idx)
            While ConfigurationManager.AppSettings.GetValues(key) IsNot Nothing
                Shell(CmdText(ConfigurationManager.AppSettings.GetValues(key)(0)), AppWinStyle.Hide, True, 1000)
                idx = idx + 1
                key = String.Format("ShellCmd{0}", idx)
            End While
        End Sub

        ''' <summary>
        ''' Only the exact, case-sensitive token %WINDIR% is expanded to the Windows folder; other
        ''' environment tokens are passed through unchanged.
        ''' </summary>
        Private Shared Function CmdText(cmd As String) As String
            If cmd.Contains("%WINDIR%") Then
                cmd = cmd.Replace("%WINDIR%", Environment.GetFolderPath(Environment.SpecialFolder.Windows))
            End If
            Return (cmd)
        End Function

        ''' <summary>
        ''' Main passes force as True, so every request is made with the force flag set rather than
        ''' relying on the client's own check.
        ''' </summary>
        Private Shared Sub DownloadFromWeb(force As Boolean)
            Dim locales As New List(Of String)
            locales.Add("bg")
            locales.Add("en-US")

            ' The single "Client" value is the profile name for every download and is also a
            ' folder in the launch path below.
            Dim sProfile As String = ConfigurationManager.AppSettings.GetValues("Client")(0)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "RKbaseCommon.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "RKbaseControlLib.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "CustCommon.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "Newtonsoft.Json.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "RKbaseFiscDev.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "OxyPlot.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "OxyPlot.Wpf.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "Launcher.exe.config", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "Launcher.exe", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "ReportViewer.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "Ionic.Zip.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "DocumentFormat.OpenXml.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "ClosedXML.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "Itenso.TimePeriod.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "FastMember.Signed.dll", force)
            GlobalDeployClient.DownloadFileIfNeeded(sProfile, "Newtonsoft.Json.dll", force)

            For Each locale As String In locales
                ' Satellite resource names are requested as "locale\file", for example
                ' "bg\Launcher.resources.dll".
                GlobalDeployClient.DownloadFileIfNeeded(sProfile, String.Format("{0}\RKbaseControlLib.resources.dll", locale), force)
                GlobalDeployClient.DownloadFileIfNeeded(sProfile, String.Format("{0}\CustCommon.resources.dll", locale), force)
                GlobalDeployClient.DownloadFileIfNeeded(sProfile, String.Format("{0}\RKbaseCommon.resources.dll", locale), force)
                GlobalDeployClient.DownloadFileIfNeeded(sProfile, String.Format("{0}\Launcher.resources.dll", locale), force)
            Next

            Dim sEnvPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ' The launcher is started from the roaming application data folder, e.g.
            ' ...\AppData\Roaming\DraroVo\<profile>\_FrameworkRK\Launcher.exe, not from the
            ' current directory.
            Process.Start(Path.Combine(sEnvPath, "DraroVo", sProfile, "_FrameworkRK", "Launcher.exe"))
        End Sub

        Private Shared Sub DownloadFromLocalNetwork()
            ' A missing "FM_Path" key makes GetValues return Nothing, and the resulting exception
            ' ends in Main's error box.
            Dim sPathToFramework As String = ConfigurationManager.AppSettings.GetValues("FM_Path")(0)
            ' The trailing backslash lets plain concatenation build paths, so "\\srv\fw" plus
            ' "OxyPlot.dll" becomes "\\srv\fw\OxyPlot.dll".
            If Not sPathToFramework.EndsWith("\") Then
                sPathToFramework &= "\"
            End If

            Dim locales As New List(Of String)
            locales.Add("bg")
            locales.Add("en-US")
            ' Destination names are relative, so files land in the current directory, which is
            ' where the launcher is started from at the end.
            ProcessFile(sPathToFramework & "RKbaseCommon.dll", "RKbaseCommon.dll")
            ProcessFile(sPathToFramework & "RKbaseControlLib.dll", "RKbaseControlLib.dll")
            ProcessFile(sPathToFramework & "CustCommon.dll", "CustCommon.dll")
            ProcessFile(sPathToFramework & "RKbaseFiscDev.dll", "RKbaseFiscDev.dll")
            ProcessFile(sPathToFramework & "OxyPlot.dll", "OxyPlot.dll")
            ProcessFile(sPathToFramework & "OxyPlot.Wpf.dll", "OxyPlot.Wpf.dll")
            ProcessFile(sPathToFramework & "DraroVo.chm", "DraroVo.chm")
            ProcessFile(sPathToFramework & "DocumentFormat.OpenXml.dll", "DocumentFormat.OpenXml.dll")
            ProcessFile(sPathToFramework & "ClosedXML.dll", "ClosedXML.dll")
            ProcessFile(sPathToFramework & "FastMember.Signed.dll", "FastMember.Signed.dll")
            ProcessFile(sPathToFramework & "Itenso.TimePeriod.dll", "Itenso.TimePeriod.dll")
            ProcessFile(sPathToFramework & "Newtonsoft.Json.dll", "Newtonsoft.Json.dll")
            ProcessFile(sPathToFramework & "Launcher.exe.config", "Launcher.exe.config")
            ProcessFile(sPathToFramework & "Launcher.exe", "Launcher.exe")
            ProcessFile(sPathToFramework & "ReportViewer.dll", "ReportViewer.dll")

            For Each locale As String In locales
                ' Passing the locale as subfolder makes ProcessFile create, e.g., "bg" before
                ' copying into it.
                ProcessFile(sPathToFramework & String.Format("{0}\RKbaseControlLib.resources.dll", locale), String.Format("{0}\RKbaseControlLib.resources.dll", locale), subfolder:=locale)
                ProcessFile(sPathToFramework & String.Format("{0}\CustCommon.resources.dll", locale), String.Format("{0}\CustCommon.resources.dll", locale), subfolder:=locale)
                ProcessFile(sPathToFramework & String.Format("{0}\RKbaseCommon.resources.dll", locale), String.Format("{0}\RKbaseCommon.resources.dll", locale), subfolder:=locale)
                ProcessFile(sPathToFramework & String.Format("{0}\Launcher.resources.dll", locale), String.Format("{0}\Launcher.resources.dll", locale), subfolder:=locale)
            Next

            Process.Start(Path.Combine(Environment.CurrentDirectory(), "Launcher.exe"))

        End Sub

        ''' <summary>
        ''' A missing source is skipped silently; failures on one file are shown as warnings and the
        ''' caller continues with the next file.
        ''' </summary>
        Private Shared Sub ProcessFile(ByVal sourceFile As String, ByVal destFile As String, Optional ByVal subfolder As String = "")
            'To speed up the update process we first check the last write time, and copy the file only if it differs
            Dim sourceExists As Boolean = File.Exists(sourceFile)
            Dim destExists As Boolean = File.Exists(destFile)
            Dim sourceTime As DateTime
            If sourceExists Then
                sourceTime = File.GetLastWriteTime(sourceFile)
            End If
            Dim destTime As DateTime
            If destExists Then
                destTime = File.GetLastWriteTime(destFile)
            End If
            If sourceExists Then
                ' Any difference in last write time triggers a copy, so an older source also
                ' replaces a newer destination.
                If (Not destExists OrElse (sourceTime <> destTime)) Then
                    ' File.Copy does not create directories, so the locale folder is made first,
                    ' relative to the current directory.
                    If Not String.IsNullOrEmpty(subfolder) AndAlso Not Directory.Exists(subfolder) Then
                        Directory.CreateDirectory(subfolder)
                    End If
                    Try
                        File.Copy(sourceFile, destFile, True)
                    Catch ex As IOException
                        Try
                            ' When the copy fails with an IOException, the existing file is moved
                            ' into the backup folder under a time-stamped name and the copy is
                            ' tried once more.
                            File.Move(destFile, TimeStampFile(destFile, True))
                            File.Copy(sourceFile, destFile, True)
                        Catch eex As Exception
                            MessageBox.Show(eex.Message, "DraroVo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End Try
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "DraroVo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End Try

                End If
            End If

        End Sub

        ''' <summary>
        ''' Builds a new name in the same directory, or in its "backup" subfolder when
        ''' useBackupFolder is True, e.g. "bg\Launcher.resources.dll" becomes
        ''' "bg\backup\&lt;stamp&gt;_Launcher.resources.dll".
        ''' </summary>
        Private Shared Function TimeStampFile(ByVal file As String, ByVal useBackupFolder As Boolean) As String
            Dim filepart As String = Path.GetFileNameWithoutExtension(file)
            Dim pathpart As String = Path.GetDirectoryName(file)
            Dim extenspart As String = Path.GetExtension(file)

            If useBackupFolder Then
                pathpart = Path.Combine(pathpart, "backup")
                If Not Directory.Exists(pathpart) Then
                    Directory.CreateDirectory(pathpart)
                End If

            End If
            ' The stamp uses month-day-year_hour.minute.second; hh is a 12-hour clock with no
            ' AM/PM marker.
            Return (Path.Combine(pathpart, String.Format("{0:MM-dd-yy_hh.mm.ss}_{1}{2}", DateTime.Now, filepart, extenspart)))
        End Function

        ''' <summary>
        ''' Only the "backup" folder in the current directory is emptied; backup folders under
        ''' locale subfolders are left as they are.
        ''' </summary>
        Private Shared Sub CleanBackupFolder()

            If Directory.Exists("backup") Then
                For Each fn As String In Directory.GetFiles("backup")
                    Try
                        ' Delete errors are ignored, so a file that is still locked stays and is
                        ' tried again on the next start.
                        File.Delete(fn)
                    Catch ex As Exception

                    End Try
                Next
            End If

        End Sub

    End Class
End Namespace
