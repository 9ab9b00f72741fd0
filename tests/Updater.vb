Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SqlServerStandIn

''' <summary>
''' Runs the built DatabaseUpdater.exe under Mono as a user would, from a temp folder of its own
''' holding a copy of the exe, against the SQL Server stand-in hosted in this process.
''' </summary>
Public Class Updater

    Public Shared ReadOnly Server As New TdsServer()
    Public Shared ReadOnly Port As Integer = Server.Start(0)
    Private Shared catalogs As Integer

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("updater").FullName
    Public Property Output As String = ""

    Public Sub New()
        File.Copy(Path.Combine(AppContext.BaseDirectory, "DatabaseUpdater.exe"), Path.Combine(Folder, "DatabaseUpdater.exe"))
    End Sub

    ''' <summary>Runs the exe with these arguments and returns its exit code.</summary>
    Public Function Run(ParamArray args As String()) As Integer
        Return RunIn(Folder, args)
    End Function

    Public Function RunIn(workingDirectory As String, ParamArray args As String()) As Integer
        Dim start As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .WorkingDirectory = workingDirectory}
        start.ArgumentList.Add(Path.Combine(Folder, "DatabaseUpdater.exe"))
        For Each arg As String In args
            start.ArgumentList.Add(arg)
        Next
        start.Environment("MONO_IOMAP") = "all"

        Using p As Process = Process.Start(start)
            Output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>DatabaseUpdater.log beside the exe copy.</summary>
    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(Folder, "DatabaseUpdater.log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        End Get
    End Property

    Public Sub Write(relativePath As String, text As String)
        Dim file As String = Path.Combine(Folder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    ''' <summary>A new catalog in the stand-in, named after the type, seeded from its seed file.</summary>
    Public Shared Function NewDatabase(type As String, Optional changeSeed As Func(Of String, String) = Nothing) As String
        Dim name As String = type & "Database_" & Interlocked.Increment(catalogs)
        Dim seed As String = IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, type & "Database.sql"))
        Server.Engine.CreateDatabase(name, If(changeSeed Is Nothing, seed, changeSeed(seed)))
        Return name
    End Function

    Public Shared Function ConnectionString(catalog As String, Optional atPort As Integer = 0) As String
        Return "Data Source=127.0.0.1," & If(atPort = 0, Port, atPort) & ";Initial Catalog=" & catalog & ";User ID=sa;Password=x;Connect Timeout=3"
    End Function

    ''' <summary>A port where nothing listens.</summary>
    Public Shared Function DeadPort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim free As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return free
    End Function

    ''' <summary>Rows of a query run by the stand-in on a catalog.</summary>
    Public Shared Function Rows(catalog As String, sql As String) As List(Of Object())
        Return Server.Engine.Execute(New Session With {.DatabaseName = catalog}, sql, Nothing).Last().Rows
    End Function

    Public Shared Function Indexes(catalog As String) As List(Of Index)
        Return Server.Engine.Databases(catalog).Tables.Values.SelectMany(Function(t) t.Indexes).ToList()
    End Function

End Class
