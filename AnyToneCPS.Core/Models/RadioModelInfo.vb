' Wraps the raw model and firmware strings from a device and trims NUL characters and spaces from
' both ends. It picks a memory profile from the model through FromDeviceString and builds a
' display text from all three. A Nothing model becomes empty and therefore maps to D878UVII.
Namespace Models
    Public Class RadioModelInfo
        Public Property RawModel As String = String.Empty
        Public Property RawVersion As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property Profile As RadioMemoryProfile

        Public Sub New(rawModel As String, rawVersion As String)
            Me.RawModel = If(rawModel, String.Empty).Trim(ChrW(0), " "c)
            Me.RawVersion = If(rawVersion, String.Empty).Trim(ChrW(0), " "c)
            Me.Profile = RadioMemoryProfile.FromDeviceString(Me.RawModel)
            Me.DisplayName = $"{Profile.Name} (Gerät: {Me.RawModel}, Firmware: {Me.RawVersion})"
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class
End Namespace
