Imports System.Text.Json.Serialization

Namespace Models

    ''' <summary>
    ''' Version metadata from version.json on the update server.
    ''' </summary>
    Public Class UpdateInfo

        <JsonPropertyName("version")>
        Public Property Version As String = String.Empty

        <JsonPropertyName("releaseDate")>
        Public Property ReleaseDate As String = String.Empty

        <JsonPropertyName("title")>
        Public Property Title As String = String.Empty

        <JsonPropertyName("downloadUrl")>
        Public Property DownloadUrl As String = String.Empty

        <JsonPropertyName("changelog")>
        Public Property Changelog As String = String.Empty

        <JsonPropertyName("mandatory")>
        Public Property Mandatory As Boolean = False

        ''' <summary>
        ''' Compare the remote version against a local version string.
        ''' Result: True if a newer version is available.
        ''' Robust even when version parts like "0.1" are missing (treated as "0.1.0").
        ''' </summary>
        Public Function IsNewerThan(currentVersionString As String) As Boolean
            If String.IsNullOrWhiteSpace(Version) Then Return False

            Dim current As System.Version = Nothing
            Dim remote As System.Version = Nothing

            If Not TryParseVersion(currentVersionString, current) Then Return False
            If Not TryParseVersion(Version, remote) Then Return False

            Return remote > current
        End Function

        ''' <summary>
        ''' Parse a version string even if build/major-only formats are present.
        ''' Examples: "1" -> "1.0.0", "0.1" -> "0.1.0", "v0.2.3" -> "0.2.3".
        ''' </summary>
        Public Shared Function TryParseVersion(verStr As String, ByRef result As System.Version) As Boolean
            result = Nothing
            If String.IsNullOrWhiteSpace(verStr) Then Return False

            Dim cleaned = verStr.TrimStart("v"c, "V"c).Trim()
            Dim parts = cleaned.Split("."c)

            If parts.Length = 1 Then
                cleaned = cleaned & ".0.0"
            ElseIf parts.Length = 2 Then
                cleaned = cleaned & ".0"
            End If

            Return System.Version.TryParse(cleaned, result)
        End Function

    End Class

End Namespace
