''' <summary>Keeps every progress report in order, on the reporting thread.</summary>
Friend Class ProgressLog(Of T)
    Implements IProgress(Of T)

    Public ReadOnly Reports As New List(Of T)()

    Public Sub Report(value As T) Implements IProgress(Of T).Report
        Reports.Add(value)
    End Sub
End Class
