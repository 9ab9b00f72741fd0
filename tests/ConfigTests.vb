' Runs the updater through Updater with command-line arguments, then checks its exit code, its log
' text and, where needed, the rows it wrote, to pin down the order in which a connection string is
' sought. Each test creates catalogs with Updater.NewDatabase, writes config files into the
' Updater's folder with u.Write, and points entries at those catalogs with
' Updater.ConnectionString. Entries built with Updater.DeadPort stand where the expected rule must
' skip them, so an exit code of 0 shows that the right candidate was taken. Several cases reuse
' one Updater and rewrite the same file between runs.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>How the connection string is found: config files, configSource, default files, server arguments.</summary>
Public Class ConfigTests

    ''' <summary>
    ''' Every config body gets the same XML declaration and root element, so a case writes only the
    ''' sections it varies.
    ''' </summary>
    Private Shared Function Config(body As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<configuration>" & body & "</configuration>"
    End Function

    ''' <summary>
    ''' The value goes into the attribute without XML escaping, so connection strings used here must
    ''' not contain quotes or ampersands.
    ''' </summary>
    Private Shared Function Entry(name As String, value As String) As String
        Return "<add name=""" & name & """ connectionString=""" & value & """ providerName=""System.Data.SqlClient"" />"
    End Function

    <Fact>
    Public Sub ConfigFile_BestCandidateOfTheFirstSectionThatHasOneWins()
        Dim catalog As String = Updater.NewDatabase("BM")
        Dim good As String = Updater.ConnectionString(catalog)
        Dim dead As String = Updater.ConnectionString("BMDatabase", Updater.DeadPort())
        Dim u As New Updater()
        ' Each call overwrites app.config and reruns with it as --config, so the cases below run
        ' in order against the same file.
        Dim run As Func(Of String, Integer) =
            Function(body As String)
                u.Write("app.config", Config(body))
                Return u.Run("--database=BM", "--config=" & Path.Combine(u.Folder, "app.config"))
            End Function

        ' LocalSqlServer is never chosen, the type's keyword wins, and a later section is not read.
        Assert.Equal(0, run("<connectionStrings>" & Entry("LocalSqlServer", dead) & Entry("Principale", good) &
                            Entry("Magazzino", Updater.ConnectionString("Magazzino", Updater.DeadPort())) & "</connectionStrings>" &
                            "<appSettings><add key=""FidoGestAzienda_BMDatabase_Connection"" value=""" & dead & """ /></appSettings>"))
        Assert.Contains("trovata nella sezione <connectionStrings>", u.Output)

        ' appSettings when connectionStrings yields nothing, only for values that look like SQL.
        Assert.Equal(0, run("<connectionStrings>" & Entry("LocalSqlServer", dead) & "</connectionStrings><appSettings>" &
                            "<add key=""FidoGestAzienda_BMDatabase"" value=""FidoGestAzienda BMDatabase"" />" &
                            "<add key=""Connessione"" value=""" & good & """ /></appSettings>"))
        Assert.Contains("trovata nella sezione <appSettings>", u.Output)

        ' applicationSettings last.
        Assert.Equal(0, run("<appSettings><add key=""Tema"" value=""Scuro"" /></appSettings><applicationSettings><FidoGest.My.MySettings>" &
                            "<setting name=""Connessione"" serializeAs=""String""><value>" & good & "</value></setting>" &
                            "</FidoGest.My.MySettings></applicationSettings>"))
        Assert.Contains("trovata nella sezione <applicationSettings>", u.Output)

        ' Without a candidate and without server arguments, the run ends with exit code 1.
        Assert.Equal(1, run("<appSettings><add key=""Tema"" value=""Scuro"" /></appSettings>"))
        Assert.Contains("Connection string non trovata nel file config", u.Output)
        ' A config without a candidate is only logged: the server arguments come next.
        Assert.Equal(0, u.Run("--database=BM", "--config=" & Path.Combine(u.Folder, "app.config"), "--server=127.0.0.1," & Updater.Port,
                              "--catalog=" & catalog, "--auth=sql", "--user=sa", "--password=x"))

        ' A missing file is logged and the server arguments are used.
        Assert.Equal(0, u.Run("--database=BM", "--config=" & Path.Combine(u.Folder, "manca.config"), "--server=127.0.0.1," & Updater.Port,
                              "--catalog=" & catalog, "--auth=sql", "--user=sa", "--password=x"))
        Assert.Contains("File config non trovato: " & Path.Combine(u.Folder, "manca.config"), u.Output)
    End Sub

    <Fact>
    Public Sub ConfigSource_ReadsARelativeFileInsideTheFolder_RefusesAnyOther()
        Dim u As New Updater()
        ' The outside file sits next to the program folder and is named after it. Both the
        ' absolute path and ../ plus its file name therefore reach an existing, valid file, so
        ' only the path rule can make those runs fail.
        Dim outside As String = u.Folder & "_fuori.config"
        Dim run As Func(Of String, Integer) =
            Function(source As String)
                u.Write("main.config", Config("<connectionStrings configSource=""" & source & """ />"))
                Return u.Run("--database=AM", "--config=" & Path.Combine(u.Folder, "main.config"))
            End Function
        Dim connections As String = "<connectionStrings>" & Entry("AM", Updater.ConnectionString(Updater.NewDatabase("AM"))) & "</connectionStrings>"
        u.Write("ConfigDB/connections.config", connections)
        File.WriteAllText(outside, connections)

        ' The configSource value uses a backslash, as Windows configs do, while the file was
        ' written with a forward slash, and the run must still find it.
        Assert.Equal(0, run("ConfigDB\connections.config"))
        Assert.Contains("Rilevato configSource per connectionStrings", u.Output)

        Assert.Equal(1, run(outside))
        Assert.Contains("configSource deve contenere un percorso relativo", u.Output)
        Assert.Equal(1, run("../" & Path.GetFileName(outside)))
        Assert.Contains("esce dalla cartella del programma", u.Output)
        Assert.Equal(1, run("ConfigDB\manca.config"))
        Assert.Contains("Il file connectionStrings esterno non", u.Output)
    End Sub

    <Fact>
    Public Sub DefaultFiles_TypeConfigThenConfigDB_ExplicitConfigTurnsTheFallbackOff()
        Dim u As New Updater()

        ' With no config present the run fails. The path it logs as missing is captured to learn
        ' which default file name is looked for, so the test need not hard-code it.
        Assert.Equal(1, u.Run("--database=BM"))
        Dim looked As String = Regex.Match(u.Output, "File config non trovato: (\S+)").Groups(1).Value
        Assert.Equal(u.Folder, Path.GetDirectoryName(looked))
        u.Write(Path.GetFileName(looked), Config("<connectionStrings>" & Entry("BM", Updater.ConnectionString(Updater.NewDatabase("BM"))) & "</connectionStrings>"))
        Assert.Equal(0, u.Run("--database=BM"))
        Assert.Contains("Lettura connection string da file config: " & looked, u.Output)

        Dim catalog As String = Updater.NewDatabase("AM")
        u.Write("ConfigDB/connections.config", "<connectionStrings>" & Entry("AM", Updater.ConnectionString(catalog)) & "</connectionStrings>")
        Assert.Equal(0, u.Run("--database=AM"))
        Assert.Contains("Tentativo lettura diretta ConfigDB", u.Output)
        ' The rows are counted in the catalog named only in ConfigDB, so they show that the run
        ' reached that database.
        Assert.Equal(3, Updater.Rows(catalog, "SELECT COUNT(*) FROM dbo.DbSchemaUpdates")(0)(0))
        ' A type config whose configSource target is missing is logged, then ConfigDB is read.
        u.Write("FidogestAutofficina.exe.Config", Config("<connectionStrings configSource=""ConfigDB\manca.config"" />"))
        Assert.Equal(0, u.Run("--database=AM"))
        Assert.Contains("Il file connectionStrings esterno non", u.Output)
        Assert.Contains("Tentativo lettura diretta ConfigDB", u.Output)

        ' An explicit --config that does not exist must fail with 1 without trying ConfigDB, even
        ' though the ConfigDB file written above still holds a working AM entry.
        Assert.Equal(1, u.Run("--database=AM", "--config=" & Path.Combine(u.Folder, "manca.config")))
        Assert.DoesNotContain("ConfigDB", u.Output)
    End Sub

    <Fact>
    Public Sub ServerArguments_SqlLoginConnects_MissingOrInvalidOnesExit1()
        Dim catalog As String = Updater.NewDatabase("BM")
        Dim server As String = "--server=127.0.0.1," & Updater.Port
        Dim u As New Updater()

        ' --auth is given in upper case here and in lower case elsewhere, so both spellings must
        ' be accepted. Every row written must carry the --user value passed at login.
        Assert.Equal(0, u.Run("--database=BM", server, "--catalog=" & catalog, "--auth=SQL", "--user=operatore", "--password=segreta"))
        Assert.All(Updater.Rows(catalog, "SELECT NomeUtente FROM dbo.DbSchemaUpdates"), Sub(r) Assert.Equal("operatore", CStr(r(0))))

        ' Each case omits or spoils one server argument, and --database=BM is prepended to every
        ' case before the run.
        For Each run As (Args As String(), Message As String) In {
                (New String() {"--catalog=" & catalog}, "Parametro mancante: --server"),
                (New String() {server, "--auth=sql", "--user=sa", "--password=x"}, "Parametro mancante: --catalog"),
                (New String() {server, "--catalog=" & catalog, "--auth=sql", "--password=x"}, "Parametro mancante: --user"),
                (New String() {server, "--catalog=" & catalog, "--auth=kerberos"}, "Parametro --auth non valido")}
            Assert.Equal(1, u.Run(run.Args.Prepend("--database=BM").ToArray()))
            Assert.Contains(run.Message, u.Output)
        Next
    End Sub

End Class
