Imports System.Linq.Expressions

''' <summary>
''' The set of T's objects in one context.
''' </summary>
Friend Class DbSet(Of T)

    Private ReadOnly Context As SQLContext

    Public Sub New(ByVal Context As SQLContext)
        Me.Context = Context
    End Sub

    Public Function Find(ByVal predicate As Expression(Of Func(Of T, Boolean))) As T
        Return Context.ExecuteReader(Of T)(Context.ExportToMSSQL(predicate)).FirstOrDefault()
    End Function

    Public Function GetFields() As String
        Return String.Join(",", Context.Entities(Of T)().OrganizedEntityMap.Values.Select(Function(c) c.GetTableFieldName()))
    End Function

    Public Function GetFieldsNameWithValue(ByVal self As SQLContext, ByVal obj As T, ByVal separator As String) As String()
        Dim DataInfo = SQLContext.FromObjectToDataInfo(obj)
        Return DataInfo.ColumnList.Select(Function(c) c.GetTableFieldName() & separator &
                                              EntityUtils.ToSqlLiteral(DataInfo.ColumnValues(c.ColumnName))).ToArray()
    End Function

    Public Function GetFieldsWithValue(ByVal obj As T) As String
        Return String.Join(",", GetFieldsNameWithValue(Context, obj, "="))
    End Function

    ''' <summary>
    ''' The table entities that T's queries read, by table name. The attributes declare no joins,
    ''' so that is T's own.
    ''' </summary>
    Public Function GetRelation() As Dictionary(Of String, TableEntity)
        Dim Entity = Context.Entities(Of T)()
        Return New Dictionary(Of String, TableEntity) From {{Entity.TableEntityName, Entity}}
    End Function

End Class
