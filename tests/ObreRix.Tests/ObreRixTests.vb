Imports System.IO
Imports Xunit

' Each test runs the built ObreRix.exe as its own process under Mono, with HKLM in a folder of its own.
' The log beside ObreRix.exe is shared, so the tests stay in this one class and never run at once.
Public Class ObreRixTests
    Implements IDisposable

    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Work, True)
    End Sub

    Private Function RunObreRix(arguments As String) As String
        Dim log As String = Path.Combine(Bin, "RallaTix.log")
        File.Delete(log)
        Dim startInfo As New ProcessStartInfo("mono", $"""{Path.Combine(Bin, "ObreRix.exe")}"" {arguments}") With {.UseShellExecute = False}
        startInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Work, "registry")
        Using updater As Process = Process.Start(startInfo)
            Assert.True(updater.WaitForExit(60000), "ObreRix did not exit")
        End Using
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    <Fact>
    Public Sub StartsAndExitsWhenTheRegistryKeyIsMissing()
        Assert.Contains("Unable to locate RallaTix registry key on the local machine", RunObreRix("/SILENT"))
    End Sub
End Class
