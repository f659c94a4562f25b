''' <summary>
''' Maps a Book class onto a Books table and runs SQLContext's operations in turn against an
''' in-memory SQLite database, printing each result. Books are inserted, selected, found by a
''' lambda, updated, listed in order, paged through the shared TableEntity, counted and deleted.
''' Each step works on the rows the earlier steps left, so the steps depend on their order.
''' </summary>
<Table("Books")>
Public Class Book
    <PrimaryKey(), Autoincrement()>
    Public Property Id As Long
    <Column("BookTitle")>
    Public Property Title As String
    Public Property Year As Integer
    Public Property OrganizeKey As Integer

    Public Overrides Function ToString() As String
        Return String.Format("#{0} {1} ({2})", Id, Title, Year)
    End Function
End Class

Module Program

    Sub Main()
        ' SQL Server is the real host; here System.Data.SQLite stands in for it.
        Using Context As New SQLContext(New SQLiteConnection("Data Source=:memory:"))
            Context.ExecuteCommand("CREATE TABLE Books (Id INTEGER PRIMARY KEY AUTOINCREMENT, BookTitle TEXT, Year INT, OrganizeKey INT)")
            For Each Title In {"Dune", "Emma", "Ulysses", "Walden"}
                ' Dune and Emma get Year 1920 and OrganizeKey 6, Ulysses gets 2010 and 3, and
                ' Walden gets 1980 and 4. Id stays 0, so the database numbers it.
                Context.InsertData(New Book With {.Title = Title, .Year = 1800 + Title.Length * 30, .OrganizeKey = 10 - Title.Length})
            Next
            Console.WriteLine("Selected: " & String.Join(", ", Context.SelectData(Of Book)("SELECT * FROM Books")))

            Dim Emma = Context.Find(Of Book)(Function(b) b.Title = "Emma")
            Emma.Year = 1815
            Console.WriteLine("Updated: {0} row, now {1}", Context.UpdateData(Emma), Context.Find(Of Book)(Function(b) b.Id = Emma.Id))

            Console.WriteLine("Listed after 1900 by title: " & String.Join(", ", Context.List(Of Book)(Function(b) b.Year > 1900, Function(b) b.Title)))

            Dim Entity = Context.Entities(Of Book)()
            Entity.PageSize = 2
            Entity.PageIndex = 1
            ' With PageSize 2 and PageIndex 1, the page holds rows 3 and 4 by OrganizeKey, which
            ' are the two books with key 6, out of 4 books.
            Console.WriteLine("Page 2 of 2 by OrganizeKey: {0} of {1} books", String.Join(", ", Context.GeneratePage(Of Book)(Nothing)), Entity.RecordsCount)
            Console.WriteLine("Counted before 1900: {0}", Context.Count(Of Book)(Function(b) b.Year < 1900))

            Console.WriteLine("Deleted: {0} row", Context.DeleteData(Emma))
            ' Ulysses and Walden sort after M, which leaves only Dune.
            Console.WriteLine("Deleted where title starts after M: {0} rows", Context.DeleteWhere(Of Book)(Function(b) b.Title > "M"))
            Console.WriteLine("Left: " & String.Join(", ", Context.SelectData(Of Book)("SELECT * FROM Books")))
        End Using
    End Sub

End Module
