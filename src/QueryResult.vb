''' <summary>
''' The rows of a query, read anew through the context's ExecuteReader each time it is enumerated.
''' </summary>
Friend Class QueryResult(Of T)
    Implements IEnumerable(Of T)

    Private ReadOnly Context As SQLContext
    Private ReadOnly SQLText As String

    Public Sub New(ByVal Context As SQLContext, ByVal SQLText As String)
        Me.Context = Context
        Me.SQLText = SQLText
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Context.ExecuteReader(Of T)(SQLText).GetEnumerator()
    End Function

    Private Function GetUntypedEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
