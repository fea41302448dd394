Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Globalization
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Updater form that works in the background once loaded. It stops running instances, reads the
''' install path and options from the local-machine registry, deletes the installed executable and
''' its "fr" folder, downloads a release zip into a temporary folder, extracts it beside the old
''' executable and relaunches it. The process ends with End on success and on most failures.
''' </summary>
Public Class ObreRix

    ''' <summary>
    ''' The host part of both release URLs can be swapped at runtime by the ReleaseServer registry
    ''' value; the zip is saved under the fixed file name below inside a fresh temporary folder.
    ''' </summary>
    Const STABLE_RELEASE_URL As String = "https://rallatix.com/freeupdater/RallaTix.zip"
    Const BETA_RELEASE_URL As String = "https://rallatix.com/freeupdater/RallaTixBeta.zip"
    Const LATEST_RELEASE_FILENAME As String = "PMPHomeUpdater.zip"

    Private Property DisableLogFile As Boolean = False
    Private Property DownloadUrl As String = STABLE_RELEASE_URL
    ''' <summary>
    ''' Full path of the installed executable, read from the registry PATH value; it is both the
    ''' file deleted before the update and the program started after it.
    ''' </summary>
    Private Property LastRunPath As String = String.Empty
    Private Property RallaTixLogFolder As String
    Private Property RallaTixLogFileName As String
    Private Property RallaTixLogFile As String
    Private Property RunSilent As Boolean = False

    ''' <summary>
    ''' Until the registry options are read, logging goes to a default log file in this program's
    ''' own directory.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        RallaTixLogFolder = My.Application.Info.DirectoryPath
        RallaTixLogFileName = "RallaTix.log"
        RallaTixLogFile = Path.Combine(RallaTixLogFolder, RallaTixLogFileName)
    End Sub

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The whole update runs on the background worker so the form's load is not blocked.
        SelfUpdateBGWorker.RunWorkerAsync()
    End Sub

    Private Sub SelfUpdateBGWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles SelfUpdateBGWorker.DoWork
        Control.CheckForIllegalCrossThreadCalls = False

        Try
            ' The work runs on a worker thread, so the opacity change is marshalled to the UI
            ' thread; /SILENT hides the form entirely.
            If (Command().ToUpper().Contains("/SILENT")) Then Me.Invoke(Sub() Me.Opacity = 0)
            ' Either switch sets RunSilent before the registry is read, so its message boxes are
            ' already suppressed; the match is on the upper-cased whole command line, so "/silent"
            ' or "/Auto" also count.
            If (Command().ToUpper().Contains("/SILENT") Or Command().ToUpper().Contains("/AUTO")) Then RunSilent = True
        Catch ex As Exception
        End Try

        ' Both channel executables are stopped so their files are not in use when the current
        ' release is deleted and overwritten.
        KillRunningProcess("RallaTix")
        KillRunningProcess("RallaTixBeta")

        ' The order matters: this sets LastRunPath, the log location and DownloadUrl, which every
        ' later step uses, and it ends the process if the registry cannot be read.
        SetOptionsFromRegistry()

        '' Remove the current Release
        DeleteCurrentRelease(LastRunPath)

        Try
            '' Get User Temp Folder
            Dim usertempfolder As DirectoryInfo = GetTemporaryFolder()
            ' The zip goes into a randomly named subfolder, which is removed as a whole after
            ' extraction.
            Dim downloadFile As String = Path.Combine(usertempfolder.FullName, LATEST_RELEASE_FILENAME)

            '' Obtain the folder where we want to place the Release
            Dim LastRunFolder = New FileInfo(LastRunPath).Directory

            '' Download get latest release
            DownloadLatestRelease(DownloadUrl, downloadFile)

            '' Unzip the latest release
            UnpackLatestRelease(downloadFile, LastRunFolder)

            '' Delete the temporary release folder
            DeleteFolder(usertempfolder)

            '' Launch the latest release
            LaunchLatestRelease()

        Catch ex As Exception
            Log($"An error occured when downloading the latest RallaTix Update. You can download the latest version from https://rallatix.com. Error: {ex.Message}")
            ' In silent or auto mode the failure is only logged and the process ends without a
            ' dialog.
            If RunSilent = True Then End
            MsgBox($"An error occured when downloading the latest RallaTix Update. You can download the latest version from https://rallatix.com. {vbCrLf}{vbCrLf}Error: {ex.Message}", MsgBoxStyle.Exclamation, "RallaTix Updater")
            End
        End Try
    End Sub

    ' <summary>
    ' Download the latest release from the specified Url and save to destination file
    ' </summary>
    Private Sub DownloadLatestRelease(ByVal url As String, ByVal destinationFile As String)
        ' TLS 1.2 is set for the whole process before the WebClient connects.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Using downloadClient As WebClient = New WebClient
            ' The user-agent carries this updater's assembly version.
            downloadClient.Headers.Add("user-agent", $"RallaTix Self Updater {My.Application.Info.Version.ToString}")

            Log($"Starting download of {url} to {destinationFile}")
            ' DownloadFile blocks the worker thread until the file is written, and it throws on
            ' network or HTTP errors; the caller's Try handles that.
            downloadClient.DownloadFile(New Uri(url), destinationFile)
        End Using

        Log("Download complete")
    End Sub

    ' <summary>
    ' Unpack Latest Release.
    '       1. Extracts all files within the .zip to ${destinationFolder}
    '       2. Only main program language (en) and the current ui language are retained
    '          all other languages are removed
    ' </summary>
    Private Sub UnpackLatestRelease(ByVal sourceFile As String, ByVal destinationFolder As DirectoryInfo)
        '' Unzip the new release to the destination folder
        ZipFile.ExtractToDirectory(sourceFile, destinationFolder.FullName)

        '' Only retain the main program language (en) and the current ui language
        Dim culture As CultureInfo = CultureInfo.CurrentUICulture
        ' Parent.Name is the neutral language, e.g. "fr-CA" gives "fr" and the folder is kept,
        ' while "en-US" gives "en" and the freshly extracted "fr" folder is deleted.
        If String.Compare(culture.Parent.Name, "fr", True) <> 0 Then
            DeleteFolder(New DirectoryInfo(Path.Combine(destinationFolder.FullName, "fr")))
        End If
    End Sub

    ' <summary>
    ' Launch the latest RallaTix Release passing any command line parameters passed to this process
    ' to the new process that will be launched
    ' </summary>
    Private Sub LaunchLatestRelease()
        ' Whether the start succeeds or fails, the line after this Try ends the process.
        Try
            Log($"Starting: {LastRunPath} {Command()}")
            ' The updater's own command line is passed through unchanged, so /SILENT or /AUTO
            ' reach the relaunched program.
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(LastRunPath, Command())
            startInfo.UseShellExecute = False
            Process.Start(startInfo)
            Log("RallaTix Self Updater complete now closing")
        Catch ex As Exception
            Log($"An error occured while launching {LastRunPath}. You can download the latest version from https://rallatix.com. Error: {ex.Message}")
            If RunSilent = True Then End
            MsgBox($"An error occured while launching {LastRunPath}. You can download the latest version from https://rallatix.com. {vbCrLf}{vbCrLf}Error: {ex.Message}", MsgBoxStyle.Exclamation, "RallaTix Updater")
        End Try
        End
    End Sub

    ''' <summary>
    ''' The deletion is tried twice; failures are only logged, so the update continues even if the
    ''' old files remain.
    ''' </summary>
    Private Sub DeleteCurrentRelease(ByVal filePath As String)
        Dim currentReleaseFolder = New FileInfo(filePath).Directory

        Try
            DeleteCurrentRelease(filePath, currentReleaseFolder)
        Catch ex As Exception
            Log($"Attempt 1 to delete {filePath} failed. Error: {ex.Message}")
            Try
                DeleteCurrentRelease(filePath, currentReleaseFolder)
            Catch ex2 As Exception
                Log($"Attempt 2 to delete {filePath} failed. Error: {ex2.Message}")
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Removes the executable, then the "fr" subfolder beside it; DeleteFolder swallows its own
    ''' errors, so only a failed file deletion triggers the caller's retry.
    ''' </summary>
    Private Sub DeleteCurrentRelease(ByVal filePath As String, ByVal currentReleaseFolder As DirectoryInfo)
        DeleteFile(filePath)
        Dim cultureFolder As String = Path.Combine(currentReleaseFolder.FullName, "fr")
        DeleteFolder(New DirectoryInfo(cultureFolder))
    End Sub

    Private Sub DeleteFile(ByVal filePath As String)
        If File.Exists(filePath) Then
            Log($"Deleting current RallaTix File: {filePath}")
            File.Delete(filePath)
            Log("Deletion successful")
            ' After a file is actually deleted, the thread waits one second before continuing.
            Thread.Sleep(1000)
        End If
    End Sub

    ''' <summary>
    ''' Recursive delete of the whole tree; a missing folder is a no-op and any error is ignored.
    ''' </summary>
    Private Sub DeleteFolder(ByVal folder As DirectoryInfo)
        Try
            If folder.Exists Then
                folder.Delete(True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetOptionsFromRegistry()
        ' <summary>
        ' 1. Determine current running location for RallaTix
        ' 2. Determine options set by the adminstrator regarding
        '       a. disabling log file
        '       b. log file folder
        '       c. whether to update to the Stable/Beta channel
        Try
            ' The default registry view is used, so on 64-bit Windows a 32-bit build reads the
            ' redirected 32-bit view of SOFTWARE.
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default)
                Using rallatixRegistryKey As RegistryKey = baseKey.OpenSubKey("SOFTWARE\RallaTix")
                    If Not rallatixRegistryKey Is Nothing Then
                        ' A missing PATH value makes ToString throw; the outer Catch logs it, may
                        ' show a message, and ends the process.
                        LastRunPath = rallatixRegistryKey.GetValue("PATH").ToString()
                        Using optionsRegistryKey As RegistryKey = rallatixRegistryKey.OpenSubKey("Options")
                            If Not optionsRegistryKey Is Nothing Then
                                ' Options are compared as strings, so a DWORD 1 and a string "1"
                                ' both enable the option; any other value leaves the default.
                                If optionsRegistryKey.GetValue("DisableLogs", "").ToString = "1" Then DisableLogFile = True

                                ' The file name changes here, but RallaTixLogFile is only rebuilt
                                ' in the LogPath branches below, so the new name takes effect only
                                ' if one of them runs.
                                If optionsRegistryKey.GetValue("AppendComputerNameToLog", "").ToString = "1" Then RallaTixLogFileName = $"RallaTix-{My.Computer.Name}.log"

                                Try
                                    Dim logPath As String = optionsRegistryKey.GetValue("LogPath", "").ToString
                                    ' An existing LogPath wins; otherwise the folder of the
                                    ' installed executable is used if it exists, and otherwise the
                                    ' default from the constructor stays.
                                    If System.IO.Directory.Exists(logPath) Then
                                        RallaTixLogFolder = logPath
                                        RallaTixLogFile = Path.Combine(RallaTixLogFolder, RallaTixLogFileName)
                                    Else
                                        ' Removes the executable's file name from the path to get
                                        ' its folder; the match is case-sensitive, so a
                                        ' differently cased or named path is left as is and fails
                                        ' the Exists check.
                                        Dim rallatixFolder As String = Replace(LastRunPath, "\RallaTix.exe", "")
                                        If System.IO.Directory.Exists(rallatixFolder) Then
                                            RallaTixLogFolder = rallatixFolder
                                            RallaTixLogFile = Path.Combine(RallaTixLogFolder, RallaTixLogFileName)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try

                                Log($"RallaTix Self Updater {My.Application.Info.Version.ToString} Started")

                                ' The beta URL is used only when EnableBeta is "1"; otherwise the
                                ' stable default stays.
                                If optionsRegistryKey.GetValue("EnableBeta", "").ToString = "1" Then
                                    Log("Beta Channel is enabled")
                                    DownloadUrl = BETA_RELEASE_URL
                                Else
                                    Log("Beta Channel not enabled")
                                End If
                            Else
                                Log($"RallaTix Self Updater {My.Application.Info.Version.ToString} Started")
                                Log("Couldn't find RallaTix Options registry key will update to latest stable version")
                            End If

                            ' Only the host prefix is replaced, keeping the path; when
                            ' ReleaseServer is absent its default equals the prefix, so the URL
                            ' stays unchanged.
                            DownloadUrl = Replace(DownloadUrl, "https://rallatix.com", rallatixRegistryKey.GetValue("ReleaseServer", "https://rallatix.com").ToString)
                            Log($"Download URL: {DownloadUrl}")
                        End Using
                    Else
                        ' Unable to locate the appropriate registry key
                        Log("Unable to locate RallaTix registry key on the local machine. You can download the latest version from rallatix.com")
                        ' Without the product key there is no install path, so the updater stops
                        ' here, with a dialog only when not silent.
                        If RunSilent = False Then MsgBox("Unable to locate RallaTix registry key on the local machine. You can download the latest version from https://rallatix.com.", MsgBoxStyle.Exclamation, "RallaTix Updater")
                        End
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log($"An error occured when accessing the registry. Error: {ex.Message}")
            If RunSilent = False Then MsgBox($"An error occured when accessing the registry. You can download the latest version from https://rallatix.com. {vbCrLf}{vbCrLf}Error: {ex.Message}", MsgBoxStyle.Exclamation, "RallaTix Updater")
            End
        End Try
    End Sub

    Private Sub KillRunningProcess(ByVal processName As String)
        Try
            For Each RunningProcess In Process.GetProcessesByName(processName)
                Log($"Killing Process: {RunningProcess.ProcessName}")
                ' Kill is asynchronous; the one-second pause gives the process time to exit before
                ' the next step.
                RunningProcess.Kill()
                Thread.Sleep(1000)
            Next
        Catch ex As Exception
            ' One failure stops killing the remaining processes of that name.
            Log($"Error killing process [{processName}]: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Logging never throws. Before the registry is read it writes to the default folder, and once
    ''' DisableLogs is set it writes nothing.
    ''' </summary>
    Private Sub Log(ByVal LogText As String)
        ' <summary>
        ' Log the specified ${logText} to the internal ${RallaTixLogFile}
        ' </summary>
        Try
            If Not DisableLogFile Then
                ' Check to see if the logging directory exists, and if not attempt to create it.
                If Not My.Computer.FileSystem.DirectoryExists(RallaTixLogFolder) Then My.Computer.FileSystem.CreateDirectory(RallaTixLogFolder)

                ' If we have any Error in creating a log file, ignore and continue
                Using writer As New StreamWriter(RallaTixLogFile, True)
                    ' The file is opened in append mode for each line and created if missing; the
                    ' timestamp uses the current culture's format.
                    writer.WriteLine(String.Format("{0} - {1}", Now.ToString, LogText))
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetTemporaryFolder() As DirectoryInfo
        ' <summary>
        ' Return a temporary folder where we will download and unpack the latest release
        ' </summary>
        Dim temporaryPath As String = Path.Combine(If(Environment.GetEnvironmentVariable("Temp", EnvironmentVariableTarget.Machine), Path.GetTempPath()), Path.GetRandomFileName().Substring(0, 8))
        Dim temporaryFolder As DirectoryInfo = New DirectoryInfo(temporaryPath)
        ' Create throws if the path cannot be made, which the caller's Try treats as a failed
        ' download.
        temporaryFolder.Create()
        Return temporaryFolder
    End Function

End Class
