' Stand-in of SQL Server for the tests and the example: one TDS 7.4 client connection, its SQL run on SQLite.

''' <summary>An error to send to the client as an ERROR token.</summary>
Public Class TdsError
    Inherits Exception
    Public Number As Integer
    Public Sub New(num As Integer, msg As String)
        MyBase.New(msg)
        Number = num
    End Sub
End Class

''' <summary>Type of a result column as sent to the client.</summary>
Public Class ResultCol
    Public Name As String, Kind As String, Size As Integer, Prec As Byte, Scale As Byte
    Public Nullable As Boolean = True, Identity As Boolean, Key As Boolean
    Public Schema As String, Table As String, BaseName As String
End Class

Public Class Session
    Private ReadOnly mStream As NetworkStream
    Private mConn As SqliteConnection
    Private mPacketSize As Integer = 4096
    Private mFmtOnly As Boolean, mBrowse As Boolean, mInTran As Boolean
    Private mOut As New MemoryStream
    Private mW As BinaryWriter
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared mSpid As Integer = 50
    Private ReadOnly mMySpid As Integer

    Public Sub New(client As TcpClient)
        mStream = client.GetStream()
        mW = New BinaryWriter(mOut, Encoding.Unicode)
        mMySpid = Threading.Interlocked.Increment(mSpid)
    End Sub

    ''' <summary>Reads requests until the client goes away.</summary>
    Public Sub Run()
        Try
            While True
                Dim type As Byte, reset As Boolean
                Dim payload = ReadMessage(type, reset)
                If payload Is Nothing Then Exit While
                If reset Then mFmtOnly = False : mBrowse = False : EndTran(False)
                mOut.SetLength(0)
                Try
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(payload)
                        Case &H1 : Batch(Encoding.Unicode.GetString(payload, AllHeaders(payload), payload.Length - AllHeaders(payload)))
                        Case &H3 : Rpc(payload)
                        ' Attention gets a DONE at once; each request runs to its end before the
                        ' next packet is read, so nothing is cancelled.
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                        Case &HE : Transact(payload)
                        Case Else : Throw New TdsError(50000, "Unsupported request type " & type)
                    End Select
                Catch ex As Exception
                    mOut.SetLength(0)
                    ErrorToken(If(TryCast(ex, TdsError), New TdsError(50000, ex.Message)))
                    Done(&HFD, 2, 0, 0)
                End Try
                Send()
            End While
        Catch ex As Exception
        Finally
            If mConn IsNot Nothing Then mConn.Dispose()
            mStream.Dispose()
        End Try
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = mStream.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Private Function ReadMessage(ByRef type As Byte, ByRef reset As Boolean) As Byte()
        Dim ms As New MemoryStream, first = True
        While True
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If first Then type = h(0) : reset = (h(1) And &H8) <> 0 : first = False
            Dim body = ReadExact(h(2) * 256 + h(3) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        End While
        Return Nothing
    End Function

    Private Sub Send()
        Dim data = mOut.ToArray(), pos = 0, id = 1
        Dim max = mPacketSize - 8
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim pk(n + 7) As Byte
            pk(0) = 4 : pk(1) = If(last, 1, 0) : pk(2) = CByte((n + 8) >> 8) : pk(3) = CByte((n + 8) And 255)
            pk(4) = CByte(mMySpid >> 8) : pk(5) = CByte(mMySpid And 255) : pk(6) = CByte(id And 255)
            Array.Copy(data, pos, pk, 8, n)
            mStream.Write(pk, 0, pk.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
        mStream.Flush()
    End Sub

    Private Shared Function AllHeaders(p As Byte()) As Integer
        Return BitConverter.ToInt32(p, 0)
    End Function

    ' ---- token writers ----
    Private Sub BVarChar(s As String)
        mW.Write(CByte(s.Length)) : mW.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub UsVarChar(s As String)
        mW.Write(CUShort(s.Length)) : mW.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub EnvChange(type As Byte, nv As String, ov As String)
        mW.Write(CByte(&HE3)) : mW.Write(CUShort(3 + 2 * (nv.Length + ov.Length)))
        mW.Write(type) : BVarChar(nv) : BVarChar(ov)
    End Sub

    ''' <summary>Transaction manager request: begin (5), commit (7) or roll back (8) the session's transaction.</summary>
    Private Sub Transact(p As Byte())
        Dim kind = BitConverter.ToUInt16(p, AllHeaders(p)), desc = BitConverter.GetBytes(CLng(mMySpid))
        If kind = 5 Then
            Db.Exec(mConn, "BEGIN IMMEDIATE") : mInTran = True
            TranChange(8, desc, {})
        ElseIf kind = 7 OrElse kind = 8 Then
            EndTran(kind = 7)
            TranChange(If(kind = 7, CByte(9), CByte(10)), {}, desc)
        Else
            ' Only begin, commit and rollback are handled; any other transaction manager request
            ' gets error 50000.
            Throw New TdsError(50000, "Unsupported transaction request " & kind)
        End If
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub EndTran(commit As Boolean)
        If mInTran Then mInTran = False : Db.Exec(mConn, If(commit, "COMMIT", "ROLLBACK"))
    End Sub

    Private Sub TranChange(type As Byte, nv As Byte(), ov As Byte())
        mW.Write(CByte(&HE3)) : mW.Write(CUShort(3 + nv.Length + ov.Length))
        mW.Write(type) : mW.Write(CByte(nv.Length)) : mW.Write(nv) : mW.Write(CByte(ov.Length)) : mW.Write(ov)
    End Sub

    Private Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        mW.Write(token) : mW.Write(CUShort(status)) : mW.Write(CUShort(curCmd)) : mW.Write(count)
    End Sub

    Private Sub ErrorToken(e As TdsError)
        Dim msg = If(e.Message.Length > 4000, e.Message.Substring(0, 4000), e.Message)
        mW.Write(CByte(&HAA)) : mW.Write(CUShort(4 + 1 + 1 + 2 + 2 * msg.Length + 1 + 2 * 9 + 1 + 4))
        mW.Write(e.Number) : mW.Write(CByte(1)) : mW.Write(CByte(16))
        UsVarChar(msg) : BVarChar("SQLSERVER") : BVarChar("") : mW.Write(1)
    End Sub

    Private Sub PreLogin()
        Dim opts = {({CByte(0)}, New Byte() {&HC, 0, 7, &HD0, 0, 0}), ({CByte(1)}, New Byte() {2}), ({CByte(2)}, New Byte() {0}), ({CByte(3)}, New Byte() {}), ({CByte(4)}, New Byte() {0})}
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            mW.Write(o.Item1(0)) : mW.Write(CByte(off >> 8)) : mW.Write(CByte(off And 255)) : mW.Write(CByte(0)) : mW.Write(CByte(o.Item2.Length))
            off += o.Item2.Length
        Next
        mW.Write(CByte(&HFF))
        For Each o In opts : mW.Write(o.Item2) : Next
    End Sub

    Private Sub Login(p As Byte())
        Dim size = BitConverter.ToInt32(p, 8)
        If size >= 512 AndAlso size <= 32767 Then mPacketSize = size
        Dim dbOff = BitConverter.ToUInt16(p, 68), dbLen = BitConverter.ToUInt16(p, 70)
        ' No user name or password is checked, and any database name is accepted: every session
        ' opens the same SQLite files whatever it asked for.
        Dim dbName = If(dbLen > 0, Encoding.Unicode.GetString(p, dbOff, dbLen * 2), "master")
        mConn = Db.Open()
        EnvChange(1, dbName, "master")
        mW.Write(CByte(&HE3)) : mW.Write(CUShort(8)) : mW.Write(CByte(7)) : mW.Write(CByte(5)) : mW.Write(Collation) : mW.Write(CByte(0))
        EnvChange(2, "us_english", "")
        Dim prog = "Microsoft SQL Server"
        mW.Write(CByte(&HAD)) : mW.Write(CUShort(1 + 4 + 1 + 2 * prog.Length + 4))
        mW.Write(CByte(1)) : mW.Write(New Byte() {&H74, 0, 0, 4}) : BVarChar(prog) : mW.Write(New Byte() {&HC, 0, 7, &HD0})
        EnvChange(4, mPacketSize.ToString(), "4096")
        Done(&HFD, 0, 0, 0)
    End Sub

    ' ---- requests ----
    Private Sub Batch(text As String)
        Dim ok = RunText(text, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), &HFD)
        Done(&HFD, If(ok, 0, 2), 0, 0)
    End Sub

    ''' <summary>Runs statements of a text (SET FMTONLY / NO_BROWSETABLE handled here); False after an error.</summary>
    Private Function RunText(text As String, prms As Dictionary(Of String, Object), doneTok As Byte) As Boolean
        Dim rx As New Regex("SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase)
        Dim pos = 0
        Dim pieces As New List(Of Object)
        For Each m As Match In rx.Matches(text)
            pieces.Add(text.Substring(pos, m.Index - pos)) : pieces.Add(m) : pos = m.Index + m.Length
        Next
        pieces.Add(text.Substring(pos))
        For Each pc In pieces
            If TypeOf pc Is Match Then
                Dim m = CType(pc, Match), on_ = m.Groups(2).Value.ToUpperInvariant() = "ON"
                If m.Groups(1).Value.ToUpperInvariant() = "FMTONLY" Then mFmtOnly = on_ Else mBrowse = on_
                Continue For
            End If
            For Each st In SplitStatements(CStr(pc))
                ' A failing statement ends the batch, whereas SQL Server goes on to the next
                ' statement after a statement-level error such as a key violation unless
                ' XACT_ABORT is on.
                If Not RunOne(st, prms, doneTok) Then Return False
            Next
        Next
        Return True
    End Function

    Private Function RunOne(st As String, prms As Dictionary(Of String, Object), doneTok As Byte) As Boolean
        Dim mark = mOut.Length, err As TdsError
        Try
            Statement(st, prms, doneTok)
            Return True
        Catch ex As TdsError
            err = ex
        Catch ex As SqliteException
            ' Only SQLite unique-constraint failures get a SQL Server number (2627); every other
            ' SQLite error, a NOT NULL failure included, goes out as 50000.
            err = New TdsError(If(ex.SqliteErrorCode = 19 AndAlso ex.Message.Contains("UNIQUE"), 2627, 50000), ex.Message)
        Catch ex As Exception
            err = New TdsError(50000, ex.Message)
        End Try
        mOut.SetLength(mark)
        ErrorToken(err)
        Done(doneTok, 3, 0, 0)
        Return False
    End Function

    Private Sub Rpc(p As Byte())
        Dim r As New BinaryReader(New MemoryStream(p), Encoding.Unicode)
        r.BaseStream.Position = AllHeaders(p)
        Dim nameLen = r.ReadUInt16(), procId = 0, procName As String = Nothing
        If nameLen = &HFFFF Then procId = r.ReadUInt16() Else procName = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        r.ReadUInt16()
        Dim lst As New List(Of Tuple(Of String, Object, Boolean))
        While r.BaseStream.Position < p.Length
            Dim nm = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim status = r.ReadByte()
            lst.Add(Tuple.Create(nm, ReadValue(r), (status And 2) <> 0))
        End While
        Dim prms As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim ok = True, saveFmt = mFmtOnly, saveBrowse = mBrowse
        If procId = 10 Then
            For Each x In lst.Skip(2)
                If x.Item3 Then
                    ErrorToken(New TdsError(8178, $"The parameterized query '({lst(1).Item2})' expects the parameter '{x.Item1}', which was not supplied."))
                    Done(&HFF, 3, 0, 0) : ok = False : Exit For
                End If
                prms(x.Item1) = x.Item2
            Next
            If ok Then ok = RunText(CStr(lst(0).Item2), prms, &HFF)
        Else
            Dim key = If(procName, "sp_" & procId).Replace("[", "").Replace("]", "")
            Dim rt As Routine = Nothing
            If Not Db.Routines.TryGetValue(key, rt) AndAlso Not Db.Routines.TryGetValue("dbo." & key, rt) OrElse rt.Kind <> "P" Then
                ErrorToken(New TdsError(2812, $"Could not find stored procedure '{key}'.")) : Done(&HFF, 3, 0, 0) : ok = False
            Else
                For Each n In rt.Params : prms(n) = DBNull.Value : Next
                For Each x In lst : prms(x.Item1) = x.Item2 : Next
                For Each st In rt.Body
                    ' As in a batch, the procedure stops at its first failing statement.
                    If Not RunOne(st, prms, &HFF) Then ok = False : Exit For
                Next
            End If
        End If
        mFmtOnly = saveFmt : mBrowse = saveBrowse
        ' Only a return status of 0 or -6 is sent, never a value given by RETURN, and no
        ' RETURNVALUE tokens follow, so OUTPUT parameters are never sent back.
        mW.Write(CByte(&H79)) : mW.Write(If(ok, 0, -6))
        Done(&HFE, If(ok, 0, 2), &HE0, 0)
    End Sub

    ''' <summary>Reads one RPC parameter (TYPE_INFO and value) as a value SQLite can bind.</summary>
    Private Function ReadValue(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' (n)varchar, (n)char, varbinary, binary
                Dim max = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5)
                Dim b As Byte()
                If max = &HFFFF Then
                    Dim total = r.ReadUInt64()
                    If total = UInt64.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim n = r.ReadInt32()
                        If n = 0 Then Exit Do
                        ms.Write(r.ReadBytes(n), 0, n)
                    Loop
                    b = ms.ToArray()
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    b = r.ReadBytes(n)
                End If
                If t = &HA5 OrElse t = &HAD Then Return b
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
            Case &H63, &H23 ' ntext, text
                r.ReadInt32() : r.ReadBytes(5)
                Dim n = r.ReadInt32()
                If n < 0 Then Return DBNull.Value
                Return If(t = &H63, Encoding.Unicode.GetString(r.ReadBytes(n)), Encoding.Latin1.GetString(r.ReadBytes(n)))
            Case &H6A, &H6C ' decimal
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim sign = r.ReadByte(), b = r.ReadBytes(n - 1)
                ' Decimal parameters pass through a Double, so values past about 15 significant
                ' digits lose precision; money parameters below go the same way.
                Dim v = CDbl(New Numerics.BigInteger(b.Concat({CByte(0)}).ToArray())) / Math.Pow(10, scale)
                Return If(sign = 1, v, -v)
        End Select
        Dim len As Integer
        Select Case t
            Case &H30 : len = 1
            Case &H34 : len = 2
            Case &H38, &H3B, &H3A, &H7A : len = 4
            Case &H7F, &H3E, &H3D, &H3C : len = 8
            Case &H32 : len = 1
            Case Else
                r.ReadByte() : len = r.ReadByte()   ' INTN, BITN, FLTN, DATETIMN, MONEYN, GUID: max length, then actual length
        End Select
        If len = 0 Then Return DBNull.Value
        Dim d = r.ReadBytes(len)
        Select Case t
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case len
                    Case 1 : Return CLng(d(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(d, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(d, 0))
                    Case Else : Return BitConverter.ToInt64(d, 0)
                End Select
            Case &H68, &H32 : Return CLng(If(d(0) <> 0, 1, 0))
            Case &H6D, &H3B, &H3E : Return If(len = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
            Case &H6E, &H3C, &H7A
                Dim m = If(len = 4, CLng(BitConverter.ToInt32(d, 0)), (CLng(BitConverter.ToInt32(d, 0)) << 32) Or BitConverter.ToUInt32(d, 4))
                Return m / 10000.0
            Case &H6F, &H3D, &H3A
                Dim dt As DateTime
                If len = 4 Then
                    dt = New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                Else
                    Dim ticks = BitConverter.ToUInt32(d, 4)
                    dt = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Floor(ticks * 10 / 3.0 + 0.5))
                End If
                Return FormatDate(dt)
            Case &H24 : Return New Guid(d).ToString()
        End Select
        Throw New TdsError(50000, "Unsupported parameter type " & t)
    End Function

    ' ---- statements ----
    Private Sub Statement(tsql As String, prms As Dictionary(Of String, Object), doneTok As Byte)
        Dim tr = Translate(tsql)
        Dim isQuery = tr.FirstWord = "SELECT" OrElse tr.FirstWord = "WITH" OrElse tr.FirstWord = "PRAGMA"
        If mFmtOnly AndAlso Not isQuery Then Return
        ' SET statements other than FMTONLY and NO_BROWSETABLE are answered and ignored, so SET
        ' NOCOUNT ON does not stop the row counts sent in each DONE.
        If tr.FirstWord = "SET" Then Done(doneTok, 1, 0, 0) : Return
        Using cmd = mConn.CreateCommand()
            cmd.CommandText = tr.Sql
            For Each n In tr.Params
                Dim v As Object = Nothing
                If Not prms.TryGetValue(n, v) Then Throw New TdsError(137, $"Must declare the scalar variable ""{n}"".")
                If tr.DateParams.Contains(n) AndAlso ParseDate(v).HasValue Then v = FormatDate(ParseDate(v).Value)
                cmd.Parameters.AddWithValue(n, v)
            Next
            Dim rows As New List(Of Object()), cols As List(Of ResultCol) = Nothing, affected As Integer
            If tr.FirstWord = "UPDATE" Then
                affected = UpdateWithKeysAtEnd(cmd)
            Else
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    Dim st = rd.GetSchemaTable()
                    While rd.Read()
                        Dim v(rd.FieldCount - 1) As Object
                        rd.GetValues(v) : rows.Add(v)
                    End While
                    cols = Columns(rd, st, rows)
                End If
                affected = rd.RecordsAffected
            End Using
            End If
            If {"CREATE", "DROP", "ALTER"}.Contains(tr.FirstWord) Then Db.ClearCache()
            If cols Is Nothing Then
                Dim cur = If(tr.FirstWord = "INSERT", &HC3, If(tr.FirstWord = "UPDATE", &HC5, If(tr.FirstWord = "DELETE", &HC4, 0)))
                Done(doneTok, If(cur = 0, 1, &H11), cur, Math.Max(affected, 0))
                Return
            End If
            ColMetadata(cols)
            If mBrowse Then TabNameColInfo(cols)
            If Not mFmtOnly Then
                For Each row In rows : WriteRow(cols, row) : Next
            End If
            Done(doneTok, &H11, &HC1, If(mFmtOnly, 0, rows.Count))
        End Using
    End Sub

    ''' <summary>
    ''' Runs an UPDATE. SQL Server checks unique keys when the statement ends, SQLite row by row, so an UPDATE that
    ''' moves keys over each other (two sub-items swapping SUBITEM_SEQ) fails in SQLite alone: it is then run on a
    ''' copy of the table without keys, and the copy is written back, which checks the keys once, at the end.
    ''' </summary>
    Private Function UpdateWithKeysAtEnd(cmd As SqliteCommand) As Integer
        Try
            Return cmd.ExecuteNonQuery()
        Catch ex As SqliteException When ex.SqliteErrorCode = 19 AndAlso ex.Message.Contains("UNIQUE")
            Dim p = Regex.Match(cmd.CommandText, "^\s*UPDATE\s+(?:\[?(\w+)\]?\.)?\[?(\w+)\]?", RegexOptions.IgnoreCase).Groups
            Dim sch = If(p(1).Success, "[" & p(1).Value & "].", ""), tbl = sch & "[" & p(2).Value & "]", keep = "[" & p(2).Value & "__keys]"
            Db.Exec(mConn, "SAVEPOINT keys_at_end")
            Try
                Db.Exec(mConn, $"ALTER TABLE {tbl} RENAME TO {keep}")
                Db.Exec(mConn, $"CREATE TABLE {tbl} AS SELECT * FROM {sch}{keep}")
                Dim n = cmd.ExecuteNonQuery()
                Db.Exec(mConn, $"DELETE FROM {sch}{keep}")
                Db.Exec(mConn, $"INSERT INTO {sch}{keep} SELECT * FROM {tbl}")
                Db.Exec(mConn, $"DROP TABLE {tbl}")
                Db.Exec(mConn, $"ALTER TABLE {sch}{keep} RENAME TO [{p(2).Value}]")
                Db.Exec(mConn, "RELEASE keys_at_end")
                Return n
            Catch
                Db.Exec(mConn, "ROLLBACK TO keys_at_end") : Db.Exec(mConn, "RELEASE keys_at_end")
                Throw
            End Try
        End Try
    End Function

    ''' <summary>Result column types from the declared column (PRAGMA table_info) or, for expressions, from the values.</summary>
    Private Function Columns(rd As SqliteDataReader, st As DataTable, rows As List(Of Object())) As List(Of ResultCol)
        Dim l As New List(Of ResultCol)
        For i = 0 To rd.FieldCount - 1
            Dim c As New ResultCol With {.Name = rd.GetName(i)}
            Dim sr = st.Rows(i), tbl = TryCast(sr("BaseTableName"), String), colName = TryCast(sr("BaseColumnName"), String)
            Dim decl As ColDecl = Nothing
            If Not String.IsNullOrEmpty(tbl) AndAlso Not String.IsNullOrEmpty(colName) Then
                c.Schema = If(TryCast(sr("BaseCatalogName"), String), "main")
                c.Table = tbl : c.BaseName = colName
                decl = Db.TableInfo(mConn, c.Schema, tbl).FirstOrDefault(Function(x) String.Equals(x.Name, colName, StringComparison.OrdinalIgnoreCase))
            End If
            Dim ix = i
            Dim vals = rows.Select(Function(r) r(ix)).Where(Function(v) v IsNot Nothing AndAlso TypeOf v IsNot DBNull).ToList()
            If decl IsNot Nothing Then
                SetKind(c, decl.Type)
                c.Nullable = Not decl.NotNull OrElse vals.Count < rows.Count
                c.Identity = decl.Identity : c.Key = decl.Key
            Else
                c.Table = Nothing
                If c.Name.ToLowerInvariant() = "last_insert_rowid()" Then c.Kind = "DEC" : c.Prec = 38 : c.Scale = 0
                If Not Regex.IsMatch(c.Name, "^[A-Za-z_#@$][\w#@$]*$") Then c.Name = ""
            End If
            If c.Kind Is Nothing OrElse Not vals.All(Function(v) Fits(c.Kind, v)) Then Infer(c, vals)
            If c.Kind = "STR" AndAlso c.Size <> -1 Then
                Dim longest = If(vals.Count = 0, 0, vals.Max(Function(v) Db.Str(v).Length))
                ' Text columns are widened to the longest value in the result, and past 4000
                ' characters become max, so the reported size can differ from the declared one.
                If longest > c.Size Then c.Size = If(longest > 4000, -1, Math.Max(longest, 1))
            End If
            l.Add(c)
        Next
        Return l
    End Function

    Private Shared Sub SetKind(c As ResultCol, t As String)
        Dim m = Regex.Match(t, "\((\d+)(?:\s*,\s*(\d+))?\)")
        If t.StartsWith("INTEGER") OrElse (t.Contains("INT") AndAlso Not t.Contains("BIG") AndAlso Not t.Contains("SMALL") AndAlso Not t.Contains("TINY")) Then
            c.Kind = "I4"
        ElseIf t.Contains("BIGINT") Then : c.Kind = "I8"
        ElseIf t.Contains("SMALLINT") Then : c.Kind = "I2"
        ElseIf t.Contains("TINYINT") Then : c.Kind = "I1"
        ElseIf t.StartsWith("BIT") Then : c.Kind = "BIT"
        ElseIf t.Contains("MONEY") Then : c.Kind = "DEC" : c.Prec = If(t.StartsWith("SMALL"), 10, 19) : c.Scale = 4
        ElseIf t.Contains("DECIMAL") OrElse t.Contains("NUMERIC") Then
            c.Kind = "DEC" : c.Prec = If(m.Success, CByte(m.Groups(1).Value), 18) : c.Scale = If(m.Success AndAlso m.Groups(2).Success, CByte(m.Groups(2).Value), 0)
        ElseIf t.Contains("FLOAT") OrElse t.Contains("DOUB") Then : c.Kind = "F8"
        ElseIf t.Contains("REAL") Then : c.Kind = "F4"
        ElseIf t.Contains("DATE") OrElse t.Contains("TIME") Then : c.Kind = "DT"
        ElseIf t.Contains("CHAR") OrElse t.Contains("TEXT") OrElse t.Contains("CLOB") Then
            c.Kind = "STR" : c.Size = If(m.Success AndAlso Not t.Contains("TEXT"), CInt(m.Groups(1).Value), -1)
            If c.Size > 4000 Then c.Size = -1
        ElseIf t.Contains("BLOB") OrElse t.Contains("BINARY") OrElse t.Contains("IMAGE") Then : c.Kind = "BIN"
        End If
    End Sub

    Private Shared Function Fits(kind As String, v As Object) As Boolean
        Select Case kind
            Case "I1", "I2", "I4", "I8", "BIT"
                If TypeOf v IsNot Long Then Return False
                Dim x = CLng(v)
                Return kind = "I8" OrElse kind = "BIT" OrElse (kind = "I4" AndAlso x >= Integer.MinValue AndAlso x <= Integer.MaxValue) OrElse
                    (kind = "I2" AndAlso x >= Short.MinValue AndAlso x <= Short.MaxValue) OrElse (kind = "I1" AndAlso x >= 0 AndAlso x <= 255)
            Case "F4", "F8", "DEC" : Return TypeOf v Is Long OrElse TypeOf v Is Double
            Case "DT" : Return ParseDate(v).HasValue
            Case "BIN" : Return TypeOf v Is Byte()
            Case Else : Return TypeOf v IsNot Byte()
        End Select
    End Function

    Private Shared Sub Infer(c As ResultCol, vals As List(Of Object))
        c.Nullable = True : c.Identity = False
        ' An expression column with no non-null value is typed int, whatever the expression, where
        ' SQL Server derives the type from the expression.
        If vals.Count = 0 Then c.Kind = "I4" : Return
        If vals.All(Function(v) TypeOf v Is Long) Then
            c.Kind = If(vals.All(Function(v) Fits("I4", v)), "I4", "I8")
        ElseIf vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
            c.Kind = "F8"
        ElseIf vals.All(Function(v) TypeOf v Is String AndAlso ParseDate(v).HasValue) Then
            c.Kind = "DT"
        ElseIf vals.All(Function(v) TypeOf v Is Byte()) Then
            c.Kind = "BIN"
        Else
            c.Kind = "STR" : c.Size = 1
        End If
    End Sub

    Private Shared Function IntSize(k As String) As Byte
        Return If(k = "I1", 1, If(k = "I2", 2, If(k = "I4", 4, 8)))
    End Function

    Private Sub ColMetadata(cols As List(Of ResultCol))
        mW.Write(CByte(&H81)) : mW.Write(CUShort(cols.Count))
        For Each c In cols
            mW.Write(0)
            Dim flags = If(c.Nullable, 1, 0) Or If(c.Identity, &H10, If(c.Table IsNot Nothing, 8, 0))
            mW.Write(CUShort(flags))
            Select Case c.Kind
                Case "I1", "I2", "I4", "I8"
                    If c.Nullable Then
                        mW.Write(CByte(&H26)) : mW.Write(IntSize(c.Kind))
                    Else
                        mW.Write(CByte(If(c.Kind = "I1", &H30, If(c.Kind = "I2", &H34, If(c.Kind = "I4", &H38, &H7F)))))
                    End If
                Case "BIT" : If c.Nullable Then mW.Write(New Byte() {&H68, 1}) Else mW.Write(CByte(&H32))
                Case "F8" : If c.Nullable Then mW.Write(New Byte() {&H6D, 8}) Else mW.Write(CByte(&H3E))
                Case "F4" : If c.Nullable Then mW.Write(New Byte() {&H6D, 4}) Else mW.Write(CByte(&H3B))
                ' Every date or time column, date, time and datetime2 included, is sent in the
                ' 8-byte days-and-ticks form, where SQL Server sends each in its own type.
                Case "DT" : If c.Nullable Then mW.Write(New Byte() {&H6F, 8}) Else mW.Write(CByte(&H3D))
                Case "DEC" : mW.Write(New Byte() {&H6A, 17, c.Prec, c.Scale})
                Case "BIN" : mW.Write(CByte(&HA5)) : mW.Write(CUShort(&HFFFF))
                ' All text columns use the type that ReadValue reads as UTF-16, so a varchar
                ' column is sent as if it were nvarchar.
                Case Else : mW.Write(CByte(&HE7)) : mW.Write(CUShort(If(c.Size = -1, &HFFFF, c.Size * 2))) : mW.Write(Collation)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Private Sub TabNameColInfo(cols As List(Of ResultCol))
        Dim tabs = cols.Where(Function(c) c.Table IsNot Nothing).Select(Function(c) (c.Schema, c.Table)).Distinct().ToList()
        Dim b As New MemoryStream, w As New BinaryWriter(b)
        For Each t In tabs
            Dim parts = If(t.Schema.ToLowerInvariant() = "main", {t.Table}, {t.Schema, t.Table})
            w.Write(CByte(parts.Length))
            For Each p In parts : w.Write(CUShort(p.Length)) : w.Write(Encoding.Unicode.GetBytes(p)) : Next
        Next
        mW.Write(CByte(&HA4)) : mW.Write(CUShort(b.Length)) : mW.Write(b.ToArray())
        b.SetLength(0)
        For i = 0 To cols.Count - 1
            Dim c = cols(i), ti = If(c.Table Is Nothing, 0, tabs.IndexOf((c.Schema, c.Table)) + 1)
            Dim status = If(ti = 0, 4, 0) Or If(c.Key, 8, 0) Or If(ti > 0 AndAlso Not String.Equals(c.Name, c.BaseName, StringComparison.Ordinal), &H20, 0)
            w.Write(CByte(i + 1)) : w.Write(CByte(ti)) : w.Write(CByte(status))
            If (status And &H20) <> 0 Then w.Write(CByte(c.BaseName.Length)) : w.Write(Encoding.Unicode.GetBytes(c.BaseName))
        Next
        mW.Write(CByte(&HA5)) : mW.Write(CUShort(b.Length)) : mW.Write(b.ToArray())
    End Sub

    Private Sub WriteRow(cols As List(Of ResultCol), row As Object())
        mW.Write(CByte(&HD1))
        For i = 0 To cols.Count - 1
            Dim c = cols(i), v = row(i), isNull = v Is Nothing OrElse TypeOf v Is DBNull
            Select Case c.Kind
                Case "I1", "I2", "I4", "I8"
                    Dim n = IntSize(c.Kind)
                    If c.Nullable Then mW.Write(If(isNull, CByte(0), n))
                    If Not isNull Then
                        Dim x = Convert.ToInt64(v)
                        If n = 1 Then mW.Write(CByte(x)) Else If n = 2 Then mW.Write(CShort(x)) Else If n = 4 Then mW.Write(CInt(x)) Else mW.Write(x)
                    End If
                Case "BIT"
                    If c.Nullable Then mW.Write(If(isNull, CByte(0), CByte(1)))
                    If Not isNull Then mW.Write(CByte(If(Convert.ToDouble(v) <> 0, 1, 0)))
                Case "F8", "F4"
                    If c.Nullable Then mW.Write(If(isNull, CByte(0), CByte(If(c.Kind = "F8", 8, 4))))
                    If Not isNull Then If c.Kind = "F8" Then mW.Write(Convert.ToDouble(v)) Else mW.Write(Convert.ToSingle(v))
                Case "DT"
                    If c.Nullable Then mW.Write(If(isNull, CByte(0), CByte(8)))
                    If Not isNull Then
                        Dim d = ParseDate(v).Value
                        Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                        mW.Write(days) : mW.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                    End If
                Case "DEC"
                    If isNull Then mW.Write(CByte(0)) : Continue For
                    Dim x = Math.Round(Convert.ToDecimal(v), c.Scale)
                    Dim u = Decimal.Truncate(Math.Abs(x) * CDec(Math.Pow(10, c.Scale)))
                    Dim bits = Decimal.GetBits(u)
                    mW.Write(CByte(17)) : mW.Write(CByte(If(x < 0, 0, 1)))
                    mW.Write(bits(0)) : mW.Write(bits(1)) : mW.Write(bits(2)) : mW.Write(0)
                Case "BIN"
                    If isNull Then mW.Write(ULong.MaxValue) : Continue For
                    Dim b = CType(v, Byte())
                    mW.Write(CULng(b.Length))
                    If b.Length > 0 Then mW.Write(b.Length) : mW.Write(b)
                    mW.Write(0)
                Case Else
                    Dim s = If(isNull, Nothing, Db.Str(v))
                    If c.Size = -1 Then
                        If isNull Then mW.Write(ULong.MaxValue) : Continue For
                        mW.Write(CULng(s.Length * 2))
                        If s.Length > 0 Then mW.Write(s.Length * 2) : mW.Write(Encoding.Unicode.GetBytes(s))
                        mW.Write(0)
                    ElseIf isNull Then
                        mW.Write(CUShort(&HFFFF))
                    Else
                        mW.Write(CUShort(s.Length * 2)) : mW.Write(Encoding.Unicode.GetBytes(s))
                    End If
            End Select
        Next
    End Sub
End Class
