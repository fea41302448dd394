Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Threading
Imports Xunit

' Each test runs the built ObreRix.exe as its own process under Mono, with HKLM in a folder of its own, an installed
' old release, and stubs/ReleaseServer serving the stable and beta zips of stubs/RallaTix on 127.0.0.1.
' The log beside ObreRix.exe is shared, so the tests stay in this one class and never run at once.
Public Class ObreRixTests
    Implements IDisposable

    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A fresh random folder under the system temp path for each test instance; the install, temp,
    ''' registry, server, release and log folders all live under it, so Dispose can remove
    ''' everything with one recursive delete.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly Install As String = Path.Combine(Work, "install")
    Private ReadOnly Temp As String = Directory.CreateDirectory(Path.Combine(Work, "temp")).FullName
    ''' <summary>
    ''' Set by Prepare; it stays 0 in tests that never call it.
    ''' </summary>
    Private Port As Integer
    ''' <summary>
    ''' Every process launched through Start is kept here so that Dispose can end it.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    ''' <summary>
    ''' Each process is killed if still running and then waited on, so nothing launched from Work is
    ''' still running when the folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running In Started
            If Not running.HasExited Then running.Kill()
            running.WaitForExit()
        Next
        Directory.Delete(Work, True)
    End Sub

    Private Sub SetRegistry(key As String, ParamArray values() As String)
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Work, "registry", "LocalMachine", "software", "rallatix", key)).FullName
        Call New XElement("values", values.Select(Function(v) New XElement("value", New XAttribute("name", v.Split("="c)(0)), New XAttribute("type", "string"), v.Substring(v.IndexOf("="c) + 1)))).Save(Path.Combine(folder, "values.xml"))
    End Sub

    ''' <summary>
    ''' Standard output is redirected so that the caller can read what the process prints.
    ''' </summary>
    Private Function Start(fileName As String, arguments As String) As Process
        Dim startInfo As New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Started.Add(Process.Start(startInfo))
        Return Started.Last()
    End Function

    ' An installed old release, the release server with the stable and beta zips (where published), and the registry
    ' pointing at both, with the given Options.
    Private Sub Prepare(publish As Boolean, ParamArray options() As String)
        ' The old release holds "old" in both RallaTix.exe and fr/release.txt, so the tests can
        ' tell whether the update replaced or removed each one.
        Directory.CreateDirectory(Path.Combine(Install, "fr"))
        File.WriteAllText(Path.Combine(Install, "RallaTix.exe"), "old")
        File.WriteAllText(Path.Combine(Install, "fr", "release.txt"), "old")
        Dim server As String = Directory.CreateDirectory(Path.Combine(Work, "server", "freeupdater")).FullName
        ' Without publish, the server folder stays empty and every download request gets a 404.
        For Each release In If(publish, {"RallaTix", "RallaTixBeta"}, {})
            ' Creating the fr subfolder also creates its parent release folder, which is the one
            ' kept.
            Dim folder As String = Directory.CreateDirectory(Path.Combine(Work, "releases", release, "fr")).Parent.FullName
            File.Copy(Path.Combine(Bin, "RallaTix.exe"), Path.Combine(folder, "RallaTix.exe"))
            File.WriteAllText(Path.Combine(folder, "release.txt"), release)
            File.WriteAllText(Path.Combine(folder, "fr", "release.txt"), release)
            ' The zip holds the contents of the release folder at its root: RallaTix.exe,
            ' release.txt and fr/release.txt.
            ZipFile.CreateFromDirectory(folder, Path.Combine(server, release & ".zip"))
        Next
        ' Binding to port 0 lets the system pick a free loopback port; the listener is stopped so
        ' that ReleaseServer can take the port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Reading one line waits for the "Serving" line, which ReleaseServer prints only after its
        ' listener has started. Serving the parent of freeupdater maps /freeupdater/RallaTix.zip
        ' to the zip.
        Start("mono", $"""{Path.Combine(Bin, "ReleaseServer.exe")}"" ""{Path.GetDirectoryName(server)}"" {Port}").StandardOutput.ReadLine()
        SetRegistry("", $"PATH={Install}\RallaTix.exe", $"ReleaseServer=http://127.0.0.1:{Port}")
        ' The options key is written only when options are given.
        If options.Any() Then SetRegistry("options", options)
    End Sub

    ' Runs ObreRix to its end and returns the log beside it, or beside the install when the Options key exists.
    Private Function RunObreRix(arguments As String, Optional lang As String = "en_US.UTF-8") As String
        Dim log As String = Path.Combine(Bin, "RallaTix.log")
        ' Deleting any earlier log keeps a previous run's log from being read as this run's.
        File.Delete(log)
        Dim startInfo As New ProcessStartInfo("mono", $"""{Path.Combine(Bin, "ObreRix.exe")}"" {arguments}") With {.UseShellExecute = False}
        ' Redirects Mono's registry to Work/registry, so the HKLM reads find the files that
        ' SetRegistry wrote.
        startInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Work, "registry")
        ' LANG sets the UI culture that KeepsTheFrenchFolderUnderAFrenchUICulture changes.
        startInfo.EnvironmentVariables("LANG") = lang
        startInfo.EnvironmentVariables("TMPDIR") = Temp
        Using updater As Process = Process.Start(startInfo)
            Assert.True(updater.WaitForExit(60000), "ObreRix did not exit")
        End Using
        If Not File.Exists(log) Then log = Path.Combine(Install, "RallaTix.log")
        ' Returns an empty string when neither log exists, as happens when logging is disabled.
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    ' The command line that the new release was started with, once it has written it.
    Private Function StartedWith() As String
        Dim args As New FileInfo(Path.Combine(Install, "RallaTix.args"))
        ' Polls 150 times at 200 ms, up to 30 s. An empty command line leaves the file empty, so
        ' it counts as not yet written.
        For attempt = 1 To 150
            args.Refresh()
            If args.Exists AndAlso args.Length > 0 Then Return File.ReadAllText(args.FullName)
            Thread.Sleep(200)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub StartsAndExitsWhenTheRegistryKeyIsMissing()
        ' Without Prepare, no registry folder exists at all.
        Assert.Contains("Unable to locate RallaTix registry key on the local machine", RunObreRix("/SILENT"))
    End Sub

    <Fact>
    Public Sub UpdatesToTheStableReleaseAndStartsIt()
        Prepare(True)
        Dim log As String = RunObreRix("/AUTO -profile x")

        Assert.Equal("/AUTO -profile x", StartedWith())
        Assert.Equal(File.ReadAllBytes(Path.Combine(Bin, "RallaTix.exe")), File.ReadAllBytes(Path.Combine(Install, "RallaTix.exe")))
        Assert.Equal("RallaTix", File.ReadAllText(Path.Combine(Install, "release.txt")))
        ' Under the default en_US culture, the fr folder is gone after the update even though the
        ' zip contains one.
        Assert.False(Directory.Exists(Path.Combine(Install, "fr")))
        ' The download and the unpacked files must leave nothing behind in TMPDIR.
        Assert.Empty(Directory.GetFileSystemEntries(Temp))
        Assert.Contains($"Download URL: http://127.0.0.1:{Port}/freeupdater/RallaTix.zip", log)
    End Sub

    <Fact>
    Public Sub UpdatesToTheBetaReleaseWhenEnabled()
        Prepare(True, "EnableBeta=1")
        Assert.Contains("Beta Channel is enabled", RunObreRix("/SILENT"))
        Assert.NotNull(StartedWith())
        Assert.Equal("RallaTixBeta", File.ReadAllText(Path.Combine(Install, "release.txt")))
    End Sub

    <Fact>
    Public Sub KeepsTheFrenchFolderUnderAFrenchUICulture()
        Prepare(True)
        RunObreRix("/AUTO", "fr_FR.UTF-8")
        Assert.NotNull(StartedWith())
        Assert.Equal("RallaTix", File.ReadAllText(Path.Combine(Install, "fr", "release.txt")))
    End Sub

    <Theory>
    <InlineData("DisableLogs=1", Nothing)>
    <InlineData("LogPath={Work}/logs", "logs/RallaTix.log")>
    <InlineData("AppendComputerNameToLog=1", "install/RallaTix-{Computer}.log")>
    Public Sub WritesTheLogAsTheOptionsSay(optionValue As String, expectedLog As String)
        ' The folder is created first so that the LogPath target already exists.
        Directory.CreateDirectory(Path.Combine(Work, "logs"))
        Prepare(True, optionValue.Replace("{Work}", Work))
        RunObreRix("/AUTO")
        Assert.NotNull(StartedWith())

        ' Every .log under Work and in Bin is collected, so the run must leave exactly the
        ' expected log and no other.
        Dim logs = Directory.GetFiles(Work, "*.log", SearchOption.AllDirectories).Concat(Directory.GetFiles(Bin, "*.log"))
        Dim expected = If(expectedLog Is Nothing, {}, {Path.Combine(Work, expectedLog.Replace("{Computer}", Environment.MachineName))})
        Assert.Equal(expected, logs)
    End Sub

    <Fact>
    Public Sub EndsRunningRallaTixProcessesFirst()
        Prepare(True)
        Dim sleeper As String = Path.Combine(Work, "RallaTix")
        ' The copy of sleep is named RallaTix so that its process name matches the one ObreRix
        ' ends.
        File.Copy("/bin/sleep", sleeper)
        Dim running As Process = Start(sleeper, "60")

        Assert.Contains("Killing Process: RallaTix", RunObreRix("/AUTO"))
        Assert.True(running.HasExited)
    End Sub

    <Fact>
    Public Sub ReportsAFailedDownloadAndStartsNothing()
        ' Nothing is published, so the download fails with a 404.
        Prepare(False)
        Dim log As String = RunObreRix("/AUTO")

        Assert.Contains("An error occured when downloading the latest RallaTix Update", log)
        Assert.DoesNotContain("Starting:", log)
        Assert.False(File.Exists(Path.Combine(Install, "RallaTix.args")))
    End Sub
End Class
