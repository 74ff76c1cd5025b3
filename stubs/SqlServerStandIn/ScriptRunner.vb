' A stand-in for SQL Server: the SQLite database, the scripts, stored procedures and statements.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>An error that reaches the client as an ERROR token (SqlException).</summary>
Public Class SqlError
    Inherits Exception
    Public Number As Integer, Severity As Integer, ProcName As String
    Public Sub New(msg As String, Optional number As Integer = 50000, Optional severity As Integer = 16, Optional procName As String = "")
        MyBase.New(msg)
        Me.Number = number : Me.Severity = severity : Me.ProcName = procName
    End Sub
End Class

Public Class StoredProc
    Public Name As String
    Public Params As New List(Of ProcParam)
    Public Body As List(Of String)
End Class

Public Class ProcParam
    Public Name As String, TypeName As String, DefaultExpr As String, IsOutput As Boolean
End Class

''' <summary>The database: one SQLite file per server, built from the scripts; runs batches and procedures.</summary>
Public Class ScriptRunner
    Implements IDisposable

    Public ReadOnly SyncRoot As New Object()
    Public ReadOnly Procs As New Dictionary(Of String, StoredProc)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Rewriter As New SqlRewriter()
    Public ReadOnly LoadErrors As New List(Of String)
    Private ReadOnly conn As SqliteConnection
    Private ReadOnly dbFile As String
    Private ReadOnly typeHints As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly bigIdentity As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly tableTypes As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private columnTypes As Dictionary(Of String, String)
    Private rowVersion As Long = 2000

    Public Sub New(scriptsFolder As String)
        dbFile = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N") & ".db")
        conn = New SqliteConnection("Data Source=" & dbFile & ";Pooling=False")
        conn.Open()
        conn.CreateFunction("rv_next", Function() NextRowVersion(), False)
        ' SQL Server's usual collation: case and trailing blanks do not count
        conn.CreateCollation("SQLSERVER", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        NonQuery("PRAGMA journal_mode=MEMORY; PRAGMA synchronous=OFF;")
        Rewriter.ColumnType = Function(n) If(typeHints.ContainsKey(n), typeHints(n), ColumnTypeByName(n))
        If scriptsFolder IsNot Nothing Then LoadScripts(scriptsFolder)
    End Sub

    Private Function NextRowVersion() As Byte()
        rowVersion += 1
        Dim b = BitConverter.GetBytes(rowVersion) : Array.Reverse(b)
        Return b
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock SyncRoot
            conn.Dispose()
            Try : File.Delete(dbFile) : Catch : End Try
        End SyncLock
    End Sub

    Private Sub NonQuery(sql As String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#Region " Scripts"
    Private Sub LoadScripts(folder As String)
        Dim files = Directory.GetFiles(folder, "*.sql").OrderBy(Function(f) Path.GetFileName(f), StringComparer.Ordinal)
        For Each f In files
            Dim text = File.ReadAllText(f)
            For Each m As Match In Regex.Matches(text, "^\s*--#TYPE\s+(\S+)\s+(.+?)\s*$", RegexOptions.Multiline)
                typeHints(m.Groups(1).Value) = m.Groups(2).Value
            Next
            For Each batch In Regex.Split(text, "^\s*GO\s*;?\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If SqlRewriter.Join(SqlRewriter.Lex(batch).Where(Function(t) t.Kind <> TokKind.Space)).Trim() = "" Then Continue For
                Try
                    RunScriptBatch(batch)
                Catch ex As Exception
                    Dim msg = Path.GetFileName(f) & ": " & ex.Message & " in: " & Left(batch.Trim(), 200)
                    LoadErrors.Add(msg)
                    Console.Error.WriteLine("SqlServerStandIn script error: " & msg)
                End Try
            Next
        Next
        ' ROWVERSION columns: a new database-wide value on every insert and update
        For Each t In TableNames()
            For Each kv In TableColumns(t)
                Dim u = kv.Value.ToUpperInvariant()
                If u = "ROWVERSION" Then
                    For Each ev In {"INSERT", "UPDATE"}
                        NonQuery(String.Format("CREATE TRIGGER ""rv_{0}_{1}_{2}"" AFTER {0} ON ""{1}"" BEGIN UPDATE ""{1}"" SET ""{2}"" = rv_next() WHERE rowid = NEW.rowid; END", ev, t, kv.Key))
                    Next
                End If
            Next
        Next
    End Sub

    Private Sub RunScriptBatch(batch As String)
        Dim toks = SqlRewriter.Lex(batch).Where(Function(t) t.Kind <> TokKind.Space).ToList()
        Dim k = If(toks(0).Is_("CREATE"), 1, 0)
        If k > 0 AndAlso toks(k).Is_("PROCEDURE") Then
            DefineProc(batch)
        ElseIf k > 0 AndAlso toks(k).Is_("FUNCTION") Then
            DefineFunction(batch)
        Else
            If k > 0 AndAlso toks(k).Is_("TABLE") Then batch = SqlRewriter.TableDdl(batch, bigIdentity)
            NonQuery(Rewriter.Rewrite(batch))
            tableTypes.Clear() : columnTypes = Nothing
        End If
    End Sub

    ''' <summary>Header tokens up to the top-level AS: name and parameter list.</summary>
    Private Function SplitHeader(batch As String, ByRef name As String, ByRef paramText As String, ByRef afterAs As String) As Boolean
        Dim toks = SqlRewriter.Lex(batch)
        Dim i = SqlRewriter.NextTok(toks, 0)
        i = SqlRewriter.NextTok(toks, i + 1) ' CREATE PROCEDURE|FUNCTION
        i = SqlRewriter.NextTok(toks, i + 1)
        name = toks(i).Text
        Dim d = 0, j = i + 1
        While j < toks.Count
            If toks(j).Kind = TokKind.LParen Then d += 1
            If toks(j).Kind = TokKind.RParen Then d -= 1
            If d = 0 AndAlso toks(j).Is_("AS") Then Exit While
            j += 1
        End While
        paramText = SqlRewriter.Join(toks.GetRange(i + 1, j - i - 1)).Trim()
        afterAs = SqlRewriter.Join(toks.GetRange(j + 1, toks.Count - j - 1)).Trim()
        Return True
    End Function

    Private Shared Function ParseParams(text As String) As List(Of ProcParam)
        Dim r As New List(Of ProcParam)
        If text.StartsWith("(") AndAlso text.EndsWith(")") Then text = text.Substring(1, text.Length - 2)
        For Each p In SqlRewriter.SplitTop(text, TokKind.Comma)
            If p = "" Then Continue For
            Dim m = Regex.Match(p, "^(@\w+)\s+(\w+(?:\s*\([^)]*\))?)\s*(?:=\s*(.*?))?\s*(OUTPUT)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New SqlError("Cannot parse parameter: " & p)
            r.Add(New ProcParam With {.Name = m.Groups(1).Value, .TypeName = m.Groups(2).Value,
                  .DefaultExpr = If(m.Groups(3).Success AndAlso m.Groups(3).Value <> "", m.Groups(3).Value, Nothing), .IsOutput = m.Groups(4).Success})
        Next
        Return r
    End Function

    Private Sub DefineProc(batch As String)
        Dim name = "", ptext = "", body = ""
        SplitHeader(batch, name, ptext, body)
        Dim sp As New StoredProc With {.Name = name, .Params = ParseParams(ptext)}
        sp.Body = SqlRewriter.SplitTop(body, TokKind.Semi)
        Procs(name) = sp
    End Sub

    Private Sub DefineFunction(batch As String)
        Dim name = "", ptext = "", body = ""
        SplitHeader(batch, name, ptext, body)
        Dim m = Regex.Match(ptext, "^(.*)\bRETURNS\s+(.+?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Throw New SqlError("CREATE FUNCTION " & name & ": RETURNS not found")
        Dim fn As New SqlFunction With {.Name = name, .IsTable = m.Groups(2).Value.Trim().Equals("TABLE", StringComparison.OrdinalIgnoreCase)}
        For Each p In ParseParams(m.Groups(1).Value.Trim())
            fn.ParamNames.Add(p.Name) : fn.ParamTypes.Add(p.TypeName)
        Next
        body = Regex.Replace(body.Trim(), "^RETURN\s*", "", RegexOptions.IgnoreCase).Trim().TrimEnd(";"c)
        If Not body.StartsWith("(") Then body = "(" & body & ")"
        fn.Body = Rewriter.Rewrite(body)
        Rewriter.Functions(name) = fn
    End Sub
#End Region

#Region " Column types"
    Private Function TableNames(Optional withViews As Boolean = False) As List(Of String)
        Dim r As New List(Of String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT name FROM sqlite_master WHERE type IN ('table', '" & If(withViews, "view", "table") & "') AND name NOT LIKE 'sqlite_%' ORDER BY type"
            Using rd = cmd.ExecuteReader()
                While rd.Read() : r.Add(rd.GetString(0)) : End While
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Declared types of a table's columns (PRAGMA table_info keeps "(18,4)").</summary>
    Private Function TableColumns(table As String) As Dictionary(Of String, String)
        Dim r As Dictionary(Of String, String) = Nothing
        If tableTypes.TryGetValue(table, r) Then Return r
        r = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "PRAGMA table_info(""" & table.Replace("""", """""") & """)"
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim col = rd.GetString(1), typ = If(rd.IsDBNull(2), "", rd.GetString(2))
                    If typ.Equals("INTEGER", StringComparison.OrdinalIgnoreCase) Then typ = If(bigIdentity.Contains(col), "BIGINT", "INT")
                    r(col) = typ
                End While
            End Using
        End Using
        tableTypes(table) = r
        Return r
    End Function

    Private Function ColumnTypeByName(name As String) As String
        If columnTypes Is Nothing Then
            columnTypes = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each t In TableNames(True) ' tables first, then views
                Try
                    For Each kv In TableColumns(t)
                        If Not columnTypes.ContainsKey(kv.Key) AndAlso kv.Value <> "" Then columnTypes(kv.Key) = kv.Value
                    Next
                Catch ex As SqliteException ' a view that does not compile
                End Try
            Next
        End If
        Dim r As String = Nothing
        columnTypes.TryGetValue(name, r)
        Return r
    End Function

    Public Shared Function ParseType(name As String, declared As String) As ColumnInfo
        Dim m = Regex.Match(If(declared, "").Trim().ToUpperInvariant(), "^(\w+)\s*(?:\(\s*(MAX|\d+)\s*(?:,\s*(\d+))?\s*\))?")
        If Not m.Success Then Return Nothing
        Dim c As New ColumnInfo With {.Name = name, .Length = 4000}
        Dim n = If(m.Groups(2).Success, If(m.Groups(2).Value = "MAX", -1, CInt(Math.Min(CLng(m.Groups(2).Value), Integer.MaxValue))), 0)
        If n > 8000 Then n = -1
        Select Case m.Groups(1).Value
            Case "INT", "INTEGER" : c.SqlType = "INT"
            Case "BIGINT", "SMALLINT", "TINYINT", "BIT", "DATETIME" : c.SqlType = m.Groups(1).Value
            Case "REAL" : c.SqlType = "FLOAT"
            Case "DECIMAL"
                c.SqlType = "DECIMAL" : c.Precision = If(n > 0, n, 18) : c.Scale = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
            ' An NVARCHAR with no length is given 4000 here, where SQL Server takes 1 in a
            ' declaration and 30 in CAST or CONVERT.
            Case "NVARCHAR" : c.SqlType = "NVARCHAR" : c.Length = If(n <> 0, n, 4000)
            Case "TEXT" : c.SqlType = "NVARCHAR" : c.Length = -1
            Case "BLOB" : c.SqlType = "VARBINARY" : c.Length = -1
            Case "ROWVERSION" : c.SqlType = "BINARY" : c.Length = 8
            Case Else : Return Nothing
        End Select
        Return c
    End Function

    ''' <summary>Result column type: table column read directly, --#TYPE hint, same-named table column, else values.</summary>
    Private Function ResultColumn(name As String, baseTable As String, baseColumn As String, rows As List(Of Object()), ord As Integer) As ColumnInfo
        Dim c As ColumnInfo = Nothing
        If name.Length > 128 Then name = ""     ' an unaliased expression: SQL Server sends no name
        If Not String.IsNullOrEmpty(baseTable) AndAlso Not String.IsNullOrEmpty(baseColumn) Then
            Dim typ As String = Nothing
            If TableColumns(baseTable).TryGetValue(baseColumn, typ) Then c = ParseType(name, typ)
        End If
        If c Is Nothing AndAlso typeHints.ContainsKey(name) Then c = ParseType(name, typeHints(name))
        If c Is Nothing Then c = ParseType(name, ColumnTypeByName(name))
        If c IsNot Nothing Then Return c
        c = New ColumnInfo With {.Name = name, .SqlType = "NVARCHAR", .Length = -1}
        Dim kind = ""
        For Each r In rows
            Dim v = r(ord)
            If TypeOf v Is Long Then
                If kind = "" OrElse kind = "INT" Then kind = If(CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue, "BIGINT", "INT")
            ElseIf TypeOf v Is Double Then
                If kind <> "NVARCHAR" AndAlso kind <> "VARBINARY" Then kind = "FLOAT"
            ElseIf TypeOf v Is String Then
                kind = "NVARCHAR"
            ElseIf TypeOf v Is Byte() Then
                kind = "VARBINARY"
            End If
        Next
        If kind <> "" Then c.SqlType = kind
        Return c
    End Function
#End Region

#Region " Execution"
    ''' <summary>Runs a SQL batch or sp_executesql text with the given variables.</summary>
    Public Sub RunText(sql As String, vars As Dictionary(Of String, Object), w As TdsWriter, inRpc As Boolean)
        RunInTransaction(Sub() RunList(SqlRewriter.SplitTop(sql, TokKind.Semi), vars, w, If(inRpc, &HFF, &HFD), ""))
    End Sub

    ''' <summary>Runs a stored procedure; returns its RETURN status. Output values are left in vars.</summary>
    Public Function RunProc(sp As StoredProc, vars As Dictionary(Of String, Object), w As TdsWriter) As Integer
        Dim status = 0
        RunInTransaction(
            Sub()
                Dim given As New Dictionary(Of String, Object)(vars, StringComparer.OrdinalIgnoreCase)
                vars.Clear()
                For Each p In sp.Params
                    Dim v As Object = Nothing
                    If given.TryGetValue(p.Name, v) Then
                        vars(p.Name) = Coerce(v, p.TypeName)
                        given.Remove(p.Name)
                    ElseIf p.DefaultExpr IsNot Nothing Then
                        vars(p.Name) = Scalar("SELECT " & p.DefaultExpr, vars)
                    ElseIf p.IsOutput Then
                        vars(p.Name) = DBNull.Value
                    Else
                        Throw New SqlError(String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", sp.Name, p.Name), 201, 16, sp.Name)
                    End If
                Next
                If given.Count > 0 Then Throw New SqlError(String.Format("{0} is not a parameter for procedure {1}.", given.Keys.First(), sp.Name), 8145, 16, sp.Name)
                status = RunList(sp.Body, vars, w, &HFF, sp.Name)
            End Sub)
        Return status
    End Function

    ''' <summary>
    ''' Each batch or procedure call runs in one SQLite transaction that is rolled back whole on any
    ''' error, unlike SQL Server in autocommit mode, where statements that already finished stay
    ''' committed.
    ''' </summary>
    Private Sub RunInTransaction(work As Action)
        NonQuery("BEGIN")
        Try
            work()
            NonQuery("COMMIT")
        Catch
            NonQuery("ROLLBACK")
            Throw
        End Try
    End Sub

    Private Class ReturnSignal
        Inherits Exception
        Public Status As Integer
    End Class

    ''' <summary>Runs a statement list; returns the RETURN status (0 by default).</summary>
    Private Function RunList(stmts As List(Of String), vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer, procName As String) As Integer
        Try
            For Each s In stmts
                RunStatement(s, vars, w, doneToken, procName)
            Next
        Catch r As ReturnSignal
            Return r.Status
        End Try
        Return 0
    End Function

    Private Shared ReadOnly StmtStarts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SET", "SELECT", "INSERT", "UPDATE", "DELETE", "RAISERROR", "RETURN", "DECLARE", "IF", "WITH"}

    ''' <summary>Runs one statement: DECLARE, SET, IF, RAISERROR, RETURN or a SQLite statement.</summary>
    Private Sub RunStatement(s As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer, procName As String)
        Dim toks = SqlRewriter.Lex(s)
        Dim i = SqlRewriter.NextTok(toks, 0)
        If i >= toks.Count Then Return
        Dim first = toks(i).Text.ToUpperInvariant()
        Dim rest = Function(k As Integer) SqlRewriter.Join(toks.Skip(k)).Trim()
        Select Case first
            Case "IF"
                ' Only the one statement after the condition is handled; ELSE and BEGIN...END
                ' blocks, which SQL Server accepts, are not recognised here.
                Dim d = 0, j = i + 1
                While j < toks.Count
                    If toks(j).Kind = TokKind.LParen Then d += 1
                    If toks(j).Kind = TokKind.RParen Then d -= 1
                    If d = 0 AndAlso toks(j).Kind = TokKind.Ident AndAlso StmtStarts.Contains(toks(j).Text) Then Exit While
                    j += 1
                End While
                If j >= toks.Count Then Throw New SqlError("IF without a statement: " & s, 156, 15, procName)
                Dim cond = SqlRewriter.Join(toks.GetRange(i + 1, j - i - 1))
                If Truth(Scalar("SELECT CASE WHEN (" & cond & ") THEN 1 ELSE 0 END", vars)) Then RunStatement(rest(j), vars, w, doneToken, procName)
            Case "DECLARE"
                For Each part In SqlRewriter.SplitTop(rest(i + 1), TokKind.Comma)
                    Dim m = Regex.Match(part, "^(@\w+)\s+(\w+(?:\s*\([^)]*\))?)\s*(?:=\s*(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    If Not m.Success Then Throw New SqlError("Cannot parse DECLARE: " & part, 102, 15, procName)
                    vars(m.Groups(1).Value) = If(m.Groups(3).Success, Coerce(Scalar("SELECT " & m.Groups(3).Value, vars), m.Groups(2).Value), DBNull.Value)
                Next
            Case "SET"
                ' Only SET @variable = expression is handled, and the value is stored without the
                ' conversion to the declared type that SQL Server applies; session options such as
                ' SET NOCOUNT ON end in an error here.
                Dim v = SqlRewriter.NextTok(toks, i + 1)
                Dim eq = SqlRewriter.NextTok(toks, v + 1)
                vars(toks(v).Text) = Scalar("SELECT " & rest(eq + 1), vars)
            Case "RAISERROR"
                ' Every RAISERROR throws and ends the statement list, whatever its severity, and
                ' arguments after the severity are not substituted into the message; in SQL Server
                ' severity 10 or lower is only an informational message, and a higher one does not
                ' by itself stop the procedure.
                Dim argText = rest(i + 1)
                If argText.StartsWith("(") Then argText = argText.Substring(1, argText.LastIndexOf(")"c) - 1)
                Dim args = SqlRewriter.SplitTop(argText, TokKind.Comma)
                Dim msg = ToStr(Scalar("SELECT " & args(0), vars))
                Throw New SqlError(msg, 50000, CInt(Scalar("SELECT " & args(1), vars)), procName)
            Case "RETURN"
                Dim e = rest(i + 1)
                Throw New ReturnSignal With {.Status = If(e = "", 0, CInt(Scalar("SELECT " & e, vars)))}
            Case Else
                ExecSql(s, vars, w, doneToken, first)
        End Select
    End Sub

    ''' <summary>A SQLite command with the @variables it names bound.</summary>
    Private Function Command(sql As String, vars As Dictionary(Of String, Object)) As SqliteCommand
        Dim text = Rewriter.Rewrite(sql)
        Dim cmd = conn.CreateCommand()
        cmd.CommandText = text
        For Each t In SqlRewriter.Lex(text)
            If t.Kind = TokKind.Var AndAlso Not cmd.Parameters.Contains(t.Text) Then
                Dim v As Object = Nothing
                If vars Is Nothing OrElse Not vars.TryGetValue(t.Text, v) Then Throw New SqlError(String.Format("Must declare the scalar variable ""{0}"".", t.Text), 137, 15)
                cmd.Parameters.AddWithValue(t.Text, ToSqlite(v))
            End If
        Next
        Return cmd
    End Function

    Public Function Scalar(sql As String, vars As Dictionary(Of String, Object)) As Object
        Try
            Using cmd = Command(sql, vars)
                Dim r = cmd.ExecuteScalar()
                Return If(r, DBNull.Value)
            End Using
        Catch ex As SqliteException
            Throw Translate(ex, sql)
        End Try
    End Function

    ''' <summary>Any other statement: rows go to the client as a result set, else a DONE with the rows affected.</summary>
    Private Sub ExecSql(sql As String, vars As Dictionary(Of String, Object), w As TdsWriter, doneToken As Integer, verb As String)
        Try
            Using cmd = Command(sql, vars)
                Using rd = cmd.ExecuteReader()
                    Dim anyResult = False
                    Do
                        If rd.FieldCount > 0 Then
                            anyResult = True
                            Dim schema = rd.GetSchemaTable()
                            Dim rows As New List(Of Object())
                            While rd.Read()
                                Dim vals(rd.FieldCount - 1) As Object
                                rd.GetValues(vals)
                                rows.Add(vals)
                            End While
                            Dim cols As New List(Of ColumnInfo)
                            For k = 0 To rd.FieldCount - 1
                                Dim sr = schema.Rows(k)
                                cols.Add(ResultColumn(rd.GetName(k), TryCast(sr("BaseTableName"), String), TryCast(sr("BaseColumnName"), String), rows, k))
                            Next
                            w.ColMetadata(cols)
                            For Each r In rows : w.Row(cols, r) : Next
                            w.Done(doneToken, &H11, &HC1, rows.Count)
                        End If
                    Loop While rd.NextResult()
                    If Not anyResult Then
                        Dim cmdCode = If(verb = "INSERT", &HC3, If(verb = "UPDATE", &HC5, If(verb = "DELETE", &HC4, 0)))
                        If cmdCode <> 0 Then w.Done(doneToken, &H11, cmdCode, Math.Max(rd.RecordsAffected, 0))
                    End If
                End Using
            End Using
        Catch ex As SqliteException
            Throw Translate(ex, sql)
        End Try
    End Sub

    Private Shared Function Translate(ex As SqliteException, sql As String) As SqlError
        Dim num = 50000
        If ex.Message.Contains("UNIQUE constraint") Then num = 2627
        If ex.Message.Contains("NOT NULL constraint") Then num = 515
        ' Missing tables or columns also get 102, the syntax-error number, where SQL Server
        ' reports 208 for an unknown object and 207 for an unknown column.
        If ex.Message.Contains("syntax error") OrElse ex.Message.Contains("no such") Then num = 102
        Return New SqlError(ex.Message & " [stand-in SQL: " & Left(sql.Trim(), 400) & "]", num)
    End Function

    Private Shared Function Left(s As String, n As Integer) As String
        Return If(s.Length > n, s.Substring(0, n) & "...", s)
    End Function
#End Region

#Region " Values"
    ''' <summary>.NET value -> the form SQLite stores (DATETIME as text, bit 0/1, decimal as number).</summary>
    Public Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        ' Times keep whole milliseconds here; SQL Server's DATETIME rounds them to steps of .000,
        ' .003 or .007 seconds.
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
        ' Decimals are stored as doubles, so values beyond about 15 significant digits lose
        ' precision, unlike SQL Server's exact DECIMAL.
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        Return v
    End Function

    ''' <summary>A value given to a typed parameter or variable.</summary>
    Public Shared Function Coerce(v As Object, typeName As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim c = ParseType("", typeName)
        If c Is Nothing Then Return v
        ' A value that fails to convert is passed on unchanged, where SQL Server would raise a
        ' conversion error.
        Try
            Select Case c.SqlType
                Case "INT", "BIGINT", "SMALLINT", "TINYINT"
                    ' Fractions are rounded to the nearest integer with halves to even (1.5 and
                    ' 2.5 both give 2), where SQL Server truncates numeric and float values toward
                    ' zero and rejects a string such as '1.5'.
                    If TypeOf v Is String OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal Then Return Convert.ToInt64(Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture))
                Case "BIT"
                    Return If(TdsWriter.ToBool(v), 1L, 0L)
                Case "DECIMAL"
                    If TypeOf v Is String OrElse TypeOf v Is Decimal Then Return CDbl(TdsWriter.ToDecimal(v))
                Case "DATETIME"
                    Return ToSqlite(TdsWriter.ToDate(v))
                Case "NVARCHAR"
                    If Not TypeOf v Is String AndAlso Not TypeOf v Is Byte() Then Return TdsWriter.ToText(ToSqlite(v))
            End Select
        Catch
        End Try
        Return v
    End Function

    Private Shared Function Truth(v As Object) As Boolean
        Return v IsNot Nothing AndAlso Not TypeOf v Is DBNull AndAlso TdsWriter.ToBool(v)
    End Function

    Private Shared Function ToStr(v As Object) As String
        Return If(v Is Nothing OrElse TypeOf v Is DBNull, "", TdsWriter.ToText(v))
    End Function
#End Region
End Class
