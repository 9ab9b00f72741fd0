' Each test drives the DatabaseUpdater exe through an Updater, which starts it as a separate mono
' process and exposes its console output and the log file beside its exe copy. Tests check the
' exit code first: 0 success, 1 missing parameter, 2 usage, 3 connection error, 4 failed update, 5
' unknown type. They then inspect the catalog directly through Updater.Rows and Updater.Indexes.
' Most tests build their own catalog with NewDatabase, often editing the seed script to provoke
' one case, so they share only the in-process server.
Imports System.IO
Imports SqlServerStandIn
Imports Xunit

''' <summary>One test per job of DatabaseUpdater, run through the built exe against the stand-in.</summary>
Public Class JobTests

    <Fact>
    Public Sub Usage_NoArgumentsOrHelpFlag_PrintsUsageAndExits2()
        Dim u As New Updater()

        ' The four forms run on one Updater instance. Output is replaced by every Run, so each
        ' Contains check sees only that run's console text.
        For Each args As String() In {New String() {}, New String() {"--help"}, New String() {"/?"}, New String() {"-h"}}
            Assert.Equal(2, u.Run(args))
            Assert.Contains("--database=BM|AM", u.Output)
        Next
    End Sub

    <Fact>
    Public Sub DatabaseType_UnknownExits5_MissingOrBlankExits1()
        Dim u As New Updater()

        Assert.Equal(5, u.Run("--database=XX"))
        Assert.Contains("Tipo database non riconosciuto: XX", u.Output)
        Assert.Equal(1, u.Run("--versione=1.0"))
        Assert.Contains("Parametro mancante: --database", u.Output)
        ' A value of only a space counts as missing and exits 1, not as an unknown type with 5.
        Assert.Equal(1, u.Run("--database= "))
    End Sub

    ''' <summary>Jobs 3, 9, 10 and 11: a given connection string, the tracking table, both update lists.</summary>
    <Theory>
    <InlineData("BM")>
    <InlineData("AM")>
    Public Sub ApplyUpdates_CreatesEveryIndexAndRecordsEachStepOnce(type As String)
        ' Each theory case gets a fresh catalog, so the row checks below see only this run's
        ' tracking rows.
        Dim catalog As String = Updater.NewDatabase(type)
        Dim u As New Updater()
        Dim args As String() = {"--database=" & type, "--versione=5.0", "--connectionString=" & Updater.ConnectionString(catalog)}

        ' The half-second margins absorb datetime2(0) rounding. For example, a step ending at x.6
        ' s is stored as x+1 s, which still falls below after, since after is at least x.6 + 0.5.
        Dim before As DateTime = DateTime.Now.AddSeconds(-0.5)
        Assert.Equal(0, u.Run(args))
        Dim after As DateTime = DateTime.Now.AddSeconds(0.5)

        Dim names As List(Of String) = Updater.Indexes(catalog).Select(Function(i) i.Name).ToList()
        ' Each name is expected with the IX_<type>_ prefix, nine per database type.
        For Each name As String In {"TabDocumenti_Dettaglio_Documento", "ARTICOLI_CLIENTE_Articolo", "TabListiniPrezzi_Articolo",
                                    "Dettaglio_Articolo_Documento", "TabDocumenti_Tipo_Data", "ARTICOLI_CLIENTE_Anagrafica_Articolo",
                                    "TabListiniPrezzi_Listino_Articolo", "TabDocumenti_UltimoPrezzoCliente", "Dettaglio_UltimoPrezzoCliente"}
            Assert.Contains("IX_" & type & "_" & name, names)
        Next
        ' When the updater creates the tracking table itself, it also gets this index. The
        ' existing-table test checks the opposite case.
        Assert.Contains("IX_DbSchemaUpdates_CodiceUpdate_Esito", names)
        Dim detail As Index = Updater.Indexes(catalog).Single(Function(i) i.Name = "IX_" & type & "_Dettaglio_UltimoPrezzoCliente")
        ' Comparing with the boolean requires Sconto4 to be included for BM and to be absent for
        ' AM.
        Assert.Equal(type = "BM", detail.IncludedColumns.Contains("Sconto4"))

        Dim rows As List(Of Object()) = Updater.Rows(catalog, "SELECT CodiceUpdate, Esito, VersioneProgramma, NomeUtente, NomeComputer, DataInizio, DataFine FROM dbo.DbSchemaUpdates")
        Dim prefix As String = If(type = "BM", "2026_06_09_001_BMDatabase_Indici_v3", "2026_06_09_001_AMDatabase_Indici_v2")
        ' The three codes are compared as an ordered sequence, so the updates must be recorded in
        ' this order.
        Assert.Equal({prefix, "2026_07_21_001_" & type & "Database_StatisticheArticoli_Indici_v1", "2026_07_06_001_" & type & "_Indici_ElencoArtPerCliente_Codice"},
                     rows.Select(Function(r) CStr(r(0))))
        For Each row As Object() In rows
            ' Esito is true, the version comes from --versione, and the user name matches the User
            ' ID in the connection string.
            Assert.Equal(New Object() {True, "5.0", "sa"}, row.Skip(1).Take(3))
            Assert.False(String.IsNullOrEmpty(CStr(row(4))))
            ' DataInizio and DataFine hold the run's own time, rounded to the second by datetime2(0), in order.
            Assert.InRange(CDate(row(5)), before, after)
            Assert.InRange(CDate(row(6)), CDate(row(5)), after)
        Next

        ' A second run applies nothing again and adds no row.
        Assert.Equal(0, u.Run(args))
        ' The skip message is searched in the log file, not in the console Output.
        Assert.Contains("già applicato", u.Log)
        ' The count stays at three after the second run.
        Assert.Equal(3, Updater.Rows(catalog, "SELECT COUNT(*) FROM dbo.DbSchemaUpdates")(0)(0))
    End Sub

    <Fact>
    Public Sub UnreachableServer_Exits3AndLogsTheError()
        Dim u As New Updater()

        ' Nothing listens on the probed port, and Connect Timeout=3 bounds how long the exe waits
        ' before exiting 3.
        Assert.Equal(3, u.Run("--database=BM", "--connectionString=" & Updater.ConnectionString("BMDatabase", Updater.DeadPort())))
        Assert.Contains("Errore connessione: System.Data.SqlClient.SqlException", u.Log)
    End Sub

    <Fact>
    Public Sub TrackingTable_ExistingOneIsLeftAsItIs()
        ' The pre-existing table has an extra Nota column and no index. The row count with Nota
        ' NULL shows the updater wrote into this table rather than replacing it.
        Dim catalog As String = Updater.NewDatabase("AM", Function(seed) seed &
            "CREATE TABLE dbo.DbSchemaUpdates (IDUpdate int IDENTITY(1,1) NOT NULL, CodiceUpdate nvarchar(150) NOT NULL, " &
            "VersioneProgramma nvarchar(50) NULL, DataInizio datetime2(0) NULL, DataFine datetime2(0) NULL, Esito bit NOT NULL, " &
            "Messaggio nvarchar(max) NULL, NomeComputer nvarchar(128) NULL, NomeUtente nvarchar(128) NULL, Nota nvarchar(20) NULL);")
        Dim u As New Updater()

        Assert.Equal(0, u.Run("--database=AM", "--connectionString=" & Updater.ConnectionString(catalog)))
        Assert.Equal(3, Updater.Rows(catalog, "SELECT COUNT(*) FROM dbo.DbSchemaUpdates WHERE Esito = 1 AND Nota IS NULL")(0)(0))
        Assert.DoesNotContain(Updater.Indexes(catalog), Function(i) i.Name = "IX_DbSchemaUpdates_CodiceUpdate_Esito")
    End Sub

    <Fact>
    Public Sub FailingUpdate_KeepsEsito0_StopsTheRun_AndIsTriedAgain()
        ' Making IDDocumento nvarchar(max) makes it unusable as an index key, so the first update
        ' fails.
        Dim catalog As String = Updater.NewDatabase("BM", Function(seed) seed.Replace("IDDocumento int NOT NULL,", "IDDocumento nvarchar(max) NOT NULL,"))
        Dim u As New Updater()
        Dim args As String() = {"--database=BM", "--connectionString=" & Updater.ConnectionString(catalog)}

        Assert.Equal(4, u.Run(args))
        Dim rows As List(Of Object()) = Updater.Rows(catalog, "SELECT CodiceUpdate, Esito, Messaggio FROM dbo.DbSchemaUpdates")
        ' Only the failed update has a row, which shows the run stopped at it.
        Assert.Equal("2026_06_09_001_BMDatabase_Indici_v3", CStr(Assert.Single(rows)(0)))
        Assert.Equal(False, rows(0)(1))
        Assert.Contains("is of a type that is invalid for use as a key column in an index", CStr(rows(0)(2)))
        Assert.DoesNotContain(Updater.Indexes(catalog), Function(i) i.Name = "IX_BM_ARTICOLI_CLIENTE_Anagrafica_Articolo")

        ' The column type is repaired directly in the engine's table model between the two runs.
        Dim detail As Table = Updater.Server.Engine.Databases(catalog).Tables("TabDocumenti_Dettaglio")
        detail.Columns(detail.ColumnIndex("IDDocumento")).Type = New SqlType With {.Name = "int"}

        Assert.Equal(0, u.Run(args))
        ' The failed row stays with Esito false. The retry adds three successful rows after it,
        ' giving four in insertion order.
        Assert.Equal(New Object() {False, True, True, True}, Updater.Rows(catalog, "SELECT Esito FROM dbo.DbSchemaUpdates").Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub IndexStep_SkipsIndexesWhoseTableOrColumnIsMissing_AndIsStillRecorded()
        ' Renaming the table and the Sconto5 column leaves two indexes without their target. The
        ' step must skip those two and still succeed.
        Dim catalog As String = Updater.NewDatabase("BM", Function(seed) seed.Replace("dbo.TabListiniPrezzi", "dbo.Listini").Replace("Sconto5", "Sconto6"))
        Dim u As New Updater()

        Assert.Equal(0, u.Run("--database=BM", "--connectionString=" & Updater.ConnectionString(catalog)))
        Dim names As List(Of String) = Updater.Indexes(catalog).Select(Function(i) i.Name).ToList()
        Assert.Contains("IX_BM_ARTICOLI_CLIENTE_Anagrafica_Articolo", names)
        Assert.DoesNotContain("IX_BM_TabListiniPrezzi_Listino_Articolo", names)
        Assert.DoesNotContain("IX_BM_Dettaglio_UltimoPrezzoCliente", names)
        ' The step is still recorded as successful, even though two of its indexes were skipped.
        Assert.Equal(True, Updater.Rows(catalog, "SELECT Esito FROM dbo.DbSchemaUpdates WHERE CodiceUpdate = '2026_07_06_001_BM_Indici_ElencoArtPerCliente_Codice'").Single()(0))
    End Sub

    <Fact>
    Public Sub Version_VersioneWinsOverVersion_NeitherGivesND()
        ' The cases cover these rules: parameter names are case-insensitive and BM matches in
        ' lowercase; --versione wins over --version; an empty --versione falls back to --version,
        ' whose quotes are stripped; with neither given, N/D is stored.
        For Each run As (Args As String(), Stored As String) In {
                (New String() {"--database=bm", "--versione=9.1", "--version=8.0"}, "9.1"),
                (New String() {"--DATABASE=BM", "--versione=", "--VERSION=""8.0"""}, "8.0"),
                (New String() {"--database=BM"}, "N/D")}
            Dim catalog As String = Updater.NewDatabase("BM")
            Dim u As New Updater()

            ' The connection string is passed wrapped in quotes, so the exe must strip them from
            ' the value.
            Assert.Equal(0, u.Run(run.Args.Append("--connectionString=""" & Updater.ConnectionString(catalog) & """").ToArray()))
            Assert.All(Updater.Rows(catalog, "SELECT VersioneProgramma FROM dbo.DbSchemaUpdates"), Sub(r) Assert.Equal(run.Stored, CStr(r(0))))
        Next
    End Sub

    <Fact>
    Public Sub Log_EveryConsoleLineGoesToTheLogBesideTheExe()
        Dim u As New Updater()
        Dim elsewhere As String = Directory.CreateTempSubdirectory("cwd").FullName

        ' Only the working directory changes; the exe still runs from the copy in Folder.
        Assert.Equal(5, u.RunIn(elsewhere, "--database=XX"))
        Dim lines As String() = u.Output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' An unknown database type prints three non-empty lines.
        Assert.Equal(3, lines.Length)
        Assert.Equal(lines, u.Log.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))
        ' The log is written beside the exe, never in the working directory.
        Assert.False(File.Exists(Path.Combine(elsewhere, "DatabaseUpdater.log")))
    End Sub

End Class
