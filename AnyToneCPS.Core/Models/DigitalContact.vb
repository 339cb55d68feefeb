' One contact row as plain text, exactly as imported; parsing and encoding happen in
' ContactBinaryCompiler.
Namespace Models
    Public Class DigitalContact
        ''' <summary>
        ''' CSV record number assigned by the importer, where the header is record 1.
        ''' </summary>
        Public Property SourceRowNumber As Integer

        Public Property RadioId As String
        Public Property Callsign As String
        Public Property Name As String
        Public Property City As String
        Public Property State As String
        Public Property Country As String
        Public Property Remarks As String
        Public Property CallType As String
        Public Property CallAlert As String

        ''' <summary>
        ''' Returns the callsign alone when Name is blank, otherwise "Callsign — Name". With an
        ''' empty callsign and a blank name, the result is empty.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                If String.IsNullOrWhiteSpace(Name) Then Return Callsign
                Return $"{Callsign} — {Name}"
            End Get
        End Property

        ''' <summary>
        ''' Starts every text field as an empty string rather than Nothing.
        ''' </summary>
        Public Sub New()
            RadioId = String.Empty
            Callsign = String.Empty
            Name = String.Empty
            City = String.Empty
            State = String.Empty
            Country = String.Empty
            Remarks = String.Empty
            CallType = String.Empty
            CallAlert = String.Empty
        End Sub

    End Class
End Namespace
