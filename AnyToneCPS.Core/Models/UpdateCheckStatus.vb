Namespace Models

    ''' <summary>
    ''' Result status of an update check.
    ''' </summary>
    Public Enum UpdateCheckStatus As Integer

        ''' <summary>
        ''' The local application is the latest release.
        ''' </summary>
        UpToDate = 0

        ''' <summary>
        ''' A newer version is available.
        ''' </summary>
        UpdateAvailable = 1

        ''' <summary>
        ''' Network/parse error (no update info available).
        ''' </summary>
        CheckFailed = 2

    End Enum

End Namespace
