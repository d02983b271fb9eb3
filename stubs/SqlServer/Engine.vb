' Stand-in for SQL Server (part of stubs/SqlServer): runs parsed T-SQL statements on SQLite for one session.
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>One database: a SQLite file, on which each session opens a connection of its own, and a cache of column types.</summary>
Public Class SqliteDb
    Shared ReadOnly All As New Dictionary(Of String, SqliteDb)(StringComparer.OrdinalIgnoreCase)
    Public Name As String, File As String
    ReadOnly Cols As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Shared Function PathOf(name As String) As String
        Dim link = Path.Combine(Engine.DataFolder, name.ToLowerInvariant() & ".link")
        If IO.File.Exists(link) Then Return IO.File.ReadAllText(link).Trim()
        Return Path.Combine(Engine.DataFolder, name.ToLowerInvariant() & ".db")
    End Function
    Shared Function Exists(name As String) As Boolean
        Return IO.File.Exists(PathOf(name))
    End Function

    Shared Function Open(name As String) As SqliteDb
        SyncLock All
            Dim d As SqliteDb = Nothing
            If All.TryGetValue(name, d) Then Return d
            d = New SqliteDb With {.Name = name, .File = PathOf(name)}
            All(name) = d
            Return d
        End SyncLock
    End Function

    ''' <summary>A connection for one session: as in SQL Server, a transaction of one session holds none of another's work.</summary>
    Function Connect() As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & File & ";Pooling=False;Default Timeout=30")
        c.Open()
        Funcs.Register(c)
        Using cmd = c.CreateCommand()
            cmd.CommandText = "PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL; PRAGMA recursive_triggers=OFF;" &
              "CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT);" &
              "CREATE TEMP VIEW information_schema_columns AS SELECT '" & name & "' AS table_catalog, 'dbo' AS table_schema, '' || m.name COLLATE TCI AS table_name, '' || p.name COLLATE TCI AS column_name, p.cid + 1 AS ordinal_position, '' || p.dflt_value AS column_default, CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END AS is_nullable, lower(trim(replace(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END, 'identity', ''))) AS data_type FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND m.name NOT LIKE '\_\_%' ESCAPE '\' AND m.name NOT LIKE 'sqlite%';" &
              "CREATE TEMP VIEW information_schema_tables AS SELECT '" & name & "' AS table_catalog, 'dbo' AS table_schema, '' || name COLLATE TCI AS table_name, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS table_type FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE '\_\_%' ESCAPE '\' AND name NOT LIKE 'sqlite%';" &
              "CREATE TEMP VIEW sysobjects AS SELECT rowid AS id, rowid AS object_id, '' || name COLLATE TCI AS name, (CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' WHEN 'index' THEN 'K' ELSE 'TR' END) COLLATE TCI AS xtype, (CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' WHEN 'index' THEN 'K' ELSE 'TR' END) COLLATE TCI AS type FROM sqlite_master WHERE name NOT LIKE '\_\_%' ESCAPE '\' UNION ALL SELECT -rowid, -rowid, '' || name, 'P', 'P' FROM __procs;" &
              "CREATE TEMP VIEW sysindexes AS SELECT '' || i.name COLLATE TCI AS name, t.rowid AS id, t.rowid AS object_id FROM sqlite_master i JOIN sqlite_master t ON t.type = 'table' AND t.name = i.tbl_name WHERE i.type = 'index';" &
              "CREATE TEMP VIEW sys_objects AS SELECT * FROM sysobjects;" &
              "CREATE TEMP VIEW sys_tables AS SELECT * FROM sysobjects WHERE xtype = 'U';" &
              "CREATE TEMP VIEW sys_procedures AS SELECT * FROM sysobjects WHERE xtype = 'P';" &
              "CREATE TEMP VIEW sys_indexes AS SELECT * FROM sysindexes;"
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    Shared Sub Drop(name As String)
        Dim f = PathOf(name)
        SyncLock All
            All.Remove(name)
        End SyncLock
        ' what the sessions that used it wrote goes into the file itself, as their connections may still stand
        Using c As New SqliteConnection("Data Source=" & f & ";Pooling=False")
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "PRAGMA wal_checkpoint(TRUNCATE)" : cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim link = Path.Combine(Engine.DataFolder, name.ToLowerInvariant() & ".link")
        If IO.File.Exists(link) Then IO.File.Delete(link) : Return
        For Each x In {f, f & "-wal", f & "-shm"}
            If IO.File.Exists(x) Then IO.File.Delete(x)
        Next
    End Sub

    Public Sub SchemaChanged()
        SyncLock Cols
            Cols.Clear()
        End SyncLock
    End Sub

    ''' <summary>Declared type of a table's column (as written in its CREATE TABLE), or Nothing.</summary>
    Public Function ColumnType(conn As SqliteConnection, table As String, col As String) As String
        Dim m As Dictionary(Of String, String) = Nothing
        SyncLock Cols
            If Not Cols.TryGetValue(table, m) Then
                m = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Using c = conn.CreateCommand()
                    c.CommandText = "SELECT name, type FROM pragma_table_info(@t)"
                    c.Parameters.AddWithValue("@t", table)
                    Using r = c.ExecuteReader()
                        While r.Read()
                            m(r.GetString(0)) = r.GetString(1).ToLowerInvariant()
                        End While
                    End Using
                End Using
                Cols(table) = m
            End If
        End SyncLock
        Dim t As String = Nothing
        m.TryGetValue(col, t)
        Return t
    End Function
End Class

Public Class ReturnSignal : Inherits Exception
    Public Value As Integer
End Class

''' <summary>The state of one client session, and the T-SQL statements it can run.</summary>
Public Class Engine
    Public Shared DataFolder As String
    Shared TranSeq As Long
    Public Db As SqliteDb, Conn As SqliteConnection, LoginDb As String
    Public Vars As New Dictionary(Of String, Object), VarTypes As New Dictionary(Of String, String)
    Public FmtOnly, Browse, NoCount As Boolean, DateFirst As Integer = 7, TranCount As Integer, TranOpen As Boolean, TranId As Long
    Dim Out As TdsWriter, InProc As Boolean, CurStmt As TSqlStatement, PendingEnv As String
    <ThreadStatic> Public Shared Current As Engine

    Public Shared Function Iso(d As Date) As String
        ' datetime keeps 1/300 s, as SQL Server stores it: a value reads back as it was written
        d = d.Date.AddTicks(CLng(Math.Round(d.TimeOfDay.Ticks * 0.00003, MidpointRounding.AwayFromZero) / 0.00003))
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
    End Function

    '---------------------------------------------------------------- session
    Public Sub Use(name As String, w As TdsWriter, Optional login As Boolean = False)
        Dim old = If(Db Is Nothing, "master", Db.Name)
        ' only CREATE DATABASE makes a database; master is always there
        If Not SqliteDb.Exists(name) AndAlso Not name.Equals("master", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Attach(name)
        If login Then LoginDb = name
        w.EnvChange(1, name, old)
        w.Message(5701, 0, "Changed database context to '" & name & "'.")
    End Sub

    ''' <summary>Makes database name the session's, on a connection of its own.</summary>
    Sub Attach(name As String)
        Dim d = SqliteDb.Open(name), c = d.Connect()
        If Conn IsNot Nothing Then Conn.Dispose()
        Db = d : Conn = c : TranOpen = False
    End Sub

    Public Sub Reset()
        RollbackAll()
        FmtOnly = False : Browse = False : NoCount = False : DateFirst = 7
        If Not String.Equals(Db.Name, LoginDb, StringComparison.OrdinalIgnoreCase) Then PendingEnv = Db.Name : Attach(LoginDb)
    End Sub

    Public Sub Close()
        RollbackAll()
        If Conn IsNot Nothing Then Conn.Dispose()
    End Sub

    Sub RollbackAll()
        If TranOpen Then Raw("ROLLBACK")
        TranOpen = False : TranCount = 0
    End Sub

    Sub Raw(sql As String)
        Using c = Conn.CreateCommand()
            c.CommandText = sql : c.ExecuteNonQuery()
        End Using
    End Sub

    Function Start() As TdsWriter
        Dim w As New TdsWriter
        If PendingEnv IsNot Nothing Then w.EnvChange(1, Db.Name, PendingEnv) : PendingEnv = Nothing
        Return w
    End Function

    '---------------------------------------------------------------- requests
    Public Function Batch(sql As String) As Byte()
        Dim w = Start()
        Vars.Clear() : VarTypes.Clear()
        Dim ok = Run(sql, w, False)
        w.Done(If(ok, 0, TdsWriter.DONE_ERROR), 0, 0)
        Return w.Ms.ToArray()
    End Function

    Public Function Rpc(d As Byte(), off As Integer) As Byte()
        Dim r As New TdsReader(d, off), w = Start()
        Dim nl = r.U16(), name As String
        If nl = &HFFFF Then
            Dim id = r.U16()
            name = If(id = 10, "sp_executesql", "procid " & id)
        Else
            name = Encoding.Unicode.GetString(r.Take(nl * 2))
        End If
        r.U16()
        Dim args As New List(Of (Name As String, Value As Object, Type As String))
        While r.Pos < d.Length AndAlso d(r.Pos) <> &H80 AndAlso d(r.Pos) <> &HFF
            Dim pn = r.BVar().ToLowerInvariant() : r.U8()
            Dim tn As String = Nothing, v = r.Param(tn)
            args.Add((pn, v, tn))
        End While
        Dim ok = True, ret = 0
        Vars.Clear() : VarTypes.Clear()
        If name = "sp_executesql" Then
            Dim saved = (FmtOnly, Browse, NoCount)
            For Each a In args.Skip(2)
                Vars(a.Name) = a.Value : VarTypes(a.Name) = a.Type
            Next
            ok = Run(CStr(args(0).Value), w, True)
            FmtOnly = saved.FmtOnly : Browse = saved.Browse : NoCount = saved.NoCount
        Else
            Current = Me : Out = w : InProc = True
            Try
                ret = ExecProc(name, args.Select(Function(a) (a.Name, a.Value)).ToList())
            Catch e As Exception
                ok = False : ReportError(e)
            End Try
        End If
        w.ReturnStatus(ret)
        w.Done(If(ok, 0, TdsWriter.DONE_ERROR), 0, 0, &HFE)
        Return w.Ms.ToArray()
    End Function

    Public Function TransactionManager(d As Byte(), off As Integer) As Byte()
        Dim r As New TdsReader(d, off), w = Start(), type = r.U16()
        Try
            Select Case type
                Case 5 : BeginTran(w)
                Case 7, 8
                    EndTran(w, type = 7)
                    r.BVar()
                    If r.Pos < d.Length AndAlso r.U8() = 1 Then BeginTran(w)
            End Select
            w.Done(0, 0, 0)
        Catch e As Exception
            Out = w : ReportError(e) : w.Done(TdsWriter.DONE_ERROR, 0, 0)
        End Try
        Return w.Ms.ToArray()
    End Function

    Sub BeginTran(w As TdsWriter)
        TranCount += 1 : TranId = Threading.Interlocked.Increment(TranSeq)
        w.EnvChangeBytes(8, BitConverter.GetBytes(TranId), New Byte() {})
    End Sub

    ''' <summary>
    ''' Before a write in a transaction: the session's SQLite transaction begins at its first write and
    ''' takes the write lock then, so until then it holds no lock, as reads under READ COMMITTED hold none.
    ''' </summary>
    Sub Writing()
        If TranCount > 0 AndAlso Not TranOpen Then Raw("BEGIN IMMEDIATE") : TranOpen = True
    End Sub

    Sub EndTran(w As TdsWriter, commit As Boolean)
        If TranCount = 0 Then Throw New SqlError(3902, "The " & If(commit, "COMMIT", "ROLLBACK") & " TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If commit Then
            TranCount -= 1
            If TranCount = 0 AndAlso TranOpen Then Raw("COMMIT") : TranOpen = False
        Else
            RollbackAll()
        End If
        If TranCount = 0 Then w.EnvChangeBytes(CByte(If(commit, 9, 10)), New Byte() {}, BitConverter.GetBytes(TranId))
    End Sub

    ''' <summary>Parses and runs a batch, writing its results; returns False after an error.</summary>
    Function Run(sql As String, w As TdsWriter, inProc As Boolean) As Boolean
        Current = Me : Out = w : Me.InProc = inProc
        Try
            For Each s In Parse(sql)
                CurStmt = s
                Exec(s)
            Next
            Return True
        Catch r As ReturnSignal
            Return True
        Catch e As Exception
            ReportError(e)
            Return False
        End Try
    End Function

    Sub ReportError(e As Exception)
        Dim n = If(TypeOf e Is SqlError, CType(e, SqlError).Number, 50000)
        If Debug Then Console.Error.WriteLine(e)
        Dim msg = e.Message
        If TypeOf e Is InvalidOperationException AndAlso msg.StartsWith("Must add values") AndAlso CurStmt IsNot Nothing Then
            Dim v = Enumerable.Range(CurStmt.FirstTokenIndex, CurStmt.LastTokenIndex - CurStmt.FirstTokenIndex + 1).Select(Function(i) CurStmt.ScriptTokenStream(i)).
                FirstOrDefault(Function(t) t.TokenType = TSqlTokenType.Variable AndAlso Not Vars.ContainsKey(t.Text.ToLowerInvariant()))
            n = 137 : msg = "Must declare the scalar variable """ & v?.Text & """."
        End If
        If TypeOf e Is SqliteException Then
            Dim m = e.Message.Substring(e.Message.IndexOf("'"c) + 1).TrimEnd("."c, "'"c), stmt = " (in: " & If(CurStmt Is Nothing, "", Translator.TokensOf(CurStmt)) & ")"
            If m.StartsWith("no such table: ") Then
                n = 208 : msg = "Invalid object name '" & m.Substring(15) & "'." & stmt
            ElseIf m.StartsWith("no such column: ") Then
                n = 207 : msg = "Invalid column name '" & m.Substring(16) & "'." & stmt
            ElseIf m.StartsWith("ambiguous column name: ") Then
                n = 209 : msg = "Ambiguous column name '" & m.Substring(23) & "'." & stmt
            ElseIf m.StartsWith("UNIQUE constraint failed") Then
                n = 2627 : msg = "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key (" & m.Substring(26) & ")." & stmt
            ElseIf m.StartsWith("CHECK constraint failed: tisguid") Then
                n = 8169 : msg = "Conversion failed when converting from a character string to uniqueidentifier." & stmt
            ElseIf m.StartsWith("CHECK constraint failed: tisdate") Then
                n = 241 : msg = "Conversion failed when converting date and/or time from character string." & stmt
            ElseIf m.StartsWith("NOT NULL constraint failed") Then
                n = 515 : msg = "Cannot insert the value NULL into column '" & m.Substring(28) & "'; column does not allow nulls. INSERT fails." & stmt
            Else
                msg = "SQL Server stand-in (SQLite): " & m & stmt
            End If
        End If
        Out.Message(n, 16, msg)
        Out.Done(TdsWriter.DONE_ERROR Or TdsWriter.DONE_MORE, 0, 0, If(InProc, &HFF, &HFD))
    End Sub

    Shared Function Parse(sql As String) As List(Of TSqlStatement)
        Dim errs As IList(Of ParseError) = Nothing
        Dim frag = CType(New TSql170Parser(True).Parse(New StringReader(sql), errs), TSqlScript)
        If errs.Count > 0 Then
            Dim e = errs(0)
            Throw New SqlError(102, "Incorrect syntax (line " & e.Line & ", column " & e.Column & "): " & e.Message)
        End If
        Return frag.Batches.SelectMany(Function(b) b.Statements).ToList()
    End Function

    Sub Done(curCmd As Integer, count As Long, Optional counted As Boolean = True)
        Out.Done(TdsWriter.DONE_MORE Or If(counted AndAlso Not NoCount, TdsWriter.DONE_COUNT, 0), curCmd, count, If(InProc, &HFF, &HFD))
    End Sub

    Shared Function Unsupported(s As TSqlFragment, Optional what As String = Nothing) As SqlError
        Return New SqlError(40000, "The SQL Server stand-in cannot run " & If(what, s.GetType().Name) & ": " & Translator.TokensOf(s))
    End Function

    Shared Function Q(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    '---------------------------------------------------------------- statements
    Sub Exec(s As TSqlStatement)
        Select Case True
            Case TypeOf s Is SelectStatement : ExecSelect(s)
            Case TypeOf s Is InsertStatement : ExecDml(s, &HC3)
            Case TypeOf s Is UpdateStatement : ExecDml(s, &HC5)
            Case TypeOf s Is DeleteStatement : ExecDml(s, &HC4)
            Case TypeOf s Is PredicateSetStatement
                Dim p = CType(s, PredicateSetStatement)
                If p.Options.HasFlag(SetOptions.FmtOnly) Then FmtOnly = p.IsOn
                If p.Options.HasFlag(SetOptions.NoBrowsetable) Then Browse = p.IsOn
                If p.Options.HasFlag(SetOptions.NoCount) Then NoCount = p.IsOn
            Case TypeOf s Is SetCommandStatement
                For Each c In CType(s, SetCommandStatement).Commands
                    Dim g = TryCast(c, GeneralSetCommand)
                    If g IsNot Nothing AndAlso g.CommandType = GeneralSetCommandType.DateFirst Then DateFirst = CInt(Eval(g.Parameter))
                    If g IsNot Nothing AndAlso g.CommandType = GeneralSetCommandType.DateFormat AndAlso Not Translator.TokensOf(g.Parameter).ToLowerInvariant().Contains("mdy") Then Throw Unsupported(s, "SET DATEFORMAT other than mdy")
                Next
            Case TypeOf s Is SetIdentityInsertStatement, TypeOf s Is SetTransactionIsolationLevelStatement, TypeOf s Is SetOnOffStatement, TypeOf s Is AlterTableConstraintModificationStatement
            Case TypeOf s Is UseStatement : Use(CType(s, UseStatement).DatabaseName.Value, Out)
            Case TypeOf s Is CreateDatabaseStatement : CreateDatabase(s)
            Case TypeOf s Is DropDatabaseStatement
                For Each n In CType(s, DropDatabaseStatement).Databases
                    If Not SqliteDb.Exists(n.Value) Then Throw New SqlError(3701, "Cannot drop the database '" & n.Value & "', because it does not exist or you do not have permission.")
                    If String.Equals(Db.Name, n.Value, StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(3702, "Cannot drop database """ & n.Value & """ because it is currently in use.")
                    SqliteDb.Drop(n.Value)
                Next
            Case TypeOf s Is BeginTransactionStatement : BeginTran(Out)
            Case TypeOf s Is CommitTransactionStatement : EndTran(Out, True)
            Case TypeOf s Is RollbackTransactionStatement : EndTran(Out, False)
            Case TypeOf s Is DeclareVariableStatement
                For Each d In CType(s, DeclareVariableStatement).Declarations
                    Dim n = d.VariableName.Value.ToLowerInvariant()
                    VarTypes(n) = Translator.TypeText(d.DataType)
                    Vars(n) = If(d.Value Is Nothing, Nothing, Eval(d.Value))
                Next
            Case TypeOf s Is SetVariableStatement
                Dim v = CType(s, SetVariableStatement), n = v.Variable.Name.ToLowerInvariant()
                If v.AssignmentKind <> AssignmentKind.Equals Then Throw Unsupported(s, "compound assignment")
                Vars(n) = Eval(v.Expression)
            Case TypeOf s Is IfStatement
                Dim i = CType(s, IfStatement)
                If EvalBool(i.Predicate) Then
                    Exec(i.ThenStatement)
                ElseIf i.ElseStatement IsNot Nothing Then
                    Exec(i.ElseStatement)
                End If
            Case TypeOf s Is WhileStatement
                Dim wh = CType(s, WhileStatement), n = 0
                While EvalBool(wh.Predicate)
                    n += 1 : If n > 1000000 Then Throw New SqlError(50000, "WHILE loop ran more than 1000000 times.")
                    Try
                        Exec(wh.Statement)
                    Catch b As BreakSignal
                        Exit While
                    End Try
                End While
            Case TypeOf s Is BreakStatement : Throw New BreakSignal
            Case TypeOf s Is BeginEndBlockStatement
                For Each x In CType(s, BeginEndBlockStatement).StatementList.Statements
                    Exec(x)
                Next
            Case TypeOf s Is ReturnStatement
                Dim r = CType(s, ReturnStatement)
                Throw New ReturnSignal With {.Value = If(r.Expression Is Nothing, 0, CInt(Eval(r.Expression)))}
            Case TypeOf s Is PrintStatement : Out.Message(0, 0, Convert.ToString(Eval(CType(s, PrintStatement).Expression)))
            Case TypeOf s Is RaiseErrorStatement
                Dim r = CType(s, RaiseErrorStatement), sev = CInt(Eval(r.SecondParameter))
                Dim msg = Convert.ToString(Eval(r.FirstParameter))
                If sev > 10 Then Throw New SqlError(50000, msg)
                Out.Message(50000, 0, msg)
            Case TypeOf s Is ProcedureStatementBody : StoreProc(s)
            Case TypeOf s Is DropProcedureStatement
                For Each o In CType(s, DropProcedureStatement).Objects
                    Run1("DELETE FROM __procs WHERE name = @n", ("@n", o.BaseIdentifier.Value))
                Next
            Case TypeOf s Is ExecuteStatement : ExecExecute(s)
            Case TypeOf s Is CreateTableStatement : CreateTable(s)
            Case TypeOf s Is AlterTableAddTableElementStatement : AlterAdd(s)
            Case TypeOf s Is AlterTableAlterColumnStatement : AlterColumn(s)
            Case TypeOf s Is AlterTableDropTableElementStatement
                Dim a = CType(s, AlterTableDropTableElementStatement)
                For Each e In a.AlterTableDropTableElements
                    If e.TableElementType <> TableElementType.Column Then Throw Unsupported(s)
                    Ddl("ALTER TABLE " & Q(a.SchemaObjectName.BaseIdentifier.Value) & " DROP COLUMN " & Q(e.Name.Value))
                Next
            Case TypeOf s Is CreateIndexStatement
                Dim c = CType(s, CreateIndexStatement)
                Ddl("CREATE " & If(c.Unique, "UNIQUE ", "") & "INDEX " & Q(c.Name.Value) & " ON " & Q(c.OnName.BaseIdentifier.Value) & " (" &
                    String.Join(", ", c.Columns.Select(Function(x) Q(x.Column.MultiPartIdentifier.Identifiers.Last().Value) & If(x.SortOrder = SortOrder.Descending, " DESC", ""))) & ")")
            Case TypeOf s Is DropIndexStatement
                For Each c In CType(s, DropIndexStatement).DropIndexClauses
                    Dim d1 = TryCast(c, DropIndexClause), d2 = TryCast(c, BackwardsCompatibleDropIndexClause)
                    Ddl("DROP INDEX " & Q(If(d1 IsNot Nothing, d1.Index.Value, d2?.Index.ChildIdentifier.Value)))
                Next
            Case TypeOf s Is DropTableStatement
                Dim d = CType(s, DropTableStatement)
                For Each o In d.Objects
                    Ddl("DROP TABLE " & If(d.IsIfExists, "IF EXISTS ", "") & Q(o.BaseIdentifier.Value))
                Next
            Case TypeOf s Is DropViewStatement
                For Each o In CType(s, DropViewStatement).Objects
                    Ddl("DROP VIEW " & Q(o.BaseIdentifier.Value))
                Next
            Case TypeOf s Is CreateViewStatement
                Dim v = CType(s, CreateViewStatement)
                Ddl("CREATE VIEW " & Q(v.SchemaObjectName.BaseIdentifier.Value) & " AS " & New Translator(Me, v.SelectStatement).Emit(v.SelectStatement))
            Case TypeOf s Is TruncateTableStatement
                Run1("DELETE FROM " & Q(CType(s, TruncateTableStatement).TableName.BaseIdentifier.Value))
            Case Else
                Throw Unsupported(s)
        End Select
    End Sub

    Class BreakSignal : Inherits Exception
    End Class

    Shared ReadOnly Debug As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_DEBUG") IsNot Nothing

    Function Cmd(sql As String) As SqliteCommand
        If Debug Then Console.Error.WriteLine("sqlite> " & sql)
        Dim c = Conn.CreateCommand()
        c.CommandText = sql
        For Each kv In Vars
            If sql.Contains(kv.Key, StringComparison.OrdinalIgnoreCase) Then c.Parameters.AddWithValue(kv.Key, If(kv.Value, DBNull.Value))
        Next
        Return c
    End Function

    Function Run1(sql As String, ParamArray ps() As (String, Object)) As Integer
        Writing()
        Using c = Cmd(sql)
            For Each p In ps
                c.Parameters.AddWithValue(p.Item1, If(p.Item2, DBNull.Value))
            Next
            Return c.ExecuteNonQuery()
        End Using
    End Function

    Sub Ddl(sql As String)
        Run1(sql) : Db.SchemaChanged()
    End Sub

    Function Eval(e As ScalarExpression) As Object
        Using c = Cmd("SELECT " & New Translator(Me, e).Emit(e))
            Dim v = c.ExecuteScalar()
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    Function EvalBool(p As BooleanExpression) As Boolean
        Dim a = p.FirstTokenIndex, toks = p.ScriptTokenStream
        Do While a > 0 AndAlso (toks(a - 1).TokenType = TSqlTokenType.WhiteSpace OrElse toks(a - 1).TokenType = TSqlTokenType.Exists)
            a -= 1
            If toks(a).TokenType = TSqlTokenType.Exists Then Exit Do
        Loop
        If toks(a).TokenType <> TSqlTokenType.Exists Then a = p.FirstTokenIndex
        Using c = Cmd("SELECT CASE WHEN " & New Translator(Me, p).EmitRange(a, p.LastTokenIndex) & " THEN 1 ELSE 0 END")
            Return CLng(c.ExecuteScalar()) = 1
        End Using
    End Function

    Sub ExecDml(s As TSqlStatement, curCmd As Integer)
        Dim sql = New Translator(Me, s).Emit(s)
        If FmtOnly Then Done(curCmd, 0, False) : Return
        Done(curCmd, Run1(sql))
    End Sub

    Sub ExecSelect(s As SelectStatement)
        If s.Into IsNot Nothing Then Throw Unsupported(s, "SELECT ... INTO")
        Dim t As New Translator(Me, s)
        Dim spec = Translator.FirstSpec(s.QueryExpression)
        If spec IsNot Nothing AndAlso spec.SelectElements.Any(Function(x) TypeOf x Is SelectSetVariable) Then
            t.SetVarMode = True
            Using c = Cmd(t.Emit(s)), r = c.ExecuteReader()
                While r.Read() : End While
            End Using
            Return
        End If
        Dim sql = t.Emit(s)
        Dim cols = Describe(sql, t, s.QueryExpression)
        Dim rows As New List(Of Object())
        If Not FmtOnly Then
            Using c = Cmd(sql), r = c.ExecuteReader()
                While r.Read()
                    Dim v(r.FieldCount - 1) As Object
                    r.GetValues(v) : rows.Add(v)
                End While
            End Using
        End If
        Output.Send(Out, cols, rows, Browse, FmtOnly)
        Done(&HC1, rows.Count)
    End Sub

    ''' <summary>Result columns of a query: declared types for table columns, inferred ones for expressions.</summary>
    Function Describe(sql As String, t As Translator, q As QueryExpression) As List(Of Col)
        Dim st As SQLitePCL.sqlite3_stmt = Nothing, cols As New List(Of Col), spec = Translator.FirstSpec(q)
        Dim rc = SQLitePCL.raw.sqlite3_prepare_v2(Conn.Handle, sql, st)
        If rc <> 0 Then Throw New SqliteException("SQLite Error " & rc & ": '" & SQLitePCL.raw.sqlite3_errmsg(Conn.Handle).utf8_to_string() & "'.", rc)
        Try
            Dim n = SQLitePCL.raw.sqlite3_column_count(st)
            Dim els = If(spec Is Nothing OrElse spec.SelectElements.Any(Function(x) TypeOf x Is SelectStarExpression) OrElse spec.SelectElements.Count <> n, Nothing, spec.SelectElements)
            Dim starTypes = If(els Is Nothing AndAlso spec IsNot Nothing AndAlso spec.SelectElements.Any(Function(x) TypeOf x Is SelectStarExpression), t.SelectTypes(spec), Nothing)
            If starTypes IsNot Nothing AndAlso starTypes.Count <> n Then starTypes = Nothing
            For i = 0 To n - 1
                Dim c As New Col With {.Name = SQLitePCL.raw.sqlite3_column_name(st, i).utf8_to_string(), .Type = Nothing}
                Dim tbl = SQLitePCL.raw.sqlite3_column_table_name(st, i).utf8_to_string()
                Dim decl = SQLitePCL.raw.sqlite3_column_decltype(st, i).utf8_to_string()
                If decl = "" Then decl = Nothing
                If els IsNot Nothing Then
                    Dim e = TryCast(els(i), SelectScalarExpression)
                    Dim ex As ScalarExpression = e?.Expression
                    While TypeOf ex Is ParenthesisExpression : ex = DirectCast(ex, ParenthesisExpression).Expression : End While
                    c.Name = If(e?.ColumnName?.Value, If(TypeOf ex Is ColumnReferenceExpression, DirectCast(ex, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value, ""))
                    If decl Is Nothing AndAlso e IsNot Nothing Then decl = t.ColType(q, i)
                ElseIf decl Is Nothing AndAlso starTypes IsNot Nothing Then
                    decl = starTypes(i)
                End If
                If tbl IsNot Nothing Then
                    Dim orig = SQLitePCL.raw.sqlite3_column_origin_name(st, i).utf8_to_string(), dt As String = Nothing, coll As String = Nothing
                    Dim nn, pk, ai As Integer
                    SQLitePCL.raw.sqlite3_table_column_metadata(Conn.Handle, Nothing, tbl, orig, dt, coll, nn, pk, ai)
                    c.BaseTable = tbl : c.BaseColumn = orig : c.Nullable = nn = 0 : c.IsKey = pk <> 0 : c.Identity = ai <> 0
                Else
                    c.IsExpr = True
                    If els Is Nothing AndAlso spec IsNot Nothing AndAlso Not spec.SelectElements.Any(Function(x) TypeOf x Is SelectStarExpression) AndAlso Not spec.SelectElements.OfType(Of SelectScalarExpression)().Any(Function(x) String.Equals(x.ColumnName?.Value, c.Name, StringComparison.OrdinalIgnoreCase)) Then c.Name = ""
                End If
                If decl IsNot Nothing Then Output.SetType(c, decl)
                If c.Identity Then c.Nullable = False
                cols.Add(c)
            Next
        Finally
            SQLitePCL.raw.sqlite3_finalize(st)
        End Try
        Return cols
    End Function

    '---------------------------------------------------------------- databases and DDL
    Sub CreateDatabase(s As CreateDatabaseStatement)
        Dim name = s.DatabaseName.Value
        If SqliteDb.Exists(name) Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
        If s.AttachMode <> AttachMode.None Then
            Dim f = s.FileGroups.SelectMany(Function(g) g.FileDeclarations).SelectMany(Function(d) d.Options).OfType(Of FileNameFileDeclarationOption)().FirstOrDefault()
            If f Is Nothing Then Throw Unsupported(s, "CREATE DATABASE ... FOR ATTACH without FILENAME")
            Dim file = CType(f.OSFileName, StringLiteral).Value
            If Not IO.File.Exists(file) Then Throw New SqlError(5120, "Unable to open the physical file """ & file & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
            IO.File.WriteAllText(Path.Combine(DataFolder, name.ToLowerInvariant() & ".link"), Path.GetFullPath(file))
        End If
        SqliteDb.Open(name).Connect().Dispose()
    End Sub

    Function ColumnDef(cd As ColumnDefinition, Optional soleIdentityPk As Boolean = False, Optional pk As Boolean = False) As String
        Dim type = Translator.TypeText(cd.DataType).Replace("(max)", "(-1)"), b = Translator.Base(type)
        Dim s = Q(cd.ColumnIdentifier.Value) & " "
        If cd.ComputedColumnExpression IsNot Nothing Then Return s & "AS (" & New Translator(Me, cd.ComputedColumnExpression).Emit(cd.ComputedColumnExpression) & ")"
        If cd.IdentityOptions IsNot Nothing AndAlso soleIdentityPk Then Return s & "INTEGER PRIMARY KEY AUTOINCREMENT"
        s &= type & If(cd.IdentityOptions IsNot Nothing, " identity", "")
        If (pk OrElse cd.Constraints.OfType(Of NullableConstraintDefinition)().Any(Function(x) Not x.Nullable)) AndAlso cd.IdentityOptions Is Nothing Then s &= " NOT NULL"
        If cd.Constraints.OfType(Of UniqueConstraintDefinition)().Any(Function(x) Not x.IsPrimaryKey) Then s &= " UNIQUE"
        If cd.DefaultConstraint IsNot Nothing Then s &= " DEFAULT (" & New Translator(Me, cd.DefaultConstraint.Expression).Emit(cd.DefaultConstraint.Expression) & ")"
        If b = "uniqueidentifier" Then s &= " CHECK (tisguid(" & Q(cd.ColumnIdentifier.Value) & "))"
        If Translator.IsDate(b) Then s &= " CHECK (tisdate(" & Q(cd.ColumnIdentifier.Value) & "))"
        Return s & Translator.CollationFor(b)
    End Function

    Sub CreateTable(s As CreateTableStatement)
        Dim name = s.SchemaObjectName.BaseIdentifier.Value, def = s.Definition
        If name.StartsWith("#") Then Throw Unsupported(s, "temporary tables")
        Dim pkCols As New List(Of String), lines As New List(Of String)
        For Each cd In def.ColumnDefinitions
            If cd.Constraints.OfType(Of UniqueConstraintDefinition)().Any(Function(x) x.IsPrimaryKey) Then pkCols.Add(cd.ColumnIdentifier.Value)
        Next
        For Each tc In def.TableConstraints.OfType(Of UniqueConstraintDefinition)().Where(Function(x) x.IsPrimaryKey)
            pkCols.AddRange(tc.Columns.Select(Function(c) c.Column.MultiPartIdentifier.Identifiers.Last().Value))
        Next
        Dim idPk = pkCols.Count = 1 AndAlso def.ColumnDefinitions.Any(Function(c) c.IdentityOptions IsNot Nothing AndAlso String.Equals(c.ColumnIdentifier.Value, pkCols(0), StringComparison.OrdinalIgnoreCase))
        For Each cd In def.ColumnDefinitions
            Dim isPk = pkCols.Contains(cd.ColumnIdentifier.Value, StringComparer.OrdinalIgnoreCase)
            lines.Add(ColumnDef(cd, idPk AndAlso isPk, isPk))
        Next
        If pkCols.Count > 0 AndAlso Not idPk Then lines.Add("PRIMARY KEY (" & String.Join(", ", pkCols.Select(AddressOf Q)) & ")")
        For Each tc In def.TableConstraints.OfType(Of UniqueConstraintDefinition)().Where(Function(x) Not x.IsPrimaryKey)
            lines.Add("UNIQUE (" & String.Join(", ", tc.Columns.Select(Function(c) Q(c.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
        Next
        Ddl("CREATE TABLE " & Q(name) & " (" & vbLf & "  " & String.Join("," & vbLf & "  ", lines) & vbLf & ")")
        For Each cd In def.ColumnDefinitions.Where(Function(c) c.IdentityOptions IsNot Nothing AndAlso Not idPk)
            IdentityTrigger(name, cd.ColumnIdentifier.Value)
        Next
    End Sub

    Sub IdentityTrigger(table As String, col As String)
        Ddl("CREATE TRIGGER " & Q("__identity_" & table & "_" & col) & " AFTER INSERT ON " & Q(table) & " WHEN NEW." & Q(col) & " IS NULL BEGIN UPDATE " & Q(table) &
            " SET " & Q(col) & " = (SELECT IFNULL(MAX(" & Q(col) & "), 0) + 1 FROM " & Q(table) & ") WHERE rowid = NEW.rowid; END")
    End Sub

    Sub AlterAdd(s As AlterTableAddTableElementStatement)
        Dim table = s.SchemaObjectName.BaseIdentifier.Value
        For Each cd In s.Definition.ColumnDefinitions
            Ddl("ALTER TABLE " & Q(table) & " ADD COLUMN " & ColumnDef(cd))
            If cd.IdentityOptions IsNot Nothing Then IdentityTrigger(table, cd.ColumnIdentifier.Value)
        Next
        For Each tc In s.Definition.TableConstraints
            If TypeOf tc Is ForeignKeyConstraintDefinition OrElse TypeOf tc Is CheckConstraintDefinition Then Continue For
            Dim uc = TryCast(tc, UniqueConstraintDefinition)
            If uc IsNot Nothing Then
                Dim cols = uc.Columns.Select(Function(c) Q(c.Column.MultiPartIdentifier.Identifiers.Last().Value)).ToList()
                If Not uc.IsPrimaryKey Then
                    Ddl("CREATE UNIQUE INDEX " & Q(If(uc.ConstraintIdentifier?.Value, "UQ_" & table & "_" & cols.Count)) & " ON " & Q(table) & " (" & String.Join(", ", cols) & ")")
                    Continue For
                End If
                For Each c In cols
                    EditColumn(table, c.Trim(""""c), Function(line) If(line.Contains(" NOT NULL"), line, line & " NOT NULL"))
                Next
                Rebuild(table, Function(sql) sql.Substring(0, sql.LastIndexOf(")"c)).TrimEnd() & "," & vbLf & "  PRIMARY KEY (" & String.Join(", ", cols) & ")" & vbLf & ")")
                Continue For
            End If
            Dim dc = TryCast(tc, DefaultConstraintDefinition)
            If dc Is Nothing Then Throw Unsupported(s, "ALTER TABLE ADD " & tc.GetType().Name)
            Dim e = " DEFAULT (" & New Translator(Me, dc.Expression).Emit(dc.Expression) & ")"
            EditColumn(table, dc.Column.Value, Function(line) Text.RegularExpressions.Regex.Replace(line, DefaultRx, "") & e)
        Next
    End Sub

    Sub AlterColumn(s As AlterTableAlterColumnStatement)
        Dim opt = s.AlterTableAlterColumnOption
        If s.DataType Is Nothing OrElse (opt <> AlterTableAlterColumnOption.NoOptionDefined AndAlso opt <> AlterTableAlterColumnOption.Null AndAlso opt <> AlterTableAlterColumnOption.NotNull) Then Throw Unsupported(s, "this ALTER COLUMN")
        Dim cd As New ColumnDefinition With {.ColumnIdentifier = s.ColumnIdentifier, .DataType = s.DataType}
        If opt = AlterTableAlterColumnOption.NotNull Then cd.Constraints.Add(New NullableConstraintDefinition With {.Nullable = False})
        Dim newDef = ColumnDef(cd)
        EditColumn(s.SchemaObjectName.BaseIdentifier.Value, s.ColumnIdentifier.Value, Function(line) newDef & Text.RegularExpressions.Regex.Match(line, DefaultRx).Value)
    End Sub

    Const DefaultRx = " DEFAULT \((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!))\)"

    ''' <summary>Changes one column's line of a table's CREATE TABLE text in the schema (type, nullability, default).</summary>
    Sub EditColumn(table As String, col As String, change As Func(Of String, String))
        Dim sql As String
        Using c = Conn.CreateCommand()
            c.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @t COLLATE NOCASE"
            c.Parameters.AddWithValue("@t", table)
            sql = TryCast(c.ExecuteScalar(), String)
        End Using
        If sql Is Nothing Then Throw New SqlError(4902, "Cannot find the object """ & table & """ because it does not exist or you do not have permissions.")
        Dim m = Text.RegularExpressions.Regex.Match(sql, "[(,]\s*(" & Text.RegularExpressions.Regex.Escape(Q(col)) & " )", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New SqlError(4924, "ALTER TABLE ALTER COLUMN failed because column '" & col & "' does not exist in table '" & table & "'.")
        Dim a = m.Groups(1).Index, e = a, depth = 0, quoted = False
        Do While e < sql.Length
            Dim ch = sql(e)
            If ch = "'"c Then quoted = Not quoted
            If Not quoted Then
                If ch = "("c Then depth += 1
                If ch = ")"c Then depth -= 1
                If depth < 0 OrElse (depth = 0 AndAlso ch = ","c) Then Exit Do
            End If
            e += 1
        Loop
        sql = sql.Substring(0, a) & change(sql.Substring(a, e - a).Trim()) & If(sql(e) = ")"c, vbLf, "") & sql.Substring(e)
        Writing()
        Dim v = CLng(New SqliteCommand("PRAGMA schema_version", Conn).ExecuteScalar())
        Raw("PRAGMA writable_schema=ON")
        Try
            Using c = Conn.CreateCommand()
                c.CommandText = "UPDATE sqlite_master SET sql = @s WHERE type = 'table' AND name = @t COLLATE NOCASE"
                c.Parameters.AddWithValue("@s", sql) : c.Parameters.AddWithValue("@t", table)
                c.ExecuteNonQuery()
            End Using
            Raw("PRAGMA schema_version=" & (v + 1))
        Finally
            Raw("PRAGMA writable_schema=RESET")
        End Try
        Db.SchemaChanged()
    End Sub

    ''' <summary>Recreates a table from a changed CREATE TABLE text, keeping its rows, indexes and triggers.</summary>
    Sub Rebuild(table As String, change As Func(Of String, String))
        Dim sql As String = Nothing, extra As New List(Of String)
        Using c = Conn.CreateCommand()
            c.CommandText = "SELECT type, sql, name FROM sqlite_master WHERE tbl_name = @t COLLATE NOCASE AND sql IS NOT NULL"
            c.Parameters.AddWithValue("@t", table)
            Using r = c.ExecuteReader()
                While r.Read()
                    If r.GetString(0) = "table" Then sql = r.GetString(1) : table = r.GetString(2) Else extra.Add(r.GetString(1))
                End While
            End Using
        End Using
        Dim head = "CREATE TABLE " & Q(table)
        Ddl(change(sql).Replace(head, "CREATE TABLE ""__rebuild"""))
        Ddl("INSERT INTO ""__rebuild"" SELECT * FROM " & Q(table) & "; DROP TABLE " & Q(table) & "; ALTER TABLE ""__rebuild"" RENAME TO " & Q(table))
        For Each x In extra
            Ddl(x)
        Next
    End Sub

    '---------------------------------------------------------------- procedures
    Sub StoreProc(s As ProcedureStatementBody)
        Dim name = s.ProcedureReference.Name.BaseIdentifier.Value
        Dim text = Translator.TokensOf(s)
        If TypeOf s Is CreateProcedureStatement AndAlso CLng(New SqliteCommand("SELECT COUNT(*) FROM __procs WHERE name = '" & name.Replace("'", "''") & "'", Conn).ExecuteScalar()) > 0 Then
            Throw New SqlError(2714, "There is already an object named '" & name & "' in the database.")
        End If
        Run1("INSERT OR REPLACE INTO __procs (name, body) VALUES (@n, @b)", ("@n", name), ("@b", text))
    End Sub

    Sub ExecExecute(s As ExecuteStatement)
        Dim spec = s.ExecuteSpecification
        Dim strs = TryCast(spec.ExecutableEntity, ExecutableStringList)
        If strs IsNot Nothing Then
            Dim sql = String.Join("", strs.Strings.Select(Function(x) Convert.ToString(Eval(x))))
            For Each x In Parse(sql)
                Exec(x)
            Next
            Return
        End If
        Dim p = CType(spec.ExecutableEntity, ExecutableProcedureReference)
        If p.ProcedureReference.ProcedureReference Is Nothing Then Throw Unsupported(s, "EXEC of a procedure in a variable")
        Dim args = p.Parameters.Select(Function(a) (If(a.Variable?.Name.ToLowerInvariant(), ""), Eval(a.ParameterValue))).ToList()
        Dim ret = ExecProc(p.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value, args)
        If spec.Variable IsNot Nothing Then Vars(spec.Variable.Name.ToLowerInvariant()) = CLng(ret)
    End Sub

    Function ExecProc(name As String, args As List(Of (Name As String, Value As Object))) As Integer
        Dim body As String
        Using c = Conn.CreateCommand()
            c.CommandText = "SELECT body FROM __procs WHERE name = @n"
            c.Parameters.AddWithValue("@n", name)
            body = TryCast(c.ExecuteScalar(), String)
        End Using
        If body Is Nothing Then
            If name.Equals("sp_addextendedproperty", StringComparison.OrdinalIgnoreCase) Then Return 0
            If name.Equals("sp_rename", StringComparison.OrdinalIgnoreCase) Then
                Dim obj = CStr(args(0).Value), newName = CStr(args(1).Value), kind = If(args.Count > 2, CStr(args(2).Value), "")
                If kind.Equals("COLUMN", StringComparison.OrdinalIgnoreCase) Then
                    Dim parts = obj.Split("."c)
                    Ddl("ALTER TABLE " & Q(parts(parts.Length - 2).Trim("[]".ToCharArray())) & " RENAME COLUMN " & Q(parts.Last().Trim("[]".ToCharArray())) & " TO " & Q(newName))
                Else
                    Ddl("ALTER TABLE " & Q(obj.Split("."c).Last().Trim("[]".ToCharArray())) & " RENAME TO " & Q(newName))
                End If
                Return 0
            End If
            Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        End If
        Dim proc = CType(Parse(body)(0), ProcedureStatementBody)
        Dim savedVars = Vars, savedTypes = VarTypes
        Vars = New Dictionary(Of String, Object) : VarTypes = New Dictionary(Of String, String)
        Try
            For i = 0 To proc.Parameters.Count - 1
                Dim pp = proc.Parameters(i), pn = pp.VariableName.Value.ToLowerInvariant()
                VarTypes(pn) = Translator.TypeText(pp.DataType)
                Dim idx = args.FindIndex(Function(a) a.Name = pn)
                If idx < 0 AndAlso i < args.Count AndAlso args(i).Name = "" Then idx = i
                If idx >= 0 Then
                    Vars(pn) = args(idx).Value
                ElseIf pp.Value IsNot Nothing Then
                    Vars(pn) = Eval(pp.Value)
                Else
                    Throw New SqlError(201, "Procedure or function '" & name & "' expects parameter '" & pp.VariableName.Value & "', which was not supplied.")
                End If
            Next
            Dim wasInProc = InProc : InProc = True
            Try
                For Each st In proc.StatementList.Statements
                    Exec(st)
                Next
            Catch r As ReturnSignal
                Return r.Value
            Finally
                InProc = wasInProc
            End Try
            Return 0
        Finally
            Vars = savedVars : VarTypes = savedTypes
        End Try
    End Function
End Class
