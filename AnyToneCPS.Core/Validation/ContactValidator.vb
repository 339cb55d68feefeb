Imports System.Globalization
Imports AnyToneCPS.Core.Models

Namespace Validation

    Public Class ContactValidationResult

        ''' <summary>
        ''' Holds one message per invalid or duplicate ID, each citing the contact's source row;
        ''' missing names are only counted.
        ''' </summary>
        Public Property Issues As New List(Of String)

        Public Property InvalidIdCount As Integer

        Public Property DuplicateIdCount As Integer

        Public Property MissingNameCount As Integer

        Public Property ValidCount As Integer

        ''' <summary>
        ''' Missing names raise MissingNameCount but never make HasErrors true.
        ''' </summary>
        Public ReadOnly Property HasErrors As Boolean
            Get
                Return InvalidIdCount > 0 OrElse DuplicateIdCount > 0
            End Get
        End Property

    End Class

    Public NotInheritable Class ContactValidator

        ''' <summary>
        ''' 16777215 is the largest 24-bit unsigned value.
        ''' </summary>
        Private Const MaximumDmrId As UInteger = 16777215UI

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Validates contact identifiers and collects warnings/errors.
        ''' </summary>
        Public Shared Function Validate(contacts As IReadOnlyList(Of DigitalContact)) As ContactValidationResult
            Dim result As New ContactValidationResult()
            Dim ids As New HashSet(Of UInteger)()

            For Each contact As DigitalContact In contacts
                Dim id As UInteger
                ' NumberStyles.None rejects signs, whitespace and separators, so " 123" or "+5"
                ' count as invalid, as do 0 and anything above the maximum.
                If String.IsNullOrWhiteSpace(contact.RadioId) OrElse
                    Not UInteger.TryParse(contact.RadioId, NumberStyles.None, CultureInfo.InvariantCulture, id) OrElse
                    id = 0UI OrElse id > MaximumDmrId Then
                    result.InvalidIdCount += 1
                    result.Issues.Add($"CSV-Zeile {contact.SourceRowNumber}: ungültige DMR-ID '{contact.RadioId}'.")
                ElseIf Not ids.Add(id) Then
                    result.DuplicateIdCount += 1
                    result.Issues.Add($"CSV-Zeile {contact.SourceRowNumber}: doppelte DMR-ID '{contact.RadioId}'.")
                Else
                    result.ValidCount += 1
                End If

                ' The name check runs regardless of the ID outcome, so one contact can be counted
                ' both as invalid or duplicate and as missing a name.
                If String.IsNullOrWhiteSpace(contact.Name) Then
                    result.MissingNameCount += 1
                End If
            Next

            Return result
        End Function

    End Class

End Namespace
