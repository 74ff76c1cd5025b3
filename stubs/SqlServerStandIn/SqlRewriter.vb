' A stand-in for SQL Server: rewrites the T-SQL that the library and the scripts use into SQLite.
Imports System.Text
Imports System.Text.RegularExpressions

Public Enum TokKind
    Space
    Str
    Ident
    Num
    Var
    Op
    LParen
    RParen
    Comma
    Semi
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Sub New(k As TokKind, t As String)
        Kind = k : Text = t
    End Sub
    Public Function Is_(word As String) As Boolean
        Return Kind = TokKind.Ident AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

''' <summary>A SQL function defined by CREATE FUNCTION: expanded like a macro where it is called.</summary>
Public Class SqlFunction
    Public Name As String
    Public ParamNames As New List(Of String)
    Public ParamTypes As New List(Of String)
    Public Body As String          ' parenthesised expression or table subquery
    Public IsTable As Boolean
End Class

Public Class SqlRewriter
    Public ReadOnly Functions As New Dictionary(Of String, SqlFunction)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Gives the declared type of a column by its name (Nothing if unknown).</summary>
    Public ColumnType As Func(Of String, String) = Function(n) Nothing

    Public Const NowExpr = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private Shared ReadOnly DateLit As New Regex("^'\s?(\d{4})(\d{2})(\d{2})(?:\s+(\d{2}):(\d{2}):(\d{2}))?'$")

#Region " Lexer"
    Public Shared Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), st = i
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Space, sql.Substring(st, i - st)))
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
                r.Add(New Tok(TokKind.Space, " "))
            ElseIf c = "'"c Then
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 2 : Continue While
                        Exit While
                    End If
                    i += 1
                End While
                i = Math.Min(i + 1, n)
                r.Add(New Tok(TokKind.Str, sql.Substring(st, i - st)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim e = sql.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                i = If(e < 0, n, e + 1)
                r.Add(New Tok(TokKind.Ident, sql.Substring(st, i - st)))
            ElseIf c = "@"c Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "#"c) : i += 1 : End While
                r.Add(New Tok(TokKind.Var, sql.Substring(st, i - st)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                r.Add(New Tok(TokKind.Num, sql.Substring(st, i - st)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(TokKind.Ident, sql.Substring(st, i - st)))
            ElseIf c = "("c Then
                i += 1 : r.Add(New Tok(TokKind.LParen, "("))
            ElseIf c = ")"c Then
                i += 1 : r.Add(New Tok(TokKind.RParen, ")"))
            ElseIf c = ","c Then
                i += 1 : r.Add(New Tok(TokKind.Comma, ","))
            ElseIf c = ";"c Then
                i += 1 : r.Add(New Tok(TokKind.Semi, ";"))
            Else
                i += 1
                If i < n AndAlso "<>=!|".Contains(c) AndAlso "<>=|".Contains(sql(i)) Then i += 1
                r.Add(New Tok(TokKind.Op, sql.Substring(st, i - st)))
            End If
        End While
        Return r
    End Function

    Public Shared Function Join(toks As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder()
        For Each t In toks : sb.Append(t.Text) : Next
        Return sb.ToString()
    End Function

    ''' <summary>Index of the next non-space token at or after i (or toks.Count).</summary>
    Public Shared Function NextTok(toks As List(Of Tok), i As Integer) As Integer
        While i < toks.Count AndAlso toks(i).Kind = TokKind.Space : i += 1 : End While
        Return i
    End Function
    Public Shared Function PrevTok(toks As List(Of Tok), i As Integer) As Integer
        While i >= 0 AndAlso toks(i).Kind = TokKind.Space : i -= 1 : End While
        Return i
    End Function

    ''' <summary>Index of the parenthesis closing the one at i.</summary>
    Public Shared Function Closing(toks As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To toks.Count - 1
            If toks(j).Kind = TokKind.LParen Then d += 1
            If toks(j).Kind = TokKind.RParen Then
                d -= 1
                If d = 0 Then Return j
            End If
        Next
        Return toks.Count - 1
    End Function

    ''' <summary>Splits at separators (commas or ';') outside parentheses.</summary>
    Public Shared Function SplitTop(text As String, sep As TokKind) As List(Of String)
        Dim toks = Lex(text), r As New List(Of String), cur As New List(Of Tok)
        Dim d = 0
        For Each t In toks
            If t.Kind = TokKind.LParen Then d += 1
            If t.Kind = TokKind.RParen Then d -= 1
            If t.Kind = sep AndAlso d = 0 Then
                r.Add(Join(cur).Trim()) : cur.Clear()
            Else
                cur.Add(t)
            End If
        Next
        Dim last = Join(cur).Trim()
        If last <> "" OrElse sep = TokKind.Comma Then r.Add(last)
        Return r.Where(Function(s) s <> "" OrElse sep = TokKind.Comma).ToList()
    End Function
#End Region

#Region " Rewrite"
    Public Function Rewrite(sql As String) As String
        Dim toks = Lex(sql)
        toks = Lex(FirstPass(toks))
        DateLiterals(toks)
        TopToLimit(toks)
        Return Join(toks)
    End Function

    ''' <summary>dbo., (MAX), functions (user-defined and LEN, GETDATE).</summary>
    Private Function FirstPass(toks As List(Of Tok)) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < toks.Count
            Dim t = toks(i)
            Dim nx = NextTok(toks, i + 1)
            Dim nextIsParen = nx < toks.Count AndAlso toks(nx).Kind = TokKind.LParen
            If t.Is_("dbo") AndAlso i + 1 < toks.Count AndAlso toks(i + 1).Text = "." Then
                i += 2 : Continue While
            End If
            If t.Is_("MAX") AndAlso i > 0 AndAlso toks(i - 1).Kind = TokKind.LParen AndAlso i + 1 < toks.Count AndAlso toks(i + 1).Kind = TokKind.RParen Then
                sb.Append("2147483647") : i += 1 : Continue While ' NVARCHAR(MAX): SQLite wants a number
            End If
            If t.Kind = TokKind.Ident AndAlso nextIsParen Then
                Dim fn As SqlFunction = Nothing
                If Functions.TryGetValue(t.Text.Trim("["c, "]"c), fn) Then
                    Dim cl = Closing(toks, nx)
                    Dim args = SplitTop(Join(toks.GetRange(nx + 1, cl - nx - 1)), TokKind.Comma)
                    sb.Append(Expand(fn, args))
                    i = cl + 1 : Continue While
                End If
                Dim name = t.Text.ToUpperInvariant()
                Select Case name
                    ' LEN becomes SQLite LENGTH, which counts trailing blanks that SQL Server's
                    ' LEN leaves out ('ab  ' gives 4 here, 2 there).
                    Case "LEN" : sb.Append("LENGTH") : i += 1 : Continue While
                    Case "GETDATE"
                        sb.Append("(" & NowExpr & ")")
                        i = Closing(toks, nx) + 1 : Continue While
                End Select
            End If
            sb.Append(t.Text)
            i += 1
        End While
        Return sb.ToString()
    End Function

    ''' <summary>The function body with each @parameter replaced by its (rewritten) argument.</summary>
    Public Function Expand(fn As SqlFunction, args As List(Of String)) As String
        Dim map As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For k = 0 To fn.ParamNames.Count - 1
            ' A missing argument or DEFAULT becomes NULL here, whereas SQL Server uses the
            ' parameter's declared default for DEFAULT and rejects a call with too few arguments.
            Dim a = If(k < args.Count, args(k), "NULL")
            If a.Trim().Equals("DEFAULT", StringComparison.OrdinalIgnoreCase) OrElse a = "" Then a = "NULL"
            a = Rewrite(a)
            If IsDateType(fn.ParamTypes(k)) Then a = DateText(a.Trim())
            map(fn.ParamNames(k)) = "(" & a & ")"
        Next
        Dim sb As New StringBuilder()
        For Each t In Lex(fn.Body)
            Dim rep As String = Nothing
            If t.Kind = TokKind.Var AndAlso map.TryGetValue(t.Text, rep) Then sb.Append(rep) Else sb.Append(t.Text)
        Next
        Return If(fn.IsTable, sb.ToString(), "(" & sb.ToString() & ")")
    End Function

    Public Shared Function IsDateType(typeName As String) As Boolean
        Dim u = If(typeName, "").Trim().ToUpperInvariant()
        Return u.StartsWith("DATE")
    End Function

    ''' <summary>'yyyyMMdd[ HH:mm:ss]' -> 'yyyy-MM-dd HH:mm:ss.fff'; any other text unchanged.</summary>
    Public Shared Function DateText(lit As String) As String
        Dim m = DateLit.Match(lit)
        If Not m.Success Then Return lit
        Dim g = Function(k As Integer, d As String) If(m.Groups(k).Success, m.Groups(k).Value, d)
        Return String.Format("'{0}-{1}-{2} {3}:{4}:{5}.000'", g(1, ""), g(2, ""), g(3, ""), g(4, "00"), g(5, "00"), g(6, "00"))
    End Function

    Private Shared ReadOnly CompareOps As New HashSet(Of String) From {"=", "<>", "!=", "<", ">", "<=", ">="}

    ''' <summary>Date literals compared with a DATETIME column become ISO text.</summary>
    Private Sub DateLiterals(toks As List(Of Tok))
        For i = 0 To toks.Count - 1
            If toks(i).Kind <> TokKind.Str OrElse Not DateLit.IsMatch(toks(i).Text) Then Continue For
            Dim operand = -1
            Dim p = PrevTok(toks, i - 1), nx = NextTok(toks, i + 1)
            If p >= 0 AndAlso toks(p).Kind = TokKind.Op AndAlso CompareOps.Contains(toks(p).Text) Then
                operand = PrevTok(toks, p - 1)
            End If
            If operand < 0 AndAlso nx < toks.Count Then
                If (toks(nx).Kind = TokKind.Op AndAlso CompareOps.Contains(toks(nx).Text)) OrElse toks(nx).Is_("BETWEEN") Then operand = NextTok(toks, nx + 1)
            End If
            If operand < 0 OrElse operand >= toks.Count OrElse toks(operand).Kind <> TokKind.Ident Then Continue For
            If IsDateType(ColumnType(toks(operand).Text.Trim("["c, "]"c, """"c))) Then
                toks(i) = New Tok(TokKind.Str, DateText(toks(i).Text))
            End If
        Next
    End Sub

    ''' <summary>SELECT TOP n ... -> SELECT ... LIMIT n at the end of that SELECT's scope.</summary>
    Private Sub TopToLimit(toks As List(Of Tok))
        Dim i = 0
        While i < toks.Count
            ' Only the token right after TOP is moved, so TOP (n) with parentheses, TOP n PERCENT
            ' and WITH TIES do not keep SQL Server's meaning here.
            If toks(i).Is_("TOP") Then
                Dim p = PrevTok(toks, i - 1)
                If p >= 0 AndAlso toks(p).Is_("SELECT") Then
                    Dim a = NextTok(toks, i + 1)
                    Dim n = toks(a).Text
                    toks.RemoveRange(i, a - i + 1)
                    Dim d = 0, j = i
                    While j < toks.Count
                        If toks(j).Kind = TokKind.LParen Then d += 1
                        If toks(j).Kind = TokKind.RParen Then
                            If d = 0 Then Exit While
                            d -= 1
                        End If
                        If toks(j).Kind = TokKind.Semi AndAlso d = 0 Then Exit While
                        j += 1
                    End While
                    toks.Insert(j, New Tok(TokKind.Ident, " LIMIT " & n & " "))
                End If
            End If
            i += 1
        End While
    End Sub
#End Region

#Region " CREATE TABLE"
    ''' <summary>
    ''' Only the form name INT or BIGINT IDENTITY PRIMARY KEY is matched; IDENTITY(seed, increment),
    ''' or an identity column not declared PRIMARY KEY in exactly that way, is left as written.
    ''' </summary>
    Private Shared ReadOnly IdentityRx As New Regex("(\w+)\s+(BIGINT|INT)\s+IDENTITY\s+PRIMARY\s+KEY", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' IDENTITY keys become SQLite AUTOINCREMENT rowid keys, never reused after a delete (BIGINT ones
    ''' remembered by name); text columns take the SQLSERVER collation that ScriptRunner registers.
    ''' </summary>
    Public Shared Function TableDdl(sql As String, bigIdentity As HashSet(Of String)) As String
        sql = IdentityRx.Replace(sql, Function(m)
                                          If m.Groups(2).Value.ToUpperInvariant() = "BIGINT" Then bigIdentity.Add(m.Groups(1).Value)
                                          Return m.Groups(1).Value & " INTEGER PRIMARY KEY AUTOINCREMENT"
                                      End Function)
        ' text compares, sorts and unique keys ignore case and trailing blanks, as with SQL Server's usual collation
        Return Regex.Replace(sql, "\bNVARCHAR\s*\(\s*(\d+|MAX)\s*\)", "$0 COLLATE SQLSERVER", RegexOptions.IgnoreCase)
    End Function
#End Region
End Class
