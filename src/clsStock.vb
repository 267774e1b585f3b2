' Posts a shipment document's delivered quantities to the stock tables. AuthoriseShipmentDetails
' loads the document, takes the accounting year and period from the transaction date and
' authorises the document. It then calls CreateStockTransactions and unauthorises the document
' again if that fails. CreateStockTransactions reads the document's subitems, converting each
' delivered quantity into stock units and, for receipts, the net price into a price per those
' units. It saves one clsSTAStockTransaction per subitem and calls UpdateSTAStockBalance after
' each save, deleting every saved transaction again when any step fails.
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports PEx.Common
Imports PEx.Net
Imports PEx.Net.ssStrings

Public Class clsStock


    ''' <summary>
    ''' Returns True only when the document exists, a period covers dtTransactionDate, authorisation
    ''' succeeds and the transactions are created. Each failure shows a warning box and returns
    ''' False. With no As clause, the function returns an Object that holds this Boolean.
    ''' </summary>
    Public Shared Function AuthoriseShipmentDetails(ByVal dl As clsDatabaseLogon, ByVal strTransactionType As String, ByVal strDocumentNo As String, ByVal strSublocation As String, ByVal dtTransactionDate As Date)

        AuthoriseShipmentDetails = False
        Dim strDocumentType As String
        ' Only "RE" counts as inbound; every other code, including an empty one, is outbound. Here
        ' this changes only the message wording, but the code itself is passed on and sets the
        ' sign of each quantity.
        If strTransactionType = "RE" Then
            strDocumentType = "inbound"
        Else
            strDocumentType = "outbound"
        End If

        Dim clsD As New clsDocument(Nothing, "")
        clsD.DatabaseLogon = dl
        clsD.Company = dl.CompanyCode
        clsD.DocumentNumber = strDocumentNo
        ' The document must be found before anything is changed; this check writes nothing.
        If Not clsD.LoadFromDatabase(False, "") Then
            MessageBox.Show("The " & strDocumentType & " shipment details cannot be found!", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            clsD = Nothing
            Exit Function
        End If

        Select Case clsD.DocStatus
            Case "A"

            Case Else
                'do nothing
        End Select

        'Determine yeacode and period
        Dim strYeacode As String = ""
        Dim strPeriod As String = ""
        ' An empty result means no accounting period covers the date. Otherwise the string is
        ' split at ':' into the year code and period stamped on every transaction.
        Dim strPeriodString As String = clsProactisLookups.GetYearAndPeriod(dl, dtTransactionDate)
        If strPeriodString <> "" Then
            strYeacode = ssLeftOfChar(strPeriodString, ":")
            strPeriod = ssRightOfChar(strPeriodString, ":")
        Else
            MessageBox.Show("Can't find an accounting period for the " & strDocumentType & " shipment's stock transactions!", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            clsD = Nothing
            Exit Function
        End If

        ' Authorisation is dated today, while the transactions carry dtTransactionDate, so the two
        ' dates can differ.
        If clsD.AuthoriseDocument(True, Today, False, True, False) Then
            Dim strError As String = ""
            ' Reverse and coldstore flags are both "N", and no batch or warehouse reference is
            ' given. When this fails, the transactions have already been deleted inside the call,
            ' and the authorisation is then undone.
            If Not CreateStockTransactions(dl, strError, strDocumentNo, strSublocation, dtTransactionDate, strYeacode, strPeriod, strTransactionType, "N", "N", "", "") Then
                clsD.UnAuthoriseDocument()
                MessageBox.Show("Could not create transactions for the " & strDocumentType & " shipment:" & vbNewLine & strError, dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                clsD = Nothing
                Exit Function
            End If
        Else
            MessageBox.Show("Could not authorise the " & strDocumentType & " shipment!", dl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            clsD = Nothing
            Exit Function
        End If

        AuthoriseShipmentDetails = True
        clsD = Nothing

    End Function


    ''' <summary>
    ''' Creates one stock transaction per delivered subitem of the document and then recalculates
    ''' the stock balance. Returns True once every row has saved, including when the document has no
    ''' rows. On failure, strError holds the message and the transactions saved so far are deleted.
    ''' </summary>
    Public Shared Function CreateStockTransactions(ByVal dl As clsDatabaseLogon, ByRef strError As String, ByVal strDocumentNo As String, ByVal strSublocation As String, ByVal dtTransactionDate As Date, ByVal strYeacode As String, ByVal strPeriod As String, ByVal strTransactionType As String, ByVal strRevereseTransaction As String, ByVal strColdstoreTransaction As String, Optional ByVal strBatchNo As String = "", Optional strWareHouseReference As String = "") As Boolean

        'If Melnoro Goods Receipt Note Is Modified, then please check it’s corresponding stock transaction creation action.
        'Create stock transactions from the Goods Receipt Note.

        CreateStockTransactions = False

        Dim strSql As String
        Dim objConn As New SqlConnection
        objConn.ConnectionString = dl.ConnectString
        ' Opened outside the Try, so a connection failure propagates to the caller instead of
        ' filling strError.
        objConn.Open()
        ' Every transaction saved in this call, kept so that a later failure can delete them all.
        Dim lstSaved As New List(Of clsSTAStockTransaction)

        Try


            strSql = "SELECT DSI.COMPANY," & vbNewLine
            strSql = strSql & " D.REFERENCE_1 AS CONTRACT_NO," & vbNewLine
            strSql = strSql & " D.DOCUMENT_NO," & vbNewLine
            strSql = strSql & " D.DOCUMENT_TYPE," & vbNewLine
            strSql = strSql & " DI.ITEM_ID," & vbNewLine
            strSql = strSql & " ISNULL(DSI.QUALIFIER,'') + '|' + ISNULL(DSI.DESCRIPTION,'') AS ITEM_COUNT," & vbNewLine
            ' Ordering is numeric, by item sequence and then by subitem sequence.
            strSql = strSql & " ROW_NUMBER() OVER (ORDER BY DI.REPLICA_ITEM_SEQ, DSI.SUBITEM_SEQ) AS SEQUENCE_NO," & vbNewLine
            strSql = strSql & " @StockLocation AS STOCK_LOCATION," & vbNewLine
            ' The sign is + for "RE" and - for every other type. It is multiplied by the delivered
            ' quantity and the outer unit's factor, which is taken as 1 for group -3. When the
            ' price unit's group is -1, the inner quantity, inner factor and base unit factor also
            ' apply. Each is 1 when the outer group is -1, and unit '0004' uses 1/2.20462.
            ' Otherwise only the inner quantity applies, defaulting to 1.
            strSql = strSql & " CASE @TransactionType WHEN 'RE' THEN 1 ELSE -1 END" & vbNewLine
            strSql = strSql & " * DSI.DELIVERED_QUANTITY" & vbNewLine
            strSql = strSql & " * CASE UO.GROUP_CODE WHEN -3 THEN 1 ELSE UO.CONV_FACTOR END" & vbNewLine
            ' Example: a receipt of 10 with outer factor 1 (group neither -3 nor -1), price group
            ' -1, inner quantity 12, inner factor 1 and base factor 0.5 gives 1 * 10 * 1 * 12 * 1
            ' * 0.5 = 60. The same delivery on any other type gives -60.
            strSql = strSql & " * CASE UP.GROUP_CODE WHEN -1 THEN (CASE UO.GROUP_CODE WHEN -1 THEN 1 ELSE ISNULL(DI.INNER_QTY,1) END" & vbNewLine
            strSql = strSql & " * CASE UO.GROUP_CODE WHEN -1 THEN 1 ELSE ISNULL(DI.INNER_CONV_FACTOR,1) END" & vbNewLine
            strSql = strSql & " * (CASE UO.GROUP_CODE WHEN -1 THEN 1 ELSE CASE DI.UOM_CODE WHEN '0004' THEN 1 / 2.20462 ELSE U.CONV_FACTOR END END)) ELSE ISNULL(DI.INNER_QTY,1) END AS QUANTITY," & vbNewLine
            ' Only receipts get a price: the net price divided by the price unit's factor, or by
            ' 1/2.20462 for '0004'. Net price 30 with factor 0.5 gives 60. Other types select
            ' NULL, which the loop never reads.
            If strTransactionType = "RE" Then
                strSql = strSql & " DSI.DOCUMENT_NET_PRICE" & vbNewLine
                strSql = strSql & " /(CASE DI.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / 2.20462 ELSE UP.CONV_FACTOR END) AS PRICE," & vbNewLine
            Else
                strSql = strSql & " NULL AS PRICE," & vbNewLine
            End If
            strSql = strSql & " @BatchNo AS BATCH_NO," & vbNewLine
            strSql = strSql & " @WarehouseReference AS WAREHOUSE_REFERENCE," & vbNewLine
            strSql = strSql & " @TransactionDate AS TRANSACTION_DATE," & vbNewLine
            strSql = strSql & " @TransactionType AS TRANSACTION_TYPE," & vbNewLine
            strSql = strSql & " @YearCode AS YEARCODE," & vbNewLine
            strSql = strSql & " @Period AS PERIOD," & vbNewLine
            strSql = strSql & " @ReverseTransaction AS REVERSE_TRANSACTION," & vbNewLine
            strSql = strSql & " @ColdstoreTransaction AS COLDSTORE_TRANSACTION" & vbNewLine
            ' Inner joins drop any item with no subitems or with a unit code missing from
            ' UNITS_OF_MEASURE, so such items get no transaction.
            strSql = strSql & " FROM DSDBA.DOCUMENTS D" & vbNewLine
            strSql = strSql & " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbNewLine
            strSql = strSql & " ON D.COMPANY = DI.COMPANY" & vbNewLine
            strSql = strSql & " AND D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbNewLine
            strSql = strSql & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSI" & vbNewLine
            strSql = strSql & " ON DSI.COMPANY = DI.COMPANY" & vbNewLine
            strSql = strSql & " AND DSI.DOCUMENT_NO = DI.DOCUMENT_NO" & vbNewLine
            strSql = strSql & " AND DSI.ITEM_ID = DI.ITEM_ID" & vbNewLine
            strSql = strSql & " AND DSI.REPLICA_ITEM_SEQ = DI.REPLICA_ITEM_SEQ" & vbNewLine
            strSql = strSql & " INNER JOIN DSDBA.UNITS_OF_MEASURE UO" & vbNewLine
            strSql = strSql & " ON UO.UOM_CODE = DI.OUTER_UOM" & vbNewLine
            strSql = strSql & " INNER JOIN DSDBA.UNITS_OF_MEASURE U" & vbNewLine
            strSql = strSql & " ON U.UOM_CODE = DI.UOM_CODE" & vbNewLine
            strSql = strSql & " INNER JOIN DSDBA.UNITS_OF_MEASURE UP" & vbNewLine
            strSql = strSql & " ON UP.UOM_CODE = DI.PRICE_PER_UOM_CODE" & vbNewLine
            strSql = strSql & " WHERE D.COMPANY = @Company" & vbNewLine
            strSql = strSql & " AND D.DOCUMENT_NO = @DocumentNo"

            Dim objCommand As New SqlCommand(strSql, objConn)
            ' If(x, "") replaces Nothing with an empty string, so every parameter carries a value.
            objCommand.Parameters.AddWithValue("@StockLocation", If(strSublocation, ""))
            objCommand.Parameters.AddWithValue("@TransactionType", If(strTransactionType, ""))
            objCommand.Parameters.AddWithValue("@BatchNo", If(strBatchNo, ""))
            objCommand.Parameters.AddWithValue("@WarehouseReference", If(strWareHouseReference, ""))
            ' The date goes out as text without a time of day and comes back in TRANSACTION_DATE,
            ' where DateAdd converts it back to a date.
            objCommand.Parameters.AddWithValue("@TransactionDate", Format(dtTransactionDate, "dd MMMM yyyy"))
            objCommand.Parameters.AddWithValue("@YearCode", If(strYeacode, ""))
            objCommand.Parameters.AddWithValue("@Period", If(strPeriod, ""))
            objCommand.Parameters.AddWithValue("@ReverseTransaction", If(strRevereseTransaction, ""))
            objCommand.Parameters.AddWithValue("@ColdstoreTransaction", If(strColdstoreTransaction, ""))
            objCommand.Parameters.AddWithValue("@Company", If(dl.CompanyCode, ""))
            objCommand.Parameters.AddWithValue("@DocumentNo", If(strDocumentNo, ""))
            Dim objDA As New SqlDataAdapter
            Dim objDS As New DataSet("dsUpdate")
            objDA.SelectCommand = objCommand
            objDA.Fill(objDS, "Update")

            Dim intCount As Short
            Dim objDR As DataRow
            Dim objsta As clsSTAStockTransaction

            ' intCount serves as both the row index and the number of seconds added to the
            ' transaction date.
            For intCount = 0 To objDS.Tables(0).Rows.Count - 1

                objDR = objDS.Tables(0).Rows(intCount)

                objsta = New clsSTAStockTransaction

                objsta.ConnectString = dl.ConnectString

                objsta.Company = dl.CompanyCode

                objsta.ContractNo = objDR("CONTRACT_NO")
                objsta.DocumentNo = objDR("DOCUMENT_NO")
                objsta.DocumentType = objDR("DOCUMENT_TYPE")
                objsta.ItemId = objDR("ITEM_ID")
                objsta.ItemCount = objDR("ITEM_COUNT")
                objsta.SequenceNo = objDR("SEQUENCE_NO")
                objsta.StockLocation = objDR("STOCK_LOCATION")

                objsta.Quantity = objDR("QUANTITY")

                If strTransactionType = "RE" Then
                    objsta.Price = objDR("PRICE")
                End If
                ' Empty batch and warehouse references are not assigned, so those properties keep
                ' whatever the new object holds.
                If objDR("BATCH_NO") <> "" Then
                    objsta.BatchNo = objDR("BATCH_NO")
                End If
                If objDR("WAREHOUSE_REFERENCE") <> "" Then
                    objsta.WarehouseReference = objDR("WAREHOUSE_REFERENCE")
                End If
                ' Each transaction gets a distinct time in row order: three rows on one day get
                ' 00:00:00, 00:00:01 and 00:00:02.
                objsta.TransactionDate = DateAdd(DateInterval.Second, intCount, objDR("TRANSACTION_DATE"))

                objsta.TransactionType = objDR("TRANSACTION_TYPE")

                objsta.Yearcode = objDR("YEARCODE")

                objsta.Period = objDR("PERIOD")
                objsta.ReverseTransaction = objDR("REVERSE_TRANSACTION")
                objsta.ColdstoreTransaction = objDR("COLDSTORE_TRANSACTION")

                ' Save returns 0 on failure. The loop stops at the first failing row and returns
                ' False, and rows saved before it are removed again below.
                If objsta.Save() = 0 Then
                    strError = objsta.ErrorMessage
                    objsta = Nothing
                    Exit Try
                Else
                    lstSaved.Add(objsta)
                End If

                ' The balance for the whole contract and document is recalculated after every row.
                ' A failed recalculation sets strError, stops the loop and returns False.
                If Not UpdateSTAStockBalance(strError, dl, objDR("CONTRACT_NO"), strDocumentNo, objDR("DOCUMENT_TYPE")) Then
                    strError = "Could not update stock balance: " & strError
                    Exit Try
                End If

            Next

            ' Reached only when the loop ran to its end without an Exit Try.
            CreateStockTransactions = True

            objDA = Nothing
            objDS = Nothing

        Catch objException As Exception
            ' A query or conversion error leaves the result False, so the clean-up below also runs
            ' for it.
            strError = objException.Message
        End Try
        objConn.Close()
        ' On failure the caller unauthorises the document, so no transaction of it may stay.
        If Not CreateStockTransactions And lstSaved.Count > 0 Then
            For Each objSaved As clsSTAStockTransaction In lstSaved
                objSaved.Delete()
            Next
            ' The balance is recalculated once after the deletions, using the first saved row's
            ' contract and document type. Any error from this call is discarded.
            UpdateSTAStockBalance("", dl, lstSaved(0).ContractNo, strDocumentNo, lstSaved(0).DocumentType)
        End If
        Return CreateStockTransactions

    End Function

    ''' <summary>
    ''' Runs PCSDBA.usp_STA_CalcStockBalance for one contract, document, company and document type.
    ''' Returns True only when the procedure completes without an exception. Otherwise the message
    ''' goes to strError and the result stays False.
    ''' </summary>
    Public Shared Function UpdateSTAStockBalance(ByRef strError As String, ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, ByVal strDocumentNo As String, ByVal strDocumentType As String) As Boolean

        UpdateSTAStockBalance = False
        Dim intCount As Short = 0
        Dim intNextId As Short = 0

        Dim objConn As New SqlConnection
        objConn.ConnectionString = dl.ConnectString
        ' As in CreateStockTransactions, a failure to open throws to the caller instead of
        ' returning False.
        objConn.Open()

        Try

            Dim objCommand As New SqlCommand
            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "PCSDBA.usp_STA_CalcStockBalance"
                .Connection = objConn
                .Parameters.AddWithValue("@as_contract_no", strContractNo)
                .Parameters.AddWithValue("@as_document_no", strDocumentNo)
                .Parameters.AddWithValue("@as_company", dl.CompanyCode)
                .Parameters.AddWithValue("@as_document_type", strDocumentType)

                .ExecuteNonQuery()
                UpdateSTAStockBalance = True

            End With

        Catch objException As Exception
            strError = objException.Message
        End Try

        objConn.Close()

    End Function

End Class
