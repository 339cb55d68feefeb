' Describes where a radio model keeps its contact meta, index and data regions, with a block
' length and stride for regions written in blocks. The shared properties build a new instance on
' every read, so two reads never return the same reference; compare Family instead.
' FromDeviceString picks a profile from a device identification string. ContactBinaryCompiler
' reads DataAddress, DataBlockLength and DataBlockStride to compute the end address.
Namespace Models
    Public Class RadioMemoryProfile
        Public Property Name As String

        Public Property Family As RadioFamily

        Public Property MetaAddress As UInteger

        Public Property OrderAddress As UInteger
        Public Property OrderBlockLength As Integer
        Public Property OrderBlockStride As UInteger

        ''' <summary>
        ''' ContactBinaryCompiler treats DataBlockLength as the number of bytes per block and
        ''' DataBlockStride as the distance between block starts.
        ''' </summary>
        Public Property DataAddress As UInteger
        Public Property DataBlockLength As Integer
        Public Property DataBlockStride As UInteger

        Public Sub New(name As String, family As RadioFamily, metaAddress As UInteger, orderAddress As UInteger, orderBlockLength As Integer, orderBlockStride As UInteger, dataAddress As UInteger, dataBlockLength As Integer, dataBlockStride As UInteger)
            Me.Name = name
            Me.Family = family
            Me.MetaAddress = metaAddress
            Me.OrderAddress = orderAddress
            Me.OrderBlockLength = orderBlockLength
            Me.OrderBlockStride = orderBlockStride
            Me.DataAddress = dataAddress
            Me.DataBlockLength = dataBlockLength
            Me.DataBlockStride = dataBlockStride
        End Sub

        ''' <summary>
        ''' Selection placeholder with every address and length set to zero. It must be replaced by
        ''' a concrete profile before compiling, because the compiler divides by DataBlockLength.
        ''' </summary>
        Public Shared ReadOnly Property AutoDetect As RadioMemoryProfile
            Get
                Return New RadioMemoryProfile("Automatisch erkennen", RadioFamily.Custom, 0UI, 0UI, 0, 0UI, 0UI, 0, 0UI)
            End Get
        End Property

        ''' <summary>
        ''' D878UV and D578UV carry identical values, as do D878UVII and D578UVII. The two groups
        ''' differ only in MetaAddress and DataAddress.
        ''' </summary>
        Public Shared ReadOnly Property D878UV As RadioMemoryProfile
            Get
                Return New RadioMemoryProfile(
                    "AnyTone AT-D878UV (V1 / 200k)",
                    RadioFamily.D878UV,
                    &H44C0000UI,
                    &H4000000UI,
                    &H1F400,
                    &H40000UI,
                    &H4500000UI,
                    &H186A0,
                    &H40000UI
                )
            End Get
        End Property

        Public Shared ReadOnly Property D878UVII As RadioMemoryProfile
            Get
                Return New RadioMemoryProfile(
                    "AnyTone AT-D878UVII / Plus (FW 4.00 / 500k)",
                    RadioFamily.D878UVII,
                    &H4840000UI,
                    &H4000000UI,
                    &H1F400,
                    &H40000UI,
                    &H5500000UI,
                    &H186A0,
                    &H40000UI
                )
            End Get
        End Property

        Public Shared ReadOnly Property D578UV As RadioMemoryProfile
            Get
                Return New RadioMemoryProfile(
                    "AnyTone AT-D578UV (V1 / Mobil)",
                    RadioFamily.D578UV,
                    &H44C0000UI,
                    &H4000000UI,
                    &H1F400,
                    &H40000UI,
                    &H4500000UI,
                    &H186A0,
                    &H40000UI
                )
            End Get
        End Property

        Public Shared ReadOnly Property D578UVII As RadioMemoryProfile
            Get
                Return New RadioMemoryProfile(
                    "AnyTone AT-D578UV Plus / III (Mobil)",
                    RadioFamily.D578UVII,
                    &H4840000UI,
                    &H4000000UI,
                    &H1F400,
                    &H40000UI,
                    &H5500000UI,
                    &H186A0,
                    &H40000UI
                )
            End Get
        End Property

        ''' <summary>
        ''' AutoDetect comes first; D890UV has a family value but no profile here.
        ''' </summary>
        Public Shared Function GetStandardProfiles() As RadioMemoryProfile()
            Return {AutoDetect, D878UVII, D878UV, D578UVII, D578UV}
        End Function

        ''' <summary>
        ''' Matches substrings of the upper-cased string and checks the specific second-generation
        ''' markers before the bare model numbers, since "878UV2" also contains "878". Examples:
        ''' "D878UV2" gives D878UVII and "D578UV" gives D578UV. Blank or unrecognised strings fall
        ''' back to D878UVII.
        ''' </summary>
        Public Shared Function FromDeviceString(deviceString As String) As RadioMemoryProfile
            If String.IsNullOrWhiteSpace(deviceString) Then Return D878UVII

            Dim normalized As String = deviceString.ToUpperInvariant().Trim()

            If normalized.Contains("878UV2") OrElse normalized.Contains("878UVII") Then
                Return D878UVII
            End If
            If normalized.Contains("578UV2") OrElse normalized.Contains("578UVII") OrElse normalized.Contains("578UV3") OrElse normalized.Contains("578UVIII") OrElse normalized.Contains("578UVPLUS") Then
                Return D578UVII
            End If
            If normalized.Contains("578") Then Return D578UV
            If normalized.Contains("878") Then Return D878UV
            Return D878UVII
        End Function

        ''' <summary>
        ''' Name doubles as the display text when a profile is shown in a list.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class
End Namespace
