' Reads contact rows from a CSV file or a string into DigitalContact objects. Both entry points
' feed ImportReader, which maps header names to column indexes without regard to case and requires
' all nine expected columns. It builds one contact per non-blank record and finally runs
' ContactValidator over the whole list. Column order does not matter, and extra columns are
' ignored.
Imports System.IO
Imports System.Text
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Core.Validation
Imports Microsoft.VisualBasic.FileIO

Namespace Csv
    Public NotInheritable Class ContactCsvImporter
        Private Shared ReadOnly RequiredHeaders() As String = {
            "Radio ID", "Callsign", "Name", "City", "State", "Country", "Remarks", "Call Type", "Call Alert"
        }

        Private Sub New()
        End Sub

        Public Shared Function ImportFile(path As String) As CsvImportResult
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Es wurde keine Datei angegeben.", NameOf(path))
            If Not File.Exists(path) Then Throw New FileNotFoundException("CSV-Datei nicht gefunden.", path)

            ' Strict UTF-8 throws on invalid byte sequences instead of substituting characters. A
            ' byte order mark, if present, can still switch the reader to UTF-16 or UTF-32.
            Using reader As New StreamReader(path, New UTF8Encoding(False, True), detectEncodingFromByteOrderMarks:=True)
                Return ImportReader(reader, path)
            End Using
        End Function

        Public Shared Function ImportText(csvText As String, sourceName As String) As CsvImportResult
            ' Blank text is rejected before any parsing.
            If String.IsNullOrWhiteSpace(csvText) Then Throw New InvalidDataException("Der Server hat eine leere Antwort geliefert.")

            Using reader As New StringReader(csvText)
                Return ImportReader(reader, sourceName)
            End Using
        End Function

        Private Shared Function ImportReader(reader As TextReader, sourceName As String) As CsvImportResult
            Dim result As New CsvImportResult() With {
                .SourcePath = If(sourceName, String.Empty)
            }

            Using parser As New TextFieldParser(reader)
                parser.TextFieldType = FieldType.Delimited
                parser.SetDelimiters(",")
                ' Quoted fields may contain commas. Whitespace is kept at this point and trimmed
                ' per field in ReadField.
                parser.HasFieldsEnclosedInQuotes = True
                parser.TrimWhiteSpace = False

                If parser.EndOfData Then Throw New InvalidDataException("Die CSV-Datei ist leer.")

                Dim headerFields = parser.ReadFields()
                If headerFields Is Nothing Then Throw New InvalidDataException("Die CSV-Kopfzeile konnte nicht gelesen werden.")

                Dim headerMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For index As Integer = 0 To headerFields.Length - 1
                    ' Trims the name and removes a leading U+FEFF, which survives when text
                    ' carrying a byte order mark arrives through ImportText. With duplicate header
                    ' names, the first column wins.
                    Dim name As String = headerFields(index).Trim().TrimStart(ChrW(&HFEFF))
                    If Not headerMap.ContainsKey(name) Then
                        headerMap.Add(name, index)
                    End If
                Next

                ' All missing columns are reported together in a single exception.
                Dim missing() As String = RequiredHeaders.Where(Function(header) Not headerMap.ContainsKey(header)).ToArray()
                If missing.Length > 0 Then
                    Throw New InvalidDataException("Folgende CSV-Spalten fehlen: " & String.Join(", ", missing))
                End If

                ' Counts records with the header as 1, so the first data row gets 2. Skipped
                ' all-blank rows still advance the count. A quoted field spanning several lines
                ' makes it differ from the physical line number.
                Dim currentRecord As Integer = 1
                While Not parser.EndOfData
                    Dim fields = parser.ReadFields()
                    currentRecord += 1
                    If fields Is Nothing Then Continue While
                    If fields.All(Function(field) String.IsNullOrWhiteSpace(field)) Then Continue While

                    Dim item As New DigitalContact() With {
                        .SourceRowNumber = currentRecord,
                        .RadioId = ReadField(fields, headerMap, "Radio ID"),
                        .Callsign = ReadField(fields, headerMap, "Callsign"),
                        .Name = ReadField(fields, headerMap, "Name"),
                        .City = ReadField(fields, headerMap, "City"),
                        .State = ReadField(fields, headerMap, "State"),
                        .Country = ReadField(fields, headerMap, "Country"),
                        .Remarks = ReadField(fields, headerMap, "Remarks"),
                        .CallType = ReadField(fields, headerMap, "Call Type"),
                        .CallAlert = ReadField(fields, headerMap, "Call Alert")
                    }
                    ' No filtering happens here: every non-blank row is added before validation.
                    result.Contacts.Add(item)
                End While
            End Using

            result.Validation = ContactValidator.Validate(result.Contacts)
            Return result
        End Function

        ''' <summary>
        ''' Rows shorter than the header yield empty strings for the missing columns. Only required
        ''' headers are passed, and the check above guarantees they exist in headerMap.
        ''' </summary>
        Private Shared Function ReadField(fields() As String, headerMap As Dictionary(Of String, Integer), header As String) As String
            Dim index As Integer = headerMap(header)
            If index < 0 OrElse index >= fields.Length Then Return String.Empty
            Return (If(fields(index), String.Empty)).Trim()
        End Function

    End Class
End Namespace
