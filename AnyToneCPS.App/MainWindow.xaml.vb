' Main window of a WPF tool that loads DMR contacts from a local CSV file or a downloaded CSV
' text, shows them in a searchable grid with validation counts, identifies a radio on a COM port
' and writes the contacts to it. Both import paths parse first, then replace the contents of
' `_contacts`, store the validation result, call `UpdateSummary` and refresh `_view`, so a failed
' parse leaves the current list intact. Radio work runs on the thread pool via `Task.Run`, with
' the relevant buttons disabled beforehand and re-enabled in `Finally`. An update check runs
' silently two seconds after the window loads and can also be started from the menu.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports AnyToneCPS.Core.Csv
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Core.Services
Imports AnyToneCPS.Core.Validation

Public Class MainWindow

    ''' <summary>
    ''' Passed to the update service as the running version and shown in the update, up-to-date and
    ''' about dialogs.
    ''' </summary>
    Public Const CurrentAppVersion As String = "0.1.0"
    Private Const CsvDownloadUrl As String = "https://funknetz.example/downloads/dmr/anytone"
    ''' <summary>
    ''' One shared client for all downloads; the 90-second timeout covers the whole request, because
    ''' the body is fully buffered before `SendAsync` returns.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(90)
    }

    ''' <summary>
    ''' Single source of the loaded contacts. Imports and Clear change it in place instead of
    ''' replacing it, so the collection view created in the constructor stays bound to the grid.
    ''' </summary>
    Private ReadOnly _contacts As New ObservableCollection(Of DigitalContact)()
    Private _view As ICollectionView
    ''' <summary>
    ''' Validation of the most recent import; Nothing after Clear or before any import, in which
    ''' case `UpdateSummary` shows zero for all error counts.
    ''' </summary>
    Private _lastValidation As ContactValidationResult

    Public Sub New()
        InitializeComponent()

        ' The grid is bound to the default view rather than the raw collection, so the filter set
        ' in `SearchBox_TextChanged` applies to what the grid shows.
        _view = CollectionViewSource.GetDefaultView(_contacts)
        ContactsGrid.ItemsSource = _view
        RadioProfileComboBox.ItemsSource = RadioMemoryProfile.GetStandardProfiles()
        ' Starts on the first standard profile; writing uses whatever is selected at confirmation
        ' time.
        RadioProfileComboBox.SelectedIndex = 0
        RefreshRadioPorts()
        UpdateSummary()
        ' The update check is deferred to `Loaded` so it does not delay construction.
        AddHandler Loaded, AddressOf MainWindow_Loaded
    End Sub

    Private Function GetSelectedProfile() As RadioMemoryProfile
        ' Falls back to `AutoDetect` when nothing, or something that is not a profile, is
        ' selected.
        Return If(TryCast(RadioProfileComboBox.SelectedItem, RadioMemoryProfile), RadioMemoryProfile.AutoDetect)
    End Function

    Private Sub OpenCsvButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog() With {
            .Filter = "CSV-Dateien (*.csv)|*.csv|Alle Dateien (*.*)|*.*",
            .Title = "FUNKNETZ DMR-Kontaktliste (CSV) auswählen"
        }

        ' Anything but an explicit confirmation of a file ends the handler without touching the
        ' list.
        If dialog.ShowDialog(Me) <> True Then
            Return
        End If

        Dim fileName = dialog.FileName
        Dim label = IO.Path.GetFileName(fileName)
        StatusText.Text = $"Lese lokale CSV-Datei '{label}' …"

        Try
            ' Parsing happens before `_contacts.Clear()`, so an exception here keeps the
            ' previously loaded contacts and validation counts.
            Dim result = ContactCsvImporter.ImportFile(fileName)
            _contacts.Clear()

            For Each contact In result.Contacts
                _contacts.Add(contact)
            Next

            _lastValidation = result.Validation
            SourceText.Text = $"Datei: {label} · " & DateTime.Now.ToString("dd.MM.yyyy HH:mm")
            UpdateSummary()
            ' Re-applies the current search filter to the newly added contacts.
            _view.Refresh()
            StatusText.Text = $"Fertig: {result.Contacts.Count:N0} Kontakte aus '{label}' geladen."

            ' Validation can be Nothing, so the hint is appended only when a result exists and
            ' reports errors.
            If result.Validation IsNot Nothing AndAlso result.Validation.HasErrors Then
                StatusText.Text &= " Ungültige oder doppelte IDs wurden erkannt."
            End If
        Catch ex As Exception
            StatusText.Text = "Import der lokalen Datei fehlgeschlagen."
            MessageBox.Show(Me,
                            "Die DMR-Kontaktliste konnte aus der Datei nicht geladen werden." & Environment.NewLine & Environment.NewLine &
                            ex.Message,
                            "Import fehlgeschlagen",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub MenuAbout_Click(sender As Object, e As RoutedEventArgs)
        Dim message = $"AnyTone DMR Contact Manager v{CurrentAppVersion}" & Environment.NewLine &
            "Copyright © 2026 by Max Mustermann (N0CALL)." & Environment.NewLine &
            "E-Mail: info@funknetz.example" & Environment.NewLine & Environment.NewLine &
            "https://funknetz.example"

        MessageBox.Show(Me,
            message,
            "Über AnyTone DMR Contact Manager",
            MessageBoxButton.OK,
            MessageBoxImage.Information)
    End Sub

    Private Sub MenuExit_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Accepts text only if its first non-blank line looks like the expected header. Example: a
    ''' BOM, then "Radio ID,Callsign,Name" and CRLF gives the line "Radio ID,Callsign,Name", which
    ''' contains both column names and a comma, so True; an HTML error page fails on its first line.
    ''' </summary>
    Private Shared Function LooksLikeCsv(content As String) As Boolean
        If String.IsNullOrWhiteSpace(content) Then
            Return False
        End If

        ' Strips a leading BOM, spaces, tabs and blank lines, so the header is found even when the
        ' content starts with empty lines.
        Dim firstLine = content.TrimStart(ChrW(&HFEFF), " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab)
        Dim lineEnd = firstLine.IndexOfAny({ControlChars.Cr, ControlChars.Lf})

        ' Without a line break the whole remaining text counts as the header line.
        If lineEnd >= 0 Then
            firstLine = firstLine.Substring(0, lineEnd)
        End If

        Return firstLine.Contains("Radio ID", StringComparison.OrdinalIgnoreCase) AndAlso
            firstLine.Contains("Callsign", StringComparison.OrdinalIgnoreCase) AndAlso
            firstLine.Contains(",")
    End Function

    Private Sub RefreshPortsButton_Click(sender As Object, e As RoutedEventArgs)
        RefreshRadioPorts()
    End Sub

    ''' <summary>
    ''' Rebuilds the port list while keeping the previous selection if that port still exists,
    ''' otherwise selecting the first port.
    ''' </summary>
    Private Sub RefreshRadioPorts()
        Dim selectedPort = TryCast(RadioPortComboBox.SelectedItem, String)
        Dim ports = RadioConnectionService.GetAvailablePorts()

        RadioPortComboBox.Items.Clear()

        For Each port In ports
            RadioPortComboBox.Items.Add(port)
        Next

        If Not String.IsNullOrWhiteSpace(selectedPort) AndAlso RadioPortComboBox.Items.Contains(selectedPort) Then
            RadioPortComboBox.SelectedItem = selectedPort
        ElseIf RadioPortComboBox.Items.Count > 0 Then
            RadioPortComboBox.SelectedIndex = 0
        End If

        ' The info text is overwritten only with the no-ports message or, below, when it is empty
        ' or still shows that message, so a name shown after identification survives a refresh.
        If ports.Length = 0 Then
            RadioInfoText.Text = "Keine COM-Ports gefunden"
            Return
        End If

        If String.IsNullOrWhiteSpace(RadioInfoText.Text) OrElse RadioInfoText.Text = "Keine COM-Ports gefunden" Then
            RadioInfoText.Text = "Port auswählen und Funkgerät erkennen"
        End If
    End Sub

    ''' <summary>
    ''' Also toggles the write button, so identification and writing cannot overlap through these
    ''' controls.
    ''' </summary>
    Private Sub SetRadioControlsEnabled(enabled As Boolean)
        IdentifyRadioButton.IsEnabled = enabled
        RefreshPortsButton.IsEnabled = enabled
        RadioPortComboBox.IsEnabled = enabled
        RadioProfileComboBox.IsEnabled = enabled
        WriteContactsButton.IsEnabled = enabled
    End Sub

    ''' <summary>
    ''' Resets only the loaded list and display; radio port and profile selection are kept.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        _contacts.Clear()
        _lastValidation = Nothing
        SourceText.Text = "Noch keine Kontaktliste geladen"
        ' Clearing the search box raises `TextChanged`, which removes the filter.
        SearchBox.Clear()
        UpdateSummary()
        StatusText.Text = "Kontaktanzeige zurückgesetzt."
    End Sub

    Private Sub SearchBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _view IsNot Nothing Then
            Dim searchText = SearchBox.Text.Trim()
            ' A new filter is built on every keystroke and captures the trimmed text at that
            ' moment. The fields are joined with spaces and searched case-insensitively, so a
            ' query can match across adjacent fields, for example the end of a callsign followed
            ' by the start of the name.
            _view.Filter = Function(item As Object) As Boolean
                               If String.IsNullOrWhiteSpace(searchText) Then
                                   Return True
                               End If

                               Dim contact = TryCast(item, DigitalContact)

                               ' Items that are not contacts are hidden whenever a search text is
                               ' set.
                               If contact Is Nothing Then
                                   Return False
                               End If

                               Return String.Join(" ", {contact.RadioId, contact.Callsign, contact.Name, contact.City, contact.State, contact.Country, contact.Remarks}).
                                   IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0
                           End Function
            _view.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The total always reflects the collection; the three error counts come only from
    ''' `_lastValidation`.
    ''' </summary>
    Private Sub UpdateSummary()
        TotalCountText.Text = _contacts.Count.ToString("N0")

        If _lastValidation Is Nothing Then
            InvalidCountText.Text = "0"
            DuplicateCountText.Text = "0"
            MissingNameCountText.Text = "0"
            Return
        End If

        InvalidCountText.Text = _lastValidation.InvalidIdCount.ToString("N0")
        DuplicateCountText.Text = _lastValidation.DuplicateIdCount.ToString("N0")
        MissingNameCountText.Text = _lastValidation.MissingNameCount.ToString("N0")
    End Sub

    ''' <summary>
    ''' Async Sub because it is an event handler; the automatic check passes False so it only shows
    ''' something when an update exists.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Nur im Hintergrund prüfen – keine Hinweise spammen
        Await Task.Delay(2000)
        Await CheckForUpdatesAsync(False)
    End Sub

    Private Async Sub MenuCheckUpdates_Click(sender As Object, e As RoutedEventArgs)
        Await CheckForUpdatesAsync(True)
    End Sub

    ''' <summary>
    ''' For an automatic check, only an available update produces UI; a manual check also reports
    ''' "up to date" or the failure message. Each available update opens a modal dialog owned by
    ''' this window.
    ''' </summary>
    Private Async Function CheckForUpdatesAsync(isManualCheck As Boolean) As Task
        If isManualCheck Then
            StatusText.Text = "Prüfe auf neue Software-Versionen …"
        End If

        Dim result = Await UpdateService.CheckForUpdateAsync(CurrentAppVersion, Nothing, Nothing)

        If result.IsUpdateAvailable Then
            StatusText.Text = $"Update verfügbar: Version {result.UpdateInfo.Version}"
            Dim updateDialog As New UpdateDialog(result.UpdateInfo, CurrentAppVersion) With {
                .Owner = Me
            }
            updateDialog.ShowDialog()
        ElseIf isManualCheck Then
            ' Any status other than `UpToDate` is reported as a failure together with the
            ' service's error message.
            If result.Status = UpdateCheckStatus.UpToDate Then
                StatusText.Text = "Die Software ist auf dem neuesten Stand."
                MessageBox.Show(Me,
                    $"Sie verwenden bereits die neueste Version (v{CurrentAppVersion}).",
                    "Kein Update erforderlich",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information)
            Else
                StatusText.Text = "Update-Prüfung fehlgeschlagen."
                MessageBox.Show(Me,
                    "Die Update-Informationen konnten nicht abgerufen werden:" & Environment.NewLine & Environment.NewLine &
                    result.ErrorMessage,
                    "Update-Prüfung fehlgeschlagen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning)
            End If
        End If
    End Function

    ''' <summary>
    ''' Downloads the contact list as text and rejects responses that do not start with the expected
    ''' CSV header. `EnsureSuccessStatusCode` throws on a non-success status, so the caller's Catch
    ''' handles HTTP errors, timeouts and format errors the same way.
    ''' </summary>
    Private Shared Async Function DownloadCsvTextAsync() As Task(Of String)
        Using request As New HttpRequestMessage(HttpMethod.Get, CsvDownloadUrl)
            request.Headers.UserAgent.ParseAdd("AnyToneCPS/1.0")

            Using response = Await Http.SendAsync(request, HttpCompletionOption.ResponseContentRead)
                response.EnsureSuccessStatusCode()
                Dim text = Await response.Content.ReadAsStringAsync()

                ' Pruefe ob der Download wirklich eine CSV-Kontaktliste ist
                If Not LooksLikeCsv(text) Then
                    Throw New InvalidDataException("Die Adresse hat keine CSV-Datei im erwarteten DMR-Kontaktformat geliefert. Die Antwort wurde nicht als Kontaktliste übernommen.")
                End If

                Return text
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Read-only identification of the radio on the selected port. The blocking serial call runs on
    ''' the thread pool to keep the window responsive, and the radio controls stay disabled until
    ''' `Finally`.
    ''' </summary>
    Private Async Sub IdentifyRadioButton_Click(sender As Object, e As RoutedEventArgs)
        Dim portName = TryCast(RadioPortComboBox.SelectedItem, String)

        If String.IsNullOrWhiteSpace(portName) Then
            MessageBox.Show(Me,
                "Es ist kein COM-Port ausgewählt. Verbinde das eingeschaltete Funkgerät über das USB-Programmierkabel und aktualisiere die Portliste.",
                "Kein COM-Port ausgewählt",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        SetRadioControlsEnabled(False)
        RadioInfoText.Text = $"Prüfe Funkgerät an {portName} …"
        StatusText.Text = "Lese Gerätekennung. Es werden keine Daten geschrieben."

        Try
            Dim info = Await Task.Run(Function() RadioConnectionService.IdentifyRadio(portName))
            RadioInfoText.Text = info.DisplayName
            StatusText.Text = $"Funkgerät an {portName} erkannt: {info.DisplayName}"

            ' Selects the first profile whose family matches the detected radio; if none matches,
            ' the current selection stays.
            For itemIndex = 0 To RadioProfileComboBox.Items.Count - 1
                Dim profile = TryCast(RadioProfileComboBox.Items(itemIndex), RadioMemoryProfile)

                If profile IsNot Nothing AndAlso profile.Family = info.Profile.Family Then
                    RadioProfileComboBox.SelectedIndex = itemIndex
                    Exit For
                End If
            Next
        Catch ex As Exception
            RadioInfoText.Text = "Erkennung fehlgeschlagen"
            StatusText.Text = "Funkgerät konnte nicht erkannt werden."
            MessageBox.Show(Me,
                "Das Funkgerät konnte an " & portName & " nicht erkannt werden." & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "Geräteerkennung fehlgeschlagen",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        Finally
            SetRadioControlsEnabled(True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the loaded contacts to the radio after checking port and contact count and getting a
    ''' Yes confirmation. While the write is in progress, every button that could change the list or
    ''' start another radio operation is disabled.
    ''' </summary>
    Private Async Sub WriteContactsButton_Click(sender As Object, e As RoutedEventArgs)
        ' Um welchen COM-Port geht es?
        Dim portName = TryCast(RadioPortComboBox.SelectedItem, String)

        ' Er muss ausgewaehlt sein – das ist Pflicht
        If String.IsNullOrWhiteSpace(portName) Then
            MessageBox.Show(Me,
                "Es ist kein COM-Port ausgewählt. Verbinde das eingeschaltete Funkgerät über das USB-Programmierkabel und wähle den Port aus.",
                "Kein COM-Port ausgewählt",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        ' Es muessen ueberhaupt Kontakte da sein
        If _contacts.Count = 0 Then
            MessageBox.Show(Me,
                "Es sind keine Kontakte geladen. Lade bitte zuerst die CSV-Datei herunter.",
                "Keine Kontakte geladen",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        ' Sicherheitsabfrage, da hier die Datenbank im Funkgeraet geflasht wird
        Dim selectedProfile = GetSelectedProfile()

        Dim confirmResult = MessageBox.Show(Me,
            $"Möchtest du {_contacts.Count:N0} DMR-Kontakte in das Funkgerät an {portName} schreiben?" &
            Environment.NewLine & Environment.NewLine &
            $"Gewähltes Profil: {selectedProfile.Name}" & Environment.NewLine & Environment.NewLine &
            "Dabei wird die digitale Kontaktdatenbank (Callbook) im Funkgerät geflasht." &
            Environment.NewLine & Environment.NewLine &
            "Schreibvorgang jetzt ausführen?",
            "Kontakte ins Funkgerät schreiben",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning)

        If confirmResult <> MessageBoxResult.Yes Then
            Return
        End If

        ' Bedienung sperren, damit nichts dazwischenfunkt
        SetRadioControlsEnabled(False)
        DownloadCsvButton.IsEnabled = False
        OpenCsvButton.IsEnabled = False
        ClearButton.IsEnabled = False

        TransferProgressBar.Visibility = Visibility.Visible
        TransferProgressBar.Value = 0

        Dim cancellationTokenSource As New CancellationTokenSource()

        ' Created on the UI thread, so reports from the background write are handled on the UI
        ' thread. Percent is clamped to 0–100, for example 104 shows as 100 and -3 as 0.
        Dim progress As New Progress(Of RadioProgressReport)(
            Sub(report)
                TransferProgressBar.Value = Math.Max(0, Math.Min(100, report.Percent))
                StatusText.Text = report.Details
            End Sub)

        Try
            ' A snapshot list is handed to the background thread instead of the observable
            ' collection that the grid is bound to.
            Dim contactsToWrite = _contacts.ToList()

            ' The write blocks a thread-pool thread; any exception it throws surfaces here and is
            ' shown by the Catch below.
            Await Task.Run(
                Sub()
                    RadioConnectionService.WriteDigitalContacts(
                        portName,
                        contactsToWrite,
                        selectedProfile,
                        progress,
                        cancellationTokenSource.Token)
                End Sub)

            ' `_contacts.Count` still equals the snapshot size, because the import and clear
            ' buttons are disabled during the write.
            StatusText.Text = $"Fertig: {_contacts.Count:N0} Kontakte erfolgreich in das Funkgerät übertragen."
            MessageBox.Show(Me,
                $"Erfolgreich {_contacts.Count:N0} DMR-Kontakte in das Funkgerät geschrieben!",
                "Schreiben erfolgreich",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
        Catch ex As Exception
            StatusText.Text = "Fehler beim Schreiben der Kontakte in das Funkgerät."
            MessageBox.Show(Me,
                "Der Schreibvorgang in das Funkgerät ist fehlgeschlagen:" & Environment.NewLine & Environment.NewLine &
                ex.Message,
                "Schreibfehler",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
        Finally
            ' Runs on success and failure alike, hiding the progress bar and unlocking every
            ' control that was disabled above.
            TransferProgressBar.Visibility = Visibility.Collapsed
            SetRadioControlsEnabled(True)
            DownloadCsvButton.IsEnabled = True
            OpenCsvButton.IsEnabled = True
            ClearButton.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Downloads and imports the online list. Load, clear and write buttons are disabled until it
    ''' finishes, so the list cannot be changed or written mid-import.
    ''' </summary>
    Private Async Sub DownloadCsvButton_Click(sender As Object, e As RoutedEventArgs)
        DownloadCsvButton.IsEnabled = False
        OpenCsvButton.IsEnabled = False
        ClearButton.IsEnabled = False
        WriteContactsButton.IsEnabled = False
        StatusText.Text = "Lade CSV-Datei direkt von funknetz.example herunter …"

        Try
            Dim csvText = Await DownloadCsvTextAsync()
            StatusText.Text = "Download abgeschlossen. Prüfe DMR-Kontakte …"

            ' The download address is passed along with the text; the contacts replace the list
            ' only after parsing succeeds, so a failed download or import keeps the old list.
            Dim downloadResult = ContactCsvImporter.ImportText(csvText, CsvDownloadUrl)
            _contacts.Clear()

            For Each contact In downloadResult.Contacts
                _contacts.Add(contact)
            Next

            _lastValidation = downloadResult.Validation
            SourceText.Text = "Quelle: funknetz.example · " & DateTime.Now.ToString("dd.MM.yyyy HH:mm")
            UpdateSummary()
            _view.Refresh()
            StatusText.Text = $"Fertig: {downloadResult.Contacts.Count:N0} Kontakte geladen und geprüft."

            If downloadResult.Validation IsNot Nothing AndAlso downloadResult.Validation.HasErrors Then
                StatusText.Text &= " Ungültige oder doppelte IDs wurden erkannt."
            End If
        Catch ex As Exception
            StatusText.Text = "Download oder Import fehlgeschlagen."
            MessageBox.Show(Me,
                            "Die DMR-Kontaktliste konnte nicht automatisch geladen werden." &
                            Environment.NewLine & Environment.NewLine &
                            ex.Message,
                            "Download fehlgeschlagen",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        Finally
            DownloadCsvButton.IsEnabled = True
            OpenCsvButton.IsEnabled = True
            ClearButton.IsEnabled = True
            ' The write button is re-enabled whether or not the download succeeded; writing is
            ' still blocked when no contacts are loaded.
            WriteContactsButton.IsEnabled = True
        End Try
    End Sub

End Class
