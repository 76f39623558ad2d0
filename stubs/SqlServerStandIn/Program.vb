' A stand-in for SQL Server, run as a program: dotnet run --project stubs/SqlServerStandIn -- PORT DBFILE
' It prints the connection string to use and serves on 127.0.0.1 until it is stopped.
Imports System.Threading

Module Program

    Sub Main(ByVal Args As String())
        Using Server As New StandInServer(CInt(Args(0)), Args(1))
            Console.WriteLine(Server.ConnectionString)
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

End Module
