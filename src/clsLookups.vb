Imports PEx.Common
Imports System.Data
Imports PEx.Net
Imports System.Math
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Windows.Forms
Imports System.Data.SqlClient

''' <summary>
''' Shared lookups against the trading database. Each call opens its own connection from
''' dl.ConnectString and closes it before returning. Most return 0, "", False or Nothing when the
''' expected single row is not found.
''' </summary>
Public Class clsLookups

    ''' <summary>
    ''' AddWithValue sends strings as NVarChar. A parameter whose value is Nothing counts as not
    ''' supplied and the command fails, so Nothing is sent as "" and compares against an empty
    ''' string instead.
    ''' </summary>
    Private Shared Sub AddStringParameter(ByVal objCommand As SqlCommand, ByVal strName As String, _
                                          ByVal strValue As String)
        ' Null strings are passed on as empty strings...
        objCommand.Parameters.AddWithValue(strName, If(strValue, ""))
    End Sub

#Region "Overall Lookups"
    ''' <summary>
    ''' True when the contract has no SO and no PO (blnCheckingForNone). Otherwise it is True when
    ''' it has at most one of each. Both counts are fetched before either is tested.
    ''' </summary>
    Public Shared Function TestContractOrderCount(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                            ByVal blnCheckingForNone As Boolean) As Boolean
        ' BUSINESS ROLE:
        ' To determine if there is just 'one of' or 'none'
        '(or one _or less_ if blnCheckingForNone = false) contract orders, note that when not
        ' checking for none, a figure of one and less is fine.
        Dim blnOk As Boolean = False

        ' Get the counts...
        Dim shCounts(1) As Short
        shCounts(0) = GetDocCountForRef1(dl, strContractNo, "SO")
        shCounts(1) = GetDocCountForRef1(dl, strContractNo, "PO")

        ' Analyse the results...
        If blnCheckingForNone Then
            If shCounts(0) = 0 And shCounts(1) = 0 Then
                blnOk = True
            End If
        Else
            If shCounts(0) <= 1 And shCounts(1) <= 1 Then
                blnOk = True
            End If
        End If
        Return blnOk
    End Function

    ''' <summary>
    ''' Same rule as TestContractOrderCount, applied to the DS and GR documents whose EXTRECID is
    ''' the container id.
    ''' </summary>
    Public Shared Function TestShipmentDocsCount(ByVal dl As clsDatabaseLogon, ByVal intContainerID As Integer, _
                                            ByVal blnCheckingForNone As Boolean) As Boolean
        ' BUSINESS ROLE:
        ' To determine if there is just 'one of' or 'none'
        '(or one _or less_ if blnCheckingForNone = false) Delivery Specification and 
        ' Goods Received Notice documents on a single shipment.
        ' Note that when not checking for none, a figure of one and less is fine.
        Dim blnOk As Boolean = False

        ' Get the counts...
        Dim shCounts(1) As Short
        shCounts(0) = GetDocCountForExtRecID(dl, intContainerID, "DS")
        shCounts(1) = GetDocCountForExtRecID(dl, intContainerID, "GR")

        ' Analyse the results...
        If blnCheckingForNone Then
            If shCounts(0) = 0 And shCounts(1) = 0 Then
                blnOk = True
            End If
        Else
            If shCounts(0) <= 1 And shCounts(1) <= 1 Then
                blnOk = True
            End If
        End If
        Return blnOk
    End Function

    ''' <summary>
    ''' Same rule for SI documents whose EXTRECID is the given invoice id.
    ''' </summary>
    Public Shared Function TestInvoiceDocsCount(ByVal dl As clsDatabaseLogon, ByVal intInvoiceID As Integer, _
                                            ByVal blnCheckingForNone As Boolean) As Boolean
        ' BUSINESS ROLE:
        ' To determine if there is just 'one of' or 'none'
        '(or one _or less_ if blnCheckingForNone = false) sales invoice for a container
        ' Note that when not checking for none, a figure of one and less is fine.
        Dim blnOk As Boolean = False

        ' Get the counts...
        Dim shCount As Short
        shCount = GetDocCountForExtRecID(dl, intInvoiceID, "SI")

        ' Analyse the results...
        If blnCheckingForNone Then
            If shCount = 0 Then
                blnOk = True
            End If
        Else
            If shCount <= 1 Then
                blnOk = True
            End If
        End If
        Return blnOk
    End Function

    ''' <summary>
    ''' Counts documents of a type whose REFERENCE_1 is the contract, leaving out status 'ZZ'.
    ''' CShort throws an OverflowException above 32767.
    ''' </summary>
    Public Shared Function GetDocCountForRef1(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                              ByVal strDocumentType As String) As Short
        ' BUSINESS ROLE:
        ' To a count of documents of a specific type based on its 'strucuture link' to a contract no
        Dim shDocCount As Short = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        Dim strSQL As String
        strSQL = "SELECT COUNT(DOCUMENT_NO)" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
        strSQL = strSQL & " WHERE COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND DOCUMENT_TYPE = @DocumentType" & vbCrLf
        strSQL = strSQL & " AND REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND STATUS <> 'ZZ'"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@DocumentType", strDocumentType)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        Dim drLookup As DataRow
        If dsLookup.Tables(0).Rows.Count > 0 Then
            drLookup = dsLookup.Tables(0).Rows(0)
            shDocCount = CShort(drLookup.Item(0))
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return shDocCount

    End Function

    ''' <summary>
    ''' Counts documents of a type whose EXTRECID is the given id, leaving out status 'ZZ'. The same
    ''' Short limit applies as in GetDocCountForRef1.
    ''' </summary>
    Public Shared Function GetDocCountForExtRecID(ByVal dl As clsDatabaseLogon, ByVal intContainerID As Integer, _
                                              ByVal strDocumentType As String) As Short
        ' BUSINESS ROLE:
        ' To a count of documents of a specific type based on its 'strucuture link' to a container
        Dim shDocCount As Short = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        Dim strSQL As String
        strSQL = "SELECT COUNT(DOCUMENT_NO)" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
        strSQL = strSQL & " WHERE COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND DOCUMENT_TYPE = @DocumentType" & vbCrLf
        strSQL = strSQL & " AND EXTRECID = " & intContainerID & vbCrLf
        strSQL = strSQL & " AND STATUS <> 'ZZ'"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@DocumentType", strDocumentType)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        Dim drLookup As DataRow
        If dsLookup.Tables(0).Rows.Count > 0 Then
            drLookup = dsLookup.Tables(0).Rows(0)
            shDocCount = CShort(drLookup.Item(0))
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return shDocCount

    End Function

    ''' <summary>
    ''' Same rule for the rows in STA_INVOICES for the container.
    ''' </summary>
    Public Shared Function TestInvoiceCount(ByVal dl As clsDatabaseLogon, ByVal intContainerID As Integer, _
                                            ByVal blnCheckingForNone As Boolean) As Boolean
        ' BUSINESS ROLE:
        ' To determine if there is just 'one of' or 'none'
        '(or one _or less_ if blnCheckingForNone = false) invoices for a container
        ' Note that when not checking for none, a figure of one and less is fine.
        Dim blnOk As Boolean = False

        ' Get the counts...
        Dim shCount As Short
        shCount = GetInvoiceCountForContainer(dl, intContainerID)

        ' Analyse the results...
        If blnCheckingForNone Then
            If shCount = 0 Then
                blnOk = True
            End If
        Else
            If shCount <= 1 Then
                blnOk = True
            End If
        End If
        Return blnOk
    End Function

    Public Shared Function GetInvoiceCountForContainer(ByVal dl As clsDatabaseLogon, ByVal intContainerID As Integer) _
                            As Short

        ' BUSINESS ROLE:
        ' To get the current count of all invoices for a container
        Dim shInvoiceCount As Short = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        Dim strSQL As String
        strSQL = "SELECT COUNT(InvoiceID)" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbCrLf
        strSQL = strSQL & " WHERE ContainerID = " & intContainerID
        Dim objcommand As New SqlCommand(strSQL, objConnection)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        Dim drLookup As DataRow
        If dsLookup.Tables(0).Rows.Count > 0 Then
            drLookup = dsLookup.Tables(0).Rows(0)
            shInvoiceCount = CShort(drLookup.Item(0))
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return shInvoiceCount

    End Function

#End Region

#Region "Customer Lookups"
    ''' <summary>
    ''' Sum of QUANTITY over a document's items. With no items the sum is NULL, the assignment
    ''' throws, and the Catch leaves 0.
    ''' </summary>
    Public Shared Function GetTotalQtyForDocument(ByVal dl As clsDatabaseLogon, ByVal strDocumentNo As String) As Double
        ' BUSINESS ROLE:
        ' Getting the total quantity for a specific document (delivery, good received etc)
        Dim dblTotQty As Double = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            ' Setup the command object
            Dim strSQL As String
            strSQL = "SELECT SUM(QUANTITY)" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocumentNo"
            Dim objcommand As New SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                dblTotQty = dsLookup.Tables(0).Rows(0).Item(0)
            End If
        Catch ex As Exception

        End Try
        ' close the connection
        objConnection.Close()
        Return dblTotQty
    End Function

    Public Shared Function GetDocumentNetValue(ByVal dl As clsDatabaseLogon, ByVal strDocumentNo As String) As Double
        ' BUSINESS ROLE:
        ' Getting the total net value for a specific document 
        Dim dblTotValue As Double = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        ' Setup the command object
        Dim strSQL As String
        ' The inner ISNULL turns null values into 0 and the outer one covers a document with no
        ' items, so CDbl never sees DBNull.
        strSQL = "SELECT ISNULL((SELECT SUM(ISNULL(DOCUMENT_NET_VALUE,0))" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
        strSQL = strSQL & " WHERE DOCUMENT_NO = @DocumentNo),0)"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
            dblTotValue = CDbl(drLookup.Item(0))
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dblTotValue
    End Function

    ''' <summary>
    ''' Total mass of an order, summed over its items and subitems. An error part way through
    ''' returns the total reached so far.
    ''' </summary>
    Public Shared Function GetContractMass(ByVal dl As clsDatabaseLogon, ByVal strOrderNo As String) As Double
        ' BUSINESS ROLE:
        ' Getting the total mass for a specific order document
        Dim dblTotMass As Double = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DSI.PARENT_DOCUMENT_NO AS DESPATCH," & vbCrLf
            strSQL = strSQL & " DSISI.DOCUMENT_NET_PRICE AS ORDER_SUB_ITEM_PRICE," & vbCrLf
            strSQL = strSQL & " DSISI.QUANTITY AS ORDER_SUB_ITEM_QUANTITY," & vbCrLf
            strSQL = strSQL & " DISI.OUTER_QTY," & vbCrLf
            strSQL = strSQL & " DISI.OUTER_UOM," & vbCrLf
            strSQL = strSQL & " DISI.UOM_CODE," & vbCrLf
            strSQL = strSQL & " DISI.PRICE_PER_UOM_CODE," & vbCrLf
            strSQL = strSQL & " DISI.INNER_QTY," & vbCrLf
            strSQL = strSQL & " DISI.INNER_CONV_FACTOR," & vbCrLf
            strSQL = strSQL & " CASE DISI.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / " & _
                            clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOMPP.CONV_FACTOR END AS SPP_CONV," & vbCrLf
            strSQL = strSQL & " CASE DISI.UOM_CODE WHEN '0004' THEN 1 / " & _
                            clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOM.CONV_FACTOR END AS UOM_CONV" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSI" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISI" & vbCrLf
            strSQL = strSQL & " ON DISI.DOCUMENT_NO = DSI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISI" & vbCrLf
            strSQL = strSQL & " ON DSISI.DOCUMENT_NO = DISI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISI.ITEM_ID = DISI.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISI.REPLICA_ITEM_SEQ = DISI.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPP" & vbCrLf
            strSQL = strSQL & " ON UOMPP.UOM_CODE = DISI.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOM" & vbCrLf
            strSQL = strSQL & " ON UOM.UOM_CODE = DISI.UOM_CODE" & vbCrLf
            strSQL = strSQL & " WHERE DSI.DOCUMENT_NO = @OrderNo" & vbCrLf
            Dim objcommand As New SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@OrderNo", strOrderNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' Per row: subitem quantity × INNER_QTY × INNER_CONV_FACTOR × UOM_CONV, e.g. 10 ×
                ' 20 × 0.5 × 1 = 100.
                dblQty = drLookup.Item("ORDER_SUB_ITEM_QUANTITY") * drLookup.Item("INNER_QTY") * _
                        drLookup.Item("INNER_CONV_FACTOR") * drLookup.Item("UOM_CONV")
                dblTotMass = dblTotMass + dblQty
            Next
            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        ' Close the connection before finishing...
        objConnection.Close()
        Return dblTotMass
    End Function

    ''' <summary>
    ''' Supplier paid date for an invoice on the given contract and container. It returns Nothing,
    ''' which is Date.MinValue, when there is no invoice or the date is null.
    ''' </summary>
    Public Shared Function GetSupplierPaidDateForContainer(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, ByVal intContainerID As Integer) As Date
        ' BUSINESS ROLE:
        ' To return the latest supplier paid date for a container.
        Dim datSupPaid As Date = Nothing
        Dim objConnection As New SqlConnection
        Dim strSQL As String = "SELECT TOP 1 I.DATESUPPLIERPAID" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES I" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
        strSQL = strSQL & " WHERE I.CONTRACTNUMBER = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND I.CONTAINERID = " & intContainerID & vbCrLf
        ' Ascending order with TOP 1 takes the invoice whose document has the earliest
        ' DOCUMENT_DATE.
        strSQL = strSQL & " ORDER BY D.DOCUMENT_DATE "
        Dim objCommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objCommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        objCommand.CommandTimeout = 120 ' Two minutes...
        ' Setup the data adapter and dataset
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
            If drLookup.IsNull("DATESUPPLIERPAID") = False Then
                datSupPaid = drLookup.Item("DATESUPPLIERPAID")
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return datSupPaid
    End Function

    ''' <summary>
    ''' True when the contract has an invoice with a lower INVOICEID whose document is not 'ZZ'.
    ''' </summary>
    Public Shared Function ContractHasPriorInvoices(ByVal dl As clsDatabaseLogon, ByVal strContract As String, _
                                                    ByVal lngInvoiceId As Long) As Boolean
        ' BUSINESS ROLE:
        ' To simply test if there are any other invoices (before this one) on a contract
        Dim blnYesHasPriorInvoices As Boolean = False
        Dim objConnection As New SqlConnection

        Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES I" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
        strSQL = strSQL & " WHERE I.CONTRACTNUMBER = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND I.INVOICEID < " & lngInvoiceId & vbCrLf
        strSQL = strSQL & " AND D.INVOICE_STATUS <> 'ZZ'"
        Dim shCounter As Short
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContract)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        objcommand.CommandTimeout = 120 ' Two minutes...
        ' Setup the data adapter and dataset
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
            ' The count goes into a Short, so more than 32767 throws.
            shCounter = drLookup.Item(0)
            If shCounter > 0 Then
                blnYesHasPriorInvoices = True
            End If
        End If
        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return blnYesHasPriorInvoices

    End Function

    ''' <summary>
    ''' Contract item ids in ascending order. {-1} means no items or an error, and callers have to
    ''' test element 0 for that.
    ''' </summary>
    Public Shared Function GetContractItemArray(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) _
                                  As Integer()
        ' BUSINESS ROLE:
        ' To return a list of contractitemids for a given contract - essentially it returns
        ' the items.
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Dim intRetVal() As Integer

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT ContractItemID" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
            strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNo"
            strSQL = strSQL & " ORDER BY ContractItemID"
            Dim objcommand As New SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strContractNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As DataRow
            Dim shCounter As Short

            ReDim Preserve intRetVal(0)
            intRetVal(0) = 0
            If dsLookup.Tables(0).Rows.Count > 0 Then

                For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                    drLookup = dsLookup.Tables(0).Rows(shCounter)
                    ' The array grows by one on each row, keeping the earlier ids.
                    ReDim Preserve intRetVal(shCounter)
                    intRetVal(shCounter) = drLookup.Item(0)
                Next
            Else ' No rows... 
                ReDim Preserve intRetVal(0)
                intRetVal(0) = -1
            End If
            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception
            ReDim Preserve intRetVal(0)
            intRetVal(0) = -1
        End Try
        ' Close the connection before finishing...
        objConnection.Close()
        Return intRetVal

    End Function

    Public Shared Function GetFirstContractItemID(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) _
                            As Integer

        ' BUSINESS ROLE:
        ' To get the first contract item number for a contract
        ' Note that we assume that the system only needs the first...
        Dim intFirstItemID As Integer = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        Dim strSQL As String = "SELECT TOP 1 ContractItemID" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
        strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNo" & vbCrLf
        strSQL = strSQL & " ORDER BY ContractItemID"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)
        ' Lowest item id. With no item, ExecuteScalar gives Nothing, which becomes 0.
        intFirstItemID = objcommand.ExecuteScalar
        Finally
        ' Close the connection before finishing...
        objConnection.Close()
        End Try
        Return intFirstItemID

    End Function

    ''' <summary>
    ''' Finds one document number of the given type for a contract. The DOCUMENTS table is tried
    ''' first, then a number is built from the contract header. It returns "" when neither gives an
    ''' answer.
    ''' </summary>
    Public Shared Function GetDocumentNumberForContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                                        ByVal strDocumentType As String) As String

        ' BUSINESS ROLE:
        ' To get a single document number of given type for a contract.
        ' It uses valid 'relationship' stuff from different places...
        Dim strDocNo As String = ""
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Attempt one - using DSI link to the document...
        Dim strSQL As String = "SELECT DOCUMENT_NO" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
        strSQL = strSQL & " WHERE COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND DOCUMENT_TYPE = @DocumentType" & vbCrLf
        ' Invoices are filtered on INVOICE_STATUS and every other type on STATUS.
        If strDocumentType = "SI" Then
            strSQL = strSQL & " AND INVOICE_STATUS <> 'ZZ'"
        Else
            strSQL = strSQL & " AND STATUS <> 'ZZ'"
        End If
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)
        AddStringParameter(objcommand, "@DocumentType", strDocumentType)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        Dim drLookup As DataRow
        ' Only exactly one match is used. Zero or several matches fall through to the header.
        If dsLookup.Tables(0).Rows.Count = 1 Then
            drLookup = dsLookup.Tables(0).Rows(0)
            strDocNo = drLookup.Item(0)

        Else ' If did not work then attempt it from the header

            ' The fallback builds the number from the header alone and does not check that such a
            ' document exists.
            strSQL = "SELECT DOCUMENTNO" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
            strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNo"
            objcommand = New SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strContractNo)

            ' Setup the data adapter and dataset
            daLookup = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                If drLookup.IsNull(0) = False Then
                    ' DOCUMENTNO 123 gives SFSO123 or SFPO123. Any other type gives "" here.
                    Select Case strDocumentType
                        Case "SO"
                            strDocNo = "SFSO" & drLookup(0).ToString
                        Case "PO"
                            strDocNo = "SFPO" & drLookup(0).ToString
                        Case Else
                            strDocNo = ""
                    End Select

                End If
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return strDocNo
    End Function

    Public Shared Function GetInvoiceDateForContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As _
                 DateTime
        ' BUSINESS ROLE:
        ' To simply get the invoice date for a contract (used in audit report only at this point...)
        Dim datInvoice As String = DateTime.MinValue
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT DOCUMENT_DATE" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
        strSQL = strSQL & " WHERE COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND DOCUMENT_TYPE = 'SI'" & vbCrLf
        strSQL = strSQL & " AND INVOICE_STATUS <> 'ZZ'"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        ' Note that we need to see if we got more than one row back...
        ' This should mean that something is wrong when we attempt to get a single
        ' customer order reference or a customer invoice number!!!
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
            If drLookup.IsNull(0) = False Then
                datInvoice = drLookup(0)
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return datInvoice

    End Function

    Public Shared Function ContractHasSpuriousContainers(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As Boolean
        ' BUSINESS ROLE:
        ' To tell us whether or not there are active containers on a contract that are not currently part of the present contract...
        Dim blnSpurious As Boolean = False

        ' Setup the connection to the database.
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object: live DS/GR documents of the contract naming another contract's container
        Dim strSQL As String = "SELECT COUNT(D.DOCUMENT_NO)" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " INNER JOIN PCSDBA.STA_CONTAINERS C ON C.ContainerID = D.EXTRECID" & vbCrLf
        strSQL = strSQL & " WHERE D.REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND D.DOCUMENT_TYPE IN ('DS','GR')" & vbCrLf
        strSQL = strSQL & " AND D.STATUS <> 'ZZ'" & vbCrLf
        strSQL = strSQL & " AND C.ContractNumber <> @ContractNo"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 1 Then
            blnSpurious = (dsLookup.Tables(0).Rows(0).Item(0) > 0)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return blnSpurious

    End Function

    Public Shared Function GetContractStatus(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As String
        ' BUSINESS ROLE:
        ' To return the status of a contract (as a string)
        ' Note that the string returned from this function may be '' so no state.
        Dim strStatus As String = ""
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        ' A null PROGRESS comes back as "". No header, or more than one, also gives "".
        Dim strSQL As String = "SELECT ISNULL(PROGRESS,'')" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
        strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNo"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        ' Note that we need to see if we got more than one row back...
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
            strStatus = drLookup(0)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return strStatus
    End Function

    Public Shared Function GetInvoicedQuantityOnContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                                         ByVal blnOuter As Boolean, ByVal blnAdvance As Boolean) _
                                                         As Double
        ' BUSINESS ROLE:
        ' To return the invoiced quantity of a given contract.
        ' Note that we can get two values - based on 'UOM' stuff.
        Dim dblQuantity As Double = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT D.DOCUMENT_TYPE," & vbCrLf
        If blnOuter Then
            strSQL = strSQL & " SUM(ISNULL(DI.OUTER_QTY,0))" & vbCrLf
        Else
            strSQL = strSQL & " SUM(DI.QUANTITY)" & vbCrLf
        End If
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
        strSQL = strSQL & " ON D.COMPANY = DI.COMPANY" & vbCrLf
        strSQL = strSQL & " AND D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
        strSQL = strSQL & " WHERE D.COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND D.REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND D.DOCUMENT_TYPE = 'SI'" & vbCrLf
        If blnAdvance Then
            strSQL = strSQL & " AND D.INVOICE_STATUS = 'AV'" & vbCrLf
        Else
            strSQL = strSQL & " AND D.INVOICE_STATUS = 'iV'" & vbCrLf
        End If
        ' DOCUMENT_TYPE is fixed to 'SI', so there is at most one group row. No invoice lines
        ' leaves 0.
        strSQL = strSQL & " GROUP BY D.DOCUMENT_TYPE"
        Dim strType As String
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        ' We should probably check here it there are more than a single row!...
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
            strType = drLookup(0)
            dblQuantity = drLookup(1)

        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dblQuantity
    End Function

#End Region

#Region "Status/Product Lookups"
    ''' <summary>
    ''' Numeric id for a contract status code, or 0 when the code is not found.
    ''' </summary>
    Public Shared Function GetContractStatusCode(ByVal dl As clsDatabaseLogon, ByVal strCode As String) As Integer
        ' BUSINESS ROLE:
        ' To the integer value assocaited witha valid progress state
        Dim intRetVal As Integer = 0
        Dim oStaCS As New clsSTAContractStatus
        oStaCS.ConnectString = dl.ConnectString
        oStaCS.ContractStatusCode = strCode
        If oStaCS.RetrieveFromCode = True Then
            intRetVal = oStaCS.ContractStatusID
        End If
        oStaCS = Nothing
        Return intRetVal
    End Function
#End Region

#Region "Container Lookups"
    Public Shared Function GetContainerCountForContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) _
        As Integer
        ' BUSINESS ROLE:
        ' To get the number of containers for a contract
        Dim intCount As Integer = 0

        ' Setup the connection to the database.
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        Dim strSQL As String = "SELECT COUNT(ContainerID)" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
        strSQL = strSQL & " WHERE ContractNumber = @ContractNo"
        Dim objcommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 1 Then
            intCount = dsLookup.Tables(0).Rows(0).Item(0)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return intCount


    End Function

    ''' <summary>
    ''' Zero-based position of a contract item among the items of the same product on the contract.
    ''' </summary>
    Public Shared Function GetSequenceFromContractItem(ByVal dl As clsDatabaseLogon, ByVal strContractNumber As String, _
                                ByVal intProductID As Integer, ByVal intContractItemID As Integer) As Integer
        ' BUSINESS ROLE:
        ' To decode which number a sequence is by counting the 'product' over the sequence..
        Dim intSequence As Integer = 0

        Dim strSQL As String
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        strSQL = "SELECT COUNT(*)" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
        strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND ProductID = " & intProductID & vbCrLf
        strSQL = strSQL & " AND CONTRACTITEMID <= " & intContractItemID
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNumber)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            ' Items 10, 12 and 15 for the product with intContractItemID 12 count 2, giving 1. An
            ' id lower than all of them counts 0 and gives -1.
            intSequence = drLookup(0) - 1
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try

        Return intSequence
    End Function

#End Region

#Region "Estimate/replicaitem level stufff"

    Public Shared Function IsReplicaSeqAvailable(ByVal dl As clsDatabaseLogon, ByVal strDocumentNo As String, _
                                                 ByVal strItemID As String, ByVal intRIS As Integer) _
                                                 As Boolean
        ' BUSINESS ROLE:
        ' To check that a certain replicaitem sequence is available on a document and item
        ' Returns true if available, false if used.
        Dim blnStatus As Boolean = False

        Dim strSQL As String
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        strSQL = "SELECT COUNT(*)" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
        strSQL = strSQL & " WHERE DOCUMENT_NO = @DocumentNo" & vbCrLf
        strSQL = strSQL & " AND ITEM_ID = @ItemID" & vbCrLf
        strSQL = strSQL & " AND REPLICA_ITEM_SEQ = " & intRIS
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)
        AddStringParameter(objcommand, "@ItemID", strItemID)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            ' True only when no document item uses that replica sequence.
            blnStatus = drLookup(0) = 0
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try

        Return blnStatus

    End Function

#End Region

#Region "Controller Lookups"

    ''' <summary>
    ''' Containers whose docs are not out yet and whose final ETA is within ShippingAlertDays, on
    ''' contracts not closed. It returns Nothing, not an empty set, when there are none or on error.
    ''' </summary>
    Public Shared Function GetLateShipments(ByVal dl As clsDatabaseLogon) As DataSet
        ' BUSINESS ROLE:
        ' To get a list of the late shipments...
        Dim dsRetVal As DataSet = Nothing

        ' Setup the connection to the database.
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT CT.CONTAINERID," & vbCrLf
            strSQL = strSQL & " CT.CONTRACTNUMBER," & vbCrLf
            strSQL = strSQL & " CT.CONTAINERNUMBER," & vbCrLf
            strSQL = strSQL & " CT.FINALETA," & vbCrLf
            strSQL = strSQL & " CO.COMPANYNAME" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_CONTAINERS CT" & vbCrLf
            strSQL = strSQL & " LEFT JOIN PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
            strSQL = strSQL & " ON CT.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
            strSQL = strSQL & " LEFT JOIN PCSDBA.STA_COMPANIES CO" & vbCrLf
            strSQL = strSQL & " ON CO.CompanyID = CH.CUSTOMERID" & vbCrLf
            ' Because of the LEFT JOIN, a container with no contract header also has a null CLOSED
            ' and is listed.
            strSQL = strSQL & " WHERE CH.CLOSED IS NULL" & vbCrLf
            strSQL = strSQL & " AND CT.DOCSOUT IS NULL" & vbCrLf
            ' With ShippingAlertDays 7, a container due on the 20th is listed from the 13th
            ' onward, and after that date as well.
            strSQL = strSQL & " AND CT.FINALETA - " & clsGlobals.gcSTASS.ShippingAlertDays & " <= GETDATE()"
            Dim objcommand As New SqlCommand(strSQL, objConnection)

            ' Setup the data adapter and dataset
            Dim daLookup As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")

            If dsLookup.Tables(0).Rows.Count > 0 Then
                dsRetVal = dsLookup
            End If

            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return dsRetVal

    End Function

    ''' <summary>
    ''' Links a container to its DS/GR document pair. Outside cold store, it also deletes surplus
    ''' pairs so that only one remains. It returns True when a single pair is settled on, or, for
    ''' cold store without an invoice id, when the user picks an invoice. blnDupesCancelled tells
    ''' the caller that documents were deleted on this call.
    ''' </summary>
    Public Shared Function CheckShipmentDocs(ByRef blnDupesCancelled As Boolean, ByVal dl As clsDatabaseLogon, _
                                     ByVal strContainerNumber As String, ByVal intInvoiceID As Integer, _
                                             ByRef strDocumentNos As String, _
                                             ByVal strErrorLogFile As String, ByVal blnColdStore As Boolean, _
                                             Optional ByVal intContainerID As Integer = 0) _
                                             As Boolean
        ' BUSINESS ROLE:
        ' Routine to find and create link between a containernumber and an invoice number
        ' Note that we also keep a record of the documents for future references in the strdocumentnos
        ' Format is ds|gr
        ' We also deal with the duplicate items that may have been created because the users have
        ' not re-selected the product - for the despatch spec and good received note documents.
        Dim blnDocsExist As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection

        Dim strSQL As String
        Dim objcommand As System.Data.SqlClient.SqlCommand
        Dim daLookup As System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As System.Data.DataSet
        Dim drLookup As System.Data.DataRow
        Dim shCount As Short
        Dim objSeafoodDoc As clsDocument
        Dim strDocNo As String
        Dim blnSkipDupes As Boolean = False

        ' Starting with a lone bar means a caller that splits on "|" always gets two parts. Both
        ' are empty unless exactly one pair is found further down.
        strDocumentNos = "|"
        blnDupesCancelled = False
        ' With neither an invoice id nor a container id, the search runs on container number
        ' alone. That can match several container ids, so deletion is switched off for this case.
        ' Pairs from different containers are then never removed as duplicates of each other.
        If intInvoiceID = 0 And intContainerID = 0 Then
            blnSkipDupes = True
        End If

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Firstly - the DS and GR documents for the specific container number/id...
        strSQL = "SELECT D1.DOCUMENT_NO AS 'DS'," & vbCrLf
        strSQL = strSQL & " D2.DOCUMENT_NO AS 'GR'," & vbCrLf
        ' SI is the invoice number whose INVOICEID equals the DS number without its prefix
        ' (SFDS1234 looks up INVOICEID 1234). It is '' when no such invoice exists, and the
        ' cold-store picker below relies on that '' to skip the pair.
        strSQL = strSQL & " (SELECT ISNULL((SELECT INVOICENUMBER" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbCrLf
        strSQL = strSQL & " WHERE INVOICEID = RIGHT(D1.DOCUMENT_NO,LEN(D1.DOCUMENT_NO)-4)),''))" & _
                        " AS 'SI'" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS D1" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS D2" & vbCrLf
        strSQL = strSQL & " ON D1.COMPANY = D2.COMPANY" & vbCrLf
        strSQL = strSQL & " AND D1.EXTRECID = D2.EXTRECID" & vbCrLf
        strSQL = strSQL & " AND SUBSTRING(D1.DOCUMENT_NO,5,LEN(D1.DOCUMENT_NO)-4) = " & _
                                        "SUBSTRING(D2.DOCUMENT_NO,5,LEN(D2.DOCUMENT_NO)-4)" & vbCrLf
        strSQL = strSQL & " WHERE D1.COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND D1.DOCUMENT_TYPE = 'DS'" & vbCrLf
        strSQL = strSQL & " AND D2.DOCUMENT_TYPE = 'GR'" & vbCrLf
        strSQL = strSQL & " AND D1.STATUS <> 'ZZ'" & vbCrLf
        strSQL = strSQL & " AND D2.STATUS <> 'ZZ'" & vbCrLf
        ' A container id, when given, takes precedence over the container number. @ContainerNumber
        ' is still added to the command either way and is simply unused in that case.
        If intContainerID > 0 Then
            strSQL = strSQL & " AND D1.EXTRECID = " & intContainerID & vbCrLf

        Else
            strSQL = strSQL & " AND D1.EXTRECID IN (SELECT CONTAINERID FROM " & _
                    "PCSDBA.STA_CONTAINERS WHERE CONTAINERNUMBER = @ContainerNumber)"
        End If
        ' With an invoice id, the pair is pinned to SFDS<id> and SFGR<id>. For example, invoice
        ' 1234 only lets SFDS1234 and SFGR1234 through.
        If intInvoiceID > 0 Then
            strSQL = strSQL & " AND D1.DOCUMENT_NO = 'SFDS" & intInvoiceID.ToString & "'" & vbCrLf
            strSQL = strSQL & " AND D2.DOCUMENT_NO = 'SFGR" & intInvoiceID.ToString & "'" & vbCrLf
        End If
        objcommand = New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@ContainerNumber", strContainerNumber)

        ' Setup the data adapter and dataset
        daLookup = New System.Data.SqlClient.SqlDataAdapter
        dsLookup = New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        ' Firstly deal with cold store invoices that need to know about shipping documents...
        If blnColdStore Then
            ' With an invoice id, cold store only accepts a single matching pair. No duplicates
            ' are deleted on this path, and zero or several rows simply return False.
            If intInvoiceID > 0 Then
                If dsLookup.Tables(0).Rows.Count = 1 Then
                    drLookup = dsLookup.Tables(0).Rows(0)
                    ' Set invoice to that found...
                    intInvoiceID = Convert.ToInt32(Microsoft.VisualBasic.Right(drLookup(0), _
                                                            Len(drLookup(0)) - 4))
                    ' However we do not need to update the database as the table
                    ' already links on this value.
                    strDocumentNos = drLookup("DS") & "|" & drLookup("GR")
                    blnDocsExist = True
                End If
            Else ' Create outputs for display in the form that allows the user to 'choose' the invoice number..
                ' Need a field for the title of the radio button and one for the key value
                Dim strData(1) As String
                Dim dtbChooseInv As New DataTable
                dtbChooseInv.Columns.Add("CODE")
                ' Build table used on the radio buttons...
                dtbChooseInv.Columns.Add("DESCRIPTION")
                For shCount = 0 To dsLookup.Tables(0).Rows.Count - 1
                    drLookup = dsLookup.Tables(0).Rows(shCount)
                    ' Insert id stuff as long as it is not empty...
                    If drLookup("SI") <> "" Then
                        ' CODE is the DS number without 'SFDS'. That is the same value the SI
                        ' column was looked up by as INVOICEID.
                        strData(0) = Replace(drLookup("DS"), "SFDS", "")
                        ' Description is the invoice number - at this point...
                        strData(1) = drLookup("SI")
                        dtbChooseInv.Rows.Add(strData)
                    End If
                Next
                ' Let the user link the container to one of its invoices...
                intInvoiceID = clsShowSeafoodForms.ShowChooseValueForm(dl, "Choose Invoice", _
                            "Select one of the invoices related to this container", _
                            "Melnoro", dtbChooseInv)

                ' Only a positive result counts as linked; the chosen pair goes back in strDocumentNos.
                If intInvoiceID > 0 Then
                    For Each drLookup In dsLookup.Tables(0).Select("DS = 'SFDS" & intInvoiceID & "'")
                        strDocumentNos = drLookup("DS") & "|" & drLookup("GR")
                    Next
                    blnDocsExist = True
                End If
            End If

        Else ' Non cold store stuff - check for existence of a link..
            ' Exactly one pair means there is nothing to clean up, so the pair is reported
            ' straight away.
            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                ' Set invoice to that found...
                intInvoiceID = Convert.ToInt32(Microsoft.VisualBasic.Right(drLookup(0), _
                                                        Len(drLookup(0)) - 4))
                ' However we do not need to update the database as the table
                ' already links on this value.
                strDocumentNos = drLookup("DS") & "|" & drLookup("GR")
                blnDocsExist = True

            Else
                ' Code to take first as minimum and 'kill' the others off...
                ' - this is to remove duplicates in this system.
                If blnSkipDupes = False Then
                    ' Row 0 is the pair that survives, and every later row has its DS and then its
                    ' GR deleted. The query has no ORDER BY, so which pair is row 0 follows the
                    ' order the server returns. With zero rows the loop does not run, and the
                    ' re-query below finds nothing.
                    For shCount = 1 To dsLookup.Tables(0).Rows.Count - 1
                        ' Remove duplicate seafood despatch documents...
                        strDocNo = dsLookup.Tables(0).Rows(shCount).Item(0)
                        objSeafoodDoc = New clsDocument(Nothing, "")
                        ' Note that we use user level security as well as some other less important stuff here...
                        objSeafoodDoc.DatabaseLogon = dl
                        objSeafoodDoc.DocumentNumber = strDocNo
                        ' Delete the document and the linked multicurrency stuff etc...
                        objSeafoodDoc.DeleteSeafoodDocument(False, False)
                        blnDupesCancelled = True
                        ' Each deletion is appended to strErrorLogFile as "dd/MM/yyyy Document
                        ' <number> deleted as duplicate DS!". The GR line below uses the same
                        ' format with GR in place of DS.
                        ssLogFiles.AddToFile(strErrorLogFile, Format(Date.Today, "dd/MM/yyyy") & _
                                                    " Document " & strDocNo & " deleted as duplicate DS!")
                        ' Remove duplicate seafood goods received documents...
                        strDocNo = dsLookup.Tables(0).Rows(shCount).Item(1)
                        objSeafoodDoc = New clsDocument(Nothing, "")
                        ' Note that we use user level security as well as some other less important stuff here...
                        objSeafoodDoc.DatabaseLogon = dl
                        objSeafoodDoc.DocumentNumber = strDocNo
                        ' Delete the document and the linked multicurrency stuff etc...
                        objSeafoodDoc.DeleteSeafoodDocument(False, False)
                        blnDupesCancelled = True
                        ssLogFiles.AddToFile(strErrorLogFile, Format(Date.Today, "dd/MM/yyyy") & _
                                                    " Document " & strDocNo & " deleted as duplicate GR!")
                        objSeafoodDoc = Nothing
                    Next

                End If


                ' re-do the query...
                objcommand = New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
                AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
                AddStringParameter(objcommand, "@ContainerNumber", strContainerNumber)

                ' Setup the data adapter and dataset
                daLookup = New System.Data.SqlClient.SqlDataAdapter
                dsLookup = New System.Data.DataSet("dsLookup")
                daLookup.SelectCommand = objcommand

                ' Get the data...
                daLookup.Fill(dsLookup, "Lookup")
                If dsLookup.Tables(0).Rows.Count = 1 Then
                    drLookup = dsLookup.Tables(0).Rows(0)
                    ' Set invoice to that found...
                    intInvoiceID = Convert.ToInt32(Microsoft.VisualBasic.Right(drLookup(0), _
                                                            Len(drLookup(0)) - 4))
                    ' The outputs are taken from the re-query, so the caller sees the pair that
                    ' survived.
                    strDocumentNos = drLookup("DS") & "|" & drLookup("GR")
                    blnDocsExist = True

                End If
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return blnDocsExist

    End Function

    ''' <summary>
    ''' Status of the document named by label plus id, e.g. SFDS plus 1234. It gives "" when not
    ''' found, when the status is null, or on error.
    ''' </summary>
    Public Shared Function GetGoodsDocumentStatus(ByVal dl As clsDatabaseLogon, ByVal strDocumentLabel As String, _
                                        ByVal intInvoiceID As String) As String
        ' BUSINESS ROLE:
        ' To get the current status of a delivery spec or goods received note.
        Dim strStatus As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Get the status of the document...
            Dim strSQL As String = "SELECT STATUS" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocumentNo"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@DocumentNo", strDocumentLabel & intInvoiceID.ToString)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                strStatus = dsLookup.Tables(0).Rows(0).Item("STATUS")
            End If

            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return strStatus

    End Function

    ''' <summary>
    ''' Purchase invoice whose items have PGRN&lt;id&gt; as parent. It gives "" unless exactly one
    ''' distinct document does.
    ''' </summary>
    Public Shared Function GetPurchaseInvoiceFromGRN(ByVal dl As clsDatabaseLogon, _
                                                     ByVal intInvoiceID As String) As String
        ' BUSINESS ROLE:
        ' To get the number of the purchase invoice based on its good received note
        Dim strInvoiceNumber As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Get the documents whose parent is the goods received note...
            Dim strSQL As String = "SELECT DISTINCT DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
            strSQL = strSQL & " WHERE PARENT_DOCUMENT_NO = @ParentDocumentNo"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ParentDocumentNo", "PGRN" & intInvoiceID.ToString)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                strInvoiceNumber = dsLookup.Tables(0).Rows(0).Item("DOCUMENT_NO")
            End If

            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return strInvoiceNumber

    End Function

    ''' <summary>
    ''' True when any stock transaction carries the document number built from label plus id.
    ''' </summary>
    Public Shared Function DocumentHasStockTransactions(ByVal dl As clsDatabaseLogon, ByVal strDocumentLabel As String, _
                                        ByVal intInvoiceID As String) As Boolean
        ' BUSINESS ROLE:
        ' To return whether or not there are stock transactions on a certain document
        Dim blnRetVal As Boolean = False

        Dim objConnection As New System.Data.SqlClient.SqlConnection

        Dim strSQL As String
        Dim objcommand As System.Data.SqlClient.SqlCommand
        Dim daLookup As System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As System.Data.DataSet

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' A count of the stock transactions on the document...
            strSQL = "SELECT COUNT('x')" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_STOCK_TRANSACTIONS" & vbCrLf
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocumentNo"
            objcommand = New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@DocumentNo", strDocumentLabel & intInvoiceID.ToString)

            ' Setup the data adapter and dataset
            daLookup = New System.Data.SqlClient.SqlDataAdapter
            dsLookup = New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                blnRetVal = dsLookup.Tables(0).Rows(0).Item(0) > 0
            End If

            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return blnRetVal
    End Function

    Public Shared Function GetDoxInDateForContainer(ByVal dl As clsDatabaseLogon, _
                        ByVal intContainerID As Integer) As DateTime
        ' BUSINESS ROLE:
        ' Just to get the doxin date for a container can be called from any number of places...
        Dim datRetVal As DateTime = Nothing
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            Dim strSQL As String = "SELECT DocsIn" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
            strSQL = strSQL & " WHERE CONTAINERID = " & intContainerID & vbCrLf
            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)

            ' A missing row gives Nothing, and a null DocsIn throws and is caught. Both return
            ' Nothing, which is DateTime.MinValue.
            datRetVal = objCommand.ExecuteScalar
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return datRetVal
    End Function

    ''' <summary>
    ''' Returns "invoiceid|documentno" when the contract has exactly one invoice, e.g. "57|" when
    ''' that invoice has no document row. Zero or several invoices give "".
    ''' </summary>
    Public Shared Function GetOnlyInvoiceForContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As String
        ' BUSINESS ROLE:
        ' To get the only invoice on a contract
        ' The format of the return value (as it is only expected to be within a picklist 
        ' reader) is invoiceid|invoicenumber...
        Dim strInvoiceNumber As String = ""

        ' setup the connection to the database.
        Dim objConnection As New System.Data.SqlClient.SqlConnection

        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        ' Setup the command object
        Dim strSQL As String = "SELECT I.INVOICEID," & vbCrLf
        strSQL = strSQL & " ISNULL(D.DOCUMENT_NO,'')" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES I" & vbCrLf
        ' The LEFT JOIN together with the ISNULL on every D column keeps invoices that have no
        ' matching document. Such invoices still count toward the single-invoice test.
        strSQL = strSQL & " LEFT JOIN DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
        strSQL = strSQL & " WHERE I.CONTRACTNUMBER = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND ISNULL(D.COMPANY,@CompanyCode) = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND ISNULL(D.DOCUMENT_TYPE,'SI') = 'SI'" & vbCrLf
        strSQL = strSQL & " AND ISNULL(D.REFERENCE_1,@ContractNo) = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND ISNULL(D.INVOICE_STATUS,'') <> 'ZZ'"
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            strInvoiceNumber = drLookup(0) & "|" & drLookup(1)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        ' Close the connection before finishing...
        objConnection.Close()
        End Try
        Return strInvoiceNumber

    End Function

    Public Shared Function GetInvoiceIDForDocument(ByVal dl As clsDatabaseLogon, _
                                                   ByVal strDocumentNo As String) As Integer
        ' BUSINESS ROLE:
        ' To get the invoice id for a document...
        Dim intInvoiceID As Integer = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        Dim strSQL As String = "SELECT InvoiceID" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbCrLf
        strSQL = strSQL & " WHERE InvoiceNumber = @DocumentNo"
        Dim objCommand As New SqlCommand(strSQL, objConnection)
        AddStringParameter(objCommand, "@DocumentNo", strDocumentNo)
        ' Nothing from ExecuteScalar, meaning no invoice with that number, becomes 0.
        intInvoiceID = objCommand.ExecuteScalar

        Finally
        objConnection.Close()
        End Try
        Return intInvoiceID


    End Function

    Public Shared Function GetInvoiceNoFromID(ByVal dl As clsDatabaseLogon, _
                                              ByVal intInvoiceID As Integer) As String
        ' BUSINESS ROLE:
        ' To get the invoicenumber data for an invoice
        Dim strInvoiceNumber As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        Dim strSQL As String = "SELECT InvoiceNumber" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbCrLf
        strSQL = strSQL & " WHERE InvoiceID = " & intInvoiceID
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        ' When no invoice has that id, the result is Nothing rather than "".
        strInvoiceNumber = objCommand.ExecuteScalar

        Finally
        objConnection.Close()
        End Try
        Return strInvoiceNumber

    End Function

    ''' <summary>
    ''' Finds the one document of a type that shares REFERENCE_1 with the given document. Zero or
    ''' several give "".
    ''' </summary>
    Public Shared Function GetDocumentRelatedToInvoice(ByVal dl As clsDatabaseLogon, _
                        ByVal strDocumentNo As String, ByVal strDocumentType As String) As String
        ' BUSINESS ROLE:
        ' Simply to determine the document of a given type related to an invoice by matching reference 1
        Dim strRetVal As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT D2.DOCUMENT_NO" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS D1" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS D2" & vbCrLf
        strSQL = strSQL & " ON D1.COMPANY = D2.COMPANY" & vbCrLf
        strSQL = strSQL & " AND D1.REFERENCE_1 = D2.REFERENCE_1" & vbCrLf
        strSQL = strSQL & " WHERE D1.COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND D1.DOCUMENT_NO = @DocumentNo"
        strSQL = strSQL & " AND D2.DOCUMENT_TYPE = @DocumentType"
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)
        AddStringParameter(objcommand, "@DocumentType", strDocumentType)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            strRetVal = drLookup(0)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        ' Close the connection before finishing...
        objConnection.Close()
        End Try
        Return strRetVal

    End Function

    ''' <summary>
    ''' Highest INVOICEID for a container, or 0 when there is none or on error. blnUseGRN wins over
    ''' blnNoSINV when both are set.
    ''' </summary>
    Public Shared Function GetInvoiceIDForContainer(ByVal dl As clsDatabaseLogon, ByVal intContainerID As Integer, _
                                                    Optional ByVal blnUseGRN As Boolean = False, _
                                                    Optional ByVal blnNoSINV As Boolean = False) As Integer
        ' BUSINESS ROLE:
        ' To get the latest invoice id for a particular container.
        Dim intRetVal As Integer = 0
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            Dim strSQL As String
            ' Counts every invoice on the container, whether or not it has a document.
            If blnUseGRN Then
                strSQL = "SELECT I.INVOICEID" & vbCrLf
                strSQL = strSQL & "  FROM PCSDBA.STA_INVOICES I" & vbCrLf
                strSQL = strSQL & "  INNER JOIN PCSDBA.STA_CONTAINERS C" & vbCrLf
                strSQL = strSQL & "  ON C.CONTAINERID = I.CONTAINERID" & vbCrLf
                strSQL = strSQL & "  WHERE I.CONTAINERID = " & intContainerID & vbCrLf
                strSQL = strSQL & "  ORDER BY INVOICEID DESC"
            ElseIf blnNoSINV Then
                strSQL = "SELECT I.INVOICEID" & vbCrLf
                strSQL = strSQL & " FROM PCSDBA.STA_INVOICES I" & vbCrLf
                strSQL = strSQL & " LEFT JOIN DSDBA.DOCUMENTS D" & vbCrLf
                strSQL = strSQL & " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
                strSQL = strSQL & " WHERE I.CONTAINERID = " & intContainerID & vbCrLf
                strSQL = strSQL & " AND ISNULL(D.INVOICE_STATUS,'') <> 'ZZ'" & vbCrLf
                strSQL = strSQL & " ORDER BY INVOICEID DESC" & vbCrLf
            Else
                ' Requires a document whose INVOICE_STATUS is not 'ZZ'.
                strSQL = "SELECT I.INVOICEID" & vbCrLf
                strSQL = strSQL & " FROM PCSDBA.STA_INVOICES I" & vbCrLf
                strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS D" & vbCrLf
                strSQL = strSQL & " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
                strSQL = strSQL & " WHERE I.CONTAINERID = " & intContainerID & vbCrLf
                strSQL = strSQL & " AND D.INVOICE_STATUS <> 'ZZ'" & vbCrLf
                strSQL = strSQL & " ORDER BY INVOICEID DESC" & vbCrLf
            End If
            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            ' ExecuteScalar gives Nothing when there is no row, which becomes 0.
            intRetVal = objCommand.ExecuteScalar
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return intRetVal

    End Function

    Public Shared Function GetContainerIDForInvoice(ByVal dl As clsDatabaseLogon, ByVal intInvoiceID As Integer) _
                                                    As Integer
        ' BUSINESS ROLE:
        ' To get back the Id for a container for which there can only be one valid invoice
        Dim intRetVal As Integer = 0
        ' setup the connection to the database.
        Dim objConnection As New SqlConnection
        ' Opening the connection is inside the Try, so a failed connection also returns 0.
        Try
            objConnection.ConnectionString = dl.ConnectString
            objConnection.Open()
            ' Setup the command object
            Dim strSQL As String = "SELECT ContainerID" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbCrLf
            strSQL = strSQL & " WHERE InvoiceID = " & intInvoiceID & vbCrLf
            strSQL = strSQL & " ORDER BY ContainerID Desc"

            Dim objCommand As New SqlCommand(strSQL, objConnection)
            intRetVal = objCommand.ExecuteScalar
            objConnection.Close()
        Catch ex As Exception

        Finally
            objConnection.Close()
        End Try
        Return intRetVal
    End Function

    ''' <summary>
    ''' Fills the kilos received and the invoiced goods and total amounts for one invoice. It
    ''' returns True once the query has run, even with no rows. It returns False on any error, with
    ''' the outputs holding whatever had been summed so far.
    ''' </summary>
    Public Shared Function GetRelatedInvoiceValues(ByVal dl As clsDatabaseLogon, _
                                                   ByVal strInvoiceNo As String, _
                                                   ByRef dblQtyReceivedInKilos As Double, _
                                                   ByRef dblAmountInvoicedGoods As Double, _
                                                   ByRef dblAmountInvoicedTotal As Double) As Boolean
        ' BUSINESS ROLE:
        ' To get data connected to the invoice - goods value and kilos...
        ' Key here is that it gets these data items in kilos from lining up documents 
        ' at the level of the good received note.
        ' FURTHER WARNING - this should only be called after doing the remove changed outer
        ' sort of routine...
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        dblQtyReceivedInKilos = 0
        dblAmountInvoicedGoods = 0
        ' dblAmountInvoicedTotal is not reset here. With no rows it keeps the value the caller
        ' passed in.
        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DSI.PARENT_DOCUMENT_NO AS DESPATCH," & vbCrLf
            strSQL = strSQL & " DIGR.DOCUMENT_NO AS GRN," & vbCrLf
            strSQL = strSQL & " DSISI.DOCUMENT_NET_PRICE AS INVOICE_SUB_ITEM_PRICE," & vbCrLf
            strSQL = strSQL & " DSISI.QUANTITY AS INVOICE_SUB_ITEM_QUANTITY," & vbCrLf
            strSQL = strSQL & " DSI.DOCUMENT_NET_VALUE As AmountInvoicedGoods," & vbCrLf
            strSQL = strSQL & " DISI.OUTER_QTY," & vbCrLf
            strSQL = strSQL & " DISI.OUTER_UOM," & vbCrLf
            strSQL = strSQL & " DISI.UOM_CODE," & vbCrLf
            strSQL = strSQL & " DISI.PRICE_PER_UOM_CODE," & vbCrLf
            ' AmountInvoicedTotal is the net value plus the IVALP percentage of it plus the IVALV
            ' fixed amount, with missing surcharges counting as 0. Example: net 1000, IVALP 2 and
            ' IVALV 50 give 1000 + 20 + 50 = 1070.
            strSQL = strSQL & " ISNULL(DSI.DOCUMENT_NET_VALUE,0)" & vbCrLf
            strSQL = strSQL & " + (SELECT ISNULL(DSI.DOCUMENT_NET_VALUE,0) * ISNULL((SELECT SURCHARGE_PERCENTAGE" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL = strSQL & " WHERE SURCHARGE_CODE = 'IVALP'" & vbCrLf
            ' Surcharges are keyed by DOCUMENT_LABEL plus the number cast to text, and that is
            ' compared with the invoice's full DOCUMENT_NO.
            strSQL = strSQL & " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = DSI.DOCUMENT_NO),0) / 100)" & vbCrLf
            strSQL = strSQL & " + (SELECT ISNULL((SELECT SURCHARGE_VALUE" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL = strSQL & " WHERE SURCHARGE_CODE = 'IVALV'" & vbCrLf
            strSQL = strSQL & " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = DSI.DOCUMENT_NO),0)) AS " & _
                            "AmountInvoicedTotal," & vbCrLf
            strSQL = strSQL & " DISI.INNER_QTY," & vbCrLf
            strSQL = strSQL & " DISI.INNER_CONV_FACTOR," & vbCrLf
            ' For UOM code '0004' the factor is 1 / PoundsPerKilo rather than the table's
            ' CONV_FACTOR. With PoundsPerKilo at 2.2 that is about 0.4545. The value is written
            ' into the SQL text, so its string form has to read as a SQL number.
            strSQL = strSQL & " CASE DISI.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / " & _
                            clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOMPP.CONV_FACTOR END AS SPP_CONV," & vbCrLf
            strSQL = strSQL & " CASE DISI.UOM_CODE WHEN '0004' THEN 1 / " & _
                            clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOM.CONV_FACTOR END AS UOM_CONV" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSI" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISI" & vbCrLf
            strSQL = strSQL & " ON DISI.DOCUMENT_NO = DSI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISI" & vbCrLf
            strSQL = strSQL & " ON DSISI.DOCUMENT_NO = DISI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISI.ITEM_ID = DISI.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISI.REPLICA_ITEM_SEQ = DISI.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPP" & vbCrLf
            strSQL = strSQL & " ON UOMPP.UOM_CODE = DISI.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOM" & vbCrLf
            strSQL = strSQL & " ON UOM.UOM_CODE = DISI.UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
            strSQL = strSQL & " ON DSI.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
            strSQL = strSQL & " --INNER JOIN DSDBA.DOCUMENTS DGR" & vbCrLf
            strSQL = strSQL & " --ON DGR.REFERENCE_1 = DSI.REFERENCE_1" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DIGR" & vbCrLf
            strSQL = strSQL & " ON DIGR.CONTRACT_ITEMID = DISI.CONTRACT_ITEMID" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIGR" & vbCrLf
            strSQL = strSQL & " ON DSIGR.DOCUMENT_NO = DIGR.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSIGR.ITEM_ID = DIGR.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSIGR.REPLICA_ITEM_SEQ = DIGR.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " AND DSIGR.SUBITEM_SEQ = DSISI.SUBITEM_SEQ " & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMGR" & vbCrLf
            strSQL = strSQL & " ON UOMGR.UOM_CODE = DIGR.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " WHERE DSI.DOCUMENT_NO = @InvoiceNo" & vbCrLf
            ' Each invoice line is matched to the GR line with the same contract item and subitem
            ' sequence. The GR document is the one named after the line's DS parent, e.g. parent
            ' SFDS1234 gives SFGR1234.
            strSQL = strSQL & " AND DIGR.DOCUMENT_NO = REPLACE(DSI.PARENT_DOCUMENT_NO,'SFDS','SFGR')"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' Kilos per row are subitem quantity × INNER_QTY × INNER_CONV_FACTOR × UOM_CONV,
                ' e.g. 10 × 20 × 0.5 × 1 = 100.
                dblQty = drLookup.Item("INVOICE_SUB_ITEM_QUANTITY") * _
                        drLookup.Item("INNER_QTY") * _
                      drLookup.Item("INNER_CONV_FACTOR") * drLookup.Item("UOM_CONV")
                dblQtyReceivedInKilos = dblQtyReceivedInKilos + dblQty
                ' The amounts belong to the invoice header and repeat on every row, so only the
                ' first row's values are taken. Adding them per row would count the invoice once
                ' per line.
                If shCounter = 0 Then
                    dblAmountInvoicedGoods = drLookup.Item("AmountInvoicedGoods")
                    dblAmountInvoicedTotal = drLookup.Item("AmountInvoicedTotal")
                End If
            Next
            blnRetVal = True
            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return blnRetVal

    End Function

    ''' <summary>
    ''' Sums the purchase claim and commission for the invoice's quantities, priced from the
    ''' matching PO subitems. It returns False on any error, with the ByRef totals then holding the
    ''' partial sums.
    ''' </summary>
    Public Shared Function GetPurchClaimAndCommOnInvoice(ByVal dl As clsDatabaseLogon, _
                                                  ByVal strInvoiceNo As String, _
                                                  ByRef dblClaimPurchase As Double, _
                                                  ByRef dblCommPurchase As Double) As Boolean

        ' BUSINESS ROLE:
        ' To get the claim and commission on the purchase value connected to an invoice
        ' in the major uom code...
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        dblClaimPurchase = 0
        dblCommPurchase = 0
        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DIPO.DOCUMENT_NO AS PO," & vbCrLf
            strSQL = strSQL & " DSIPO.DOCUMENT_CLAIM AS PURCHCLAIM," & vbCrLf
            strSQL = strSQL & " DSIPO.DOCUMENT_COMMISSION AS PURCHCOMM," & vbCrLf
            strSQL = strSQL & " DSISI.QUANTITY AS INVOICEQUANTITY," & vbCrLf
            strSQL = strSQL & " DISI.INNER_QTY AS F1," & vbCrLf
            strSQL = strSQL & " DISI.INNER_CONV_FACTOR AS F2," & vbCrLf
            strSQL = strSQL & " (SELECT GROUP_CODE FROM DSDBA.UNITS_OF_MEASURE WHERE UOM_CODE = DISI.OUTER_UOM) " & _
                            "AS OUTER_UOM_GROUP," & vbCrLf
            strSQL = strSQL & " CASE DIPO.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / " & _
                            clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOMPP.CONV_FACTOR END AS PPP_CONV," & vbCrLf
            strSQL = strSQL & " CASE DIPO.UOM_CODE WHEN '0004' THEN 1 / " & _
                            clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOM.CONV_FACTOR END AS UOM_CONV," & vbCrLf
            strSQL = strSQL & " DIPO.UOM_CODE," & vbCrLf
            strSQL = strSQL & " DIPO.OUTER_UOM," & vbCrLf
            strSQL = strSQL & " DIPO.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSI" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISI" & vbCrLf
            strSQL = strSQL & " ON DISI.DOCUMENT_NO = DSI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISI" & vbCrLf
            strSQL = strSQL & " ON DSISI.DOCUMENT_NO = DISI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISI.ITEM_ID = DISI.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISI.REPLICA_ITEM_SEQ = DISI.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOM" & vbCrLf
            strSQL = strSQL & " ON UOM.UOM_CODE = DISI.UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS DPO" & vbCrLf
            ' The PO is found through the shared REFERENCE_1. It is then matched line by line on
            ' CONTRACT_ITEMID and, for subitems, on SUBITEM_SEQ.
            strSQL = strSQL & " ON DPO.REFERENCE_1 = DSI.REFERENCE_1" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DIPO" & vbCrLf
            strSQL = strSQL & " ON DIPO.CONTRACT_ITEMID = DISI.CONTRACT_ITEMID" & vbCrLf
            strSQL = strSQL & " AND DIPO.DOCUMENT_NO = DPO.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIPO" & vbCrLf
            strSQL = strSQL & " ON DSIPO.DOCUMENT_NO = DIPO.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSIPO.ITEM_ID = DIPO.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSIPO.REPLICA_ITEM_SEQ = DIPO.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " AND DSIPO.SUBITEM_SEQ = DSISI.SUBITEM_SEQ " & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPO" & vbCrLf
            strSQL = strSQL & " ON UOMPO.UOM_CODE = DIPO.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPP" & vbCrLf
            strSQL = strSQL & " ON UOMPP.UOM_CODE = DIPO.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " WHERE DSI.DOCUMENT_NO = @InvoiceNo" & vbCrLf
            strSQL = strSQL & " AND DPO.DOCUMENT_TYPE = 'PO'" & vbCrLf
            strSQL = strSQL & " AND DSI.DOCUMENT_TYPE = 'SI'"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' There are three cases. For outer UOM group "-1", the invoice quantity is used as
                ' it is and scaled by UOM_CONV / PPP_CONV. When the PO's outer UOM is its price
                ' unit, the rate is applied to the quantity with no scaling. Otherwise the
                ' quantity is first multiplied by F1 × F2 and then scaled. Example of the last
                ' case: 10 × 20 × 0.5 = 100, and a claim of 0.3 with both factors at 1 gives 30.
                If drLookup.Item("OUTER_UOM_GROUP") = "-1" Then
                    dblQty = drLookup.Item("INVOICEQUANTITY")
                    dblClaimPurchase = dblClaimPurchase + _
                          dblQty * drLookup.Item("PURCHCLAIM") * drLookup.Item("UOM_CONV") / drLookup.Item("PPP_CONV")
                    dblCommPurchase = dblCommPurchase + _
                      dblQty * drLookup.Item("PURCHCOMM") * drLookup.Item("UOM_CONV") / drLookup.Item("PPP_CONV")
                Else
                    ' The group test above reads the invoice item's outer UOM, while this
                    ' comparison uses the PO item's OUTER_UOM and PRICE_PER_UOM_CODE.
                    If drLookup.Item("OUTER_UOM") = drLookup.Item("PRICE_PER_UOM_CODE") Then
                        dblQty = drLookup.Item("INVOICEQUANTITY")
                        dblClaimPurchase = dblClaimPurchase + _
                            dblQty * drLookup.Item("PURCHCLAIM")
                        dblCommPurchase = dblCommPurchase + _
                           dblQty * drLookup.Item("PURCHCOMM")
                    Else
                        dblQty = _
                           drLookup.Item("INVOICEQUANTITY") * _
                            drLookup.Item("F1") * _
                            drLookup.Item("F2")
                    dblClaimPurchase = dblClaimPurchase + _
                          dblQty * drLookup.Item("PURCHCLAIM") * drLookup.Item("UOM_CONV") / drLookup.Item("PPP_CONV")
                    dblCommPurchase = dblCommPurchase + _
                      dblQty * drLookup.Item("PURCHCOMM") * drLookup.Item("UOM_CONV") / drLookup.Item("PPP_CONV")

                    End If
                End If
            Next
            blnRetVal = True
            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return blnRetVal

    End Function

    ''' <summary>
    ''' The sales-side counterpart of the purchase routine above. Rates come from the matching SO
    ''' subitems, and errors return False with the partial sums left in the ByRef totals.
    ''' </summary>
    Public Shared Function GetSalesClaimAndCommOnInvoice(ByVal dl As clsDatabaseLogon, _
                                                  ByVal strInvoiceNo As String, _
                                                  ByRef dblClaimSale As Double, _
                                                  ByRef dblCommSale As Double) As Boolean

        ' BUSINESS ROLE:
        ' To get the claim and commission on the sales value connected to an invoice
        ' in a common UOM
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        dblClaimSale = 0
        dblCommSale = 0
        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DISO.DOCUMENT_NO AS SO," & vbCrLf
            strSQL = strSQL & " DSISO.DOCUMENT_CLAIM AS SALECLAIM," & vbCrLf
            strSQL = strSQL & " DSISO.DOCUMENT_COMMISSION AS SALECOMM," & vbCrLf
            strSQL = strSQL & " DSISI.QUANTITY AS INVOICEQUANTITY," & vbCrLf
            strSQL = strSQL & " DISI.INNER_QTY AS F1," & vbCrLf
            strSQL = strSQL & " DISI.INNER_CONV_FACTOR AS F2," & vbCrLf
            strSQL = strSQL & " (SELECT GROUP_CODE FROM DSDBA.UNITS_OF_MEASURE WHERE UOM_CODE = DISI.OUTER_UOM) AS OUTER_UOM_GROUP," & vbCrLf
            strSQL = strSQL & " CASE DISO.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / " & clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOMPP.CONV_FACTOR END AS SPP_CONV," & vbCrLf
            strSQL = strSQL & " CASE DISO.UOM_CODE WHEN '0004' THEN 1 / " & clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOM.CONV_FACTOR END AS UOM_CONV," & vbCrLf
            strSQL = strSQL & " DISO.UOM_CODE," & vbCrLf
            strSQL = strSQL & " DISO.OUTER_UOM," & vbCrLf
            strSQL = strSQL & " DISO.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSI" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISI" & vbCrLf
            strSQL = strSQL & " ON DISI.DOCUMENT_NO = DSI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISI" & vbCrLf
            strSQL = strSQL & " ON DSISI.DOCUMENT_NO = DISI.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISI.ITEM_ID = DISI.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISI.REPLICA_ITEM_SEQ = DISI.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOM" & vbCrLf
            strSQL = strSQL & " ON UOM.UOM_CODE = DISI.UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS DSO" & vbCrLf
            ' The SO is found through the shared REFERENCE_1. It is matched line by line on
            ' CONTRACT_ITEMID and SUBITEM_SEQ.
            strSQL = strSQL & " ON DSO.REFERENCE_1 = DSI.REFERENCE_1" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISO" & vbCrLf
            strSQL = strSQL & " ON DISO.CONTRACT_ITEMID = DISI.CONTRACT_ITEMID" & vbCrLf
            strSQL = strSQL & " AND DISO.DOCUMENT_NO = DSO.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISO" & vbCrLf
            strSQL = strSQL & " ON DSISO.DOCUMENT_NO = DISO.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISO.ITEM_ID = DISO.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISO.REPLICA_ITEM_SEQ = DISO.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " AND DSISO.SUBITEM_SEQ = DSISI.SUBITEM_SEQ " & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMSO" & vbCrLf
            strSQL = strSQL & " ON UOMSO.UOM_CODE = DISO.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPP" & vbCrLf
            strSQL = strSQL & " ON UOMPP.UOM_CODE = DISO.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " WHERE DSI.DOCUMENT_NO = @InvoiceNo" & vbCrLf
            strSQL = strSQL & " AND DSO.DOCUMENT_TYPE = 'SO'" & vbCrLf
            strSQL = strSQL & " AND DSI.DOCUMENT_TYPE = 'SI'"

            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' These are the same three cases as the purchase version, scaled by UOM_CONV /
                ' SPP_CONV. The group comes from the invoice item, and the unit comparison from
                ' the SO item.
                If drLookup.Item("OUTER_UOM_GROUP") = "-1" Then
                    dblQty = drLookup.Item("INVOICEQUANTITY")
                    dblClaimSale = dblClaimSale + _
                          dblQty * drLookup.Item("SALECLAIM") * drLookup.Item("UOM_CONV") / drLookup.Item("SPP_CONV")
                    dblCommSale = dblCommSale + _
                      dblQty * drLookup.Item("SALECOMM") * drLookup.Item("UOM_CONV") / drLookup.Item("SPP_CONV")
                Else
                    If drLookup.Item("OUTER_UOM") = drLookup.Item("PRICE_PER_UOM_CODE") Then
                        dblQty = drLookup.Item("INVOICEQUANTITY")
                        dblClaimSale = dblClaimSale + _
                            dblQty * drLookup.Item("SALECLAIM")
                        dblCommSale = dblCommSale + _
                           dblQty * drLookup.Item("SALECOMM")
                    Else
                        dblQty = _
                           drLookup.Item("INVOICEQUANTITY") * _
                            drLookup.Item("F1") * _
                            drLookup.Item("F2")
                    dblClaimSale = dblClaimSale + _
                          dblQty * drLookup.Item("SALECLAIM") * drLookup.Item("UOM_CONV") / drLookup.Item("SPP_CONV")
                    dblCommSale = dblCommSale + _
                      dblQty * drLookup.Item("SALECOMM") * drLookup.Item("UOM_CONV") / drLookup.Item("SPP_CONV")

                    End If
                End If
            Next
            blnRetVal = True
            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return blnRetVal

    End Function

    Public Shared Function HasEstimateBeenApplied(ByVal dl As clsDatabaseLogon, _
                                                  ByVal strDocumentNo As String) As Boolean
        ' BUSINESS ROLE:
        ' To find out if we have ever used the estimate options for this invoice
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' As in GetContainerIDForInvoice, a failed connection returns False. So does an unknown
        ' invoice number.
        Try
            ' setup the connection to the database.
            objConnection.ConnectionString = dl.ConnectString
            objConnection.Open()
            ' Setup the command object
            Dim strSQL As String = "SELECT EstimateApplied" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbCrLf
            strSQL = strSQL & " WHERE InvoiceNumber = @DocumentNo"
            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objCommand, "@DocumentNo", strDocumentNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objCommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                blnRetVal = drLookup(0) <> 0
            End If
            objConnection.Close()
        Catch ex As Exception

        Finally
            objConnection.Close()
        End Try
        Return blnRetVal
    End Function

    Public Shared Function InvoiceIsAllInLbs(ByVal dl As clsDatabaseLogon, _
                                                  ByVal strDocumentNo As String) As Boolean
        ' BUSINESS ROLE:
        ' To find out if all the items on this invoice are in lbs...
        ' - this is inefficient but works through....
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DISTINCT UOM_CODE," & vbCrLf
            strSQL = strSQL & " OUTER_UOM," & vbCrLf
            strSQL = strSQL & " PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocumentNo"
            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objCommand, "@DocumentNo", strDocumentNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objCommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            ' True only when every item shares one UOM_CODE, OUTER_UOM and PRICE_PER_UOM_CODE and
            ' that code is PoundsUom. A mix of codes gives more than one distinct row, and so
            ' False. A document with no items also gives False.
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                If drLookup(0) = drLookup(1) Then
                    If drLookup(0) = drLookup(2) Then
                        If drLookup(0) = clsGlobals.gcSTASS.PoundsUom Then
                            blnRetVal = True
                        End If
                    End If
                End If

            End If
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return blnRetVal

    End Function

    ''' <summary>
    ''' Builds the payment text from the invoice's bank. It gives "" when the invoice has no bank
    ''' row or on error.
    ''' </summary>
    Public Shared Function GetBankClauseForInvoice(ByVal dl As clsDatabaseLogon, _
                                                   ByVal strDocumentNo As String) As String
        ' BUSINESS ROLE:
        ' To find the bank clause for an invoice based on the linked bank
        ' The return format is lines of text separated by a |
        Dim strRetVal As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            Dim strSQL As String = "SELECT I.CONTRACTNUMBER," & vbCrLf
            strSQL = strSQL & " B.BANKNAME," & vbCrLf
            strSQL = strSQL & " B.ADDRESS1," & vbCrLf
            strSQL = strSQL & " B.ADDRESS2," & vbCrLf
            strSQL = strSQL & " B.ADDRESS3," & vbCrLf
            strSQL = strSQL & " B.POSTTOWN," & vbCrLf
            strSQL = strSQL & " B.POSTCODE," & vbCrLf
            strSQL = strSQL & " B.BIC," & vbCrLf
            strSQL = strSQL & " B.ACCOUNTNAME," & vbCrLf
            strSQL = strSQL & " B.CURRENCYCODE," & vbCrLf
            strSQL = strSQL & " B.ACCOUNTNO," & vbCrLf
            strSQL = strSQL & " B.IBAN " & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_BANKS B" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
            strSQL = strSQL & " ON I.BANKID = B.BANKID" & vbCrLf
            strSQL = strSQL & " WHERE I.INVOICENUMBER = @DocumentNo"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                strRetVal = "PLEASE PAY THIS INVOICE TO:"
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + drLookup("BANKNAME")
                strRetVal = strRetVal + ", " & drLookup("ADDRESS1")
                ' Null second and third address lines are left out, together with their separating
                ' comma.
                If drLookup.IsNull("ADDRESS2") = False Then
                    strRetVal = strRetVal + ", " & drLookup("ADDRESS2")
                End If
                If drLookup.IsNull("ADDRESS3") = False Then
                    strRetVal = strRetVal + ", " & drLookup("ADDRESS3")
                End If
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + drLookup("POSTTOWN") & " " & drLookup("POSTCODE")
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + "SWIFT/BIC: " & drLookup("BIC")
                strRetVal = strRetVal & "|"
                ' Two bars in a row give an empty line between the SWIFT/BIC line and the account
                ' name.
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + "FOR ACCOUNT OF " & drLookup("ACCOUNTNAME") & ","
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + drLookup("CURRENCYCODE") & " ACCOUNT NUMBER " & drLookup("ACCOUNTNO")
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + "IBAN NO: " & drLookup("IBAN")
                strRetVal = strRetVal & "|"
                strRetVal = strRetVal + "QUOTING REFERENCE: " & drLookup("CONTRACTNUMBER")
            End If
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try
        objConnection.Close()
        Return strRetVal


    End Function

    ''' <summary>
    ''' Sums the unit-level purchase commission over the lines of a sales document (SO or SI, as
    ''' given by the type). Rates are taken from the PO that shares its REFERENCE_1. On error it
    ''' returns the sum reached so far.
    ''' </summary>
    Public Shared Function GetUnitPurchCommission(ByVal dl As clsDatabaseLogon, _
                                                 ByVal strSalesDocumentNo As String, _
                                                 ByVal strSalesDocumenType As String) As Double
        ' BUSINESS ROLE:
        ' To find the unit level purchase commission on a given sales contract or sales invoice
        Dim dblComm As Double = 0.0
        Dim objConnection As New SqlConnection

        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DSIPU.DOCUMENT_COMMISSION AS COMMISSION," & vbCrLf
            strSQL = strSQL & " DSISA.QUANTITY AS SALESQUANTITY," & vbCrLf
            strSQL = strSQL & " DISA.INNER_QTY AS F1," & vbCrLf
            strSQL = strSQL & " DISA.INNER_CONV_FACTOR AS F2," & vbCrLf
            strSQL = strSQL & " (SELECT GROUP_CODE FROM DSDBA.UNITS_OF_MEASURE WHERE UOM_CODE = DISA.OUTER_UOM) " & _
                                "AS OUTER_UOM_GROUP," & vbCrLf
            strSQL = strSQL & " CASE DIPU.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / " & _
                                clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOMPP.CONV_FACTOR END AS PPP_CONV," & vbCrLf
            strSQL = strSQL & " CASE DIPU.UOM_CODE WHEN '0004' THEN 1 / " & _
                                clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOM.CONV_FACTOR END AS CONV" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSA" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISA" & vbCrLf
            strSQL = strSQL & " ON DISA.DOCUMENT_NO = DSA.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISA" & vbCrLf
            strSQL = strSQL & " ON DSISA.DOCUMENT_NO = DISA.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISA.ITEM_ID = DISA.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISA.REPLICA_ITEM_SEQ = DISA.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOM" & vbCrLf
            strSQL = strSQL & " ON UOM.UOM_CODE = DISA.UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS DPU" & vbCrLf
            ' PO lines are matched to the sales lines on CONTRACT_ITEMID and SUBITEM_SEQ.
            strSQL = strSQL & " ON DPU.REFERENCE_1 = DSA.REFERENCE_1" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DIPU" & vbCrLf
            strSQL = strSQL & " ON DIPU.CONTRACT_ITEMID = DISA.CONTRACT_ITEMID" & vbCrLf
            strSQL = strSQL & " AND DIPU.DOCUMENT_NO = DPU.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSIPU" & vbCrLf
            strSQL = strSQL & " ON DSIPU.DOCUMENT_NO = DIPU.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSIPU.ITEM_ID = DIPU.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSIPU.REPLICA_ITEM_SEQ = DIPU.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " AND DSIPU.SUBITEM_SEQ = DSISA.SUBITEM_SEQ " & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPP" & vbCrLf
            strSQL = strSQL & " ON UOMPP.UOM_CODE = DIPU.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " WHERE DSA.DOCUMENT_NO = @SalesDocumentNo" & vbCrLf
            strSQL = strSQL & " AND DSA.DOCUMENT_TYPE = @SalesDocumentType"
            strSQL = strSQL & " AND DPU.DOCUMENT_TYPE = 'PO'" & vbCrLf
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@SalesDocumentNo", strSalesDocumentNo)
            AddStringParameter(objcommand, "@SalesDocumentType", strSalesDocumenType)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' Group "-1" takes the sales quantity as it is, and any other group multiplies it
                ' by F1 × F2 first. Example: 10 × 20 × 0.5 = 100 units at a commission of 0.05
                ' with CONV and PPP_CONV at 1 gives 5.
                If drLookup.Item("OUTER_UOM_GROUP") = "-1" Then
                    dblQty = drLookup.Item("SALESQUANTITY")
                Else
                    dblQty = drLookup.Item("SALESQUANTITY") * drLookup.Item("F1") * drLookup.Item("F2")
                End If
                dblComm = dblComm + _
                    dblQty * drLookup.Item("COMMISSION") * drLookup.Item("CONV") / drLookup.Item("PPP_CONV")
            Next
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try
        objConnection.Close()
        Return dblComm

    End Function

    ''' <summary>
    ''' Sums the unit-level commission held on the sales document's own subitems. Quantities are
    ''' handled the same way as in GetUnitPurchCommission.
    ''' </summary>
    Public Shared Function GetUnitSalesCommission(ByVal dl As clsDatabaseLogon, _
                                                  ByVal strSalesDocumentNo As String) As Double
        ' BUSINESS ROLE:
        ' To find the unit level commission on a given sales contract or sales invoice
        Dim dblComm As Double = 0.0
        Dim objConnection As New SqlConnection

        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT DSISA.DOCUMENT_COMMISSION AS COMMISSION," & vbCrLf
            strSQL = strSQL & " DSISA.QUANTITY AS SALESQUANTITY," & vbCrLf
            strSQL = strSQL & " DISA.INNER_QTY AS F1," & vbCrLf
            strSQL = strSQL & " DISA.INNER_CONV_FACTOR AS F2," & vbCrLf
            strSQL = strSQL & " (SELECT GROUP_CODE FROM DSDBA.UNITS_OF_MEASURE WHERE UOM_CODE = DISA.OUTER_UOM) " & _
                                "AS OUTER_UOM_GROUP," & vbCrLf
            strSQL = strSQL & " CASE DISA.PRICE_PER_UOM_CODE WHEN '0004' THEN 1 / " & _
                                clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOMPP.CONV_FACTOR END AS PPP_CONV," & vbCrLf
            strSQL = strSQL & " CASE DISA.UOM_CODE WHEN '0004' THEN 1 / " & _
                                clsGlobals.gcSTASS.PoundsPerKilo & " ELSE UOM.CONV_FACTOR END AS CONV" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSA" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DISA" & vbCrLf
            strSQL = strSQL & " ON DISA.DOCUMENT_NO = DSA.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSISA" & vbCrLf
            strSQL = strSQL & " ON DSISA.DOCUMENT_NO = DISA.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " AND DSISA.ITEM_ID = DISA.ITEM_ID" & vbCrLf
            strSQL = strSQL & " AND DSISA.REPLICA_ITEM_SEQ = DISA.REPLICA_ITEM_SEQ" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOM" & vbCrLf
            strSQL = strSQL & " ON UOM.UOM_CODE = DISA.UOM_CODE" & vbCrLf
            strSQL = strSQL & " INNER JOIN DSDBA.UNITS_OF_MEASURE UOMPP" & vbCrLf
            strSQL = strSQL & " ON UOMPP.UOM_CODE = DISA.PRICE_PER_UOM_CODE" & vbCrLf
            strSQL = strSQL & " WHERE DSA.DOCUMENT_NO = @SalesDocumentNo"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@SalesDocumentNo", strSalesDocumentNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' Same quantity rule as the purchase version: group "-1" uses the quantity as it
                ' is, otherwise it is multiplied by F1 × F2.
                If drLookup.Item("OUTER_UOM_GROUP") = "-1" Then
                    dblQty = drLookup.Item("SALESQUANTITY")
                Else
                    dblQty = drLookup.Item("SALESQUANTITY") * drLookup.Item("F1") * drLookup.Item("F2")
                End If
                dblComm = dblComm + _
                    dblQty * drLookup.Item("COMMISSION") * drLookup.Item("CONV") / drLookup.Item("PPP_CONV")
            Next
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try
        objConnection.Close()
        Return dblComm

    End Function

    ''' <summary>
    ''' Commission from the contract's 'SPC' surcharge percentage. For "SO" it is applied to the net
    ''' value of SFPO&lt;header DOCUMENTNO&gt;, and for any other type to AMOUNTSUPPLIERPAID on the
    ''' named invoice.
    ''' </summary>
    Public Shared Function GetSurchargePurchCommission(ByVal dl As clsDatabaseLogon, _
                                                ByVal strContractNo As String, _
                                                ByVal strSalesDocumentType As String, _
                                                Optional ByVal strInvoiceNo As String = "") As Double
        ' BUSINESS ROLE:
        ' To find the surcharge based commission on a contract
        ' Two selections are applicable to this one - SO/SI on the basis of value/underlying PO value
        Dim dblComm As Double = 0.0
        Dim objConnection As New SqlConnection

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT SCC.SURCHARGE_PERCENTAGE," & vbCrLf
            If strSalesDocumentType = "SO" Then
                strSQL = strSQL & " DPU.DOCUMENT_NET_VALUE AS PURCHASE_VALUE" & vbCrLf
            Else
                strSQL = strSQL & " I.AMOUNTSUPPLIERPAID AS PURCHASE_VALUE" & vbCrLf
            End If
            If strSalesDocumentType = "SO" Then
                strSQL = strSQL & " FROM DSDBA.DOCUMENTS DPU" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
                ' The PO number is built from the header, e.g. DOCUMENTNO 123 gives SFPO123.
                strSQL = strSQL & " ON DPU.DOCUMENT_NO = 'SFPO' + CAST(CH.DOCUMENTNO AS VARCHAR)" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_SURCHARGES_CONTRACT SCC" & vbCrLf
                strSQL = strSQL & " ON SCC.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
                strSQL = strSQL & " WHERE CH.CONTRACTNUMBER = @ContractNo" & vbCrLf
                strSQL = strSQL & " AND DPU.DOCUMENT_TYPE = 'PO'" & vbCrLf
            Else
                strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
                strSQL = strSQL & " ON I.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_SURCHARGES_CONTRACT SCC" & vbCrLf
                strSQL = strSQL & " ON SCC.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
                strSQL = strSQL & " WHERE CH.CONTRACTNUMBER = @ContractNo" & vbCrLf
                strSQL = strSQL & " AND I.INVOICENUMBER = @InvoiceNo" & vbCrLf
            End If
            strSQL = strSQL & " AND SCC.SURCHARGE_CODE = 'SPC'" & vbCrLf
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strContractNo)
            ' @InvoiceNo is added on both paths. The "SO" query does not use it.
            AddStringParameter(objcommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' Each row overwrites the result rather than adding to it, so with several rows
                ' the last one wins. Example: 2.5 % of 40000 gives 1000.
                dblComm = drLookup.Item("SURCHARGE_PERCENTAGE") * drLookup.Item("PURCHASE_VALUE") / 100
            Next
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try
        objConnection.Close()
        Return dblComm

    End Function

    ''' <summary>
    ''' Commission from the contract's 'CPC' surcharge percentage applied to the sales value. An
    ''' empty strInvoiceNo uses the SO SFSO&lt;header DOCUMENTNO&gt;, and otherwise the named
    ''' invoice document is used.
    ''' </summary>
    Public Shared Function GetSurchargeSalesCommission(ByVal dl As clsDatabaseLogon, _
                                            ByVal strContractNo As String, _
                                            Optional ByVal strInvoiceNo As String = "") As Double
        ' BUSINESS ROLE:
        ' To find the surcharge based commission on a contract
        ' Two selections are applicable to this one - SO/SI on the basis of the sales value
        Dim dblComm As Double = 0.0
        Dim objConnection As New SqlConnection

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT SCC.SURCHARGE_PERCENTAGE," & vbCrLf
            strSQL = strSQL & " DSA.DOCUMENT_NET_VALUE AS SALES_VALUE" & vbCrLf
            If strInvoiceNo = "" Then
                strSQL = strSQL & " FROM DSDBA.DOCUMENTS DSA" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
                strSQL = strSQL & " ON DSA.DOCUMENT_NO = 'SFSO' + CAST(CH.DOCUMENTNO AS VARCHAR)" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_SURCHARGES_CONTRACT SCC" & vbCrLf
                strSQL = strSQL & " ON SCC.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
                strSQL = strSQL & " WHERE CH.CONTRACTNUMBER = @ContractNo" & vbCrLf
                strSQL = strSQL & " AND DSA.DOCUMENT_TYPE = 'SO'" & vbCrLf
            Else
                strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
                strSQL = strSQL & " ON I.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
                strSQL = strSQL & " INNER JOIN PCSDBA.STA_SURCHARGES_CONTRACT SCC" & vbCrLf
                strSQL = strSQL & " ON SCC.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbCrLf
                strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS DSA" & vbCrLf
                strSQL = strSQL & " ON DSA.DOCUMENT_NO = i.INVOICENUMBER" & vbCrLf
                strSQL = strSQL & " WHERE CH.CONTRACTNUMBER = @ContractNo" & vbCrLf
                strSQL = strSQL & " AND DSA.DOCUMENT_NO = @InvoiceNo" & vbCrLf
            End If
            strSQL = strSQL & " AND SCC.SURCHARGE_CODE = 'CPC'" & vbCrLf
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strContractNo)
            AddStringParameter(objcommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            Dim shCounter As Short
            Dim dblQty As Double
            For shCounter = 0 To dsLookup.Tables(0).Rows.Count - 1
                drLookup = dsLookup.Tables(0).Rows(shCounter)
                ' As in the purchase version, the last row wins. Example: 3 % of 50000 gives 1500.
                dblComm = drLookup.Item("SURCHARGE_PERCENTAGE") * drLookup.Item("SALES_VALUE") / 100
            Next
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception
            ' Unlike the other lookups, errors here are shown to the user. The result is still 0
            ' in that case.
            MessageBox.Show(ex.Message)
        End Try
        objConnection.Close()
        Return dblComm

    End Function

    ''' <summary>
    ''' Reads the next number for a document label from DSDBA.DOCUMENT_RANGES without reserving it.
    ''' SetNextDocumentNumber has to be called to move the sequence on. The result is the label
    ''' followed by the number, or "" when the label's ranges are used up or the lookup fails.
    ''' </summary>
    Public Shared Function GetNextPExDocumentNo(ByVal dl As clsDatabaseLogon, _
                                                ByVal strDocumentLabel As String) As String
        ' BUSINESS ROLE:
        ' Only used when creating seafood documents - it does not set the new sequence, just reads it....
        Dim shCount, shErrorStatus As Short
        Dim intNextSeqNumber As Integer = -1
        Dim strSQL As String

        ' setup the connection to the database.
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            strSQL = "SELECT DOCUMENT_NO_SEQ," & vbCrLf
            strSQL = strSQL & " START_RANGE," & vbCrLf
            strSQL = strSQL & " END_RANGE" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_RANGES" & vbCrLf
            strSQL = strSQL & " WHERE DOCUMENT_LABEL = @DocumentLabel" & vbCrLf
            ' The same range that SetNextDocumentNumber advances: the first not used up.
            strSQL = strSQL & " AND DOCUMENT_NO_SEQ < END_RANGE" & vbCrLf
            strSQL = strSQL & " ORDER BY START_RANGE"

            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@DocumentLabel", strDocumentLabel)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "NextSeq")

            ' A label with no range row left makes Rows(0) throw. The Catch then leaves the number
            ' at -1, so "" is returned.
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            ' Worked example with START_RANGE 1000 and END_RANGE 1999. DOCUMENT_NO_SEQ 0 gives
            ' 1000 and 1005 gives 1006, so label SFDS would return SFDS1006. 1999 gives nothing,
            ' because the sequence must be below END_RANGE.
            If drLookup(0) < drLookup(2) Then
                If drLookup(0) = 0 Then
                    intNextSeqNumber = drLookup(1)
                Else
                    intNextSeqNumber = drLookup(0) + 1
                End If
            End If
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception
            ' Errors are shown only in test mode. Otherwise the caller just receives "".
            If dl.TestMode = True Then
                MessageBox.Show(ex.Message)
            End If
        End Try
        ' Close the connnection
        objConnection.Close()

        If intNextSeqNumber > -1 Then
            Return strDocumentLabel & intNextSeqNumber.ToString
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Adds one to DOCUMENT_NO_SEQ on the first range for the label that is not yet used up, lowest
    ''' START_RANGE first; a sequence of 0 becomes START_RANGE. It returns True only when exactly one
    ''' row was written.
    ''' </summary>
    Public Shared Function SetNextDocumentNumber(ByVal dl As clsDatabaseLogon, _
                                                 ByVal strDocumentLabel As String) As Boolean

        ' BUSINESS ROLE:
        ' Simply to set the 'next' sequence number in the DOCUMENT_RANGE table.
        ' Save data
        Dim blnRetStatus As Boolean = False
        Dim strSQL As String
        Dim shErrorStatus As Short

        ' setup the connection to the database.
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' SqlCommandBuilder builds its UPDATE from this SELECT. It needs a single table with a
            ' key or unique column among the selected ones, so changing the select list can stop
            ' the update being generated.
            strSQL = "SELECT TOP 1"
            strSQL = strSQL & " DOCUMENT_LABEL,"
            strSQL = strSQL & " START_RANGE,"
            strSQL = strSQL & " DOCUMENT_NO_SEQ"
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_RANGES"
            strSQL = strSQL & " WHERE DOCUMENT_LABEL = @DocumentLabel"
            ' Ranges whose sequence has reached END_RANGE are skipped, so the next range by
            ' START_RANGE is used. When no row qualifies, Rows(0) throws and the result stays
            ' False.
            strSQL = strSQL & " AND DOCUMENT_NO_SEQ < END_RANGE"
            strSQL = strSQL & " ORDER BY START_RANGE"

            Dim longValue As Long
            Using objConnection
                Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
                AddStringParameter(objcommand, "@DocumentLabel", strDocumentLabel)

                ' Setup the data adapter and dataset
                Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
                Dim dsLookup As New System.Data.DataSet("dsUpdate")
                daLookup.SelectCommand = objcommand

                ' Get the data...
                daLookup.Fill(dsLookup, "NextSeq")

                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)

                ' Updates are done via a command builder
                Dim cbCommand As New System.Data.SqlClient.SqlCommandBuilder(daLookup)

                ' Set values on row...
                longValue = drLookup("DOCUMENT_NO_SEQ")
                ' A range not used yet hands out its start first, as GetNextPExDocumentNo reads it.
                If longValue = 0 Then longValue = drLookup("START_RANGE") - 1
                longValue = longValue + 1
                drLookup("DOCUMENT_NO_SEQ") = longValue
                ' Update returns the number of rows changed, so 1 means the increment was stored.
                ' The builder's UPDATE compares the values originally read. If the row changed
                ' between the read and the write, it matches nothing and raises a
                ' DBConcurrencyException, which leaves False.
                shErrorStatus = CShort(daLookup.Update(dsLookup, "NextSeq"))
                If shErrorStatus = 1 Then
                    blnRetStatus = True
                End If
                daLookup = Nothing
                dsLookup = Nothing
            End Using

        Catch ex As Exception
            If dl.TestMode = True Then
                MessageBox.Show(ex.Message)
            End If
        End Try
        ' Close the connnection
        objConnection.Close()
        Return blnRetStatus

    End Function

    Public Shared Function GetNumberOfInvoicesForContract(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                                          ByVal blnCheckShipments As Boolean, _
                                                    Optional ByVal strInvoiceStatus As String = "") As Integer

        ' BUSINESS ROLE:
        ' To figure out the number of invoices (or shipments) related to the provided contract
        Dim shRetVal As Integer = 0

        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL = strSQL & " WHERE D.COMPANY = @CompanyCode" & vbCrLf
            If blnCheckShipments Then
                strSQL = strSQL & " AND D.DOCUMENT_TYPE = 'DS'" & vbCrLf
            Else
                strSQL = strSQL & " AND D.DOCUMENT_TYPE = 'SI'" & vbCrLf
            End If
            strSQL = strSQL & " AND D.REFERENCE_1 = @ContractNo" & vbCrLf
            ' The @InvoiceStatus parameter is added either way. It is only referenced when a
            ' status is given.
            If strInvoiceStatus <> "" Then
                strSQL = strSQL & " AND D.INVOICE_STATUS = @InvoiceStatus" & vbCrLf
            End If
            ' Invoices are filtered here on STATUS, not on INVOICE_STATUS.
            strSQL = strSQL & " AND D.STATUS <> 'ZZ'" & vbCrLf
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
            AddStringParameter(objcommand, "@ContractNo", strContractNo)
            AddStringParameter(objcommand, "@InvoiceStatus", strInvoiceStatus)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                shRetVal = dsLookup.Tables(0).Rows(0).Item(0)
            End If
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()

        Return shRetVal

    End Function

    ''' <summary>
    ''' True when SORD&lt;number&gt; exists for module "SA". Any other module value checks
    ''' PORD&lt;number&gt;.
    ''' </summary>
    Public Shared Function CheckOrderExists(ByVal dl As clsDatabaseLogon, ByVal strDocumentNo As String, _
                                            ByVal strModule As String) As Boolean
        ' BUSINESS ROLE:
        ' To see if the specific order (customer or supplier) exists on the system - still called document
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT 'x'" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL = strSQL & " WHERE D.COMPANY = @CompanyCode" & vbCrLf
            strSQL = strSQL & " AND D.DOCUMENT_NO = @DocumentNo" & vbCrLf
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
            If strModule = "SA" Then
                AddStringParameter(objcommand, "@DocumentNo", "SORD" & strDocumentNo)
            Else
                AddStringParameter(objcommand, "@DocumentNo", "PORD" & strDocumentNo)
            End If

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count > 0 Then
                blnRetVal = True
            End If
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Total quantity on one document. blnOuter sums OUTER_QTY with nulls as 0. Otherwise GR, DS,
    ''' CR and SR documents return the ordered QUANTITY when blnOrigQty is set, and
    ''' DELIVERED_QUANTITY otherwise. Every other type always returns QUANTITY.
    ''' </summary>
    Public Shared Function GetQuantityOnDocument(ByVal dl As clsDatabaseLogon, ByVal strDocumentNo As String, _
                                                 ByVal blnOuter As Boolean, ByVal blnOrigQty As Boolean) As Double
        ' BUSINESS ROLE:
        ' To get the 'aggregate' quantity on a document
        Dim dblQuantity As Double = 0
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String
        ' The query groups by document type, and a single document number has one type. TOP 1
        ' therefore does not change the result.
        If blnOrigQty Then
            strSQL = "SELECT TOP 1 D.DOCUMENT_TYPE," & vbCrLf
        Else
            strSQL = "SELECT D.DOCUMENT_TYPE," & vbCrLf
        End If
        If blnOuter Then
            strSQL = strSQL & " SUM(ISNULL(DI.OUTER_QTY,0))" & vbCrLf
        Else
            strSQL = strSQL & " SUM(DI.QUANTITY)," & vbCrLf
            strSQL = strSQL & " SUM(ISNULL(DI.DELIVERED_QUANTITY,0))" & vbCrLf
        End If
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
        strSQL = strSQL & " ON D.COMPANY = DI.COMPANY" & vbCrLf
        strSQL = strSQL & " AND D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
        strSQL = strSQL & " WHERE D.COMPANY = @CompanyCode" & vbCrLf
        strSQL = strSQL & " AND D.DOCUMENT_NO = @DocumentNo" & vbCrLf
        strSQL = strSQL & " GROUP BY D.DOCUMENT_TYPE"
        Dim strType As String
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CompanyCode", dl.CompanyCode)
        AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        ' We should probably check here it there are more than a single row!...
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            strType = drLookup(0)
            If blnOuter Then
                dblQuantity = drLookup(1)
            Else
                If strType <> "GR" AndAlso strType <> "DS" AndAlso strType <> "CR" AndAlso strType <> "SR" Then
                    dblQuantity = drLookup(1)
                Else
                    ' Make sure we are 'well defined' in what we are wanting!
                    If blnOrigQty Then
                        dblQuantity = drLookup(1)
                    Else
                        dblQuantity = drLookup(2)
                    End If
                End If
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dblQuantity

    End Function

    ''' <summary>
    ''' Reads INVOICE_STATUS or STATUS for a document number. It returns "" when the document is not
    ''' found or the number matches more than one row.
    ''' </summary>
    Public Shared Function GetDocumentStatus(ByVal dl As clsDatabaseLogon, ByVal strDocumentNo As String, _
                                                ByVal blnGetInvoiceStatus As Boolean) As String
        ' BUSINESS ROLE:
        ' To quickly get the document status of a document by document_no (invoice is default).
        Dim strStatus As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String
        If blnGetInvoiceStatus Then
            strSQL = "SELECT D.INVOICE_STATUS" & vbCrLf
        Else
            strSQL = "SELECT D.STATUS" & vbCrLf
        End If
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " WHERE D.DOCUMENT_NO = @DocumentNo"
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@DocumentNo", strDocumentNo)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")

        ' We should probably check here it there are more than a single row!...
        If dsLookup.Tables(0).Rows.Count = 1 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            ' A null status is reported as 'AV' for invoice status and 'UA' for document status,
            ' rather than as "".
            If drLookup.IsNull(0) Then
                If blnGetInvoiceStatus Then
                    strStatus = "AV"
                Else
                    strStatus = "UA"
                End If
            Else
                strStatus = drLookup(0)
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return strStatus

    End Function

    ''' <summary>
    ''' True when a DS (or SI) document for the contract holds the item with that replica sequence.
    ''' </summary>
    Public Shared Function ItemExistsOnInvoice(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                                ByVal blnCheckShipments As Boolean, _
                                                ByVal strItemID As String, ByVal intRIS As Integer) _
                                                As Boolean
        ' BUSINESS ROLE:
        ' Finds if a specific item exists upon an associated invoice or shipment.
        Dim blnRetVal As Boolean = False
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Setup the command object
        Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
        strSQL = strSQL & " INNER JOIN DSDBA.DOCUMENTS D" & vbCrLf
        strSQL = strSQL & " ON D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
        If blnCheckShipments Then
            strSQL = strSQL & " WHERE D.DOCUMENT_TYPE = 'DS'" & vbCrLf
        Else
            strSQL = strSQL & " WHERE D.DOCUMENT_TYPE = 'SI'" & vbCrLf
        End If
        strSQL = strSQL & " AND D.REFERENCE_1 = @ContractNo" & vbCrLf
        strSQL = strSQL & " AND DI.ITEM_ID = @ItemID" & vbCrLf
        strSQL = strSQL & " AND DI.REPLICA_ITEM_SEQ = " & intRIS
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@ContractNo", strContractNo)
        AddStringParameter(objcommand, "@ItemID", strItemID)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 1 Then
            If dsLookup.Tables(0).Rows(0).Item(0) > 0 Then
                blnRetVal = True
            End If
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Currency of the contract's SO, or its PO when blnPO is set. blnName returns the M_CURRENCY
    ''' title instead of the code. It falls back to the customer's or supplier's company code,
    ''' returns "" when nothing is found, and returns "UNKNOWN" on any error.
    ''' </summary>
    Public Shared Function GetContractCurrency(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                ByVal blnName As Boolean, Optional ByVal blnPO As Boolean = False) As String
        ' BUSINESS ROLE:
        ' Main lookup for the currency on a seafood contract (doc no 0001 SFSO00001)
        ' Note that we can, and do, get _two_ currencies out - the seller and supplier ones.
        ' We also have a version that just gets the ISO code to give the main title.
        ' In traditional SEA situations this will be the supplier
        ' In value only situations then either can be chosen the best currency.
        ' We also include a fall back based on the company of the customer or supplier.
        ' This will only ever happen if the sales contract currency is not saved on the system.
        Dim strCurr As String = ""
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            Dim strSQL As String

            ' We start off with the main sea based queries...
            If blnName Then
                strSQL = "SELECT [TITLE] " & vbCrLf
                strSQL = strSQL & " FROM SQSDBA.M_CURRENCY" & vbCrLf
                strSQL = strSQL & " WHERE CURRENCY =" & vbCrLf
                strSQL = strSQL & " (SELECT DOCUMENT_CURRENCY" & vbCrLf
            Else
                strSQL = "SELECT DOCUMENT_CURRENCY" & vbCrLf
            End If
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
            If blnPO Then
                strSQL = strSQL & " WHERE DOCUMENT_TYPE = 'PO'" & vbCrLf
            Else
                strSQL = strSQL & " WHERE DOCUMENT_TYPE = 'SO'" & vbCrLf
            End If
            strSQL = strSQL & " AND STATUS <> 'ZZ'" & vbCrLf
            strSQL = strSQL & " AND REFERENCE_1 = @ContractNo"
            If blnName Then
                strSQL = strSQL & ")"
            End If
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strContractNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            Dim drLookup As System.Data.DataRow
            ' Zero rows, including a currency with no M_CURRENCY entry, move on to the company
            ' fallback.
            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                strCurr = drLookup(0)
            Else
                ' Now the secondary queries...
                ' Note that for value only - this 'should' work just fine with no default needed
                ' as this should actually find a currency based on the supplier or customer
                ' choice (_one of the two_).
                strSQL = "SELECT COMPANY" & vbCrLf
                strSQL = strSQL & " FROM PCSDBA.STA_COMPANIES" & vbCrLf
                If blnPO Then
                    strSQL = strSQL & " WHERE CompanyID = (SELECT SupplierID" & vbCrLf
                Else
                    strSQL = strSQL & " WHERE CompanyID = (SELECT CustomerID" & vbCrLf
                End If
                strSQL = strSQL & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
                strSQL = strSQL & " WHERE ContractNumber = @ContractNo)"
                objcommand = New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
                AddStringParameter(objcommand, "@ContractNo", strContractNo)

                ' Setup the data adapter and dataset
                daLookup = New System.Data.SqlClient.SqlDataAdapter
                dsLookup = New System.Data.DataSet("dsLookup")
                daLookup.SelectCommand = objcommand

                ' Get the data...
                daLookup.Fill(dsLookup, "Lookup")
                If dsLookup.Tables(0).Rows.Count = 1 Then
                    drLookup = dsLookup.Tables(0).Rows(0)
                    strCurr = drLookup(0)
                    ' Only the "SEA_" part is removed, e.g. SEA_EUR gives EUR.
                    strCurr = strCurr.Replace("SEA_", "")
                End If
            End If

            ' Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing

        Catch
            strCurr = "UNKNOWN"
        End Try
        objConnection.Close()
        Return strCurr
    End Function

    ''' <summary>
    ''' Rate for a currency code, or 1 when the currency has no rate rows.
    ''' </summary>
    Public Shared Function GetRatePerGBP(ByVal dl As clsDatabaseLogon, ByVal strCurr As String) As Double
        ' BUSINESS ROLE:
        ' To get the current rate per Pound for a given ISO currency code.
        ' The number returned is actually the most recent exchangerate for a given currency - 
        ' ASSUMING THAT IT IS FOR GBP ITS ONE...
        Dim dbl As Double = 0
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT TOP 1 ExchangeRate" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_CURRENCYDETAIL" & vbCrLf
        strSQL = strSQL & " WHERE Currency = @CurrencyCode" & vbCrLf
        ' Descending MaturityDate with TOP 1 takes the most recent rate.
        strSQL = strSQL & " ORDER BY MaturityDate DESC"
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@CurrencyCode", strCurr)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count = 0 Then
            dbl = 1
        Else
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            dbl = drLookup(0)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dbl
    End Function

    ''' <summary>
    ''' Rate on the contract's lowest CurrencyDetailID. It is 1 when there is none and 0 on error.
    ''' </summary>
    Public Shared Function GetFirstRateForContract(ByVal dl As clsDatabaseLogon, ByVal strCon As String) As Double
        ' BUSINESS ROLE:
        ' To get the first rate for a sea_fish contract
        Dim dblExchangeRate As Double = 0
        Dim objConnection As New System.Data.SqlClient.SqlConnection

        ' setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT TOP 1 CurrencyDetailID," & vbCrLf
            strSQL = strSQL & " ExchangeRate" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_CURRENCYDETAIL" & vbCrLf
            strSQL = strSQL & " WHERE ContractNumber = @ContractNo" & vbCrLf
            strSQL = strSQL & " ORDER BY CurrencyDetailID"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strCon)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 0 Then
                dblExchangeRate = 1
            Else
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                dblExchangeRate = drLookup.Item("ExchangeRate")
            End If
            'Clean up our resources...

            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()

        Return dblExchangeRate

    End Function

    ''' <summary>
    ''' Credit insurance of the company's country, or 0 when the company or country is not found.
    ''' </summary>
    Public Shared Function GetCountryCreditInsurance(ByVal dl As clsDatabaseLogon, ByVal lngCustomerID As Long) As Double
        ' BUSINESS ROLE:
        ' To get the country's credit insurance as per that defined against the account country
        Dim dblCrediInsurance As Double = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT CT.CREDITINSURANCE" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_COMPANIES CO" & vbCrLf
        strSQL = strSQL & " INNER JOIN PCSDBA.STA_COUNTRIES CT" & vbCrLf
        strSQL = strSQL & " ON CO.COUNTRY = CT.CountryID" & vbCrLf
        strSQL = strSQL & " WHERE CO.CompanyID = " & lngCustomerID
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            dblCrediInsurance = drLookup(0)
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dblCrediInsurance
    End Function

    ''' <summary>
    ''' Country name of the company, or "" when it is not found.
    ''' </summary>
    Public Shared Function GetAccountCountry(ByVal dl As clsDatabaseLogon, ByVal lngCustomerID As Long) As String
        ' BUSINESS ROLE:
        ' To get the account's country
        Dim strCountry As String = ""
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT CT.COUNTRYNAME" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_COMPANIES CO" & vbCrLf
        strSQL = strSQL & " INNER JOIN PCSDBA.STA_COUNTRIES CT" & vbCrLf
        strSQL = strSQL & " ON CO.COUNTRY = CT.CountryID" & vbCrLf
        strSQL = strSQL & " WHERE CO.CompanyID = " & lngCustomerID
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            strCountry = drLookup(0)
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return strCountry
    End Function

    Public Shared Function GetBankForCustomer(ByVal dl As clsDatabaseLogon, ByVal lngCustomerID As Long) As Integer
        ' BUSINESS ROLE:
        ' To get the id of the default bank account for a company.
        Dim intRetVal As Integer = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        ' A company with no bank gives 0.
        Dim strSQL As String = "SELECT ISNULL(BANKID,0)" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_COMPANIES" & vbCrLf
        strSQL = strSQL & " WHERE CompanyID = " & lngCustomerID
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            intRetVal = drLookup(0)
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return intRetVal
    End Function

    ''' <summary>
    ''' Other companies, whether active or not, whose name exactly matches either given name. It
    ''' returns Nothing, not an empty table, when there are none.
    ''' </summary>
    Public Shared Function GetDuplicateCompanies(ByVal dl As clsDatabaseLogon, ByVal strNamePSF As String, _
                                                 ByVal strNameSFT As String, ByVal intExcept As Integer) As DataTable
        ' BUSINESS ROLE:
        ' To get a grid to compare against duplicate companies
        ' All done to stop our list of customers from gathering duplicates
        ' We basically ship out a table containing the duplicate customers
        Dim dtbComp As DataTable = Nothing
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Clean tools for database searches...
        strNamePSF = strNamePSF.Replace("'", "''")
        strNameSFT = strNameSFT.Replace("'", "''")

        ' Firstly the 'real' company - Melnoro Sea Foods
        Dim strSQL As String = "SELECT CO.CompanyID," & vbCrLf
        strSQL = strSQL & " CT.CompanyType," & vbCrLf
        strSQL = strSQL & " CO.CompanyName," & vbCrLf
        strSQL = strSQL & " CO.COMPANY," & vbCrLf
        strSQL = strSQL & " CO.LEDGER," & vbCrLf
        strSQL = strSQL & " CO.ACCOUNT," & vbCrLf
        strSQL = strSQL & " CASE CO.ACTIVE WHEN 1 THEN 'Active' ELSE 'Inactive' END AS 'Status'" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_COMPANIES CO" & vbCrLf
        strSQL = strSQL & " INNER JOIN PCSDBA.STA_COMPANYTYPES CT" & vbCrLf
        strSQL = strSQL & " ON CT.CompanyTypeID = CO.CompanyType" & vbCrLf
        strSQL = strSQL & " WHERE (CO.Companyname = '" & strNamePSF & "'" & vbCrLf
        strSQL = strSQL & " OR CO.Companyname = '" & strNameSFT & "')" & vbCrLf
        ' intExcept keeps the company being edited from matching itself. Passing 0 for a new
        ' company presumably excludes nothing.
        strSQL = strSQL & " AND CO.CompanyID <> " & intExcept
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            dtbComp = dsLookup.Tables(0)
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dtbComp
    End Function

    ''' <summary>
    ''' First country id with that exact name, or 0.
    ''' </summary>
    Public Shared Function GetCountryFromName(ByVal dl As clsDatabaseLogon, ByVal strCountry As String) As _
                         Integer
        ' BUSINESS ROLE:
        ' To get the corresponding country id for a given country name
        Dim intRetVal As Integer = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT CountryID" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_COUNTRIES" & vbCrLf
        strSQL = strSQL & " WHERE COUNTRYNAME = @Country"
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objCommand, "@Country", strCountry)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            intRetVal = drLookup(0)
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return intRetVal

    End Function

    ''' <summary>
    ''' First port id with that exact name, or 0.
    ''' </summary>
    Public Shared Function GetPortFromName(ByVal dl As clsDatabaseLogon, ByVal strPort As String) As Integer
        ' BUSINESS ROLE:
        ' To get the corresponding port id for a given port name
        Dim intRetVal As Integer = 0
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT PortID" & vbCrLf
        strSQL = strSQL & " FROM PCSDBA.STA_PORTS" & vbCrLf
        strSQL = strSQL & " WHERE PORT = @Port"
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objCommand, "@Port", strPort)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            intRetVal = drLookup(0)
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return intRetVal

    End Function

    ''' <summary>
    ''' Latest rate changed strictly before now, divided by 100, e.g. 5.25 gives 0.0525. It returns
    ''' 0 when there is none.
    ''' </summary>
    Public Shared Function GetInterestRate(ByVal dl As clsDatabaseLogon, ByVal strCurrency As String) As Double
        ' BUSINESS ROLE:
        ' To retrieve the current interest rate for a given currency.
        ' Note that this routine retrieves the most recent rate of interest.
        ' It divides the rate by 100 to get the prefered form for calulations
        Dim dblRet As Double = 0
        Dim strSQL As String
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        Dim datNow As DateTime = DateTime.Now
        'get the interest rate per currrency
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        strSQL = "SELECT TOP 1 IRH.NEWRATE" & vbCrLf
        strSQL = strSQL & " FROM SQSDBA.M_CURRENCY AS CUR" & vbCrLf
        strSQL = strSQL & " INNER JOIN PCSDBA.STA_INTERESTRATEHISTORY AS IRH" & vbCrLf
        strSQL = strSQL & " ON CUR.CURRENCY = IRH.CURRENCY" & vbCrLf
        strSQL = strSQL & " WHERE IRH.DATEOFCHANGE < '" & ssSQLDateString(datNow) & "'" & vbCrLf
        strSQL = strSQL & " AND CUR.CURRENCY = @Currency" & vbCrLf
        strSQL = strSQL & " ORDER BY IRH.DATEOFCHANGE DESC"
        Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objCommand, "@Currency", strCurrency)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objCommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            dblRet = drLookup("NEWRATE") / 100
        End If
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return dblRet
    End Function

    Public Shared Function GetPrototypeFromTitle(ByVal dl As clsDatabaseLogon, ByVal strName As String, _
                                           ByVal strTrader As String) As String

        ' BUSINESS ROLE:
        ' To use the version 4 fish system to generically find a product based on its
        ' contract name and trader (var ency or category nested set code)
        ' Note - moved to new database as no equivalent table is currently
        ' available on STA_Seafoo - we anticipate one soon
        Dim strProduct As String = ""
        ' Above changed from DOCUMENTITEM as cannot run cross database r/s on tables
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
        Dim strSQL As String = "SELECT DISTINCT DOCUMENT_NO" & vbCrLf
        strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbCrLf
        strSQL = strSQL & " WHERE DOCUMENT_TITLE = @Title" & vbCrLf
        strSQL = strSQL & " AND STATUS <> 'ZZ'" & vbCrLf
        strSQL = strSQL & " AND REFERENCE_1 = @Trader"
        Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
        AddStringParameter(objcommand, "@Title", strName)
        AddStringParameter(objcommand, "@Trader", strTrader)

        ' Setup the data adapter and dataset
        Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
        Dim dsLookup As New System.Data.DataSet("dsLookup")
        daLookup.SelectCommand = objcommand

        ' Get the data...
        daLookup.Fill(dsLookup, "Lookup")
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
            strProduct = drLookup(0)
        End If

        ' Clean up our resources...
        daLookup = Nothing
        dsLookup = Nothing
        Finally
        objConnection.Close()
        End Try
        Return strProduct

    End Function

    ''' <summary>
    ''' Sum of cold-store charges for the contract and invoice. No charges gives a NULL sum, which
    ''' throws in the assignment and is caught, leaving 0.
    ''' </summary>
    Public Shared Function GetColdStoreCharges(ByVal dl As clsDatabaseLogon, _
                                               ByVal strContract As String, ByVal strInvoice As String) _
                                             As Double
        ' BUSINESS ROLE:
        ' To return the total storage charges from our new cold store data table
        Dim dblColdStore As Double = 0.0
        Dim objConnection As New System.Data.SqlClient.SqlConnection


        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT SUM(CHARGEVALUE)" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_COLDSTORECHARGES" & vbCrLf
            strSQL = strSQL & " WHERE ContractNumber = @ContractNo" & vbCrLf
            strSQL = strSQL & " AND InvoiceNumber = @InvoiceNo"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@ContractNo", strContract)
            AddStringParameter(objcommand, "@InvoiceNo", strInvoice)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                dblColdStore = dsLookup.Tables(0).Rows(0).Item(0)
            End If
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()

        Return dblColdStore
    End Function

    ''' <summary>
    ''' Earliest row of type 'Payment' for the invoice number, or Nothing when there is none. The
    ''' LEFT JOIN does not filter the rows.
    ''' </summary>
    Public Shared Function GetPaymentDate(ByVal dl As clsDatabaseLogon, ByVal strInvoiceNo As String) As Date
        ' BUSINESS ROLE:
        ' to get the date of the first payment of a given invoice
        Dim dtePaymentDate As Date = Nothing
        Dim strSQL As String
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        Dim datNow As DateTime = DateTime.Now
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try
            strSQL = "SELECT TOP 1 P.PAYMENTDATE" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_PAYMENTS AS P" & vbCrLf
            strSQL = strSQL & " LEFT JOIN PCSDBA.STA_INVOICES AS I" & vbCrLf
            strSQL = strSQL & " ON P.PAYMENTID = I.PAYMENTID " & vbCrLf
            strSQL = strSQL & " WHERE P.INVOICENUMBER = @InvoiceNo" & vbCrLf
            strSQL = strSQL & " AND P.PAYMENTTYPE = 'Payment'" & vbCrLf
            strSQL = strSQL & " ORDER BY P.PAYMENTDATE"
            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objCommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objCommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                dtePaymentDate = drLookup("PaymentDate")
            End If
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return dtePaymentDate

    End Function

    ''' <summary>
    ''' Insurance value of the invoice's container. It gives 0 when there is no container, more than
    ''' one row, a null value or an error.
    ''' </summary>
    Public Shared Function GetInsuranceValue(ByVal dl As clsDatabaseLogon, ByVal strInvoiceNo As String) As Double
        ' BUSINESS ROLE:
        ' To return the container insurance value for a given invoice
        Dim dbl As Double = 0
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString

        objConnection.Open()
        Try
            Dim strSQL As String = "SELECT InsValue" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_CONTAINERS C" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
            strSQL = strSQL & " ON I.CONTAINERID = C.CONTAINERID" & vbCrLf
            strSQL = strSQL & " WHERE I.INVOICENUMBER = @InvoiceNo"

            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objCommand, "@InvoiceNo", strInvoiceNo)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objCommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                dbl = drLookup("InsValue")
            End If
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()
        Return dbl

    End Function

    ''' <summary>
    ''' Latest rate changed strictly before strFirstDate. Unlike the one-argument overload, the rate
    ''' is returned as stored, without dividing by 100.
    ''' </summary>
    Public Shared Function GetInterestRate(ByVal dl As clsDatabaseLogon, ByVal strProfitCurrency As String, _
                                           ByVal strFirstDate As String) As Double
        ' BUSINESS ROLE:
        ' To simply return the interest for a given day....
        ' Date is SQL ready
        Dim dbl As Double = 0
        Dim objConnection As New System.Data.SqlClient.SqlConnection


        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT TOP 1 IRH.DATEOFCHANGE," & vbCrLf
            strSQL = strSQL & " IRH.NEWRATE," & vbCrLf
            strSQL = strSQL & " CUR.CURRENCY" & vbCrLf
            strSQL = strSQL & " FROM SQSDBA.M_CURRENCY AS CUR" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.STA_INTERESTRATEHISTORY AS IRH" & vbCrLf
            strSQL = strSQL & " ON CUR.CURRENCY = IRH.CURRENCY" & vbCrLf
            strSQL = strSQL & " WHERE IRH.DATEOFCHANGE < @FirstDate" & vbCrLf
            strSQL = strSQL & " AND CUR.CURRENCY = @Currency" & vbCrLf
            strSQL = strSQL & " ORDER BY IRH.DATEOFCHANGE DESC"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@FirstDate", strFirstDate)
            AddStringParameter(objcommand, "@Currency", strProfitCurrency)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)
                dbl = drLookup("NewRate")
            End If
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()

        Return dbl
    End Function

    Public Shared Function GetInterestRates(ByVal dl As clsDatabaseLogon, ByVal strProfitCurrency As String, _
                                              ByVal strFirstDate As String, ByVal strLastDate As String) _
                                              As DataSet
        ' BUSINESS ROLE:
        ' To simply return the changes of interest between two SQL ready dates....
        Dim dblIntDS As DataSet = Nothing
        Dim objConnection As New System.Data.SqlClient.SqlConnection


        ' Setup the connection to the database.
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT IRH.DATEOFCHANGE," & vbCrLf
            strSQL = strSQL & " IRH.NEWRATE," & vbCrLf
            strSQL = strSQL & " CUR.CURRENCY" & vbCrLf
            strSQL = strSQL & " FROM SQSDBA.M_CURRENCY AS CUR" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.STA_INTERESTRATEHISTORY AS IRH" & vbCrLf
            strSQL = strSQL & " ON CUR.CURRENCY = IRH.CURRENCY" & vbCrLf
            ' Both ends of the range are included, and the rows are in date order.
            strSQL = strSQL & " WHERE IRH.DATEOFCHANGE >= @FirstDate" & vbCrLf
            strSQL = strSQL & " AND IRH.DATEOFCHANGE <= @LastDate" & vbCrLf
            strSQL = strSQL & " AND CUR.CURRENCY = @Currency" & vbCrLf
            strSQL = strSQL & " ORDER BY IRH.DATEOFCHANGE"
            Dim objcommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)
            AddStringParameter(objcommand, "@FirstDate", strFirstDate)
            AddStringParameter(objcommand, "@LastDate", strLastDate)
            AddStringParameter(objcommand, "@Currency", strProfitCurrency)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objcommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count > 0 Then
                dblIntDS = dsLookup
            End If
            'Clean up our resources...
            daLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception

        End Try
        objConnection.Close()

        Return dblIntDS
    End Function

    ''' <summary>
    ''' Sector for a customer. A customer-level entry wins, then a country-level entry for the
    ''' customer's country, then strDefaultValue.
    ''' </summary>
    Public Shared Function GetDefaultSectorForContract(ByVal dl As clsDatabaseLogon, _
                                                       ByVal intCustomerID As Integer, _
                                                       ByVal strDefaultValue As String) _
                                               As String
        ' BUSINESS ROLE:
        ' To get the default sector for a company - it looks at both company and country level things...
        Dim strSector As String = ""


        ' Setup the connection to the database.
        Dim objConnection As New System.Data.SqlClient.SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()

        Try
            ' Setup the command object
            Dim strSQL As String = "SELECT ISNULL((SELECT REPORT_INDEX_VALUE_CODE" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.D_REPORT_INDEX_ITEMS" & vbCrLf
            strSQL = strSQL & " WHERE REPORT_INDEX_ITEM_TYPE = 'CUSTOMER'" & vbCrLf
            strSQL = strSQL & " AND REPORT_INDEX_ITEM_RECID = " & intCustomerID & "),'')" & vbCrLf
            strSQL = strSQL & " UNION ALL" & vbCrLf
            strSQL = strSQL & " SELECT ISNULL((SELECT REPORT_INDEX_VALUE_CODE--, *" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.D_REPORT_INDEX_ITEMS" & vbCrLf
            strSQL = strSQL & " WHERE REPORT_INDEX_ITEM_TYPE = 'COUNTRY'" & vbCrLf
            strSQL = strSQL & " AND REPORT_INDEX_ITEM_RECID = (SELECT Country" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.STA_COMPANIES" & vbCrLf
            strSQL = strSQL & " WHERE CompanyID = " & intCustomerID & ")),'')"
            Dim objCommand As New System.Data.SqlClient.SqlCommand(strSQL, objConnection)

            ' Setup the data adapter and dataset
            Dim daLookup As New System.Data.SqlClient.SqlDataAdapter
            Dim dsLookup As New System.Data.DataSet("dsLookup")
            daLookup.SelectCommand = objCommand

            ' Get the data...
            daLookup.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count > 0 Then
                Dim drLookup As System.Data.DataRow = dsLookup.Tables(0).Rows(0)

                ' Check if there is a value at company level, else get it from country level.
                If drLookup(0) <> "" Then
                    strSector = drLookup(0)
                Else
                    drLookup = dsLookup.Tables(0).Rows(1)
                    If drLookup(0) <> "" Then
                        strSector = drLookup(0)
                    End If
                End If
            End If

            'Clean up our resources...            
            daLookup = Nothing
            dsLookup = Nothing

        Catch ex As Exception

        End Try

        ' Close the connection.
        objConnection.Close()

        ' This also covers errors, since the Catch leaves strSector empty.
        If strSector = "" Then ' default value
            strSector = strDefaultValue
        End If

        Return strSector

    End Function

#End Region

End Class
