' Turns imported contacts into the binary pieces of a radio contact memory: packed variable-length
' records, an index of 8-byte key/offset pairs sorted by ID, and a 16-byte meta block. Compile
' filters contacts by radio ID and encodes each record and its index entry in one pass. It then
' sorts the index, pads both tables to 16-byte multiples and derives the end address from the
' profile's data block geometry.
Imports System.Globalization
Imports System.Text
Imports AnyToneCPS.Core.Models

Namespace Compilation
    Public NotInheritable Class ContactBinaryCompiler
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Contacts whose ID is not a plain number from 1 to 16777215 are dropped without any
        ''' report. If none remain, InvalidOperationException is thrown, so a result is never empty.
        ''' </summary>
        Public Shared Function Compile(contacts As IEnumerable(Of DigitalContact), profile As RadioMemoryProfile) As CompiledContactDatabase
            If contacts Is Nothing Then Throw New ArgumentNullException(NameOf(contacts))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            Dim validContacts As New List(Of DigitalContact)()
            For Each contact In contacts
                If Not String.IsNullOrWhiteSpace(contact.RadioId) Then
                    Dim ridInt As UInteger
                    ' NumberStyles.None accepts digits only, so IDs such as " 123" or "+5" are
                    ' skipped.
                    If UInteger.TryParse(contact.RadioId, NumberStyles.None, CultureInfo.InvariantCulture, ridInt) AndAlso
                       ridInt > 0UI AndAlso ridInt <= 16777215UI Then
                        validContacts.Add(contact)
                    End If
                End If
            Next

            If validContacts.Count = 0 Then
                Throw New InvalidOperationException("Es wurden keine gültigen Kontakte zur Kompilierung gefunden.")
            End If

            Dim contactData As New List(Of Byte)(validContacts.Count * 64)
            Dim orderEntries As New List(Of OrderEntry)(validContacts.Count)

            For Each contact In validContacts
                Dim ridInt As UInteger = UInteger.Parse(contact.RadioId, NumberStyles.None, CultureInfo.InvariantCulture)
                ' IDs are written as eight BCD digits in four bytes. Example: 1234567 pads to
                ' "01234567", giving bytes 01 23 45 67 and ridBcdInt32 = &H01234567.
                Dim ridStr As String = ridInt.ToString().PadLeft(8, "0"c)

                Dim ridBcd(3) As Byte
                For i As Integer = 0 To 3
                    Dim digit1 As Integer = AscW(ridStr.Chars(i * 2)) - AscW("0"c)
                    Dim digit2 As Integer = AscW(ridStr.Chars(i * 2 + 1)) - AscW("0"c)
                    ridBcd(i) = CByte((digit1 << 4) Or digit2)
                Next

                Dim ridBcdInt32 As UInteger = (CUInt(ridBcd(0)) << 24) Or
                                              (CUInt(ridBcd(1)) << 16) Or
                                              (CUInt(ridBcd(2)) << 8) Or
                                              CUInt(ridBcd(3))

                ' Call type and call alert match exactly apart from case. Any other text,
                ' including an empty string, encodes as 0.
                Dim callTypeByte As Byte = 0
                If String.Equals(contact.CallType, "Group Call", StringComparison.OrdinalIgnoreCase) Then
                    callTypeByte = &H1
                ElseIf String.Equals(contact.CallType, "All", StringComparison.OrdinalIgnoreCase) Then
                    callTypeByte = &H2
                End If

                Dim callAlertByte As Byte = 0
                If String.Equals(contact.CallAlert, "Ring", StringComparison.OrdinalIgnoreCase) Then
                    callAlertByte = &H1
                ElseIf String.Equals(contact.CallAlert, "Online Alert", StringComparison.OrdinalIgnoreCase) Then
                    callAlertByte = 2
                End If

                ' Byte offset of this record within contactData. Records are packed back to back,
                ' so each offset depends on the actual lengths of the earlier records.
                Dim offsetValue As UInteger = CUInt(contactData.Count)

                ' Record layout: call type, four BCD ID bytes, alert byte, then six
                ' zero-terminated ASCII strings. Each string takes its length plus one byte, so a
                ' record spans 12 to 99 bytes.
                contactData.Add(callTypeByte)
                contactData.AddRange(ridBcd)
                contactData.Add(callAlertByte)

                AppendNullTerminatedAscii(contactData, contact.Name, 16)
                AppendNullTerminatedAscii(contactData, contact.City, 15)
                AppendNullTerminatedAscii(contactData, contact.Callsign, 8)
                AppendNullTerminatedAscii(contactData, contact.State, 16)
                AppendNullTerminatedAscii(contactData, contact.Country, 16)
                AppendNullTerminatedAscii(contactData, contact.Remarks, 16)

                ' The sort key is the BCD value shifted left, with the group-call flag in bit 0.
                ' This puts private and group entries with the same ID next to each other, private
                ' first. "All" calls get the same key as private calls. The first of the eight
                ' digits is always 0 or 1, so the shift never loses the top bit. Example:
                ' &H01234567 as a group call gives &H02468ACF.
                Dim orderKey As UInteger = (ridBcdInt32 << 1) Or CUInt(If(callTypeByte = &H1, 1, 0))

                Dim entry As New OrderEntry() With {
                    .OrderRidInt = orderKey,
                    .OrderRidBytes = BitConverter.GetBytes(orderKey),
                    .OffsetBytes = BitConverter.GetBytes(offsetValue)
                }
                orderEntries.Add(entry)
            Next

            ' Two contacts with the same ID and the same call-type bit get equal keys. List.Sort
            ' is not stable, so their relative order is unspecified.
            orderEntries.Sort(Function(a, b) a.OrderRidInt.CompareTo(b.OrderRidInt))

            Dim orderData As New List(Of Byte)(orderEntries.Count * 8 + 16)
            For Each entry In orderEntries
                orderData.AddRange(entry.OrderRidBytes)
                orderData.AddRange(entry.OffsetBytes)
            Next

            ' Index entries are 8 bytes each: the key, then the offset, both in BitConverter byte
            ' order. The index is padded with &HFF, so three contacts give 24 bytes plus 8 padding
            ' bytes.
            Dim orderRemainder As Integer = orderData.Count Mod 16
            If orderRemainder > 0 Then
                Dim orderPaddingNeeded As Integer = 16 - orderRemainder
                For i As Integer = 1 To orderPaddingNeeded
                    orderData.Add(&HFF)
                Next
            End If

            ' The record area is padded with zeros instead, and this padding is counted in the end
            ' address below.
            Dim contactRemainder As Integer = contactData.Count Mod 16
            If contactRemainder > 0 Then
                Dim contactPaddingNeeded As Integer = 16 - contactRemainder
                For i As Integer = 1 To contactPaddingNeeded
                    contactData.Add(0)
                Next
            End If

            ' The data region is written in blocks of DataBlockLength bytes whose starts lie
            ' DataBlockStride apart, so the end address skips the gaps. Example: with a length of
            ' 100, a stride of 256 and 250 bytes, two full blocks plus 50 bytes give DataAddress +
            ' 562. DataBlockLength must be nonzero.
            Dim dataByteCount As Integer = contactData.Count
            Dim padOffset As Integer = dataByteCount Mod profile.DataBlockLength
            Dim blockCount As Integer = dataByteCount \ profile.DataBlockLength
            Dim endAddress As UInteger = profile.DataAddress + (CUInt(blockCount) * profile.DataBlockStride) + CUInt(padOffset)

            ' Meta block: contact count in bytes 0-3, end address in bytes 4-7, and the remaining
            ' eight bytes zero.
            Dim metaBlock(15) As Byte
            Array.Copy(BitConverter.GetBytes(orderEntries.Count), 0, metaBlock, 0, 4)
            Array.Copy(BitConverter.GetBytes(endAddress), 0, metaBlock, 4, 4)

            Return New CompiledContactDatabase() With {
                .ContactCount = orderEntries.Count,
                .MetaBlock = metaBlock,
                .OrderData = orderData.ToArray(),
                .ContactData = contactData.ToArray(),
                .EndAddress = endAddress
            }
        End Function

        ''' <summary>
        ''' Writes at most maxChars sanitized ASCII characters followed by one zero byte. Null or
        ''' empty text writes only the terminator. Truncation happens after transliteration, so
        ''' "Müller" counts as the seven characters of "Mueller".
        ''' </summary>
        Private Shared Sub AppendNullTerminatedAscii(target As List(Of Byte), text As String, maxChars As Integer)
            If String.IsNullOrEmpty(text) Then
                target.Add(0)
                Return
            End If

            Dim sanitized As String = SanitizeForRadio(text)
            If sanitized.Length > maxChars Then
                sanitized = sanitized.Substring(0, maxChars)
            End If

            Dim asciiBytes As Byte() = Encoding.ASCII.GetBytes(sanitized)
            For Each b As Byte In asciiBytes
                If b <> 0 Then target.Add(b)
            Next

            target.Add(0)
        End Sub

        ''' <summary>
        ''' Transliterates German umlauts and ß and keeps printable ASCII 32-126. Every other
        ''' character becomes a space, then the ends are trimmed. Example: "Zoë " becomes "Zo".
        ''' </summary>
        Private Shared Function SanitizeForRadio(text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty

            Dim sb As New StringBuilder(text.Length + 4)
            For Each c As Char In text
                Select Case c
                    Case "ä"c : sb.Append("ae")
                    Case "ö"c : sb.Append("oe")
                    Case "ü"c : sb.Append("ue")
                    Case "Ä"c : sb.Append("Ae")
                    Case "Ö"c : sb.Append("Oe")
                    Case "Ü"c : sb.Append("Ue")
                    Case "ß"c : sb.Append("ss")
                    Case Else
                        If AscW(c) >= 32 AndAlso AscW(c) < 127 Then
                            sb.Append(c)
                        Else
                            sb.Append(" "c)
                        End If
                End Select
            Next

            Return sb.ToString().Trim()
        End Function

        Private Class OrderEntry
            Public Property OrderRidInt As UInteger
            Public Property OrderRidBytes As Byte()
            Public Property OffsetBytes As Byte()
        End Class

    End Class
End Namespace
