Imports System.IO
Imports System.Threading
Imports AnyToneCPS.App
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Core.Services
Imports AnyToneCPS.Stubs
Imports Xunit

Public Class UpdateServiceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test and then calls Dispose. Each test therefore gets
    ''' its own folder and server.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateTempSubdirectory("anytone-updates").FullName
    Private ReadOnly _server As New StandInUpdateServer(_folder)

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Dispose()
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Async Function CheckForUpdateAsync_ReadsVersionJson() As Task
        ' The changelog holds a JSON "\n" escape, which must come back as a single LF.
        File.WriteAllText(Path.Combine(_folder, "version.json"),
            "{""version"":""0.2.0"",""releaseDate"":""2026-12-01"",""title"":""Neue Profile"",""downloadUrl"":""" & _server.BaseUrl & "setup.exe"",""changelog"":""Eins\nZwei"",""mandatory"":true}")

        ' This relies on CurrentAppVersion being older than 0.2.0.
        Dim result = Await UpdateService.CheckForUpdateAsync(MainWindow.CurrentAppVersion, _server.BaseUrl & "version.json")

        Assert.Equal(UpdateCheckStatus.UpdateAvailable, result.Status)
        Assert.True(result.IsUpdateAvailable)
        Dim info = result.UpdateInfo
        Assert.Equal({"0.2.0", "2026-12-01", "Neue Profile", _server.BaseUrl & "setup.exe", "Eins" & vbLf & "Zwei"},
                     {info.Version, info.ReleaseDate, info.Title, info.DownloadUrl, info.Changelog})
        Assert.True(info.Mandatory)

        ' The same version reports UpToDate, not an update.
        Dim current = Await UpdateService.CheckForUpdateAsync("0.2.0", _server.BaseUrl & "version.json")
        Assert.Equal(UpdateCheckStatus.UpToDate, current.Status)
        Assert.False(current.IsUpdateAvailable)

        Dim missing = Await UpdateService.CheckForUpdateAsync(MainWindow.CurrentAppVersion, _server.BaseUrl & "missing/version.json")
        Assert.Equal(UpdateCheckStatus.CheckFailed, missing.Status)
        Assert.Contains("404", missing.ErrorMessage)
    End Function

    <Fact>
    Public Async Function DownloadFileWithProgressAsync_ReplacesTheDestination() As Task
        ' A VB array bound is the upper index, so this buffer holds 100,001 bytes.
        Dim setup(100_000) As Byte
        Random.Shared.NextBytes(setup)
        File.WriteAllBytes(Path.Combine(_folder, "setup.exe"), setup)
        Dim destination = Path.Combine(_folder, "downloaded.exe")
        ' The existing destination with "old" content must be replaced by the download.
        File.WriteAllText(destination, "old")
        Dim progress As New ProgressLog(Of Double)()

        Await UpdateService.DownloadFileWithProgressAsync(_server.BaseUrl & "setup.exe", destination, progress, CancellationToken.None)

        Assert.Equal(setup, File.ReadAllBytes(destination))
        Assert.Equal(100.0, progress.Reports.Last())
        ' No file named destination plus ".part" may remain after the download.
        Assert.False(File.Exists(destination & ".part"))
    End Function
End Class
