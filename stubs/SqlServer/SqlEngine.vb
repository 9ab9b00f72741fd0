' Stand-in for SQL Server, not the real product: runs the T-SQL that DatabaseUpdater and its
' scripts send, parsed with Microsoft.SqlServer.TransactSql.ScriptDom, against the in-memory
' catalog. What it does not implement fails with an error; it never succeeds silently.

Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>What one connection carries: its login, host and current database.</summary>
Public Class Session

    Public Property UserName As String = ""
    Public Property HostName As String = ""
    Public Property DatabaseName As String = "master"

End Class

''' <summary>
''' The outcome of one statement: a result set (Columns and Rows), a row count, or the error that
''' ended the batch.
''' </summary>
Public Class StatementResult

    Public Property Columns As List(Of String)
    Public Property Rows As List(Of Object())
    Public Property RowCount As Integer = -1
    Public Property [Error] As SqlError

End Class

''' <summary>
''' Holds the databases, shared by every connection while the process lives, and runs one batch
''' at a time. Each statement executed or refused prints one line.
''' </summary>
Public Class SqlEngine

    Public ReadOnly Property Databases As New ConcurrentDictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly gate As New Object()

    Public Sub New()
        ' Only master exists at start in this stub, while SQL Server always also has tempdb, model
        ' and msdb.
        Databases.TryAdd("master", New Database("master"))
    End Sub

    ''' <summary>
    ''' Creates a database and runs a script into it, split on GO lines as sqlcmd does. The first
    ''' error of the script is thrown.
    ''' </summary>
    Public Function CreateDatabase(name As String, Optional script As String = Nothing) As Database
        Dim db As New Database(name)
        If Not Databases.TryAdd(name, db) Then Throw New SqlError(1801, 16, "Database '" & name & "' already exists. Choose a different database name.")

        If script IsNot Nothing Then
            ' All GO batches of the script share one BatchRunner and stop together at the first
            ' error. In this stub SCOPE_IDENTITY therefore carries across GO, and no batch runs
            ' after a failed one or when any batch has a syntax error. sqlcmd sends each batch
            ' separately and by default goes on after a failed one, and SQL Server scopes
            ' SCOPE_IDENTITY to each batch.
            For Each result As StatementResult In Execute(New Session With {.DatabaseName = name}, script, Nothing, True)
                If result.Error IsNot Nothing Then Throw result.Error
            Next
        End If

        Return db
    End Function

    ''' <summary>
    ''' Parses and runs a batch in the session's database. The batch stops at its first error,
    ''' which is the last result. GO separators are accepted only when allowGo is set, since a
    ''' real server refuses them inside a batch.
    ''' </summary>
    Public Function Execute(session As Session, sql As String, parameters As IDictionary(Of String, Object), Optional allowGo As Boolean = False) As List(Of StatementResult)
        Dim runner As New BatchRunner(Databases(session.DatabaseName), session, parameters)

        Try
            Dim errors As IList(Of ParseError) = Nothing
            Dim script As TSqlScript = DirectCast(New TSql160Parser(True).Parse(New StringReader(sql), errors), TSqlScript)

            If errors.Count > 0 Then
                Dim near As String = Regex.Match(sql.Substring(Math.Min(errors(0).Offset, sql.Length)), "^[^\s;,()]*").Value
                ' Every parse error becomes error 102 in this stub, whereas SQL Server reports an
                ' unexpected keyword as error 156, "Incorrect syntax near the keyword".
                Throw New SqlError(102, 15, "Incorrect syntax near '" & near & "'.")
            End If

            If Not allowGo AndAlso script.Batches.Count > 1 Then
                Throw New SqlError(102, 15, "Incorrect syntax near 'GO'.")
            End If

            ' The lock makes batches from all connections run one after another in this stub,
            ' whereas SQL Server runs them concurrently under its own locking.
            SyncLock gate
                For Each batch As TSqlBatch In script.Batches
                    For Each statement As TSqlStatement In batch.Statements
                        runner.Run(statement)
                    Next
                Next
            End SyncLock

        Catch ex As SqlError
            ' Any error ends the rest of the batch in this stub. Under SQL Server's default
            ' settings, many statement-level errors such as 515 or 8152 fail only their statement,
            ' and the batch goes on.
            Console.WriteLine("[" & session.DatabaseName & "] rifiutata, errore " & ex.Number & ": " & ex.Message)
            runner.Results.Add(New StatementResult With {.Error = ex})
        End Try

        Return runner.Results
    End Function

End Class

''' <summary>Runs the statements of one batch; SCOPE_IDENTITY is scoped to it.</summary>
Friend Class BatchRunner

    Public ReadOnly Results As New List(Of StatementResult)
    Private ReadOnly db As Database
    Private ReadOnly session As Session
    Private ReadOnly parameters As IDictionary(Of String, Object)
    Private scopeIdentity As Object

    ''' <summary>A row seen by an expression: the column names and their values.</summary>
    Private Class RowView
        Public Names As List(Of String)
        Public Values As Object()
    End Class

    Public Sub New(db As Database, session As Session, parameters As IDictionary(Of String, Object))
        Me.db = db
        Me.session = session
        Me.parameters = If(parameters, New Dictionary(Of String, Object))
    End Sub

    Private Sub Report(text As String, Optional result As StatementResult = Nothing)
        Console.WriteLine("[" & db.Name & "] " & text)
        Results.Add(If(result, New StatementResult()))
    End Sub

    Public Sub Run(statement As TSqlStatement)
        If TypeOf statement Is IfStatement Then
            Dim s As IfStatement = DirectCast(statement, IfStatement)
            If Test(s.Predicate, Nothing).GetValueOrDefault() Then
                Run(s.ThenStatement)
            ElseIf s.ElseStatement IsNot Nothing Then
                Run(s.ElseStatement)
            End If
        ElseIf TypeOf statement Is BeginEndBlockStatement Then
            For Each inner As TSqlStatement In DirectCast(statement, BeginEndBlockStatement).StatementList.Statements
                Run(inner)
            Next
        ElseIf TypeOf statement Is CreateTableStatement Then
            CreateTable(DirectCast(statement, CreateTableStatement))
        ElseIf TypeOf statement Is CreateIndexStatement Then
            CreateIndex(DirectCast(statement, CreateIndexStatement))
        ElseIf TypeOf statement Is InsertStatement Then
            Insert(DirectCast(statement, InsertStatement).InsertSpecification)
        ElseIf TypeOf statement Is UpdateStatement Then
            Update(DirectCast(statement, UpdateStatement).UpdateSpecification)
        ElseIf TypeOf statement Is SelectStatement AndAlso DirectCast(statement, SelectStatement).Into Is Nothing Then
            Dim result As StatementResult = Query(DirectCast(statement, SelectStatement).QueryExpression)
            Report("SELECT: " & result.Rows.Count & " righe", result)
        ElseIf TypeOf statement Is UpdateStatisticsStatement Then
            Dim t As Table = FindTable(DirectCast(statement, UpdateStatisticsStatement).SchemaObjectName)
            If t Is Nothing Then
                Throw New SqlError(2706, 16, "Table '" & DirectCast(statement, UpdateStatisticsStatement).SchemaObjectName.BaseIdentifier.Value & "' does not exist.")
            End If
            ' No statistics are kept in this stub: the statement only checks that the table exists
            ' and prints a line, while SQL Server rebuilds the table's optimizer statistics.
            Report("statistiche aggiornate: dbo." & t.Name)
        Else
            Throw SqlError.Unsupported("l'istruzione " & statement.GetType().Name)
        End If
    End Sub

    Private Sub CreateTable(s As CreateTableStatement)
        Dim name As String = TableName(s.SchemaObjectName)

        If db.Tables.ContainsKey(name) Then
            Throw New SqlError(2714, 16, "There is already an object named '" & name & "' in the database.")
        End If

        Dim t As New Table With {.Name = name, .ObjectId = db.NewObjectId()}

        For Each definition As ColumnDefinition In s.Definition.ColumnDefinitions
            Dim c As New Column With {.Name = definition.ColumnIdentifier.Value, .Type = SqlType.FromReference(definition.DataType)}

            If definition.IdentityOptions IsNot Nothing Then
                c.Nullable = False
                c.IdentitySeed = If(definition.IdentityOptions.IdentitySeed Is Nothing, 1L, CLng(Eval(definition.IdentityOptions.IdentitySeed, Nothing)))
                c.IdentityIncrement = If(definition.IdentityOptions.IdentityIncrement Is Nothing, 1L, CLng(Eval(definition.IdentityOptions.IdentityIncrement, Nothing)))
            End If

            If definition.DefaultConstraint IsNot Nothing Then
                c.DefaultValue = definition.DefaultConstraint.Expression
            End If

            t.Columns.Add(c)

            For Each constraint As ConstraintDefinition In definition.Constraints
                If TypeOf constraint Is NullableConstraintDefinition Then
                    c.Nullable = DirectCast(constraint, NullableConstraintDefinition).Nullable
                Else
                    AddPrimaryKey(t, constraint, New List(Of String) From {c.Name})
                End If
            Next
        Next

        For Each constraint As ConstraintDefinition In s.Definition.TableConstraints
            Dim unique As UniqueConstraintDefinition = TryCast(constraint, UniqueConstraintDefinition)
            AddPrimaryKey(t, constraint, If(unique Is Nothing, Nothing, unique.Columns.Select(Function(c) ColumnName(c.Column)).ToList()))
        Next

        db.Tables.Add(name, t)
        Report("tabella creata: dbo." & name & " (" & String.Join(", ", t.Columns.Select(Function(c) c.Name)) & ")")
    End Sub

    ''' <summary>A PRIMARY KEY makes its columns NOT NULL and an index named after the constraint.</summary>
    Private Sub AddPrimaryKey(t As Table, constraint As ConstraintDefinition, columns As List(Of String))
        Dim key As UniqueConstraintDefinition = TryCast(constraint, UniqueConstraintDefinition)

        ' Only PRIMARY KEY is accepted here; a UNIQUE, CHECK or FOREIGN KEY constraint, which SQL
        ' Server supports, fails with error 50000 in this stub.
        If key Is Nothing OrElse Not key.IsPrimaryKey Then
            Throw SqlError.Unsupported("il vincolo " & constraint.GetType().Name)
        End If

        For Each columnName As String In columns
            t.Columns(ColumnIndex(t, columnName)).Nullable = False
        Next

        ' Each call adds one more primary-key index, whereas SQL Server refuses a second PRIMARY
        ' KEY on a table. An unnamed key gets PK__ plus the table name here, while SQL Server
        ' appends a generated suffix.
        t.Indexes.Add(New Index With {
            .Name = If(constraint.ConstraintIdentifier Is Nothing, "PK__" & t.Name, constraint.ConstraintIdentifier.Value),
            .KeyColumns = columns,
            .IsClustered = key.Clustered.GetValueOrDefault(True),
            .IsPrimaryKey = True
        })
    End Sub

    Private Sub CreateIndex(s As CreateIndexStatement)
        If s.Unique OrElse s.IndexOptions.Count > 0 OrElse s.FilterPredicate IsNot Nothing OrElse s.OnFileGroupOrPartitionScheme IsNot Nothing Then
            Throw SqlError.Unsupported("CREATE INDEX con UNIQUE, WITH, WHERE o ON filegroup")
        End If

        Dim t As Table = FindTable(s.OnName)
        Dim tableText As String = If(s.OnName.SchemaIdentifier Is Nothing, "", s.OnName.SchemaIdentifier.Value & ".") & s.OnName.BaseIdentifier.Value

        If t Is Nothing Then
            Throw New SqlError(1088, 16, "Cannot find the object """ & tableText & """ because it does not exist or you do not have permissions.")
        End If

        If t.Indexes.Any(Function(i) String.Equals(i.Name, s.Name.Value, StringComparison.OrdinalIgnoreCase)) Then
            Throw New SqlError(1913, 16, "The operation failed because an index or statistics with name '" & s.Name.Value & "' already exists on table '" & tableText & "'.")
        End If

        Dim index As New Index With {.Name = s.Name.Value, .IsClustered = s.Clustered.GetValueOrDefault(False)}

        For Each keyColumn As ColumnWithSortOrder In s.Columns
            Dim c As Column = IndexColumn(t, keyColumn.Column)
            If c.Type.IsMax Then
                Throw New SqlError(1919, 16, "Column '" & c.Name & "' in table '" & tableText & "' is of a type that is invalid for use as a key column in an index.")
            End If
            index.KeyColumns.Add(c.Name & If(keyColumn.SortOrder = SortOrder.Descending, " DESC", ""))
        Next

        For Each included As ColumnReferenceExpression In s.IncludeColumns
            index.IncludedColumns.Add(IndexColumn(t, included).Name)
        Next

        Dim clustered As Index = t.Indexes.FirstOrDefault(Function(i) i.IsClustered)
        If index.IsClustered AndAlso clustered IsNot Nothing Then
            Throw New SqlError(1902, 16, "Cannot create more than one clustered index on table '" & tableText & "'. Drop the existing clustered index '" & clustered.Name & "' before creating another.")
        End If

        t.Indexes.Add(index)
        Report("indice creato: " & index.Name & " su dbo." & t.Name & " (" & String.Join(", ", index.KeyColumns) & ")" &
               If(index.IncludedColumns.Count > 0, " INCLUDE (" & String.Join(", ", index.IncludedColumns) & ")", ""))
    End Sub

    Private Function IndexColumn(t As Table, reference As ColumnReferenceExpression) As Column
        Dim name As String = ColumnName(reference)
        Dim position As Integer = t.ColumnIndex(name)
        If position < 0 Then
            Throw New SqlError(1911, 16, "Column name '" & name & "' does not exist in the target table or view.")
        End If
        Return t.Columns(position)
    End Function

    Private Sub Insert(s As InsertSpecification)
        Dim source As ValuesInsertSource = TryCast(s.InsertSource, ValuesInsertSource)

        If source Is Nothing OrElse s.OutputClause IsNot Nothing OrElse s.TopRowFilter IsNot Nothing Then
            Throw SqlError.Unsupported("INSERT senza VALUES o con OUTPUT/TOP")
        End If

        Dim t As Table = TargetTable(s.Target)
        Dim targets As List(Of Integer)

        If s.Columns.Count > 0 Then
            targets = s.Columns.Select(Function(c) ColumnIndex(t, ColumnName(c))).ToList()
        Else
            targets = Enumerable.Range(0, t.Columns.Count).Where(Function(i) t.Columns(i).IdentitySeed Is Nothing).ToList()
        End If

        Dim newRows As New List(Of Object())
        Dim identity As Long? = t.CurrentIdentity

        For Each rowValue As RowValue In source.RowValues
            If rowValue.ColumnValues.Count > targets.Count Then
                Throw New SqlError(110, 15, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
            ElseIf rowValue.ColumnValues.Count < targets.Count Then
                Throw New SqlError(109, 15, "There are more columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.")
            End If

            Dim row(t.Columns.Count - 1) As Object
            Dim given(t.Columns.Count - 1) As Boolean

            For i As Integer = 0 To targets.Count - 1
                Dim c As Column = t.Columns(targets(i))
                If c.IdentitySeed IsNot Nothing Then
                    Throw New SqlError(544, 16, "Cannot insert explicit value for identity column in table '" & t.Name & "' when IDENTITY_INSERT is set to OFF.")
                End If
                row(targets(i)) = c.Type.Convert(Eval(rowValue.ColumnValues(i), Nothing))
                given(targets(i)) = True
            Next

            For i As Integer = 0 To t.Columns.Count - 1
                Dim c As Column = t.Columns(i)
                If c.IdentitySeed IsNot Nothing Then
                    ' In this stub a failed INSERT leaves CurrentIdentity unchanged, since it is
                    ' stored only after every row passes; SQL Server consumes identity values even
                    ' for rows that fail, leaving gaps.
                    identity = If(identity Is Nothing, c.IdentitySeed.Value, identity.Value + c.IdentityIncrement)
                    row(i) = c.Type.Convert(identity.Value)
                ElseIf Not given(i) AndAlso c.DefaultValue IsNot Nothing Then
                    row(i) = c.Type.Convert(Eval(c.DefaultValue, Nothing))
                End If
            Next

            ' Only NOT NULL is checked: a repeated primary-key value is stored here, where SQL
            ' Server would refuse it with error 2627.
            CheckNotNull(t, row, "INSERT")
            newRows.Add(row)
        Next

        t.Rows.AddRange(newRows)

        If identity IsNot Nothing AndAlso newRows.Count > 0 Then
            t.CurrentIdentity = identity
            scopeIdentity = CDec(identity.Value)
        End If

        Report("INSERT dbo." & t.Name & ": " & newRows.Count & " righe", New StatementResult With {.RowCount = newRows.Count})
    End Sub

    Private Sub Update(s As UpdateSpecification)
        If s.FromClause IsNot Nothing OrElse s.OutputClause IsNot Nothing OrElse s.TopRowFilter IsNot Nothing Then
            Throw SqlError.Unsupported("UPDATE con FROM, OUTPUT o TOP")
        End If

        Dim t As Table = TargetTable(s.Target)
        Dim changes As New List(Of KeyValuePair(Of Object(), Object()))

        Dim names As List(Of String) = t.Columns.Select(Function(c) c.Name).ToList()

        For Each row As Object() In t.Rows
            Dim view As New RowView With {.Names = names, .Values = row}

            If s.WhereClause Is Nothing OrElse Test(s.WhereClause.SearchCondition, view).GetValueOrDefault() Then
                Dim updated As Object() = DirectCast(row.Clone(), Object())

                For Each clause As SetClause In s.SetClauses
                    Dim assignment As AssignmentSetClause = TryCast(clause, AssignmentSetClause)
                    If assignment Is Nothing OrElse assignment.Column Is Nothing OrElse assignment.AssignmentKind <> AssignmentKind.Equals Then
                        Throw SqlError.Unsupported("SET diverso da colonna = valore")
                    End If

                    Dim position As Integer = ColumnIndex(t, ColumnName(assignment.Column))
                    If t.Columns(position).IdentitySeed IsNot Nothing Then
                        Throw New SqlError(8102, 16, "Cannot update identity column '" & t.Columns(position).Name & "'.")
                    End If
                    updated(position) = t.Columns(position).Type.Convert(Eval(assignment.NewValue, view))
                Next

                CheckNotNull(t, updated, "UPDATE")
                changes.Add(New KeyValuePair(Of Object(), Object())(row, updated))
            End If
        Next

        For Each change As KeyValuePair(Of Object(), Object()) In changes
            Array.Copy(change.Value, change.Key, change.Key.Length)
        Next

        Report("UPDATE dbo." & t.Name & ": " & changes.Count & " righe", New StatementResult With {.RowCount = changes.Count})
    End Sub

    Private Sub CheckNotNull(t As Table, row As Object(), operation As String)
        For i As Integer = 0 To t.Columns.Count - 1
            If row(i) Is Nothing AndAlso Not t.Columns(i).Nullable Then
                Throw New SqlError(515, 16, "Cannot insert the value NULL into column '" & t.Columns(i).Name & "', table '" & db.Name & ".dbo." & t.Name & "'; column does not allow nulls. " & operation & " fails.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' SELECT from no table, one table or sys.indexes, with an optional WHERE. A select list with
    ''' COUNT gives one row over the rows that pass the WHERE.
    ''' </summary>
    Private Function Query(expression As QueryExpression) As StatementResult
        Dim q As QuerySpecification = TryCast(expression, QuerySpecification)

        If q Is Nothing OrElse q.OrderByClause IsNot Nothing OrElse q.GroupByClause IsNot Nothing OrElse q.HavingClause IsNot Nothing OrElse
           q.TopRowFilter IsNot Nothing OrElse q.UniqueRowFilter = UniqueRowFilter.Distinct OrElse
           (q.FromClause IsNot Nothing AndAlso (q.FromClause.TableReferences.Count <> 1 OrElse Not TypeOf q.FromClause.TableReferences(0) Is NamedTableReference)) Then
            Throw SqlError.Unsupported("SELECT diversa da una SELECT semplice su una sola tabella")
        End If

        Dim source As New List(Of RowView)
        Dim sourceNames As List(Of String) = Nothing

        If q.FromClause Is Nothing Then
            source.Add(Nothing)
        Else
            Dim name As SchemaObjectName = DirectCast(q.FromClause.TableReferences(0), NamedTableReference).SchemaObject

            If name.SchemaIdentifier IsNot Nothing AndAlso name.SchemaIdentifier.Value.Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso
               name.BaseIdentifier.Value.Equals("indexes", StringComparison.OrdinalIgnoreCase) Then
                sourceNames = SystemIndexNames
                source.AddRange(SystemIndexes())
            Else
                Dim t As Table = TargetTable(q.FromClause.TableReferences(0))
                sourceNames = t.Columns.Select(Function(c) c.Name).ToList()
                source.AddRange(t.Rows.Select(Function(row) New RowView With {.Names = sourceNames, .Values = row}))
            End If
        End If

        If q.WhereClause IsNot Nothing Then
            source = source.Where(Function(row) Test(q.WhereClause.SearchCondition, row).GetValueOrDefault()).ToList()
        End If

        Dim result As New StatementResult With {.Columns = New List(Of String), .Rows = New List(Of Object())}
        Dim aggregate As Boolean = q.SelectElements.OfType(Of SelectScalarExpression)().Any(Function(e) IsCount(e.Expression))

        For Each element As SelectElement In q.SelectElements
            If TypeOf element Is SelectStarExpression AndAlso sourceNames IsNot Nothing AndAlso Not aggregate Then
                result.Columns.AddRange(sourceNames)
            ElseIf TypeOf element Is SelectScalarExpression Then
                Dim scalar As SelectScalarExpression = DirectCast(element, SelectScalarExpression)
                Dim column As ColumnReferenceExpression = TryCast(scalar.Expression, ColumnReferenceExpression)
                result.Columns.Add(If(scalar.ColumnName IsNot Nothing, scalar.ColumnName.Value, If(column IsNot Nothing, ColumnName(column), "")))
            Else
                Throw SqlError.Unsupported("l'elemento di SELECT " & element.GetType().Name)
            End If
        Next

        For Each row As RowView In If(aggregate, New List(Of RowView) From {Nothing}, source)
            Dim values As New List(Of Object)
            For Each element As SelectElement In q.SelectElements
                If TypeOf element Is SelectStarExpression Then
                    values.AddRange(row.Values)
                ElseIf aggregate AndAlso IsCount(DirectCast(element, SelectScalarExpression).Expression) Then
                    Dim argument As ScalarExpression = DirectCast(DirectCast(element, SelectScalarExpression).Expression, FunctionCall).Parameters(0)
                    Dim isStar As Boolean = TypeOf argument Is ColumnReferenceExpression AndAlso DirectCast(argument, ColumnReferenceExpression).ColumnType = ColumnType.Wildcard
                    values.Add(source.Where(Function(r) isStar OrElse Eval(argument, r) IsNot Nothing).Count())
                Else
                    ' With COUNT in the list, any other column reference reaches Eval with no row
                    ' and fails as error 207 in this stub, where SQL Server reports error 8120 for
                    ' a column outside an aggregate without GROUP BY.
                    values.Add(Eval(DirectCast(element, SelectScalarExpression).Expression, row))
                End If
            Next
            result.Rows.Add(values.ToArray())
        Next

        Return result
    End Function

    Private Shared Function IsCount(expression As ScalarExpression) As Boolean
        Return TypeOf expression Is FunctionCall AndAlso DirectCast(expression, FunctionCall).FunctionName.Value.Equals("COUNT", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>sys.indexes: a heap row (index_id 0, no name) for a table without a clustered index, then its indexes.</summary>
    Private Shared ReadOnly SystemIndexNames As New List(Of String) From {"object_id", "name", "index_id", "type_desc", "is_primary_key"}

    ''' <summary>
    ''' This sys.indexes has only object_id, name, index_id, type_desc and is_primary_key; selecting
    ''' any other column that SQL Server's view has fails here with error 207.
    ''' </summary>
    Private Function SystemIndexes() As IEnumerable(Of RowView)
        Dim rows As New List(Of RowView)

        For Each t As Table In db.Tables.Values
            Dim nextId As Integer = 2
            If Not t.Indexes.Any(Function(i) i.IsClustered) Then
                rows.Add(New RowView With {.Names = SystemIndexNames, .Values = New Object() {t.ObjectId, Nothing, 0, "HEAP", False}})
            End If
            For Each index As Index In t.Indexes
                Dim id As Integer = If(index.IsClustered, 1, nextId)
                If Not index.IsClustered Then nextId += 1
                rows.Add(New RowView With {.Names = SystemIndexNames, .Values = New Object() {t.ObjectId, index.Name, id, If(index.IsClustered, "CLUSTERED", "NONCLUSTERED"), index.IsPrimaryKey}})
            Next
        Next

        Return rows
    End Function

    ''' <summary>Three-valued logic: Nothing stands for UNKNOWN.</summary>
    Private Function Test(predicate As BooleanExpression, row As RowView) As Boolean?
        If TypeOf predicate Is BooleanBinaryExpression Then
            Dim b As BooleanBinaryExpression = DirectCast(predicate, BooleanBinaryExpression)
            Dim left As Boolean? = Test(b.FirstExpression, row)
            Dim right As Boolean? = Test(b.SecondExpression, row)
            If b.BinaryExpressionType = BooleanBinaryExpressionType.And Then
                If left = False OrElse right = False Then Return False
                If left Is Nothing OrElse right Is Nothing Then Return Nothing
                Return True
            End If
            If left = True OrElse right = True Then Return True
            If left Is Nothing OrElse right Is Nothing Then Return Nothing
            Return False
        ElseIf TypeOf predicate Is BooleanNotExpression Then
            Dim inner As Boolean? = Test(DirectCast(predicate, BooleanNotExpression).Expression, row)
            Return If(inner Is Nothing, Nothing, Not inner.Value)
        ElseIf TypeOf predicate Is BooleanParenthesisExpression Then
            Return Test(DirectCast(predicate, BooleanParenthesisExpression).Expression, row)
        ElseIf TypeOf predicate Is BooleanIsNullExpression Then
            Dim isNull As BooleanIsNullExpression = DirectCast(predicate, BooleanIsNullExpression)
            Return (Eval(isNull.Expression, row) Is Nothing) <> isNull.IsNot
        ElseIf TypeOf predicate Is ExistsPredicate Then
            ' The subquery runs without the outer row, so a reference to an outer column that its
            ' own table lacks fails with error 207 in this stub, unlike a correlated EXISTS in SQL
            ' Server.
            Return Query(DirectCast(predicate, ExistsPredicate).Subquery.QueryExpression).Rows.Count > 0
        ElseIf TypeOf predicate Is BooleanComparisonExpression Then
            Dim c As BooleanComparisonExpression = DirectCast(predicate, BooleanComparisonExpression)
            Dim order As Integer? = SqlType.Compare(Eval(c.FirstExpression, row), Eval(c.SecondExpression, row))
            If order Is Nothing Then Return Nothing
            Select Case c.ComparisonType
                Case BooleanComparisonType.Equals : Return order = 0
                Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : Return order <> 0
                Case BooleanComparisonType.GreaterThan : Return order > 0
                Case BooleanComparisonType.LessThan : Return order < 0
                Case BooleanComparisonType.GreaterThanOrEqualTo : Return order >= 0
                Case BooleanComparisonType.LessThanOrEqualTo : Return order <= 0
            End Select
        End If

        Throw SqlError.Unsupported("la condizione " & predicate.GetType().Name)
    End Function

    Private Function Eval(expression As ScalarExpression, row As RowView) As Object
        If TypeOf expression Is StringLiteral Then
            Return DirectCast(expression, StringLiteral).Value
        ElseIf TypeOf expression Is IntegerLiteral Then
            ' An integer literal beyond the int range becomes a Long here, whereas SQL Server
            ' types such a constant as decimal.
            Dim value As Long = Long.Parse(DirectCast(expression, IntegerLiteral).Value, CultureInfo.InvariantCulture)
            Return If(value >= Integer.MinValue AndAlso value <= Integer.MaxValue, CObj(CInt(value)), value)
        ElseIf TypeOf expression Is NumericLiteral Then
            Return Decimal.Parse(DirectCast(expression, NumericLiteral).Value, CultureInfo.InvariantCulture)
        ElseIf TypeOf expression Is NullLiteral Then
            Return Nothing
        ElseIf TypeOf expression Is VariableReference Then
            Dim name As String = DirectCast(expression, VariableReference).Name
            Dim key As String = parameters.Keys.FirstOrDefault(Function(k) k.Equals(name, StringComparison.OrdinalIgnoreCase))
            If key Is Nothing Then Throw New SqlError(137, 15, "Must declare the scalar variable """ & name & """.")
            Return parameters(key)
        ElseIf TypeOf expression Is ColumnReferenceExpression Then
            Dim name As String = ColumnName(DirectCast(expression, ColumnReferenceExpression))
            Dim position As Integer = If(row Is Nothing, -1, row.Names.FindIndex(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase)))
            If position < 0 Then Throw New SqlError(207, 16, "Invalid column name '" & name & "'.")
            Return row.Values(position)
        ElseIf TypeOf expression Is ParenthesisExpression Then
            Return Eval(DirectCast(expression, ParenthesisExpression).Expression, row)
        ElseIf TypeOf expression Is UnaryExpression AndAlso DirectCast(expression, UnaryExpression).UnaryExpressionType = UnaryExpressionType.Negative Then
            Dim value As Object = Eval(DirectCast(expression, UnaryExpression).Expression, row)
            If value Is Nothing Then Return Nothing
            If TypeOf value Is Integer Then Return -CInt(value)
            Return -SqlType.ToDecimal(value)
        ElseIf TypeOf expression Is ConvertCall AndAlso DirectCast(expression, ConvertCall).Style Is Nothing Then
            Dim c As ConvertCall = DirectCast(expression, ConvertCall)
            Return SqlType.FromReference(c.DataType).Convert(Eval(c.Parameter, row))
        ElseIf TypeOf expression Is CastCall Then
            Dim c As CastCall = DirectCast(expression, CastCall)
            Return SqlType.FromReference(c.DataType).Convert(Eval(c.Parameter, row))
        ElseIf TypeOf expression Is FunctionCall AndAlso DirectCast(expression, FunctionCall).CallTarget Is Nothing Then
            Return CallFunction(DirectCast(expression, FunctionCall), row)
        End If

        Throw SqlError.Unsupported("l'espressione " & expression.GetType().Name)
    End Function

    Private Function CallFunction(f As FunctionCall, row As RowView) As Object
        Dim arguments As List(Of Object) = f.Parameters.Select(Function(p) Eval(p, row)).ToList()

        Select Case f.FunctionName.Value.ToUpperInvariant()
            Case "OBJECT_ID"
                Dim t As Table = TableByText(CStr(arguments(0)))
                Dim typeWanted As String = If(arguments.Count > 1, CStr(arguments(1)), Nothing)
                If t Is Nothing OrElse (typeWanted IsNot Nothing AndAlso Not typeWanted.Trim().Equals("U", StringComparison.OrdinalIgnoreCase)) Then Return Nothing
                Return t.ObjectId
            Case "COL_LENGTH"
                Dim t As Table = TableByText(CStr(arguments(0)))
                If t Is Nothing OrElse arguments(1) Is Nothing Then Return Nothing
                Dim position As Integer = t.ColumnIndex(CStr(arguments(1)))
                If position < 0 Then Return Nothing
                Return t.Columns(position).Type.StorageLength()
            Case "SCOPE_IDENTITY"
                Return scopeIdentity
            Case "SYSDATETIME"
                Return DateTime.Now
            Case "HOST_NAME"
                Return session.HostName
            Case "SUSER_SNAME"
                Return session.UserName
        End Select

        Throw SqlError.Unsupported("la funzione " & f.FunctionName.Value)
    End Function

    ''' <summary>A name as OBJECT_ID takes it: [db.][schema.]name, brackets allowed, dbo only.</summary>
    Private Function TableByText(text As String) As Table
        If text Is Nothing Then Return Nothing

        Dim parts As String() = text.Split("."c).Select(Function(p) p.Trim().Trim("["c, "]"c)).ToArray()
        Dim table As Table = Nothing

        ' A three-part name works only for the current database here, while OBJECT_ID in SQL
        ' Server also resolves names in other databases.
        If parts.Length > 3 OrElse (parts.Length > 1 AndAlso Not parts(parts.Length - 2).Equals("dbo", StringComparison.OrdinalIgnoreCase)) OrElse
           (parts.Length = 3 AndAlso Not parts(0).Equals(db.Name, StringComparison.OrdinalIgnoreCase)) Then
            Return Nothing
        End If

        db.Tables.TryGetValue(parts(parts.Length - 1), table)
        Return table
    End Function

    Private Function TableName(name As SchemaObjectName) As String
        ' A name qualified with any database, even the current one, or with a schema other than
        ' dbo is refused with error 50000 in this stub. SQL Server accepts both.
        If name.DatabaseIdentifier IsNot Nothing OrElse
           (name.SchemaIdentifier IsNot Nothing AndAlso Not name.SchemaIdentifier.Value.Equals("dbo", StringComparison.OrdinalIgnoreCase)) Then
            Throw SqlError.Unsupported("lo schema o il database di " & name.BaseIdentifier.Value)
        End If
        Return name.BaseIdentifier.Value
    End Function

    Private Function FindTable(name As SchemaObjectName) As Table
        Dim table As Table = Nothing
        db.Tables.TryGetValue(TableName(name), table)
        Return table
    End Function

    Private Function TargetTable(reference As TableReference) As Table
        Dim named As NamedTableReference = TryCast(reference, NamedTableReference)
        If named Is Nothing Then Throw SqlError.Unsupported("la tabella " & reference.GetType().Name)

        Dim table As Table = FindTable(named.SchemaObject)
        If table Is Nothing Then
            Throw New SqlError(208, 16, "Invalid object name '" & String.Join(".", named.SchemaObject.Identifiers.Select(Function(i) i.Value)) & "'.")
        End If
        Return table
    End Function

    Private Function ColumnIndex(t As Table, name As String) As Integer
        Dim position As Integer = t.ColumnIndex(name)
        If position < 0 Then Throw New SqlError(207, 16, "Invalid column name '" & name & "'.")
        Return position
    End Function

    ''' <summary>
    ''' Only the last part of a column name is used, so table prefixes and aliases are ignored here.
    ''' A prefix naming some other table still matches, where SQL Server fails with error 4104.
    ''' </summary>
    Private Shared Function ColumnName(reference As ColumnReferenceExpression) As String
        Return reference.MultiPartIdentifier.Identifiers.Last().Value
    End Function

End Class
