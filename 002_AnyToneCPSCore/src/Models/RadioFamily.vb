Namespace Models
    ''' <summary>
    ''' Custom is the family of the all-zero AutoDetect profile.
    ''' </summary>
    Public Enum RadioFamily
        D878UV
        D878UVII
        D578UV
        D578UVII
        Custom
    End Enum

End Namespace
