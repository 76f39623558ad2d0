Imports System.Data.SqlClient
Imports System.IO
Imports DBToolbox.SqlClient
Imports SqlServerStandIn
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in on a free port over a fresh database file holding the schema of
''' src/Examples.sql, and stops it at the end.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Private ReadOnly DbFile As String = Path.GetTempFileName()
    Private ReadOnly Server As New StandInServer(0, DbFile)

    Public Sub New()
        SqlLib.Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Examples.sql")), Nothing, ConnectionString)
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return Server.ConnectionString
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        Server.Dispose()
        File.Delete(DbFile)
    End Sub

End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
