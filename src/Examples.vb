Imports System.Text

''' <summary>
''' Every function here opens its own query through the SqlLib helpers using this shared connection
''' string.
''' </summary>
Friend Module Examples

    ' make sure you change this value
    Friend ConnStr As String = "Insert connection string here"

    ''' <summary>
    ''' Returns one entry per distinct author and title pair, in author order and then title order,
    ''' formatted as 'Title' by Author.
    ''' </summary>
    Public Function BooksInInventory() As List(Of String)

        ' create an empty string builder object
        Dim sb As New StringBuilder
        ' create a recordset to hold the SQL results
        Dim rs As SqlClient.SqlRecordset = Nothing
        ' the function will return a List(Of String)
        Dim lst As New List(Of String)

        ' put the query text in the StringBuilder
        sb.Append("SELECT DISTINCT Author, Title FROM Inventory ORDER BY Author, Title")

        ' create a recordset based on the SQL string
        rs = SqlClient.SqlLib.OpenRecordset(sb.ToString, Nothing, ConnStr)

        ' loop thru the recordset
        For Each r As DataRow In rs.Rows
            ' add each book found in the inventory to the list as
            ' a single string
            lst.Add(String.Format("'{0}' by {1}", r("Title"), r("Author")))
        Next

        ' return the list to the calling procedure
        BooksInInventory = lst

    End Function

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException if two rows give the same trimmed title. A price
    ''' that is not numeric, including NULL, becomes Decimal.MinValue rather than zero.
    ''' </summary>
    Public Function BooksAndPricesByAuthor(ByVal AuthorName As String) _
        As Dictionary(Of String, Decimal)

        ' create an empty string builder object
        Dim sb As New StringBuilder
        ' create the parameter list for the query
        Dim pl As New SqlClient.SqlParameterList
        ' create a recordset to hold the SQL results
        Dim rs As SqlClient.SqlRecordset = Nothing
        ' the function will return a Dictionary(Of String, Decimal)
        Dim Books As New Dictionary(Of String, Decimal)

        ' put the query text in the StringBuilder
        sb.Append("SELECT Title, Price FROM Inventory WHERE Author = @Author ORDER BY Title")
        pl.Add("@Author", SqlDbType.VarChar, AuthorName)

        ' create a recordset based on the SQL string
        rs = SqlClient.SqlLib.OpenRecordset(sb.ToString, pl, ConnStr)

        ' loop thru the recordset
        For Each r As DataRow In rs.Rows
            ' add each title found in the inventory and its price
            ' to a dictionary
            Books.Add(DbLib.ToStr(r("Title")), DbLib.ToDecimal(r("Price")))
        Next

        ' return the dictionary to the calling procedure
        BooksAndPricesByAuthor = Books

    End Function

    Public Function AllAuthorsWorks() As Dictionary(Of String, List(Of String))

        ' the function will return a Dictionary(Of String, List(Of String))
        Dim [lib] As New Dictionary(Of String, List(Of String))

        ' create a SqlParameterList, and add 1 parameter (Author)
        ' that will receive a different value each time it's executed
        Dim ParmAuthor As New SqlClient.SqlParameterList()
        Dim rsAuthors As SqlClient.SqlRecordset = Nothing
        Dim rsTitles As SqlClient.SqlRecordset = Nothing
        ' One parameter list is shared by every titles query. The empty value is only a
        ' placeholder, and it is replaced with each author before that author's query runs.
        ParmAuthor.Add("@Author", SqlDbType.VarChar, "")

        ' get a list of unique authors from the inventory
        ' first recordset has a SQL definition with no
        ' parameters passed to it
        rsAuthors = SqlClient.SqlLib.OpenRecordset( _
            "SELECT DISTINCT Author FROM Inventory ORDER BY Author", Nothing, ConnStr)

        ' loop through the RowCollection
        ' obtained from the 1st recordset
        For Each ra As DataRow In rsAuthors.Rows

            ' have the value of the Author variable
            ' assigned the value in column 1
            Dim Author As String = DbLib.ToStr(ra(0))
            ' DISTINCT keeps duplicate raw names out, but ToStr trims and turns NULL into "", so
            ' two names that match after trimming would make Add throw.
            [lib].Add(Author, New List(Of String))
            ' assign Author to the required parameter that is
            ' passed to the 2nd recordset
            ParmAuthor("@Author").Value = Author

            ' the actual recordset
            rsTitles = SqlClient.SqlLib.OpenRecordset( _
                "SELECT Title FROM Inventory WHERE Author = @Author ORDER BY Title", ParmAuthor, ConnStr)

            ' loop through the RowCollection
            ' obtained from 2nd recordset
            For Each rt As DataRow In rsTitles.Rows

                ' add each title to the list of titles for the current author
                [lib](Author).Add(DbLib.ToStr(rt(0)))

            Next

        Next

        AllAuthorsWorks = [lib]

    End Function

    Public Function GetBookCount(ByVal AuthorName As String) As Integer

        Dim p As New SqlClient.SqlParameterList
        p.Add("@Author", SqlDbType.VarChar, AuthorName)
        ' Author is bound as a parameter, so quotes in the name need no escaping.
        GetBookCount = CInt(SqlClient.SqlLib.ExecuteScalar("SELECT COUNT(*) FROM Inventory WHERE Author = @Author", p, ConnStr))

    End Function

    Public Function GetSalesCount( _
        ByVal ISBN As String, _
        ByVal StartDate As DateTime?, _
        ByVal EndDate As DateTime?) _
    As Integer

        ' insert a book's ISBN number, a start date, and an end date
        ' and how many copies of that book were sold between those two dates

        ' start with an empty SQL command
        Dim sql As New Text.StringBuilder
        ' define the base parameters
        Dim pl As New SqlClient.SqlParameterList
        Dim iRet As Integer = 0

        ' this is the base query
        sql.Append("SELECT COUNT(*) FROM Sales ")
        ' The trailing space matters because the optional date clause is appended straight after
        ' this text.
        sql.Append("WHERE ISBN = @ISBN ")
        pl.Add("@ISBN", SqlDbType.VarChar, ISBN)

        ' now check if dates were passed to the function
        ' add the appropriate code and parameters
        If StartDate.HasValue Then
            If EndDate.HasValue Then
                ' BETWEEN includes both ends, and the start and end times are set to midnight and
                ' 23:59:59, so both whole days are counted. Any time of day in the arguments is
                ' dropped and only the date part is used.
                sql.Append("AND SaleDate BETWEEN @StartDate AND @EndDate")
                pl.Add("@StartDate", SqlDbType.DateTime, _
                    StartDate.Value.ToString("yyyy-MM-dd 00:00:00"))
                pl.Add("@EndDate", SqlDbType.DateTime, _
                    EndDate.Value.ToString("yyyy-MM-dd 23:59:59"))
            Else
                ' EndDate.HasValue = False
                sql.Append("AND SaleDate >= @StartDate")
                pl.Add("@StartDate", SqlDbType.DateTime, _
                    StartDate.Value.ToString("yyyy-MM-dd 00:00:00"))
            End If
        Else
            'StartDate.HasValue = False
            If EndDate.HasValue Then
                sql.Append("AND SaleDate <= @EndDate")
                pl.Add("@EndDate", SqlDbType.DateTime, _
                    EndDate.Value.ToString("yyyy-MM-dd 23:59:59"))
            Else
                ' With neither date given, no clause is added and every sale of the ISBN is
                ' counted.
                ' do nothing but avoid a run-time exception
            End If
        End If

        iRet = CInt(SqlClient.SqlLib.ExecuteScalar(sql.ToString(), pl, ConnStr))
        Return iRet

    End Function

    ''' <summary>
    ''' Units is added to the current count rather than replacing it, so a negative value lowers the
    ''' stock. An ISBN with no matching row changes nothing.
    ''' </summary>
    Public Function ResetInventory(ByVal ISBN As String, ByVal Units As Integer) As Integer

        ' create an empty query string and a parameter list
        Dim sql As New Text.StringBuilder
        Dim pl As New SqlClient.SqlParameterList

        ' start with building the SQL statement
        sql.Append("UPDATE Inventory SET InventoryCount = InventoryCount + @Units ")
        sql.Append("WHERE ISBN = @ISBN")

        ' create parameters and pull in values from function arguments
        pl.Add("@ISBN", SqlDbType.VarChar, ISBN)
        pl.Add("@Units", SqlDbType.Int, Units)

        ' execute the query (don't need to create a connection object)
        ResetInventory = SqlClient.SqlLib.Execute( _
            sql.ToString, pl, ConnStr, CommandType.Text, 300)

    End Function

End Module
