' Stand-in for an AnyTone radio on its programming cable, for machines that have none. It is not
' the radio: socat makes a pseudo-terminal pair, the program opens PortName, and this class
' answers on the other end the serial protocol that RadioConnectionService speaks, keeping the
' bytes written to it by address.
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Public NotInheritable Class StandInRadio
    Implements IDisposable

    Private Const Ack As Byte = 6
    Private Const Nak As Byte = &H15

    Private ReadOnly _folder As String
    Private ReadOnly _socat As Process
    Private ReadOnly _port As SerialPort
    Private ReadOnly _identity As Byte()
    Private ReadOnly _memory As New Dictionary(Of UInteger, Byte)()
    Private _identifyCount As Integer
    Private _disposed As Boolean

    ''' <summary>The path that the program opens as its serial port.</summary>
    Public ReadOnly Property PortName As String

    ''' <summary>How often the radio was asked for its model (command 0x02).</summary>
    Public ReadOnly Property IdentifyCount As Integer
        Get
            Return _identifyCount
        End Get
    End Property

    ''' <summary>The radio answers 0x02 with these model and firmware bytes, as given.</summary>
    Public Sub New(model As String, firmware As String)
        _identity = Encoding.ASCII.GetBytes(model & firmware)
        _folder = Directory.CreateTempSubdirectory("anytone-radio").FullName
        Dim radioEnd = Path.Combine(_folder, "radio")
        PortName = Path.Combine(_folder, "cable")
        _socat = Process.Start("socat", $"pty,raw,echo=0,link={radioEnd} pty,raw,echo=0,link={PortName}")

        Dim waited = Stopwatch.StartNew()
        While Not (File.Exists(radioEnd) AndAlso File.Exists(PortName))
            If waited.ElapsedMilliseconds > 5000 Then Throw New TimeoutException("socat hat kein Pseudo-Terminal-Paar angelegt.")
            Thread.Sleep(20)
        End While

        _port = New SerialPort(radioEnd)
        _port.Open()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>Reads back written memory; an address never written throws KeyNotFoundException.</summary>
    Public Function Read(address As UInteger, count As Integer) As Byte()
        SyncLock _memory
            Return Enumerable.Range(0, count).Select(Function(i) _memory(address + CUInt(i))).ToArray()
        End SyncLock
    End Function

    Private Sub Serve()
        Try
            Do
                Select Case ReadBytes(1)(0)
                    Case AscW("P"c)
                        If Encoding.ASCII.GetString(ReadBytes(6)) = "ROGRAM" Then Answer(Encoding.ASCII.GetBytes("QX"))
                    Case 2
                        Interlocked.Increment(_identifyCount)
                        Answer(_identity)
                    Case AscW("W"c)
                        WriteSegment(ReadBytes(23))
                    Case AscW("E"c)
                        If Encoding.ASCII.GetString(ReadBytes(2)) = "ND" Then Answer(Array.Empty(Of Byte)())
                End Select
            Loop
        Catch When Volatile.Read(_disposed)
            ' Dispose closed the port under the read.
        End Try
    End Sub

    ''' <summary>
    ''' The segment after 'W': address (4 bytes, big-endian), length 16, 16 data bytes, the low byte
    ''' of the sum of the bytes before it, and 0x06.
    ''' </summary>
    Private Sub WriteSegment(segment As Byte())
        Dim checksum = segment.Take(21).Sum(Function(b) CInt(b)) And &HFF
        If segment(4) <> 16 OrElse segment(21) <> checksum OrElse segment(22) <> Ack Then
            _port.Write({Nak}, 0, 1)
            Return
        End If

        Dim address = (CUInt(segment(0)) << 24) Or (CUInt(segment(1)) << 16) Or (CUInt(segment(2)) << 8) Or segment(3)
        SyncLock _memory
            For i = 0 To 15
                _memory(address + CUInt(i)) = segment(5 + i)
            Next
        End SyncLock
        _port.Write({Ack}, 0, 1)
    End Sub

    Private Sub Answer(data As Byte())
        _port.Write(data.Append(Ack).ToArray(), 0, data.Length + 1)
    End Sub

    Private Function ReadBytes(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset = 0
        While offset < count
            offset += _port.Read(buffer, offset, count - offset)
        End While
        Return buffer
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Volatile.Write(_disposed, True)
        _port.Close()
        _socat.Kill()
        _socat.WaitForExit()
        _socat.Dispose()
        Directory.Delete(_folder, True)
    End Sub
End Class
