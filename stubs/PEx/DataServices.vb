' Stand-in of the vendor framework (PEx.Common ssDatabaseServices, clsProactisLookups, clsCalculations and the
' shared data access the record classes use), written from the library's call sites.
Imports System.Globalization

Namespace PEx.Common

    ''' <summary>
    ''' Shared data access for the stand-in's record classes: parameterised SELECTs, commands and one-row
    ''' saves through SqlDataAdapter and SqlCommandBuilder. Values are passed as name/value pairs.
    ''' </summary>
    Friend Module modData

        Private Function NewCommand(ByVal cn As SqlConnection, ByVal strSQL As String, ByVal params() As Object) As SqlCommand
            Dim cmd As New SqlCommand(strSQL, cn)
            For intParam As Integer = 0 To params.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(params(intParam)), If(params(intParam + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' The rows of a SELECT; params are name, value, name, value...
        ''' </summary>
        Friend Function GetTable(ByVal strConnect As String, ByVal strSQL As String, ByVal ParamArray params() As Object) As DataTable
            Using cn As New SqlConnection(strConnect)
                cn.Open()
                Dim adp As New SqlDataAdapter(NewCommand(cn, strSQL, params))
                Dim dt As New DataTable("Lookup")
                adp.Fill(dt)
                Return dt
            End Using
        End Function

        ''' <summary>
        ''' Runs an UPDATE or DELETE and returns the rows affected.
        ''' </summary>
        Friend Function Execute(ByVal strConnect As String, ByVal strSQL As String, ByVal ParamArray params() As Object) As Integer
            Using cn As New SqlConnection(strConnect)
                cn.Open()
                Return NewCommand(cn, strSQL, params).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Inserts or updates the one row of strTable matching the key columns, writing the value columns the
        ''' table has (others are skipped). Returns the rows written.
        ''' </summary>
        Friend Function SaveRow(ByVal strConnect As String, ByVal strTable As String, ByVal keys As Dictionary(Of String, Object),
                                ByVal values As Dictionary(Of String, Object)) As Integer
            Dim strWhere As New List(Of String)
            Dim params As New List(Of Object)
            For Each kv As KeyValuePair(Of String, Object) In keys
                strWhere.Add(kv.Key & " = @" & kv.Key)
                params.Add("@" & kv.Key) : params.Add(kv.Value)
            Next
            Using cn As New SqlConnection(strConnect)
                cn.Open()
                Dim adp As New SqlDataAdapter(NewCommand(cn, "SELECT * FROM " & strTable & " WHERE " & String.Join(" AND ", strWhere), params.ToArray()))
                Dim cmb As New SqlCommandBuilder(adp)
                Dim ds As New DataSet("dsSave")
                adp.Fill(ds, "Save")
                Dim dt As DataTable = ds.Tables(0)
                Dim dr As DataRow
                If dt.Rows.Count = 0 Then
                    dr = dt.NewRow()
                    For Each kv As KeyValuePair(Of String, Object) In keys
                        dr(kv.Key) = If(kv.Value, DBNull.Value)
                    Next
                Else
                    dr = dt.Rows(0)
                End If
                For Each kv As KeyValuePair(Of String, Object) In values
                    If dt.Columns.Contains(kv.Key) Then dr(kv.Key) = If(kv.Value, DBNull.Value)
                Next
                If dt.Rows.Count = 0 Then dt.Rows.Add(dr)
                Return adp.Update(ds, "Save")
            End Using
        End Function

        ''' <summary>
        ''' A column of a row as text, number or date; the default when the column is missing or NULL.
        ''' </summary>
        Friend Function Col(ByVal dr As DataRow, ByVal strColumn As String, ByVal objDefault As Object) As Object
            If dr Is Nothing OrElse Not dr.Table.Columns.Contains(strColumn) OrElse dr.IsNull(strColumn) Then Return objDefault
            Return dr(strColumn)
        End Function

        Friend Function ColStr(ByVal dr As DataRow, ByVal strColumn As String) As String
            Return CStr(Col(dr, strColumn, ""))
        End Function

        Friend Function ColDbl(ByVal dr As DataRow, ByVal strColumn As String) As Double
            Return CDbl(Col(dr, strColumn, 0.0))
        End Function

        ''' <summary>
        ''' An Object from a DataRow (Nothing, DBNull, a number or numeric text) as a Double; 0 when blank.
        ''' </summary>
        Friend Function ToDbl(ByVal value As Object) As Double
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            If TypeOf value Is String Then
                Dim dbl As Double
                If Double.TryParse(CStr(value), NumberStyles.Any, CultureInfo.InvariantCulture, dbl) Then Return dbl
                Return 0
            End If
            Return CDbl(value)
        End Function

        ''' <summary>
        ''' Length of a document number's label, the text before its trailing digits ("SFSI12" gives 4).
        ''' </summary>
        Friend Function LabelLength(ByVal strDocNo As String) As Integer
            Dim intLength As Integer = strDocNo.Length
            While intLength > 0 AndAlso Char.IsDigit(strDocNo(intLength - 1))
                intLength -= 1
            End While
            Return intLength
        End Function

        ''' <summary>
        ''' Builds a name/value map from pairs.
        ''' </summary>
        Friend Function Map(ByVal ParamArray pairs() As Object) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For intPair As Integer = 0 To pairs.Length - 2 Step 2
                d(CStr(pairs(intPair))) = pairs(intPair + 1)
            Next
            Return d
        End Function

    End Module

    ''' <summary>
    ''' Running SQL text supplied complete by the caller.
    ''' </summary>
    Public Class ssDatabaseServices

        ''' <summary>
        ''' Fills a DataSet with the result of strSQL (result in Tables(0)). Nothing when there are no rows, or
        ''' on error with the message in strError. Arguments 4 to 6 (always "", "", 0) change nothing.
        ''' </summary>
        Public Shared Function ssGetDataset(ByVal dl As clsDatabaseLogon, ByRef strError As String, ByVal strSQL As String,
                                            ByVal strArg4 As String, ByVal strArg5 As String, ByVal intArg6 As Integer) As DataSet
            Try
                Using cn As New SqlConnection(dl.ConnectString)
                    cn.Open()
                    Dim adp As New SqlDataAdapter(New SqlCommand(strSQL, cn))
                    Dim ds As New DataSet("dsData")
                    adp.Fill(ds, "Data")
                    If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return Nothing
                    Return ds
                End Using
            Catch ex As Exception
                strError = ex.Message
                Return Nothing
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Look-ups of the document system.
    ''' </summary>
    Public Class clsProactisLookups

        ''' <summary>
        ''' The text of a clsDocument return code from DSDBA.IMPORT_ERRORS; "Import error code N" when the code
        ''' has no text or the table cannot be read.
        ''' </summary>
        Public Shared Function GetImportErrorText(ByVal dl As clsDatabaseLogon, ByVal intCode As Integer) As String
            Try
                Dim dt As DataTable = GetTable(dl.ConnectString, "SELECT ERROR_TEXT FROM DSDBA.IMPORT_ERRORS WHERE ERROR_CODE = @Code", "@Code", intCode)
                If dt.Rows.Count > 0 AndAlso Not dt.Rows(0).IsNull(0) Then Return CStr(dt.Rows(0)(0))
            Catch
            End Try
            Return "Import error code " & intCode.ToString()
        End Function

        ''' <summary>
        ''' "yearcode:period" of the company's accounting period (DSDBA.ACCOUNTING_PERIODS) holding dt; "" when
        ''' none does or on error.
        ''' </summary>
        Public Shared Function GetYearAndPeriod(ByVal dl As clsDatabaseLogon, ByVal dt As Date) As String
            Try
                Dim dtPeriods As DataTable = GetTable(dl.ConnectString, "SELECT YEARCODE, PERIOD FROM DSDBA.ACCOUNTING_PERIODS" &
                    " WHERE COMPANY = @Company AND START_DATE <= @Date AND END_DATE >= @Date", "@Company", If(dl.CompanyCode, ""), "@Date", dt.Date)
                If dtPeriods.Rows.Count = 0 Then Return ""
                Dim strYear As String = ColStr(dtPeriods.Rows(0), "YEARCODE").Trim()
                Dim strPeriod As String = Convert.ToString(Col(dtPeriods.Rows(0), "PERIOD", ""), CultureInfo.InvariantCulture).Trim()
                If strYear = "" OrElse strPeriod = "" Then Return ""
                Return strYear & ":" & strPeriod
            Catch
                Return ""
            End Try
        End Function

    End Class

End Namespace
