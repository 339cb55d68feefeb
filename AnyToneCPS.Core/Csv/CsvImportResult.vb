' Carries one import's output: the parsed contacts, an error list, the validator result and the
' source name. Validation stays Nothing until the importer sets it.
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Core.Validation

Namespace Csv
    Public Class CsvImportResult
        Public Property Contacts As List(Of DigitalContact)
        Public Property Errors As List(Of String)
        Public Property Validation As ContactValidationResult
        Public Property SourcePath As String

        Public Sub New()
            SourcePath = String.Empty
            Contacts = New List(Of DigitalContact)()
            Errors = New List(Of String)()
        End Sub
    End Class
End Namespace
