' Fills Windows Forms lists (ComboBox, ListBox, ListView and DataGridView) with code and
' description pairs, either from rows built in memory or from SQL Server queries run on the
' connection string of the passed clsDatabaseLogon. Each database method opens its own
' SqlConnection, builds the SQL text, fills a DataSet through a SqlDataAdapter, then binds the
' first table with ValueMember CODE and DisplayMember DESCRIPTION or copies its rows into the
' control one by one, and closes the connection. Many combo queries UNION a constant first column
' (1 for a placeholder, 2 for an all row, 2 or 3 for data) and sort on it, so the extra rows stay
' above the data. Errors are handled in three ways: shown in a message box, swallowed behind a
' Nothing, False or 0 result, or left to reach the caller after a Finally closes the connection.
' The estimates listing with duplicates calls GetContractNumbersForEstimate once for each row that
' has no contract reference of its own.
Imports PEx.Common
Imports PEx.Common.clsGlobal_Static
Imports PEx.Net.ssDatesAndTimes
Imports PEx.Net.ssGlobal_Static
Imports Melnoro.Common.clsLookups
Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Every member is Shared and the class keeps no fields, so no state passes between calls. Each
''' database method reads dl.ConnectString and opens its connection before entering its Try block,
''' so a failure to open always reaches the caller, whatever error handling the method uses
''' afterwards.
''' </summary>
Public Class clsPopulate

#Region "DEMETER STUFF"

    ''' <summary>
    ''' Builds the report list in memory with no database access: a two-column DataTable of CODE and
    ''' DESCRIPTION rows, the XXX placeholder first, bound to the combo and left on that
    ''' placeholder. While SelectedValue is XXX, no report has been chosen.
    ''' </summary>
    Public Shared Sub PopulateReportComboDM(ByVal cboToPop As ComboBox)

        ' A VB array declared with upper bound 1 has two slots, one per column. The same array is
        ' refilled for each row; DataRowCollection.Add copies the values into a new row, so
        ' overwriting the array afterwards does not change rows already added.
        Dim strReportArray(1) As String, intA As Int16
        Dim dtCodes As New DataTable

        ' Columns added by name only are of type String. Every CODE value, including the
        ' numeric-looking ones in later methods, therefore comes back from SelectedValue as a
        ' string.
        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")

        strReportArray(0) = "XXX"
        strReportArray(1) = "<Select Report>"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LCI"
        strReportArray(1) = "Credit Insurance Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LCR"
        strReportArray(1) = "Customer Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LDR"
        strReportArray(1) = "Debtors Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LDU"
        strReportArray(1) = "Duty Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LFS"
        strReportArray(1) = "Forward Sales Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LFX"
        strReportArray(1) = "FX Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LNC"
        strReportArray(1) = "New Contracts Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LPL"
        strReportArray(1) = "Profit and Loss Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LUS"
        strReportArray(1) = "Updated Shipments List"
        dtCodes.Rows.Add(strReportArray)

        ' DataSource is set before the member names. SelectedIndex is set last, once the rows are
        ' bound. Index 0 is the placeholder, because it was added first.
        cboToPop.DataSource = dtCodes
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        cboToPop.SelectedIndex = 0

    End Sub

#End Region

#Region "APOLLO STUFF"

    ''' <summary>
    ''' Same in-memory build as the report list above, with a shorter set of report codes and the
    ''' same XXX placeholder selected first.
    ''' </summary>
    Public Shared Sub PopulateReportComboAS(ByVal cboToPop As ComboBox)

        Dim strReportArray(1) As String, intA As Int16
        Dim dtCodes As New DataTable

        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")

        strReportArray(0) = "XXX"
        strReportArray(1) = "<Select Report>"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LTS"
        strReportArray(1) = "Trading Status Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LTE"
        strReportArray(1) = "Trading Experience Report"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "LAC"
        strReportArray(1) = "Agency Commissions Report"
        dtCodes.Rows.Add(strReportArray)

        cboToPop.DataSource = dtCodes
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        cboToPop.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Two fixed status rows, A and I, with no placeholder. Unlike the report lists, no
    ''' SelectedIndex is set, so the current row is whatever the data binding makes it.
    ''' </summary>
    Public Shared Sub PopulateSTASStatusCombo(ByVal cboToPop As ComboBox)

        Dim strReportArray(1) As String, intA As Int16
        Dim dtCodes As New DataTable

        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")
        strReportArray(0) = "A"
        strReportArray(1) = "Active"
        dtCodes.Rows.Add(strReportArray)
        strReportArray(0) = "I"
        strReportArray(1) = "Inactive"
        dtCodes.Rows.Add(strReportArray)
        cboToPop.DataSource = dtCodes
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

    End Sub

    ''' <summary>
    ''' Container sizes are kept as the string codes 20, 40 and NA; the foot mark appears only in
    ''' the displayed text. There is no placeholder and no explicit selection.
    ''' </summary>
    Public Shared Sub PopulateSTAContainerCombo(ByVal cboToPop As ComboBox)

        Dim strReportArray(1) As String, intA As Integer
        Dim dtCodes As New DataTable

        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")
        strReportArray(0) = "20"
        strReportArray(1) = "20'"
        dtCodes.Rows.Add(strReportArray)
        strReportArray(0) = "40"
        strReportArray(1) = "40'"
        dtCodes.Rows.Add(strReportArray)
        strReportArray(0) = "NA"
        strReportArray(1) = "N/A"
        dtCodes.Rows.Add(strReportArray)
        cboToPop.DataSource = dtCodes
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

    End Sub

    ''' <summary>
    ''' The codes 1 to 5 line up with the intWhich cases of PopulateSTAProductCombo: 1 is the
    ''' commodity table, 2 the type/specie table, and 3 to 5 the three description tables. Code 0 is
    ''' the placeholder and has no matching case there. The codes are strings here, so a caller
    ''' passing one on must convert it to a number first.
    ''' </summary>
    Public Shared Sub PopulateSTAProductTableCombo(ByVal cboToPop As ComboBox)

        Dim strReportArray(1) As String, intA As Integer
        Dim dtCodes As New DataTable

        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")

        strReportArray(0) = "0"
        strReportArray(1) = "<Select Listing>"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "1"
        strReportArray(1) = "Commodities"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "2"
        strReportArray(1) = "Type/Specie"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "3"
        strReportArray(1) = "Decscription 1"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "4"
        strReportArray(1) = "Decscription 2"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "5"
        strReportArray(1) = "Decscription 3"
        dtCodes.Rows.Add(strReportArray)

        cboToPop.DataSource = dtCodes
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

    End Sub

    ''' <summary>
    ''' Thirteen rows: the 0 placeholder and twelve listings numbered 1 to 12. The codes are
    ''' strings, so the list order comes only from the order in which the rows are added here.
    ''' </summary>
    Public Shared Sub PopulateSTAMasterTableCombo(ByVal cboToPop As ComboBox)

        Dim strReportArray(1) As String, intA As Integer
        Dim dtCodes As New DataTable

        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")

        strReportArray(0) = "0"
        strReportArray(1) = "<Select Listing>"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "1"
        strReportArray(1) = "Packing"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "2"
        strReportArray(1) = "Quantities"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "3"
        strReportArray(1) = "Shipping Terms"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "4"
        strReportArray(1) = "Brands"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "5"
        strReportArray(1) = "Conditions"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "6"
        strReportArray(1) = "Payment Terms"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "7"
        strReportArray(1) = "Countries"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "8"
        strReportArray(1) = "Ports"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "9"
        strReportArray(1) = "Currencies"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "10"
        strReportArray(1) = "Interest Rates"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "11"
        strReportArray(1) = "Financial Periods"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "12"
        strReportArray(1) = "Banks"
        dtCodes.Rows.Add(strReportArray)

        cboToPop.DataSource = dtCodes
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

    End Sub

    ''' <summary>
    ''' Two rows, the XX placeholder and SC, bound the same way as the lists above. No selection is
    ''' set after binding.
    ''' </summary>
    Public Shared Sub PopulateAdjustmentTypesCombo(ByVal ctlToPop As ComboBox)

        Dim strReportArray(1) As String, intA As Integer
        Dim dtCodes As New DataTable

        dtCodes.Columns.Add("CODE")
        dtCodes.Columns.Add("DESCRIPTION")

        strReportArray(0) = "XX"
        strReportArray(1) = "<Please Choose>"
        dtCodes.Rows.Add(strReportArray)

        strReportArray(0) = "SC"
        strReportArray(1) = "Customer Credit"
        dtCodes.Rows.Add(strReportArray)

        ctlToPop.DataSource = dtCodes
        ctlToPop.ValueMember = "CODE"
        ctlToPop.DisplayMember = "DESCRIPTION"

    End Sub

#Region "Tables-Nonspecific"

    ''' <summary>
    ''' Fills the combo's Items collection directly with trader text instead of binding a table, so
    ''' SelectedItem is the trader string and there is no separate value. The list is '&lt;All
    ''' Traders&gt;' followed by each distinct REFERENCE_1 of documents whose number starts with
    ''' SFES. Errors inside the Try, from the query or the control, are shown in a message box and
    ''' not passed on.
    ''' </summary>
    Public Shared Sub PopulateTraderCombo(ByVal dl As clsDatabaseLogon, ByVal cboToPop As ComboBox)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try
            ' The constant first column, 0 for the all row and 1 for traders, is only a sort key.
            ' ORDER BY 1, 2 keeps '<All Traders>' first and sorts the traders by name beneath it.
            ' DISTINCT together with UNION gives each trader once.
            strSQL = "SELECT 0, '<All Traders>'" & vbNewLine

            strSQL &= " UNION SELECT DISTINCT 1, REFERENCE_1" & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSQL &= " WHERE DOCUMENT_NO LIKE 'SFES%'" & vbNewLine
            strSQL &= " ORDER BY 1, 2"

            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")
            ' Items are cleared first, so a repeat call replaces the list instead of appending to
            ' it.
            cboToPop.Items.Clear()
            ' The Int16 counter allows at most 32767 rows; a larger result would overflow it and
            ' be handled by the outer Catch. Only column 1, the trader text, is added to the
            ' combo.
            For intA = 0 To dsLookup.Tables(0).Rows.Count - 1
                rowLookup = dsLookup.Tables(0).Rows(intA)
                cboToPop.Items.Add(rowLookup(1))
            Next
            ' The query always yields the '<All Traders>' row, so index 0 normally exists. If
            ' setting it fails anyway, the inner Catch leaves the combo with no selection.
            Try
                cboToPop.SelectedIndex = 0
            Catch ex As Exception
                cboToPop.SelectedIndex = -1
            End Try

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception

            MessageBox.Show("Error populating traders:" & vbNewLine & ex.Message, _
            "STA Common", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try

        ' Reached on both the normal path and after the Catch, because the Catch does not rethrow.
        sqlConn.Close()

    End Sub

#End Region

#Region "Tables-STA..."

    ''' <summary>
    ''' Builds a lookup combo for a table named after strDisplayName; the table, ID, code and name
    ''' columns are all derived from that name. It adds a placeholder row and, optionally, an all
    ''' row. For example, Port with intWhichFields 3, blnActiveOnly True and intSelector 44 gives
    ''' SELECT 3, PortID AS CODE, PortCode +': '+ CAST(Port AS VARCHAR(MAX)) AS DESCRIPTION FROM
    ''' PCSDBA.STA_PORTS WHERE active = 1 AND CountryID = 44. That is unioned with SELECT 1, 0,
    ''' '&lt;Select Port&gt;' from the same table and ordered by 1, 3.
    ''' </summary>
    Public Shared Sub PopulateSTAStandardCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, ByVal strDisplayName As String, _
    ByVal intWhichFields As Int16, ByVal blnActiveOnly As Boolean, _
    Optional ByVal intSelector As Int32 = 0, _
    Optional ByVal blnUseMinusOne As Boolean = False, _
    Optional ByVal intIDisLtEq As Int32 = 0, _
    Optional ByVal blnIncAllStatuses As Boolean = False)

        'intWhichFields = 1 - AlphaKey
        'intWhichFields = 2 - Name only
        'intWhichFields = 3 - AlphaKey: Name

        'intIDisLtEq = 0, relevant if you want to return all records where ID LE the passed ID (use with Containers)

        'intSelector = 0 (except for Port = CountryID, Brand = CompanyID)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        ' Spaces are removed only for the SQL identifiers; the placeholder text keeps them. A
        ' display name of Shipping Term gives ShippingTermID, ShippingTermCode and a column
        ' ShippingTerm, while the placeholder reads '<Select Shipping Term>'.
        Dim strTableName As String = Replace(strDisplayName, " ", "")

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT 3," & vbNewLine 'Puts it in codesort order.
        strSQL &= " " & strTableName & "ID AS CODE," & vbNewLine
        ' An intWhichFields outside 1 to 3 adds no DESCRIPTION column. The select list then ends
        ' in a comma after CODE, so the query fails and the exception reaches the caller.
        Select Case intWhichFields
            Case 1
                strSQL &= " " & strTableName & "Code AS DESCRIPTION" & vbNewLine
            Case 2
                strSQL &= " CAST(" & strTableName & " AS VARCHAR(MAX)) AS DESCRIPTION" & vbNewLine
            Case 3
                strSQL &= " " & strTableName & "Code +': '+ CAST(" & strTableName & " AS VARCHAR(MAX)) AS DESCRIPTION" & vbNewLine
        End Select
        ' The table name is pluralised by a fixed rule on the upper-cased name: a trailing S gets
        ' ES, anything else gets S. Port becomes STA_PORTS and a name such as Status would become
        ' STA_STATUSES. No other plural forms are produced.
        If Right(UCase(strTableName), 1) = "S" Then
            strSQL &= " FROM PCSDBA.STA_" & UCase(strTableName) & "ES" & vbNewLine
        Else
            strSQL &= " FROM PCSDBA.STA_" & UCase(strTableName) & "S" & vbNewLine
        End If
        ' The always-true 'x' = 'x' gives a WHERE clause in both cases, so each optional filter
        ' below can start with AND.
        If blnActiveOnly Then
            strSQL &= " WHERE active = 1" & vbNewLine
        Else
            strSQL &= " WHERE 'x' = 'x'" & vbNewLine
        End If
        ' Only a positive value filters; 0, the default, and negative values keep every ID. With
        ' intIDisLtEq 4, only rows whose ID is 4 or less remain.
        If intIDisLtEq > 0 Then
            strSQL &= " AND " & strTableName & "ID <= " & intIDisLtEq & vbNewLine
        End If
        ' The selector applies only when strDisplayName is exactly Brand or Port. For any other
        ' name, a positive intSelector adds nothing to the query.
        If intSelector > 0 Then
            Select Case strDisplayName
                Case "Brand"
                    strSQL &= " AND CompanyID = " & intSelector & vbNewLine
                Case "Port"
                    strSQL &= " AND CountryID = " & intSelector & vbNewLine
            End Select
        End If
        ' This branch has no FROM clause, so it is a single constant row: sort key 2, CODE -2, and
        ' an all text built from the display name. Port gives '<All Ports>' and Status would give
        ' '<All Statuses>'.
        If blnIncAllStatuses Then
            strSQL &= " UNION" & vbNewLine
            strSQL &= " SELECT 2," & vbNewLine 'Puts it in codesort order.
            strSQL &= " -2 AS CODE," & vbNewLine
            If Right(UCase(strDisplayName), 1) = "S" Then
                strSQL &= " '<All " & strDisplayName & "es>' AS DESCRIPTION" & vbNewLine
            Else
                strSQL &= " '<All " & strDisplayName & "s>' AS DESCRIPTION" & vbNewLine
            End If
        End If
        ' The placeholder branch reads from the same table but without the active, ID or selector
        ' filters. UNION folds its one row per table row into a single row. If the table holds no
        ' rows at all, there is no placeholder row either.
        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        ' blnUseMinusOne gives the placeholder CODE -1 instead of 0. The all row is always -2, so
        ' the placeholder and all rows differ in CODE either way. The -1 only matters when a real
        ' ID in the table could be 0, which would otherwise share the placeholder's code.
        If blnUseMinusOne Then
            strSQL &= " -1 AS CODE," & vbNewLine
        Else
            strSQL &= " 0 AS CODE," & vbNewLine
        End If
        strSQL &= " '<Select " & strDisplayName & ">' AS DESCRIPTION" & vbNewLine
        If Right(UCase(strTableName), 1) = "S" Then
            strSQL &= " FROM PCSDBA.STA_" & UCase(strTableName) & "ES" & vbNewLine
        Else
            strSQL &= " FROM PCSDBA.STA_" & UCase(strTableName) & "S" & vbNewLine
        End If
        ' Sorting on the first column puts the placeholder (1) first, the all row (2) second and
        ' the data (3) after them. Each group is ordered by DESCRIPTION.
        strSQL &= " ORDER BY 1, 3"

        ' Query errors are not caught in this method and reach the caller.
        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        ' Exactly two rows normally means the placeholder plus one other row. Without the all row,
        ' that other row is the single data item. With the all row, two rows can also be
        ' placeholder plus all and no data, and index 1 then selects the all row.
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        ' Clearing DataSource first drops any earlier binding. A repeat call on the same combo
        ' then rebinds cleanly to the new table before ValueMember and DisplayMember are set
        ' against its columns.
        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        ' With no rows at all, which happens when the table is empty and no all row was requested,
        ' setting index 0 throws. The Catch then leaves the combo with no selection.
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        ' Clearing these locals does not release the table, which stays referenced by the combo's
        ' DataSource.
        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        ' Finally closes the connection whether the query succeeds or its exception goes up to the
        ' caller.
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Lists each distinct contract year, newest first, with the year as both CODE and DESCRIPTION
    ''' and no placeholder, and selects the first, most recent, year. Query errors inside the Try
    ''' are shown in a message box instead of being passed on.
    ''' </summary>
    Public Shared Sub PopulateSTAYearsCombo(ByVal dl As clsDatabaseLogon, ByVal cboToPop As ComboBox)
        'Populates a years combo for use with a certain drill down menu (Melnoro, Accounting)
        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            ' DATEPART returns an integer, so CODE and DESCRIPTION hold numbers, not strings. The
            ' NOT NULL test keeps a NULL year out of the list.
            strSQL = "SELECT DISTINCT DATEPART(YYYY,CONTRACTDATE) AS CODE," & vbNewLine
            strSQL &= " DATEPART(YYYY,CONTRACTDATE) AS DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
            strSQL &= " WHERE CONTRACTDATE IS NOT NULL" & vbNewLine
            strSQL &= " ORDER BY DATEPART(YYYY,CONTRACTDATE) DESC"

            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            cboToPop.DataSource = Nothing
            cboToPop.DataSource = dsLookup.Tables(0)
            cboToPop.ValueMember = "CODE"
            cboToPop.DisplayMember = "DESCRIPTION"
            ' If no contract has a date, the table is empty, setting index 0 throws, and the combo
            ' ends with no selection.
            Try
                cboToPop.SelectedIndex = 0

            Catch ex As Exception
                cboToPop.SelectedIndex = -1

            End Try

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception

            MessageBox.Show("Error populating years:" & vbNewLine & ex.Message, _
            "STA Common", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End Try

        sqlConn.Close()

    End Sub

    ''' <summary>
    ''' Lists distinct contract months with no placeholder and selects the first row. The Finally
    ''' below closes the connection even when the query fails.
    ''' </summary>
    Public Shared Sub PopulateSTAMonthsCombo(ByVal dl As clsDatabaseLogon, ByVal cboToPop As ComboBox)
        'Populates a months combo for use with a certain drill down menu (Melnoro, Accounting)
        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        ' CODE and DESCRIPTION are the same string from PCSDBA.FormatDateAsString, one per
        ' distinct value, sorted descending as text. Query errors are not caught here and
        ' reach the caller.
        strSQL = "SELECT DISTINCT PCSDBA.FormatDateAsString(CONTRACTDATE,'YYYY-MM') AS CODE," & vbNewLine
        strSQL &= " PCSDBA.FormatDateAsString(CONTRACTDATE,'YYYY-MM') AS DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        ' DATEPART of a NULL CONTRACTDATE is NULL, so these two tests together drop contracts
        ' without a date.
        strSQL &= " WHERE DATEPART(YYYY,CONTRACTDATE) IS NOT NULL" & vbNewLine
        strSQL &= " AND DATEPART(MM,CONTRACTDATE) IS NOT NULL" & vbNewLine
        strSQL &= " ORDER BY PCSDBA.FormatDateAsString(CONTRACTDATE,'YYYY-MM') DESC"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        ' An empty result, meaning no contract has a date, leaves SelectedIndex at -1 through the
        ' Catch.
        Try
            cboToPop.SelectedIndex = 0

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#Region "Company-Related"

    ''' <summary>
    ''' Fills a ListBox with the companies of one CompanyType, sorted by name, with CompanyID as
    ''' CODE. There is no placeholder and no explicit selection.
    ''' </summary>
    Public Shared Sub PopulateSTACompanyList(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ListBox, ByVal intCompanyType As Int32, ByVal blnActiveOnly As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT C.CompanyID AS CODE," & vbNewLine
        strSQL &= " C.CompanyName as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_COMPANIES C" & vbNewLine
        ' Len(...) > 0 drops both empty and NULL names, because LEN of NULL is NULL and the
        ' comparison is then not true. SQL Server's LEN also ignores trailing spaces, so names
        ' made only of spaces are dropped too.
        strSQL &= " WHERE Len(C.CompanyName) > 0" & vbNewLine
        strSQL &= " AND C.CompanyType= " & intCompanyType & vbNewLine

        If blnActiveOnly Then strSQL &= " and C.Active = 1" & vbNewLine

        ' ORDER BY may use the DESCRIPTION alias, so the list is sorted by CompanyName.
        strSQL &= " ORDER BY Description"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Fills a ListBox with countries in one of three modes, checked in order: blnOnlyInPSF, then
    ''' blnIAoffInPSF, otherwise the plain country table. blnActiveOnly affects only the third mode.
    ''' The CODE column differs by mode: an ACCOUNT value in the first, a CountryID in the other
    ''' two. Callers must read the value according to the flags they passed.
    ''' </summary>
    Public Shared Sub PopulateSTACountryList(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ListBox, ByVal blnActiveOnly As Boolean, _
    ByVal blnOnlyInPSF As Boolean, ByVal blnIAoffInPSF As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        ' Lists ledger COUNTRY accounts that no STA_COUNTRIES row points to yet. The subquery
        ' excludes NULL accounts because NOT IN against a list holding a NULL is never true.
        ' Without that, a single country with no account would empty the whole result.
        If blnOnlyInPSF Then
            strSQL = "SELECT ACCOUNT AS CODE," & vbNewLine
            strSQL &= " TITLE AS DESCRIPTION" & vbNewLine
            strSQL &= " FROM SQSDBA.M_ACCOUNT_GBP" & vbNewLine
            strSQL &= " WHERE LEDGER = 'COUNTRY'" & vbNewLine
            strSQL &= " AND ACCOUNT NOT IN " & vbNewLine
            strSQL &= " (SELECT ACCOUNT " & vbNewLine
            strSQL &= " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
            strSQL &= " WHERE ACCOUNT IS NOT NULL)" & vbNewLine
            strSQL &= " ORDER BY TITLE"
        ElseIf blnIAoffInPSF Then
            strSQL = "SELECT C.CountryID AS CODE," & vbNewLine
            strSQL &= " C.CountryName AS DESCRIPTION" & vbNewLine
            strSQL &= " FROM SQSDBA.M_ACCOUNT_GBP A" & vbNewLine
            strSQL &= " INNER JOIN PCSDBA.STA_COUNTRIES C" & vbNewLine
            strSQL &= " ON C.ACCOUNT = A.ACCOUNT" & vbNewLine
            strSQL &= " WHERE A.LEDGER = 'COUNTRY'" & vbNewLine
            strSQL &= " AND A.INPUTALLOWED = 'N'" & vbNewLine
            strSQL &= " ORDER BY TITLE"
        Else
            strSQL = "SELECT CountryID AS CODE," & vbNewLine
            strSQL &= " CountryName as DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
            If blnActiveOnly Then strSQL &= " WHERE Active = 1" & vbNewLine
            strSQL &= " ORDER BY CountryName"
        End If

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

#Region "Product-Related"

    ''' <summary>
    ''' Same three-mode shape as PopulateSTACountryList, against the COMMODITY ledger and
    ''' STA_PROD_COMMODITY. CODE is the ledger ACCOUNT in the first mode and the commodity Code
    ''' otherwise. blnActiveOnly applies only in the last mode.
    ''' </summary>
    Public Shared Sub PopulateSTAProductList(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ListBox, ByVal blnActiveOnly As Boolean, _
    ByVal blnOnlyInPSF As Boolean, ByVal blnIAoffInPSF As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        ' As for countries, NULL accounts are kept out of the NOT IN subquery, since a single NULL
        ' there would make the outer query return nothing.
        If blnOnlyInPSF Then
            strSQL = "SELECT ACCOUNT AS CODE," & vbNewLine
            strSQL &= " TITLE AS DESCRIPTION" & vbNewLine
            strSQL &= " FROM SQSDBA.M_ACCOUNT_GBP" & vbNewLine
            strSQL &= " WHERE LEDGER = 'COMMODITY'" & vbNewLine
            strSQL &= " AND ACCOUNT NOT IN " & vbNewLine
            strSQL &= " (SELECT ACCOUNT " & vbNewLine
            strSQL &= " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            strSQL &= " WHERE ACCOUNT IS NOT NULL)" & vbNewLine
            strSQL &= " ORDER BY TITLE"
        ElseIf blnIAoffInPSF Then
            strSQL = "SELECT C.Code AS CODE," & vbNewLine
            strSQL &= " C.Description AS DESCRIPTION" & vbNewLine
            strSQL &= " FROM SQSDBA.M_ACCOUNT_GBP A" & vbNewLine
            strSQL &= " INNER JOIN PCSDBA.STA_PROD_COMMODITY C" & vbNewLine
            strSQL &= " ON C.ACCOUNT = A.ACCOUNT" & vbNewLine
            strSQL &= " WHERE A.LEDGER = 'COMMODITY'" & vbNewLine
            strSQL &= " AND A.INPUTALLOWED = 'N'" & vbNewLine
            strSQL &= " ORDER BY TITLE"
        Else
            strSQL = "SELECT Code AS CODE," & vbNewLine
            strSQL &= " Description as DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            If blnActiveOnly Then strSQL &= " WHERE Active = 1" & vbNewLine
            strSQL &= " ORDER BY Description"
        End If

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

#Region "Bank-Related"

    ''' <summary>
    ''' Fills a ListBox with the banks of one company, showing currency and name together and
    ''' keeping BankID as CODE. strCompany is passed as a parameter; Nothing becomes an empty
    ''' string, which matches only banks whose Company is empty.
    ''' </summary>
    Public Shared Sub PopulateSTABanksList(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ListBox, ByVal strCompany As String, ByVal blnActiveOnly As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT BankID AS CODE," & vbNewLine
        ' Under SQL Server's default NULL concatenation, a NULL currency code or bank name makes
        ' the whole DESCRIPTION NULL.
        strSQL &= " Currencycode + ': ' + BankName as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_BANKS" & vbNewLine
        strSQL &= " WHERE Company = @Company" & vbNewLine

        If blnActiveOnly Then strSQL &= " AND inputallowed = 'Y'" & vbNewLine

        ' ORDER BY 2 sorts on DESCRIPTION, so banks are grouped by currency code first and then
        ' ordered by name.
        strSQL &= " ORDER BY 2"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlComm.Parameters.AddWithValue("@Company", If(strCompany, ""))
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Company combo with an optional placeholder row and an optional all row. With both flags set,
    ''' the order is '&lt;Select Company&gt;' (key 1), then '&lt;All Companies&gt;' (key 2), then
    ''' companies by name (key 3). Both extra rows have CODE 0, so a caller can tell them apart only
    ''' by index or text. The optional strings set the wording: singular Supplier and plural
    ''' Suppliers give '&lt;Select Supplier&gt;' and '&lt;All Suppliers&gt;'.
    ''' </summary>
    Public Shared Sub PopulateSTACompanyCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, ByVal intCompanyType As Int32, _
    ByVal blnActiveOnly As Boolean, _
    ByVal blnSel As Boolean, ByVal blnAll As Boolean, _
    Optional ByVal strSelectWhatSingular As String = "Company", _
    Optional ByVal strSelectWhatPlural As String = "Companies")

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT 3," & vbNewLine 'Puts it in codesort order.
        strSQL &= " C.CompanyID AS CODE," & vbNewLine
        strSQL &= " C.CompanyName AS DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_COMPANIES C" & vbNewLine
        strSQL &= " WHERE Len(C.CompanyName) > 0" & vbNewLine
        strSQL &= " AND C.CompanyType = " & intCompanyType & vbNewLine
        If blnActiveOnly Then strSQL &= " AND C.Active = 1" & vbNewLine
        ' Both optional branches read from STA_COMPANIES with no filter, and UNION folds each to a
        ' single row. If the companies table is empty, they produce nothing.
        If blnAll Then
            strSQL &= " UNION" & vbNewLine
            strSQL &= " SELECT 2," & vbNewLine 'Puts it in codesort order.
            strSQL &= " 0 AS CODE," & vbNewLine
            strSQL &= " '<All " & strSelectWhatPlural & ">' as DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_COMPANIES" & vbNewLine
        End If
        If blnSel Then
            strSQL &= " UNION" & vbNewLine
            strSQL &= " SELECT 1," & vbNewLine
            strSQL &= " 0 AS CODE," & vbNewLine
            strSQL &= " '<Select " & strSelectWhatSingular & ">' as DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_COMPANIES" & vbNewLine
        End If
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        ' Two rows can mean different things depending on the flags. Placeholder plus one company:
        ' index 1 picks that company. Placeholder plus all with no matching company: index 1 picks
        ' the all row. Neither flag and two companies: index 1 picks the second company.
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Bank combo across all companies: a '&lt;Select Bank&gt;' placeholder with CODE 0, then banks
    ''' sorted by currency and name. The placeholder stays selected even when only one bank is
    ''' listed, unlike the combos that jump to a lone item.
    ''' </summary>
    Public Shared Sub PopulateSTABanksCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, ByVal blnActiveOnly As Boolean)
        'NOTE: if you change one, you must change all, sort of thing...
        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT 2," & vbNewLine 'Puts it in codesort order.
        strSQL &= " BankID AS CODE," & vbNewLine
        strSQL &= " Currencycode + ': ' + BankName as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_BANKS" & vbNewLine
        ' ISNULL treats a NULL InputAllowed as N, so only banks explicitly marked Y count as
        ' active.
        If blnActiveOnly Then strSQL &= " WHERE ISNULL(InputAllowed,'N') = 'Y'" & vbNewLine
        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 0 AS CODE," & vbNewLine
        strSQL &= " '<Select Bank>' as DESCRIPTION" & vbNewLine
        ' The placeholder is read from STA_BANKS without the active filter. It therefore appears
        ' whenever the table has any row, even if every bank is filtered out.
        strSQL &= " FROM PCSDBA.STA_BANKS" & vbNewLine
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            cboToPop.SelectedIndex = 0

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#Region "Country-Related"

    ''' <summary>
    ''' Country combo with one extra row at the top, CODE 0. blnAllNotSel words it as '&lt;All
    ''' Countries&gt;' or '&lt;Select Country&gt;'; the two never appear together. When only one
    ''' country passes the filters, that country is selected instead of the extra row.
    ''' </summary>
    Public Shared Sub PopulateSTACountryCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, ByVal blnAllNotSel As Boolean, ByVal blnActiveOnly As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT 2," & vbNewLine 'Puts it in codesort order.
        strSQL &= " CountryID AS CODE," & vbNewLine
        strSQL &= " CountryName as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
        ' LEN drops NULL and blank country names, as in the company queries.
        strSQL &= " WHERE Len(CountryName) > 0" & vbNewLine
        If blnActiveOnly Then strSQL &= " AND active = 1" & vbNewLine
        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 0 AS CODE," & vbNewLine
        If blnAllNotSel Then
            strSQL &= " '<All Countries>' as DESCRIPTION" & vbNewLine
        Else
            strSQL &= " '<Select Country>' as DESCRIPTION" & vbNewLine
        End If
        strSQL &= " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Copies one company's brands into an unbound DataGridView, row by row, filling cells 0 to 2
    ''' with BrandID, Brand and an Active flag. The grid must already define at least three columns
    ''' and must have no DataSource, because Rows.Add cannot add rows to a bound grid.
    ''' </summary>
    Public Shared Sub PopulateSTABrandsGrid(ByVal dl As clsDatabaseLogon, _
    ByVal dgvToPop As DataGridView, ByVal intCompanyID As Int32)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT BrandID," & vbNewLine
        strSQL &= " Brand," & vbNewLine
        strSQL &= " Active" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_BRANDS" & vbNewLine
        strSQL &= " WHERE CompanyID = " & intCompanyID & vbNewLine
        ' ORDER BY 1, 3 sorts by BrandID; Active only breaks ties between equal IDs.
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")
        ' Clearing first keeps each newly added row at index intA, which the cell assignments
        ' below rely on.
        dgvToPop.Rows.Clear()

        With dgvToPop
            For intA = 0 To dsLookup.Tables(0).Rows.Count - 1
                rowLookup = dsLookup.Tables(0).Rows(intA)
                .Rows.Add()
                .Rows(intA).Cells(0).Value = rowLookup(0)
                .Rows(intA).Cells(1).Value = rowLookup(1)
                ' Active is written as 1 when the stored value equals 1, and as 0 for any other
                ' value.
                If rowLookup(2) = 1 Then
                    .Rows(intA).Cells(2).Value = 1
                Else
                    .Rows(intA).Cells(2).Value = 0
                End If
            Next
        End With

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Product combo over one of five tables chosen by intWhich. It lists active rows only, shows
    ''' code and description together, keeps the code as value, and puts an XXX placeholder on top.
    ''' An intWhich outside 1 to 5 leaves the first branch without a FROM clause, so its columns
    ''' cannot resolve and the query fails, reaching the caller.
    ''' </summary>
    Public Shared Sub PopulateSTAProductCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, ByVal intWhich As Int32)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT 2," & vbNewLine 'Puts it in codesort order.
        strSQL &= " CODE," & vbNewLine
        ' Code X with description Y is shown as 'X : Y'. Under SQL Server's default NULL
        ' concatenation, a NULL description makes the whole text NULL.
        strSQL &= " CODE + ' : ' + DESCRIPTION AS DESCRIPTION" & vbNewLine
        Select Case intWhich
            Case 1
                strSQL &= " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            Case 2
                strSQL &= " FROM PCSDBA.STA_PROD_TYPE_SPECIE" & vbNewLine
            Case 3
                strSQL &= " FROM PCSDBA.STA_PROD_DESCRIPTION_1" & vbNewLine
            Case 4
                strSQL &= " FROM PCSDBA.STA_PROD_DESCRIPTION_2" & vbNewLine
            Case 5
                strSQL &= " FROM PCSDBA.STA_PROD_DESCRIPTION_3" & vbNewLine
        End Select
        strSQL &= " WHERE ACTIVE = 1" & vbNewLine
        strSQL &= " UNION" & vbNewLine
        ' This branch has no FROM clause, so the placeholder is always exactly one row, whatever
        ' the chosen table holds.
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 'XXX' AS CODE," & vbNewLine
        strSQL &= " '<Select Item>' as DESCRIPTION" & vbNewLine
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        ' Because the placeholder is always present, two rows mean exactly one active item, and
        ' index 1 selects it.
        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1
        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#Region "CompanyType-Related"

    ''' <summary>
    ''' Company type combo: types with a non-blank name, optionally only active ones, under a
    ''' '&lt;Select Company Type&gt;' placeholder with CODE 0. With the active filter, a NULL Active
    ''' counts as inactive.
    ''' </summary>
    Public Shared Sub PopulateSTACompanyTypeCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, ByVal blnActiveOnly As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT 2," & vbNewLine 'Puts it in codesort order.
        strSQL &= " CompanyTypeID AS CODE," & vbNewLine
        strSQL &= " CompanyType as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_COMPANYTYPES" & vbNewLine
        strSQL &= " WHERE LEN(CompanyType) > 0" & vbNewLine
        If blnActiveOnly Then strSQL &= " AND ISNULL(Active,0) = 1" & vbNewLine
        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 0 AS CODE," & vbNewLine
        strSQL &= " '<Select Company Type>' as DESCRIPTION" & vbNewLine
        ' The placeholder row is read from the countries table. It appears only while that table
        ' has at least one row, and UNION reduces it to a single row.
        strSQL &= " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

#Region "Return DataTables"

    ''' <summary>
    ''' Returns the companies of one type as a CODE/DESCRIPTION table sorted by name, or Nothing
    ''' when there are none. Unlike the company list and combo, it keeps blank names and inactive
    ''' companies. Any error inside the Try is swallowed and also gives Nothing, so a caller cannot
    ''' tell a failure from an empty result.
    ''' </summary>
    Public Shared Function GetSTACompanyDatatable(ByVal dl As clsDatabaseLogon, ByVal intCompanyType As Int32) As DataTable

        ' Assigning to the function name sets the default result. The function has no Return
        ' statement, so this Nothing stands unless rows are found below.
        GetSTACompanyDatatable = Nothing

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            strSQL = "SELECT CompanyID AS CODE," & vbNewLine
            strSQL &= " CompanyName as DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_COMPANIES" & vbNewLine
            strSQL &= " WHERE CompanyType = " & intCompanyType & vbNewLine
            strSQL &= " ORDER BY 2"
            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            ' Only a non-empty result replaces the Nothing default, so an empty table is never
            ' returned.
            If dsLookup.Tables(0).Rows.Count > 0 Then GetSTACompanyDatatable = dsLookup.Tables(0)

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try

        sqlConn.Close()

    End Function

    ''' <summary>
    ''' Returns all countries with a non-blank name, regardless of Active, sorted by name. It
    ''' returns Nothing when none are found or when the query fails, because errors are swallowed.
    ''' </summary>
    Public Shared Function GetSTACountryDatatable(ByVal dl As clsDatabaseLogon) As DataTable

        GetSTACountryDatatable = Nothing

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            strSQL = "SELECT CountryID AS CODE," & vbNewLine
            strSQL &= " CountryName as DESCRIPTION" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
            strSQL &= " WHERE Len(CountryName) > 0" & vbNewLine
            strSQL &= " ORDER BY 2"
            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            ' As for companies, an empty result is reported as Nothing rather than as an empty
            ' table.
            If dsLookup.Tables(0).Rows.Count > 0 Then GetSTACountryDatatable = dsLookup.Tables(0)

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try

        sqlConn.Close()

    End Function

#End Region

#End Region

#Region "STA_CONTRACT_HEADERS"

    ''' <summary>
    ''' Date combo over distinct contract dates, newest first, under '&lt;Select Date&gt;'. Every
    ''' row has CODE x, so the value carries no information and the chosen date is available only as
    ''' its dd/mm/yyyy text.
    ''' </summary>
    Public Shared Sub PopulateContractDateCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox)
        'NOTE: if you change one, you must change all, sort of thing...
        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        ' DISTINCT compares the full datetime, so two contracts on the same day at different times
        ' give two rows with identical text.
        strSQL = "SELECT DISTINCT 2," & vbNewLine 'Puts it in codedate order.
        strSQL &= " 'x' AS CODE," & vbNewLine
        ' Style 103 formats the date as dd/mm/yyyy. The raw ContractDate is selected as a fourth
        ' column so the sort can use the real date. Sorting the text in descending order would put
        ' 31/12/2019 above 02/01/2020.
        strSQL &= " CONVERT(VARCHAR(10), ContractDate, 103) AS DESCRIPTION," & vbNewLine
        strSQL &= " ContractDate" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        strSQL &= " WHERE ContractDate IS NOT NULL" & vbNewLine
        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 'x' AS CODE," & vbNewLine
        strSQL &= " '<Select Date>' as DESCRIPTION," & vbNewLine
        ' GetDate() only fills the fourth column so the UNION branches match. Sort key 1 already
        ' keeps this row on top.
        strSQL &= " GetDate()" & vbNewLine
        strSQL &= " ORDER BY 1, 4 DESC"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Fills a contract-number combo and returns the number of rows bound, including the
    ''' '&lt;Select&gt;' placeholder, so 1 means no contracts and 2 means exactly one. The filters
    ''' stack: a status rule, an optional invoice check, an optional document date range, and
    ''' optional customer and supplier IDs. The status and invoice-status strings are pasted into IN
    ''' (...) as they are, so each must already be a SQL list of quoted values. An empty string
    ''' gives IN () and the query fails.
    ''' </summary>
    Public Shared Function PopulateContractNumberCombo(ByVal dl As clsDatabaseLogon, ByVal cboToPop As ComboBox, _
    ByVal strContractStatusInString As String, ByVal blnUsedAndNotClosed As Boolean, _
    Optional ByVal strContractStatusNotInString As String = "", Optional ByVal blnHasInvoices As Boolean = False, _
    Optional ByVal strInvoiceStatusInString As String = "", Optional ByVal strDocType As String = "", _
    Optional ByVal dtStartDate As Date = Nothing, Optional ByVal dtEndDate As Date = Nothing, _
    Optional ByVal intCustomer As Int32 = 0, Optional ByVal intSupplier As Int32 = 0, _
    Optional ByVal blnLockIfNone As Boolean = False) As Int32

        Dim intTempCount As Int32 = 0

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, blnDate As Boolean = False, strUntil As String

        ' Nothing for a Date is the minimum date value, so any supplied start or end date compares
        ' greater and switches on the document join. For example, setting only dtEndDate still
        ' joins and filters on @DocType, but adds no lower bound.
        If dtStartDate > Nothing Then blnDate = True
        If dtEndDate > Nothing Then blnDate = True

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        ' With blnLockIfNone, the combo is disabled before the query and enabled again below only
        ' when at least two contracts come back. If the query throws, it stays disabled. Without
        ' the flag, Enabled is never touched.
        If blnLockIfNone Then cboToPop.Enabled = False

        strSQL = "SELECT DISTINCT 2," & vbNewLine 'Puts it in codedate order.
        strSQL &= " CH.CONTRACTNUMBER AS CODE," & vbNewLine
        strSQL &= " CH.CONTRACTNUMBER as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbNewLine
        If blnDate Then
            ' One contract can match several documents, so this join can repeat a contract number.
            ' The DISTINCT above and the UNION below remove the repeats.
            strSQL &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
            strSQL &= " ON D.REFERENCE_1 = CH.CONTRACTNUMBER" & vbNewLine
        End If
        strSQL &= " WHERE CH.CONTRACTNUMBER IS NOT NULL" & vbNewLine
        ' blnUsedAndNotClosed overrides both status strings. Otherwise a non-empty NOT IN string
        ' takes precedence and the IN string is ignored.
        If blnUsedAndNotClosed Then
            strSQL &= " AND CH.PROGRESS <> 'NU'" & vbNewLine
            strSQL &= " AND CH.CLOSED IS NULL" & vbNewLine
        Else
            If strContractStatusNotInString <> "" Then
                strSQL &= " AND CH.PROGRESS NOT IN (" & strContractStatusNotInString & ")" & vbNewLine
            Else
                strSQL &= " AND CH.PROGRESS IN (" & strContractStatusInString & ")" & vbNewLine
            End If
        End If
        ' blnHasInvoices keeps only contracts referenced by some SI document whose invoice status
        ' is in the given list. An empty list string makes the query fail, as for the status
        ' strings.
        If blnHasInvoices Then
            strSQL &= " AND CH.CONTRACTNUMBER IN (SELECT DISTINCT REFERENCE_1 FROM DSDBA.DOCUMENTS WHERE DOCUMENT_TYPE = 'SI' AND INVOICE_STATUS IN (" & strInvoiceStatusInString & "))" & vbNewLine
        End If

        'NOTE that the table alias for 'documents' is 'D', and NOTE also the (date or,if so desired, other) parameters that must refer to alias 'D'.
        If blnDate Then
            ' @DocType is added to the command only when blnDate is set, which is the only case
            ' where it appears in the SQL. A strDocType of Nothing becomes an empty string.
            strSQL &= " AND D.DOCUMENT_TYPE = @DocType" & vbNewLine
            If dtStartDate > Nothing Then
                strSQL &= " AND D.DOCUMENT_DATE >= '" & ssSQLDateString(dtStartDate) & "'" & vbNewLine
            End If
            If dtEndDate > Nothing Then
                ' The start bound uses ssSQLDateString and the end bound ssSQLDateString2359. Each
                ' is quoted as text for SQL Server to convert.
                strSQL &= " AND D.DOCUMENT_DATE <= '" & ssSQLDateString2359(dtEndDate) & "'" & vbNewLine
            End If
        End If
        ' The customer and supplier filters apply only to positive IDs; 0, the default, means no
        ' filter.
        If intCustomer > 0 Then
            strSQL &= " AND CH.CUSTOMERID = " & intCustomer & vbNewLine
        End If
        If intSupplier > 0 Then
            strSQL &= " AND CH.SUPPLIERID = " & intSupplier & vbNewLine
        End If

        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 'XXXXX' AS CODE," & vbNewLine
        strSQL &= " '<Select>' as DESCRIPTION" & vbNewLine
        ' ORDER BY 1, 3 keeps the placeholder on top and lists the contracts by number, since
        ' DESCRIPTION is the contract number.
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        If blnDate Then sqlComm.Parameters.AddWithValue("@DocType", If(strDocType, ""))
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")
        ' The count is taken before binding and is the function's result, placeholder included.
        intTempCount = dsLookup.Tables(0).Rows.Count
        If intTempCount = 2 Then blnOnlyOne = True

        If blnLockIfNone Then
            If intTempCount > 2 Then cboToPop.Enabled = True
        End If

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                ' A single contract is selected and, with blnLockIfNone, locked so it cannot be
                ' changed. With no contracts, only the placeholder row exists; it is selected, and
                ' the combo stays disabled because it was never enabled again.
                cboToPop.SelectedIndex = 1
                If blnLockIfNone Then cboToPop.Enabled = False
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1
            If blnLockIfNone Then cboToPop.Enabled = False

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

        ' Reached only when nothing was thrown. Because the placeholder row has no FROM clause and
        ' always exists, the returned count is at least 1.
        Return intTempCount

    End Function

    ''' <summary>
    ''' Combo of contract numbers as values, with each related document's REFERENCE as the text,
    ''' under '&lt;Select Reference&gt;' with code XXXX. A contract appears once per distinct
    ''' reference among its documents; documents with no reference are skipped. blnOverRideNotClosed
    ''' ignores strContractStatusInString and lists used, unclosed contracts instead. Otherwise the
    ''' string is pasted into IN (...) and must be a SQL list of quoted values.
    ''' </summary>
    Public Shared Sub PopulateContractCustRefCombo(ByVal dl As clsDatabaseLogon, _
    ByVal cboToPop As ComboBox, _
    ByVal strContractStatusInString As String, ByVal blnOverRideNotClosed As Boolean)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT DISTINCT 2," & vbNewLine 'Puts it in codedate order.
        strSQL &= " CH.CONTRACTNUMBER AS CODE," & vbNewLine
        strSQL &= " D.REFERENCE as DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbNewLine
        strSQL &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
        strSQL &= " ON D.REFERENCE_1 = CH.CONTRACTNUMBER" & vbNewLine
        strSQL &= " WHERE CH.CONTRACTNUMBER IS NOT NULL" & vbNewLine
        strSQL &= " AND D.REFERENCE IS NOT NULL" & vbNewLine
        If blnOverRideNotClosed Then
            strSQL &= " AND PROGRESS <> 'NU'" & vbNewLine
            strSQL &= " AND CLOSED IS NULL" & vbNewLine
        Else
            strSQL &= " AND PROGRESS IN (" & strContractStatusInString & ")" & vbNewLine
        End If
        strSQL &= " UNION" & vbNewLine
        strSQL &= " SELECT 1," & vbNewLine
        strSQL &= " 'XXXX' AS CODE," & vbNewLine
        strSQL &= " '<Select Reference>' as DESCRIPTION" & vbNewLine
        ' Rows are sorted by reference text, not by contract number, beneath the placeholder.
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 2 Then blnOnlyOne = True

        cboToPop.DataSource = Nothing
        cboToPop.DataSource = dsLookup.Tables(0)
        cboToPop.ValueMember = "CODE"
        cboToPop.DisplayMember = "DESCRIPTION"
        Try
            'Ordering forces the <All> choice to be at the top, whereas it might otherwise come before the <Select> choice.
            If blnOnlyOne Then
                cboToPop.SelectedIndex = 1
            Else
                cboToPop.SelectedIndex = 0
            End If

        Catch ex As Exception
            cboToPop.SelectedIndex = -1

        End Try

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the DOCUMENT_NO of every document of one type for a contract, excluding status ZZ,
    ''' as a one-column table. It returns Nothing when none match or when the query fails, because
    ''' the Catch swallows errors. Both inputs are passed as parameters, with Nothing turned into an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetContractDocumentsDatatable(ByVal dl As clsDatabaseLogon, _
    ByVal strContractNo As String, ByVal strDocType As String) As DataTable

        GetContractDocumentsDatatable = Nothing

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int16, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            strSQL = "SELECT D.DOCUMENT_NO" & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENTS D" & vbNewLine
            strSQL &= " WHERE D.REFERENCE_1 = @ContractNo" & vbNewLine
            strSQL &= " AND DOCUMENT_TYPE = @DocType" & vbNewLine
            ' A NULL STATUS also drops the row, because NULL <> 'ZZ' is not true in SQL.
            strSQL &= " AND D.STATUS <> 'ZZ'" & vbNewLine
            strSQL &= " ORDER BY D.DOCUMENT_NO" & vbNewLine
            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlComm.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
            sqlComm.Parameters.AddWithValue("@DocType", If(strDocType, ""))
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            ' The DataSet was created just above, so only the row count decides between the table
            ' and Nothing.
            If Not dsLookup Is Nothing Then
                If dsLookup.Tables(0).Rows.Count > 0 Then GetContractDocumentsDatatable = dsLookup.Tables(0)
            End If

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try


        sqlConn.Close()

    End Function

#Region "Invoice-Related"

    ''' <summary>
    ''' Lists a contract's invoices in a ListBox, with InvoiceID as value and invoice number as
    ''' text. Each invoice is joined to the document of the same number, and invoices with status ZZ
    ''' are left out. Because of the &lt;&gt; comparison, a NULL INVOICE_STATUS is left out too.
    ''' </summary>
    Public Shared Sub PopulateContractInvoiceList(ByVal dl As clsDatabaseLogon, _
    ByVal lstToPop As ListBox, ByVal strContractNo As String)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT I.INVOICEID AS CODE," & vbNewLine
        strSQL &= " I.INVOICENUMBER AS DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_INVOICES I" & vbNewLine
        strSQL &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
        strSQL &= " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbNewLine
        strSQL &= " WHERE I.CONTRACTNUMBER = @ContractNo" & vbNewLine
        strSQL &= " AND D.INVOICE_STATUS <> 'ZZ'" & vbNewLine
        ' Sorting on the numeric part after the first four characters puts a number ending in 9
        ' before one ending in 10, which a text sort would not. An invoice number under four
        ' characters long, or one whose remaining characters are not numeric, makes the query
        ' fail, and the error reaches the caller.
        strSQL &= " ORDER BY CAST(RIGHT(I.INVOICENUMBER,LEN(I.INVOICENUMBER)-4) AS NUMERIC)" & vbNewLine

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlComm.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        ' Clearing DataSource first lets a repeat call rebind the ListBox to the new table.
        lstToPop.DataSource = Nothing
        lstToPop.DataSource = dsLookup.Tables(0)
        lstToPop.ValueMember = "CODE"
        lstToPop.DisplayMember = "DESCRIPTION"

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Lists a contract's containers in ContainerID order, with ContainerID as value and container
    ''' number as text. The contract number is passed as a parameter, and Nothing becomes an empty
    ''' string.
    ''' </summary>
    Public Shared Sub PopulateContractContainerList(ByVal dl As clsDatabaseLogon, _
    ByVal lstToPop As ListBox, ByVal strContractNo As String)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT CONTAINERID AS CODE," & vbNewLine
        strSQL &= " CONTAINERNUMBER AS DESCRIPTION" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTAINERS" & vbNewLine
        strSQL &= " WHERE CONTRACTNUMBER = @ContractNo" & vbNewLine
        strSQL &= " ORDER BY CONTAINERID"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlComm.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        lstToPop.DataSource = Nothing
        lstToPop.DataSource = dsLookup.Tables(0)
        lstToPop.ValueMember = "CODE"
        lstToPop.DisplayMember = "DESCRIPTION"

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Fills a ListView with the sales invoices of one contract and returns True. On any error in
    ''' the Try, it shows a message and returns False. Each item is the InvoiceID followed by seven
    ''' subitems: number, date, status, total quantity, value with surcharges, payment value and a
    ''' Y/N special flag. The ListView must be unsorted, because items are addressed by loop index
    ''' after being added.
    ''' </summary>
    Public Shared Function PopulateContractInvoiceListView(ByVal dl As clsDatabaseLogon, _
    ByVal lvwToPop As ListView, ByVal strContractNo As String) As Boolean

        PopulateContractInvoiceListView = False

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            strSQL = "SELECT I.INVOICEID," & vbNewLine
            strSQL &= " I.INVOICENUMBER," & vbNewLine
            strSQL &= " D.DOCUMENT_DATE," & vbNewLine
            ' The status description comes from a LEFT JOIN, so an invoice whose status code has
            ' no DOC_STATUS row shows Unknown instead of being dropped.
            strSQL &= " ISNULL(DS.DESCRIPTION,'Unknown')," & vbNewLine
            ' Sum of OUTER_QTY over the document's items, or 0 when it has none.
            strSQL &= " (SELECT ISNULL((SELECT SUM(OUTER_QTY) FROM DSDBA.DOCUMENT_ITEMS WHERE DOCUMENT_NO = D.DOCUMENT_NO),0)) AS TOTALITEMS," & vbNewLine
            'The final bit is purchase invoice surcharges, and must of course be added to the contract (and therefore to the invoice):
            strSQL &= " ISNULL(D.DOCUMENT_NET_VALUE,0)" & vbNewLine
            ' Value = net + net × IVALP percentage / 100 + IVALV fixed value, with each missing
            ' part taken as 0. Net 1000 with a 2.5 percentage and a value of 30 gives 1000 + 25 +
            ' 30 = 1055. Surcharge rows are matched by DOCUMENT_LABEL joined to DOCUMENT_NO as
            ' text. Each scalar subquery must find at most one row per code and document;
            ' otherwise SQL raises an error and the message box is shown.
            strSQL &= " + (SELECT ISNULL(D.DOCUMENT_NET_VALUE,0) * ISNULL((SELECT SURCHARGE_PERCENTAGE" & vbNewLine
            strSQL &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbNewLine
            strSQL &= " WHERE SURCHARGE_CODE = 'IVALP'" & vbNewLine
            strSQL &= " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0) / 100)" & vbNewLine
            strSQL &= " + (SELECT ISNULL((SELECT SURCHARGE_VALUE" & vbNewLine
            strSQL &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbNewLine
            strSQL &= " WHERE SURCHARGE_CODE = 'IVALV'" & vbNewLine
            strSQL &= " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0))," & vbNewLine
            strSQL &= " ISNULL(P.PAYMENTVALUE,0)," & vbNewLine
            strSQL &= " C.SPECIAL" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_INVOICES I" & vbNewLine
            strSQL &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
            ' Here invoices are tied to documents by EXTRECID, whereas PopulateContractInvoiceList
            ' ties them by DOCUMENT_NO. The inner join to containers drops invoices with no
            ' matching container.
            strSQL &= " ON D.EXTRECID = I.INVOICEID" & vbNewLine
            strSQL &= " INNER JOIN PCSDBA.STA_CONTAINERS C" & vbNewLine
            strSQL &= " ON C.CONTAINERID = I.CONTAINERID" & vbNewLine
            strSQL &= " LEFT JOIN DSDBA.DOC_STATUS DS" & vbNewLine
            strSQL &= " ON D.INVOICE_STATUS = DS.STATUS" & vbNewLine
            strSQL &= " LEFT JOIN PCSDBA.STA_PAYMENTS P" & vbNewLine
            strSQL &= " ON I.PAYMENTID = P.PAYMENTID" & vbNewLine
            strSQL &= " WHERE D.DOCUMENT_TYPE = 'SI'" & vbNewLine
            strSQL &= " AND I.CONTRACTNUMBER = @ContractNo" & vbNewLine
            strSQL &= " ORDER BY CAST(RIGHT(I.INVOICENUMBER,LEN(I.INVOICENUMBER)-4) AS NUMERIC)"

            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlComm.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            ' Clearing first makes item index intA match row intA for the SubItems calls below.
            lvwToPop.Items.Clear()
            For intA = 0 To dsLookup.Tables(0).Rows.Count - 1

                rowLookup = dsLookup.Tables(0).Rows(intA)

                lvwToPop.Items.Add(rowLookup(0))
                lvwToPop.Items(intA).SubItems.Add(rowLookup(1))
                lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(2), "dd/MM/yyyy"))
                ' The status text Invoiced is shown as Normal. Any other description, including
                ' Unknown, is shown as it comes.
                If rowLookup(3) = "Invoiced" Then
                    lvwToPop.Items(intA).SubItems.Add("Normal")
                Else
                    lvwToPop.Items(intA).SubItems.Add(rowLookup(3))
                End If
                lvwToPop.Items(intA).SubItems.Add(rowLookup(4))
                If rowLookup.IsNull(5) Then
                    lvwToPop.Items(intA).SubItems.Add("0")
                Else
                    ' The value is formatted with two decimals, so 1055 shows as 1055.00.
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(5), "0.00"))
                End If
                lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(6), "0.00"))
                ' Read by column name: 0 shows N and any other value shows Y.
                If rowLookup("SPECIAL") = 0 Then
                    lvwToPop.Items(intA).SubItems.Add("N")
                Else
                    lvwToPop.Items(intA).SubItems.Add("Y")
                End If

            Next

            sqlAdpt = Nothing
            dsLookup = Nothing

            PopulateContractInvoiceListView = True

        Catch ex As Exception
            MessageBox.Show("An error occured populating the 'contract invoices' list. Other than " & _
            "using that list, you can continue to work normally", _
             dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        sqlConn.Close()

    End Function

    ''' <summary>
    ''' Fills a ListView with the intTopN highest-numbered sales invoices across all contracts and
    ''' returns True; on any error in the Try, it shows a message and returns False. Each row shows
    ''' invoice ID, number, a one-letter status, contract, five date columns that are blank when
    ''' unset, the special flag and the container ID.
    ''' </summary>
    Public Shared Function PopulateAllInvoicesListView(ByVal dl As clsDatabaseLogon, _
    ByVal lvwToPop As ListView, ByVal intTopN As Int32) As Boolean

        PopulateAllInvoicesListView = False

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            ' intTopN goes straight into TOP, so 0 returns no rows and a negative value makes the
            ' query fail into the message box.
            strSQL = "SELECT DISTINCT TOP " & intTopN & " I.INVOICEID," & vbNewLine
            strSQL &= " I.INVOICENUMBER," & vbNewLine
            ' Invoice status AV gives A, IV gives N and ZZ gives C. Otherwise, a document STATUS
            ' of ZZ still gives C, and anything else gives an empty string.
            strSQL &= " CASE ISNULL(D.INVOICE_STATUS,'')" & vbNewLine
            strSQL &= " WHEN 'AV' THEN 'A'" & vbNewLine
            strSQL &= " WHEN 'IV' THEN 'N'" & vbNewLine
            strSQL &= " WHEN 'ZZ' THEN 'C'" & vbNewLine
            strSQL &= " ELSE CASE D.STATUS WHEN 'ZZ' THEN 'C' ELSE '' END" & vbNewLine
            strSQL &= " END AS STATUS," & vbNewLine
            strSQL &= " I.CONTRACTNUMBER," & vbNewLine
            strSQL &= " D.DOCUMENT_DATE," & vbNewLine
            ' For a datetime column in SQL Server, ISNULL(column, '') converts the empty string to
            ' 1 January 1900, so a NULL date comes back as that value. The loop below blanks it
            ' out.
            strSQL &= " ISNULL(C.DocsIN,'') AS DocsIN," & vbNewLine
            strSQL &= " ISNULL(C.DocsOUT,'') AS DocsOUT," & vbNewLine
            strSQL &= " ISNULL(I.DATESUPPLIERPAID,'') AS DATESUPPLIERPAID," & vbNewLine
            strSQL &= " ISNULL(D.DUE_DATE,'') AS DUE_DATE," & vbNewLine
            strSQL &= " C.SPECIAL," & vbNewLine
            strSQL &= " I.CONTAINERID," & vbNewLine
            ' SQL Server requires ORDER BY items to appear in the select list when SELECT DISTINCT
            ' is used, so this numeric tail is selected even though it is never displayed.
            strSQL &= " CAST(RIGHT(I.INVOICENUMBER,LEN(I.INVOICENUMBER)-4) AS INT) AS 'DUMY'" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_INVOICES I" & vbNewLine
            strSQL &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
            strSQL &= " ON D.EXTRECID = I.INVOICEID" & vbNewLine
            strSQL &= " INNER JOIN PCSDBA.STA_CONTAINERS C" & vbNewLine
            strSQL &= " ON C.CONTAINERID = I.CONTAINERID" & vbNewLine
            strSQL &= " LEFT JOIN DSDBA.DOC_STATUS DS" & vbNewLine
            strSQL &= " ON D.STATUS = DS.STATUS" & vbNewLine
            strSQL &= " WHERE D.DOCUMENT_TYPE = 'SI'" & vbNewLine
            ' Sorting descending on the numeric tail makes TOP keep the highest invoice numbers. A
            ' tail that is not a whole number makes the CAST fail.
            strSQL &= " ORDER BY CAST(RIGHT(I.INVOICENUMBER,LEN(I.INVOICENUMBER)-4) AS INT) DESC"

            sqlComm = New SqlCommand(strSQL, sqlConn)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            ' Clearing first keeps item index intA in step with row intA. As in the contract
            ' invoice list, the ListView must be unsorted for that to hold.
            lvwToPop.Items.Clear()
            For intA = 0 To dsLookup.Tables(0).Rows.Count - 1

                rowLookup = dsLookup.Tables(0).Rows(intA)

                lvwToPop.Items.Add(rowLookup(0))
                lvwToPop.Items(intA).SubItems.Add(rowLookup(1))
                lvwToPop.Items(intA).SubItems.Add(rowLookup(2))
                lvwToPop.Items(intA).SubItems.Add(rowLookup(3))
                ' Each date column is compared with the text 01 January 1900, which VB converts to
                ' a date using the current culture. A match shows blank; any other date shows as
                ' dd/MM/yyyy. Column 4, DOCUMENT_DATE, has no ISNULL, so it is blanked only when
                ' that date is actually stored.
                If rowLookup(4) <> "01 January 1900" Then
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(4), "dd/MM/yyyy"))
                Else
                    lvwToPop.Items(intA).SubItems.Add("")
                End If
                If rowLookup(5) <> "01 January 1900" Then
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(5), "dd/MM/yyyy"))
                Else
                    lvwToPop.Items(intA).SubItems.Add("")
                End If
                If rowLookup(6) <> "01 January 1900" Then
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(6), "dd/MM/yyyy"))
                Else
                    lvwToPop.Items(intA).SubItems.Add("")
                End If
                If rowLookup(7) <> "01 January 1900" Then
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(7), "dd/MM/yyyy"))
                Else
                    lvwToPop.Items(intA).SubItems.Add("")
                End If
                If rowLookup(8) <> "01 January 1900" Then
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup(8), "dd/MM/yyyy"))
                Else
                    lvwToPop.Items(intA).SubItems.Add("")
                End If
                ' Only columns 9 and 10, SPECIAL and CONTAINERID, follow. Column 11, the sort
                ' number, is not shown.
                lvwToPop.Items(intA).SubItems.Add(rowLookup(9))
                lvwToPop.Items(intA).SubItems.Add(rowLookup(10))

            Next

            sqlAdpt = Nothing
            dsLookup = Nothing

            PopulateAllInvoicesListView = True

        Catch ex As Exception
            MessageBox.Show("An error occured populating the 'all invoices' list. Other than " & _
            "using that list, you can continue to work normally", _
             dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        sqlConn.Close()

    End Function

    ''' <summary>
    ''' Lists sales invoices on special containers of contracts that are not closed, grouped by
    ''' contract. Each row shows InvoiceID followed by container ID, contract, container number,
    ''' invoice number and status text. Query errors reach the caller after Finally closes the
    ''' connection.
    ''' </summary>
    Public Shared Sub PopulateColdStoreListView(ByVal dl As clsDatabaseLogon, _
    ByVal lvwToPop As ListView, Optional ByVal strFilter As String = "")

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, _
        intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT I.INVOICEID," & vbNewLine
        strSQL &= " C.CONTAINERID," & vbNewLine
        strSQL &= " I.CONTRACTNUMBER," & vbNewLine
        strSQL &= " C.CONTAINERNUMBER," & vbNewLine
        strSQL &= " I.INVOICENUMBER," & vbNewLine
        ' Status text: AV is Advance, ZZ is Cancelled, IV is Normal, and anything else, including
        ' NULL, is Unknown.
        strSQL &= " CASE D.INVOICE_STATUS WHEN 'AV' THEN 'Advance'" & vbNewLine
        strSQL &= " WHEN 'ZZ' THEN 'Cancelled' WHEN 'IV' THEN 'Normal' ELSE 'Unknown' END AS STATUS" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_INVOICES I" & vbNewLine
        strSQL &= " INNER JOIN PCSDBA.STA_CONTRACT_HEADERS CH" & vbNewLine
        strSQL &= " ON CH.CONTRACTNUMBER = I.CONTRACTNUMBER" & vbNewLine
        strSQL &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
        strSQL &= " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbNewLine
        strSQL &= " INNER JOIN PCSDBA.STA_CONTAINERS C" & vbNewLine
        strSQL &= " ON C.CONTAINERID = I.CONTAINERID" & vbNewLine
        strSQL &= " WHERE D.DOCUMENT_TYPE = 'SI'" & vbNewLine
        ' SPECIAL <> 0 also drops containers whose SPECIAL is NULL, because that comparison is not
        ' true for NULL.
        strSQL &= " AND C.SPECIAL <> 0" & vbNewLine
        strSQL &= " AND CH.CLOSED IS NULL" & vbNewLine

        ' AV is the only filter value recognised. Any other strFilter, including the empty
        ' default, lists every status.
        Select Case strFilter
            Case "AV"
                strSQL &= " AND D.INVOICE_STATUS = 'AV'" & vbNewLine
        End Select

        ' Both sort keys are text, so invoice numbers within a contract sort character by
        ' character, not by numeric tail as in the invoice lists above.
        strSQL &= " ORDER BY CH.CONTRACTNUMBER," & vbNewLine
        strSQL &= " I.INVOICENUMBER"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        lvwToPop.Items.Clear()
        For intA = 0 To dsLookup.Tables(0).Rows.Count - 1

            rowLookup = dsLookup.Tables(0).Rows(intA)

            lvwToPop.Items.Add(rowLookup(0))
            lvwToPop.Items(intA).SubItems.Add(rowLookup(1))
            lvwToPop.Items(intA).SubItems.Add(rowLookup(2))
            lvwToPop.Items(intA).SubItems.Add(rowLookup(3))
            lvwToPop.Items(intA).SubItems.Add(rowLookup(4))
            lvwToPop.Items(intA).SubItems.Add(rowLookup(5))

        Next

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

#End Region

#Region "STA_CONTACTS"

    ''' <summary>
    ''' Lists one company's contacts in a ListView, with ContactID as item text followed by
    ''' salutation, forename, surname, phone and notes. ORDER BY 1, 3 sorts by ContactID; forename
    ''' only breaks ties. Errors reach the caller after Finally closes the connection.
    ''' </summary>
    Public Shared Sub PopulateSTAContactsList(ByVal dl As clsDatabaseLogon, _
    ByVal lvwToPop As ListView, ByVal intCompanyID As Int32)

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String, intA As Int16, rowLookup As DataRow

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try

        strSQL = "SELECT ContactID," & vbNewLine
        strSQL &= " Salutation," & vbNewLine
        strSQL &= " Forename," & vbNewLine
        strSQL &= " Surname," & vbNewLine
        strSQL &= " Phone," & vbNewLine
        strSQL &= " Notes" & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTACTS" & vbNewLine
        strSQL &= " WHERE CompanyID = " & intCompanyID & vbNewLine
        strSQL &= " ORDER BY 1, 3"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        ' Clearing first keeps item index intA in step with row intA for the SubItems calls.
        lvwToPop.Items.Clear()
        With lvwToPop
            For intA = 0 To dsLookup.Tables(0).Rows.Count - 1

                rowLookup = dsLookup.Tables(0).Rows(intA)

                .Items.Add(rowLookup(0))
                .Items(intA).SubItems.Add(rowLookup(1))
                .Items(intA).SubItems.Add(rowLookup(2))
                .Items(intA).SubItems.Add(rowLookup(3))
                .Items(intA).SubItems.Add(rowLookup(4))
                .Items(intA).SubItems.Add(rowLookup(5))

            Next
        End With

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Sub

#End Region

#Region "Estimates"

    ''' <summary>
    ''' Lists estimates, which are documents whose number starts with SFES, each paired with the
    ''' SFEP document that has the same number tail, and returns how many rows were listed. Any
    ''' error inside the Try is swallowed and the function returns 0. If the failure comes from
    ''' Fill, the ListView keeps its old items, because Clear has not run yet. The optional filters
    ''' stack: own trader, named trader, date, supplier and customer.
    ''' </summary>
    Public Shared Function PopulateEstimatesList(ByVal dl As clsDatabaseLogon, _
    ByVal lvwToPop As ListView, ByVal blnJustMine As Boolean, ByVal strMe As String, _
    ByVal strTrader As String, ByVal dtSinceDate As Date, _
    ByVal intSupplier As Int32, ByVal intCustomer As Int32) As Int32
        'NOTE: if you change one, you must change all, sort of thing...

        PopulateEstimatesList = 0

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int32, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            ' The customer name comes from the SFES document's EXTRECID and the supplier name from
            ' the SFEP document's. A missing company shows [NONE] because of the LEFT JOINs.
            strSQL = "SELECT ISNULL(CC.COMPANYNAME,'[NONE]') AS CUSTOMER_NAME," & vbNewLine
            strSQL &= " ISNULL(CS.COMPANYNAME,'[NONE]') AS SUPPLIER_NAME," & vbNewLine
            strSQL &= " DC.DOCUMENT_DATE," & vbNewLine
            strSQL &= " DC.DOCUMENT_NO," & vbNewLine
            strSQL &= " DC.REFERENCE_1," & vbNewLine
            ' CONTRACT_NO: the estimate's match number in DOCUMENT_XREF leads to the CT document
            ' in the same match group, whose REFERENCE_1 is returned, or --- when there is none.
            ' These are scalar subqueries, so an estimate in more than one match group, or a group
            ' with more than one CT document, raises an error, and the whole call returns 0.
            strSQL &= " (SELECT ISNULL((SELECT REFERENCE_1 " & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSQL &= " WHERE DOCUMENT_NO = " & vbNewLine
            strSQL &= " (SELECT DOCUMENT_NO " & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
            strSQL &= " WHERE MATCH_NO = " & vbNewLine
            strSQL &= " (SELECT MATCH_NO" & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
            strSQL &= " WHERE DOCUMENT_NO = DC.DOCUMENT_NO)" & vbNewLine
            strSQL &= " AND DOCUMENT_TYPE = 'CT')),'---')) AS CONTRACT_NO," & vbNewLine
            strSQL &= " CASE WHEN ISNULL(DC.REFERENCE,'') = '' THEN '---' ELSE DC.REFERENCE END AS QS_CONTRACT_NO," & vbNewLine
            ' STA_CONTRACT_NO: the contract header whose DocumentNo, prefixed with SFSO, equals
            ' that same CT document number, or --- when there is none. More than one matching
            ' header also raises an error.
            strSQL &= " (SELECT ISNULL((SELECT CONTRACTNUMBER FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
            strSQL &= " WHERE 'SFSO' + CAST(DocumentNo AS VARCHAR) = (SELECT DOCUMENT_NO " & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
            strSQL &= " WHERE MATCH_NO = " & vbNewLine
            strSQL &= " (SELECT MATCH_NO" & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
            strSQL &= " WHERE DOCUMENT_NO = DC.DOCUMENT_NO)" & vbNewLine
            strSQL &= " AND DOCUMENT_TYPE = 'CT')),'---')) AS STA_CONTRACT_NO," & vbNewLine
            strSQL &= " ST.[DESCRIPTION] AS STATUS" & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENTS DC" & vbNewLine
            strSQL &= " INNER JOIN DSDBA.DOCUMENTS DS" & vbNewLine
            ' Documents are paired on everything after the first four characters, so SFES00123
            ' pairs with SFEP00123. Both joins are inner, so an estimate with no SFEP partner is
            ' dropped, as is one whose STATUS has no DOC_STATUS row.
            strSQL &= " ON RIGHT(DC.DOCUMENT_NO, LEN(DC.DOCUMENT_NO)-4) = RIGHT(DS.DOCUMENT_NO, LEN(DS.DOCUMENT_NO)-4)" & vbNewLine
            strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CC" & vbNewLine
            strSQL &= " ON CC.CompanyID = DC.EXTRECID" & vbNewLine
            strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CS" & vbNewLine
            strSQL &= " ON CS.CompanyID = DS.EXTRECID" & vbNewLine
            strSQL &= " INNER JOIN DSDBA.DOC_STATUS ST" & vbNewLine
            strSQL &= " ON DC.[STATUS] = ST.[STATUS]" & vbNewLine
            strSQL &= " WHERE LEFT(DC.DOCUMENT_NO,4) = 'SFES'" & vbNewLine
            strSQL &= " AND LEFT(DS.DOCUMENT_NO,4) = 'SFEP'" & vbNewLine
            ' @Me and @Trader both test REFERENCE_1, so when both are used with different names,
            ' no row can match.
            If blnJustMine Then
                strSQL &= " AND DC.REFERENCE_1 = @Me" & vbNewLine
            End If
            ' In VB a Nothing string equals an empty string, so Nothing also means no trader
            ' filter here.
            If strTrader <> "" Then
                strSQL &= " AND DC.REFERENCE_1 = @Trader" & vbNewLine
            End If
            ' Nothing for a Date is the minimum date, so passing it leaves out the date filter.
            If dtSinceDate <> Nothing Then
                strSQL &= " AND DC.DOCUMENT_DATE >= '" & ssSQLDateString(dtSinceDate) & "'" & vbNewLine
            End If
            If intSupplier > 0 Then
                strSQL &= " AND CS.CompanyID = " & intSupplier & vbNewLine
            End If
            If intCustomer > 0 Then
                strSQL &= " AND CC.CompanyID = " & intCustomer & vbNewLine
            End If
            strSQL &= " AND DC.STATUS <> 'ZZ'" & vbNewLine
            strSQL &= " ORDER BY DC.DOCUMENT_DATE DESC, DC.DOCUMENT_NO DESC"

            sqlComm = New SqlCommand(strSQL, sqlConn)
            If blnJustMine Then sqlComm.Parameters.AddWithValue("@Me", If(strMe, ""))
            If strTrader <> "" Then sqlComm.Parameters.AddWithValue("@Trader", strTrader)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            lvwToPop.Items.Clear()
            If dsLookup.Tables(0).Rows.Count > 0 Then
                For intA = 0 To dsLookup.Tables(0).Rows.Count - 1

                    rowLookup = dsLookup.Tables(0).Rows(intA)
                    strUntil = rowLookup("QS_CONTRACT_NO")
                    If strUntil = "" Then
                        strUntil = "---"
                    End If
                    ' The item text is the estimate number. Subitems follow in this order:
                    ' contract, customer, supplier, date, trader in upper case, status.
                    lvwToPop.Items.Add(rowLookup("DOCUMENT_NO"))
                    ' The shown contract is the QS reference when no CT contract was found and the
                    ' reference exists. Otherwise it is the STA contract number if one was found,
                    ' else the CT REFERENCE_1, which may be ---. For example, CONTRACT_NO --- with
                    ' QS_CONTRACT_NO Q1 shows Q1, and CONTRACT_NO C1 with STA_CONTRACT_NO S1 shows
                    ' S1.
                    If rowLookup("CONTRACT_NO") = "---" And strUntil <> "---" Then
                        lvwToPop.Items(intA).SubItems.Add(strUntil)
                    Else
                        If rowLookup("STA_CONTRACT_NO") <> "---" Then
                            lvwToPop.Items(intA).SubItems.Add(rowLookup("STA_CONTRACT_NO"))
                        Else
                            lvwToPop.Items(intA).SubItems.Add(rowLookup("CONTRACT_NO"))
                        End If
                    End If
                    lvwToPop.Items(intA).SubItems.Add(rowLookup("CUSTOMER_NAME"))
                    lvwToPop.Items(intA).SubItems.Add(rowLookup("SUPPLIER_NAME"))
                    lvwToPop.Items(intA).SubItems.Add(Format(rowLookup("DOCUMENT_DATE"), "dd/MM/yyyy"))
                    lvwToPop.Items(intA).SubItems.Add(rowLookup("REFERENCE_1").ToString.ToUpper)
                    lvwToPop.Items(intA).SubItems.Add(rowLookup("STATUS"))

                Next
            End If

            ' This counts SQL rows. Each row here adds exactly one item, so the count also equals
            ' the number of items.
            PopulateEstimatesList = dsLookup.Tables(0).Rows.Count

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception
        End Try

        sqlConn.Close()

    End Function

    ''' <summary>
    ''' Like PopulateEstimatesList, except that a row with no QS reference is expanded into one item
    ''' per contract number from GetContractNumbersForEstimate. The ListView can therefore hold more
    ''' items than the returned row count. Errors inside the Try are swallowed and return 0,
    ''' possibly leaving the list partly filled. blnSortByContract sorts by QS reference; otherwise
    ''' rows are sorted by date and number, newest first.
    ''' </summary>
    Public Shared Function PopulateEstimatesListWithDupes(ByVal dl As clsDatabaseLogon, _
    ByVal lvwToPop As ListView, ByVal blnSortByContract As Boolean, _
    ByVal blnJustMine As Boolean, ByVal strMe As String, _
    ByVal strTrader As String, ByVal dtSinceDate As Date, _
    ByVal intSupplier As Int32, ByVal intCustomer As Int32, _
    Optional ByVal strContractNo As String = "") As Int32
        'NOTE: if you change one, you must change all, sort of thing...

        PopulateEstimatesListWithDupes = 0

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, dtChoices As DataTable, sqlComm As SqlCommand, _
        strSQL As String, intA As Int32, rowLookup As DataRow, _
        blnOnlyOne As Boolean = False, strUntil As String, _
        intNeedToAdd As Int32 = 0, dtStuff As DataTable, intI As Int32, _
        intSub As Int32 = -1, strStatus As String

        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            strSQL = "SELECT ISNULL(CC.COMPANYNAME,'[NONE]') AS CUSTOMER_NAME," & vbNewLine
            strSQL &= " ISNULL(CS.COMPANYNAME,'[NONE]') AS SUPPLIER_NAME," & vbNewLine
            strSQL &= " DC.DOCUMENT_DATE," & vbNewLine
            strSQL &= " DC.DOCUMENT_NO," & vbNewLine
            strSQL &= " DC.REFERENCE_1," & vbNewLine
            strSQL &= " CASE WHEN ISNULL(DC.REFERENCE,'') = '' THEN '---' ELSE DC.REFERENCE END AS QS_CONTRACT_NO," & vbNewLine
            strSQL &= " DC.[STATUS] AS STATUS_CODE," & vbNewLine
            strSQL &= " ST.[DESCRIPTION] AS STATUS" & vbNewLine
            strSQL &= " FROM DSDBA.DOCUMENTS DC" & vbNewLine
            strSQL &= " INNER JOIN DSDBA.DOCUMENTS DS" & vbNewLine
            strSQL &= " ON RIGHT(DC.DOCUMENT_NO, LEN(DC.DOCUMENT_NO)-4) = RIGHT(DS.DOCUMENT_NO, LEN(DS.DOCUMENT_NO)-4)" & vbNewLine
            strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CC" & vbNewLine
            strSQL &= " ON CC.CompanyID = DC.EXTRECID" & vbNewLine
            strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CS" & vbNewLine
            strSQL &= " ON CS.CompanyID = DS.EXTRECID" & vbNewLine
            strSQL &= " INNER JOIN DSDBA.DOC_STATUS ST" & vbNewLine
            strSQL &= " ON DC.[STATUS] = ST.[STATUS]" & vbNewLine
            strSQL &= " WHERE LEFT(DC.DOCUMENT_NO,4) = 'SFES'" & vbNewLine
            strSQL &= " AND LEFT(DS.DOCUMENT_NO,4) = 'SFEP'" & vbNewLine
            If blnJustMine Then
                strSQL &= " AND DC.REFERENCE_1 = @Me" & vbNewLine
            End If
            If strTrader <> "" Then
                strSQL &= " AND DC.REFERENCE_1 = @Trader" & vbNewLine
            End If
            If dtSinceDate <> Nothing Then
                strSQL &= " AND DC.DOCUMENT_DATE >= '" & ssSQLDateString(dtSinceDate) & "'" & vbNewLine
            End If
            If intSupplier > 0 Then
                strSQL &= " AND CS.CompanyID = " & intSupplier & vbNewLine
            End If
            If intCustomer > 0 Then
                strSQL &= " AND CC.CompanyID = " & intCustomer & vbNewLine
            End If
            ' A given strContractNo restricts the first query to estimates whose QS reference
            ' equals it, with --- standing for an empty reference.
            If strContractNo <> "" Then
                strSQL &= " AND CASE WHEN ISNULL(DC.REFERENCE,'') = '' THEN '---' ELSE DC.REFERENCE END = @ContractNo" & vbNewLine
            End If
            strSQL &= " AND DC.STATUS <> 'ZZ'" & vbNewLine
            If strContractNo <> "" Then
                'This extra bit is where you're searching for a single estimate (eg, estimate No 12345). In that case, because
                '  anything (other than the test, at least) is ok bu a few hundred ms), return ALL Estimates that contain at
                '  least one Contract with the same Contract Reference (in Demeter) as the one specified in the search box.
                'This way, you'll get more than one estimate back, if the Contract was hived off for revision etc.
                strSQL &= " UNION SELECT ISNULL(CC.COMPANYNAME,'[NONE]') AS CUSTOMER_NAME," & vbNewLine
                strSQL &= " ISNULL(CS.COMPANYNAME,'[NONE]') AS SUPPLIER_NAME," & vbNewLine
                strSQL &= " DC.DOCUMENT_DATE," & vbNewLine
                strSQL &= " DC.DOCUMENT_NO," & vbNewLine
                strSQL &= " DC.REFERENCE_1," & vbNewLine
                strSQL &= " CASE WHEN ISNULL(DC.REFERENCE,'') = '' THEN '---' ELSE DC.REFERENCE END AS QS_CONTRACT_NO," & vbNewLine
                strSQL &= " DC.[STATUS] AS STATUS_CODE," & vbNewLine
                strSQL &= " ST.[DESCRIPTION] AS STATUS" & vbNewLine
                strSQL &= " FROM DSDBA.DOCUMENTS DC" & vbNewLine
                strSQL &= " INNER JOIN DSDBA.DOCUMENTS DS" & vbNewLine
                strSQL &= " ON RIGHT(DC.DOCUMENT_NO, LEN(DC.DOCUMENT_NO)-4) = RIGHT(DS.DOCUMENT_NO, LEN(DS.DOCUMENT_NO)-4)" & vbNewLine
                strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CC" & vbNewLine
                strSQL &= " ON CC.CompanyID = DC.EXTRECID" & vbNewLine
                strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CS" & vbNewLine
                strSQL &= " ON CS.CompanyID = DS.EXTRECID" & vbNewLine
                strSQL &= " INNER JOIN DSDBA.DOC_STATUS ST" & vbNewLine
                strSQL &= " ON DC.[STATUS] = ST.[STATUS]" & vbNewLine
                ' The second branch takes estimate (CE) documents that share a match group with
                ' the SO document whose REFERENCE_1 equals @ContractNo. It applies none of the
                ' trader, date, supplier or customer filters, only the SFEP pairing and the ZZ
                ' exclusion. The innermost subquery is scalar, so two SO documents with that
                ' reference raise an error and the call returns 0.
                strSQL &= " WHERE DC.DOCUMENT_NO IN (SELECT DOCUMENT_NO" & vbNewLine
                strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
                strSQL &= " WHERE MATCH_NO IN " & vbNewLine
                strSQL &= " (SELECT MATCH_NO " & vbNewLine
                strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
                strSQL &= " WHERE DOCUMENT_NO =" & vbNewLine
                strSQL &= " (SELECT DOCUMENT_NO" & vbNewLine
                strSQL &= " FROM DSDBA.DOCUMENTS" & vbNewLine
                strSQL &= " WHERE REFERENCE_1 = @ContractNo" & vbNewLine
                strSQL &= " AND DOCUMENT_TYPE = 'SO'))" & vbNewLine
                strSQL &= " AND DOCUMENT_TYPE = 'CE')" & vbNewLine
                strSQL &= " AND LEFT(DS.DOCUMENT_NO,4) = 'SFEP'" & vbNewLine
                strSQL &= " AND DC.STATUS <> 'ZZ'" & vbNewLine
            End If
            ' Sorts descending on the QS reference text, with --- for a missing reference.
            If blnSortByContract Then
                strSQL &= " ORDER BY CASE WHEN ISNULL(DC.REFERENCE,'') = '' THEN '---' ELSE DC.REFERENCE END DESC"
            Else
                strSQL &= " ORDER BY DC.DOCUMENT_DATE DESC, DC.DOCUMENT_NO DESC"
            End If

            ' In test mode, the finished SQL text is also copied to the clipboard before the query
            ' runs.
            If dl.TestMode Then
                Clipboard.SetText(strSQL)
            End If

            sqlComm = New SqlCommand(strSQL, sqlConn)
            If blnJustMine Then sqlComm.Parameters.AddWithValue("@Me", If(strMe, ""))
            If strTrader <> "" Then sqlComm.Parameters.AddWithValue("@Trader", strTrader)
            If strContractNo <> "" Then sqlComm.Parameters.AddWithValue("@ContractNo", strContractNo)
            sqlAdpt = New SqlDataAdapter()

            dsLookup = New DataSet("dsLookup")
            sqlAdpt.SelectCommand = sqlComm
            sqlAdpt.Fill(dsLookup, "Lookup")

            lvwToPop.Items.Clear()
            ' intSub is the index of the last item added. It is kept apart from the row index intA
            ' because one row may add several items.
            intSub = -1
            If dsLookup.Tables(0).Rows.Count > 0 Then

                For intA = 0 To dsLookup.Tables(0).Rows.Count - 1

                    rowLookup = dsLookup.Tables(0).Rows(intA)
                    strUntil = rowLookup("QS_CONTRACT_NO")
                    If strUntil = "" Then strUntil = "---"
                    ' A row with a QS reference gives one item that carries that reference as its
                    ' contract.
                    If strUntil <> "---" Then
                        intSub += 1
                        lvwToPop.Items.Add(rowLookup("DOCUMENT_NO"))
                        lvwToPop.Items(intSub).SubItems.Add(strUntil)
                        lvwToPop.Items(intSub).SubItems.Add(rowLookup("CUSTOMER_NAME"))
                        lvwToPop.Items(intSub).SubItems.Add(rowLookup("SUPPLIER_NAME"))
                        lvwToPop.Items(intSub).SubItems.Add(Format(rowLookup("DOCUMENT_DATE"), "dd/MM/yyyy"))
                        lvwToPop.Items(intSub).SubItems.Add(rowLookup("REFERENCE_1").ToString.ToUpper)
                        ' In test mode, the contract's status is looked up through
                        ' clsLookups.GetContractStatus, one more query per item, and QS documents
                        ' are marked with ' (QS)'. Otherwise the status is the DOC_STATUS
                        ' description for QS documents and 'Saved normally' for all others.
                        If dl.TestMode Then
                            strStatus = clsLookups.GetContractStatus(dl, strUntil)
                            If rowLookup("STATUS_CODE") = "QS" Then strStatus &= " (QS)"
                        Else
                            strStatus = "" 'insurance in case...
                            If rowLookup("STATUS_CODE") = "QS" Then
                                strStatus = rowLookup("STATUS")
                            Else
                                strStatus = "Saved normally"
                            End If
                        End If
                        lvwToPop.Items(intSub).SubItems.Add(strStatus)
                    Else
                        ' Without a QS reference, the contract numbers come from a separate query
                        ' on its own connection, one call per such row, while this method's
                        ' connection stays open.
                        dtStuff = clsPopulate.GetContractNumbersForEstimate(dl, rowLookup("DOCUMENT_NO"))
                        If Not dtStuff Is Nothing Then
                            ' Each contract number found becomes its own item, repeating the
                            ' estimate number, names, date and trader.
                            For intI = 0 To dtStuff.Rows.Count - 1
                                intSub += 1
                                lvwToPop.Items.Add(rowLookup("DOCUMENT_NO"))
                                lvwToPop.Items(intSub).SubItems.Add(dtStuff.Rows(intI)(0))
                                lvwToPop.Items(intSub).SubItems.Add(rowLookup("CUSTOMER_NAME"))
                                lvwToPop.Items(intSub).SubItems.Add(rowLookup("SUPPLIER_NAME"))
                                lvwToPop.Items(intSub).SubItems.Add(Format(rowLookup("DOCUMENT_DATE"), "dd/MM/yyyy"))
                                lvwToPop.Items(intSub).SubItems.Add(rowLookup("REFERENCE_1").ToString.ToUpper)
                                If dl.TestMode Then
                                    strStatus = clsLookups.GetContractStatus(dl, dtStuff.Rows(intI)(0))
                                    If rowLookup("STATUS_CODE") = "QS" Then strStatus &= " (QS)"
                                Else
                                    strStatus = "" 'insurance in case...
                                    If rowLookup("STATUS_CODE") = "QS" Then
                                        strStatus = rowLookup("STATUS")
                                    Else
                                        strStatus = "Saved normally"
                                    End If
                                End If
                                lvwToPop.Items(intSub).SubItems.Add(strStatus)
                            Next
                        Else
                            ' When no contract is found, one item is added with --- as the
                            ' contract, and the status is chosen as in normal mode even when test
                            ' mode is on.
                            intSub += 1
                            lvwToPop.Items.Add(rowLookup("DOCUMENT_NO"))
                            lvwToPop.Items(intSub).SubItems.Add("---")
                            lvwToPop.Items(intSub).SubItems.Add(rowLookup("CUSTOMER_NAME"))
                            lvwToPop.Items(intSub).SubItems.Add(rowLookup("SUPPLIER_NAME"))
                            lvwToPop.Items(intSub).SubItems.Add(Format(rowLookup("DOCUMENT_DATE"), "dd/MM/yyyy"))
                            lvwToPop.Items(intSub).SubItems.Add(rowLookup("REFERENCE_1").ToString.ToUpper)
                            If rowLookup("STATUS_CODE") = "QS" Then
                                lvwToPop.Items(intSub).SubItems.Add(rowLookup("STATUS"))
                            Else
                                lvwToPop.Items(intSub).SubItems.Add("Saved normally")
                            End If
                        End If
                    End If

                Next
            End If

            ' This is the SQL row count, not the item count; the item count is larger whenever a
            ' row expanded into several contracts.
            PopulateEstimatesListWithDupes = dsLookup.Tables(0).Rows.Count

            sqlAdpt = Nothing
            dsLookup = Nothing

        Catch ex As Exception
        End Try

        sqlConn.Close()

    End Function

    ''' <summary>
    ''' Returns the contract numbers linked to an estimate through DOCUMENT_XREF, or Nothing when
    ''' there are none. It unions the REFERENCE_1 of each CT document in the estimate's match groups
    ''' with the STA contract numbers whose SFSO-prefixed DocumentNo is one of those CT documents;
    ''' UNION removes duplicates. Errors are not caught and reach the caller after Finally closes
    ''' the connection.
    ''' </summary>
    Public Shared Function GetContractNumbersForEstimate(ByVal dl As clsDatabaseLogon, _
    ByVal strEstimateNo As String) As DataTable

        GetContractNumbersForEstimate = Nothing

        Dim sqlConn As New SqlConnection, sqlAdpt As SqlDataAdapter, _
        dsLookup As DataSet, sqlComm As SqlCommand, strSQL As String

        strSQL = "SELECT REFERENCE_1 " & vbNewLine
        strSQL &= " FROM DSDBA.DOCUMENTS" & vbNewLine
        strSQL &= " WHERE DOCUMENT_NO IN " & vbNewLine
        strSQL &= " (SELECT DOCUMENT_NO " & vbNewLine
        strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
        ' IN is used rather than =, so an estimate in several match groups, or a group with
        ' several CT documents, returns all of them instead of raising an error as the scalar
        ' subqueries in PopulateEstimatesList do.
        strSQL &= " WHERE MATCH_NO IN " & vbNewLine
        strSQL &= " (SELECT MATCH_NO" & vbNewLine
        strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
        strSQL &= " WHERE DOCUMENT_NO = @EstimateNo)" & vbNewLine
        strSQL &= " AND DOCUMENT_TYPE = 'CT')" & vbNewLine
        strSQL &= " UNION " & vbNewLine
        strSQL &= " SELECT CONTRACTNUMBER " & vbNewLine
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        strSQL &= " WHERE 'SFSO' + CAST(DocumentNo AS VARCHAR) IN " & vbNewLine
        strSQL &= " (SELECT DOCUMENT_NO " & vbNewLine
        strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
        strSQL &= " WHERE MATCH_NO IN " & vbNewLine
        strSQL &= " (SELECT MATCH_NO" & vbNewLine
        strSQL &= " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
        strSQL &= " WHERE DOCUMENT_NO = @EstimateNo)" & vbNewLine
        strSQL &= " AND DOCUMENT_TYPE = 'CT')"

        sqlComm = New SqlCommand(strSQL, sqlConn)
        sqlComm.Parameters.AddWithValue("@EstimateNo", If(strEstimateNo, ""))
        sqlAdpt = New SqlDataAdapter()

        dsLookup = New DataSet("dsLookup")
        ' The command already holds this connection object, so the connection string can be set
        ' after the command is built, as long as the connection is open before Fill.
        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()
        Try
        ' Allows 120 seconds for this nested query instead of the SqlCommand default of 30.
        sqlComm.CommandTimeout = 120
        sqlAdpt.SelectCommand = sqlComm
        sqlAdpt.Fill(dsLookup, "Lookup")

        ' The single column takes the name REFERENCE_1 from the first branch, and
        ' PopulateEstimatesListWithDupes reads it by index 0.
        If dsLookup.Tables(0).Rows.Count > 0 Then GetContractNumbersForEstimate = dsLookup.Tables(0)

        sqlAdpt = Nothing
        dsLookup = Nothing

        Finally
        sqlConn.Close()
        End Try

    End Function

#End Region

#End Region

End Class
