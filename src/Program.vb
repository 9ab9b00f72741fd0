Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Module Program

    ''' <summary>
    ''' The log file sits beside the executable (the AppDomain base directory), not in the working
    ''' directory, so its location does not depend on where the tool is started from.
    ''' </summary>
    Private ReadOnly LogFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DatabaseUpdater.log")

    ''' <summary>
    ''' Process exit codes returned by Main. ExitInvalidArguments is returned only after usage is
    ''' printed. A missing or blank required argument raises ArgumentException, which Main's outer
    ''' handler turns into ExitGenericError. ExitUnknownDatabase covers both an unrecognised
    ''' --database value and a type with no configured updates.
    ''' </summary>
    Private Const ExitOk As Integer = 0
    Private Const ExitGenericError As Integer = 1
    Private Const ExitInvalidArguments As Integer = 2
    Private Const ExitConnectionError As Integer = 3
    Private Const ExitSqlError As Integer = 4
    Private Const ExitUnknownDatabase As Integer = 5

    ''' <summary>
    ''' One entry of the update list. UpdateCode is the key written to and looked up in
    ''' DbSchemaUpdates.CodiceUpdate, so it must fit nvarchar(150) and must not change once
    ''' deployed. A changed code is treated as never applied and runs again.
    ''' </summary>
    Private Class DbUpdateItem

        Public Property UpdateCode As String

        ''' <summary>
        ''' Matched against the end of the assembly's manifest resource names, ignoring case, so it
        ''' does not need the namespace prefix the build adds to embedded resources.
        ''' </summary>
        Public Property ResourceSuffix As String

    End Class

    ''' <summary>
    ''' Returns the exit code instead of terminating the process. Every return path therefore leaves
    ''' the Using block normally, and the connection is disposed before the code reaches the caller.
    ''' </summary>
    <STAThread>
    Public Function Main(args As String()) As Integer
        ' Any exception not handled by an inner block ends here with ExitGenericError after
        ' logging. This includes ArgumentException from GetArg and errors from
        ' BuildConnectionString or EnsureSchemaUpdatesTable.
        Try
            WriteLog("========================================")
            WriteLog("DatabaseUpdater avviato")

            Dim params As Dictionary(Of String, String) = ParseArguments(args)

            ' With no arguments at all, usage is printed even without a help flag. The "help" key
            ' is set by ParseArguments for --help, /? and -h.
            If params.ContainsKey("help") OrElse args.Length = 0 Then
                PrintUsage()
                Return ExitInvalidArguments
            End If

            ' GetArg throws when --database is missing or blank, so that case exits through the
            ' outer handler with code 1, not with ExitUnknownDatabase. Upper-casing makes "bm" and
            ' "Bm" behave like "BM".
            Dim databaseType As String = GetArg(params, "database").ToUpperInvariant()

            If databaseType <> "BM" AndAlso databaseType <> "AM" Then
                WriteLog("Tipo database non riconosciuto: " & databaseType)
                Return ExitUnknownDatabase
            End If

            ' The connection string is resolved before any database work. The order of sources is
            ' described on BuildConnectionString.
            Dim connectionString As String = BuildConnectionString(params)

            ' --versione wins over --version. When both are blank, the literal "N/D" is stored in
            ' DbSchemaUpdates.VersioneProgramma for every attempt of this run.
            Dim versioneProgramma As String = GetOptionalArg(params, "versione", "")

            If String.IsNullOrWhiteSpace(versioneProgramma) Then
                versioneProgramma = GetOptionalArg(params, "version", "")
            End If

            If String.IsNullOrWhiteSpace(versioneProgramma) Then
                versioneProgramma = "N/D"
            End If

            Dim updates As List(Of DbUpdateItem) = GetUpdates(databaseType)

            ' GetUpdates returns Nothing only for types other than BM or AM, and the earlier check
            ' already rejected those. Here the test acts as a guard against an empty list.
            If updates Is Nothing OrElse updates.Count = 0 Then
                WriteLog("Nessun aggiornamento configurato per il database: " & databaseType)
                Return ExitUnknownDatabase
            End If

            WriteLog("Database: " & databaseType)
            WriteLog("Versione programma: " & versioneProgramma)
            WriteLog("Numero aggiornamenti configurati: " & updates.Count.ToString())

            ' Open failures are kept apart from later SQL failures, so a caller can tell an
            ' unreachable server (exit 3) from a failing script (exit 4).
            Using cn As New SqlConnection(connectionString)
                Try
                    cn.Open()
                Catch exConn As Exception
                    WriteLog("Errore connessione: " & exConn.ToString())
                    Return ExitConnectionError
                End Try

                ' Must run before the first UpdateAlreadyApplied call. That call queries
                ' dbo.DbSchemaUpdates and would fail on a database where the table does not exist
                ' yet.
                EnsureSchemaUpdatesTable(cn)

                ' Updates run strictly in list order, and the loop returns at the first failure,
                ' so later entries are not attempted in that run. Entries already applied are
                ' skipped without loading their script.
                For Each upd As DbUpdateItem In updates

                    WriteLog("----------------------------------------")
                    WriteLog("Verifica update: " & upd.UpdateCode)
                    WriteLog("Risorsa SQL: " & upd.ResourceSuffix)

                    ' Only rows with Esito = 1 count. An update that failed, or was interrupted,
                    ' in an earlier run is therefore attempted again here.
                    If UpdateAlreadyApplied(cn, upd.UpdateCode) Then
                        WriteLog("Update già applicato. Skip.")
                        Continue For
                    End If

                    ' The tracking row is inserted with Esito = 0 before the script runs. If the
                    ' process dies mid-script, the row stays at 0 with no DataFine, and the next
                    ' run retries the update with a new row.
                    Dim idUpdate As Integer = StartUpdateLog(cn, upd.UpdateCode, versioneProgramma)

                    Try
                        ' Resource loading sits inside the Try, so a missing embedded script is
                        ' also written to the tracking row as a failure and exits with
                        ' ExitSqlError.
                        Dim sqlScript As String = LoadEmbeddedSqlResource(upd.ResourceSuffix)
                        ' Batches are not wrapped in a transaction. On failure, the batches before
                        ' the failing one remain applied, and a retry executes the whole script
                        ' again from its first batch.
                        ExecuteSqlScript(cn, sqlScript)

                        CompleteUpdateLog(cn, idUpdate, True, "Aggiornamento completato correttamente.")
                        WriteLog("Update completato correttamente: " & upd.UpdateCode)

                    Catch exSql As Exception
                        ' The full exception text, stack trace included, goes into Messaggio,
                        ' capped at 30000 characters by TruncateForLog. If this call itself
                        ' throws, the outer handler returns ExitGenericError instead.
                        CompleteUpdateLog(cn, idUpdate, False, exSql.ToString())
                        WriteLog("Errore SQL update " & upd.UpdateCode & ": " & exSql.ToString())
                        ' Returning from inside the Using still disposes the connection. Nothing
                        ' after this point runs, including the index update below.
                        Return ExitSqlError
                    End Try
                Next

                ' This index update is built into the code rather than loaded from an embedded
                ' script, with its own tracking code per database type. It is reached only when
                ' every listed update succeeded or was already applied, because any failure above
                ' has returned.
                Dim updateIndiciElencoArtPerCliente As String = ""

                If databaseType = "BM" Then
                    ' A separate tracking code from the embedded-script entries, so this step is
                    ' recorded and skipped independently of them.
                    updateIndiciElencoArtPerCliente = "2026_07_06_001_BM_Indici_ElencoArtPerCliente_Codice"
                ElseIf databaseType = "AM" Then
                    updateIndiciElencoArtPerCliente = "2026_07_06_001_AM_Indici_ElencoArtPerCliente_Codice"
                End If

                ' Blank only for a type other than BM or AM, which cannot reach this point after
                ' the checks in Main.
                If updateIndiciElencoArtPerCliente.Trim().Length > 0 Then
                    WriteLog("----------------------------------------")
                    WriteLog("Verifica update indici ElencoArtPerCliente: " & updateIndiciElencoArtPerCliente)

                    ' Same rule as in the loop: only a successful earlier row skips the step, and
                    ' a failed one leads to a new attempt.
                    If UpdateAlreadyApplied(cn, updateIndiciElencoArtPerCliente) Then
                        WriteLog("Update indici ElencoArtPerCliente già applicato. Skip.")
                    Else
                        ' Same tracking pattern as the loop: a row is inserted with Esito = 0,
                        ' then closed with the outcome by CompleteUpdateLog.
                        Dim idUpdateIndici As Integer = StartUpdateLog(cn, updateIndiciElencoArtPerCliente, versioneProgramma)

                        Try
                            If databaseType = "BM" Then
                                CreaIndiciElencoArtPerCliente_Azienda(cn)
                            ElseIf databaseType = "AM" Then
                                CreaIndiciElencoArtPerCliente_Autofficina(cn)
                            End If

                            ' Recorded as success even when some indexes were skipped because a
                            ' table or column was absent. The guards inside the SQL decide what
                            ' gets created.
                            CompleteUpdateLog(cn, idUpdateIndici, True, "Indici ElencoArtPerCliente creati/verificati correttamente.")
                            WriteLog("Update indici ElencoArtPerCliente completato correttamente.")

                        Catch exIndici As Exception
                            CompleteUpdateLog(cn, idUpdateIndici, False, exIndici.ToString())
                            WriteLog("Errore update indici ElencoArtPerCliente: " & exIndici.ToString())
                            Return ExitSqlError
                        End Try
                    End If
                End If

                WriteLog("----------------------------------------")
                WriteLog("Tutti gli aggiornamenti richiesti sono stati completati o risultavano già applicati.")

                ' The run reaches this point only when every step succeeded or was already
                ' applied.
                Return ExitOk
            End Using

        Catch ex As Exception
            WriteLog("Errore generico: " & ex.ToString())
            Return ExitGenericError
        End Try
    End Function

    ''' <summary>
    ''' Ordered list of embedded scripts per database type. Order matters because Main applies them
    ''' one after another and stops at the first failure. New updates are appended with a new unique
    ''' code. Returns Nothing for any other type.
    ''' </summary>
    Private Function GetUpdates(databaseType As String) As List(Of DbUpdateItem)
        Dim lista As New List(Of DbUpdateItem)

        Select Case databaseType

            Case "BM"
                lista.Add(New DbUpdateItem() With {
                    .UpdateCode = "2026_06_09_001_BMDatabase_Indici_v3",
                    .ResourceSuffix = "BMDatabase_Indici_v3.sql"
                })

                lista.Add(New DbUpdateItem() With {
                    .UpdateCode = "2026_07_21_001_BMDatabase_StatisticheArticoli_Indici_v1",
                    .ResourceSuffix = "BMDatabase_StatisticheArticoli_Indici_v1.sql"
                })

            Case "AM"
                lista.Add(New DbUpdateItem() With {
                    .UpdateCode = "2026_06_09_001_AMDatabase_Indici_v2",
                    .ResourceSuffix = "AMDatabase_Indici_v2.sql"
                })
                lista.Add(New DbUpdateItem() With {
                    .UpdateCode = "2026_07_21_001_AMDatabase_StatisticheArticoli_Indici_v1",
                    .ResourceSuffix = "AMDatabase_StatisticheArticoli_Indici_v1.sql"
                })

            ' Callers must handle Nothing; Main treats it like an empty list.
            Case Else
                Return Nothing

        End Select

        Return lista
    End Function

    ''' <summary>
    ''' Resolves the connection string from the first source that yields one. The order is: an
    ''' explicit --connectionString; the file named by --config, or by default the config file for
    ''' the database type in the executable's folder; ConfigDB\connections.config beside the
    ''' executable when no --config was given; finally a string built from --server, --catalog and
    ''' --auth.
    ''' </summary>
    Private Function BuildConnectionString(p As Dictionary(Of String, String)) As String

        Dim directConnectionString As String = GetOptionalArg(p, "connectionstring", "")

        ' A non-blank value is returned as given, without checking its content. A malformed string
        ' fails only at cn.Open, which gives ExitConnectionError.
        If directConnectionString.Trim().Length > 0 Then
            WriteLog("Connection string ricevuta da parametro --connectionString.")
            Return directConnectionString
        End If

        Dim databaseType As String = GetOptionalArg(p, "database", "").ToUpperInvariant()
        Dim configPath As String = GetOptionalArg(p, "config", "")
        ' Kept separately because an explicit --config turns off the ConfigDB fallback below. When
        ' the user names a file, only that file is tried before falling back to the server
        ' arguments.
        Dim configPathFornito As Boolean = configPath.Trim().Length > 0

        If Not configPathFornito Then
            ' No default exists for other types, which leaves configPath blank so that both file
            ' branches below are skipped.
            Select Case databaseType
                Case "BM"
                    configPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FidoGestAzienda.exe.Config")

                Case "AM"
                    configPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FidogestAutofficina.exe.Config")

            End Select
        End If

        ' File existence is checked first. A missing file is only logged, and resolution continues
        ' with the next source instead of raising.
        If configPath.Trim().Length > 0 AndAlso File.Exists(configPath) Then

            WriteLog("Lettura connection string da file config: " & configPath)

            Dim configConnectionString As String = LoadConnectionStringFromExeConfig(configPath, databaseType)

            If configConnectionString.Trim().Length > 0 Then
                Return configConnectionString
            End If

        ElseIf configPath.Trim().Length > 0 Then

            ' Logged only; execution continues with the ConfigDB fallback or the server arguments.
            WriteLog("File config non trovato: " & configPath)

        End If

        ' Tentativo di fallback: lettura diretta del file ConfigDB\connections.config
        ' anche quando non è stato possibile interpretare correttamente il file .exe.config.
        If Not configPathFornito Then

            ' The path is fixed to the ConfigDB subfolder of the executable's folder. The same
            ' reader works for it because its XPath also matches a file whose root element is
            ' connectionStrings.
            Dim directConfigDbPath As String = Path.Combine(
                    AppDomain.CurrentDomain.BaseDirectory,
                    "ConfigDB",
                    "connections.config")

            If File.Exists(directConfigDbPath) Then

                WriteLog("File .exe.config non disponibile. Tentativo lettura diretta ConfigDB: " & directConfigDbPath)

                Dim directConnectionStringFromConfigDb As String =
                        LoadConnectionStringFromExeConfig(directConfigDbPath, databaseType)

                If directConnectionStringFromConfigDb.Trim().Length > 0 Then
                    Return directConnectionStringFromConfigDb
                End If

            End If

        End If

        ' Last resort. --server and --catalog are mandatory here, so GetArg throws
        ' ArgumentException (exit code 1) when no earlier source produced a string and these
        ' arguments are missing.
        Dim server As String = GetArg(p, "server")
        Dim catalog As String = GetArg(p, "catalog")
        ' Example: --auth=SQL is lowered to "sql" and then requires --user and --password.
        ' Omitting --auth gives Windows integrated security.
        Dim auth As String = GetOptionalArg(p, "auth", "windows").ToLowerInvariant()

        Dim sb As New SqlConnectionStringBuilder()
        sb.DataSource = server
        sb.InitialCatalog = catalog
        ' Connection timeout in seconds. Command timeouts are set separately on each SqlCommand.
        sb.ConnectTimeout = 30

        Select Case auth
            Case "windows"
                sb.IntegratedSecurity = True
            Case "sql"
                sb.IntegratedSecurity = False
                sb.UserID = GetArg(p, "user")
                sb.Password = GetArg(p, "password")
            Case Else
                ' Raised before any connection attempt, so an invalid mode also ends in Main's
                ' generic handler with exit code 1.
                Throw New ArgumentException("Parametro --auth non valido. Usare windows oppure sql.")
        End Select

        Return sb.ConnectionString
    End Function

    ''' <summary>
    ''' Reads an XML config with XmlDocument, not the configuration API, and picks one connection
    ''' string. Sections are searched in the order connectionStrings, appSettings,
    ''' applicationSettings. The first section holding any acceptable candidate wins, even when a
    ''' later section has a higher-scoring one. Within a section the highest score wins, and a tie
    ''' keeps the earlier node because the comparison is strict. Returns a non-blank string, or
    ''' blank when the file can't be read or holds no candidate, so that the caller goes on with
    ''' the next source.
    ''' </summary>
    Private Function LoadConnectionStringFromExeConfig(configPath As String, databaseType As String) As String

        Try

            Dim doc As New XmlDocument()
            ' With no resolver, DTDs and external entities referenced by the file are not fetched
            ' while loading.
            doc.XmlResolver = Nothing
            doc.Load(configPath)

            ' Supporto configSource:
            ' <connectionStrings configSource="ConfigDB\connections.config" />
            ' In tal caso il parser legge il file esterno collegato.
            Dim connectionStringsRoot As XmlNode =
                doc.SelectSingleNode("/configuration/connectionStrings")

            ' When connectionStrings carries configSource, doc is replaced by the external file.
            ' From then on all three section searches run against that file only, not against the
            ' main config.
            If connectionStringsRoot IsNot Nothing Then

                Dim configSource As String =
                    GetXmlAttribute(connectionStringsRoot, "configSource")

                If configSource.Trim().Length > 0 Then

                    ' Resolved relative to the main config's folder, and refused if the result
                    ' leaves that folder.
                    Dim externalConfigPath As String = ResolveConfigSourcePath(configPath, configSource)

                    WriteLog("Rilevato configSource per connectionStrings. Lettura file esterno: " & externalConfigPath)

                    ' Raises instead of continuing, so no other section of the main file is
                    ' searched in this case. The handler below logs the error and returns blank.
                    If Not File.Exists(externalConfigPath) Then
                        Throw New FileNotFoundException("Il file connectionStrings esterno non è stato trovato.", externalConfigPath)
                    End If

                    Dim externalDoc As New XmlDocument()
                    externalDoc.XmlResolver = Nothing
                    externalDoc.Load(externalConfigPath)

                    doc = externalDoc

                End If

            End If

            ' 1) Cerca prima nella sezione standard connectionStrings.
            Dim bestConnectionString As String = ""
            ' Starting at -1 means a candidate is accepted only with a score of 0 or more. Example
            ' for AM: name LocalSqlServer, provider System.Data.SqlClient, value "Data
            ' Source=.;Initial Catalog=x" scores 10 + 5 - 50 + 3 (name contains "sql") = -32. It
            ' is never chosen, even when it is the only entry.
            Dim bestScore As Integer = -1

            ' The descendant XPath matches add elements under connectionStrings at any depth. That
            ' covers both a full configuration file and an external file whose root is
            ' connectionStrings.
            Dim addNodes As XmlNodeList = doc.SelectNodes("//connectionStrings/add")

            If addNodes IsNot Nothing Then
                For Each node As XmlNode In addNodes

                    Dim name As String = GetXmlAttribute(node, "name")
                    Dim providerName As String = GetXmlAttribute(node, "providerName")
                    Dim value As String = GetXmlAttribute(node, "connectionString")

                    ' Values in this section are not pre-filtered by LooksLikeSqlConnectionString.
                    ' A non-SQL value can still win if it scores 0 or more, for example when its
                    ' name contains the database type keyword (+30).
                    If value.Trim().Length = 0 Then
                        Continue For
                    End If

                    Dim score As Integer = ScoreConnectionStringCandidate(name, providerName, value, databaseType)

                    If score > bestScore Then
                        bestScore = score
                        bestConnectionString = value
                    End If
                Next
            End If

            ' Returning here means appSettings and applicationSettings are not consulted once any
            ' connectionStrings entry qualified.
            If bestConnectionString.Trim().Length > 0 Then
                WriteLog("Connection string trovata nella sezione <connectionStrings>.")
                Return bestConnectionString
            End If

            ' 2) Fallback su <appSettings>.
            ' Necessario perché nei programmi compilati il valore può essere salvato
            ' in app.config/appSettings invece che in applicationSettings/userSettings.
            Dim appSettingsNodes As XmlNodeList =
                doc.SelectNodes("//appSettings/add")

            bestConnectionString = ""
            bestScore = -1

            If appSettingsNodes IsNot Nothing Then
                For Each node As XmlNode In appSettingsNodes

                    Dim key As String = GetXmlAttribute(node, "key")
                    Dim value As String = GetXmlAttribute(node, "value")

                    If value.Trim().Length = 0 Then
                        Continue For
                    End If

                    ' appSettings entries must first look like a SQL connection string, so
                    ' ordinary settings are dropped before scoring. The key is scored as the name
                    ' with an empty provider, so the SqlClient bonus never applies here.
                    If Not LooksLikeSqlConnectionString(value) Then
                        Continue For
                    End If

                    Dim score As Integer = ScoreConnectionStringCandidate(key, "", value, databaseType)

                    If score > bestScore Then
                        bestScore = score
                        bestConnectionString = value
                    End If
                Next
            End If

            If bestConnectionString.Trim().Length > 0 Then
                WriteLog("Connection string trovata nella sezione <appSettings>.")
                Return bestConnectionString
            End If

            ' 3) Fallback applicationSettings/userSettings.
            Dim settingNodes As XmlNodeList =
                doc.SelectNodes("//applicationSettings/*/setting")

            bestConnectionString = ""
            bestScore = -1

            If settingNodes IsNot Nothing Then
                ' The XPath's middle step matches the per-class section element under
                ' applicationSettings, whatever its name.
                For Each node As XmlNode In settingNodes

                    Dim name As String = GetXmlAttribute(node, "name")
                    ' Settings keep their value in a child value element, not an attribute, so
                    ' InnerText is read. Settings without that element are skipped.
                    Dim valueNode As XmlNode = node.SelectSingleNode("value")

                    If valueNode Is Nothing Then
                        Continue For
                    End If

                    Dim value As String = valueNode.InnerText

                    If value.Trim().Length = 0 Then
                        Continue For
                    End If

                    If Not LooksLikeSqlConnectionString(value) Then
                        Continue For
                    End If

                    Dim score As Integer = ScoreConnectionStringCandidate(name, "", value, databaseType)

                    If score > bestScore Then
                        bestScore = score
                        bestConnectionString = value
                    End If
                Next
            End If

            If bestConnectionString.Trim().Length > 0 Then
                WriteLog("Connection string trovata nella sezione <applicationSettings>.")
                Return bestConnectionString
            End If

            ' Reached when no section produced a candidate. The message names the file, so the log
            ' shows which config was read.
            Throw New InvalidOperationException("Connection string non trovata nel file config: " & configPath)

        Catch ex As Exception
            ' Logs only the message and returns blank, so that the caller goes on with the next
            ' source.
            WriteLog("Errore lettura connection string dal file config '" & configPath & "': " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Turns a configSource value into an absolute path inside the main config's folder. Example:
    ''' main config C:\App\A.config with configSource ConfigDB\connections.config gives
    ''' C:\App\ConfigDB\connections.config. By contrast, ..\B.config resolves to C:\B.config, which
    ''' does not start with C:\App\ and is rejected.
    ''' </summary>
    Private Function ResolveConfigSourcePath(mainConfigPath As String, configSource As String) As String

        If String.IsNullOrWhiteSpace(configSource) Then
            Throw New ArgumentException("Il valore configSource della sezione connectionStrings è vuoto.")
        End If

        ' Rooted values are rejected outright instead of being checked against the folder.
        If Path.IsPathRooted(configSource) Then
            Throw New InvalidOperationException("configSource deve contenere un percorso relativo: " & configSource)
        End If

        Dim baseDirectory As String = Path.GetDirectoryName(Path.GetFullPath(mainConfigPath))

        If String.IsNullOrWhiteSpace(baseDirectory) Then
            Throw New InvalidOperationException("Impossibile determinare la cartella del file config: " & mainConfigPath)
        End If

        ' GetFullPath collapses any .. segments, so the prefix test below sees the real target.
        Dim resolvedPath As String = Path.GetFullPath(Path.Combine(baseDirectory, configSource))

        ' A trailing separator is forced so that a sibling folder with the same prefix fails the
        ' test: C:\App2\x.config does not start with C:\App\. The comparison ignores case.
        Dim normalizedBaseDirectory As String =
            baseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) &
            Path.DirectorySeparatorChar

        If Not resolvedPath.StartsWith(normalizedBaseDirectory, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Il percorso configSource esce dalla cartella del programma: " & configSource)
        End If

        Return resolvedPath

    End Function

    ''' <summary>
    ''' Heuristic score for how likely a candidate is this database's connection string. It gives
    ''' +10 if the value looks like SQL, +5 for an SqlClient provider, -50 for the name
    ''' LocalSqlServer, up to +60 for database-type keywords, and +3 each for "connection",
    ''' "connessione" or "sql" in the name. Example for BM: name BMConnection, provider
    ''' System.Data.SqlClient, value containing Initial Catalog=BMDatabase scores 10 + 5 + 30 + 3 =
    ''' 48.
    ''' </summary>
    Private Function ScoreConnectionStringCandidate(name As String,
                                                  provider As String,
                                                  value As String,
                                                  databaseType As String) As Integer

        ' Name, provider and value are joined, so a keyword scores once whichever part holds it.
        ' Callers must pass non-Nothing strings; GetXmlAttribute and the literal "" guarantee
        ' that.
        Dim searchText As String = (name & " " & provider & " " & value).ToLowerInvariant()
        Dim score As Integer = 0

        ' Deve sembrare davvero una stringa SQL.
        If LooksLikeSqlConnectionString(value) Then
            score += 10
        End If

        ' Preferisce provider SQL Server.
        If provider.ToLowerInvariant().Contains("sqlclient") Then
            score += 5
        End If

        ' Penalizza LocalSqlServer, che in vari SampleDB punta a DB di default/esempio.
        If name.ToLowerInvariant() = "localsqlserver" Then
            score -= 50
        End If

        ' Match specifici sul database corretto.
        If databaseType = "BM" Then

            ' The keyword checks add up independently, so a string containing both the database
            ' name and the shorter type word collects both bonuses.
            If searchText.Contains("bmdatabase") Then
                score += 30
            End If

            If searchText.Contains("fidogestazienda") Then
                score += 20
            End If

            If searchText.Contains("azienda") Then
                score += 10
            End If

        ElseIf databaseType = "AM" Then

            If searchText.Contains("amdatabase") Then
                score += 30
            End If

            If searchText.Contains("fidogestautofficina") Then
                score += 20
            End If

            If searchText.Contains("autofficina") Then
                score += 10
            End If

        End If

        ' Piccolo bonus se il nome suggerisce una connessione applicativa.
        If name.ToLowerInvariant().Contains("connection") Then
            score += 3
        End If

        If name.ToLowerInvariant().Contains("connessione") Then
            score += 3
        End If

        ' "sql" also matches LocalSqlServer, so that name nets -47 from the name rules alone.
        If name.ToLowerInvariant().Contains("sql") Then
            score += 3
        End If

        Return score

    End Function

    ''' <summary>
    ''' Case-insensitive substring test for a few common key=value pairs; any one match is enough.
    ''' The match is not anchored, so "server=" inside a longer key also counts, while keys written
    ''' with a space before the equals sign do not match.
    ''' </summary>
    Private Function LooksLikeSqlConnectionString(value As String) As Boolean

        If value Is Nothing Then
            Return False
        End If

        If value.Trim().Length = 0 Then
            Return False
        End If

        Dim lower As String = value.ToLowerInvariant()

        If lower.Contains("data source=") Then
            Return True
        End If

        If lower.Contains("server=") Then
            Return True
        End If

        If lower.Contains("initial catalog=") Then
            Return True
        End If

        If lower.Contains("database=") Then
            Return True
        End If

        If lower.Contains("attachdbfilename=") Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns an empty string, never Nothing, for a missing node, a missing attribute collection
    ''' or a missing attribute. Callers can therefore call Trim and ToLowerInvariant without checks.
    ''' </summary>
    Private Function GetXmlAttribute(node As XmlNode, attributeName As String) As String

        If node Is Nothing Then
            Return ""
        End If

        If node.Attributes Is Nothing Then
            Return ""
        End If

        If node.Attributes(attributeName) Is Nothing Then
            Return ""
        End If

        Return node.Attributes(attributeName).Value

    End Function

    ''' <summary>
    ''' Creates the tracking table and its index only when the table is absent, so it runs safely on
    ''' every start. The index on (CodiceUpdate, Esito) matches the lookup in UpdateAlreadyApplied.
    ''' An existing table is left as it is, whatever its shape.
    ''' </summary>
    Private Sub EnsureSchemaUpdatesTable(cn As SqlConnection)
        Dim sql As String =
            "IF OBJECT_ID(N'dbo.DbSchemaUpdates', N'U') IS NULL" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE TABLE dbo.DbSchemaUpdates" & vbLf &
            "    (" & vbLf &
            "        IDUpdate int IDENTITY(1,1) NOT NULL CONSTRAINT PK_DbSchemaUpdates PRIMARY KEY," & vbLf &
            "        CodiceUpdate nvarchar(150) NOT NULL," & vbLf &
            "        VersioneProgramma nvarchar(50) NULL," & vbLf &
            "        DataInizio datetime2(0) NOT NULL CONSTRAINT DF_DbSchemaUpdates_DataInizio DEFAULT SYSDATETIME()," & vbLf &
            "        DataFine datetime2(0) NULL," & vbLf &
            "        Esito bit NOT NULL CONSTRAINT DF_DbSchemaUpdates_Esito DEFAULT 0," & vbLf &
            "        Messaggio nvarchar(max) NULL," & vbLf &
            "        NomeComputer nvarchar(128) NULL," & vbLf &
            "        NomeUtente nvarchar(128) NULL" & vbLf &
            "    );" & vbLf &
            "" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_DbSchemaUpdates_CodiceUpdate_Esito" & vbLf &
            "    ON dbo.DbSchemaUpdates(CodiceUpdate, Esito);" & vbLf &
            "END;"

        Using cmd As New SqlCommand(sql, cn)
            ' A 60-second timeout for this small DDL, separate from the 1200 seconds used for
            ' update scripts.
            cmd.CommandTimeout = 60
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Several rows per code can exist, because each attempt inserts its own row. One row with
    ''' Esito = 1 is enough to report the update as applied.
    ''' </summary>
    Private Function UpdateAlreadyApplied(cn As SqlConnection, updateCode As String) As Boolean
        Dim sql As String =
            "SELECT COUNT(*)" & vbLf &
            "FROM dbo.DbSchemaUpdates" & vbLf &
            "WHERE CodiceUpdate = @CodiceUpdate" & vbLf &
            "  AND Esito = 1;"

        Using cmd As New SqlCommand(sql, cn)
            ' The parameter size matches the nvarchar(150) column. The comparison uses the
            ' column's collation, so whether codes are case-sensitive follows the database.
            cmd.Parameters.Add("@CodiceUpdate", SqlDbType.NVarChar, 150).Value = updateCode
            Dim count As Integer = Convert.ToInt32(cmd.ExecuteScalar())
            Return count > 0
        End Using
    End Function

    ''' <summary>
    ''' Inserts the attempt row and returns its IDUpdate, which CompleteUpdateLog later uses to
    ''' close exactly this row. SCOPE_IDENTITY returns the identity generated in this batch's scope,
    ''' not one from a trigger or another session. HOST_NAME and SUSER_SNAME are evaluated by the
    ''' server, recording the client workstation name and the login.
    ''' </summary>
    Private Function StartUpdateLog(cn As SqlConnection, updateCode As String, programVersion As String) As Integer
        Dim sql As String =
            "INSERT INTO dbo.DbSchemaUpdates" & vbLf &
            "(" & vbLf &
            "    CodiceUpdate," & vbLf &
            "    VersioneProgramma," & vbLf &
            "    Esito," & vbLf &
            "    Messaggio," & vbLf &
            "    NomeComputer," & vbLf &
            "    NomeUtente" & vbLf &
            ")" & vbLf &
            "VALUES" & vbLf &
            "(" & vbLf &
            "    @CodiceUpdate," & vbLf &
            "    @VersioneProgramma," & vbLf &
            "    0," & vbLf &
            "    N'Aggiornamento avviato.'," & vbLf &
            "    HOST_NAME()," & vbLf &
            "    SUSER_SNAME()" & vbLf &
            ");" & vbLf &
            "" & vbLf &
            "SELECT CONVERT(int, SCOPE_IDENTITY());"

        Using cmd As New SqlCommand(sql, cn)
            cmd.Parameters.Add("@CodiceUpdate", SqlDbType.NVarChar, 150).Value = updateCode
            cmd.Parameters.Add("@VersioneProgramma", SqlDbType.NVarChar, 50).Value = programVersion
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Closes an attempt row by id, setting the outcome bit, the end time from the server clock and
    ''' the message. Main calls it on both the success and failure paths, so a row with empty
    ''' DataFine marks an attempt that never reached this call.
    ''' </summary>
    Private Sub CompleteUpdateLog(cn As SqlConnection, updateId As Integer, success As Boolean, message As String)
        Dim sql As String =
            "UPDATE dbo.DbSchemaUpdates" & vbLf &
            "SET" & vbLf &
            "    Esito = @Esito," & vbLf &
            "    DataFine = SYSDATETIME()," & vbLf &
            "    Messaggio = @Messaggio" & vbLf &
            "WHERE IDUpdate = @IDUpdate;"

        Using cmd As New SqlCommand(sql, cn)
            cmd.Parameters.Add("@Esito", SqlDbType.Bit).Value = success
            cmd.Parameters.Add("@Messaggio", SqlDbType.NVarChar).Value = TruncateForLog(message)
            cmd.Parameters.Add("@IDUpdate", SqlDbType.Int).Value = updateId
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Caps a message at 30000 characters, and Nothing becomes an empty string. Example: a
    ''' 45000-character exception text is stored as its first 30000 characters.
    ''' </summary>
    Private Function TruncateForLog(value As String) As String
        If value Is Nothing Then Return ""
        If value.Length <= 30000 Then Return value
        Return value.Substring(0, 30000)
    End Function

    ''' <summary>
    ''' Runs a script batch by batch on the shared connection, because GO is a client-side separator
    ''' that SqlCommand does not understand. Each batch has its own 1200-second timeout. Log
    ''' numbering is 1-based and follows the split order, so a failing batch can be found in the
    ''' script.
    ''' </summary>
    Private Sub ExecuteSqlScript(cn As SqlConnection, scriptSql As String)
        Dim batches As List(Of String) = SplitSqlBatches(scriptSql)

        Dim index As Integer = 0

        For Each sqlBatch As String In batches
            index += 1

            If sqlBatch.Trim().Length = 0 Then
                Continue For
            End If

            WriteLog("Esecuzione batch SQL " & index.ToString())

            Using cmd As New SqlCommand(sqlBatch, cn)
                cmd.CommandTimeout = 1200
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Splits on lines holding only GO, optionally followed by a semicolon, in any case and with
    ''' surrounding whitespace. Example: "CREATE INDEX ...", then a GO line, then "UPDATE STATISTICS
    ''' t" yields two batches. A line like "GO 2", or GO sharing a line with other text, does not
    ''' match and stays in the batch. Blank pieces, such as the text after a final GO, are dropped.
    ''' </summary>
    Private Function SplitSqlBatches(scriptSql As String) As List(Of String)
        Dim result As New List(Of String)

        Dim parts() As String = Regex.Split(scriptSql,
                                            "^\s*GO\s*;?\s*$",
                                            RegexOptions.IgnoreCase Or RegexOptions.Multiline)

        For Each part As String In parts
            If part.Trim().Length > 0 Then
                result.Add(part)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Finds the first manifest resource whose name ends with the suffix, ignoring case, and reads
    ''' it as text. If two resources share the suffix, the order returned by
    ''' GetManifestResourceNames decides which one runs. The error message lists every resource
    ''' name, so a wrong suffix is visible in the log.
    ''' </summary>
    Private Function LoadEmbeddedSqlResource(resourceSuffix As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()

        Dim resourceName As String = Nothing

        For Each name As String In asm.GetManifestResourceNames()
            If name.EndsWith(resourceSuffix, StringComparison.OrdinalIgnoreCase) Then
                resourceName = name
                Exit For
            End If
        Next

        If String.IsNullOrEmpty(resourceName) Then
            Dim msg As String = "Risorsa embedded SQL non trovata: " & resourceSuffix & ". " &
                                "Risorse disponibili: " & String.Join(", ", asm.GetManifestResourceNames())
            Throw New FileNotFoundException(msg)
        End If

        Using stream As Stream = asm.GetManifestResourceStream(resourceName)
            ' Checked separately because GetManifestResourceStream can return Nothing even for a
            ' listed name.
            If stream Is Nothing Then
                Throw New FileNotFoundException("Impossibile aprire risorsa: " & resourceName)
            End If

            ' UTF-8 is the default, but because detection is enabled, a byte order mark for
            ' another Unicode encoding takes precedence.
            Using reader As New StreamReader(stream, Encoding.UTF8, True)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Keeps only arguments of the form --key=value or --flag, plus the help aliases; anything else
    ''' is ignored. Keys are lower-cased and the dictionary also ignores case. A repeated key keeps
    ''' its last value.
    ''' </summary>
    Private Function ParseArguments(args As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each a As String In args
            If a Is Nothing Then Continue For

            Dim s As String = a.Trim()

            ' This comparison is exact, but "--HELP" still ends up as the key "help" through the
            ' generic --flag branch below.
            If s = "--help" OrElse s = "/?" OrElse s = "-h" Then
                d("help") = "1"
                Continue For
            End If

            If s.StartsWith("--", StringComparison.Ordinal) Then
                Dim noDash As String = s.Substring(2)
                ' Splits at the first equals sign, so values may contain more of them. Example:
                ' --connectionString="Data Source=.;Initial Catalog=BMDatabase" gives the key
                ' connectionstring and, after quote trimming, the value Data Source=.;Initial
                ' Catalog=BMDatabase.
                Dim pos As Integer = noDash.IndexOf("="c)
                If pos >= 0 Then
                    Dim key As String = noDash.Substring(0, pos).Trim().ToLowerInvariant()
                    Dim value As String = noDash.Substring(pos + 1).Trim()
                    ' Removes double quotes at both ends when the shell passes them through;
                    ' quotes inside the value stay.
                    value = value.Trim(""""c)
                    d(key) = value
                Else
                    ' A bare --flag is stored as "1". For a key normally read as a value, such as
                    ' --config, that "1" would be used as the value.
                    d(noDash.Trim().ToLowerInvariant()) = "1"
                End If
            End If
        Next

        Return d
    End Function

    Private Function GetArg(p As Dictionary(Of String, String), key As String) As String
        ' A required argument that is missing, or present but blank, raises ArgumentException
        ' naming the flag; Main maps this to exit code 1.
        If Not p.ContainsKey(key) OrElse p(key).Trim().Length = 0 Then
            Throw New ArgumentException("Parametro mancante: --" & key)
        End If
        Return p(key)
    End Function

    ''' <summary>
    ''' Missing, Nothing or blank values all yield the default. A real value is returned without
    ''' further trimming.
    ''' </summary>
    Private Function GetOptionalArg(p As Dictionary(Of String, String), key As String, defaultValue As String) As String
        If Not p.ContainsKey(key) Then Return defaultValue
        If p(key) Is Nothing Then Return defaultValue
        If p(key).Trim().Length = 0 Then Return defaultValue
        Return p(key)
    End Function

    ''' <summary>
    ''' Creates four covering indexes for the BM database in a single SqlCommand, so the script
    ''' contains no GO. Each IF creates its index only when the table exists, every listed column
    ''' exists (COL_LENGTH not null) and no index of that name is present; otherwise the step is
    ''' skipped without error. Statistics on the four tables are refreshed on every execution.
    ''' Errors are logged and rethrown so Main records the failure.
    ''' </summary>
    Private Sub CreaIndiciElencoArtPerCliente_Azienda(cn As SqlConnection)

        Try
            WriteLog("Creazione/verifica indici ElencoArtPerCliente per BMDatabase/Azienda.")

            ' When adding a column to one of these indexes, add a matching COL_LENGTH guard too.
            ' Otherwise the CREATE INDEX can fail on a database that lacks the column, instead of
            ' being skipped.
            Dim sql As String =
            "/* ============================================================" & vbLf &
            "   FidoGest Azienda / BMDatabase" & vbLf &
            "   Indici ottimizzazione ElencoArtPerCLiente" & vbLf &
            "   Esecuzione da DatabaseUpdater.exe" & vbLf &
            vbLf &
            "   Script interno idempotente:" & vbLf &
            "   - può essere eseguito più volte senza errore;" & vbLf &
            "   - gli indici vengono creati solo se mancanti;" & vbLf &
            "   - non usa GO perché viene eseguito tramite SqlCommand." & vbLf &
            "   ============================================================ */" & vbLf &
            vbLf &
            "/* ARTICOLI_CLIENTE" & vbLf &
            "   Supporta il filtro per cliente e il join puntuale per IDArticolo. */" & vbLf &
            "IF OBJECT_ID(N'dbo.ARTICOLI_CLIENTE', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDAnagrafica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDArticolo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'ID') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDMagazzino') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Abilita') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'CodArticoloASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Prezzo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'PrezzoScontatoASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDCodiceIVA') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Sconto1ASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Sconto2ASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Sconto3ASS') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.ARTICOLI_CLIENTE')" & vbLf &
            "      AND name = N'IX_BM_ARTICOLI_CLIENTE_Anagrafica_Articolo'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_BM_ARTICOLI_CLIENTE_Anagrafica_Articolo" & vbLf &
            "    ON dbo.ARTICOLI_CLIENTE" & vbLf &
            "    (" & vbLf &
            "        IDAnagrafica," & vbLf &
            "        IDArticolo" & vbLf &
            "    )" & vbLf &
            "    INCLUDE" & vbLf &
            "    (" & vbLf &
            "        ID," & vbLf &
            "        IDMagazzino," & vbLf &
            "        Abilita," & vbLf &
            "        CodArticoloASS," & vbLf &
            "        Prezzo," & vbLf &
            "        PrezzoScontatoASS," & vbLf &
            "        IDCodiceIVA," & vbLf &
            "        Sconto1ASS," & vbLf &
            "        Sconto2ASS," & vbLf &
            "        Sconto3ASS" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* TabListiniPrezzi" & vbLf &
            "   Supporta il recupero massivo del prezzo di listino per IDListino + IDArticolo. */" & vbLf &
            "IF OBJECT_ID(N'dbo.TabListiniPrezzi', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDListino') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDArticolo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'Prezzo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'PrezzoIvato') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDCodiceIva') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'sconto1') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'sconto2') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'sconto3') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.TabListiniPrezzi')" & vbLf &
            "      AND name = N'IX_BM_TabListiniPrezzi_Listino_Articolo'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_BM_TabListiniPrezzi_Listino_Articolo" & vbLf &
            "    ON dbo.TabListiniPrezzi" & vbLf &
            "    (" & vbLf &
            "        IDListino," & vbLf &
            "        IDArticolo" & vbLf &
            "    )" & vbLf &
            "    INCLUDE" & vbLf &
            "    (" & vbLf &
            "        Prezzo," & vbLf &
            "        PrezzoIvato," & vbLf &
            "        IDCodiceIva," & vbLf &
            "        sconto1," & vbLf &
            "        sconto2," & vbLf &
            "        sconto3" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* TabDocumenti" & vbLf &
            "   Supporta il filtro per cliente, tipo documento vendita e ordinamento per ultima data. */" & vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'IDAnagrafica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'TipoDocumento') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'DataDocumento') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'IDDocumento') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti')" & vbLf &
            "      AND name = N'IX_BM_TabDocumenti_UltimoPrezzoCliente'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_BM_TabDocumenti_UltimoPrezzoCliente" & vbLf &
            "    ON dbo.TabDocumenti" & vbLf &
            "    (" & vbLf &
            "        IDAnagrafica," & vbLf &
            "        TipoDocumento," & vbLf &
            "        DataDocumento DESC," & vbLf &
            "        IDDocumento DESC" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* TabDocumenti_Dettaglio" & vbLf &
            "   Supporta il recupero massivo dell'ultimo prezzo cliente per articolo." & vbLf &
            "   Versione BM: include Sconto4 e Sconto5 perché presenti nel database Azienda. */" & vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDAnagrafica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDarticolo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Scarica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDDocumento') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDRiga') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'PrezzoUnitario') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDCodiceIva') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto1') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto2') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto3') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto4') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto5') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDTipoDocumento') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti_Dettaglio')" & vbLf &
            "      AND name = N'IX_BM_Dettaglio_UltimoPrezzoCliente'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_BM_Dettaglio_UltimoPrezzoCliente" & vbLf &
            "    ON dbo.TabDocumenti_Dettaglio" & vbLf &
            "    (" & vbLf &
            "        IDAnagrafica," & vbLf &
            "        IDarticolo," & vbLf &
            "        Scarica," & vbLf &
            "        IDDocumento" & vbLf &
            "    )" & vbLf &
            "    INCLUDE" & vbLf &
            "    (" & vbLf &
            "        IDRiga," & vbLf &
            "        PrezzoUnitario," & vbLf &
            "        IDCodiceIva," & vbLf &
            "        Sconto1," & vbLf &
            "        Sconto2," & vbLf &
            "        Sconto3," & vbLf &
            "        Sconto4," & vbLf &
            "        Sconto5," & vbLf &
            "        IDTipoDocumento" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* Aggiornamento statistiche finale." & vbLf &
            "   Viene eseguito solo durante questo update una tantum, perché il richiamo" & vbLf &
            "   è registrato nella tabella dbo.DbSchemaUpdates. */" & vbLf &
            "IF OBJECT_ID(N'dbo.ARTICOLI_CLIENTE', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.ARTICOLI_CLIENTE;" & vbLf &
            "END;" & vbLf &
            vbLf &
            "IF OBJECT_ID(N'dbo.TabListiniPrezzi', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.TabListiniPrezzi;" & vbLf &
            "END;" & vbLf &
            vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.TabDocumenti;" & vbLf &
            "END;" & vbLf &
            vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.TabDocumenti_Dettaglio;" & vbLf &
            "END;"

            ' Runs as one batch with a 1200-second timeout covering every index build and
            ' statistics update together. Statements before a failing one stay applied, and on a
            ' retry their guards skip them.
            Using cmd As New SqlCommand(sql, cn)
                cmd.CommandTimeout = 1200
                cmd.ExecuteNonQuery()
            End Using

            WriteLog("Indici ElencoArtPerCliente per BMDatabase/Azienda completati.")

        Catch ex As Exception
            ' Rethrowing leaves Main's catch to close the tracking row with Esito = 0 and return
            ' ExitSqlError.
            WriteLog("Errore durante la creazione degli indici ElencoArtPerCliente per BMDatabase/Azienda: " & ex.ToString())
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Same structure as the BM method, but with AM-prefixed index names. The document-detail index
    ''' and its column guard leave out Sconto4 and Sconto5. Because index names differ per type, the
    ''' name checks never match indexes created by the other type's method.
    ''' </summary>
    Private Sub CreaIndiciElencoArtPerCliente_Autofficina(cn As SqlConnection)

        Try
            WriteLog("Creazione/verifica indici ElencoArtPerCliente per AMDatabase/Autofficina.")

            Dim sql As String =
            "/* ============================================================" & vbLf &
            "   FidoGest Autofficina / AMDatabase" & vbLf &
            "   Indici ottimizzazione ElencoArtPerCLiente" & vbLf &
            "   Esecuzione da DatabaseUpdater.exe" & vbLf &
            vbLf &
            "   Script interno idempotente:" & vbLf &
            "   - può essere eseguito più volte senza errore;" & vbLf &
            "   - gli indici vengono creati solo se mancanti;" & vbLf &
            "   - non usa GO perché viene eseguito tramite SqlCommand." & vbLf &
            "   ============================================================ */" & vbLf &
            vbLf &
            "/* ARTICOLI_CLIENTE" & vbLf &
            "   Supporta il filtro per cliente e il join puntuale per IDArticolo. */" & vbLf &
            "IF OBJECT_ID(N'dbo.ARTICOLI_CLIENTE', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDAnagrafica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDArticolo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'ID') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDMagazzino') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Abilita') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'CodArticoloASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Prezzo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'PrezzoScontatoASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDCodiceIVA') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Sconto1ASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Sconto2ASS') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'Sconto3ASS') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.ARTICOLI_CLIENTE')" & vbLf &
            "      AND name = N'IX_AM_ARTICOLI_CLIENTE_Anagrafica_Articolo'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_AM_ARTICOLI_CLIENTE_Anagrafica_Articolo" & vbLf &
            "    ON dbo.ARTICOLI_CLIENTE" & vbLf &
            "    (" & vbLf &
            "        IDAnagrafica," & vbLf &
            "        IDArticolo" & vbLf &
            "    )" & vbLf &
            "    INCLUDE" & vbLf &
            "    (" & vbLf &
            "        ID," & vbLf &
            "        IDMagazzino," & vbLf &
            "        Abilita," & vbLf &
            "        CodArticoloASS," & vbLf &
            "        Prezzo," & vbLf &
            "        PrezzoScontatoASS," & vbLf &
            "        IDCodiceIVA," & vbLf &
            "        Sconto1ASS," & vbLf &
            "        Sconto2ASS," & vbLf &
            "        Sconto3ASS" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* TabListiniPrezzi" & vbLf &
            "   Supporta il recupero massivo del prezzo di listino per IDListino + IDArticolo. */" & vbLf &
            "IF OBJECT_ID(N'dbo.TabListiniPrezzi', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDListino') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDArticolo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'Prezzo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'PrezzoIvato') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDCodiceIva') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'sconto1') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'sconto2') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'sconto3') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.TabListiniPrezzi')" & vbLf &
            "      AND name = N'IX_AM_TabListiniPrezzi_Listino_Articolo'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_AM_TabListiniPrezzi_Listino_Articolo" & vbLf &
            "    ON dbo.TabListiniPrezzi" & vbLf &
            "    (" & vbLf &
            "        IDListino," & vbLf &
            "        IDArticolo" & vbLf &
            "    )" & vbLf &
            "    INCLUDE" & vbLf &
            "    (" & vbLf &
            "        Prezzo," & vbLf &
            "        PrezzoIvato," & vbLf &
            "        IDCodiceIva," & vbLf &
            "        sconto1," & vbLf &
            "        sconto2," & vbLf &
            "        sconto3" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* TabDocumenti" & vbLf &
            "   Supporta il filtro per cliente, tipo documento vendita e ordinamento per ultima data. */" & vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'IDAnagrafica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'TipoDocumento') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'DataDocumento') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti', N'IDDocumento') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti')" & vbLf &
            "      AND name = N'IX_AM_TabDocumenti_UltimoPrezzoCliente'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_AM_TabDocumenti_UltimoPrezzoCliente" & vbLf &
            "    ON dbo.TabDocumenti" & vbLf &
            "    (" & vbLf &
            "        IDAnagrafica," & vbLf &
            "        TipoDocumento," & vbLf &
            "        DataDocumento DESC," & vbLf &
            "        IDDocumento DESC" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* TabDocumenti_Dettaglio" & vbLf &
            "   Supporta il recupero massivo dell'ultimo prezzo cliente per articolo." & vbLf &
            "   Versione AM: non include Sconto4 e Sconto5 perché non presenti in Autofficina. */" & vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDAnagrafica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDarticolo') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Scarica') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDDocumento') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDRiga') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'PrezzoUnitario') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDCodiceIva') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto1') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto2') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Sconto3') IS NOT NULL" & vbLf &
            "AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDTipoDocumento') IS NOT NULL" & vbLf &
            "AND NOT EXISTS" & vbLf &
            "(" & vbLf &
            "    SELECT 1" & vbLf &
            "    FROM sys.indexes" & vbLf &
            "    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti_Dettaglio')" & vbLf &
            "      AND name = N'IX_AM_Dettaglio_UltimoPrezzoCliente'" & vbLf &
            ")" & vbLf &
            "BEGIN" & vbLf &
            "    CREATE NONCLUSTERED INDEX IX_AM_Dettaglio_UltimoPrezzoCliente" & vbLf &
            "    ON dbo.TabDocumenti_Dettaglio" & vbLf &
            "    (" & vbLf &
            "        IDAnagrafica," & vbLf &
            "        IDarticolo," & vbLf &
            "        Scarica," & vbLf &
            "        IDDocumento" & vbLf &
            "    )" & vbLf &
            "    INCLUDE" & vbLf &
            "    (" & vbLf &
            "        IDRiga," & vbLf &
            "        PrezzoUnitario," & vbLf &
            "        IDCodiceIva," & vbLf &
            "        Sconto1," & vbLf &
            "        Sconto2," & vbLf &
            "        Sconto3," & vbLf &
            "        IDTipoDocumento" & vbLf &
            "    );" & vbLf &
            "END;" & vbLf &
            vbLf &
            "/* Aggiornamento statistiche finale." & vbLf &
            "   Viene eseguito solo durante questo update una tantum, perché il richiamo" & vbLf &
            "   è registrato nella tabella dbo.DbSchemaUpdates. */" & vbLf &
            "IF OBJECT_ID(N'dbo.ARTICOLI_CLIENTE', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.ARTICOLI_CLIENTE;" & vbLf &
            "END;" & vbLf &
            vbLf &
            "IF OBJECT_ID(N'dbo.TabListiniPrezzi', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.TabListiniPrezzi;" & vbLf &
            "END;" & vbLf &
            vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.TabDocumenti;" & vbLf &
            "END;" & vbLf &
            vbLf &
            "IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL" & vbLf &
            "BEGIN" & vbLf &
            "    UPDATE STATISTICS dbo.TabDocumenti_Dettaglio;" & vbLf &
            "END;"

            ' Same single-batch execution and timeout as the BM method; a partial failure is
            ' retried under the same guards.
            Using cmd As New SqlCommand(sql, cn)
                cmd.CommandTimeout = 1200
                cmd.ExecuteNonQuery()
            End Using

            WriteLog("Indici ElencoArtPerCliente per AMDatabase/Autofficina completati.")

        Catch ex As Exception
            ' Rethrown so Main records the failure in DbSchemaUpdates and returns ExitSqlError.
            WriteLog("Errore durante la creazione degli indici ElencoArtPerCliente per AMDatabase/Autofficina: " & ex.ToString())
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Printed for --help, /?, -h or an empty argument list, after which Main returns
    ''' ExitInvalidArguments. It writes to the console only, not to the log file.
    ''' </summary>
    Private Sub PrintUsage()
        Console.WriteLine("DatabaseUpdater - .NET Framework 4.7.2")
        Console.WriteLine()
        Console.WriteLine("Esempi:")
        Console.WriteLine("  DatabaseUpdater.exe --database=BM --versione=""VERSIONE_GESTIONALE""")
        Console.WriteLine("  DatabaseUpdater.exe --database=AM --versione=""VERSIONE_GESTIONALE""")
        Console.WriteLine("  DatabaseUpdater.exe --database=BM --config=""C:\Percorso\FidoGestAzienda.exe.Config""")
        Console.WriteLine("  DatabaseUpdater.exe --database=AM --config=""C:\Percorso\FidogestAutofficina.exe.Config""")
        Console.WriteLine("  DatabaseUpdater.exe --database=BM --config=""C:\Percorso\ConfigDB\connections.config""")
        Console.WriteLine("  DatabaseUpdater.exe --database=BM --server="".\SQLEXPRESS"" --catalog=""BMDatabase"" --auth=windows")
        Console.WriteLine("  DatabaseUpdater.exe --database=BM --connectionString=""Data Source=.\SQLEXPRESS;Initial Catalog=BMDatabase;Integrated Security=True;""")
        Console.WriteLine()
        Console.WriteLine("Parametri:")
        Console.WriteLine("  --database=BM|AM")
        Console.WriteLine("  --config=PERCORSO_CONFIG opzionale. Se omesso cerca:")
        Console.WriteLine("                           BM -> FidoGestAzienda.exe.Config")
        Console.WriteLine("                           AM -> FidogestAutofficina.exe.Config")
        Console.WriteLine("                           Supporta automaticamente configSource")
        Console.WriteLine("                           verso ConfigDB\connections.config.")
        Console.WriteLine("                           È accettato anche il percorso diretto")
        Console.WriteLine("                           di ConfigDB\connections.config.")
        Console.WriteLine("  --server=NOME_SERVER     fallback se non usa file config")
        Console.WriteLine("  --catalog=NOME_DATABASE  fallback se non usa file config")
        Console.WriteLine("  --auth=windows|sql       fallback se non usa file config")
        Console.WriteLine("  --user=UTENTE_SQL        richiesto solo con --auth=sql")
        Console.WriteLine("  --password=PASSWORD      richiesto solo con --auth=sql")
        Console.WriteLine("  --connectionString=...   alternativa esplicita")
        Console.WriteLine("  --versione=...           versione gestionale passata dal programma")
        Console.WriteLine("  --version=...            alias opzionale di --versione")
    End Sub

    ''' <summary>
    ''' Every message goes to the console and is appended to the log file. The file is opened and
    ''' closed on each call, so a locked or read-only file loses only the file copy while the run
    ''' continues.
    ''' </summary>
    Private Sub WriteLog(message As String)
        ' Local time with second resolution. Lines from one run share the separator written at the
        ' start of Main.
        Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & message
        Console.WriteLine(line)
        Try
            File.AppendAllText(LogFilePath, line & Environment.NewLine, Encoding.UTF8)
        Catch
            ' Log su file best effort
        End Try
    End Sub

End Module
