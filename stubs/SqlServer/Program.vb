' Stand-in for SQL Server, not the real product: starts the TDS listener on 127.0.0.1 and fills
' the catalogs named by --init from T-SQL files.
'   dotnet run --project stubs/SqlServer -- --port 14330 --init BMDatabase=stubs/SqlServer/BMDatabase.sql

Imports System.IO
Imports System.Threading

Module Program

    Public Function Main(args As String()) As Integer
        Dim server As New TdsServer()
        Dim port As Integer = 0

        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port"
                    port = Integer.Parse(args(i + 1))
                Case "--init"
                    Dim pair As String() = args(i + 1).Split("="c, 2)
                    server.Engine.CreateDatabase(pair(0), File.ReadAllText(pair(1)))
                Case Else
                    Console.WriteLine("Uso: SqlServerStandIn [--port N] [--init CATALOGO=FILE.sql]...")
                    Return 2
            End Select
        Next

        Console.WriteLine("Sostituto di SQL Server in ascolto su 127.0.0.1, porta " & server.Start(port))
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

End Module
