' Stand-in of SQL Server for the tests and the example: rewrites the T-SQL the library sends into SQLite SQL.

''' <summary>One token of SQL text.</summary>
Public Class Tok
    Public Kind As Char   ' S string literal, W word, Q quoted name, N number, O operator, _ space
    Public Text As String
    Public Sub New(k As Char, t As String)
        Kind = k : Text = t
    End Sub
    Public ReadOnly Property U As String
        Get
            Return Text.ToUpperInvariant()
        End Get
    End Property
End Class

''' <summary>Result of a translation: SQLite text and the parameters it uses.</summary>
Public Class Translation
    Public Sql As String
    Public Params As New List(Of String)
    Public DateParams As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public FirstWord As String = ""
End Class

Public Module Translator

    ''' <summary>Splits SQL into tokens; comments become spaces, N'..' becomes '..'.</summary>
    Public Function Tokenize(s As String) As List(Of Tok)
        Dim l As New List(Of Tok)
        Dim i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < s.Length AndAlso Char.IsWhiteSpace(s(j)) : j += 1 : End While
                l.Add(New Tok("_"c, s.Substring(i, j - i)))
            ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                While j < s.Length AndAlso s(j) <> vbLf(0) AndAlso s(j) <> vbCr(0) : j += 1 : End While
                l.Add(New Tok("_"c, " "))
            ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                Dim e = s.IndexOf("*/", j + 1)
                j = If(e < 0, s.Length, e + 2)
                l.Add(New Tok("_"c, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c) Then
                Dim st = If(c = "'"c, i, i + 1)
                j = st + 1
                While j < s.Length
                    If s(j) = "'"c Then
                        If j + 1 < s.Length AndAlso s(j + 1) = "'"c Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                j = Math.Min(j + 1, s.Length)
                l.Add(New Tok("S"c, s.Substring(st, j - st)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim cl = If(c = "["c, "]"c, """"c)
                ' A quoted name ends at the first closing ] or ", so a doubled ]] or "" inside the
                ' name is not read as an escape, unlike SQL Server.
                While j < s.Length AndAlso s(j) <> cl : j += 1 : End While
                j = Math.Min(j + 1, s.Length)
                l.Add(New Tok("Q"c, s.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < s.Length AndAlso Char.IsDigit(s(j))) Then
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                l.Add(New Tok("N"c, s.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) OrElse "_@#$".Contains(c) Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".Contains(s(j))) : j += 1 : End While
                l.Add(New Tok("W"c, s.Substring(i, j - i)))
            Else
                If j < s.Length AndAlso {"<=", ">=", "<>", "!=", "||", "!<", "!>"}.Contains(s.Substring(i, 2)) Then j += 1
                l.Add(New Tok("O"c, s.Substring(i, j - i)))
            End If
            i = j
        End While
        Return l
    End Function

    Public Function Join(l As IEnumerable(Of Tok)) As String
        Return String.Concat(l.Select(Function(t) t.Text))
    End Function

    Private Function NextSig(l As List(Of Tok), i As Integer) As Integer
        i += 1
        While i < l.Count AndAlso l(i).Kind = "_"c : i += 1 : End While
        Return i
    End Function

    Private Function PrevSig(l As List(Of Tok), i As Integer) As Integer
        i -= 1
        While i >= 0 AndAlso l(i).Kind = "_"c : i -= 1 : End While
        Return i
    End Function

    Private Function Is_(l As List(Of Tok), i As Integer, text As String) As Boolean
        Return i >= 0 AndAlso i < l.Count AndAlso l(i).Kind <> "S"c AndAlso l(i).U = text
    End Function

    ''' <summary>Index of the ')' matching the '(' at i (or l.Count).</summary>
    Private Function Close(l As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For k = i To l.Count - 1
            If Is_(l, k, "(") Then d += 1
            If Is_(l, k, ")") Then d -= 1 : If d = 0 Then Return k
        Next
        Return l.Count
    End Function

    ''' <summary>Top-level comma-separated pieces between the '(' at i and its ')'.</summary>
    Private Function Args(l As List(Of Tok), i As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim e = Close(l, i), d = 0
        For k = i + 1 To e - 1
            If Is_(l, k, "(") Then d += 1
            If Is_(l, k, ")") Then d -= 1
            If d = 0 AndAlso Is_(l, k, ",") Then r.Add(New List(Of Tok)) Else r(r.Count - 1).Add(l(k))
        Next
        Return r
    End Function

    Private Function Name(t As Tok) As String
        If t.Kind = "Q"c Then Return t.Text.Substring(1, t.Text.Length - 2).ToUpperInvariant()
        Return t.U
    End Function

    ''' <summary>Splits text into statements at top-level semicolons.</summary>
    Public Function SplitStatements(sql As String) As List(Of String)
        Dim r As New List(Of String), cur As New List(Of Tok), d = 0
        For Each t In Tokenize(sql)
            If t.Kind = "O"c AndAlso t.Text = "(" Then d += 1
            If t.Kind = "O"c AndAlso t.Text = ")" Then d -= 1
            If d = 0 AndAlso t.Kind = "O"c AndAlso t.Text = ";" Then
                r.Add(Join(cur)) : cur.Clear()
            Else
                cur.Add(t)
            End If
        Next
        r.Add(Join(cur))
        Return r.Where(Function(x) x.Trim() <> "").ToList()
    End Function

    ''' <summary>Replaces calls of stored scalar functions by their RETURN expression.</summary>
    Private Sub InlineFunctions(l As List(Of Tok), depth As Integer)
        ' Inlining stops after eight levels, while SQL Server allows calls to nest up to 32
        ' levels.
        If depth > 8 Then Return
        Dim i = -1
        While i + 1 < l.Count
            i += 1
            If l(i).Kind <> "W"c AndAlso l(i).Kind <> "Q"c Then Continue While
            Dim key = Name(l(i)), st = i, p = NextSig(l, i)
            If Is_(l, p, ".") AndAlso p + 1 < l.Count AndAlso (l(p + 1).Kind = "W"c OrElse l(p + 1).Kind = "Q"c) Then
                key &= "." & Name(l(p + 1)) : p = NextSig(l, p + 1)
            ElseIf Is_(l, PrevSig(l, i), ".") Then
                Continue While
            End If
            If Not Is_(l, p, "(") Then Continue While
            Dim f As Routine = Nothing
            If Not Db.Routines.TryGetValue(key, f) OrElse f.Kind <> "F" Then Continue While
            Dim a = Args(l, p), e = Close(l, p)
            Dim body As New List(Of Tok) From {New Tok("O"c, "(")}
            For Each t In Tokenize(f.Body(0))
                Dim ix = f.Params.FindIndex(Function(x) String.Equals(x, t.Text, StringComparison.OrdinalIgnoreCase))
                If t.Kind = "W"c AndAlso ix >= 0 Then
                    ' Each argument is pasted as text wherever its parameter appears, so it is
                    ' evaluated once per use, and a missing argument becomes NULL. SQL Server
                    ' evaluates each argument once and rejects a call with too few arguments.
                    body.Add(New Tok("O"c, "(")) : If ix < a.Count Then body.AddRange(a(ix)) Else body.Add(New Tok("W"c, "NULL"))
                    body.Add(New Tok("O"c, ")"))
                Else
                    body.Add(t)
                End If
            Next
            body.Add(New Tok("O"c, ")"))
            InlineFunctions(body, depth + 1)
            l.RemoveRange(st, e - st + 1)
            l.InsertRange(st, body)
            i = st + body.Count - 1
        End While
    End Sub

    Private Function IsDateCol(l As List(Of Tok), i As Integer, dates As HashSet(Of String)) As Boolean
        Return i >= 0 AndAlso (l(i).Kind = "W"c OrElse l(i).Kind = "Q"c) AndAlso dates.Contains(Name(l(i)))
    End Function

    ''' <summary>Translates one T-SQL statement into SQLite SQL.</summary>
    Public Function Translate(sql As String, Optional ddl As Boolean = False) As Translation
        Dim l = Tokenize(sql)
        Dim dates = Db.DateColumns()
        Dim r As New Translation
        If ddl Then TranslateCreateTable(l)
        InlineFunctions(l, 0)
        Dim i = 0
        While i < l.Count
            Dim t = l(i), u = If(t.Kind = "W"c, t.U, ""), p = NextSig(l, i)
            If u = "ISNULL" AndAlso Is_(l, p, "(") Then
                t.Text = "IFNULL"
                Dim a = Args(l, p)
                If a.Count = 2 AndAlso Join(a(1)).Trim() = "''" Then
                    Dim f = a(0).Where(Function(x) x.Kind <> "_"c).ToList()
                    If f.Count > 0 AndAlso IsDateCol(f, f.Count - 1, dates) Then a(1).First(Function(x) x.Kind = "S"c).Text = "'1900-01-01 00:00:00.000'"
                End If
            ElseIf u = "@@IDENTITY" Then
                ' @@IDENTITY and SCOPE_IDENTITY both become last_insert_rowid and give the same
                ' value here. In SQL Server, @@IDENTITY also sees identity values inserted by
                ' triggers in other scopes.
                t.Text = "last_insert_rowid()"
            ElseIf u = "SCOPE_IDENTITY" Then
                t.Text = "last_insert_rowid"
            ElseIf (u = "CONVERT" OrElse u = "DATEADD" OrElse u = "DATEPART" OrElse u = "DATEDIFF") AndAlso Is_(l, p, "(") Then
                Dim a = Args(l, p)
                Dim first = Join(a(0)).Trim().Replace("'", "")
                Dim k = NextSig(l, p), e = k
                While Not Is_(l, e, ",") AndAlso e < l.Count : e = If(Is_(l, e, "("), Close(l, e) + 1, e + 1) : End While
                l.RemoveRange(k, e - k)
                l.Insert(k, New Tok("S"c, "'" & first & "'"))
                t.Text = "TSQL_" & u
            ElseIf u = "CAST" AndAlso Is_(l, p, "(") Then
                Dim e = Close(l, p), d = 0, asAt = -1
                For k = p + 1 To e - 1
                    If Is_(l, k, "(") Then d += 1
                    If Is_(l, k, ")") Then d -= 1
                    If d = 0 AndAlso Is_(l, k, "AS") Then asAt = k
                Next
                Dim ty = If(asAt < 0, "", l(NextSig(l, asAt)).U)
                If ty.EndsWith("CHAR") Then
                    t.Text = "TSQL_STR"
                    l.RemoveRange(asAt, e - asAt)
                End If
            ElseIf u = "TOP" AndAlso (Is_(l, PrevSig(l, i), "SELECT") OrElse Is_(l, PrevSig(l, i), "DISTINCT")) Then
                Dim n = p, nt As String
                ' Only the row count is read, so SQL Server's TOP n PERCENT and WITH TIES are not
                ' translated.
                If Is_(l, n, "(") Then nt = Join(Args(l, n)(0)) : n = Close(l, n) Else nt = l(n).Text
                Dim e = n, d = 0
                While e < l.Count
                    If Is_(l, e, "(") Then d += 1
                    If Is_(l, e, ")") Then d -= 1 : If d < 0 Then Exit While
                    If d = 0 AndAlso Is_(l, e, ";") Then Exit While
                    e += 1
                End While
                l.Insert(e, New Tok("W"c, " LIMIT " & nt & " "))
                l.RemoveRange(i, n - i + 1)
                Continue While
            ElseIf u = "WITH" AndAlso Is_(l, p, "(") Then
                ' The hint is dropped, so none of the locks it asks for in SQL Server, such as
                ' UPDLOCK, are taken here.
                l.RemoveRange(i, Close(l, p) - i + 1) ' table hint, e.g. WITH (UPDLOCK)
                Continue While
            ElseIf u = "INSERT" AndAlso Not Is_(l, p, "INTO") Then
                t.Text = "INSERT INTO"
            ElseIf t.Kind = "S"c AndAlso IsCompare(l, PrevSig(l, i)) AndAlso IsDateCol(l, PrevSig(l, PrevSig(l, i)), dates) Then
                Dim dt = ParseDate(t.Text.Substring(1, t.Text.Length - 2))
                If dt.HasValue Then t.Text = "'" & FormatDate(dt.Value) & "'"
            ElseIf t.Kind = "W"c AndAlso t.Text.StartsWith("@") AndAlso Not t.Text.StartsWith("@@") Then
                If Not r.Params.Contains(t.Text) Then r.Params.Add(t.Text)
                If (IsCompare(l, PrevSig(l, i)) AndAlso IsDateCol(l, PrevSig(l, PrevSig(l, i)), dates)) OrElse
                   (IsCompare(l, p) AndAlso IsDateCol(l, NextSig(l, p), dates)) Then r.DateParams.Add(t.Text)
            End If
            i += 1
        End While
        ' string +, date - days
        i = -1
        While i + 1 < l.Count
            i += 1
            If l(i).Kind <> "O"c Then Continue While
            Dim a = PrevSig(l, i), b = NextSig(l, i)
            ' + becomes || only when one side is a string literal or a CAST to a character type.
            ' Two character columns added together therefore stay numeric addition in SQLite,
            ' whereas SQL Server concatenates them.
            If l(i).Text = "+" AndAlso a >= 0 AndAlso b < l.Count AndAlso (IsText(l, a, True) OrElse IsText(l, b, False)) Then
                l(i).Text = "||"
            ElseIf l(i).Text = "-" AndAlso IsDateCol(l, a, dates) AndAlso b < l.Count AndAlso l(b).Kind = "N"c Then
                Dim st = a
                While st >= 2 AndAlso Is_(l, st - 1, ".") : st -= 2 : End While
                Dim col = Join(l.GetRange(st, a - st + 1)), num = l(b).Text
                l.RemoveRange(st, b - st + 1)
                l.Insert(st, New Tok("W"c, "TSQL_DATEADD('day', -" & num & ", " & col & ")"))
                i = st
            End If
        End While
        FixUpdateFrom(l)
        Dim fw = l.FirstOrDefault(Function(x) x.Kind = "W"c)
        r.FirstWord = If(fw Is Nothing, "", fw.U)
        r.Sql = Join(l)
        Return r
    End Function

    Private Function IsCompare(l As List(Of Tok), i As Integer) As Boolean
        Return i >= 0 AndAlso i < l.Count AndAlso l(i).Kind = "O"c AndAlso {"=", "<", ">", "<=", ">=", "<>", "!="}.Contains(l(i).Text)
    End Function

    ''' <summary>Is the operand ending (left) or starting (right) at i text: a literal or a CAST to a character type?</summary>
    Private Function IsText(l As List(Of Tok), i As Integer, left As Boolean) As Boolean
        If l(i).Kind = "S"c Then Return True
        If Not left Then Return Is_(l, i, "TSQL_STR")
        If Not Is_(l, i, ")") Then Return False
        Dim d = 0
        For k = i To 0 Step -1
            If Is_(l, k, ")") Then d += 1
            If Is_(l, k, "(") Then d -= 1 : If d = 0 Then Return Is_(l, PrevSig(l, k), "TSQL_STR")
        Next
        Return False
    End Function

    ''' <summary>UPDATE T SET .. FROM .. JOIN T ON c ..: drops the join of the target and adds c to WHERE.</summary>
    Private Sub FixUpdateFrom(l As List(Of Tok))
        Dim s = NextSig(l, -1)
        If Not Is_(l, s, "UPDATE") Then Return
        Dim tgt As New List(Of String), k = NextSig(l, s)
        While k < l.Count AndAlso (l(k).Kind = "W"c OrElse l(k).Kind = "Q"c OrElse Is_(l, k, "."))
            If Not Is_(l, k, ".") Then tgt.Add(Name(l(k)))
            k += 1
        End While
        Dim d = 0, joinAt = -1, onAt = -1, endAt = -1, whereAt = -1
        For i = k To l.Count - 1
            If Is_(l, i, "(") Then d += 1
            If Is_(l, i, ")") Then d -= 1
            If d <> 0 Then Continue For
            If Is_(l, i, "JOIN") AndAlso joinAt < 0 Then
                Dim n As New List(Of String), m = NextSig(l, i)
                While m < l.Count AndAlso (l(m).Kind = "W"c OrElse l(m).Kind = "Q"c OrElse Is_(l, m, "."))
                    If Not Is_(l, m, ".") Then n.Add(Name(l(m)))
                    m += 1
                End While
                If n.SequenceEqual(tgt) Then
                    joinAt = i : If Is_(l, PrevSig(l, i), "INNER") Then joinAt = PrevSig(l, i)
                    onAt = NextSig(l, m - 1)
                End If
            ElseIf onAt > 0 AndAlso endAt < 0 AndAlso i > onAt AndAlso {"JOIN", "INNER", "LEFT", "WHERE"}.Contains(If(l(i).Kind = "W"c, l(i).U, "")) Then
                endAt = i
            End If
            If Is_(l, i, "WHERE") Then whereAt = i
        Next
        If joinAt < 0 OrElse Not Is_(l, onAt, "ON") Then Return
        If endAt < 0 Then endAt = l.Count
        Dim cond = Join(l.GetRange(onAt + 1, endAt - onAt - 1))
        If whereAt > 0 Then
            l.Insert(NextSig(l, whereAt), New Tok("W"c, "(" & cond & ") AND "))
        Else
            l.Add(New Tok("W"c, " WHERE " & cond))
        End If
        l.RemoveRange(joinAt, endAt - joinAt)
        l.Insert(joinAt, New Tok("_"c, " "))
    End Sub

    ''' <summary>CREATE TABLE: SQLite types keeping the declared name, IDENTITY as INTEGER PRIMARY KEY AUTOINCREMENT.</summary>
    Private Sub TranslateCreateTable(l As List(Of Tok))
        Dim o = l.FindIndex(Function(x) x.Kind = "O"c AndAlso x.Text = "(")
        If o < 0 Then Return
        Dim e = Close(l, o)
        Dim parts = Args(l, o), identity As String = Nothing
        Dim outParts As New List(Of String)
        For Each pt In parts
            Dim w = pt.Where(Function(x) x.Kind <> "_"c).ToList()
            If w.Count = 0 Then Continue For
            w.RemoveAll(Function(x) x.Kind = "W"c AndAlso (x.U = "CLUSTERED" OrElse x.U = "NONCLUSTERED"))
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(w(0).U) Then
                Dim pk = w.FindIndex(Function(x) x.U = "PRIMARY")
                If pk >= 0 AndAlso identity IsNot Nothing Then
                    Dim cols = w.Skip(pk + 2).Where(Function(x) x.Kind = "W"c OrElse x.Kind = "Q"c).Select(Function(x) Name(x)).ToList()
                    If cols.Count = 1 AndAlso cols(0) = identity Then Continue For
                End If
                ' Foreign key constraints are dropped here, and REFERENCES clauses further down,
                ' so SQLite does not enforce them, unlike SQL Server.
                If w(0).U = "FOREIGN" OrElse w.Any(Function(x) x.U = "FOREIGN") Then Continue For
                outParts.Add(String.Join(" ", w.Select(Function(x) x.Text)))
                Continue For
            End If
            ' column: name type[(args)] rest
            Dim sb As New StringBuilder(w(0).Text & " ")
            Dim ty = w(1).U, k = 2, targs = ""
            If k < w.Count AndAlso w(k).Text = "(" Then
                Dim d = 0
                Do
                    If w(k).Text = "(" Then d += 1
                    If w(k).Text = ")" Then d -= 1
                    targs &= w(k).Text : k += 1
                Loop While d > 0 AndAlso k < w.Count
            End If
            Dim rest = w.Skip(k).ToList()
            Dim idn = rest.FindIndex(Function(x) x.U = "IDENTITY")
            If idn >= 0 Then
                Dim en = idn + 1
                If en < rest.Count AndAlso rest(en).Text = "(" Then en = rest.FindIndex(en, Function(x) x.Text = ")") + 1
                ' The seed and increment are dropped, so the column starts at 1 and steps by 1
                ' even where SQL Server would use another seed, as in IDENTITY(100, 1).
                rest.RemoveRange(idn, en - idn)
                rest.RemoveAll(Function(x) x.U = "PRIMARY" OrElse x.U = "KEY")
                identity = Name(w(0))
                sb.Append("INTEGER PRIMARY KEY AUTOINCREMENT")
            ElseIf targs.ToUpperInvariant() = "(MAX)" Then
                sb.Append("NTEXT")
            ElseIf ty = "DECIMAL" OrElse ty = "NUMERIC" Then
                ' A declared type containing REAL gives the column REAL affinity in SQLite, so
                ' decimal and money values are stored as floating point, not as SQL Server's exact
                ' decimals.
                sb.Append("DECIMAL REAL" & targs)
            ElseIf ty.Contains("DATE") Then
                sb.Append(ty & " TEXT")
            ElseIf ty = "MONEY" OrElse ty = "SMALLMONEY" Then
                sb.Append(ty & " REAL")
            Else
                sb.Append(w(1).Text & targs)
            End If
            If ty.Contains("CHAR") OrElse ty.EndsWith("TEXT") Then sb.Append(" COLLATE TSQL")
            Dim ri = rest.FindIndex(Function(x) x.U = "REFERENCES")
            If ri >= 0 Then rest.RemoveRange(ri, rest.Count - ri)
            Dim df = rest.FindIndex(Function(x) x.U = "DEFAULT")
            If df >= 0 AndAlso df + 2 < rest.Count AndAlso rest(df + 1).Kind = "W"c AndAlso rest(df + 2).Text = "(" Then
                Dim ce = rest.FindIndex(df + 2, Function(x) x.Text = ")")
                rest.Insert(ce + 1, New Tok("O"c, ")")) : rest.Insert(df + 1, New Tok("O"c, "("))
            End If
            For Each x In rest : sb.Append(" " & x.Text) : Next
            outParts.Add(sb.ToString())
        Next
        Dim tail = l.Skip(e + 1).Where(Function(x) x.Kind <> "_"c).ToList()
        Dim head = Join(l.GetRange(0, o + 1))
        l.Clear()
        l.AddRange(Tokenize(head & vbLf & String.Join("," & vbLf, outParts) & vbLf & ")"))
    End Sub

    ''' <summary>Parses the date texts the library and the stored data use.</summary>
    Public Function ParseDate(o As Object) As DateTime?
        If o Is Nothing OrElse TypeOf o IsNot String Then Return Nothing
        Dim s = CStr(o).Trim(), d As DateTime
        Dim fmts = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFF", "yyyyMMdd HH:mm", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss"}
        ' Only these exact formats parse. Other date texts that SQL Server accepts, such as ones
        ' with month names, give Nothing here, and those literals are left as written.
        If DateTime.TryParseExact(s, fmts, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>Canonical stored date text, rounded to SQL Server's 1/300 s as SqlClient reads it.</summary>
    Public Function FormatDate(d As DateTime) As String
        Dim ticks300 = Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)
        Dim ms = CLng(Math.Floor(ticks300 * 10 / 3 + 0.5))
        Return d.Date.AddMilliseconds(ms).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

End Module
