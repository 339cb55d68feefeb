Namespace Models

    ''' <summary>
    ''' Combined result of an update check.
    ''' </summary>
    Public Class UpdateCheckResult

        ''' <summary>
        ''' Result status.
        ''' </summary>
        Public Property Status As UpdateCheckStatus

        ''' <summary>
        ''' Remote update metadata (set when Status = UpdateAvailable or UpToDate).
        ''' </summary>
        Public Property UpdateInfo As UpdateInfo

        ''' <summary>
        ''' Error message (set when Status = CheckFailed).
        ''' </summary>
        Public Property ErrorMessage As String = String.Empty

        ''' <summary>
        ''' Current application version (e.g. "0.1.0").
        ''' </summary>
        Public Property CurrentVersion As String = String.Empty

        ''' <summary>
        ''' Convenient helper for GUI logic.
        ''' </summary>
        Public ReadOnly Property IsUpdateAvailable As Boolean
            Get
                Return Status = UpdateCheckStatus.UpdateAvailable AndAlso
                       UpdateInfo IsNot Nothing
            End Get
        End Property

    End Class

End Namespace
