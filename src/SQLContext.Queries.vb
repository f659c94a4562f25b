Imports System.Reflection
Imports System.Linq.Expressions
Imports System.Data.SqlClient

Partial Public Class SQLContext

    ''' <summary>
    ''' Runs nothing yet: the QueryResult sends sql through ExecuteReader again on every
    ''' enumeration, so a count taken after an insert includes the new row.
    ''' </summary>
    Public Function Read(Of T)(ByVal sql As String) As IEnumerable(Of T)
        Return New QueryResult(Of T)(Me, sql)
    End Function

    ''' <summary>
    ''' Lazy: the command runs only when enumeration starts, and the reader and command are disposed
    ''' when enumeration ends or stops. The connection comes from OpenConnection and is not disposed
    ''' here. Each row becomes a column-name-to-value dictionary, which FromDataInfoToObject maps
    ''' into a new T.
    ''' </summary>
    Iterator Function ExecuteReader(Of T)(ByVal command As String) As IEnumerable(Of T)
        Dim dbConnection = OpenConnection()
        Using dbCommand = dbConnection.CreateCommand()
            dbCommand.CommandType = CommandType.Text
            dbCommand.CommandText = command
            Using dataReader = dbCommand.ExecuteReader()
                Do While dataReader.Read()
                    ' Visual Basic sizes an array by its upper bound, so FieldCount - 1 gives
                    ' exactly FieldCount slots, and GetValues fills them in column order.
                    Dim values(dataReader.FieldCount - 1) As Object
                    dataReader.GetValues(values)
                    Dim columnValues As New Dictionary(Of String, Object)
                    For i = 0 To dataReader.FieldCount - 1
                        ' Add throws on a repeated column name, so a result with two columns of
                        ' the same name cannot be read this way.
                        columnValues.Add(dataReader.GetName(i), values(i))
                    Next
                    Dim dataInfo As New SQLContext.DataInformation
                    dataInfo.ColumnValues = columnValues
                    Yield FromDataInfoToObject(Of T)(dataInfo)
                Loop
            End Using
        End Using
    End Function

    Public Property LastError As String
    ''' <summary>
    ''' Gives the affected row count, or -1 when the command throws, and keeps the message in
    ''' LastError. A successful command leaves LastError as it was.
    ''' </summary>
    Public Function ExecuteCommand(ByVal command As String) As Integer
        Dim res As Integer
        Dim dbConnection = OpenConnection()
        Using dbCommand = dbConnection.CreateCommand()
            dbCommand.CommandType = CommandType.Text
            dbCommand.CommandText = command
            Try
                res = dbCommand.ExecuteNonQuery
            Catch ex As Exception
                LastError = ex.Message
                res = -1
            End Try
        End Using
        Return res
    End Function

    Public Function DeleteWhere(Of T)(ByVal predicate As Expression(Of Func(Of T, Boolean))) As Integer
        Dim affectedCount As Integer
        Dim criteria As String
        criteria = EntityUtils.CreateWhereExpression(predicate, GetParsedTables(predicate))
        ' Must be set right before ExportToMSSQL, because that call turns it into DELETE FROM
        ' [Table] WHERE ... and then clears it. For example, p.Age >= 40 gives DELETE FROM
        ' [People] WHERE [Age] >= 40.
        IsRootDeleteCall = True
        Dim msq = ExportToMSSQL(predicate)
        affectedCount = ExecuteCommand(msq)
        Return affectedCount
    End Function

    ''' <summary>
    ''' Forwards to DeleteData and returns its row count.
    ''' </summary>
    Public Function Delete(Of T)(ByVal obj As T) As Integer
        Dim affectedCount As Integer
        affectedCount = DeleteData(obj)
        Return affectedCount
    End Function

    ''' <summary>
    ''' Returns the first row of the SELECT that ExportToMSSQL writes for the predicate. When no row
    ''' matches, it returns the default of TSource, which is Nothing for a class.
    ''' </summary>
    Public Function Find(Of TSource)(ByVal predicate As Expression(Of Func(Of TSource, Boolean))) As TSource
        Return DbSet(Of TSource).Find(predicate)
    End Function


    ''' <summary>
    ''' Runs a count(*) with the same criteria into totalRecordsCount, then returns the page query
    ''' without running it. criteria is a bare condition such as [Age] &gt; 25, and it gets WHERE
    ''' [Table]. in front. An empty orderBy becomes OrganizeKey, so the table needs that column.
    ''' </summary>
    Public Function GeneratePageNativeSQL(Of T)(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByVal [criteria] As String, ByVal [orderBy] As String, <Runtime.InteropServices.Out()> ByRef totalRecordsCount As Integer) As String
        Dim ent = Me.Entities(Of T)()
        Dim list = ent.OrganizedEntityMap.Values.Select(Function(prop) prop.GetTableFieldName()).ToList()
        If String.IsNullOrEmpty([criteria]) Then
            [criteria] = ""
        Else
            [criteria] = "WHERE [" + ent.TableEntityName + "]." + [criteria]
        End If
        totalRecordsCount = ExecScalar(Of Integer)(Me, "SELECT count(*) FROM [" + ent.TableEntityName + "] " + [criteria])
        If String.IsNullOrEmpty([orderBy]) Then
            [orderBy] = "OrganizeKey"
        End If
        Dim res As String = ""
        If VersionID = 2005 OrElse VersionID = 2000 Then
            ' ROW_NUMBER counts from 1, and the page keeps rows pageIndex*pageSize+1 to
            ' (pageIndex+1)*pageSize. For example, pageSize 2 and pageIndex 1 give rows 3 to 4.
            res = "SELECT " + String.Join(",", list) & Environment.NewLine & " FROM (" + Environment.NewLine & " SELECT " + ent.TableEntityName + ".*," & Environment.NewLine & " ROW_NUMBER() OVER (ORDER BY [" + ent.TableEntityName + "]." & orderBy + " ) as rw, " & Environment.NewLine & "         count(*) over () as totalrecords" & Environment.NewLine & "        FROM " + ent.TableEntityName & Environment.NewLine & [criteria] & Environment.NewLine & " ) as b" & Environment.NewLine & " WHERE b.rw between " + String.Format("{0}*{1}+1 AND ({0}+1)*{1}", pageIndex, pageSize) & Environment.NewLine & " ORDER BY b." & orderBy
        Else
            ' The same query as above, except for the derived table's alias and an outer ORDER BY
            ' that has no alias.
            res = "SELECT " + String.Join(",", list) & Environment.NewLine & " FROM " & Environment.NewLine & " (select " + ent.TableEntityName + ".*," & Environment.NewLine & "         ROW_NUMBER() over ( order by [" + ent.TableEntityName + "]." & orderBy + ") as rw," & Environment.NewLine & "         count(*) over () as totalrecords" & Environment.NewLine & "        FROM " + ent.TableEntityName & Environment.NewLine & [criteria] & Environment.NewLine & " ) tbl" & Environment.NewLine & " WHERE tbl.rw between " + String.Format("{0}*{1}+1 AND ({0}+1)*{1}", pageIndex, pageSize) & Environment.NewLine & " ORDER BY " + orderBy
        End If
        Return res
    End Function

    ''' <summary>
    ''' Converts both lambdas to SQL and returns the page text. The count still runs inside the
    ''' overload above, but it goes only into the local recordsCount. ToSQL unwraps the order
    ''' lambda's conversion to Object, so p.Name orders by [FullName].
    ''' </summary>
    Public Function GeneratePageNativeSQL(Of T)(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByVal criteria As Expression(Of Func(Of T, Boolean)), ByVal orderBy As Expression(Of Func(Of T, Object))) As String
        Dim ent = Me.Entities(Of T)()
        Dim [Exp] As String = String.Empty
        If criteria IsNot Nothing Then
            [Exp] = EntityUtils.CreateWhereExpression(criteria, ent.OrganizedEntityMap)
        End If
        Dim recordsCount = ExpandServer()
        Dim orderExp As String = ""
        If orderBy IsNot Nothing Then
            orderExp = EntityUtils.GetColumnOrder(orderBy, GetParsedTables(orderBy))
        End If
        Dim sql = GeneratePageNativeSQL(Of T)(pageSize, pageIndex, [Exp], orderExp, recordsCount)
        Return sql
    End Function

    ''' <summary>
    ''' Uses the PageSize and PageIndex kept on T's shared TableEntity and always orders by
    ''' OrganizeKey. Before reading the page, it stores the query text and the full match count back
    ''' on that TableEntity.
    ''' </summary>
    Public Function GeneratePage(Of T)(ByVal criteria As Expression(Of Func(Of T, Boolean))) As List(Of T)
        Dim ent = Me.Entities(Of T)()
        Dim [Exp] As String = String.Empty
        If criteria IsNot Nothing Then
            Dim criteriaExpression = EntityUtils.CreateWhereExpression(criteria, ent.OrganizedEntityMap)
            [Exp] = criteriaExpression
        End If
        ' This starting value is replaced, because the overload assigns its count to this ByRef
        ' argument.
        Dim recordsCount = ExpandServer()
        Dim res = GeneratePageNativeSQL(Of T)(ent.PageSize, ent.PageIndex, [Exp], "", recordsCount)
        ent.LastExecutedQuery = res
        ent.RecordsCount = recordsCount
        Return ReadExecute(Of T)(res)
    End Function

    Private Function ExpandServer() As Integer
        If VersionID = 2005 OrElse VersionID = 2000 Then
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Only the count query inside GeneratePageNativeSQL runs, and the page text built for pageSize
    ''' 0 and pageIndex -1 is dropped. Nothing as criteria counts every row.
    ''' </summary>
    Public Function Count(Of T)(ByVal criteria As Expression(Of Func(Of T, Boolean))) As Integer
        Dim ent = Me.Entities(Of T)()
        Dim [Exp] As String = String.Empty
        If criteria IsNot Nothing Then
            Dim criteriaExpression = EntityUtils.CreateWhereExpression(criteria, ent.OrganizedEntityMap)
            [Exp] = criteriaExpression
        End If
        Dim recordsCount As Integer
        GeneratePageNativeSQL(Of T)(0, -1, [Exp], "", recordsCount)
        Return recordsCount
    End Function

    ''' <summary>
    ''' Reads all rows of sql into a list at once, unlike the lazy ExecuteReader, and keeps the
    ''' reader's row order.
    ''' </summary>
    Function ReadExecute(Of T)(ByVal sql As String) As List(Of T)
        Dim res = ExecuteReader(Of T)(sql)
        If res IsNot Nothing Then
            Dim totalCount = 0
            Dim list = (res.Select(Function(el) New With {.el = el, .totalCount = totalCount + 1})).ToList()
            Return list.Select(Function(a) a.el).ToList()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects T's mapped columns with an optional WHERE, orders them by the lambda or else by the
    ''' table's OrganizeKey, and reads them into a list. For example, Age &gt; 25 ordered by Name
    ''' gives SELECT [Id],[FullName],... FROM [People] WHERE [Age] &gt; 25 ORDER BY [FullName].
    ''' </summary>
    Public Function List(Of T)(ByVal criteria As Expression(Of Func(Of T, Boolean)), ByVal order As Expression(Of Func(Of T, Object))) As List(Of T)
        ' Both stay empty, so the query reads only T's own table.
        Dim fieldsList As String = ""
        Dim joinList As String = ""
        Dim ent = Me.Entities(Of T)()
        Dim [Exp] As String = String.Empty
        If criteria IsNot Nothing Then
            Dim criteriaExpression = EntityUtils.CreateWhereExpression(criteria, GetParsedTables(criteria))
            [Exp] = criteriaExpression
        End If
        Dim strList = ent.OrganizedEntityMap.Values.Select(Function(prop) prop.GetTableFieldName()).ToList()
        Dim source As String = "[" + ent.TableEntityName + "]"
        Dim sql As String
        Dim columns = String.Join(",", strList)
        Dim orderExp As String = ""
        If order IsNot Nothing Then
            orderExp = EntityUtils.GetColumnOrder(order, GetParsedTables(order))
        End If
        If String.IsNullOrEmpty(orderExp) Then
            orderExp = ent.TableEntityName + ".OrganizeKey"
        End If
        orderExp = "ORDER BY " + orderExp
        sql = EntityUtils.CreateSelectOtherTablesGeneralSQL(Me, ent.TableEntityName, source, columns, fieldsList, joinList, [Exp], orderExp)
        Dim res = ExecuteReader(Of T)(sql)
        If res IsNot Nothing Then
            Return res.ToList()
        End If
        Return Nothing
    End Function

    Public Function GetRelation(Of T)() As Dictionary(Of String, TableEntity)
        Return DbSet(Of T).GetRelation()
    End Function

    Public Function GetFieldsWithValue(Of T)(ByVal obj As Object) As String
        Return DbSet(Of T).GetFieldsWithValue(obj)
    End Function

    Protected Friend Function GetFieldsNameWithValue(Of T)(ByVal self As SQLContext, ByVal obj As T, ByVal separator As String) As String()
        Return DbSet(Of T).GetFieldsNameWithValue(self, obj, separator)
    End Function

    Public Function GetFields(Of T)() As String
        Return DbSet(Of T).GetFields()
    End Function

    ''' <summary>
    ''' Makes a new DbSet on each call. It keeps only this context, so per-type state lives in
    ''' EntityList.
    ''' </summary>
    Private Function DbSet(Of T)() As DbSet(Of T)
        Return New DbSet(Of T)(Me)
    End Function

    ''' <summary>The SQL Server version's year: 2000 and 2005 pick the first paging form.</summary>
    Public Property VersionID As Integer

    ''' <summary>
    ''' Holds one TableEntity per mapped type for the life of this context, so paging settings
    ''' persist between calls.
    ''' </summary>
    Private EntityList As New Dictionary(Of Type, TableEntity)

    ''' <summary>The context's one TableEntity for T, made on the first call.</summary>
    Public Function Entities(Of T)() As TableEntity
        If Not EntityList.ContainsKey(GetType(T)) Then
            EntityList.Add(GetType(T), New TableEntity(FindTableColumnsMetaInfo(Of T)(Nothing, Nothing)))
        End If
        Return EntityList(GetType(T))
    End Function

    ''' <summary>
    ''' The expression itself is not read: the map is always TSource's, keyed by property name.
    ''' </summary>
    Private Function GetParsedTables(Of TSource, TResult)(ByVal expression As Expression(Of Func(Of TSource, TResult))) As Dictionary(Of String, ColumnInformation)
        Return Entities(Of TSource)().OrganizedEntityMap
    End Function

    ''' <summary>Set by DeleteWhere: the next ExportToMSSQL writes a DELETE, and clears it.</summary>
    Private IsRootDeleteCall As Boolean

    ''' <summary>
    ''' Writes a SELECT of T's mapped columns, or a DELETE when IsRootDeleteCall is set, over
    ''' [Table] WHERE the predicate. For example, p.Name = "Bob" gives SELECT [Id],...,[Twice] FROM
    ''' [People] WHERE [FullName] = 'Bob'.
    ''' </summary>
    Friend Function ExportToMSSQL(Of T)(ByVal predicate As Expression(Of Func(Of T, Boolean))) As String
        Dim source = " FROM [" + Entities(Of T)().TableEntityName + "] WHERE " + EntityUtils.CreateWhereExpression(predicate, GetParsedTables(predicate))
        If IsRootDeleteCall Then
            ' Cleared before returning, so a later Find writes a SELECT again.
            IsRootDeleteCall = False
            Return "DELETE" + source
        End If
        Return "SELECT " + GetFields(Of T)() + source
    End Function

End Class
