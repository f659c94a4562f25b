''' <summary>
''' Tests SQLContext against in-memory SQLite databases through five mapped classes. Person maps the
''' People table with a renamed column, a numbered key and a computed column. Four smaller classes
''' cover a type with only a key, binary and nullable values, no key, and two keys. Most tests build
''' their own context with NewContext, count on its four fixed rows, and dispose the context at the
''' end. Together the tests cover raw SQL, reading rows into objects, insert, update and delete by
''' key, delete by predicate, find, list, paging, count and the SQL text the mapping produces.
''' </summary>
<Table("People")>
Public Class Person
    <PrimaryKey(), Autoincrement()>
    Public Property Id As Long
    <Column("FullName")>
    Public Property Name As String
    Public Property Age As Integer
    Public Property Born As Date
    Public Property OrganizeKey As Integer
    ''' <summary>
    ''' Matches the GENERATED ALWAYS column of NewContext's table and is read back after inserts.
    ''' MappingIsGivenAsSQLText shows that GetFieldsWithValue still lists it.
    ''' </summary>
    <Programmable()>
    Public Property Twice As Integer
End Class

''' <summary>
''' Maps People with only the autoincrement key, so an insert or an update has no column to write
''' and throws SQLColumnsNotFoundException.
''' </summary>
<Table("People")>
Public Class OnlyKey
    <PrimaryKey(), Autoincrement()>
    Public Property Id As Long
End Class

''' <summary>
''' Has no Table attribute, so it maps to a table named after the class, Attachment.
''' </summary>
Public Class Attachment
    <PrimaryKey()>
    Public Property Id As Long
    Public Property Data As Byte()
    Public Property Taken As Date?
End Class

''' <summary>
''' Has no primary key, so UpdateData and DeleteData throw SQLPrimaryKeyNotFoundException.
''' </summary>
Public Class NoKey
    Public Property Name As String
End Class

''' <summary>
''' Has two keys, so UpdateData and DeleteData throw SQLPrimaryKeyNotSingleException.
''' </summary>
Public Class TwoKeys
    <PrimaryKey()>
    Public Property A As Integer
    <PrimaryKey()>
    Public Property B As Integer
End Class

Public Class SQLContextTests

    Private Shared ReadOnly AnnBorn As New Date(1990, 5, 6, 7, 8, 9)

    ''' <summary>Ann (Id 1), Bob, Cid and one with no name, in People on an in-memory database.</summary>
    Private Shared Function NewContext() As SQLContext
        Dim Context As New SQLContext(New SQLiteConnection("Data Source=:memory:"))
        Context.ExecuteCommand("CREATE TABLE People (Id INTEGER PRIMARY KEY AUTOINCREMENT, FullName TEXT, Age INT, " &
                               "Born DATETIME, OrganizeKey INT, Twice INT GENERATED ALWAYS AS (Age * 2))")
        ' Ids follow insertion: Ann 1, Bob 2, Cid 3 and the unnamed row 4. OrganizeKey gives the
        ' default List order Bob, Cid, Ann, unnamed, and the ages sum to 140.
        Context.InsertData(New Person With {.Name = "Ann", .Age = 30, .Born = AnnBorn, .OrganizeKey = 3})
        Context.InsertData(New Person With {.Name = "Bob", .Age = 40, .OrganizeKey = 1})
        Context.InsertData(New Person With {.Name = "Cid", .Age = 50, .OrganizeKey = 2})
        ' Name stays Nothing, which gives the NULL row that Is Nothing finds and that Names
        ' returns as Nothing.
        Context.InsertData(New Person With {.Age = 20, .OrganizeKey = 4})
        Return Context
    End Function

    Private Shared Function Names(ByVal People As IEnumerable(Of Person)) As String()
        Return People.Select(Function(p) p.Name).ToArray()
    End Function

    <Fact>
    Public Sub ConnectionOpensOnFirstUseAndClosesOnDispose()
        Dim Connection As New SQLiteConnection("Data Source=:memory:")
        Dim Events As New List(Of String)
        Using Context As New SQLContext(Connection)
            ' The handlers must be attached before the first command, because the connection opens
            ' on first use.
            AddHandler Context.OpenedConnection, Sub(c) Events.Add("opened")
            AddHandler Context.ClosingConnection, Sub(c) Events.Add("closing " & c.State.ToString())
            Context.ExecuteCommand("CREATE TABLE T (A INT)")
            Assert.Equal(1, Context.ExecuteCommand("INSERT INTO T VALUES (1)"))
        End Using
        ' The connection opened once, for the first command, and the second command reused it. It
        ' was still open when disposal began.
        Assert.Equal({"opened", "closing Open"}, Events)
        ' A connection string goes to SqlClient, which refuses an unknown keyword before connecting.
        Assert.Throws(Of ArgumentException)(Function() SQLContext.ExecScalar(New SQLContext("Bogus=1"), "SELECT 1"))
    End Sub

    <Fact>
    Public Sub RawSQLRunsOnTheContext()
        Using Context = NewContext()
            ' Bob at 40 and Cid at 50 match, so 2 rows change and Bob becomes 41.
            Assert.Equal(2, SQLContext.ExecNonQuery(Context, "UPDATE People SET Age = Age + 1 WHERE Age > 35"))
            Assert.Equal(41, CInt(SQLContext.ExecScalar(Context, "SELECT Age FROM People WHERE FullName = 'Bob'")))
            Assert.Equal(4, SQLContext.ExecScalar(Of Integer)(Context, "SELECT count(*) FROM People"))
            ' MAX over no rows is NULL, and ExecScalar(Of Integer) gives it as 0.
            Assert.Equal(0, SQLContext.ExecScalar(Of Integer)(Context, "SELECT MAX(Age) FROM People WHERE Age > 100"))
            Using Reader = SQLContext.ExecReader(Context, "SELECT FullName FROM People ORDER BY Id")
                Assert.True(Reader.Read())
                Assert.Equal("Ann", Reader.GetString(0))
            End Using
            ' A failing command gives -1 instead of throwing, and its message goes to LastError.
            Assert.Equal(-1, Context.ExecuteCommand("UPDATE Nowhere SET A = 1"))
            Assert.Contains("Nowhere", Context.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub RowsAreReadIntoObjects()
        Const SQL = "SELECT * FROM People ORDER BY Id"
        Using Context = NewContext()
            Dim People = Context.SelectData(Of Person)(SQL).ToList()
            Assert.Equal({"Ann", "Bob", "Cid", Nothing}, Names(People))
            Assert.Equal(AnnBorn, People(0).Born)
            ' The database computes Twice from Age 30.
            Assert.Equal(60, People(0).Twice)
            Dim Query = Context.Read(Of Person)(SQL)
            ' Read is lazy and reruns its SQL on each enumeration, so the second count includes
            ' Dan.
            Assert.Equal(4, Query.Count())
            Context.InsertData(New Person With {.Name = "Dan"})
            Assert.Equal(5, Query.Count())
            Assert.Equal("Dan", Context.ExecuteReader(Of Person)(SQL).Last().Name)
            Assert.Equal(5, Context.ReadExecute(Of Person)(SQL).Count)
        End Using
    End Sub

    <Fact>
    Public Sub InsertLeavesAutoincrementAndProgrammableToTheDatabase()
        Using Context = NewContext()
            ' Eve gets Id 5, the next number after NewContext's four rows, and Twice is computed
            ' from Age 5 as 10.
            Assert.Equal(1, Context.InsertData(New Person With {.Name = "Eve", .Age = 5}))
            Assert.Equal(5L, SQLContext.ExecScalar(Of Long)(Context, "SELECT Id FROM People WHERE FullName = 'Eve'"))
            Assert.Equal(10, SQLContext.ExecScalar(Of Integer)(Context, "SELECT Twice FROM People WHERE Id = 5"))
            Assert.Throws(Of SQLColumnsNotFoundException)(Function() Context.InsertData(New OnlyKey))
            ' Binary and nullable values go as they are, not as their text.
            Context.ExecuteCommand("CREATE TABLE Attachment (Id INTEGER PRIMARY KEY, Data BLOB, Taken DATETIME)")
            ' Id has no Autoincrement attribute, so the given 1 is written.
            Context.InsertData(New Attachment With {.Id = 1, .Data = {1, 2}, .Taken = AnnBorn})
            Dim Saved = Context.SelectData(Of Attachment)("SELECT * FROM Attachment").Single()
            Assert.Equal(New Byte() {1, 2}, Saved.Data)
            Assert.Equal(AnnBorn, Saved.Taken.Value)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWritesTheRowOfTheKey()
        Using Context = NewContext()
            Dim People = Context.SelectData(Of Person)("SELECT * FROM People WHERE Age > 35").ToList()
            People.ForEach(Sub(p) p.Age += 1)
            Assert.Equal(1, Context.UpdateData(People(0)))
            Assert.Equal(1, Context.UpdateData(People(1)))
            ' Bob and Cid each gain one year: 30 + 41 + 51 + 20 = 142.
            Assert.Equal(142, SQLContext.ExecScalar(Of Integer)(Context, "SELECT SUM(Age) FROM People"))
            ' Bob (Id 2) is now 41, so the computed Twice is 82.
            Assert.Equal(82, SQLContext.ExecScalar(Of Integer)(Context, "SELECT Twice FROM People WHERE Id = 2"))
            Assert.Throws(Of SQLColumnsNotFoundException)(Function() Context.UpdateData(New OnlyKey With {.Id = 1}))
            Assert.Throws(Of SQLPrimaryKeyNotFoundException)(Function() Context.UpdateData(New NoKey))
            Assert.Throws(Of SQLPrimaryKeyNotSingleException)(Function() Context.UpdateData(New TwoKeys))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheRowOfTheKey()
        Using Context = NewContext()
            Dim People = Context.SelectData(Of Person)("SELECT * FROM People ORDER BY Id").ToList()
            Assert.Equal(1, Context.DeleteData(People(0)))
            ' Delete forwards to DeleteData, so it removes Bob the same way.
            Assert.Equal(1, Context.Delete(People(1)))
            Assert.Equal({"Cid", Nothing}, Names(Context.SelectData(Of Person)("SELECT * FROM People ORDER BY Id")))
            Assert.Throws(Of SQLPrimaryKeyNotFoundException)(Function() Context.DeleteData(New NoKey))
            Assert.Throws(Of SQLPrimaryKeyNotSingleException)(Function() Context.DeleteData(New TwoKeys))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteWhereRemovesTheMatchingRows()
        Using Context = NewContext()
            ' Bob (40) and Cid (50) match, leaving Ann and the unnamed row.
            Assert.Equal(2, Context.DeleteWhere(Of Person)(Function(p) p.Age >= 40))
            Assert.Equal({"Ann", Nothing}, Names(Context.SelectData(Of Person)("SELECT * FROM People ORDER BY Id")))
        End Using
    End Sub

    <Fact>
    Public Sub FindGivesTheFirstMatch()
        Using Context = NewContext()
            Dim Wanted = "Bob"
            ' Wanted is a captured variable, so ToSQL evaluates it and writes 'Bob' as a literal.
            Assert.Equal(40, Context.Find(Of Person)(Function(p) p.Name = Wanted).Age)
            ' Is Nothing becomes IS NULL, which matches the unnamed row of Age 20.
            Assert.Equal(20, Context.Find(Of Person)(Function(p) p.Name Is Nothing).Age)
            ' p.Name <> Nothing becomes [FullName] IS NOT NULL, and of the named rows only Cid is
            ' over 45.
            Assert.Equal("Cid", Context.Find(Of Person)(Function(p) p.Name <> Nothing AndAlso p.Age > 45).Name)
            ' The quote is doubled in the literal, so the query runs, finds no row and gives
            ' Nothing.
            Assert.Null(Context.Find(Of Person)(Function(p) p.Name = "B'o"))
            ' Length of the parameter's column is neither a mapped column nor a value that Compile
            ' can evaluate, so ToSQL throws.
            Assert.Throws(Of NotSupportedException)(Function() Context.Find(Of Person)(Function(p) p.Name.Length = 3))
        End Using
    End Sub

    <Fact>
    Public Sub ListGivesTheMatchesInOrder()
        Using Context = NewContext()
            ' With no order, rows follow OrganizeKey: Bob 1, Cid 2, Ann 3, unnamed 4.
            Assert.Equal({"Bob", "Cid", "Ann", Nothing}, Names(Context.List(Of Person)(Nothing, Nothing)))
            ' Age > 25 leaves out the unnamed row, and the rest sort by FullName.
            Assert.Equal({"Ann", "Bob", "Cid"}, Names(Context.List(Of Person)(Function(p) p.Age > 25, Function(p) p.Name)))
            ' The OR keeps its parentheses inside the AND.
            Assert.Equal({"Bob"}, Names(Context.List(Of Person)(
                Function(p) (p.Name = "Ann" OrElse p.Name = "Bob") AndAlso Not p.Age < 35, Function(p) p.Age)))
        End Using
    End Sub

    <Fact>
    Public Sub PagesFollowPageSizeAndPageIndex()
        Using Context = NewContext()
            Dim Entity = Context.Entities(Of Person)()
            Entity.PageSize = 2
            Entity.PageIndex = 1
            ' Both paging forms must give the same page. The matches by OrganizeKey are Bob, Cid
            ' and Ann, so page index 1 of size 2 holds only the third, Ann.
            For Each Version In {2005, 2012}
                Context.VersionID = Version
                Assert.Equal({"Ann"}, Names(Context.GeneratePage(Of Person)(Function(p) p.Age > 25)))
                ' RecordsCount is the count of all matches, not of the page.
                Assert.Equal(3, Entity.RecordsCount)
                Assert.Contains("ROW_NUMBER()", Entity.LastExecutedQuery)
            Next
            ' Page 0 of size 2, ordered by FullName, gives rows 1 and 2. The text is run
            ' separately through ReadExecute.
            Dim SQL = Context.GeneratePageNativeSQL(Of Person)(2, 0, Function(p) p.Age > 25, Function(p) p.Name)
            Assert.Equal({"Ann", "Bob"}, Names(Context.ReadExecute(Of Person)(SQL)))
        End Using
    End Sub

    <Fact>
    Public Sub CountGivesTheMatches()
        Using Context = NewContext()
            ' Ages 30, 40 and 50 are over 25, and Nothing counts all four rows.
            Assert.Equal(3, Context.Count(Of Person)(Function(p) p.Age > 25))
            Assert.Equal(4, Context.Count(Of Person)(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub MappingIsGivenAsSQLText()
        Using Context = NewContext()
            ' Never inserted: only its values are written as SQL text.
            Dim Ann = New Person With {.Id = 1, .Name = "A'nn", .Age = 30, .Born = AnnBorn, .OrganizeKey = 3}
            Assert.Equal("[Id],[FullName],[Age],[Born],[OrganizeKey],[Twice]", Context.GetFields(Of Person)())
            ' Strings are quoted with doubled quotes, the date is written in a fixed format, and
            ' the programmable Twice still appears with its default 0.
            Assert.Equal("[Id]=1,[FullName]='A''nn',[Age]=30,[Born]='1990-05-06 07:08:09',[OrganizeKey]=3,[Twice]=0",
                         Context.GetFieldsWithValue(Of Person)(Ann))
            ' Index 2 is Age, the third column in mapping order.
            Assert.Equal("[Age] > 30", Context.GetFieldsNameWithValue(Context, Ann, " > ")(2))
            ' Bytes are written as 0x and hex, and a nullable date left unset is written as NULL.
            Assert.Equal("[Id]=1,[Data]=0x0102,[Taken]=NULL", Context.GetFieldsWithValue(Of Attachment)(New Attachment With {.Id = 1, .Data = {1, 2}}))
            ' GetRelation holds the same TableEntity that Entities gives, under the table name.
            Assert.Same(Context.Entities(Of Person)(), Context.GetRelation(Of Person)()("People"))
        End Using
    End Sub

End Class
