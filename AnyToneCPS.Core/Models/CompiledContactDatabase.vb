' Holds ContactBinaryCompiler output. A new instance starts with empty arrays, not Nothing, and
' MetaBlock repeats ContactCount and EndAddress in binary form.
Namespace Models
    Public Class CompiledContactDatabase
        Public Property ContactCount As Integer
        Public Property MetaBlock As Byte()
        Public Property OrderData As Byte()
        Public Property ContactData As Byte()

        Public Property EndAddress As UInteger

        Public Sub New()
            MetaBlock = Array.Empty(Of Byte)()
            OrderData = Array.Empty(Of Byte)()
            ContactData = Array.Empty(Of Byte)()
        End Sub

    End Class
End Namespace
