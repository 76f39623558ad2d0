Imports System.Data.SqlClient
Imports System.Text

Namespace SqlClient

    ''' <summary>
    ''' Static helpers. Each call opens its own connection and closes it before returning, so calls
    ''' never share a transaction; use BeginTransaction for that.
    ''' </summary>
    Public NotInheritable Class SqlLib

        ''' <summary>
        ''' Begin a transaction: the connection must be closed
        ''' </summary>
        ''' <param name="ConnectionString">a valid connection string</param>
        Public Shared Function BeginTransaction(ByVal ConnectionString As String) As SqlTransaction
            ' The returned object already holds an open connection with a transaction begun. The
            ' caller must Commit or Rollback and then Dispose it to release the connection.
            Return New SqlTransaction(ConnectionString)
        End Function

        ''' <summary>
        ''' Execute a SQL command that only uses input parameters. No output values are expected
        ''' </summary>
        ''' <param name="Command">a string containing a SQL Command</param>
        ''' <param name="Params">a list of parameters (can be Nothing)</param>
        ''' <param name="ConnectionString">a valid connection string</param>
        ''' <param name="CommandType">the type of command (i.e. Text, StoredProcedure)</param>
        ''' <param name="TimeOut">the command's timeout in seconds</param>
        ''' <returns>the number of rows affected</returns>
        Public Shared Function Execute(ByVal Command As String, ByVal Params As SqlParameterList, ByVal ConnectionString As String, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal TimeOut As Integer = 300) As Integer
            Dim Conn As SqlConnection = Nothing
            Dim Cmd As SqlCommand = Nothing
            Dim RowsAffected As Integer = 0

            Try
                Conn = New SqlConnection(ConnectionString)
                Cmd = New SqlCommand
                Cmd.Connection = Conn
                Conn.Open()

                Cmd.CommandText = Command
                Cmd.CommandType = CommandType
                Cmd.CommandTimeout = TimeOut
                ' The list's own SqlParameter objects are attached, not copies. A SqlParameter can
                ' belong to only one SqlParameterCollection at a time, which is why the collection
                ' is cleared in Finally.
                If Not (Params Is Nothing) Then Cmd.Parameters.AddRange(Params.ToArray)
                RowsAffected = Cmd.ExecuteNonQuery
            Catch ex As Exception
                Dim Error_Message As New StringBuilder
                Error_Message.AppendFormat("Error executing command: {0}" & vbCrLf, Command)
                If Not (Params Is Nothing) Then
                    For Each p As SqlParameter In Params
                        Error_Message.AppendFormat("{0} = {1}" & vbCrLf, p.ParameterName, p.Value)
                    Next
                End If
                ' The message lists the command text and every parameter name and value. The
                ' original exception is kept as the inner exception.
                Throw New SqlDbException(Error_Message.ToString, ex, Command, Params)
            Finally
                If Not (Conn Is Nothing) Then
                    If Conn.State <> ConnectionState.Closed Then
                        Conn.Close()
                    End If
                    Conn.Dispose()
                End If
                If Not (Cmd Is Nothing) Then
                    ' Clearing detaches the caller's parameters from this command so the same
                    ' SqlParameterList can be passed to another command afterwards.
                    Cmd.Parameters.Clear()
                    Cmd.Dispose()
                End If
            End Try

            Return RowsAffected
        End Function

        ''' <summary>
        ''' Run a SELECT Command to retrieve a scalar value
        ''' </summary>
        ''' <param name="SelectCommand">a string containing a SQL Command</param>
        ''' <param name="Params">a list of input parameters (can be Nothing)</param>
        ''' <param name="ConnectionString">a valid connection string</param>
        ''' <returns>the value returned by the SELECT statement</returns>
        ''' <remarks>If the query returns more than 1 row, only the first row is returned</remarks>
        Public Shared Function ExecuteScalar(ByVal SelectCommand As String, ByVal Params As SqlParameterList, ByVal ConnectionString As String) As Object
            Dim Conn As SqlConnection = Nothing
            Dim Cmd As SqlCommand = Nothing
            Dim Result As Object = Nothing

            Try
                Conn = New SqlConnection(ConnectionString)
                Cmd = New SqlCommand
                Cmd.Connection = Conn
                Conn.Open()

                Cmd.CommandText = SelectCommand
                Cmd.CommandType = CommandType.Text
                ' The timeout is fixed at 300 seconds here and cannot be overridden, unlike
                ' Execute.
                Cmd.CommandTimeout = 300
                If Not (Params Is Nothing) Then Cmd.Parameters.AddRange(Params.ToArray)
                ' Returns the first column of the first row. Returns Nothing when no rows come
                ' back, and DBNull.Value when that column is NULL.
                Result = Cmd.ExecuteScalar
            Catch ex As Exception
                Dim Error_Message As New StringBuilder
                Error_Message.AppendFormat("Error executing scalar: {0}" & vbCrLf, SelectCommand)
                If Not (Params Is Nothing) Then
                    For Each p As SqlParameter In Params
                        Error_Message.AppendFormat("{0} = {1}" & vbCrLf, p.ParameterName, p.Value)
                    Next
                End If
                Throw New SqlDbException(Error_Message.ToString, ex, SelectCommand, Params)
            Finally
                If Not (Conn Is Nothing) Then
                    If Conn.State <> ConnectionState.Closed Then
                        Conn.Close()
                    End If
                    Conn.Dispose()
                End If
                If Not (Cmd Is Nothing) Then
                    Cmd.Parameters.Clear()
                    Cmd.Dispose()
                End If
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Get the last assigned Identity Value for a given Table
        ''' </summary>
        ''' <param name="TableName">the table's name</param>
        ''' <param name="ConnectionString">a valid connection string</param>
        ''' <returns>the last assigned value</returns>
        Public Shared Function GetTableIdentity(ByVal TableName As String, ByVal ConnectionString As String) As Object
            Dim Command As New StringBuilder
            Dim Params As New SqlParameterList

            ' IDENT_CURRENT returns the last identity generated for the table by any session and
            ' any scope, so inserts made by other connections are included. It gives NULL
            ' (DBNull.Value here) when the table does not exist or is not visible.
            Command.Append("SELECT IDENT_CURRENT(@TableName)")
            Params.Add("@TableName", SqlDbType.VarChar, TableName)
            Return ExecuteScalar(Command.ToString, Params, ConnectionString)
        End Function

        ''' <summary>
        ''' Run a SELECT statement to retrieve multiple results
        ''' </summary>
        ''' <param name="SelectCommand">a string containing a SQL Command</param>
        ''' <param name="Params">a list of input parameters (can be Nothing)</param>
        ''' <param name="ConnectionString">a valid connection string</param>
        ''' <returns>a SqlRecordset object</returns>
        Public Shared Function OpenRecordset(ByVal SelectCommand As String, ByVal Params As SqlParameterList, ByVal ConnectionString As String) As SqlRecordset
            Dim Conn As SqlConnection = Nothing
            Dim Cmd As SqlCommand = Nothing
            Dim DataAdapter As SqlDataAdapter = Nothing
            Dim DS As DataSet = Nothing
            Dim Recordset As SqlRecordset = Nothing

            Try
                Conn = New SqlConnection(ConnectionString)
                ' The connection is not opened here: SqlDataAdapter.Fill opens a closed connection
                ' itself and closes it again when done.
                Cmd = New SqlCommand(SelectCommand, Conn)
                Cmd.CommandTimeout = 300
                If Not (Params Is Nothing) Then Cmd.Parameters.AddRange(Params.ToArray)
                DataAdapter = New SqlDataAdapter(Cmd)
                DS = New DataSet
                DataAdapter.Fill(DS)
                Recordset = New SqlRecordset
                ' Only the first result set is kept. If the command returns no result set,
                ' Tables(0) throws and the error is rethrown below as SqlDbException.
                Recordset.Table = DS.Tables(0)
                ' The Table and SelectParameters setters store copies, so disposing the DataSet
                ' and clearing the command's parameters in Finally leaves the recordset intact.
                Recordset.SelectParameters = Params
                Recordset.SelectCommand = SelectCommand
            Catch ex As Exception
                Dim Error_Message As New StringBuilder
                Error_Message.AppendFormat("Error opening recordset: {0}" & vbCrLf, SelectCommand)
                If Not (Params Is Nothing) Then
                    For Each p As SqlParameter In Params
                        Error_Message.AppendFormat("{0} = {1}" & vbCrLf, p.ParameterName, p.Value)
                    Next
                End If
                Throw New SqlDbException(Error_Message.ToString, ex, SelectCommand, Params)
            Finally
                ' Safe to dispose even on success, because the recordset holds its own copy of the
                ' table.
                If Not (DS Is Nothing) Then DS.Dispose()
                If Not (DataAdapter Is Nothing) Then DataAdapter.Dispose()
                If Not (Conn Is Nothing) Then
                    If Conn.State <> ConnectionState.Closed Then
                        Conn.Close()
                    End If
                    Conn.Dispose()
                End If
                If Not (Cmd Is Nothing) Then
                    Cmd.Parameters.Clear()
                    Cmd.Dispose()
                End If
            End Try

            Return Recordset
        End Function

    End Class

End Namespace
