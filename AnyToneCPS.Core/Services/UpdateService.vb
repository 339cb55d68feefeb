Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports AnyToneCPS.Core.Models

Namespace Services

    ''' <summary>
    ''' Checks update metadata and downloads release files.
    ''' </summary>
    Public Class UpdateService

        ''' <summary>
        ''' Default URL to version.json on the update server.
        ''' </summary>
        Public Const DefaultVersionUrl As String = "https://updates.example/downloads/anytone/version.json"

        ''' <summary>
        ''' One shared client serves both methods, so every request carries the same 15-second
        ''' timeout.
        ''' </summary>
        Private Shared ReadOnly Http As New HttpClient() With {
            .Timeout = TimeSpan.FromSeconds(15)
        }

        ''' <summary>
        ''' Check remote version and returns status (UpToDate / UpdateAvailable / CheckFailed).
        ''' </summary>
        Public Shared Async Function CheckForUpdateAsync(currentVersion As String,
                                                         Optional url As String = Nothing,
                                                         Optional cancellationToken As Threading.CancellationToken = Nothing) _
        As Task(Of UpdateCheckResult)

            ' A null, empty or whitespace url falls back to DefaultVersionUrl.
            Dim checkUrl = If(String.IsNullOrWhiteSpace(url), DefaultVersionUrl, url)

            Try
                Using request As New HttpRequestMessage(HttpMethod.Get, checkUrl)
                    ' A currentVersion that does not form a valid product token makes ParseAdd
                    ' throw, which the catch below turns into CheckFailed.
                    request.Headers.UserAgent.ParseAdd($"AnyToneCPS/{currentVersion}")

                    ' ResponseContentRead makes the call wait until the whole body is buffered,
                    ' which suits the small version document.
                    Using response = Await Http.SendAsync(request,
                        HttpCompletionOption.ResponseContentRead,
                        cancellationToken)

                        ' Non-success status codes throw here and are therefore reported as
                        ' CheckFailed, not as UpToDate.
                        response.EnsureSuccessStatusCode()

                        Dim json = Await response.Content.ReadAsStringAsync(cancellationToken)
                        Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                        ' Case-insensitive matching lets JSON property names in any casing bind to
                        ' UpdateInfo; a JSON literal null yields Nothing.
                        Dim info As UpdateInfo = JsonSerializer.Deserialize(Of UpdateInfo)(json, options)

                        ' The version comparison itself is left to UpdateInfo.IsNewerThan.
                        If info IsNot Nothing AndAlso info.IsNewerThan(currentVersion) Then
                            Return New UpdateCheckResult With {
                                .Status = UpdateCheckStatus.UpdateAvailable,
                                .UpdateInfo = info,
                                .CurrentVersion = currentVersion
                            }
                        End If

                        ' Reached both when the remote version is not newer and when info is
                        ' Nothing, so callers must not assume UpdateInfo is set for UpToDate.
                        Return New UpdateCheckResult With {
                            .Status = UpdateCheckStatus.UpToDate,
                            .UpdateInfo = info,
                            .CurrentVersion = currentVersion
                        }
                    End Using
                End Using
            Catch ex As Exception
                ' Every exception, including cancellation, network errors and malformed JSON, is
                ' folded into a CheckFailed result, so this method does not throw to its caller.
                Return New UpdateCheckResult With {
                    .Status = UpdateCheckStatus.CheckFailed,
                    .ErrorMessage = ex.Message,
                    .CurrentVersion = currentVersion
                }
            End Try
        End Function

        ''' <summary>
        ''' Download a file from downloadUrl to destinationFilePath.
        ''' Progress is reported as percent (0-100).
        ''' </summary>
        Public Shared Async Function DownloadFileWithProgressAsync(downloadUrl As String,
                                                                   destinationFilePath As String,
                                                                   progress As IProgress(Of Double),
                                                                   cancellationToken As Threading.CancellationToken) As Task
            ' ResponseHeadersRead returns once headers arrive, so the body is streamed in chunks
            ' instead of being buffered in memory.
            Using response As HttpResponseMessage = Await Http.GetAsync(
                downloadUrl,
                HttpCompletionOption.ResponseHeadersRead,
                cancellationToken)

                response.EnsureSuccessStatusCode()

                ' ContentLength is Nothing when the server sends no length header, which disables
                ' percentage reporting below.
                Dim totalBytes As Long? = response.Content.Headers.ContentLength
                ' Data goes to a sibling ".part" file and is renamed only after a complete read,
                ' so a failed or cancelled download leaves the destination file untouched.
                Dim tempFile = destinationFilePath & ".part"

                If File.Exists(tempFile) Then
                    ' Deletion of a stale part file is best effort; FileMode.Create below
                    ' truncates an existing file anyway.
                    Try
                        File.Delete(tempFile)
                    Catch
                    End Try
                End If

                Using contentStream As Stream = Await response.Content.ReadAsStreamAsync(cancellationToken)
                    Using fileStream As New FileStream(tempFile, FileMode.Create, FileAccess.Write, FileShare.None, 16 * 1024, True)
                        Dim buffer(16 * 1024 - 1) As Byte
                        Dim totalRead As Long = 0
                        Dim read = 0

                        Do
                            ' Cancellation is checked before every chunk as well as being passed
                            ' to each read and write.
                            cancellationToken.ThrowIfCancellationRequested()

                            read = Await contentStream.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
                            ' A zero-byte read marks the end of the stream.
                            If read = 0 Then Exit Do

                            Await fileStream.WriteAsync(buffer, 0, read, cancellationToken)
                            totalRead += read

                            ' Example: 8192 of 32768 bytes reports 25.0; Math.Min keeps the value
                            ' at 100 if the server sends more than it declared.
                            If totalBytes.HasValue AndAlso totalBytes.Value > 0 AndAlso progress IsNot Nothing Then
                                Dim percent = totalRead / totalBytes.Value * 100.0
                                progress.Report(Math.Min(100.0, percent))
                            End If
                        Loop

                        ' A final 100 is reported even when the length was unknown and no
                        ' intermediate values were sent.
                        If progress IsNot Nothing Then
                            progress.Report(100.0)
                        End If
                    End Using
                End Using

                ' File.Move without an overwrite flag fails on an existing target, so the old file
                ' is removed first.
                If File.Exists(destinationFilePath) Then
                    File.Delete(destinationFilePath)
                End If

                File.Move(tempFile, destinationFilePath)
            End Using
        End Function

    End Class

End Namespace
