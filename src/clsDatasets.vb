' Each Shared function opens its own SqlConnection from the logon's ConnectString and builds one
' SELECT as a string. It fills a new DataSet whose single table is named "Lookup" and returns that
' DataSet, or for the currency lookup its table, or Nothing when the query yields no rows, so
' every caller must test for Nothing before reading Tables(0). No state is kept between calls, so
' the functions can be called in any order. Their results link through shared keys: ITEM_ID and
' REPLICA_ITEM_SEQ from the document item queries feed the subitem queries, and a ContainerID from
' GetContractContainers is what GetShipmentItems compares with a document's EXTRECID. Most text
' arguments are sent as parameters, while integer filters, date bounds and the master-data table
' name are written into the SQL text.
Option Explicit On

Imports PEx.Common
Imports PEx.Net
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class clsDatasets

    ''' <summary>
    ''' Gathers a contract's money history into one table of ten columns: one row per document date
    ''' for documents of type 'SO', one row per invoice for type 'SI', and one row per payment from
    ''' STA_PAYMENTS. Each branch fills only its own figures and puts 0 or '' in the others, so a
    ''' caller can sum any column over all rows. The query has no ORDER BY, so rows arrive in no set
    ''' order.
    ''' </summary>
    Public Shared Function GetContractHistory(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
            Dim strSQL As String
            strSQL = "SELECT D.DOCUMENT_DATE AS DOC_DATE," & vbCrLf
            strSQL &= " SUM(DI.DOCUMENT_NET_VALUE) AS ORDERED," & vbCrLf
            strSQL &= " '' AS INV_NUM," & vbCrLf
            strSQL &= " SUM(DI.OUTER_QTY) AS QUANTITY," & vbCrLf
            strSQL &= " 'Ordered' AS DOC_STATUS," & vbCrLf
            strSQL &= " 0 AS NET_ADVANCED," & vbCrLf
            strSQL &= " 0 AS NET_INVOICED," & vbCrLf
            strSQL &= " 0 AS ADVANCED," & vbCrLf
            strSQL &= " 0 AS INVOICED," & vbCrLf
            strSQL &= " 0 AS PAID" & vbCrLf
            strSQL &= " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
            strSQL &= " ON DI.COMPANY = D.COMPANY" & vbCrLf
            strSQL &= " AND DI.DOCUMENT_NO = D.DOCUMENT_NO" & vbCrLf
            ' Orders and invoices find the contract through REFERENCE_1 and leave out documents
            ' with status 'ZZ'; the payment branch below filters only on its own CONTRACTNUMBER
            ' column.
            strSQL &= " WHERE D.REFERENCE_1 = @ContractNo" & vbCrLf
            strSQL &= " AND D.DOCUMENT_TYPE = 'SO'" & vbCrLf
            strSQL &= " AND D.STATUS <> 'ZZ'" & vbCrLf
            ' Grouping by date alone merges every order placed on the same day: orders worth 500
            ' and 300 on one date give a single row with ORDERED 800 and their quantities added
            ' together.
            strSQL &= " GROUP BY D.DOCUMENT_DATE" & vbCrLf
            ' UNION rather than UNION ALL drops rows that are identical in every column. Payments
            ' are added with UNION ALL, so two payments on the same date for the same invoice and
            ' amount both show. All three branches must keep the same ten columns in the same order.
            strSQL &= " UNION " & vbCrLf
            strSQL &= " SELECT D.DOCUMENT_DATE AS DOC_DATE," & vbCrLf
            strSQL &= " 0 AS ORDERED," & vbCrLf
            ' Invoice rows are grouped per document number, so each invoice gives one row whose
            ' QUANTITY and net sums cover all of its item lines.
            strSQL &= " D.DOCUMENT_NO AS INV_NUM," & vbCrLf
            ' Total quantity of the invoice
            strSQL &= " SUM(DI.OUTER_QTY) AS QUANTITY," & vbCrLf
            strSQL &= " CASE D.INVOICE_STATUS WHEN 'AV' THEN 'Advanced' WHEN 'IV' THEN 'Normal' ELSE 'Unknown' END AS DOC_STATUS," & vbCrLf
            ' The status decides which pair of money columns an invoice fills: 'AV' fills
            ' NET_ADVANCED and ADVANCED, 'IV' fills NET_INVOICED and INVOICED. Any other status
            ' shows as 'Unknown' with all four at 0, though its QUANTITY still counts.
            strSQL &= " CASE D.INVOICE_STATUS WHEN 'AV' THEN SUM(DI.DOCUMENT_NET_VALUE) ELSE 0 END AS NET_ADVANCED," & vbCrLf
            strSQL &= " CASE D.INVOICE_STATUS WHEN 'IV' THEN SUM(DI.DOCUMENT_NET_VALUE) ELSE 0 END AS NET_INVOICED," & vbCrLf
            ' The advanced amount includes the VAT
            strSQL &= " CASE D.INVOICE_STATUS WHEN 'AV' THEN SUM(DI.DOCUMENT_NET_VALUE)" & vbCrLf
            ' The surcharge part adds the header's DOCUMENT_NET_VALUE times the percentage found
            ' under code 'IVALP', divided by 100, plus the fixed SURCHARGE_VALUE under code
            ' 'IVALV'. For item lines summing to 1000, a header value of 1000, a 20 percent row
            ' and no value row: 1000 + 1000 * 20 / 100 + 0 = 1200. With neither surcharge row,
            ' ISNULL turns both lookups to 0 and the result is the plain line sum. Each lookup is
            ' a scalar subquery, so it must find at most one row per code or SQL Server raises an
            ' error.
            strSQL &= " + (SELECT ISNULL(D.DOCUMENT_NET_VALUE,0) * ISNULL((SELECT SURCHARGE_PERCENTAGE" & vbCrLf
            strSQL &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL &= " WHERE SURCHARGE_CODE = 'IVALP'" & vbCrLf
            ' The surcharge table keys a document by a label plus a number, so the two are joined
            ' as text to compare with DOCUMENT_NO: label 'X' with number 5 gives 'X5'.
            strSQL &= " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0) / 100)" & vbCrLf
            strSQL &= " + (SELECT ISNULL((SELECT SURCHARGE_VALUE" & vbCrLf
            strSQL &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL &= " WHERE SURCHARGE_CODE = 'IVALV'" & vbCrLf
            strSQL &= " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0)) ELSE 0 END AS ADVANCED," & vbCrLf
            ' Same formula as ADVANCED, applied when the status is 'IV'; a change to the surcharge
            ' codes or the percentage rule has to be made in both places.
            strSQL &= " CASE D.INVOICE_STATUS WHEN 'IV' THEN SUM(DI.DOCUMENT_NET_VALUE)" & vbCrLf
            strSQL &= " + (SELECT ISNULL(D.DOCUMENT_NET_VALUE,0) * ISNULL((SELECT SURCHARGE_PERCENTAGE" & vbCrLf
            strSQL &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL &= " WHERE SURCHARGE_CODE = 'IVALP'" & vbCrLf
            strSQL &= " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0) / 100)" & vbCrLf
            strSQL &= " + (SELECT ISNULL((SELECT SURCHARGE_VALUE" & vbCrLf
            strSQL &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL &= " WHERE SURCHARGE_CODE = 'IVALV'" & vbCrLf
            strSQL &= " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0)) ELSE 0 END AS INVOICED," & vbCrLf
            strSQL &= " 0 AS PAID" & vbCrLf
            strSQL &= " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
            strSQL &= " ON DI.COMPANY = D.COMPANY" & vbCrLf
            strSQL &= " AND DI.DOCUMENT_NO = D.DOCUMENT_NO" & vbCrLf
            ' Only invoices that also have a row in STA_INVOICES are listed, and the sums assume
            ' one such row per invoice number, since each extra match repeats every item line.
            strSQL &= " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
            strSQL &= " ON I.INVOICENUMBER = D.DOCUMENT_NO" & vbCrLf
            strSQL &= " WHERE D.REFERENCE_1 = @ContractNo" & vbCrLf
            strSQL &= " AND D.DOCUMENT_TYPE = 'SI'" & vbCrLf
            strSQL &= " AND D.STATUS <> 'ZZ'" & vbCrLf
            strSQL &= " GROUP BY D.DOCUMENT_DATE," & vbCrLf
            strSQL &= " D.DOCUMENT_NO," & vbCrLf
            strSQL &= " D.INVOICE_STATUS," & vbCrLf
            ' The header value, number and status are grouped on because the CASE expressions and
            ' subqueries use them next to the aggregates; SQL Server rejects non-aggregated
            ' columns that are not in the GROUP BY.
            strSQL &= " ISNULL(D.DOCUMENT_NET_VALUE,0)" & vbCrLf
            strSQL &= " UNION ALL" & vbCrLf
            ' Payment rows carry only PAID and the invoice number, with DOC_STATUS fixed to
            ' 'Normal'; no status or company filter applies here.
            strSQL &= " SELECT PAYMENTDATE AS DOC_DATE," & vbCrLf
            strSQL &= " 0 AS ORDERED," & vbCrLf
            strSQL &= " INVOICENUMBER AS INV_NUM," & vbCrLf
            strSQL &= " 0 AS QUANTITY," & vbCrLf
            strSQL &= " 'Normal' AS DOC_STATUS," & vbCrLf
            strSQL &= " 0 AS NET_ADVANCED," & vbCrLf
            strSQL &= " 0 AS NET_INVOICED," & vbCrLf
            strSQL &= " 0 AS ADVANCED," & vbCrLf
            strSQL &= " 0 AS INVOICED," & vbCrLf
            strSQL &= " PAYMENTVALUE AS PAID" & vbCrLf
            strSQL &= " FROM PCSDBA.STA_PAYMENTS" & vbCrLf
            strSQL &= " WHERE CONTRACTNUMBER = @ContractNo"
            ' Clipboard.SetText needs the calling thread to be in single-threaded apartment mode,
            ' so in test mode this must run on a Windows Forms UI thread.
            If dl.TestMode Then Clipboard.SetText(strSQL)
            Dim cmmCommand As New SqlCommand(strSQL, dbCN)
            ' A Nothing contract number is sent as an empty string, so it matches rows whose
            ' contract column is empty instead of sending NULL, which would match none.
            cmmCommand.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
            Dim sdaAdapter As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            sdaAdapter.SelectCommand = cmmCommand
            ' The connection is already open, so Fill leaves it open and the Finally block below
            ' closes it.
            sdaAdapter.Fill(ds, "Lookup")
            ' An empty result returns Nothing rather than an empty DataSet.
            If ds.Tables(0).Rows.Count > 0 Then
                dsLookup = ds
            End If
            ' Clearing these locals frees nothing the caller uses: dsLookup still refers to the
            ' same DataSet when rows were found.
            sdaAdapter = Nothing
            ds = Nothing
        Finally
            ' Closing in Finally releases the connection even when Fill or the clipboard call
            ' throws; the exception still reaches the caller. If Open above fails, no Try has
            ' begun and nothing needs closing.
            dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Lists the item lines of one document with quantities, descriptions and net values, turning
    ''' the three unit codes of each line into a description or symbol. Null quantities and
    ''' conversion factors come back as 0 and a null currency as ''.
    ''' </summary>
    Public Shared Function GetDocumentItems(ByVal dl As clsDatabaseLogon, _
                                            ByVal strMode As String, _
                                            ByVal strDocumentNo As String) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Dim strSQL As String
        Select Case strMode
            Case "C"
            Case "S"
            Case "I"
        End Select
        Try
            strSQL = "SELECT DI.CONTRACT_ITEMID," & vbCrLf
            strSQL &= " ISNULL(DI.OUTER_QTY,0) AS OUTER_QTY," & vbCrLf
            strSQL &= " UO.DESCRIPTION AS OUTER_UOM," & vbCrLf
            strSQL &= " DI.ITEM_ID," & vbCrLf
            strSQL &= " DI.REPLICA_ITEM_SEQ," & vbCrLf
            strSQL &= " DI.DESCRIPTION," & vbCrLf
            strSQL &= " ISNULL(DI.INNER_QTY,0) AS INNER_QTY," & vbCrLf
            strSQL &= " ISNULL(DI.INNER_CONV_FACTOR,0) AS INNER_CONV_FACTOR," & vbCrLf
            strSQL &= " U.SYMBOL AS UOM," & vbCrLf
            strSQL &= " UP.SYMBOL AS PRICE_PER_UOM," & vbCrLf
            strSQL &= " DI.DOCUMENT_NET_VALUE," & vbCrLf
            strSQL &= " ISNULL(D.DOCUMENT_CURRENCY, '') AS DOCUMENT_CURRENCY" & vbCrLf
            strSQL &= " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
            strSQL &= " ON DI.COMPANY = D.COMPANY" & vbCrLf
            strSQL &= " AND DI.DOCUMENT_NO = D.DOCUMENT_NO" & vbCrLf
            ' The three joins to UNITS_OF_MEASURE are inner joins, so a line whose outer unit,
            ' unit or price unit code has no row there is left out of the result.
            strSQL &= " INNER JOIN DSDBA.UNITS_OF_MEASURE UO" & vbCrLf
            strSQL &= " ON UO.UOM_CODE = DI.OUTER_UOM" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.UNITS_OF_MEASURE U" & vbCrLf
            strSQL &= " ON U.UOM_CODE = DI.UOM_CODE" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.UNITS_OF_MEASURE UP" & vbCrLf
            strSQL &= " ON UP.UOM_CODE = DI.PRICE_PER_UOM_CODE" & vbCrLf
            ' Only the document number filters the rows; no company is compared, so the same
            ' number under two companies returns the lines of both.
            strSQL &= " WHERE D.DOCUMENT_NO = @DocumentNo"
            Dim cmmCommand As New SqlCommand(strSQL, dbCN)
            cmmCommand.Parameters.AddWithValue("@DocumentNo", If(strDocumentNo, ""))
            Dim sdaAdapter As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            sdaAdapter.SelectCommand = cmmCommand
            sdaAdapter.Fill(ds, "Lookup")
            If ds.Tables(0).Rows.Count > 0 Then
                dsLookup = ds
            End If
            sdaAdapter = Nothing
            ds = Nothing
        Finally
            dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Returns, for one item line of a document, each subitem's own net price as SP beside the net
    ''' price of the matching subitem on a paired document as PP. strMode picks how the paired
    ''' document number is derived from this one, and a subitem with no partner on the paired
    ''' document is dropped by the inner join.
    ''' </summary>
    Public Shared Function GetDocumentSubItems(ByVal dl As clsDatabaseLogon, _
                                               ByVal strMode As String, _
                                               ByVal strDocumentNo As String, _
                                               ByVal strItemID As String, _
                                               ByVal intRIS As Integer) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
            Dim strSQL As String
            strSQL = "SELECT DSIS.QUALIFIER," & vbCrLf
            strSQL &= " DSIS.QUANTITY," & vbCrLf
            strSQL &= " DSIS.PERCENTAGE," & vbCrLf
            strSQL &= " DSIS.DESCRIPTION AS SUBITEM_COUNT," & vbCrLf
            ' Prices are per PRICE_PER_UOM rather than per item/subitem
            strSQL &= " DSIS.DOCUMENT_NET_PRICE AS SP," & vbCrLf
            ' PP comes from the paired subitem, which must agree on company, item, replica
            ' sequence and subitem sequence, so the two prices line up subitem by subitem.
            strSQL &= " DSIP.DOCUMENT_NET_PRICE AS PP," & vbCrLf
            strSQL &= " UP.DESCRIPTION AS PP_UOM" & vbCrLf
            strSQL &= " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
            strSQL &= " ON DI.COMPANY = D.COMPANY" & vbCrLf
            strSQL &= " AND DI.DOCUMENT_NO = D.DOCUMENT_NO" & vbCrLf
            strSQL &= " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIS" & vbCrLf
            strSQL &= " ON DSIS.COMPANY = DI.COMPANY" & vbCrLf
            strSQL &= " AND DSIS.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
            strSQL &= " AND DSIS.ITEM_ID = DI.ITEM_ID" & vbCrLf
            strSQL &= " AND DSIS.REPLICA_ITEM_SEQ = DI.REPLICA_ITEM_SEQ " & vbCrLf
            strSQL &= " INNER JOIN DSDBA.UNITS_OF_MEASURE U" & vbCrLf
            strSQL &= " ON U.UOM_CODE = DI.UOM_CODE" & vbCrLf
            strSQL &= " INNER JOIN DSDBA.UNITS_OF_MEASURE UP" & vbCrLf
            strSQL &= " ON UP.UOM_CODE = DI.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL &= " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIP" & vbCrLf
            strSQL &= " ON DSIP.COMPANY = DSIS.COMPANY" & vbCrLf
            ' Mode 'C' swaps 'SFSO' for 'SFPO' in this document's number and mode 'S' swaps 'SFDS'
            ' for 'SFGR'; for example, in mode 'C' subitems of 'SFSO100' pair with those of
            ' 'SFPO100'. REPLACE leaves a number without that text unchanged, which then pairs the
            ' document with itself.
            Select Case strMode
                Case "C"
                    strSQL &= " AND DSIP.DOCUMENT_NO = REPLACE(DSIS.DOCUMENT_NO,'SFSO','SFPO')" & vbCrLf
                Case "S"
                    strSQL &= " AND DSIP.DOCUMENT_NO = REPLACE(DSIS.DOCUMENT_NO,'SFDS','SFGR')" & vbCrLf
                Case "I"
                    ' Mode 'I' starts from the item's PARENT_DOCUMENT_NO instead of the document's
                    ' own number.
                    strSQL &= " AND DSIP.DOCUMENT_NO = REPLACE(DI.PARENT_DOCUMENT_NO,'SFDS','SFGR')" & vbCrLf
            End Select
            ' For any other mode no document condition is added and the join continues with these
            ' terms, so partners are taken from every document with the same company, item and
            ' sequences.
            strSQL &= " AND DSIP.ITEM_ID = DSIS.ITEM_ID" & vbCrLf
            strSQL &= " AND DSIP.REPLICA_ITEM_SEQ = DSIS.REPLICA_ITEM_SEQ " & vbCrLf
            strSQL &= " AND DSIP.SUBITEM_SEQ = DSIS.SUBITEM_SEQ" & vbCrLf
            strSQL &= " WHERE D.DOCUMENT_NO = @DocumentNo" & vbCrLf
            strSQL &= " AND DI.ITEM_ID = @ItemID" & vbCrLf
            ' The replica sequence is an Integer written into the text as a literal, so 2 becomes
            ' "= 2".
            strSQL &= " AND DI.REPLICA_ITEM_SEQ = " & intRIS
            Dim cmmCommand As New SqlCommand(strSQL, dbCN)
            cmmCommand.Parameters.AddWithValue("@DocumentNo", If(strDocumentNo, ""))
            cmmCommand.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
            Dim sdaAdapter As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            sdaAdapter.SelectCommand = cmmCommand
            sdaAdapter.Fill(ds, "Lookup")
            If ds.Tables(0).Rows.Count > 0 Then
                dsLookup = ds
            End If
            sdaAdapter = Nothing
            ds = Nothing
        Finally
            dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Item keys of one document in the logon's company, ordered by contract item. As in the
    ''' overload above, database errors reach the caller.
    ''' </summary>
    Public Shared Function GetDocumentItems(ByVal dl As clsDatabaseLogon, _
                                            ByVal strDocumentNo As String) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT ITEM_ID," & vbCrLf
        strSQL &= " REPLICA_ITEM_SEQ," & vbCrLf
        strSQL &= " CONTRACT_ITEMID" & vbCrLf
        strSQL &= " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
        strSQL &= " WHERE COMPANY = @CompanyCode" & vbCrLf
        strSQL &= " AND DOCUMENT_NO = @DocumentNo" & vbCrLf
        strSQL &= " ORDER BY CONTRACT_ITEMID"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        ' When the logon's CompanyCode is Nothing an empty string is sent, which matches only rows
        ' with an empty company.
        cmmCommand.Parameters.AddWithValue("@CompanyCode", If(dl.CompanyCode, ""))
        cmmCommand.Parameters.AddWithValue("@DocumentNo", If(strDocumentNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Returns every column of the subitems under one item line, identified by company, document,
    ''' item and replica sequence, with the company taken from the logon.
    ''' </summary>
    Public Shared Function GetSubItems(ByVal dl As clsDatabaseLogon, _
                                       ByVal strDocumentNo As String, _
                                       ByVal strItemID As String, _
                                       ByVal intRIS As Integer) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT *" & vbCrLf
        strSQL &= " FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbCrLf
        strSQL &= " WHERE COMPANY = @CompanyCode" & vbCrLf
        strSQL &= " AND DOCUMENT_NO = @DocumentNo" & vbCrLf
        strSQL &= " AND ITEM_ID = @ItemID" & vbCrLf
        strSQL &= " AND REPLICA_ITEM_SEQ = " & intRIS & vbCrLf
        strSQL &= " ORDER BY ISNULL(LINE_NO,0), SUBITEM_SEQ"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        cmmCommand.Parameters.AddWithValue("@CompanyCode", If(dl.CompanyCode, ""))
        cmmCommand.Parameters.AddWithValue("@DocumentNo", If(strDocumentNo, ""))
        cmmCommand.Parameters.AddWithValue("@ItemID", If(strItemID, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Pairs each subitem of a sales-side document with the subitem of the same item, replica
    ''' sequence and subitem sequence on a purchase-side document for the same contract, returning
    ''' both prices, quantities and contract item data in one row. blnUseOrders picks the document
    ''' types: 'SO' against 'PO' for the whole contract, or otherwise 'DS' against 'GR' documents
    ''' for one container, optionally narrowed to one invoice.
    ''' </summary>
    Public Shared Function GetShipmentItems(ByVal dl As clsDatabaseLogon, _
                                            ByVal strContractNo As String, _
                                            ByVal intContainerID As Integer, _
        ByVal intInvoiceID As Integer, _
        ByVal blnUseOrders As Boolean) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT DS.REFERENCE_1 AS CONTRACT_NO," & vbCrLf
        ' Order documents are not tied to a container here, so CONTAINER_ID is a constant 0 in
        ' this mode.
        If blnUseOrders Then
            strSQL &= " 0 AS CONTAINER_ID," & vbCrLf
        Else
            strSQL &= " DS.EXTRECID AS CONTAINER_ID," & vbCrLf
        End If
        strSQL &= " DIS.CONTRACT_ITEMID AS CIDSA," & vbCrLf
        strSQL &= " DIP.CONTRACT_ITEMID AS CIDPU," & vbCrLf
        strSQL &= " DIS.DOCUMENT_NO AS SALES_DOC," & vbCrLf
        strSQL &= " DIP.DOCUMENT_NO AS PURCH_DOC," & vbCrLf
        strSQL &= " DIS.ITEM_ID," & vbCrLf
        strSQL &= " DIS.REPLICA_ITEM_SEQ AS RISSA," & vbCrLf
        strSQL &= " DIP.REPLICA_ITEM_SEQ AS RISPU," & vbCrLf
        strSQL &= " DSIS.SUBITEM_SEQ AS SEQSA," & vbCrLf
        strSQL &= " DSIP.SUBITEM_SEQ AS SEQPU," & vbCrLf
        strSQL &= " DSIS.QUANTITY, " & vbCrLf
        strSQL &= " DSIS.DESCRIPTION AS 'COUNT'," & vbCrLf
        strSQL &= " CI.F1," & vbCrLf
        strSQL &= " CI.F2," & vbCrLf
        strSQL &= " (SELECT SYMBOL FROM DSDBA.UNITS_OF_MEASURE WHERE UOM_CODE = DIS.UOM_CODE) AS UOM," & vbCrLf
        strSQL &= " DIS.OUTER_UOM," & vbCrLf
        strSQL &= " DIS.UOM_CODE," & vbCrLf
        ' Net prices are gross minus claim on each side; gross 10.50 with a claim of 0.50 gives
        ' 10.00, and a null in either column makes the result null.
        strSQL &= " DSIP.DOCUMENT_GROSS_PRICE - DSIP.DOCUMENT_CLAIM AS NET_PU," & vbCrLf
        strSQL &= " DSIS.DOCUMENT_GROSS_PRICE - DSIS.DOCUMENT_CLAIM AS NET_SA," & vbCrLf
        strSQL &= " ISNULL(PK.PACKINGCODE,'') AS PACKING," & vbCrLf
        strSQL &= " DSIP.ORIGINAL_SHIPPED_QUANTITY AS SHIPPED," & vbCrLf
        strSQL &= " DSIP.DELIVERED_QUANTITY AS RECEIVED," & vbCrLf
        strSQL &= " DSIS.DELIVERED_QUANTITY AS DELIVERED," & vbCrLf
        strSQL &= " DIS.PRICE_PER_UOM_CODE AS PPUOMSA," & vbCrLf
        strSQL &= " DIP.PRICE_PER_UOM_CODE AS PPUOMPU," & vbCrLf
        strSQL &= " DIS.INNER_QTY AS DISF1," & vbCrLf
        strSQL &= " DIS.INNER_CONV_FACTOR AS DISF2," & vbCrLf
        strSQL &= " DSIS.CONTRACT_ITEMID," & vbCrLf
        ' In order mode the subitem's own contract item id is returned; otherwise it is read from
        ' the item line that owns the sales subitem, by a scalar subquery that must match at most
        ' one row.
        If blnUseOrders Then
            strSQL &= " DSIS.CONTRACT_ITEMID AS PARENT_CONTRACT_ITEMID" & vbCrLf
        Else
            strSQL &= " (SELECT CONTRACT_ITEMID" & vbCrLf
            strSQL &= " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
            strSQL &= " WHERE COMPANY = DIS.COMPANY" & vbCrLf
            strSQL &= " AND DOCUMENT_NO = DIS.DOCUMENT_NO" & vbCrLf
            strSQL &= " AND ITEM_ID = DIS.ITEM_ID" & vbCrLf
            strSQL &= " AND REPLICA_ITEM_SEQ = DIS.REPLICA_ITEM_SEQ)" & vbCrLf
            strSQL &= " AS PARENT_CONTRACT_ITEMID" & vbCrLf
        End If
        strSQL &= " FROM DSDBA.DOCUMENTS DS" & vbCrLf
        strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DIS" & vbCrLf
        strSQL &= " ON DS.COMPANY = DIS.COMPANY" & vbCrLf
        strSQL &= " AND DS.DOCUMENT_NO = DIS.DOCUMENT_NO" & vbCrLf
        ' The two documents are linked through REFERENCE_1, the contract number; outside order
        ' mode they must also share EXTRECID. Their items and subitems are matched on item id and
        ' sequences in the WHERE clause below.
        strSQL &= " INNER JOIN DSDBA.DOCUMENTS DP" & vbCrLf
        strSQL &= " ON DS.REFERENCE_1 = DP.REFERENCE_1" & vbCrLf
        If blnUseOrders Then
        Else
            strSQL &= " AND DS.EXTRECID = DP.EXTRECID" & vbCrLf
        End If
        strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DIP" & vbCrLf
        strSQL &= " ON DP.COMPANY = DIP.COMPANY" & vbCrLf
        strSQL &= " AND DP.DOCUMENT_NO = DIP.DOCUMENT_NO" & vbCrLf
        strSQL &= " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIS" & vbCrLf
        strSQL &= " ON DIS.COMPANY = DSIS.COMPANY" & vbCrLf
        strSQL &= " AND DIS.DOCUMENT_NO = DSIS.DOCUMENT_NO" & vbCrLf
        strSQL &= " AND DIS.ITEM_ID = DSIS.ITEM_ID" & vbCrLf
        strSQL &= " AND DIS.REPLICA_ITEM_SEQ = DSIS.REPLICA_ITEM_SEQ" & vbCrLf
        strSQL &= " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIP" & vbCrLf
        strSQL &= " ON DIP.COMPANY = DSIP.COMPANY" & vbCrLf
        strSQL &= " AND DIP.DOCUMENT_NO = DSIP.DOCUMENT_NO" & vbCrLf
        strSQL &= " AND DIP.ITEM_ID = DSIP.ITEM_ID" & vbCrLf
        strSQL &= " AND DIP.REPLICA_ITEM_SEQ = DSIP.REPLICA_ITEM_SEQ" & vbCrLf
        ' The inner join drops sales items whose CONTRACT_ITEMID has no STA_CONTRACT_ITEMS row,
        ' while the left join to packings keeps them and gives PACKING ''.
        strSQL &= " INNER JOIN PCSDBA.STA_CONTRACT_ITEMS CI" & vbCrLf
        strSQL &= " ON CI.CONTRACTITEMID = DIS.CONTRACT_ITEMID" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_PACKINGS PK" & vbCrLf
        strSQL &= " ON CI.PACKINGID = PK.PACKINGID" & vbCrLf
        strSQL &= " WHERE DIS.ITEM_ID = DIP.ITEM_ID" & vbCrLf
        strSQL &= " AND DIS.REPLICA_ITEM_SEQ = DIP.REPLICA_ITEM_SEQ" & vbCrLf
        strSQL &= " AND DSIS.SUBITEM_SEQ = DSIP.SUBITEM_SEQ " & vbCrLf
        ' In order mode intContainerID and intInvoiceID are not used.
        If blnUseOrders Then
            strSQL &= " AND DS.DOCUMENT_TYPE = 'SO'" & vbCrLf
            strSQL &= " AND DS.REFERENCE_1 = @ContractNo" & vbCrLf
            strSQL &= " AND DP.DOCUMENT_TYPE = 'PO'" & vbCrLf
        Else
            ' A positive invoice id limits both sides to the document numbers made from it: 42
            ' gives 'SFDS42' and 'SFGR42'. Zero or a negative id leaves every 'DS' and 'GR'
            ' document of the container.
            If intInvoiceID > 0 Then
                ' PE-630: restrict to the invoice's own documents
                strSQL &= " AND DS.DOCUMENT_NO = 'SFDS" & intInvoiceID.ToString & "'" & vbCrLf
                strSQL &= " AND DP.DOCUMENT_NO = 'SFGR" & intInvoiceID.ToString & "'" & vbCrLf
            End If
            strSQL &= " AND DS.DOCUMENT_TYPE = 'DS'" & vbCrLf
            strSQL &= " AND DS.REFERENCE_1 = @ContractNo" & vbCrLf
            ' The container id is written in as an integer literal and compared with the sales
            ' document's EXTRECID; the purchase document matches it through the join above.
            strSQL &= " AND DS.EXTRECID = " & intContainerID & vbCrLf
            strSQL &= " AND DP.DOCUMENT_TYPE = 'GR'" & vbCrLf
        End If
        ' Rows come grouped by sales contract item and, within each, in the same
        ' line-then-sequence order as GetSubItems.
        strSQL &= " ORDER BY DIS.CONTRACT_ITEMID, ISNULL(DSIS.LINE_NO,0), DSIS.SUBITEM_SEQ"
        ' As in GetContractHistory, errors here, including a clipboard failure in test mode,
        ' reach the caller.
        If dl.TestMode Then Clipboard.SetText(strSQL)
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        cmmCommand.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
            dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Returns all subitem columns under the lines of one document that belong to one contract
    ''' item, in line-then-sequence order. The joins compare document number, item and sequences but
    ''' no company column, so rows of another company with the same document number also match.
    ''' </summary>
    Public Shared Function GetSubItemsForContractItem(ByVal dl As clsDatabaseLogon, _
                                                       ByVal intContractItemID As Integer, _
                                                       ByVal strDocumentNo As String) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT DSI.*" & vbCrLf
        strSQL &= " FROM DSDBA.DOCUMENTS D" & vbCrLf
        strSQL &= " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
        strSQL &= " ON DI.DOCUMENT_NO = D.DOCUMENT_NO" & vbCrLf
        strSQL &= " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSI" & vbCrLf
        strSQL &= " ON DSI.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
        strSQL &= " AND DSI.ITEM_ID = DI.ITEM_ID" & vbCrLf
        strSQL &= " AND DSI.REPLICA_ITEM_SEQ = DI.REPLICA_ITEM_SEQ" & vbCrLf
        ' The contract item id is an Integer written into the text; the document number goes in as
        ' a parameter, with Nothing sent as ''.
        strSQL &= " WHERE DI.CONTRACT_ITEMID = " & intContractItemID & vbCrLf
        strSQL &= " AND D.DOCUMENT_NO = @DocumentNo"
        strSQL &= " ORDER BY ISNULL(DSI.LINE_NO,0), DSI.SUBITEM_SEQ"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        cmmCommand.Parameters.AddWithValue("@DocumentNo", If(strDocumentNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Lists the number, type and container number of each document of a contract in the logon's
    ''' company, leaving out status 'ZZ'.
    ''' </summary>
    Public Shared Function GetContractDocumentsForContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT D.DOCUMENT_NO," & vbCrLf
        strSQL &= " D.DOCUMENT_TYPE," & vbCrLf
        strSQL &= " C.CONTAINERNUMBER" & vbCrLf
        strSQL &= " FROM DSDBA.DOCUMENTS D" & vbCrLf
        ' A left join keeps documents whose EXTRECID matches no container, with CONTAINERNUMBER
        ' null for them.
        strSQL &= " LEFT JOIN PCSDBA.STA_CONTAINERS C" & vbCrLf
        strSQL &= " ON C.CONTAINERID = D.EXTRECID" & vbCrLf
        strSQL &= " WHERE D.COMPANY = @CompanyCode" & vbCrLf
        strSQL &= " AND D.REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL &= " AND D.STATUS <> 'ZZ'"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        cmmCommand.Parameters.AddWithValue("@CompanyCode", If(dl.CompanyCode, ""))
        cmmCommand.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Builds the contract search list: the WHERE clause starts from a status rule and then gains
    ''' one AND clause per filter that was given, ending with the newest contract number first. Each
    ''' optional argument left at its default adds no clause.
    ''' </summary>
    Public Shared Function GetContractList(ByVal dl As clsDatabaseLogon, _
                                            ByVal strStatusCode As String, _
                                            ByVal blnContainerDates As Boolean, _
                                            Optional ByVal dtFromDate As Date = Nothing, _
                                            Optional ByVal dtToDate As Date = Nothing, _
                                            Optional ByVal intSuppID As Integer = 0, _
                                            Optional ByVal intCustID As Integer = 0, _
                                            Optional ByVal strContainerNo As String = "", _
                                            Optional ByVal blnUseProgress As Boolean = False) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT CH.ContractNumber," & vbCrLf
        strSQL &= " CH.ContractDate," & vbCrLf
        strSQL &= " ISNULL(CS.ContractStatus,'Unknown') As StatusName," & vbCrLf
        strSQL &= " ISNULL(Supp.CompanyName,'None') As SupplierName," & vbCrLf
        strSQL &= " ISNULL(Cust.CompanyName,'None') As CustomerName," & vbCrLf
        strSQL &= " ISNULL(Ctry.CountryName,'') As CountryName," & vbCrLf
        strSQL &= " CH.ShipmentDate," & vbCrLf
        strSQL &= " ISNULL(CH.ShipmentText,'') As ShipmentText," & vbCrLf
        strSQL &= " ISNULL(CH.TraderNotes,'') As TraderNotes," & vbCrLf
        ' FinalETA and ETD need the container join that is added below under the same flag.
        If blnContainerDates Then
            strSQL &= " Cont.FinalETA," & vbCrLf
            strSQL &= " Cont.ETD," & vbCrLf
        End If
        strSQL &= " CH.Creator" & vbCrLf
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
        ' Contracts whose Progress code has no STA_CONTRACTSTATUSES row are dropped by this inner
        ' join, so 'Unknown' appears only where the matched row's ContractStatus is null.
        strSQL &= " INNER JOIN PCSDBA.STA_CONTRACTSTATUSES CS" & vbCrLf
        strSQL &= " ON CH.Progress = CS.ContractStatusCode" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES Cust" & vbCrLf
        strSQL &= " ON Cust.CompanyID = CH.CustomerID" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES Supp" & vbCrLf
        strSQL &= " ON Supp.CompanyID = CH.SupplierID" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_COUNTRIES Ctry" & vbCrLf
        strSQL &= " ON Ctry.CountryID = Cust.Country" & vbCrLf
        ' The container join is added when dates are asked for or a container number is given. It
        ' yields one row per matching container, so a contract with three containers appears three
        ' times when dates are shown, and once with null dates when it has none.
        If blnContainerDates Then
            strSQL &= " LEFT JOIN PCSDBA.STA_CONTAINERS Cont" & vbCrLf
            strSQL &= " ON Cont.ContractNumber = CH.ContractNumber" & vbCrLf
        ElseIf strContainerNo <> "" Then
            strSQL &= " LEFT JOIN PCSDBA.STA_CONTAINERS Cont" & vbCrLf
            strSQL &= " ON Cont.ContractNumber = CH.ContractNumber" & vbCrLf
        End If
        If blnUseProgress Then
            ' With blnUseProgress, '*' keeps contracts whose status id is at most 4, and any other
            ' code must equal PROGRESS exactly.
            If strStatusCode = "*" Then
                strSQL &= " WHERE CS.ContractStatusID <= " & 4 & vbCrLf
            Else
                strSQL &= " WHERE CH.PROGRESS = @StatusCode" & vbCrLf
            End If
        Else
            ' Every branch opens the WHERE clause, so each later filter can begin with AND.
            Select Case strStatusCode
                Case "IC"
                    ' Alerts
                    strSQL &= " WHERE CH.PROGRESS IN ('IE','NC')" & vbCrLf
                    strSQL &= " AND CH.CLOSED IS NULL" & vbCrLf
                Case "AC"
                    ' Order Status
                    strSQL &= " WHERE CH.PROGRESS <> 'NU'" & vbCrLf
                    strSQL &= " AND CH.CLOSED IS NULL" & vbCrLf
                Case "NI"
                    strSQL &= " WHERE CH.PROGRESS = 'NI'" & vbCrLf
                    strSQL &= " AND CH.CLOSED IS NULL" & vbCrLf
                Case "CL"
                    strSQL &= " WHERE CH.PROGRESS <> 'NU'" & vbCrLf
                    strSQL &= " AND CH.WasCancelled = 0" & vbCrLf
                    strSQL &= " AND CH.CLOSED IS NOT NULL" & vbCrLf
                Case "ZZ"
                    ' System Archive
                    strSQL &= " WHERE CH.PROGRESS <> 'NU'" & vbCrLf
                    strSQL &= " AND CH.WasCancelled <> 0" & vbCrLf
                Case "AB"
                    strSQL &= " WHERE CH.PROGRESS = 'NU'" & vbCrLf
                Case "US"
                    strSQL &= " WHERE CH.PROGRESS IN ('NC','IE','AD')" & vbCrLf
                Case "SH"
                    strSQL &= " WHERE CH.PROGRESS IN ('SR','AV','IV')" & vbCrLf
                ' An unknown status code gives WHERE 1 = 1, which keeps every row and still lets
                ' the AND clauses follow.
                Case Else
                    strSQL &= " WHERE 1 = 1" & vbCrLf
            End Select
        End If
        ' A Date compared with Nothing is compared with Date.MinValue, the default of the optional
        ' arguments, so a bound is added only when a real date was passed. The dates are formatted
        ' by ssSQLDateString and ssSQLDateString2359 and written into the text inside quotes.
        If dtFromDate <> Nothing Then
            strSQL &= " AND CH.ContractDate >= '" & ssSQLDateString(dtFromDate) & "'" & vbCrLf
        End If
        If dtToDate <> Nothing Then
            strSQL &= " AND CH.ContractDate <= '" & ssSQLDateString2359(dtToDate) & "'" & vbCrLf
        End If
        ' Supplier and customer ids filter only when above 0; they are Integers written in as
        ' literals.
        If intSuppID > 0 Then
            strSQL &= " AND CH.SupplierID = " & intSuppID & vbCrLf
        End If
        If intCustID > 0 Then
            strSQL &= " AND CH.CustomerID = " & intCustID & vbCrLf
        End If
        If strContainerNo <> "" Then
            ' This clause relies on the container join, which is added whenever strContainerNo is
            ' not empty.
            strSQL &= " AND Cont.ContainerNumber = @ContainerNo" & vbCrLf
        End If
        strSQL &= " ORDER BY CH.ContractNumber DESC"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        ' Both parameters are always added; SQL Server accepts parameters that the text does not
        ' use, so no error arises when a placeholder is absent.
        cmmCommand.Parameters.AddWithValue("@StatusCode", If(strStatusCode, ""))
        cmmCommand.Parameters.AddWithValue("@ContainerNo", If(strContainerNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
            dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Lists open, uncancelled contracts with a non-zero Alert whose shipment date falls within
    ''' Alert days of now, showing the supplier's name, phone and fax, with 'None' for any that are
    ''' missing.
    ''' </summary>
    Public Shared Function GetTraderAlertList(ByVal dl As clsDatabaseLogon) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT CH.ContractNumber," & vbCrLf
        strSQL &= " CH.ShipmentDate," & vbCrLf
        strSQL &= " ISNULL(Cust.CompanyName,'None') As SupplierName," & vbCrLf
        strSQL &= " ISNULL(Cust.Phone,'None') As SupplierPhone," & vbCrLf
        strSQL &= " ISNULL(Cust.Fax,'None') As SupplierFax" & vbCrLf
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES Cust" & vbCrLf
        strSQL &= " ON Cust.CompanyID = CH.SupplierID" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_CONTAINERS Cont" & vbCrLf
        strSQL &= " ON Cont.ContractNumber = CH.ContractNumber" & vbCrLf
        strSQL &= " AND Cont.ETD IS NOT NULL" & vbCrLf
        strSQL &= " WHERE CH.Alert <> 0" & vbCrLf
        ' Alert acts as a number of days added to the current server time: with Alert 7 any
        ' shipment date up to seven days ahead qualifies, and every past date does too.
        strSQL &= " AND CH.ShipmentDate <= DATEADD(day,CH.Alert,GETDATE())" & vbCrLf
        strSQL &= " AND CH.WasCancelled = 0" & vbCrLf
        strSQL &= " AND CH.CLOSED IS NULL" & vbCrLf
        ' The left join matches only containers with an ETD, so this keeps each contract that has
        ' no such container, once.
        strSQL &= " AND Cont.ETD IS NULL" & vbCrLf
        strSQL &= " ORDER BY CH.ContractNumber DESC"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Lists containers that have a number, with their contract, shipping line, destination port
    ''' and origin country, filtered by a status code and optionally one container number.
    ''' </summary>
    Public Shared Function GetContainerList(ByVal dl As clsDatabaseLogon, _
                                            ByVal strStatusCode As String, _
                                            Optional ByVal strContainerNo As String = "") As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT CT.ContainerID," & vbCrLf
        strSQL &= " CH.ContractNumber," & vbCrLf
        strSQL &= " CT.VesselNames," & vbCrLf
        strSQL &= " CT.BOL," & vbCrLf
        strSQL &= " CT.FinalETA," & vbCrLf
        strSQL &= " CT.ETD," & vbCrLf
        strSQL &= " CT.DocsIN," & vbCrLf
        strSQL &= " CT.DocsOUT," & vbCrLf
        strSQL &= " CT.ContainerNumber," & vbCrLf
        strSQL &= " ISNULL(CO.CompanyName,'') AS ShippingLine," & vbCrLf
        strSQL &= " P.Port as Destination," & vbCrLf
        strSQL &= " CY.CountryName as Origin" & vbCrLf
        strSQL &= " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
        strSQL &= " INNER JOIN PCSDBA.STA_CONTAINERS CT" & vbCrLf
        strSQL &= " ON CH.ContractNumber = CT.ContractNumber" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES CO" & vbCrLf
        strSQL &= " ON CT.ShippingLine = CO.CompanyID" & vbCrLf
        ' Destination uses an inner join, so contracts whose Destination matches no port are left
        ' out; shipping line and origin use left joins and may come back empty or null.
        strSQL &= " INNER JOIN PCSDBA.STA_PORTS P" & vbCrLf
        strSQL &= " ON CH.Destination = P.PortID" & vbCrLf
        strSQL &= " LEFT JOIN PCSDBA.STA_COUNTRIES CY" & vbCrLf
        strSQL &= " ON CH.Origin = CY.CountryID" & vbCrLf
        strSQL &= " WHERE CT.ContainerNumber IS NOT NULL" & vbCrLf
        strSQL &= " AND CH.ContractNumber IS NOT NULL" & vbCrLf
        ' 'NDI' keeps open contracts whose container has no DocsIN, 'NDO' those with no DocsOut,
        ' 'CL' closed contracts, and any other code all open contracts.
        Select Case strStatusCode
            Case "NDI"
                ' Not despatched (other) - Inwards under parent contract
                strSQL &= " AND CH.Closed IS NULL" & vbCrLf
                strSQL &= " AND CT.DocsIN IS NULL" & vbCrLf
            Case "NDO"
                ' Not despatched (other) - Outwards under parent contract
                strSQL &= " AND CH.Closed IS NULL" & vbCrLf
                strSQL &= " AND CT.DocsOut IS NULL" & vbCrLf
            Case "CL"
                strSQL &= " AND CH.Closed IS NOT NULL" & vbCrLf
            Case Else
                strSQL &= " AND CH.Closed IS NULL" & vbCrLf
        End Select
        If strContainerNo <> "" Then
            strSQL &= " AND CT.ContainerNumber = @ContainerNo" & vbCrLf
        End If
        ' SQL Server sorts nulls lowest, so within a contract containers without an ETD come last
        ' under DESC.
        strSQL &= " ORDER BY CH.ContractNumber DESC," & vbCrLf
        strSQL &= " CT.ETD DESC"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        cmmCommand.Parameters.AddWithValue("@ContainerNo", If(strContainerNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Returns the id and number of each container recorded against a contract number; there is no
    ''' ORDER BY, so the order is not defined.
    ''' </summary>
    Public Shared Function GetContractContainers(ByVal dl As clsDatabaseLogon, _
                                                 ByVal strContractNo As String) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT CT.ContainerID," & vbCrLf
        strSQL &= " CT.ContainerNumber" & vbCrLf
        strSQL &= " FROM PCSDBA.STA_CONTAINERS CT" & vbCrLf
        strSQL &= " WHERE CT.ContractNumber = @ContractNo" & vbCrLf
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        cmmCommand.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Lists companies by name, optionally of one company type. blnShort returns a few columns with
    ''' nulls turned into ''; otherwise the full record comes back with flags shown as 'Y' or 'N'
    ''' and port, country and parent company resolved to names.
    ''' </summary>
    Public Shared Function GetSTACompanies(ByVal dl As clsDatabaseLogon, _
                                           ByVal intCompanyType As Integer, _
                                           ByVal blnShort As Boolean) As DataSet
        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        If blnShort Then
            strSQL = "SELECT CO.CompanyID," & vbCrLf
            strSQL &= " ISNULL(CT.COMPANYTYPE,'') AS COMPANYTYPE," & vbCrLf
            strSQL &= " ISNULL(CO.COMPANYNAME,'') AS COMPANYNAME," & vbCrLf
            strSQL &= " ISNULL(CY.COUNTRYNAME,'') AS COUNTRYNAME," & vbCrLf
            strSQL &= " ISNULL(CO.ADDRESS,'') AS ADDRESS" & vbCrLf
            strSQL &= " FROM PCSDBA.STA_COMPANIES CO" & vbCrLf
            strSQL &= " LEFT JOIN PCSDBA.STA_COUNTRIES CY" & vbCrLf
            strSQL &= " ON CO.COUNTRY = CY.CountryID" & vbCrLf
            ' In the short form the company type is a left join, so companies with no matching
            ' type stay in with COMPANYTYPE ''.
            strSQL &= " LEFT JOIN PCSDBA.STA_COMPANYTYPES CT" & vbCrLf
            strSQL &= " ON CO.COMPANYTYPE = CT.COMPANYTYPEID" & vbCrLf
        Else
            strSQL = "SELECT CO.CompanyID," & vbCrLf
            strSQL &= " CT.COMPANYTYPE," & vbCrLf
            strSQL &= " CO.COMPANYNAME," & vbCrLf
            strSQL &= " CO.ADDRESS," & vbCrLf
            strSQL &= " CO.CITY," & vbCrLf
            strSQL &= " CO.REGION," & vbCrLf
            strSQL &= " CO.POSTCODE," & vbCrLf
            strSQL &= " ISNULL(CY.COUNTRYNAME,'') AS COUNTRY," & vbCrLf
            strSQL &= " ISNULL(P.PORT, '') AS PORT," & vbCrLf
            strSQL &= " CO.PHONE," & vbCrLf
            strSQL &= " CO.FAX," & vbCrLf
            strSQL &= " CO.EMAIL," & vbCrLf
            strSQL &= " CO.CREDITINSURANCELIMIT," & vbCrLf
            strSQL &= " CO.CURRENCY," & vbCrLf
            strSQL &= " CO.PERCENTOFSALESINVOICE," & vbCrLf
            strSQL &= " CO.VATNUMBER," & vbCrLf
            strSQL &= " CO.AGENTID," & vbCrLf
            strSQL &= " CO.BULKLC," & vbCrLf
            strSQL &= " CO.COMMISSION," & vbCrLf
            strSQL &= " CO.COSTSNOTES," & vbCrLf
            strSQL &= " CO.INITS," & vbCrLf
            ' A flag of 1 shows 'Y' and any other value, null included, shows 'N'.
            strSQL &= " CASE CO.BANKCOLLECTION WHEN 1 THEN 'Y' ELSE 'N' END AS BANKCOLLECTION," & vbCrLf
            strSQL &= " CO.COMPANYNOTES," & vbCrLf
            strSQL &= " CASE CO.ACTIVE WHEN 1 THEN 'Y' ELSE 'N' END AS ACTIVE," & vbCrLf
            strSQL &= " CO.FDAREGNO," & vbCrLf
            strSQL &= " ISNULL(PC.COMPANYNAME,'') AS PARENTCOMPANY," & vbCrLf
            strSQL &= " CO.INSURANCENOTES," & vbCrLf
            strSQL &= " CASE CO.ALWAYSCREDITINSURE WHEN 1 THEN 'Y' ELSE 'N' END AS ALWAYSCREDITINSURE" & vbCrLf
            strSQL &= " FROM PCSDBA.STA_COMPANIES CO" & vbCrLf
            ' In the full form the type is an inner join, so a company whose COMPANYTYPE matches
            ' no row is left out.
            strSQL &= " INNER JOIN PCSDBA.STA_COMPANYTYPES CT" & vbCrLf
            strSQL &= " ON CO.COMPANYTYPE = CT.COMPANYTYPEID" & vbCrLf
            strSQL &= " LEFT JOIN PCSDBA.STA_PORTS P" & vbCrLf
            strSQL &= " ON CO.PORT = P.PORTID" & vbCrLf
            strSQL &= " LEFT JOIN PCSDBA.STA_COUNTRIES CY" & vbCrLf
            strSQL &= " ON CO.COUNTRY = CY.CountryID" & vbCrLf
            strSQL &= " LEFT JOIN PCSDBA.STA_COMPANIES PC" & vbCrLf
            strSQL &= " ON CO.PARENTCompanyID = PC.CompanyID" & vbCrLf
        End If
        ' A type of 0 or less lists all types; a positive one is written in as an integer literal.
        ' Both forms end with joins, so this WHERE is the first condition.
        If intCompanyType > 0 Then
            strSQL &= " WHERE CO.COMPANYTYPE = " & intCompanyType & vbCrLf
        End If
        strSQL &= " ORDER BY CO.COMPANYNAME"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Reads every column of the table named by strTable, ordered by column position rather than by
    ''' name.
    ''' </summary>
    Public Shared Function GetMasterData( _
        ByVal dl As clsDatabaseLogon, _
        ByVal strTable As String, _
        ByVal blnForSelect As Boolean, _
        Optional ByVal blnOrderByID As Boolean = False) As DataSet

        Dim dsLookup As DataSet = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT *" & vbCrLf
        ' The table name is placed into the text as given, so it must be a table or view name the
        ' connection can read, with its schema if needed.
        strSQL &= " FROM " & strTable & vbCrLf
        ' For selection lists only rows with a non-zero ACTIVE are kept, so the table must have an
        ' ACTIVE column, and rows sort by its second column unless blnOrderByID asks for the
        ' first. Without blnForSelect every row comes back sorted by the first column.
        If blnForSelect Then
            strSQL &= " WHERE ACTIVE <> 0" & vbCrLf
            If blnOrderByID Then
                strSQL &= " ORDER BY 1"
            Else
                strSQL &= " ORDER BY 2"
            End If
        Else
            strSQL &= " ORDER BY 1"
        End If
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            dsLookup = ds
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dsLookup
    End Function

    ''' <summary>
    ''' Returns currency codes and titles as a DataTable with columns CODE and DESCRIPTION, sorted
    ''' by code, or Nothing when there are none.
    ''' </summary>
    Public Shared Function GetProactisCurrencyDataTable(ByVal dl As clsDatabaseLogon) As DataTable
        Dim dtLookup As DataTable = Nothing
        Dim dbCN As SqlConnection
        dbCN = New SqlConnection
        dbCN.ConnectionString = dl.ConnectString
        dbCN.Open()
        Try
        Dim strSQL As String
        strSQL = "SELECT CURRENCY AS CODE," & vbCrLf
        strSQL &= " TITLE AS DESCRIPTION" & vbCrLf
        strSQL &= " FROM SQSDBA.M_CURRENCY" & vbCrLf
        strSQL &= " ORDER BY CURRENCY"
        Dim cmmCommand As New SqlCommand(strSQL, dbCN)
        Dim sdaAdapter As New SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        sdaAdapter.SelectCommand = cmmCommand
        sdaAdapter.Fill(ds, "Lookup")
        If ds.Tables(0).Rows.Count > 0 Then
            ' The returned table still belongs to the DataSet created above, so adding it to
            ' another DataSet throws an ArgumentException unless it is first copied or removed
            ' from this one.
            dtLookup = ds.Tables(0)
        End If
        sdaAdapter = Nothing
        ds = Nothing
        Finally
        dbCN.Close()
        End Try
        Return dtLookup
    End Function

End Class
