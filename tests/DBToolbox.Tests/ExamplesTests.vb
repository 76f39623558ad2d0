Imports System.Data
Imports System.IO
Imports DBToolbox.SqlClient
Imports SqlServerStandIn
Imports Xunit

<Collection("StandIn")>
Public Class ExamplesTests

    ''' <summary>
    ''' Points the Examples module at the stand-in and fills Inventory and Sales anew for each test.
    ''' </summary>
    Public Sub New(ByVal Fixture As StandInFixture)
        Examples.ConnStr = Fixture.ConnectionString
        SqlLib.Execute("DELETE FROM Inventory; DELETE FROM Sales", Nothing, Examples.ConnStr)
        For Each Book As Object() In {New Object() {"1", "Austen", "Persuasion", Nothing, 1},
                                      New Object() {"2", "Austen", "Emma", "9.5", 3},
                                      New Object() {"3", "Dickens", "Bleak House", "7.25", 0},
                                      New Object() {"4", "Dickens", "Bleak House", "12", 2}}
            Dim Params As New SqlParameterList
            Params.Add("@ISBN", SqlDbType.VarChar, Book(0))
            Params.Add("@Author", SqlDbType.VarChar, Book(1))
            Params.Add("@Title", SqlDbType.VarChar, Book(2))
            Params.Add("@Price", SqlDbType.VarChar, Book(3))
            Params.Add("@Count", SqlDbType.Int, Book(4))
            SqlLib.Execute("INSERT INTO Inventory (ISBN, Author, Title, Price, InventoryCount) VALUES (@ISBN, @Author, @Title, @Price, @Count)", Params, Examples.ConnStr)
        Next
        For Each Sale As Object() In {New Object() {"2", #3/1/2024 10:00:00 AM#}, New Object() {"2", #3/5/2024 11:30:00 PM#},
                                      New Object() {"2", #3/9/2024#}, New Object() {"1", #3/5/2024#}}
            Dim Params As New SqlParameterList
            Params.Add("@ISBN", SqlDbType.VarChar, Sale(0))
            Params.Add("@SaleDate", SqlDbType.DateTime, Sale(1))
            SqlLib.Execute("INSERT INTO Sales (ISBN, SaleDate) VALUES (@ISBN, @SaleDate)", Params, Examples.ConnStr)
        Next
    End Sub

    <Fact>
    Public Sub BooksInInventoryListsDistinctBooksByAuthorThenTitle()
        Assert.Equal({"'Emma' by Austen", "'Persuasion' by Austen", "'Bleak House' by Dickens"}, Examples.BooksInInventory())
    End Sub

    <Fact>
    Public Sub BooksAndPricesByAuthorGivesMinValueForNoPrice()
        Dim Books As Dictionary(Of String, Decimal) = Examples.BooksAndPricesByAuthor("Austen")
        Assert.Equal(2, Books.Count)
        Assert.Equal(9.5D, Books("Emma"))
        Assert.Equal(Decimal.MinValue, Books("Persuasion"))
    End Sub

    <Fact>
    Public Sub AllAuthorsWorksListsEachAuthorsTitles()
        Dim Works As Dictionary(Of String, List(Of String)) = Examples.AllAuthorsWorks()
        Assert.Equal({"Austen", "Dickens"}, Works.Keys)
        Assert.Equal({"Emma", "Persuasion"}, Works("Austen"))
        Assert.Equal({"Bleak House", "Bleak House"}, Works("Dickens"))
    End Sub

    <Fact>
    Public Sub GetBookCountCountsAnAuthorsBooks()
        Assert.Equal(2, Examples.GetBookCount("Dickens"))
        Assert.Equal(0, Examples.GetBookCount("O'Brien"))
    End Sub

    <Fact>
    Public Sub GetSalesCountCountsWholeDays()
        Assert.Equal(2, Examples.GetSalesCount("2", #3/1/2024 11:00:00 PM#, #3/5/2024#))
        Assert.Equal(2, Examples.GetSalesCount("2", #3/5/2024#, Nothing))
        Assert.Equal(2, Examples.GetSalesCount("2", Nothing, #3/5/2024#))
        Assert.Equal(3, Examples.GetSalesCount("2", Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub ResetInventoryAddsUnits()
        Assert.Equal(1, Examples.ResetInventory("2", 4))
        Assert.Equal(1, Examples.ResetInventory("1", -1))
        Assert.Equal(0, Examples.ResetInventory("9", 5))
        Assert.Equal(7, CInt(SqlLib.ExecuteScalar("SELECT InventoryCount FROM Inventory WHERE ISBN = @ISBN", Isbn("2"), Examples.ConnStr)))
        Assert.Equal(0, CInt(SqlLib.ExecuteScalar("SELECT InventoryCount FROM Inventory WHERE ISBN = @ISBN", Isbn("1"), Examples.ConnStr)))
    End Sub

    Private Shared Function Isbn(ByVal Value As String) As SqlParameterList
        Dim Params As New SqlParameterList
        Params.Add("@ISBN", SqlDbType.VarChar, Value)
        Return Params
    End Function

    <Fact>
    Public Sub ExampleProgramPrintsTheBooks()
        Dim DbFile As String = Path.GetTempFileName()
        Dim Console_ As TextWriter = Console.Out
        Using Server As New StandInServer(0, DbFile), Output As New StringWriter
            Console.SetOut(Output)
            Try
                Reflection.Assembly.Load("DBToolbox.Example").EntryPoint.Invoke(Nothing, {New String() {Server.ConnectionString}})
            Finally
                Console.SetOut(Console_)
            End Try
            Assert.Equal("'Emma' by Jane Austen|'Great Expectations' by Charles Dickens|'Pride and Prejudice' by Jane Austen|3 books|",
                         Output.ToString().Replace(Environment.NewLine, "|"))
        End Using
        File.Delete(DbFile)
    End Sub

End Class
