Imports System.IO
Imports System.Threading
Imports System.Windows
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Core.Services

Partial Public Class UpdateDialog
    ''' <summary>
    ''' Provides the text shown in the dialog and the URL used for the download.
    ''' </summary>
    Private ReadOnly _updateInfo As UpdateInfo
    Private ReadOnly _currentVersion As String
    ''' <summary>
    ''' Stays Nothing until a download starts, which is why LaterButton_Click and OnClosed check it
    ''' before cancelling.
    ''' </summary>
    Private _cts As CancellationTokenSource

    Public Sub New(updateInfo As UpdateInfo, currentVersion As String)
        InitializeComponent()
        Me._updateInfo = updateInfo
        Me._currentVersion = currentVersion

        ' Display version info
        VersionInfoText.Text = $"Version {updateInfo.Version} verfügbar (Aktuell installiert: v{currentVersion})"

        ' Display release date
        If Not String.IsNullOrWhiteSpace(updateInfo.ReleaseDate) Then
            ReleaseDateText.Text = $"Veröffentlichungsdatum: {updateInfo.ReleaseDate}"
        Else
            ReleaseDateText.Visibility = Visibility.Collapsed
        End If

        ' Display changelog (handle escaped newlines if present)
        ChangelogTextBox.Text = If(String.IsNullOrWhiteSpace(updateInfo.Changelog),
            "Keine Versionshinweise verfügbar.",
            updateInfo.Changelog.Replace("\n", Environment.NewLine))
    End Sub

    Private Sub LaterButton_Click(sender As Object, e As RoutedEventArgs)
        If _cts IsNot Nothing Then _cts.Cancel()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing the window, including through its title bar during a download, cancels the token
    ''' passed to DownloadFileWithProgressAsync.
    ''' </summary>
    Protected Overrides Sub OnClosed(e As EventArgs)
        If _cts IsNot Nothing Then _cts.Cancel()
        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Validates the URL, locks the buttons, downloads to a temp file with progress, launches the
    ''' file, and exits the application. Any failure, including cancellation, re-enables the buttons
    ''' and shows the error message.
    ''' </summary>
    Private Async Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(_updateInfo.DownloadUrl) Then
            MessageBox.Show(Me, "Für dieses Update ist keine Download-Adresse hinterlegt.", "Kein Download möglich", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Disable buttons and show progress bar
        UpdateButton.IsEnabled = False
        LaterButton.IsEnabled = False
        DownloadProgressBar.Visibility = Visibility.Visible
        DownloadProgressBar.Value = 0
        DownloadStatusText.Visibility = Visibility.Visible
        DownloadStatusText.Text = "Lade Setup-Installationsdatei herunter … 0%"

        ' Determine temporary file destination
        Dim tempDir As String = Path.Combine(Path.GetTempPath(), "AnyToneContactManager_Update")
        Try
            ' A failure here is ignored; a missing directory then makes the download fail and is
            ' reported by the Catch below.
            Directory.CreateDirectory(tempDir)
        Catch
        End Try

        Dim fileName = "AnyToneContactManager_Setup.exe"
        ' The file name comes from the URL path's last segment; for example,
        ' ".../v2/Setup-1.2.exe?x=1" gives "Setup-1.2.exe", because LocalPath excludes the query.
        ' The default name is kept if the URI is invalid or the path ends with "/".
        Try
            Dim uri As New Uri(_updateInfo.DownloadUrl)
            Dim remoteFileName = Path.GetFileName(uri.LocalPath)
            If Not String.IsNullOrWhiteSpace(remoteFileName) Then
                fileName = remoteFileName
            End If
        Catch
        End Try

        Dim targetPath As String = Path.Combine(tempDir, fileName)

        ' Setup cancellation token and progress
        _cts = New CancellationTokenSource()
        ' Progress(Of T) created on the UI thread posts its callbacks back to that thread, so the
        ' controls can be updated directly.
        Dim progress As New Progress(Of Double)(Sub(percent)
                                                    DownloadProgressBar.Value = percent
                                                    DownloadStatusText.Text = $"Lade Setup herunter … {percent:F0}%"
                                                End Sub)

        Try
            Await UpdateService.DownloadFileWithProgressAsync(_updateInfo.DownloadUrl, targetPath, progress, _cts.Token)

            DownloadStatusText.Text = "Download abgeschlossen. Starte Installer …"
            ' UseShellExecute lets the shell open the downloaded file, just as a double-click
            ' would.
            Process.Start(New ProcessStartInfo(targetPath) With {.UseShellExecute = True})
            ' The application exits right after starting the installer, without waiting for it to
            ' finish.
            Application.Current.Shutdown()

        Catch ex As Exception
            DownloadStatusText.Text = "Download fehlgeschlagen."
            UpdateButton.IsEnabled = True
            LaterButton.IsEnabled = True

            MessageBox.Show(Me, "Das Update konnte nicht heruntergeladen werden:" & Environment.NewLine & Environment.NewLine & ex.Message, "Update fehlgeschlagen", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
