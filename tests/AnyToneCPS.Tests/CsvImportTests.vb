Imports System.IO
Imports System.Text
Imports AnyToneCPS.Core.Csv
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Core.Validation
Imports Xunit

Public Class CsvImportTests
    ''' <summary>
    ''' These are the nine column names the importer requires. RadioConnectionServiceTests reuses
    ''' them to build its CSV text.
    ''' </summary>
    Friend Const Header As String = "Radio ID,Callsign,Name,City,State,Country,Remarks,Call Type,Call Alert"

    <Fact>
    Public Sub ImportFile_ReadsContactsInFileOrderWithTheWindowsCounts()
        Dim path = IO.Path.GetTempFileName()
        Try
            ' The file is UTF-8 without a byte order mark and uses CRLF line ends. "Köln" checks
            ' that the non-ASCII letter survives the read.
            File.WriteAllText(path, String.Join(vbCrLf,
                Header,
                "2621234,DL1ABC,Anna,Berlin,Berlin,Germany,Club,Private Call,None",
                "12ab,DL2BAD,Bert,Bonn,NRW,Germany,,Private Call,None",
                "2621234,DL3DUP,Carl,Köln,NRW,Germany,,Private Call,Ring",
                "262,TG262,,,,Germany,,Group Call,None"), New UTF8Encoding(False))

            Dim result = ContactCsvImporter.ImportFile(path)

            Assert.Equal(path, result.SourcePath)
            ' Invalid and duplicate rows are still returned, in file order. Row numbers count the
            ' header as row 1.
            Assert.Equal({"2621234", "12ab", "2621234", "262"}, result.Contacts.Select(Function(c) c.RadioId))
            Assert.Equal({2, 3, 4, 5}, result.Contacts.Select(Function(c) c.SourceRowNumber))
            Dim first = result.Contacts(0)
            Assert.Equal({"DL1ABC", "Anna", "Berlin", "Berlin", "Germany", "Club", "Private Call", "None"},
                         {first.Callsign, first.Name, first.City, first.State, first.Country, first.Remarks, first.CallType, first.CallAlert})
            Assert.Equal("Köln", result.Contacts(2).City)
            Assert.Equal("Group Call", result.Contacts(3).CallType)
            ' Validation counts are 1 for the "12ab" ID, 1 for the second 2621234, and 1 for the
            ' group row with no name.
            Assert.Equal(1, result.Validation.InvalidIdCount)
            Assert.Equal(1, result.Validation.DuplicateIdCount)
            Assert.Equal(1, result.Validation.MissingNameCount)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ImportText_ReadsTheDownloadedListAndRejectsBlankText()
        ' The text uses LF line ends. The second argument is kept as SourcePath exactly as given.
        Dim result = ContactCsvImporter.ImportText(Header & vbLf & "2621234,DL1ABC,Anna,Berlin,,Germany,,Private Call,None", "https://list.example/dmr")

        Assert.Equal("https://list.example/dmr", result.SourcePath)
        Dim contact = Assert.Single(result.Contacts)
        ' DisplayName joins the callsign and the name with an em dash.
        Assert.Equal("DL1ABC — Anna", contact.DisplayName)
        Assert.False(result.Validation.HasErrors)

        ' Text with only whitespace and a line break is rejected rather than returning an empty
        ' result.
        Assert.Throws(Of InvalidDataException)(Function() ContactCsvImporter.ImportText("  " & vbCrLf, "x"))
    End Sub

    <Fact>
    Public Sub Import_ListsEveryMissingColumn()
        Dim ex = Assert.Throws(Of InvalidDataException)(Function() ContactCsvImporter.ImportText("Radio ID,Name,City,State,Country,Remarks,Call Type" & vbLf & "1,A,B,C,D,E,F", "x"))

        ' All missing columns are named in one message, in the order of the expected header.
        Assert.Equal("Folgende CSV-Spalten fehlen: Callsign, Call Alert", ex.Message)
    End Sub

    <Fact>
    Public Sub Import_HandlesByteOrderMarkQuotesShortAndBlankRows()
        ' The byte order mark is stripped. Columns match in any order and regardless of case
        ' ("radio id"), and the unknown "Extra" column is ignored.
        Dim text = ChrW(&HFEFF) & "Call Alert,radio id,Name,Callsign,City,State,Country,Remarks,Call Type,Extra" & vbLf &
            "None,1001,""Meier, Hans"",DL1AA,""Bad Soden, Taunus""" & vbLf &
            ",,,,,,,,," & vbLf &
            vbLf &
            "Ring, 1002 ,Eva,DL2BB,Ulm,BW,Germany,""says """"hi"""""",Group Call,ignored"

        Dim result = ContactCsvImporter.ImportText(text, "x")

        Assert.Equal(2, result.Contacts.Count)
        Dim first = result.Contacts(0)
        Assert.Equal({"1001", "Meier, Hans", "DL1AA", "Bad Soden, Taunus", "", "", "None"},
                     {first.RadioId, first.Name, first.Callsign, first.City, first.State, first.CallType, first.CallAlert})
        Dim second = result.Contacts(1)
        Assert.Equal(2, first.SourceRowNumber)
        Assert.Equal(4, second.SourceRowNumber)
        ' The spaces around " 1002 " are trimmed, and a doubled quote inside a quoted field
        ' becomes one quote.
        Assert.Equal({"1002", "says ""hi""", "Group Call", "Ring"}, {second.RadioId, second.Remarks, second.CallType, second.CallAlert})
    End Sub

    <Fact>
    Public Sub Validator_CountsInvalidDuplicateAndNamelessContacts()
        ' Only the two "1" contacts lack a name.
        Dim contacts = {"1", "16777215", "0", "16777216", "+5", "", "1"}.Select(Function(id) New DigitalContact With {.RadioId = id, .Name = If(id = "1", "", "N")}).ToList()

        Dim result = ContactValidator.Validate(contacts)

        ' ValidCount counts "1" once and "16777215". The second "1" counts as a duplicate, not as
        ' valid.
        Assert.Equal(2, result.ValidCount)
        ' The four invalid IDs are "0", "16777216" (above the 24-bit range), "+5" (a sign is not
        ' accepted) and "".
        Assert.Equal(4, result.InvalidIdCount)
        Assert.Equal(1, result.DuplicateIdCount)
        Assert.Equal(2, result.MissingNameCount)
        Assert.Equal(5, result.Issues.Count)
        Assert.True(result.HasErrors)

        ' A missing name alone is counted but does not make HasErrors true.
        Dim namesOnly = ContactValidator.Validate({New DigitalContact With {.RadioId = "7"}})
        Assert.Equal(1, namesOnly.MissingNameCount)
        Assert.False(namesOnly.HasErrors)
    End Sub
End Class
