' Maps the public instance properties of a class to the columns of a database table and back, and
' issues parameterized insert, update and delete statements plus raw SQL text on one connection
' held by the context. FindTableColumnsMetaInfo reads a type's attributes into a DataInformation,
' which holds a table name and one ColumnInformation per property. CacheDataInformation keeps that
' metadata per type with its values stripped. FromObjectToDataInfo and FromDataInfoToObject pair
' the metadata with a dictionary of values keyed by column name. The write methods walk that
' dictionary and build SQL with @pN markers in step with a value list, which AddParameters binds
' by index. Every instance method reaches the database through OpenConnection, and Dispose closes
' the held connection.
Imports System
Imports System.Reflection
Imports System.Data
Imports System.Text
Imports System.Collections.Generic

''' <summary>
''' Классы исключений
''' </summary>
Public Class SQLPrimaryKeyNotFoundException
    Inherits Exception
End Class
''' <summary>
''' Thrown by DeleteData and UpdateData when more than one property carries PrimaryKeyAttribute.
''' </summary>
Public Class SQLPrimaryKeyNotSingleException
    Inherits Exception
End Class
''' <summary>
''' Thrown by InsertData and UpdateData when every column was skipped and no column is left to
''' write.
''' </summary>
Public Class SQLColumnsNotFoundException
    Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class

''' <summary>
''' Auto asks FindTableColumnsMetaInfo to infer the type from the property, and any other value set
''' by DataTypeAttribute is kept as given.
''' </summary>
Public Enum ColumnTypes
    Auto = 0
    Text = 1
    Integral = 2
    Fractional = 3
    DateTime = 4
    Bool = 5
End Enum

Partial Public Class SQLContext
    Implements IDisposable

    ''' <summary>Вызывается при открытии дополнительного соединения</summary>
    Public Event OpenedConnection(ByVal Connection As IDbConnection)
    ''' <summary>Вызывается при закрытии дополнительного соединения</summary>
    Public Event ClosingConnection(ByVal Connection As IDbConnection)

    ''' <summary>
    ''' May be changed while the connection is open; OpenConnection compares it with
    ''' AppliedConnectionString on its next call and re-targets the connection.
    ''' </summary>
    Public Property ConnectionString As String

    Sub New()
    End Sub
    Sub New(ByVal ConnectionString As String)
        Me.ConnectionString = ConnectionString
    End Sub
    ''' <summary>
    ''' Adopts a caller's connection, and both strings start equal so the first OpenConnection does
    ''' not close and reassign it; with Nothing, OpenConnection later creates a SqlClient
    ''' connection.
    ''' </summary>
    Sub New(ByVal Connection As IDbConnection)
        Me.Connection = Connection
        If Connection IsNot Nothing Then
            ConnectionString = Connection.ConnectionString
            AppliedConnectionString = ConnectionString
        End If
    End Sub

    ''' <summary>
    ''' The single connection used by every instance method; Dispose closes and disposes it even
    ''' when it came from the constructor.
    ''' </summary>
    Private Connection As IDbConnection
    ''' <summary>The string last given to Connection, which may hide its password once open.</summary>
    Private AppliedConnectionString As String

    ''' <summary>
    ''' Lazily creates a SqlClient connection, closes and reassigns it when ConnectionString changed
    ''' since it was last applied, and opens it only from the Closed state, so repeated calls reuse
    ''' one open connection.
    ''' </summary>
    Friend Function OpenConnection() As IDbConnection
        If Connection Is Nothing Then
            Connection = System.Data.SqlClient.SqlClientFactory.Instance.CreateConnection
            Connection.ConnectionString = ConnectionString
            AppliedConnectionString = ConnectionString
        End If
        ' The comparison uses the stored copy rather than Connection.ConnectionString, so a
        ' re-target happens only when the property itself was changed.
        If ConnectionString <> AppliedConnectionString Then
            Connection.Close()
            Connection.ConnectionString = ConnectionString
            AppliedConnectionString = ConnectionString
        End If
        ' Only Closed triggers Open and the OpenedConnection event; a connection in any other
        ' state is returned as it is.
        If Connection.State = ConnectionState.Closed Then
            Connection.Open()
            RaiseEvent OpenedConnection(Connection)
        End If
        Return Connection
    End Function


    ''' <summary>
    ''' Builds a TClass from a row's values: metadata comes from the cache or is built and stored,
    ''' then each public property whose column name is present in ColumnValues is set, and
    ''' properties with no value keep what the constructor gave them.
    ''' </summary>
    Friend Shared Function FromDataInfoToObject(Of TClass)(ByVal DataInfo As DataInformation) As TClass

        ' TClass must have a public parameterless constructor, since the empty type array looks up
        ' exactly that one.
        Dim ClassInstance = CType(GetType(TClass).GetConstructor(New Type() {}).Invoke(Nothing), TClass)

        If CacheDataInformation.Available(GetType(TClass)) Then
            ' Load returns a fresh copy of the cached metadata that carries this DataInfo's own
            ' ColumnValues dictionary, so the row values survive.
            DataInfo = CacheDataInformation.Load(GetType(TClass), DataInfo)
        Else
            ' The metadata is added to the caller's DataInfo, which still holds its values; Store
            ' keeps a cleared copy, so those values never enter the cache.
            DataInfo = FindTableColumnsMetaInfo(ClassInstance, DataInfo)
            CacheDataInformation.Store(GetType(TClass), DataInfo)
        End If

        For Each PropInfo In GetType(TClass).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            ' FindTableColumnsMetaInfo made one entry per public property, so the lookup is by
            ' property name while ColumnValues is keyed by column name.
            Dim Column = DataInfo.ColumnList.Where(Function(ci) ci.PropertyName = PropInfo.Name).SingleOrDefault
            If DataInfo.ColumnValues.ContainsKey(Column.ColumnName) Then
                ' DBNull becomes Nothing, which on a value-type property sets that type's default.
                If TypeOf DataInfo.ColumnValues(Column.ColumnName) Is DBNull Then
                    PropInfo.SetValue(ClassInstance, Nothing, Nothing)
                Else
                    Select Case Column.ColumnType
                        Case ColumnTypes.DateTime
                            ' A Date from the database is set as it is; text is parsed with
                            ' SQL_DATE_FORMAT.
                            If TypeOf DataInfo.ColumnValues(Column.ColumnName) Is Date Then
                                PropInfo.SetValue(ClassInstance, DataInfo.ColumnValues(Column.ColumnName), Nothing)
                            Else
                                ' Text must match SQL_DATE_FORMAT exactly or ParseExact throws a
                                ' FormatException.
                                PropInfo.SetValue(ClassInstance, Date.ParseExact(DataInfo.ColumnValues(Column.ColumnName).ToString,
                                                                             SQL_DATE_FORMAT, Nothing), Nothing)
                            End If
                        Case Else
                            ' The value is assigned with no conversion, so its runtime type must
                            ' be assignable to the property type or SetValue throws.
                            PropInfo.SetValue(ClassInstance, DataInfo.ColumnValues(Column.ColumnName), Nothing)
                    End Select
                End If
            End If
        Next

        Return ClassInstance

    End Function


    ''' <summary>
    ''' Turns an object into metadata plus a ColumnValues entry for every public property, Nothing
    ''' included, keyed by column name; the order of GetProperties sets the column order in the
    ''' insert and update SQL.
    ''' </summary>
    Friend Shared Function FromObjectToDataInfo(Of TClass)(ByVal ClassObject As TClass) As DataInformation

        Dim DataInfo = New DataInformation

        If CacheDataInformation.Available(GetType(TClass)) Then
            DataInfo = CacheDataInformation.Load(GetType(TClass), DataInfo)
        Else
            DataInfo = FindTableColumnsMetaInfo(ClassObject, DataInfo)
            CacheDataInformation.Store(GetType(TClass), DataInfo)
        End If

        For Each PropInfo In GetType(TClass).GetProperties(BindingFlags.Instance Or BindingFlags.Public)

            Dim Column = DataInfo.ColumnList.Where(Function(ci) ci.PropertyName = PropInfo.Name).SingleOrDefault
            Dim PropertyValue = PropInfo.GetValue(ClassObject, Nothing)
            ' Two properties mapped to the same column name would make Add throw on the duplicate
            ' key.
            DataInfo.ColumnValues.Add(Column.ColumnName, PropertyValue)

        Next

        Return DataInfo

    End Function

    ''' <summary>
    ''' Reads table and column metadata from attributes into SourceDI, creating it and handing it
    ''' back through ByRef when Nothing, and returns it.
    ''' </summary>
    Friend Shared Function FindTableColumnsMetaInfo(Of TClass)(ByRef ClassObject As TClass,
                                                ByRef SourceDI As DataInformation) As DataInformation

        If SourceDI Is Nothing Then
            SourceDI = New DataInformation
        End If
        ' If several TableAttributes are found, including inherited ones, the last one read sets
        ' the name.
        For Each Attr As Attribute In GetType(TClass).GetCustomAttributes(GetType(TableAttribute), True)
            SourceDI.TableName = CType(Attr, TableAttribute).Name
        Next

        ' With no TableAttribute the class name is used, so a class Customer maps to table
        ' Customer.
        If SourceDI.TableName.Equals(String.Empty) Then
            SourceDI.TableName = GetType(TClass).Name
        End If

        For Each PropInfo As PropertyInfo In GetType(TClass).GetProperties(BindingFlags.Instance Or BindingFlags.Public)

            Dim CurColumn = New ColumnInformation With {.PropertyName = PropInfo.Name, .PropertyType = PropInfo.PropertyType.FullName}

            ' Each attribute sets one field: ColumnAttribute renames the column, DataTypeAttribute
            ' fixes its type and so skips the inference below, and the other three set flags used
            ' by the write methods.
            For Each Attr In PropInfo.GetCustomAttributes(True)
                If TypeOf Attr Is ColumnAttribute Then CurColumn.ColumnName = CType(Attr, ColumnAttribute).Name
                If TypeOf Attr Is DataTypeAttribute Then CurColumn.ColumnType = CType(Attr, DataTypeAttribute).ColumnType
                If TypeOf Attr Is PrimaryKeyAttribute Then CurColumn.PrimaryKey = True
                If TypeOf Attr Is AutoincrementAttribute Then CurColumn.Autoincrement = True
                If TypeOf Attr Is ProgrammableAttribute Then CurColumn.Programmable = True
            Next

            ' A property without ColumnAttribute maps to a column of the same name.
            If CurColumn.ColumnName.Equals(String.Empty) Then
                CurColumn.ColumnName = CurColumn.PropertyName
            End If

            ' Only Text and DateTime change how values are converted. Integral, Fractional and
            ' Bool values pass through unchanged. A Nullable property takes the type of its value.
            If CurColumn.ColumnType = ColumnTypes.Auto Then
                ' For an Integer? property GetUnderlyingType gives Int32, whose Name falls in the
                ' first case, so the column becomes Integral.
                Select Case If(Nullable.GetUnderlyingType(PropInfo.PropertyType), PropInfo.PropertyType).Name
                    Case "Byte", "Int16", "Int32", "Int64", "Decimal", "SByte", "UInt16", "UInt32", "UInt64"
                        CurColumn.ColumnType = ColumnTypes.Integral
                    Case "Single", "Double"
                        CurColumn.ColumnType = ColumnTypes.Fractional
                    Case "String"
                        CurColumn.ColumnType = ColumnTypes.Text
                    Case "DateTime"
                        CurColumn.ColumnType = ColumnTypes.DateTime
                    Case "Boolean"
                        CurColumn.ColumnType = ColumnTypes.Bool
                    Case "Byte[]"
                        ' Binary values stay Auto and pass through unchanged.
                    Case Else
                        ' Any other unlisted type becomes Text, and ToParameterValue then sends
                        ' its ToString.
                        CurColumn.ColumnType = ColumnTypes.Text
                End Select
            End If

            ' Every public instance property gets a column, whether or not it carries any
            ' attribute.
            SourceDI.ColumnList.Add(CurColumn)
        Next

        Return SourceDI

    End Function

    ''' <summary>
    ''' This format is used when reading DateTime text back and for Date literals in the SQL text of
    ''' EntityUtils. Writes send DateTime parameters.
    ''' </summary>
    Friend Const SQL_DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

    ''' <summary>
    ''' Sends SQLText as it is, with no parameters, on the context's connection and hands the reader
    ''' to AsIEnumerable to build the result.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Function SelectData(Of TClass)(ByVal SQLText As String) As IEnumerable(Of TClass)

        Return ExecReader(OpenConnection, SQLText).AsIEnumerable(Of TClass)

    End Function

    Public Function InsertData(Of TClass)(ByVal Data As TClass) As Integer

        Dim DataInfo = FromObjectToDataInfo(Of TClass)(Data)
        Dim ColumnsSQL As New StringBuilder
        Dim ValuesSQL As New StringBuilder
        Dim Values As New List(Of Object)

        For Each KeyValue In DataInfo.ColumnValues
            Dim Column = DataInfo.ColumnList.Where(Function(ci) ci.ColumnName = KeyValue.Key).Single
            ' An autoincrement column is left for the database only while its value converts to 0,
            ' and Nothing also converts to 0; a non-zero value is written like any other.
            If Not (Column.Autoincrement AndAlso CType(KeyValue.Value, Long) = 0) Then     'Microsoft.Jet
                ' Programmable columns are never inserted.
                If Column.Programmable Then Continue For
                ColumnsSQL.Append("[")
                ColumnsSQL.Append(KeyValue.Key)
                ColumnsSQL.Append("],")
                ' Nothing is written as a null literal and takes no parameter, so marker numbers
                ' count only non-null values.
                If KeyValue.Value Is Nothing Then
                    ValuesSQL.Append("null,")
                Else
                    ' The marker index is Values.Count before the Add, so @pN always names
                    ' position N in Values, which AddParameters relies on.
                    ValuesSQL.Append(ParameterMarker(Values.Count))
                    ValuesSQL.Append(",")
                    Values.Add(ToParameterValue(Column, KeyValue.Value))
                End If
            End If
        Next

        If ColumnsSQL.Length > 0 Then
            ' Both builders grow together, so if ColumnsSQL is non-empty ValuesSQL also ends with a
            ' comma to strip.
            ColumnsSQL.Remove(ColumnsSQL.Length - 1, 1)
            ValuesSQL.Remove(ValuesSQL.Length - 1, 1)
        Else
            Throw New SQLColumnsNotFoundException("Нет столбцов или имеется только столбец первичного ключа. Вставка невозможна в режиме автоинкремента в такие таблицы")
        End If

        Dim Connection = OpenConnection()

        Using cmd As IDbCommand = Connection.CreateCommand
            ' Table and column names go into the text inside brackets, while values travel only as
            ' parameters.
            cmd.CommandText = String.Format("insert into [{0}]({1}) values({2})", DataInfo.TableName, ColumnsSQL.ToString, ValuesSQL.ToString)
            AddParameters(cmd, Values)
            Dim Result = cmd.ExecuteNonQuery

            Return Result
        End Using

    End Function

    ''' <summary>
    ''' Deletes the row whose single primary key equals Data's key value and returns the affected
    ''' count, which is 0 when no row matched.
    ''' </summary>
    Public Function DeleteData(Of TClass)(ByVal Data As TClass) As Integer

        Dim DataInfo = FromObjectToDataInfo(Of TClass)(Data)
        ' Counting first means SingleOrDefault on the next line can only see zero or one key.
        If DataInfo.ColumnList.Where(Function(ci As ColumnInformation) ci.PrimaryKey).Count > 1 Then Throw New SQLPrimaryKeyNotSingleException
        Dim ColumnPK = DataInfo.ColumnList.Where(Function(ci As ColumnInformation) ci.PrimaryKey).SingleOrDefault
        If ColumnPK Is Nothing Then Throw New SQLPrimaryKeyNotFoundException

        Dim Connection = OpenConnection()
        Using cmd As IDbCommand = Connection.CreateCommand
            Dim Values As New List(Of Object)
            cmd.CommandText = String.Format("delete from [{0}] where [{1}] = {2}",
                                            DataInfo.TableName, ColumnPK.ColumnName, ParameterMarker(Values.Count))
            ' Values is empty when the marker is built, so the key is always @p0.
            Values.Add(ToParameterValue(ColumnPK, DataInfo.ColumnValues(ColumnPK.ColumnName)))
            AddParameters(cmd, Values)
            Dim Result = cmd.ExecuteNonQuery
            Return Result
        End Using

    End Function

    Public Function UpdateData(Of TClass)(ByVal Data As TClass) As Integer

        Dim DataInfo = FromObjectToDataInfo(Of TClass)(Data)
        If DataInfo.ColumnList.Where(Function(ci As ColumnInformation) ci.PrimaryKey).Count > 1 Then Throw New SQLPrimaryKeyNotSingleException
        Dim ColumnPK = DataInfo.ColumnList.Where(Function(ci As ColumnInformation) ci.PrimaryKey).SingleOrDefault
        If ColumnPK Is Nothing Then Throw New SQLPrimaryKeyNotFoundException

        Dim AssignmentsSQL As New StringBuilder()
        Dim Values As New List(Of Object)

        For Each KeyValue In DataInfo.ColumnValues
            ' Every column except the key is written here, but for the Autoincrement and
            ' Programmable ones, which the database assigns.
            Dim CurColumn = DataInfo.ColumnList.Where(Function(ci) ci.ColumnName = KeyValue.Key).Single
            If CurColumn.Autoincrement OrElse CurColumn.Programmable Then Continue For
            If KeyValue.Key <> ColumnPK.ColumnName Then 'Microsoft.Jet
                AssignmentsSQL.Append("[")
                AssignmentsSQL.Append(KeyValue.Key)
                AssignmentsSQL.Append("]=")
                If KeyValue.Value Is Nothing Then
                    AssignmentsSQL.Append("null,")
                Else
                    AssignmentsSQL.Append(ParameterMarker(Values.Count))
                    AssignmentsSQL.Append(",")
                    Values.Add(ToParameterValue(CurColumn, KeyValue.Value))
                End If
            End If
        Next

        If AssignmentsSQL.Length > 0 Then
            AssignmentsSQL.Remove(AssignmentsSQL.Length - 1, 1)
        Else
            Throw New SQLColumnsNotFoundException("Нет столбцов или имеется только столбец первичного ключа. Обновление невозможно в таких таблицах")
        End If

        Dim Connection = OpenConnection()
        Using cmd As IDbCommand = Connection.CreateCommand
            cmd.CommandText = String.Format("update [{0}] set {1} where [{2}] = {3}",
                                            DataInfo.TableName, AssignmentsSQL.ToString, ColumnPK.ColumnName, ParameterMarker(Values.Count))
            Values.Add(ToParameterValue(ColumnPK, DataInfo.ColumnValues(ColumnPK.ColumnName)))
            AddParameters(cmd, Values)
            Dim Result = cmd.ExecuteNonQuery
            Return Result
        End Using

    End Function

    Private Shared Function ParameterMarker(ByVal Index As Integer) As String
        Return "@p" & Index.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Text values are sent as their ToString, DateTime values go through Convert.ToDateTime, which
    ''' parses strings with the current culture, and all others pass unchanged.
    ''' </summary>
    Private Shared Function ToParameterValue(ByVal Column As ColumnInformation, ByVal Value As Object) As Object
        Select Case Column.ColumnType
            Case ColumnTypes.Text
                Return Value.ToString
            Case ColumnTypes.DateTime
                Return Convert.ToDateTime(Value)
            Case Else
                Return Value
        End Select
    End Function

    Private Shared Sub AddParameters(ByVal cmd As IDbCommand, ByVal Values As IList(Of Object))
        For i = 0 To Values.Count - 1
            Dim Param = cmd.CreateParameter()
            Param.ParameterName = ParameterMarker(i)
            Param.Value = If(Values(i), DBNull.Value)
            cmd.Parameters.Add(Param)
        Next
    End Sub

    ''' <summary>
    ''' Calls OpenConnection through reflection, with the same effect: the context's connection is
    ''' created, re-targeted or opened as needed.
    ''' </summary>
    Private Shared Function FindContextConnection(ByVal Context As SQLContext) As IDbConnection

        Return DirectCast(GetType(SQLContext).GetMethod("OpenConnection", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Context, Nothing), IDbConnection)

    End Function

    ''' <summary>
    ''' Each Context overload first lets OpenConnection ready the connection, then runs the
    ''' Connection overload.
    ''' </summary>
    Public Shared Function ExecReader(ByVal Context As SQLContext, ByVal SQLText As String) As IDataReader
        Return ExecReader(Context.OpenConnection, SQLText)
    End Function
    ''' <summary>
    ''' The returned reader is owned by the caller, who must close it; the connection stays open
    ''' afterward.
    ''' </summary>
    Public Shared Function ExecReader(ByVal Connection As IDbConnection, ByVal SQLText As String) As IDataReader
        Using cmd As IDbCommand = Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLText
            Dim rd = cmd.ExecuteReader()
            Return rd
        End Using
    End Function

    Public Shared Function ExecNonQuery(ByVal Context As SQLContext, ByVal SQLText As String) As Integer
        Return ExecNonQuery(Context.OpenConnection, SQLText)
    End Function
    ''' <summary>
    ''' Returns the affected row count that the provider reports.
    ''' </summary>
    Public Shared Function ExecNonQuery(ByVal Connection As IDbConnection, ByVal SQLText As String) As Integer
        Using cmd As IDbCommand = Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLText
            Return cmd.ExecuteNonQuery
        End Using
    End Function

    Public Shared Function ExecScalar(ByVal Context As SQLContext, ByVal SQLText As String) As Object
        Return ExecScalar(Context.OpenConnection, SQLText)
    End Function
    Public Shared Function ExecScalar(ByVal Connection As IDbConnection, ByVal SQLText As String) As Object
        Using cmd As IDbCommand = Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLText
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Shared Function ExecScalar(Of TResult)(ByVal Context As SQLContext, ByVal SQLText As String) As TResult
        Return ExecScalar(Of TResult)(Context.OpenConnection, SQLText)
    End Function
    ''' <summary>
    ''' Result is cast to TResult without a null check for Nothing, so only DBNull is handled by the
    ''' early return.
    ''' </summary>
    Public Shared Function ExecScalar(Of TResult)(ByVal Connection As IDbConnection, ByVal SQLText As String) As TResult
        Using cmd As IDbCommand = Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SQLText
            ' A DBNull result gives Nothing, TResult's default.
            Dim Result = cmd.ExecuteScalar()
            If TypeOf Result Is DBNull Then Return Nothing
            Return CType(Result, TResult)
        End Using
    End Function

    ''' <summary>
    ''' Guards Dispose so the connection is released only once.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Raises ClosingConnection while the connection is still open, then closes, disposes and
    ''' clears it, and forces a full garbage collection; a second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Connection IsNot Nothing Then
                    RaiseEvent ClosingConnection(Connection)
                    Connection.Close()
                    Connection.Dispose()
                    Connection = Nothing
                End If
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic добавляет этот код, чтобы верно реализовать шаблон высвобождаемости.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Не изменяйте этот код. Разместите код очистки выше в методе Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Per-type metadata in a Shared dictionary, so it is common to all SQLContext instances and
    ''' lives for the whole process; entries never hold row values.
    ''' </summary>
    Friend Class CacheDataInformation

        Private Shared mDict As New Dictionary(Of Type, DataInformation)

        ''' <summary>
        ''' Replaces any earlier entry and stores a cleared copy, so the caller's DI keeps its
        ''' values and the cache keeps none.
        ''' </summary>
        Public Shared Sub Store(ByVal ClassType As Type, ByRef DI As DataInformation)

            If mDict.ContainsKey(ClassType) Then mDict.Remove(ClassType)

            Dim CacheDI = CloneDI(DI)
            CacheDI.ColumnValues.Clear()
            mDict.Add(ClassType, CacheDI)

        End Sub

        ''' <summary>
        ''' Returns a copy of the cached metadata that shares DI's ColumnValues dictionary by
        ''' reference, or Nothing for an unknown type, which is why callers check Available first.
        ''' </summary>
        Public Shared Function Load(ByVal ClassType As Type, ByRef DI As DataInformation) As DataInformation

            If mDict.ContainsKey(ClassType) Then
                Dim CacheDI = CloneDI(mDict.Item(ClassType))
                CacheDI.ColumnValues = DI.ColumnValues
                Return CacheDI
            Else
                Return Nothing
            End If

        End Function

        Public Shared Function Available(ByVal ClassType As Type) As Boolean

            Return mDict.ContainsKey(ClassType)

        End Function

        ''' <summary>
        ''' Copies each ColumnInformation field by field, so changes to a returned column never
        ''' reach the cached one; values are copied into a new dictionary without copying the
        ''' objects themselves.
        ''' </summary>
        Private Shared Function CloneDI(ByRef srcDI As DataInformation) As DataInformation
            Dim newDI As New DataInformation
            newDI.TableName = srcDI.TableName
            For Each srcCI In srcDI.ColumnList
                newDI.ColumnList.Add(New ColumnInformation With {.Autoincrement = srcCI.Autoincrement,
                                                                 .ColumnName = srcCI.ColumnName,
                                                                 .ColumnType = srcCI.ColumnType,
                                                                 .PrimaryKey = srcCI.PrimaryKey,
                                                                 .Programmable = srcCI.Programmable,
                                                                 .PropertyName = srcCI.PropertyName,
                                                                 .PropertyType = srcCI.PropertyType})
            Next
            For Each kvp In srcDI.ColumnValues
                newDI.ColumnValues.Add(kvp.Key, kvp.Value)
            Next
            Return newDI
        End Function

    End Class

    ''' <summary>
    ''' ColumnValues is keyed by column name, not property name; the two differ when ColumnAttribute
    ''' renames a column.
    ''' </summary>
    Friend Class DataInformation
        Public TableName As String = String.Empty
        Public ColumnList As New List(Of ColumnInformation)
        Public ColumnValues As New Dictionary(Of String, Object)
    End Class

    ''' <summary>
    ''' PropertyType holds the property type's full name as text and is carried along but not read
    ''' by the conversion code.
    ''' </summary>
    Friend Class ColumnInformation
        Public PropertyName As String = String.Empty
        Public PropertyType As String = String.Empty
        Public ColumnName As String = String.Empty
        Public ColumnType As ColumnTypes = ColumnTypes.Auto
        Public PrimaryKey As Boolean = False
        Public Autoincrement As Boolean = False
        Public Programmable As Boolean = False

        ''' <summary>
        ''' Wraps the name in brackets, so Order Date gives [Order Date].
        ''' </summary>
        Public Function GetTableFieldName() As String
            Return "[" & ColumnName & "]"
        End Function
    End Class

End Class
