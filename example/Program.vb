' The example program: dotnet run --project example -- "CONNECTION STRING"
' It creates the tables of Examples.sql, adds a few books in one transaction, then reads them back.
Imports System.Data
Imports System.IO
Imports DBToolbox.SqlClient

Module Program

    Sub Main(ByVal Args As String())
        Dim ConnStr As String = Args(0)
        SqlLib.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Examples.sql")), Nothing, ConnStr)

        Using Tran As SqlTransaction = SqlLib.BeginTransaction(ConnStr)
            Dim Params As New SqlParameterList
            For Each Book As String() In {New String() {"0-14-143951-3", "Jane Austen", "Pride and Prejudice"},
                                          New String() {"0-14-143960-2", "Jane Austen", "Emma"},
                                          New String() {"0-14-143956-4", "Charles Dickens", "Great Expectations"}}
                Params.Add("@ISBN", SqlDbType.VarChar, Book(0))
                Params.Add("@Author", SqlDbType.VarChar, Book(1))
                Params.Add("@Title", SqlDbType.VarChar, Book(2))
                Params.Add("@Count", SqlDbType.Int, 5)
                Tran.Execute("INSERT INTO Inventory (ISBN, Author, Title, InventoryCount) VALUES (@ISBN, @Author, @Title, @Count)", Params)
            Next
            Tran.Commit()
        End Using

        Dim Books As SqlRecordset = SqlLib.OpenRecordset("SELECT Title, Author FROM Inventory ORDER BY Title", Nothing, ConnStr)
        For Each Book As DataRow In Books.Rows
            Console.WriteLine("'{0}' by {1}", Book("Title"), Book("Author"))
        Next
        Console.WriteLine("{0} books", SqlLib.ExecuteScalar("SELECT COUNT(*) FROM Inventory", Nothing, ConnStr))
    End Sub

End Module
