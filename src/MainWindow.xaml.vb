Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.IO.Compression
Imports System.Windows

Class MainWindow

    ''' <summary>
    ''' Install folder that the upgrade extracts into. It is set from the command-line argument, or
    ''' by findInstall when that finds the program.
    ''' </summary>
    Dim strPath As String
    Dim strFilename As String = "Galvitec Player3.exe"
    Dim strDefaultLocation As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\Galvitec Player3 (Silkworm)"
    ''' <summary>
    ''' Reads the latest file version from the server, locates the install, then lets isUpgrade
    ''' decide whether Upgrade is enabled. If the server is unreachable, it stops before looking for
    ''' an install.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim jsonVersion As String = getWebRequest(My.Settings.UpdateServer & "/php/getversioninfo-installer.php")
        If jsonVersion <> Nothing Then
            Dim jArr As JArray = JArray.Parse(jsonVersion)
            ' The server sends an array of option_name/option_value pairs. Only appver and
            ' fileversion are used, and isUpgrade later parses the fileversion text.
            For Each jObj As JToken In jArr
                If jObj.SelectToken("option_name") = "appver" Then
                    tbLatestVersion.Text = "R" & CStr(jObj.SelectToken("option_value"))
                End If
                If jObj.SelectToken("option_name") = "fileversion" Then
                    tbFileVersion.Text = jObj.SelectToken("option_value")
                End If
            Next
        Else
            stsBar.Text = "Could not reach the update server"
            Exit Sub
        End If
        Dim strInstalledVersion As String
        Dim CommandLineArgs = Environment.GetCommandLineArgs
        ' The first element is this program's own path, so a length of 2 means exactly one
        ' argument. That argument is taken as the install folder and read without findInstall's
        ' checks.
        If CommandLineArgs.Length = 2 Then
            strPath = CommandLineArgs(1)
            strInstalledVersion = FileVersionInfo.GetVersionInfo(strPath + "\" + strFilename).FileVersion
            isUpgrade(strInstalledVersion)
        Else
            ' With no argument, the current directory is tried first, then the default Program
            ' Files (x86) folder.
            Dim strTrialPath = Environment.CurrentDirectory
            strInstalledVersion = findInstall(strTrialPath, strFilename)
            If strInstalledVersion <> "0" Then
                isUpgrade(strInstalledVersion)
            Else
                strTrialPath = strDefaultLocation
                strInstalledVersion = findInstall(strTrialPath, strFilename)
                If strInstalledVersion <> "0" Then
                    isUpgrade(strInstalledVersion)
                Else
                    stsBar.Text = "Silkworm is not installed in the default location," & Environment.NewLine & "please use the other upgrader or installer app!" & Environment.NewLine & strTrialPath
                    btnUpgrade.IsEnabled = False
                End If
            End If
        End If
    End Sub
    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Returns the executable's file version, or "0" when the folder is missing or reading the
    ''' version throws. strPath changes only on success.
    ''' </summary>
    Function findInstall(strProposedPath As String, strFilename As String)
        If Directory.Exists(strProposedPath) Then
            Try
                Dim strInstalledVersion = FileVersionInfo.GetVersionInfo(strProposedPath + "\" + strFilename).FileVersion
                strPath = strProposedPath
                findInstall = strInstalledVersion
            Catch ex As Exception
                findInstall = "0"
            End Try
        Else
            findInstall = "0"
        End If
    End Function
    ''' <summary>
    ''' Downloads the payload zip into the local application data folder, waits for the player to
    ''' close, extracts over the install folder, deletes the zip and reports the upgrade. Any
    ''' exception shows its full text.
    ''' </summary>
    Sub downloadUpdate(strUpdatePath As String)
        Dim client As New WebClient()
        Dim strFilename As String = "silkworm-upgrade-payload.zip"
        Try
            client.DownloadFile(My.Settings.UpdateServer & "/download/updater/" + strFilename,
                                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + strFilename)
            stsBar.Text = "Unzipping Upgrade..."
            Dim checkprocess() As Process
            checkprocess = Process.GetProcessesByName("Galvitec Player3")
            ' Each message box blocks until dismissed, then the process list is checked again.
            ' Extraction therefore starts only once no Galvitec Player3 process remains.
            Do While checkprocess.Length > 0
                MsgBox("Please close Silkworm to continue", , "Silkworm Updater")
                checkprocess = Process.GetProcessesByName("Galvitec Player3")
            Loop
            ' True lets files already in the install folder be overwritten.
            ZipFile.ExtractToDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) +
                               "\" + strFilename, strUpdatePath, True)
            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) +
                                    "\" + strFilename)
            stsBar.Text = "Upgrade complete"
            Dim myAssembly = Reflection.Assembly.GetEntryAssembly.GetName()
            ' The result is ignored. verInstalled and verLatest come from the last isUpgrade call.
            getWebRequest(My.Settings.UpdateServer & "/php/adddownloadlog.php?username=UPDATEAPP&from=" & verInstalled.ToString & "&to=" & verLatest.ToString & "&filename=" & myAssembly.Name)
            MsgBox("All done!", , "Silkworm Updater")
        Catch ex As Exception
            stsBar.Text = "Error updating"
            MsgBox("Error when updating!", , "Silkworm Updater")
            MsgBox(ex.ToString)
        End Try
    End Sub
    Dim verInstalled, verLatest As Version
    Sub isUpgrade(strInstalledVersion As String)
        verInstalled = New Version(strInstalledVersion)
        verLatest = New Version(tbFileVersion.Text)
        If verLatest > verInstalled Then
            stsBar.Text = "Upgrade available - Click Upgrade button" & Environment.NewLine & "[" & strPath & "]"

            btnUpgrade.IsEnabled = True
        Else
            stsBar.Text = "No upgrade available - Running latest version" & Environment.NewLine & "[" & strPath & "]"
            btnUpgrade.IsEnabled = False

        End If
    End Sub
    Private Sub btnUpgrade_Click(sender As Object, e As RoutedEventArgs) Handles btnUpgrade.Click
        downloadUpdate(strPath)
    End Sub

End Class
