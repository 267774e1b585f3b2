' Stand-in of the vendor framework (PEx.Net helper modules ssStrings, ssDatesAndTimes, ssGlobal_Static,
' ssLogFiles, ssControls), written from the library's call sites.
Imports System.Globalization

Namespace PEx.Net

    ''' <summary>
    ''' String helpers.
    ''' </summary>
    Public Module ssStrings

        ''' <summary>
        ''' A constant marker text (longer than any surcharge group code). It is no key and decrypts nothing.
        ''' </summary>
        Public Function ssEncryptionKey() As String
            Return "<PEx:no-group-marker>"
        End Function

        ''' <summary>
        ''' Text before the first strChar; the whole text when strChar is absent; "" for Nothing.
        ''' </summary>
        Public Function ssLeftOfChar(ByVal strText As String, ByVal strChar As String) As String
            If String.IsNullOrEmpty(strText) Then Return ""
            If String.IsNullOrEmpty(strChar) Then Return strText
            Dim intPos As Integer = strText.IndexOf(strChar, StringComparison.Ordinal)
            If intPos < 0 Then Return strText
            Return strText.Substring(0, intPos)
        End Function

        ''' <summary>
        ''' Text after the first strChar; the whole text when strChar is absent; "" for Nothing.
        ''' </summary>
        Public Function ssRightOfChar(ByVal strText As String, ByVal strChar As String) As String
            If String.IsNullOrEmpty(strText) Then Return ""
            If String.IsNullOrEmpty(strChar) Then Return strText
            Dim intPos As Integer = strText.IndexOf(strChar, StringComparison.Ordinal)
            If intPos < 0 Then Return strText
            Return strText.Substring(intPos + strChar.Length)
        End Function

        ''' <summary>
        ''' The last non-empty line of a stack trace, trimmed; "" for Nothing. Never throws.
        ''' </summary>
        Public Function ssStackTraceLastEntry(ByVal strStackTrace As String) As String
            If String.IsNullOrEmpty(strStackTrace) Then Return ""
            Dim strLines() As String = strStackTrace.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
            For intLine As Integer = strLines.Length - 1 To 0 Step -1
                If strLines(intLine).Trim() <> "" Then Return strLines(intLine).Trim()
            Next
            Return ""
        End Function

    End Module

    ''' <summary>
    ''' Date texts for SQL. yyyyMMdd is read as a date by SQL Server whatever its language or DATEFORMAT.
    ''' </summary>
    Public Module ssDatesAndTimes

        ''' <summary>
        ''' The day of dt at its start, as SQL text without quotes (yyyyMMdd).
        ''' </summary>
        Public Function ssSQLDateString(ByVal dt As Date) As String
            Return dt.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The day of dt at its end, as SQL text without quotes (yyyyMMdd 23:59:59).
        ''' </summary>
        Public Function ssSQLDateString2359(ByVal dt As Date) As String
            Return dt.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & " 23:59:59"
        End Function

        ''' <summary>
        ''' The last day of the month before dt's month.
        ''' </summary>
        Public Function ssEndOfLastMonth(ByVal dt As Date) As Date
            Return New Date(dt.Year, dt.Month, 1).AddDays(-1)
        End Function

    End Module

    ''' <summary>
    ''' General helpers.
    ''' </summary>
    Public Module ssGlobal_Static

        ''' <summary>
        ''' valueIfNull when value is Nothing or DBNull, else value.
        ''' </summary>
        Public Function ssNz(ByVal value As Object, ByVal valueIfNull As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return valueIfNull
            Return value
        End Function

    End Module

    ''' <summary>
    ''' Appending to log files. Failures are swallowed: callers write logs from inside Catch blocks.
    ''' </summary>
    Public Module ssLogFiles

        ''' <summary>
        ''' Appends strText and a new line to strFile, creating the file when needed.
        ''' </summary>
        Public Sub AddToFile(ByVal strFile As String, ByVal strText As String)
            If String.IsNullOrEmpty(strFile) Then Exit Sub
            Try
                File.AppendAllText(strFile, strText & Environment.NewLine)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' As AddToFile, with the current date and time in front of the text.
        ''' </summary>
        Public Sub AddToFileWithTimestamp(ByVal strFile As String, ByVal strText As String)
            AddToFile(strFile, Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & " " & strText)
        End Sub

    End Module

    ''' <summary>
    ''' Form and grid helpers.
    ''' </summary>
    Public Module ssControls

        ''' <summary>
        ''' Applies the font face and size to the form (its controls inherit it). An empty face or a size of
        ''' 0 or less leaves the form as it is.
        ''' </summary>
        Public Sub ApplyFontToForm(ByVal frm As Form, ByVal strFontFace As String, ByVal sngFontSize As Single)
            If frm Is Nothing OrElse String.IsNullOrEmpty(strFontFace) OrElse sngFontSize <= 0 Then Exit Sub
            Try
                frm.Font = New Font(strFontFace, sngFontSize)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The cell's value as text; "" for Nothing or DBNull.
        ''' </summary>
        Public Function GetValueFromCellAsString(ByVal cell As DataGridViewCell) As String
            If cell Is Nothing OrElse cell.Value Is Nothing OrElse IsDBNull(cell.Value) Then Return ""
            Return cell.Value.ToString()
        End Function

        ''' <summary>
        ''' The cell's value as a number (text read in the current culture); 0 for blank or unreadable
        ''' values.
        ''' </summary>
        Public Function GetValueFromCellAsDouble(ByVal cell As DataGridViewCell, ByVal blnFlag As Boolean) As Double
            Return ToDouble(If(cell Is Nothing, Nothing, cell.Value))
        End Function

        ''' <summary>
        ''' A check-box cell as 1 (True or "1") or 0.
        ''' </summary>
        Public Function GetValueFromCellAsInteger(ByVal cell As DataGridViewCell) As Integer
            If cell Is Nothing OrElse cell.Value Is Nothing OrElse IsDBNull(cell.Value) Then Return 0
            If TypeOf cell.Value Is Boolean Then Return If(CBool(cell.Value), 1, 0)
            Dim strValue As String = cell.Value.ToString().Trim()
            If strValue.Equals("True", StringComparison.OrdinalIgnoreCase) Then Return 1
            Dim dblValue As Double
            If Double.TryParse(strValue, NumberStyles.Any, CultureInfo.CurrentCulture, dblValue) Then Return CInt(dblValue)
            Return 0
        End Function

        ''' <summary>
        ''' The sum of the column's values over all rows; blank cells are skipped.
        ''' </summary>
        Public Function GetValueFromGridColumn(ByVal dgv As DataGridView, ByVal intCol As Integer) As Double
            Dim dblSum As Double = 0
            If dgv Is Nothing OrElse intCol < 0 OrElse intCol >= dgv.Columns.Count Then Return 0
            For Each row As DataGridViewRow In dgv.Rows
                If Not row.IsNewRow Then dblSum += ToDouble(row.Cells(intCol).Value)
            Next
            Return dblSum
        End Function

        ''' <summary>
        ''' The number of rows whose text in column intCol equals strText (case-insensitive), or contains it
        ''' when blnPartial. 0 means no match.
        ''' </summary>
        Public Function TestTextInGrid(ByVal dgv As DataGridView, ByVal intCol As Integer, ByVal strText As String, ByVal blnPartial As Boolean) As Integer
            Dim intCount As Integer = 0
            If dgv Is Nothing OrElse intCol < 0 OrElse intCol >= dgv.Columns.Count Then Return 0
            If strText Is Nothing Then strText = ""
            For Each row As DataGridViewRow In dgv.Rows
                If row.IsNewRow Then Continue For
                Dim strCell As String = GetValueFromCellAsString(row.Cells(intCol))
                If blnPartial Then
                    If strCell.IndexOf(strText, StringComparison.OrdinalIgnoreCase) >= 0 Then intCount += 1
                ElseIf String.Equals(strCell.Trim(), strText.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    intCount += 1
                End If
            Next
            Return intCount
        End Function

        ''' <summary>
        ''' Grid look: row header width and row height (the caller passes 12 and 21). The other arguments
        ''' (always 0, False, False, 0, 0) change nothing; columns, rows allowed, cell colours and read-only
        ''' settings are left alone.
        ''' </summary>
        Public Sub SetGridStyle(ByVal dgv As DataGridView, ByVal intRowHeaderWidth As Integer, ByVal intRowHeight As Integer,
                                ByVal intArg3 As Integer, ByVal blnArg4 As Boolean, ByVal blnArg5 As Boolean,
                                ByVal intArg6 As Integer, ByVal intArg7 As Integer)
            If dgv Is Nothing Then Exit Sub
            Try
                If intRowHeaderWidth >= 4 Then dgv.RowHeadersWidth = intRowHeaderWidth
                If intRowHeight > 0 Then
                    dgv.RowTemplate.Height = intRowHeight
                    For Each row As DataGridViewRow In dgv.Rows
                        row.Height = intRowHeight
                    Next
                End If
            Catch
            End Try
        End Sub

        Private Function ToDouble(ByVal value As Object) As Double
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal OrElse TypeOf value Is Integer Then Return CDbl(value)
            Dim dblValue As Double
            If Double.TryParse(value.ToString().Trim(), NumberStyles.Any, CultureInfo.CurrentCulture, dblValue) Then Return dblValue
            Return 0
        End Function

    End Module

End Namespace
