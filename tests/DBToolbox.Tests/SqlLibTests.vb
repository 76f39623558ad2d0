Imports System.Data
Imports System.Data.SqlClient
Imports DBToolbox.SqlClient
Imports Xunit

<Collection("StandIn")>
Public Class SqlLibTests

    Private ReadOnly Cs As String

    Public Sub New(ByVal Fixture As StandInFixture)
        Cs = Fixture.ConnectionString
    End Sub

    Private Function Person(ByVal Name As String, ByVal Age As Object) As SqlParameterList
        Dim Params As New SqlParameterList
        Params.Add("@Name", SqlDbType.NVarChar, Name)
        Params.Add("@Age", SqlDbType.Int, Age)
        Return Params
    End Function

    <Fact>
    Public Sub ExecuteGivesRowsAffectedAndFreesTheList()
        SqlLib.Execute("CREATE TABLE People7 (Name NVARCHAR(50), Age INT)", Nothing, Cs)
        Dim Params As SqlParameterList = Person("Ann", 30)
        Assert.Equal(1, SqlLib.Execute("INSERT INTO People7 (Name, Age) VALUES (@Name, @Age)", Params, Cs))
        ' the same list goes to a second command
        Params.Add("@Age", SqlDbType.Int, Nothing)
        Assert.Equal(1, SqlLib.Execute("INSERT INTO People7 (Name, Age) VALUES (@Name, @Age)", Params, Cs))
        Assert.Equal(1, CInt(SqlLib.ExecuteScalar("SELECT COUNT(*) FROM People7 WHERE Age IS NULL", Nothing, Cs)))
        Assert.Equal(2, SqlLib.Execute("UPDATE People7 SET Age = 1", Nothing, Cs))
    End Sub

    <Fact>
    Public Sub ExecuteScalarGivesTheFirstValueNothingOrDBNull()
        SqlLib.Execute("CREATE TABLE People8 (Name NVARCHAR(50), Age INT)", Nothing, Cs)
        SqlLib.Execute("INSERT INTO People8 (Name, Age) VALUES (@Name, @Age)", Person("Ann", Nothing), Cs)
        Assert.Equal(1, CInt(SqlLib.ExecuteScalar("SELECT COUNT(*) FROM People8", Nothing, Cs)))
        Assert.Equal(Of Object)("Ann", SqlLib.ExecuteScalar("SELECT Name FROM People8 WHERE Age IS NULL", Nothing, Cs))
        Assert.Null(SqlLib.ExecuteScalar("SELECT Name FROM People8 WHERE Name = @Name", Person("Bob", 1), Cs))
        Assert.Equal(Of Object)(DBNull.Value, SqlLib.ExecuteScalar("SELECT Age FROM People8", Nothing, Cs))
    End Sub

    <Fact>
    Public Sub OpenRecordsetKeepsTheTableCommandAndCopiesOfTheParameters()
        SqlLib.Execute("CREATE TABLE People9 (Name NVARCHAR(50), Age INT)", Nothing, Cs)
        For Each Name As String In {"Cy", "Ann", "Bob"}
            SqlLib.Execute("INSERT INTO People9 (Name, Age) VALUES (@Name, @Age)", Person(Name, Name.Length * 10), Cs)
        Next
        Dim Params As SqlParameterList = Person("Cy", 0)
        Dim Sql As String = "SELECT Name, Age FROM People9 WHERE Name <> @Name AND Age > @Age ORDER BY Name"
        Dim Rs As SqlRecordset = SqlLib.OpenRecordset(Sql, Params, Cs)
        Params("@Name").Value = "Ann"
        Assert.Equal(2, Rs.Rows.Count)
        Assert.Equal("Age", Rs.Columns(1).ColumnName)
        Assert.Equal(Of Object)("Bob", Rs(1)("Name"))
        Assert.Equal(Of Object)(30, Rs.Table.Rows(0)("Age"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Rs(2))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Rs(-1))
        Assert.Equal(Sql, Rs.SelectCommand)
        Assert.Equal(Of Object)("Cy", Rs.SelectParameters("@Name").Value)
    End Sub

    <Fact>
    Public Sub GetTableIdentityGivesTheLastNumber()
        SqlLib.Execute("CREATE TABLE People10 (Id INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50))", Nothing, Cs)
        For Each Name As String In {"Ann", "Bob", "Cy"}
            SqlLib.Execute("INSERT INTO People10 (Name) VALUES (@Name)", Person(Name, 0), Cs)
        Next
        Assert.Equal(3, CInt(SqlLib.GetTableIdentity("People10", Cs)))
        Assert.Equal(Of Object)(DBNull.Value, SqlLib.GetTableIdentity("NoSuchTable", Cs))
    End Sub

    <Fact>
    Public Sub CommitKeepsTheRowsAndLaterCallsDoNothingOrAreRefused()
        SqlLib.Execute("CREATE TABLE People11 (Name NVARCHAR(50), Age INT)", Nothing, Cs)
        Using Tran As SqlClient.SqlTransaction = SqlLib.BeginTransaction(Cs)
            Assert.Equal(1, Tran.Execute("INSERT INTO People11 (Name, Age) VALUES (@Name, @Age)", Person("Ann", 1)))
            Assert.Equal(1, Tran.Execute("INSERT INTO People11 (Name, Age) VALUES (@Name, @Age)", Person("Bob", 2)))
            Tran.Commit()
            Tran.Commit()
            Tran.Rollback()
            Assert.Throws(Of InvalidOperationException)(Function() Tran.Execute("DELETE FROM People11", Nothing))
        End Using
        Assert.Equal(2, CInt(SqlLib.ExecuteScalar("SELECT COUNT(*) FROM People11", Nothing, Cs)))
    End Sub

    <Fact>
    Public Sub RollbackAndDisposeWithoutCommitDropTheRows()
        SqlLib.Execute("CREATE TABLE People12 (Name NVARCHAR(50), Age INT)", Nothing, Cs)
        Using Tran As SqlClient.SqlTransaction = SqlLib.BeginTransaction(Cs)
            Tran.Execute("INSERT INTO People12 (Name, Age) VALUES (@Name, @Age)", Person("Ann", 1))
            Tran.Rollback()
            Tran.Commit()
        End Using
        Using Tran As SqlClient.SqlTransaction = SqlLib.BeginTransaction(Cs)
            Tran.Execute("INSERT INTO People12 (Name, Age) VALUES (@Name, @Age)", Person("Bob", 2))
        End Using
        Assert.Equal(0, CInt(SqlLib.ExecuteScalar("SELECT COUNT(*) FROM People12", Nothing, Cs)))
    End Sub

    <Fact>
    Public Sub FailuresRaiseSqlDbExceptionWithTheCommandAndParameters()
        Dim Sql As String = "INSERT INTO NoSuchTable (Name, Age) VALUES (@Name, @Age)"
        Dim Ex As SqlDbException = Assert.Throws(Of SqlDbException)(Function() SqlLib.Execute(Sql, Person("<b>Ann</b>", 5), Cs))
        Assert.Contains(Sql, Ex.Message)
        Assert.Contains("@Name = <b>Ann</b>", Ex.Message)
        Assert.Contains("@Age = 5", Ex.Message)
        Assert.Contains("no such table", Assert.IsType(Of SqlException)(Ex.InnerException).Message)
        Assert.Equal(Sql, Ex.CommandString)
        Assert.Equal(Of Object)(5, Ex.Parameters("@Age").Value)
        Assert.Contains(Ex.Message, Ex.ToString())
        Assert.Contains("@Name = &lt;b&gt;Ann&lt;/b&gt;", Ex.ToHtmlString())
        Assert.DoesNotContain("<b>", Ex.ToHtmlString())

        ' without parameters the command still comes back in a SqlDbException
        Ex = Assert.Throws(Of SqlDbException)(Function() SqlLib.OpenRecordset("SELECT * FROM NoSuchTable", Nothing, Cs))
        Assert.Empty(Ex.Parameters)
        Assert.IsType(Of SqlException)(Ex.InnerException)
        Assert.Throws(Of SqlDbException)(Function() SqlLib.ExecuteScalar("SELECT * FROM NoSuchTable", Nothing, Cs))
        Using Tran As SqlClient.SqlTransaction = SqlLib.BeginTransaction(Cs)
            Assert.Equal(Sql, Assert.Throws(Of SqlDbException)(Function() Tran.Execute(Sql, Nothing)).CommandString)
        End Using
    End Sub

End Class
