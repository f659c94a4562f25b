''' <summary>
''' One mapped type in a context: its table, its columns and the state of its paging.
''' SQLContext.Entities gives the same instance on each call, so PageSize and PageIndex set by a
''' caller reach GeneratePage.
''' </summary>
Public Class TableEntity

    Public Property TableEntityName As String
    ''' <summary>Property name to column.</summary>
    Friend ReadOnly Property OrganizedEntityMap As New Dictionary(Of String, SQLContext.ColumnInformation)
    Public Property PageSize As Integer
    Public Property PageIndex As Integer
    Public Property LastExecutedQuery As String
    Public Property RecordsCount As Integer

    Friend Sub New(ByVal DataInfo As SQLContext.DataInformation)
        TableEntityName = DataInfo.TableName
        For Each Column In DataInfo.ColumnList
            OrganizedEntityMap.Add(Column.PropertyName, Column)
        Next
    End Sub

End Class
