Imports System.IO
Imports System.Threading
Imports AnyToneCPS.App
Imports AnyToneCPS.Core.Compilation
Imports AnyToneCPS.Core.Csv
Imports AnyToneCPS.Core.Models
Imports AnyToneCPS.Stubs
Imports Xunit

Public Class RadioConnectionServiceTests

    <Fact>
    Public Sub IdentifyRadio_GivesModelFirmwareAndProfile()
        Using radio As New StandInRadio("ID878UV2", "V4.00" & ChrW(0))
            Dim info = RadioConnectionService.IdentifyRadio(radio.PortName)

            Assert.Equal("ID878UV2", info.RawModel)
            Assert.Equal("V4.00", info.RawVersion)
            Assert.Equal(RadioFamily.D878UVII, info.Profile.Family)
            ' Identifying the radio sends command 0x02 exactly once.
            Assert.Equal(1, radio.IdentifyCount)
        End Using
    End Sub

    <Fact>
    Public Sub WriteDigitalContacts_PutsTheCompiledListWhereTheProfileSays()
        ' AutoDetect asks the radio for its model first. The chosen profile is written with enough
        ' contacts (98 bytes each) to fill more than one data block.
        WriteAndCheck(RadioMemoryProfile.AutoDetect, RadioMemoryProfile.D578UV, 3, 1)
        WriteAndCheck(RadioMemoryProfile.D878UVII, RadioMemoryProfile.D878UVII, 1050, 0)

        ' A radio that gives no model data stops an AutoDetect write before anything is written.
        Dim contacts = ContactCsvImporter.ImportText(CsvImportTests.Header & vbLf & "2620001,DL0001XYZ,Name,City,State,Country,,Private Call,None", "test").Contacts
        Using radio As New StandInRadio("", "")
            ' An empty model reply makes the AutoDetect write throw InvalidOperationException.
            Assert.Throws(Of InvalidOperationException)(Sub() RadioConnectionService.WriteDigitalContacts(radio.PortName, contacts, RadioMemoryProfile.AutoDetect, Nothing, CancellationToken.None))
            ' KeyNotFoundException here proves nothing reached the meta address.
            Assert.Throws(Of KeyNotFoundException)(Function() radio.Read(RadioMemoryProfile.D878UVII.MetaAddress, 16))
        End Using
    End Sub

    Private Shared Sub WriteAndCheck(selected As RadioMemoryProfile, expected As RadioMemoryProfile, count As Integer, identifyCount As Integer)
        ' Each row fills all nine columns. IDs run from 2620001 upward, so every contact is valid
        ' and unique.
        Dim csv = CsvImportTests.Header & vbLf & String.Join(vbLf, Enumerable.Range(1, count).Select(Function(i) $"{2620000 + i},DL{i:D4}XYZ,Name Surname {i:D4},City Of Testing,State Of Testing,Country Testing,Remarks Remarks1,Private Call,None"))
        Dim contacts = ContactCsvImporter.ImportText(csv, "test").Contacts
        Dim progress As New ProgressLog(Of RadioProgressReport)()

        Using radio As New StandInRadio("ID578UV" & ChrW(0), "V1.10" & ChrW(0))
            RadioConnectionService.WriteDigitalContacts(radio.PortName, contacts, selected, progress, CancellationToken.None)

            Dim compiled = ContactBinaryCompiler.Compile(contacts, expected)
            Dim length = expected.DataBlockLength
            ' The block count rounds up: for example, 100 bytes in 64-byte blocks gives
            ' (100+63)\64 = 2. Each block is read at DataAddress + block × DataBlockStride, and
            ' the last block reads only its remainder (36 here).
            Dim data = Enumerable.Range(0, (compiled.ContactData.Length + length - 1) \ length).SelectMany(
                Function(block) radio.Read(expected.DataAddress + CUInt(block) * expected.DataBlockStride, Math.Min(length, compiled.ContactData.Length - block * length)))
            Assert.Equal(compiled.MetaBlock, radio.Read(expected.MetaAddress, 16))
            Assert.Equal(compiled.OrderData, radio.Read(expected.OrderAddress, compiled.OrderData.Length))
            Assert.Equal(compiled.ContactData, data)
            ' The last progress report must reach 100 percent.
            Assert.Equal(100, progress.Reports.Last().Percent)
            Assert.Equal(identifyCount, radio.IdentifyCount)
        End Using
    End Sub

    <Fact>
    Public Sub IdentifyRadio_FailsWithoutARadioOnThePort()
        ' The path points at a file that does not exist. Any exception passes, as long as its
        ' message names the port.
        Dim ex = Record.Exception(Function() RadioConnectionService.IdentifyRadio(Path.Combine(Path.GetTempPath(), "no-radio-here")))

        Assert.NotNull(ex)
        Assert.Contains("no-radio-here", ex.Message)
    End Sub
End Class
