' Stand-in of SQL Server for the tests and the example: the SQLite databases (one per schema), the schema scripts,
' stored procedures and functions, and the T-SQL functions SQLite lacks.

''' <summary>A stored procedure (statements) or scalar function (one RETURN expression).</summary>
Public Class Routine
    Public Kind As String
    Public Params As New List(Of String)
    Public Body As New List(Of String)
End Class

''' <summary>Declared facts of one table column.</summary>
Public Class ColDecl
    Public Name As String, Type As String, NotNull As Boolean, Key As Boolean, Identity As Boolean
End Class

Public Class Db
    Public Shared Folder As String
    Public Shared ReadOnly Schemas As String() = {"PCSDBA", "DSDBA", "SQSDBA", "dbo"}
    Public Shared ReadOnly Routines As New Dictionary(Of String, Routine)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Tables As New Dictionary(Of String, List(Of ColDecl))(StringComparer.OrdinalIgnoreCase)
    Private Shared mDates As HashSet(Of String)
    Private Shared ReadOnly Lock As New Object

    ''' <summary>Opens a connection on main.db with every schema attached and the T-SQL functions registered.</summary>
    Public Shared Function Open() As SqliteConnection
        Dim cn As New SqliteConnection("Data Source=" & Path.Combine(Folder, "main.db") & ";Pooling=False;Default Timeout=60")
        cn.Open()
        cn.CreateCollation("BINARY", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        ' Text columns are declared with this one (Translate), so lookups through a key's index compare the same way.
        cn.CreateCollation("TSQL", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        cn.CreateFunction(Of Object, Object)("LEN", Function(x) If(IsNull(x), Nothing, CObj(CLng(Str(x).TrimEnd(" "c).Length))))
        ' A negative length gives an empty string here (RIGHT below does the same), where SQL
        ' Server's LEFT and RIGHT raise an error.
        cn.CreateFunction(Of Object, Object, Object)("LEFT", Function(x, n) If(IsNull(x) OrElse IsNull(n), Nothing, CObj(Str(x).Substring(0, Math.Max(0, Math.Min(CInt(n), Str(x).Length))))))
        cn.CreateFunction(Of Object, Object, Object)("RIGHT", Function(x, n) If(IsNull(x) OrElse IsNull(n), Nothing, CObj(Str(x).Substring(Str(x).Length - Math.Max(0, Math.Min(CInt(n), Str(x).Length))))))
        cn.CreateFunction(Of Object)("GETDATE", Function() FormatDate(DateTime.Now), False)
        cn.CreateFunction(Of Object, Object)("TSQL_STR", Function(x) If(IsNull(x), Nothing, CObj(Str(x))))
        cn.CreateFunction(Of Object, Object)("TSQL_NORMDATE", Function(x) If(ParseDate(x).HasValue, FormatDate(ParseDate(x).Value), x))
        cn.CreateFunction(Of String, Object, Object)("TSQL_CONVERT", Function(t, x) Convert_(t, x, Nothing))
        cn.CreateFunction(Of String, Object, Object, Object)("TSQL_CONVERT", Function(t, x, s) Convert_(t, x, s))
        cn.CreateFunction(Of String, Object, Object, Object)("TSQL_DATEADD", Function(p, n, d) DateAdd_(p, n, d))
        cn.CreateFunction(Of String, Object, Object)("TSQL_DATEPART", Function(p, d) DatePart_(p, d))
        For Each s In Schemas
            Using c = cn.CreateCommand()
                c.CommandText = "ATTACH DATABASE $f AS [" & s & "]"
                c.Parameters.AddWithValue("$f", Path.Combine(Folder, s & ".db"))
                c.ExecuteNonQuery()
            End Using
        Next
        Return cn
    End Function

    Private Shared Function IsNull(x As Object) As Boolean
        Return x Is Nothing OrElse TypeOf x Is DBNull
    End Function

    ''' <summary>Text of a value as SQL Server's CAST to varchar gives it.</summary>
    Public Shared Function Str(x As Object) As String
        ' A Double comes out in .NET's shortest round-trip form, so 123456789.0 gives "123456789";
        ' SQL Server's default float-to-varchar conversion keeps six digits and uses scientific
        ' notation.
        If TypeOf x Is Double Then Return CDbl(x).ToString(CultureInfo.InvariantCulture)
        Return Convert.ToString(x, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Convert_(t As String, x As Object, style As Object) As Object
        If IsNull(x) Then Return Nothing
        t = t.ToUpperInvariant()
        Dim d = ParseDate(x)
        If t.Contains("CHAR") Then
            Dim r = Str(x)
            If d.HasValue Then
                Select Case If(IsNull(style), 0, CInt(style))
                    Case 103 : r = d.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                    Case 101 : r = d.Value.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)
                    Case 112 : r = d.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                    Case 120 : r = d.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                End Select
            End If
            Dim m = Regex.Match(t, "\((\d+)\)")
            If m.Success AndAlso r.Length > CInt(m.Groups(1).Value) Then r = r.Substring(0, CInt(m.Groups(1).Value))
            Return r
        ElseIf t.Contains("DATE") Then
            Return If(d.HasValue, FormatDate(d.Value), x)
        ElseIf t.Contains("INT") Then
            ' CLng rounds half to even, so 3.7 gives 4 and 2.5 gives 2, where SQL Server's CONVERT
            ' to int truncates (3.7 gives 3).
            Return CLng(Convert.ToDouble(x, CultureInfo.InvariantCulture))
        End If
        ' Every other target, decimal(p,s) included, gives a Double that is not rounded to the
        ' target's scale.
        Return Convert.ToDouble(x, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function DateAdd_(p As String, n As Object, x As Object) As Object
        Dim d = ParseDate(x)
        If Not d.HasValue OrElse IsNull(n) Then Return Nothing
        ' The fraction of the number is kept (1.5 days adds 36 hours), where SQL Server's DATEADD
        ' truncates it; a datepart not listed, such as millisecond, adds days.
        Dim k = Convert.ToDouble(n, CultureInfo.InvariantCulture)
        Select Case p.ToUpperInvariant()
            Case "YEAR", "YY", "YYYY" : d = d.Value.AddYears(CInt(k))
            Case "MONTH", "MM", "M" : d = d.Value.AddMonths(CInt(k))
            Case "WEEK", "WK", "WW" : d = d.Value.AddDays(7 * k)
            Case "HOUR", "HH" : d = d.Value.AddHours(k)
            Case "MINUTE", "MI", "N" : d = d.Value.AddMinutes(k)
            Case "SECOND", "SS", "S" : d = d.Value.AddSeconds(k)
            Case Else : d = d.Value.AddDays(k)
        End Select
        Return FormatDate(d.Value)
    End Function

    Private Shared Function DatePart_(p As String, x As Object) As Object
        Dim d = ParseDate(x)
        If Not d.HasValue Then Return Nothing
        Select Case p.ToUpperInvariant()
            Case "YEAR", "YY", "YYYY" : Return CLng(d.Value.Year)
            Case "MONTH", "MM", "M" : Return CLng(d.Value.Month)
            Case "HOUR", "HH" : Return CLng(d.Value.Hour)
            Case "MINUTE", "MI", "N" : Return CLng(d.Value.Minute)
            Case "WEEKDAY", "DW" : Return CLng(d.Value.DayOfWeek) + 1
            ' Every datepart not listed, second and week included, gives the day of the month
            ' instead of the part asked for.
            Case Else : Return CLng(d.Value.Day)
        End Select
    End Function

    Private Shared Function ParseDate(x As Object) As DateTime?
        Return Translator.ParseDate(x)
    End Function

    ''' <summary>Creates the databases from the scripts when the folder is new, then loads the stored routines.</summary>
    Public Shared Sub Init(folder As String, scripts As List(Of String))
        Db.Folder = Path.GetFullPath(folder)
        Dim fresh = Not Directory.Exists(Db.Folder) OrElse Not Directory.EnumerateFileSystemEntries(Db.Folder).Any()
        Directory.CreateDirectory(Db.Folder)
        Using cn = Open()
            Exec(cn, "CREATE TABLE IF NOT EXISTS main.tsql_routines (name TEXT PRIMARY KEY, kind TEXT, params TEXT, body TEXT)")
            For Each s In {"main"}.Concat(Schemas) : Exec(cn, "PRAGMA [" & s & "].journal_mode=WAL") : Next
            LoadRoutines(cn)
            If fresh Then
                For Each s In scripts : RunScript(cn, File.ReadAllText(s), s) : Next
                For Each t In AllTables(cn)
                    For Each c In TableInfo(cn, t.Item1, t.Item2).Where(Function(x) IsDateType(x.Type))
                        Exec(cn, $"UPDATE [{t.Item1}].[{t.Item2}] SET [{c.Name}] = TSQL_NORMDATE([{c.Name}]) WHERE [{c.Name}] IS NOT NULL")
                    Next
                Next
            End If
        End Using
    End Sub

    Private Shared Function IsDateType(t As String) As Boolean
        Return t.ToUpperInvariant().Contains("DATE")
    End Function

    Public Shared Sub Exec(cn As SqliteConnection, sql As String)
        Using c = cn.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub LoadRoutines(cn As SqliteConnection)
        Using c = cn.CreateCommand()
            c.CommandText = "SELECT name, kind, params, body FROM main.tsql_routines"
            Using rd = c.ExecuteReader()
                While rd.Read()
                    Dim r As New Routine With {.Kind = rd.GetString(1)}
                    r.Params.AddRange(rd.GetString(2).Split(","c, StringSplitOptions.RemoveEmptyEntries))
                    r.Body.AddRange(rd.GetString(3).Split(ChrW(30)))
                    Routines(rd.GetString(0)) = r
                End While
            End Using
        End Using
    End Sub

    ''' <summary>Runs a T-SQL script: batches split on GO lines, statements found by the T-SQL parser.</summary>
    Private Shared Sub RunScript(cn As SqliteConnection, text As String, file As String)
        For Each batch In Regex.Split(text, "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim errs As IList(Of ParseError) = Nothing
            Dim script = TryCast(New TSql160Parser(True).Parse(New StringReader(batch), errs), TSqlScript)
            If errs.Count > 0 Then Throw New Exception($"{file}: parse error at line {errs(0).Line}: {errs(0).Message}")
            For Each b In script.Batches
                For Each st In b.Statements
                    Dim sql = batch.Substring(st.StartOffset, st.FragmentLength)
                    Try
                        RunScriptStatement(cn, st, sql, batch)
                    Catch ex As Exception
                        Throw New Exception($"{file}: {ex.Message}{vbLf}in: {sql}")
                    End Try
                Next
            Next
        Next
    End Sub

    Private Shared Function Frag(f As TSqlFragment, text As String) As String
        Return text.Substring(f.StartOffset, f.FragmentLength)
    End Function

    Private Shared Function Inner(l As StatementList) As IEnumerable(Of TSqlStatement)
        If l.Statements.Count = 1 AndAlso TypeOf l.Statements(0) Is BeginEndBlockStatement Then Return CType(l.Statements(0), BeginEndBlockStatement).StatementList.Statements
        Return l.Statements
    End Function

    Private Shared Sub RunScriptStatement(cn As SqliteConnection, st As TSqlStatement, sql As String, text As String)
        ' These are skipped, so a script's USE switches no database, PRINT shows nothing, and SET
        ' options or IDENTITY_INSERT take no effect.
        If TypeOf st Is SetIdentityInsertStatement OrElse TypeOf st Is PredicateSetStatement OrElse TypeOf st Is SetOnOffStatement OrElse
           TypeOf st Is UseStatement OrElse TypeOf st Is CreateSchemaStatement OrElse TypeOf st Is PrintStatement Then Return
        Dim r As New Routine, name As SchemaObjectName = Nothing
        If TypeOf st Is ProcedureStatementBody Then
            Dim p = CType(st, ProcedureStatementBody)
            name = p.ProcedureReference.Name : r.Kind = "P"
            r.Params.AddRange(p.Parameters.Select(Function(x) x.VariableName.Value))
            r.Body.AddRange(Inner(p.StatementList).Select(Function(x) Frag(x, text)))
        ElseIf TypeOf st Is FunctionStatementBody Then
            Dim f = CType(st, FunctionStatementBody)
            name = f.Name : r.Kind = "F"
            r.Params.AddRange(f.Parameters.Select(Function(x) x.VariableName.Value))
            ' Only the first RETURN expression is kept; other statements in the function body,
            ' such as DECLARE or IF, are dropped rather than run.
            Dim ret = Inner(f.StatementList).OfType(Of ReturnStatement)().FirstOrDefault()
            If ret Is Nothing OrElse ret.Expression Is Nothing Then Throw New Exception("function body must be RETURN (<expression>)")
            r.Body.Add(Frag(ret.Expression, text))
        Else
            Dim t = Translate(sql, TypeOf st Is CreateTableStatement)
            Try
                Exec(cn, t.Sql)
            Catch ex As SqliteException
                Throw New Exception(ex.Message & vbLf & "as SQLite: " & t.Sql)
            End Try
            ClearCache()
            Return
        End If
        Dim key = If(name.SchemaIdentifier Is Nothing, "", name.SchemaIdentifier.Value & ".") & name.BaseIdentifier.Value
        Routines(key) = r
        Using c = cn.CreateCommand()
            c.CommandText = "INSERT OR REPLACE INTO main.tsql_routines VALUES ($n, $k, $p, $b)"
            c.Parameters.AddWithValue("$n", key) : c.Parameters.AddWithValue("$k", r.Kind)
            c.Parameters.AddWithValue("$p", String.Join(",", r.Params)) : c.Parameters.AddWithValue("$b", String.Join(ChrW(30), r.Body))
            c.ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Sub ClearCache()
        SyncLock Lock
            Tables.Clear() : mDates = Nothing
        End SyncLock
    End Sub

    Private Shared Function AllTables(cn As SqliteConnection) As List(Of Tuple(Of String, String))
        Dim r As New List(Of Tuple(Of String, String))
        For Each s In {"main"}.Concat(Schemas)
            Using c = cn.CreateCommand()
                c.CommandText = $"SELECT name FROM [{s}].sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name <> 'tsql_routines'"
                Using rd = c.ExecuteReader()
                    While rd.Read() : r.Add(Tuple.Create(s, rd.GetString(0))) : End While
                End Using
            End Using
        Next
        Return r
    End Function

    ''' <summary>Declared columns of a table (cached).</summary>
    Public Shared Function TableInfo(cn As SqliteConnection, schema As String, table As String) As List(Of ColDecl)
        Dim key = schema & "." & table, l As List(Of ColDecl) = Nothing
        SyncLock Lock
            If Tables.TryGetValue(key, l) Then Return l
        End SyncLock
        l = New List(Of ColDecl)
        Using c = cn.CreateCommand()
            c.CommandText = $"PRAGMA [{schema}].table_info([{table}])"
            Using rd = c.ExecuteReader()
                While rd.Read()
                    l.Add(New ColDecl With {.Name = rd.GetString(1), .Type = rd.GetString(2).ToUpperInvariant(), .NotNull = rd.GetInt64(3) <> 0, .Key = rd.GetInt64(5) <> 0})
                End While
            End Using
        End Using
        ' A column counts as identity whenever it is the only key column and its type is exactly
        ' INTEGER, where SQL Server marks only IDENTITY columns.
        For Each x In l : x.Identity = x.Key AndAlso x.Type = "INTEGER" AndAlso l.Where(Function(y) y.Key).Count() = 1 : Next
        For Each x In l.Where(Function(y) y.Identity) : x.NotNull = True : Next
        SyncLock Lock
            Tables(key) = l
        End SyncLock
        Return l
    End Function

    ''' <summary>Names of every column declared as a date, in upper case.</summary>
    Public Shared Function DateColumns() As HashSet(Of String)
        Dim d = mDates
        If d IsNot Nothing Then Return d
        d = New HashSet(Of String)
        If Folder IsNot Nothing Then
            Using cn = Open()
                For Each t In AllTables(cn)
                    For Each c In TableInfo(cn, t.Item1, t.Item2).Where(Function(x) IsDateType(x.Type)) : d.Add(c.Name.ToUpperInvariant()) : Next
                Next
            End Using
        End If
        mDates = d
        Return d
    End Function
End Class
