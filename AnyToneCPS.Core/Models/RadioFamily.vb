' Identifies a profile's model line; Custom marks the auto-detect placeholder.
Namespace Models
    Public Enum RadioFamily As Integer
        D878UV = 0
        D878UVII = 1
        D578UV = 2
        D578UVII = 3
        D890UV = 4
        Custom = 5
    End Enum

End Namespace
