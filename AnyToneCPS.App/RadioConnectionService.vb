Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports AnyToneCPS.Core.Compilation
Imports AnyToneCPS.Core.Models

''' <summary>
''' Kapselt die low-level COM-Port-Kommunikation zum AnyTone-Funkgerät.
'''
''' Der Start von Programmier- und Schreibvorgängen folgt der
''' AnyTone-Handshake-Sequenz: PROGRAM -> QX+ACK, danach Geräteidentifikation
''' über 0x02, Schreiboperationen über 'W', Annahme jedes Datenblocks per ACK.
''' </summary>
Public NotInheritable Class RadioConnectionService

    ''' <summary>
    ''' Baud rate for every port opened by RunInProgrammingMode; the 5000 ms timeouts used here are
    ''' set separately on the port and in each read.
    ''' </summary>
    Private Const DefaultBaudRate As Integer = 921600
    ''' <summary>
    ''' The value 6 serves three roles: it ends every reply read by ReadUntilAck, it is the trailer
    ''' byte of each write frame, and it is the only reply byte Write16Bytes accepts.
    ''' </summary>
    Private Const Ack As Integer = 6

    ''' <summary>
    ''' There is only a private constructor, so the class is used purely through its Shared members
    ''' and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Listet alle auf dem System verfügbaren COM-Ports auf.
    ''' </summary>
    Public Shared Function GetAvailablePorts() As String()
        ' The ordinal case-insensitive sort compares character by character, so "COM10" sorts
        ' before "COM2" because '1' is less than '2'.
        Return SerialPort.GetPortNames().
            OrderBy(Function(portName) portName, StringComparer.OrdinalIgnoreCase).
            ToArray()
    End Function

    ''' <summary>
    ''' Opens the port, runs the PROGRAM/QX handshake, identifies the device, sends END, and closes
    ''' the port before returning.
    ''' </summary>
    Public Shared Function IdentifyRadio(portName As String) As RadioModelInfo
        Return RunInProgrammingMode(portName, AddressOf IdentifyRadioDevice)
    End Function

    ''' <summary>
    ''' The port must already be in programming mode. The reply is split by position: bytes 0–7 form
    ''' the model code and up to 6 following bytes form the variant, both trimmed of NUL, CR, LF,
    ''' space and tab. For example, a 14-byte reply gives model bytes 0–7 and variant bytes 8–13,
    ''' while a 10-byte reply gives variant bytes 8–9.
    ''' </summary>
    Public Shared Function IdentifyRadioDevice(port As SerialPort) As RadioModelInfo
        Dim idResponse = SendCommandAndReadAck(port, {2}, 5000)
        If idResponse Is Nothing OrElse idResponse.Length = 0 Then
            Throw New InvalidOperationException("Das Funkgerät hat keine Identifikationsdaten geliefert.")
        End If

        Dim modelCode As String = String.Empty
        Dim variantCode As String = String.Empty
        If idResponse.Length >= 8 Then
            modelCode = Encoding.ASCII.GetString(idResponse, 0, 8).Trim(ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf, " "c, ControlChars.Tab)
        End If
        If idResponse.Length >= 13 Then
            variantCode = Encoding.ASCII.GetString(idResponse, 8, Math.Min(idResponse.Length - 8, 6)).Trim(ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf, " "c, ControlChars.Tab)
        ElseIf idResponse.Length > 8 Then
            variantCode = Encoding.ASCII.GetString(idResponse, 8, idResponse.Length - 8).Trim(ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf, " "c, ControlChars.Tab)
        End If
        ' This fallback covers replies shorter than 8 bytes and replies whose first 8 bytes trim
        ' to nothing. In those cases the whole reply, including any variant bytes, becomes the
        ' model code.
        If String.IsNullOrWhiteSpace(modelCode) Then
            modelCode = Encoding.ASCII.GetString(idResponse).Trim(ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf, " "c, ControlChars.Tab)
        End If

        Return New RadioModelInfo(modelCode, variantCode)
    End Function

    ''' <summary>
    ''' An empty contact list is rejected before the port is opened. Inside programming mode the
    ''' steps run in this order: resolve the profile, compile, write the meta block, write the order
    ''' table, then write the contact data. Progress goes 1%, 3%, 5%, and then scales from 5% to
    ''' 100% by blocks written.
    ''' </summary>
    Public Shared Sub WriteDigitalContacts(portName As String,
                                           contacts As IReadOnlyList(Of DigitalContact),
                                           requestedProfile As RadioMemoryProfile,
                                           progress As IProgress(Of RadioProgressReport),
                                           cancellationToken As CancellationToken)
        If contacts Is Nothing OrElse contacts.Count = 0 Then
            Throw New InvalidOperationException("Es sind keine Kontakte zum Schreiben vorhanden.")
        End If

        RunInProgrammingMode(
            portName,
            Function(port)
                progress?.Report(New RadioProgressReport With {.Stage = "Verbindung", .Percent = 1, .Details = "Programmiermodus aktiv. Erkenne Gerät ..."})
                ' The profile is resolved inside programming mode because it may send the
                ' identification command to the radio.
                Dim profile = ResolveProfile(port, requestedProfile)

                progress?.Report(New RadioProgressReport With {
                    .Stage = "Kompilierung",
                    .Percent = 3,
                    .Details = $"Kompiliere {contacts.Count:N0} Kontakte für Profil '{profile.Name}' ..."
                })
                Dim compiled = ContactBinaryCompiler.Compile(contacts, profile)
                ' The first cancellation check comes after compilation, before any byte is
                ' written; after this, cancellation is checked once per block.
                cancellationToken.ThrowIfCancellationRequested()

                progress?.Report(New RadioProgressReport With {
                    .Stage = "Metadaten schreiben",
                    .Percent = 5,
                    .Details = $"Schreibe Index-Metadaten an 0x{profile.MetaAddress:X8} ..."
                })
                ' Only the first 16 bytes of MetaBlock, starting at offset 0, are sent, in a
                ' single frame.
                Write16Bytes(port, profile.MetaAddress, compiled.MetaBlock, 0)

                ' Integer division counts only whole 16-byte blocks, matching what
                ' WriteSegmentedBlocks sends, so any remainder is neither counted nor written.
                Dim totalWorkBlocks = compiled.OrderData.Length \ 16 + compiled.ContactData.Length \ 16
                Dim blocksWritten = 0
                ' blocksWritten is passed ByRef, so the counter and progress percentage carry on
                ' from the order table into the contact data instead of restarting.
                WriteSegmentedBlocks(port, profile.OrderAddress, compiled.OrderData, profile.OrderBlockLength, profile.OrderBlockStride, "Schreibe Offsettabelle", blocksWritten, totalWorkBlocks, progress, cancellationToken)
                WriteSegmentedBlocks(port, profile.DataAddress, compiled.ContactData, profile.DataBlockLength, profile.DataBlockStride, "Schreibe Kontaktdaten", blocksWritten, totalWorkBlocks, progress, cancellationToken)

                progress?.Report(New RadioProgressReport With {
                    .Stage = "Abgeschlossen",
                    .Current = totalWorkBlocks,
                    .Total = totalWorkBlocks,
                    .Percent = 100,
                    .Details = $"Erfolgreich {compiled.ContactCount:N0} Kontakte in das Funkgerät geschrieben."
                })
                ' The True value only satisfies the generic Func signature; WriteDigitalContacts
                ' discards it.
                Return True
            End Function)
    End Sub

    ''' <summary>
    ''' An explicit non-Custom profile is used without talking to the radio. Otherwise the radio is
    ''' identified; any identification error is rethrown asking for manual selection. If
    ''' identification gives no profile, the D878UVII profile is used.
    ''' </summary>
    Private Shared Function ResolveProfile(port As SerialPort, requestedProfile As RadioMemoryProfile) As RadioMemoryProfile
        If requestedProfile IsNot Nothing AndAlso requestedProfile.Family <> RadioFamily.Custom Then
            Return requestedProfile
        End If

        Try
            Dim identified = IdentifyRadioDevice(port)
            If identified IsNot Nothing AndAlso identified.Profile IsNot Nothing Then
                Return identified.Profile
            End If
        Catch ex As Exception
            Throw New InvalidOperationException("Das Funkgerät konnte nicht erkannt werden. Wähle das Profil bitte von Hand: " & ex.Message, ex)
        End Try

        Return RadioMemoryProfile.D878UVII
    End Function

    ''' <summary>
    ''' Maps a linear buffer onto device memory made of segments that are blockLength bytes long and
    ''' start blockStride apart. Example: base 0x00800000, blockLength 256, stride 0x1000, offset
    ''' 272 gives segment 1, inner offset 16, address 0x00801010. A 16-byte block stays within one
    ''' segment only when blockLength is a multiple of 16.
    ''' </summary>
    Private Shared Sub WriteSegmentedBlocks(port As SerialPort,
                                            baseAddress As UInteger,
                                            data As Byte(),
                                            blockLength As Integer,
                                            blockStride As UInteger,
                                            stageName As String,
                                            ByRef blocksWritten As Integer,
                                            totalWorkBlocks As Integer,
                                            progress As IProgress(Of RadioProgressReport),
                                            cancellationToken As CancellationToken)
        Dim totalBlocks = data.Length \ 16
        For blockIndex = 0 To totalBlocks - 1
            cancellationToken.ThrowIfCancellationRequested()

            Dim offset = blockIndex * 16
            Dim segmentIndex = offset \ blockLength
            Dim offsetInsideSegment = offset Mod blockLength
            Dim segmentBase = baseAddress + CUInt(segmentIndex) * blockStride
            Dim deviceAddress = segmentBase + CUInt(offsetInsideSegment)
            Write16Bytes(port, deviceAddress, data, offset)
            blocksWritten += 1

            ' Because the counter spans both stages, a report is sent on every 25th block overall
            ' plus on the last block of each stage.
            If progress IsNot Nothing AndAlso (blocksWritten Mod 25 = 0 OrElse blockIndex = totalBlocks - 1) Then
                ' The division is floating-point: for example, 50 of 200 blocks gives 5 + 0.25 ×
                ' 95 = 28.75%.
                Dim percent = 5 + (blocksWritten / totalWorkBlocks * 95)
                progress.Report(New RadioProgressReport With {
                    .Stage = stageName,
                    .Current = blocksWritten,
                    .Total = totalWorkBlocks,
                    .Percent = percent,
                    .Details = $"{stageName}: Block {blocksWritten:N0} von {totalWorkBlocks:N0} (0x{deviceAddress:X8}) - {percent:F1}%"
                })
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends one 24-byte frame built from data(offset) through data(offset + 15), so the caller
    ''' must guarantee offset + 16 does not exceed data.Length. It then waits up to 5 s for exactly
    ''' one reply byte. Any byte other than ACK throws with the target address, and no reply
    ''' surfaces as the port's TimeoutException.
    ''' </summary>
    Private Shared Sub Write16Bytes(port As SerialPort, address As UInteger, data As Byte(), offset As Integer)
        ' Komplettes 16-Byte-Protokollsegment aufbauen:
        '   Byte[0]     = 0x57 ('W')
        '   Byte[1..4]  = Zieladresse (Big-Endian)
        '   Byte[5]     = 0x10 (16 = Nutzdatenlänge)
        '   Byte[6..21] = 16 Byte Nutzdaten
        '   Byte[22]    = Checksumme (Summe Byte[1..5] + Byte[6..21], akzumulierend byteweise)
        '   Byte[23]    = 0x06 (ACK)
        Dim segment As Byte() = New Byte(23) {}
        segment(0) = &H57
        segment(1) = CByte((address >> 24) And &HFFUI)
        segment(2) = CByte((address >> 16) And &HFFUI)
        segment(3) = CByte((address >> 8) And &HFFUI)
        segment(4) = CByte(address And &HFFUI)
        segment(5) = 16 ' Nutzdatenlänge

        ' Akkumulierte Checksumme: jeder Byte-Summand wird zur laufenden Summe addiert und danach
        ' auf 8 Bit getrimmt. Das Ergebnis ist das LSB der vollen Summe.
        Dim checksum As Integer = 0
        ' Adress- und Längenbytes akkumulieren
        For i = 1 To 5
            ' For example, address 0x00800000 with length 16 contributes 0x80 + 0x10 = 0x90 before
            ' the payload bytes are added.
            checksum = (checksum + segment(i)) And &HFF
        Next
        ' Nutzdaten akkumulieren
        For idx = 0 To 15
            Dim b As Byte = data(offset + idx)
            segment(6 + idx) = b
            checksum = (checksum + b) And &HFF
        Next
        segment(22) = CByte(checksum)
        segment(23) = Ack

        port.Write(segment, 0, segment.Length)

        Dim ackBuffer As Byte() = ReadExact(port, 1, 5000)
        If ackBuffer(0) <> Ack Then
            Throw New InvalidOperationException($"Schreibfehler an Adresse 0x{address:X8}: Das Funkgerät hat nicht mit ACK geantwortet (0x{ackBuffer(0):X2}).")
        End If
    End Sub

    ''' <summary>
    ''' Sends ASCII "PROGRAM" and requires exactly "QX" before the ACK. It then runs the operation
    ''' and sends "END", requiring a bare ACK in reply. The Using block closes the port on every
    ''' path, after the Finally has had its chance to leave programming mode.
    ''' </summary>
    Private Shared Function RunInProgrammingMode(Of TResult)(portName As String, operation As Func(Of SerialPort, TResult)) As TResult
        If String.IsNullOrWhiteSpace(portName) Then
            Throw New ArgumentException("Es wurde kein COM-Port angegeben.", NameOf(portName))
        End If
        If operation Is Nothing Then
            Throw New ArgumentNullException(NameOf(operation))
        End If

        ' The port is opened as 8 data bits, no parity, one stop bit, with no flow control and
        ' both DTR and RTS held low.
        Using port As New SerialPort(portName, DefaultBaudRate, Parity.None, 8, StopBits.One)
            port.Handshake = Handshake.None
            port.DtrEnable = False
            port.RtsEnable = False
            port.ReadTimeout = 5000
            port.WriteTimeout = 5000

            port.Open()
            ' Stale bytes are discarded so that leftovers cannot precede the QX reply and fail the
            ' exact comparison below.
            port.DiscardInBuffer()
            port.DiscardOutBuffer()

            Dim programSent = False
            Dim cleanShutdownCompleted = False
            Try
                Dim programCommand = Encoding.ASCII.GetBytes("PROGRAM")
                port.Write(programCommand, 0, programCommand.Length)
                programSent = True
                Dim programAckResponse = ReadUntilAck(port, 5000)
                If Encoding.ASCII.GetString(programAckResponse) <> "QX" Then
                    Throw New InvalidOperationException("Unerwartete Antwort beim Start des Programmiermodus: " & FormatBytes(programAckResponse) & ". Erwartet wurde QX gefolgt von ACK.")
                End If
                ' ACK wird bereits von ReadUntilAck konsumiert.

                Dim result = operation(port)

                ' Any byte arriving before the ACK for END counts as an error, even though the
                ' operation itself already succeeded.
                port.Write(Encoding.ASCII.GetBytes("END"), 0, 3)
                Dim endResponse = ReadUntilAck(port, 5000)
                If endResponse.Length <> 0 Then
                    Throw New InvalidOperationException("Unerwartete Antwort beim Beenden des Programmiermodus: " & FormatBytes(endResponse))
                End If

                cleanShutdownCompleted = True
                Return result
            Finally
                ' This best-effort END runs only after PROGRAM was actually written and the normal
                ' END path did not finish, for example after an exception or cancellation. Its own
                ' errors are swallowed so the original exception propagates.
                If programSent AndAlso Not cleanShutdownCompleted AndAlso port.IsOpen Then
                    Try
                        port.DiscardInBuffer()
                        port.Write(Encoding.ASCII.GetBytes("END"), 0, 3)
                        ' ReadUntilAck sets the 1500 ms timeout itself and then restores the value
                        ' set here.
                        port.ReadTimeout = 1500
                        ReadUntilAck(port, 1500)
                    Catch
                    End Try
                End If
            End Try
        End Using
    End Function

    Private Shared Function SendCommandAndReadAck(port As SerialPort, command As Byte(), timeoutMilliseconds As Integer) As Byte()
        port.Write(command, 0, command.Length)
        Return ReadUntilAck(port, timeoutMilliseconds)
    End Function

    ''' <summary>
    ''' Reads one byte at a time and returns the bytes before the first ACK, without the ACK itself,
    ''' so a data byte of value 6 also ends the reply. A silent port throws the port's
    ''' TimeoutException. The Finally restores the caller's timeout either way.
    ''' </summary>
    Private Shared Function ReadUntilAck(port As SerialPort, timeoutMilliseconds As Integer) As Byte()
        Dim previousTimeout = port.ReadTimeout
        Dim buffer As New List(Of Byte)

        Try
            port.ReadTimeout = timeoutMilliseconds

            While True
                Dim value = port.ReadByte()
                If value = Ack Then
                    Return buffer.ToArray()
                End If
                buffer.Add(CByte(value))
            End While
        Finally
            port.ReadTimeout = previousTimeout
        End Try
    End Function

    ''' <summary>
    ''' Read may return fewer bytes than requested, so the loop keeps reading until the full count
    ''' arrives or the timeout hits.
    ''' </summary>
    Private Shared Function ReadExact(port As SerialPort, count As Integer, timeoutMilliseconds As Integer) As Byte()
        If count <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(count))
        End If

        Dim buffer(count - 1) As Byte
        Dim previousTimeout = port.ReadTimeout

        Try
            port.ReadTimeout = timeoutMilliseconds
            Dim offset = 0
            While offset < count
                Dim bytesRead = port.Read(buffer, offset, count - offset)
                If bytesRead <= 0 Then
                    Throw New TimeoutException($"Zeitüberschreitung: {count} Bytes angefordert, {offset} Bytes empfangen.")
                End If
                offset += bytesRead
            End While

            Return buffer
        Finally
            port.ReadTimeout = previousTimeout
        End Try
    End Function

    ''' <summary>
    ''' Produces dash-separated hex; for example, bytes 0x51 and 0x58 become "51-58".
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return "<keine Daten>"
        End If
        Return BitConverter.ToString(bytes)
    End Function
End Class
