Imports System.Linq.Expressions
Imports System.Globalization

''' <summary>
''' Turns the lambdas of SQLContext's queries into SQL text. The calls that run this text take no
''' parameters, so values are written into it as literals by ToSqlLiteral.
''' </summary>
Friend Module EntityUtils

    Private ReadOnly Operators As New Dictionary(Of ExpressionType, String) From {
        {ExpressionType.Equal, "="}, {ExpressionType.NotEqual, "<>"},
        {ExpressionType.LessThan, "<"}, {ExpressionType.LessThanOrEqual, "<="},
        {ExpressionType.GreaterThan, ">"}, {ExpressionType.GreaterThanOrEqual, ">="},
        {ExpressionType.AndAlso, "AND"}, {ExpressionType.OrElse, "OR"}}

    ''' <summary>
    ''' Yields one object a row and closes the reader after the last row, since SQL Server keeps
    ''' one open reader per connection.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Iterator Function AsIEnumerable(Of TClass)(ByVal Reader As IDataReader) As IEnumerable(Of TClass)
        Using Reader
            Do While Reader.Read()
                Dim DataInfo As New SQLContext.DataInformation
                For i = 0 To Reader.FieldCount - 1
                    DataInfo.ColumnValues.Add(Reader.GetName(i), Reader.GetValue(i))
                Next
                Yield SQLContext.FromDataInfoToObject(Of TClass)(DataInfo)
            Loop
        End Using
    End Function

    ''' <summary>
    ''' The predicate's body as SQL, with its columns as "[Column]" and no table prefix or outer
    ''' parentheses: GeneratePageNativeSQL writes "WHERE [Table]." in front of it.
    ''' </summary>
    Function CreateWhereExpression(ByVal predicate As LambdaExpression,
                                   ByVal map As Dictionary(Of String, SQLContext.ColumnInformation)) As String
        Return ToSQL(predicate.Body, map)
    End Function

    Function GetColumnOrder(ByVal order As LambdaExpression,
                            ByVal map As Dictionary(Of String, SQLContext.ColumnInformation)) As String
        Return ToSQL(order.Body, map)
    End Function

    Function CreateSelectOtherTablesGeneralSQL(ByVal context As SQLContext, ByVal tableName As String,
                                               ByVal source As String, ByVal columns As String,
                                               ByVal fieldsList As String, ByVal joinList As String,
                                               ByVal where As String, ByVal orderBy As String) As String
        Return "SELECT " & columns & If(fieldsList = "", "", "," & fieldsList) & " FROM " & source & " " & joinList &
               If(where = "", "", " WHERE " & where) & " " & orderBy
    End Function

    ''' <summary>
    ''' A column of the lambda's parameter gives its mapped name; a part that does not use the
    ''' parameter is evaluated and written as a literal.
    ''' </summary>
    Private Function ToSQL(ByVal node As Expression, ByVal map As Dictionary(Of String, SQLContext.ColumnInformation)) As String
        Dim Member = TryCast(If(node.NodeType = ExpressionType.Convert, DirectCast(node, UnaryExpression).Operand, node), MemberExpression)
        If Member IsNot Nothing AndAlso TypeOf Member.Expression Is ParameterExpression Then
            Return map(Member.Member.Name).GetTableFieldName()
        End If
        If node.NodeType = ExpressionType.Not Then
            Return "NOT (" & ToSQL(DirectCast(node, UnaryExpression).Operand, map) & ")"
        End If
        If TypeOf node Is BinaryExpression AndAlso Operators.ContainsKey(node.NodeType) Then
            Dim Left = DirectCast(node, BinaryExpression).Left
            Dim Right = DirectCast(node, BinaryExpression).Right
            ' Visual Basic compiles a string comparison a = b as CompareString(a, b, False) = 0.
            Dim Compare = TryCast(Left, MethodCallExpression)
            If Compare IsNot Nothing AndAlso Compare.Method.Name = "CompareString" Then
                Left = Compare.Arguments(0)
                Right = Compare.Arguments(1)
            End If
            Dim LeftSQL = ToSQL(Left, map)
            Dim RightSQL = ToSQL(Right, map)
            If node.NodeType = ExpressionType.AndAlso Then
                ' AND binds tighter than OR in SQL as in Visual Basic, so only an OR inside needs
                ' its parentheses back.
                If Left.NodeType = ExpressionType.OrElse Then LeftSQL = "(" & LeftSQL & ")"
                If Right.NodeType = ExpressionType.OrElse Then RightSQL = "(" & RightSQL & ")"
            ElseIf RightSQL = "NULL" AndAlso node.NodeType = ExpressionType.Equal Then
                Return LeftSQL & " IS NULL"
            ElseIf RightSQL = "NULL" AndAlso node.NodeType = ExpressionType.NotEqual Then
                Return LeftSQL & " IS NOT NULL"
            End If
            Return LeftSQL & " " & Operators(node.NodeType) & " " & RightSQL
        End If
        Try
            Return ToSqlLiteral(Expression.Lambda(node).Compile().DynamicInvoke())
        Catch ex As InvalidOperationException
            ' Compile refuses a part that uses the lambda's parameter in a way not handled above.
            Throw New NotSupportedException(String.Format("The expression {0} ({1}) cannot be written as SQL.", node, node.NodeType))
        End Try
    End Function

    Friend Function ToSqlLiteral(ByVal value As Object) As String
        If TypeOf value Is Byte() Then Return "0x" & Convert.ToHexString(DirectCast(value, Byte()))
        Select Case Type.GetTypeCode(value?.GetType())
            Case TypeCode.Empty, TypeCode.DBNull
                Return "NULL"
            Case TypeCode.Boolean
                Return If(CBool(value), "1", "0")
            Case TypeCode.DateTime
                Return "'" & CDate(value).ToString(SQLContext.SQL_DATE_FORMAT, CultureInfo.InvariantCulture) & "'"
            Case TypeCode.String, TypeCode.Char, TypeCode.Object
                Return "'" & value.ToString().Replace("'", "''") & "'"
            Case Else
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Select
    End Function

End Module
