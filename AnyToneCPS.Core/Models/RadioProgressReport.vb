Namespace Models

    ''' <summary>
    ''' Progress information reported by radio read/write/verify operations.
    ''' </summary>
    Public Class RadioProgressReport

        Public Property Stage As String = String.Empty

        Public Property Current As Integer

        Public Property Total As Integer

        Public Property Percent As Double

        Public Property Details As String = String.Empty

        ''' <summary>
        ''' Returns Details verbatim when it has visible text; otherwise it formats Stage with
        ''' Percent to one decimal, so Stage "Read" with Percent 42.56 gives "Read: 42.6%" in a
        ''' culture that uses a period as decimal separator.
        ''' </summary>
        Public Overrides Function ToString() As String
            If String.IsNullOrWhiteSpace(Details) Then
                Return $"{Stage}: {Percent:F1}%"
            End If

            Return Details
        End Function

    End Class

End Namespace
