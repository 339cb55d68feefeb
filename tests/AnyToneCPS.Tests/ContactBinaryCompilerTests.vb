Imports System.Text
Imports AnyToneCPS.Core.Compilation
Imports AnyToneCPS.Core.Models
Imports Xunit

Public Class ContactBinaryCompilerTests

    ''' <summary>
    ''' Defaults chosen so each record has known texts: Callsign is "CS" plus the ID, City is
    ''' "City", CallAlert is "Ring". The assertions expect Ring to become byte 01. State, Country
    ''' and Remarks stay unset, so they come out empty.
    ''' </summary>
    Private Shared Function Contact(id As String, Optional name As String = "", Optional callType As String = "Private Call") As DigitalContact
        Return New DigitalContact With {.RadioId = id, .Name = name, .Callsign = "CS" & id, .City = "City", .CallType = callType, .CallAlert = "Ring"}
    End Function

    ''' <summary>Reads the record at offset: call type, BCD ID, call alert and the six texts.</summary>
    Friend Shared Function ReadRecord(data As Byte(), offset As Integer) As String()
        ' The first three fields are header bytes. Byte 0 is the call type, bytes 1 to 4 are the
        ' ID in BCD (shown as hex pairs such as "00-00-10-01"), and byte 5 is the call alert. The
        ' texts start after these six bytes.
        Dim fields As New List(Of String) From {data(offset).ToString("X2"), BitConverter.ToString(data, offset + 1, 4), data(offset + 5).ToString("X2")}
        Dim position = offset + 6
        For field = 1 To 6
            ' Each text must end in a zero byte. Without one, IndexOf returns -1 and GetString
            ' throws. The next text starts one past the terminator.
            Dim terminator = Array.IndexOf(data, CByte(0), position)
            fields.Add(Encoding.ASCII.GetString(data, position, terminator - position))
            position = terminator + 1
        Next
        Return fields.ToArray()
    End Function

    <Fact>
    Public Sub Compile_BuildsMetaBlockSortedIndexAndRecords()
        Dim profile = RadioMemoryProfile.D878UVII

        Dim compiled = ContactBinaryCompiler.Compile({Contact("2621234", "Anna"), Contact("262", "Bayern", "Group Call"), Contact("1001", "Carl")}, profile)

        Assert.Equal(3, compiled.ContactCount)
        ' The meta block is 16 bytes: an Int32 contact count at offset 0, the UInt32 end address
        ' at offset 4, and eight zero bytes.
        Assert.Equal(3, BitConverter.ToInt32(compiled.MetaBlock, 0))
        ' The data here fits in the first block, so the end address is simply DataAddress plus the
        ' record bytes.
        Assert.Equal(profile.DataAddress + CUInt(compiled.ContactData.Length), BitConverter.ToUInt32(compiled.MetaBlock, 4))
        Assert.Equal(compiled.EndAddress, BitConverter.ToUInt32(compiled.MetaBlock, 4))
        Assert.Equal(New Byte(7) {}, compiled.MetaBlock.Skip(8).ToArray())

        ' The index is made of 8-byte entries. Each holds a UInt32 sort key, then an Int32 offset
        ' into ContactData.
        Dim keys = Enumerable.Range(0, 3).Select(Function(i) BitConverter.ToUInt32(compiled.OrderData, i * 8)).ToArray()
        ' The key is the BCD ID shifted left by one, plus 1 for a group call. For example, 262
        ' gives 0x262<<1 = 0x4C4, plus 1 = 0x4C5. 1001 gives 0x2002, and 2621234 gives 0x4C42468.
        ' Keys are sorted ascending, not in input order.
        Assert.Equal({&H4C5UI, &H2002UI, &H4C42468UI}, keys)
        Dim records = Enumerable.Range(0, 3).Select(Function(i) ReadRecord(compiled.ContactData, BitConverter.ToInt32(compiled.OrderData, i * 8 + 4))).ToArray()
        Assert.Equal({"01", "00-00-02-62", "01", "Bayern", "City", "CS262", "", "", ""}, records(0))
        Assert.Equal({"00", "00-00-10-01", "01", "Carl", "City", "CS1001", "", "", ""}, records(1))
        ' The callsign "CS2621234" has nine characters and comes back cut to eight, "CS262123".
        Assert.Equal({"00", "02-62-12-34", "01", "Anna", "City", "CS262123", "", "", ""}, records(2))
    End Sub

    <Fact>
    Public Sub Compile_DropsUnusableIdsAndFailsWhenNoneIsLeft()
        ' The dropped IDs are "abc" (not a number), "0", "16777216" (above 16777215, the largest
        ' 24-bit value) and " 5" (leading space). Only 16777215 remains.
        Dim compiled = ContactBinaryCompiler.Compile({Contact("abc"), Contact("0"), Contact("16777216"), Contact(" 5"), Contact("16777215")}, RadioMemoryProfile.D878UV)

        Assert.Equal(1, compiled.ContactCount)
        Assert.Equal("16-77-72-15", ReadRecord(compiled.ContactData, 0)(1))
        ' When no usable ID is left, Compile throws instead of returning an empty list.
        Assert.Throws(Of InvalidOperationException)(Function() ContactBinaryCompiler.Compile({Contact("x"), Contact("")}, RadioMemoryProfile.D878UV))
    End Sub

    <Fact>
    Public Sub Compile_KeysGroupCallsAfterPrivateCallsOfTheSameId()
        ' The group call is given first, but its key (private key + 1) sorts it after the private
        ' call with the same ID.
        Dim compiled = ContactBinaryCompiler.Compile({Contact("2621234", callType:="Group Call"), Contact("2621234")}, RadioMemoryProfile.D878UV)

        Assert.Equal(&H4C42468UI, BitConverter.ToUInt32(compiled.OrderData, 0))
        Assert.Equal(&H4C42469UI, BitConverter.ToUInt32(compiled.OrderData, 8))
        ' The second index entry is the group call, and it points at offset 0. Records stay in
        ' input order; only the index is sorted.
        Assert.Equal(0, BitConverter.ToInt32(compiled.OrderData, 12))
        ' The first record starts with call type 1 (group), then the BCD ID 02 62 12 34.
        Assert.Equal(New Byte() {1, 2, &H62, &H12, &H34}, compiled.ContactData.Take(5).ToArray())
    End Sub

    <Fact>
    Public Sub Compile_PadsIndexWithFFAndRecordsWithZero()
        Dim compiled = ContactBinaryCompiler.Compile({Contact("1"), Contact("2"), Contact("3")}, RadioMemoryProfile.D878UV)

        ' Three index entries fill 24 bytes, and the rest up to 32 is 0xFF.
        Assert.Equal(32, compiled.OrderData.Length)
        Assert.All(compiled.OrderData.Skip(24), Sub(b) Assert.Equal(&HFF, b))
        ' Each record: 6 header bytes, then "", "City", "CS1" and three empty texts with terminators.
        Dim used = 3 * (6 + 1 + 5 + 4 + 3)
        ' Three 19-byte records make 57 bytes, padded with zeros to 64.
        Assert.Equal(64, compiled.ContactData.Length)
        Assert.All(compiled.ContactData.Skip(used), Sub(b) Assert.Equal(0, b))
    End Sub

    <Fact>
    Public Sub Compile_ExpandsUmlautsBeforeTruncating()
        ' Umlauts and ß expand first, giving "Joerg Muessiggaenger Strasse". Only then is the name
        ' cut to 16 characters, "Joerg Muessiggae".
        Dim c = Contact("1", "Jörg Müßiggänger Straße")
        c.Remarks = "€uro ✓"

        Dim record = ReadRecord(ContactBinaryCompiler.Compile({c}, RadioMemoryProfile.D878UV).ContactData, 0)

        Assert.Equal("Joerg Muessiggae", record(3))
        ' The euro sign and check mark have no ASCII form and vanish, leaving "uro". This is the
        ' sixth text, the remarks.
        Assert.Equal("uro", record(8))
    End Sub

    <Fact>
    Public Sub Compile_EndAddressFollowsTheBlockLayoutOnceDataPassesABlock()
        Dim profile As New RadioMemoryProfile("Test", RadioFamily.Custom, 0UI, 0UI, 16, &H100UI, &H1000UI, 32, &H1000UI)

        Dim compiled = ContactBinaryCompiler.Compile({Contact("1", "Anna"), Contact("2", "Bert")}, profile)

        Assert.Equal(48, compiled.ContactData.Length)
        ' Two 23-byte records pad to 48. The expected 0x2010 is 0x1000 plus one 0x1000 step plus
        ' the 16 bytes left over past a 32-byte block, not 0x1000 + 48.
        Assert.Equal(&H1000UI + &H1000UI + 16UI, compiled.EndAddress)
    End Sub
End Class
