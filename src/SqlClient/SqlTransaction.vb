' Wraps one open SQL Server connection and a single transaction begun on it, so several commands
' run as one unit of work. The constructor opens the connection and attaches the transaction to
' one reusable SqlCommand, and Execute runs each statement through that command until Commit or
' Rollback ends the transaction. Once it has ended, the command reports no transaction, so Execute
' refuses further work. Dispose rolls back anything not committed and releases the command and
' connection, so callers should call Commit before disposing.
Imports System.Data.SqlClient
Imports System.Text

Namespace SqlClient
    Public Class SqlTransaction
        Implements IDisposable

        Private IsDisposed As Boolean = False
        Private Conn As SqlConnection
        Private Cmd As SqlCommand

#Region "IDisposable"
        ''' <summary>
        ''' The rollback runs only for an explicit Dispose. An InvalidOperationException from it is
        ''' ignored, while other errors are wrapped and raised after the Finally block has released
        ''' everything. When Disposing is False nothing is released, but the object is still marked
        ''' disposed at the end, so any later call does nothing.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
            If IsDisposed = False Then
                If Disposing Then
                    Try
                        If Not (Cmd.Transaction Is Nothing) Then Cmd.Transaction.Rollback() ' Make sure the transaction is rolled back
                    Catch ex As InvalidOperationException
                        ' Nothing
                    Catch ex As Exception
                        Throw New Exception(String.Format("Error disposing Transaction object: {0}", ex.Message), ex)
                    Finally
                        ' Even when the rollback fails, everything is released.
                        If Not (Cmd Is Nothing) Then
                            If Not (Cmd.Transaction Is Nothing) Then Cmd.Transaction.Dispose()
                            Cmd.Dispose()
                        End If
                        If Not (Conn Is Nothing) Then
                            If Conn.State <> ConnectionState.Closed Then
                                Conn.Close()
                            End If
                            Conn.Dispose()
                        End If
                        IsDisposed = True
                    End Try
                End If
            End If
            IsDisposed = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code. Put cleanup code in the overridden Dispose(Boolean) method
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Private pConnectionString As String
        ReadOnly Property ConnectionString() As String
            Get
                Return pConnectionString
            End Get
        End Property

        ''' <summary>
        ''' Friend, so instances are built only inside this assembly, as SqlLib.BeginTransaction
        ''' does. The connection must be open before BeginTransaction is called, and the resulting
        ''' transaction is stored on the command so every later Execute is enlisted in it.
        ''' </summary>
        Friend Sub New(ByVal ConnectionString As String)
            Try
                pConnectionString = ConnectionString
                Conn = New SqlConnection(pConnectionString)
                Cmd = New SqlCommand
                Cmd.Connection = Conn
                Conn.Open()
                Cmd.Transaction = Conn.BeginTransaction
            Catch ex As Exception
                ' The caller gets no object to dispose, so the command and connection are released here.
                If Not (Cmd Is Nothing) Then Cmd.Dispose()
                If Not (Conn Is Nothing) Then Conn.Dispose()
                Throw New Exception(String.Format("Error creating SqlTransaction: {0}", ex.Message), ex)
            End Try
        End Sub

        Public Sub Commit()
            Try
                ' After Commit or Rollback the command holds no transaction, so a repeat call does
                ' nothing. Any failure of the commit itself, such as a broken connection, is raised.
                If Not (Cmd Is Nothing) AndAlso Not (Cmd.Transaction Is Nothing) Then Cmd.Transaction.Commit()
            Catch ex As Exception
                Throw New Exception(String.Format("Error committing transaction: {0}", ex.Message), ex)
            End Try
        End Sub

        ''' <summary>
        ''' All calls share one command, so each call replaces the text, type, timeout and
        ''' parameters left by the previous one.
        ''' </summary>
        Public Function Execute(ByVal Command As String, ByVal Params As SqlParameterList, Optional ByVal CommandType As CommandType = CommandType.Text, Optional ByVal TimeOut As Integer = 300) As Integer
            If Cmd Is Nothing Then Throw New InvalidOperationException("The internal SqlCommand object is Nothing.")
            If Cmd.Transaction Is Nothing Then Throw New InvalidOperationException("The internal SqlTransaction object is Nothing. Has the transaction been committed or rolled back?")
            If Conn Is Nothing Then Throw New InvalidOperationException("The internal SqlConnection object is Nothing.")

            Cmd.Parameters.Clear()
            Dim RowsAffected As Integer = 0
            Try
                Cmd.CommandText = Command
                Cmd.CommandType = CommandType
                Cmd.CommandTimeout = TimeOut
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
                ' No rollback happens here; after a failed command the caller still chooses
                ' between Rollback, Commit or disposing the object.
                Throw New SqlDbException(Error_Message.ToString, ex, Command, Params)
            Finally
                ' Detaching the parameters lets the caller's SqlParameter objects be added to
                ' another command later, since ADO.NET lets a parameter belong to only one
                ' collection at a time.
                Cmd.Parameters.Clear()
            End Try

            Return RowsAffected
        End Function

        ''' <summary>
        ''' Undoes every command run through Execute since the constructor. An
        ''' InvalidOperationException from the rollback is ignored, and other errors are wrapped.
        ''' </summary>
        Public Sub Rollback()
            Try
                If Not (Cmd Is Nothing) AndAlso Not (Cmd.Transaction Is Nothing) Then Cmd.Transaction.Rollback()
            Catch ex As InvalidOperationException
                ' Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("Error rolling back transaction: {0}", ex.Message), ex)
            End Try
        End Sub

    End Class
End Namespace
