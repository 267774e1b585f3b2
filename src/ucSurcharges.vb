' Shows, recalculates and saves the surcharge lines of a contract, invoice, recharge, estimate or
' price in a grid, and changes its behaviour by a mode string. The caller sets the logon, the mode
' and the document numbers that mode needs, then calls SetMode. SetMode lays out the grid columns
' and menu items and loads the sales value, purchase value and exchange rate from the linked
' documents. PopulateSurcharges then runs a query built by clsSurcharges and fills the grid,
' turning each stored amount or percentage into a calculated value from those loaded figures and
' colouring the cell it came from green. SaveSurcharges reads that green mark back to choose which
' field of each record to write, and the context-menu handlers delete or show single surcharges.
Imports System.Data.SqlClient
Imports Melnoro.Common.clsGlobals
Imports PEx.Common
Imports PEx.Net

''' <summary>
''' The modes handled are "Contract", "Invoice", "Recharge", "Estimate", "EstimateFromInvoice" and
''' "Price", matched as exact strings. Any other text falls through every Select Case, so SetMode
''' applies only its default layout, PopulateSurcharges builds no query, and saving and deleting do
''' nothing.
''' </summary>
Public Class ucSurcharges

#Region "Class Variables"

    ''' <summary>
    ''' Supplies the connection string, company code, message-box caption and error log file to
    ''' every database call and message here, so DatabaseLogon must be set before SetMode or any
    ''' other method runs.
    ''' </summary>
    Private mdl As clsDatabaseLogon
    ''' <summary>
    ''' Read by every Select Case in the control; it is only a stored string, so changing it takes
    ''' effect for layout and loaded values only after SetMode is called again.
    ''' </summary>
    Private mstrDataMode As String
    ''' <summary>
    ''' Used to find the sales and purchase orders in Contract mode, the estimate documents in
    ''' EstimateFromInvoice mode, and as the key of contract and actual surcharge records.
    ''' </summary>
    Private mstrContractNo As String
    ''' <summary>
    ''' Used to load invoice values and to key document surcharges; Invoice, Recharge and delete
    ''' code expect it in the form SFSI followed by digits.
    ''' </summary>
    Private mstrInvoiceNo As String
    ''' <summary>
    ''' Passed to clsSurcharges only when the non-P&amp;L Invoice or Recharge query is built.
    ''' </summary>
    Private mblnPurchaseInvoiceMode As Boolean
    ''' <summary>
    ''' Read by the Estimate branches; PopulateSurcharges overwrites it in EstimateFromInvoice mode
    ''' from the first returned row.
    ''' </summary>
    Private mstrEstimateNo As String
    ''' <summary>
    ''' Set by SetMode. When True the grid shows stored actual values instead of values derived from
    ''' percentages, and SaveSurcharges writes actual-surcharge records instead of contract or
    ''' document surcharges.
    ''' </summary>
    Private mblnPandL As Boolean
    ''' <summary>
    ''' Read only in Estimate mode. When True every surcharge is listed with a calculated value of
    ''' 0, and only the column the user should fill is marked green.
    ''' </summary>
    Private mblnGetAll As Boolean
    ''' <summary>
    ''' Filled only by the Contract branch of SetMode, from the sales order's currency; in other
    ''' modes ProfitCurrency returns whatever an earlier Contract call left here.
    ''' </summary>
    Private mstrProfitCurrency As String
    ''' <summary>
    ''' Cleared by every SetMode call and set only in Contract mode; PopulateSurcharges passes it to
    ''' GetContractMass for LEV surcharges.
    ''' </summary>
    Private mstrSalesOrderNo As String

    'grid constants
    Private mgcContractNo As Integer = 0
    ''' <summary>
    ''' Cell indexes into dgvData. They are used together with the designer column objects that
    ''' SetMode configures by name, so both must describe the same column order. Index 0 is the
    ''' contract number, which lets SaveSurcharges treat a found column of 0 as "no green cell".
    ''' </summary>
    Private mgcInvoiceNo As Integer = 1
    Private mgcSurchargeCode As Integer = 2
    Private mgcSurchargeName As Integer = 3
    Private mgcSurchargeValue As Integer = 4
    Private mgcSurchargePercentage As Integer = 5
    Private mgcSurchargePrice As Integer = 6
    Private mgcSurchargeQty As Integer = 7
    Private mgcCalculatedValue As Integer = 8
    Private mgcSurchargeLocked As Integer = 9
    Private mgcSurchargeDetail As Integer = 10

    ''' <summary>
    ''' Loaded by SetMode; the base amount for "PS" percentage surcharges in SetValueFromDatarow.
    ''' </summary>
    Private mdblSalesValue As Double
    ''' <summary>
    ''' Loaded by SetMode; the base amount for "PP" percentage surcharges.
    ''' </summary>
    Private mdblPurchaseValue As Double
    ''' <summary>
    ''' Divisor for "VP" and "PP" surcharges. Every SetMode branch that loads a rate replaces 0 with
    ''' 1, so those divisions stay finite. Price mode does not load a rate, but it never calls
    ''' SetValueFromDatarow.
    ''' </summary>
    Private mdblFXR As Double
    ''' <summary>
    ''' Percentage divisor, set to 100 by SetMode. For example, a stored 2.5 applied to a sales
    ''' value of 4000 gives 2.5 × 4000 / 100 = 100.00.
    ''' </summary>
    Private mintConversion As Integer

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Must run after DatabaseLogon, DataMode and the document numbers are set, and before
    ''' PopulateSurcharges, because it loads the sales value, purchase value, rate and sales order
    ''' number that the row calculations read. blngetAll matters only in Estimate mode.
    ''' </summary>
    Public Sub SetMode(ByVal blnPandL As Boolean, Optional ByVal blngetAll As Boolean = False)
        '******************************************
        Me.mblnPandL = blnPandL
        Me.mblnGetAll = blngetAll
        Select Case Me.mstrDataMode
            Case "Contract"
            Case "Invoice"
            Case "Estimate"
            Case "EstimateFromInvoice"
            Case "Recharge"
            Case "Price"
            Case Else
        End Select

        ' In P&L mode the calculated column holds stored actual amounts rather than derived ones,
        ' so its header is renamed.
        If Me.mblnPandL Then
            Me.colCalcValue.HeaderText = "Actual Value"
        End If
        ' Resets columns, Enabled flags and new-row adding to a common baseline on each call. Each
        ' mode branch below then only shows, unlocks, disables or hides what that mode needs.
        Me.colLocked.Visible = False
        Me.colDetail.Visible = False
        Me.colSurchargeCode.ReadOnly = True
        Me.colSurchargeName.ReadOnly = True
        Me.colContractNo.Visible = False
        Me.colInvoiceNo.Visible = False
        Me.colPrice.ReadOnly = True
        Me.colQty.ReadOnly = True
        Me.colPrice.Visible = False
        Me.colQty.Visible = False
        Me.colLSValue.ReadOnly = False
        Me.colPercentage.ReadOnly = False
        Me.colCalcValue.ReadOnly = True
        Me.colLSValue.Visible = False
        Me.colPercentage.Visible = False
        Me.cmsGridDelete.Enabled = True
        Me.cmsGridShowDetail.Enabled = True
        ' Users cannot append rows, so the grid only ever holds rows loaded by PopulateSurcharges,
        ' which keeps grid row numbers equal to query row numbers.
        Me.dgvData.AllowUserToAddRows = False
        ' Set here and nowhere else, so percentage surcharges calculate correctly only after
        ' SetMode has run.
        mintConversion = 100
        Me.mstrSalesOrderNo = ""

        Select Case Me.mstrDataMode
            ' Both the sales order and the purchase order are found through Reference1 set to the
            ' contract number. The sales order also gives the rate, the currency and the order
            ' number later used for the LEV mass lookup.
            Case "Contract"
                'get sales and purchase values
                Dim oIH As clsProactisDocument
                oIH = New clsProactisDocument
                oIH.ConnectString = Me.mdl.ConnectString
                oIH.Company = Me.mdl.CompanyCode
                oIH.Reference1 = Me.mstrContractNo
                oIH.Retrieve(True, "SO")
                Me.mdblSalesValue = CDbl(oIH.DocumentNetValue)
                Me.mdblFXR = CDbl(oIH.DocumentExchRate)
                Me.mstrProfitCurrency = oIH.DocumentCurrency
                ' Guards the divisions by the rate in SetValueFromDatarow.
                If Me.mdblFXR = 0 Then Me.mdblFXR = 1
                Me.mstrSalesOrderNo = oIH.DocumentNo
                oIH = Nothing

                oIH = New clsProactisDocument
                oIH.ConnectString = Me.mdl.ConnectString
                oIH.Company = Me.mdl.CompanyCode
                oIH.Reference1 = Me.mstrContractNo
                oIH.Retrieve(True, "PO")
                Me.mdblPurchaseValue = CDbl(oIH.DocumentNetValue)
                oIH = Nothing

                ' cmsGridShowDetail_Click sets no document label or number for Contract mode, so
                ' the menu item is disabled here.
                Me.cmsGridShowDetail.Enabled = False
                ' P&L contract rows show an editable actual value and a lock flag. Otherwise the
                ' value and percentage columns are shown for the planned surcharge.
                If Me.mblnPandL Then
                    Me.colCalcValue.ReadOnly = False
                    Me.colLocked.Visible = True
                Else
                    Me.colLSValue.Visible = True
                    Me.colPercentage.Visible = True
                End If
            ' The sales value and rate come from the document whose number is the invoice number.
            ' The purchase value comes from AmountSupplierPaid on the clsSTAInvoice record with
            ' the same invoice number.
            Case "Invoice", "Recharge"
                'get sales and purchase values
                Dim oIH As clsProactisDocument
                oIH = New clsProactisDocument
                oIH.ConnectString = Me.mdl.ConnectString
                oIH.Company = Me.mdl.CompanyCode
                oIH.DocumentNo = Me.mstrInvoiceNo
                oIH.Retrieve(False, "")
                Me.mdblSalesValue = CDbl(oIH.DocumentNetValue)
                Me.mdblFXR = CDbl(oIH.DocumentExchRate)
                If Me.mdblFXR = 0 Then Me.mdblFXR = 1
                oIH = Nothing

                Dim oIH1 As New clsSTAInvoice
                oIH1.ConnectString = Me.mdl.ConnectString
                oIH1.InvoiceNumber = Me.mstrInvoiceNo
                oIH1.RetrieveByInvoiceNoOrID(False)
                Me.mdblPurchaseValue = oIH1.AmountSupplierPaid
                oIH1 = Nothing

                ' In P&L mode the delete and detail menu items are hidden rather than disabled,
                ' and the calculated column is opened for editing actual values.
                If Me.mblnPandL Then
                    Me.colCalcValue.ReadOnly = False
                    Me.cmsGridDelete.Visible = False
                    Me.cmsGridShowDetail.Visible = False
                Else
                    Me.colLSValue.Visible = True
                    Me.colPercentage.Visible = True
                End If
                ' Only Recharge rows carry free detail text, which PopulateSurcharges shows in
                ' this column and SaveSurcharges writes back.
                If Me.mstrDataMode = "Recharge" Then
                    Me.colDetail.Visible = True
                End If
            Case "Estimate"
                ' An estimate with no number yet has no documents to read, so both bases are zero
                ' and the rate is 1; percentage surcharges then calculate to 0.00.
                If Me.mstrEstimateNo = "" Then
                    Me.mdblSalesValue = 0
                    Me.mdblPurchaseValue = 0
                    Me.mdblFXR = 1
                Else
                    'get sales value and rate from the estimate, purchase value from its paired purchase estimate
                    Dim oIH As New clsProactisDocument
                    oIH.ConnectString = Me.mdl.ConnectString
                    oIH.Company = Me.mdl.CompanyCode
                    oIH.DocumentNo = Me.mstrEstimateNo
                    oIH.Retrieve(False, "")
                    Me.mdblSalesValue = CDbl(oIH.DocumentNetValue)
                    Me.mdblFXR = CDbl(oIH.DocumentExchRate)
                    If Me.mdblFXR = 0 Then Me.mdblFXR = 1
                    oIH = New clsProactisDocument
                    oIH.ConnectString = Me.mdl.ConnectString
                    oIH.Company = Me.mdl.CompanyCode
                    ' The paired document number is the estimate number with SFES replaced by
                    ' SFEP, so SFES000123 is looked up as SFEP000123.
                    oIH.DocumentNo = Replace(Me.mstrEstimateNo, "SFES", "SFEP")
                    oIH.Retrieve(False, "")
                    Me.mdblPurchaseValue = CDbl(oIH.DocumentNetValue)
                    oIH = Nothing
                End If
                ' Estimates expose value, percentage, price and quantity for editing. Delete is
                ' disabled because cmsGridDelete_Click has no Estimate handling.
                Me.colLSValue.Visible = True
                Me.colPercentage.Visible = True
                Me.colPrice.ReadOnly = False
                Me.colQty.ReadOnly = False
                Me.colPrice.Visible = True
                Me.colQty.Visible = True
                Me.cmsGridDelete.Enabled = False
            ' clsEstimate finds the purchase and sales documents from the contract number alone. A
            ' missing document gives a zero base, and a missing sales document also gives a rate
            ' of 1.
            Case "EstimateFromInvoice"
                'get sales and purchase values. Do not allow a new or edited value on existing surcharge 
                Dim oEst As New clsEstimate
                Dim oIH As clsProactisDocument
                oEst.ContractNo = Me.mstrContractNo
                oIH = oEst.GetPurchaseDocument(Me.mdl)
                If oIH Is Nothing Then
                    Me.mdblPurchaseValue = 0
                Else
                    Me.mdblPurchaseValue = CDbl(oIH.DocumentNetValue)
                End If
                oIH = oEst.GetSalesDocument(Me.mdl)
                If oIH Is Nothing Then
                    Me.mdblSalesValue = 0
                    Me.mdblFXR = 1
                Else
                    Me.mdblSalesValue = CDbl(oIH.DocumentNetValue)
                    Me.mdblFXR = CDbl(oIH.DocumentExchRate)
                    If Me.mdblFXR = 0 Then Me.mdblFXR = 1
                End If
                oEst = Nothing
                oIH = Nothing

                ' In P&L mode the lock column is shown and both menu items are hidden. Otherwise
                ' only delete is disabled, since the delete handler does nothing for this mode.
                If Me.mblnPandL Then
                    Me.colLocked.Visible = True
                    Me.cmsGridDelete.Visible = False
                    Me.cmsGridShowDetail.Visible = False
                Else
                    Me.cmsGridDelete.Enabled = False
                End If
            ' Price mode loads no values. Only in P&L mode are the menu items hidden, because the
            ' delete handler and the detail handler both have no Price handling.
            Case "Price"
                If Me.mblnPandL Then
                    Me.cmsGridDelete.Visible = False
                    Me.cmsGridShowDetail.Visible = False
                End If
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' The result is the number of rows the query returned. It is taken before the rows are copied,
    ''' so it keeps that count even if copying stops partway, and it is 0 if the error comes before
    ''' the fill. The connection is opened before the Try, so a failure to open reaches the caller
    ''' instead of the error message below.
    ''' </summary>
    Public Function PopulateSurcharges() As Integer
        'returns count of surcharges which have a code in SURCHARGE_CODE and so can be transferred to detail

        Dim i As Integer = 0

        Dim dbConn As New SqlConnection
        Dim dbComm As SqlCommand
        Dim dbDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim strSQL As String = ""
        Dim sError As String
        Dim col As Int16
        dbConn.ConnectionString = Me.mdl.ConnectString
        dbConn.Open()

        Try
            ' Picks the query text. P&L mode reads actual surcharges for Contract, Invoice,
            ' Recharge and Price; otherwise planned surcharges come from the contract, the invoice
            ' document or the estimate. P&L Estimate, P&L EstimateFromInvoice, non-P&L Price and
            ' unknown modes set no query and leave strSQL empty.
            Select Case Me.mstrDataMode
                Case "Contract"
                    If Me.mblnPandL Then
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.ContractNo = Me.mstrContractNo
                        oSurcharge.InvoiceNo = Me.mstrInvoiceNo
                        strSQL = oSurcharge.GetActualSurchargesQuery("Contract")
                        oSurcharge = Nothing
                    Else
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.ContractNo = Me.mstrContractNo
                        strSQL = oSurcharge.GetContractSurchargesQuery(False)  'for sales or purchase surcharges depending on payer/payee tickboxes
                        oSurcharge = Nothing
                    End If
                Case "Invoice", "Recharge"
                    If Me.mblnPandL Then
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.ContractNo = Me.mstrContractNo
                        oSurcharge.InvoiceNo = Me.mstrInvoiceNo
                        strSQL = oSurcharge.GetActualSurchargesQuery("Invoice")
                        oSurcharge = Nothing
                    Else
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.InvoiceNo = Me.mstrInvoiceNo
                        oSurcharge.PurchaseInvoiceMode = Me.mblnPurchaseInvoiceMode
                        strSQL = oSurcharge.GetDocumentSurchargesQuery(Me.mstrDataMode)  'for sales or purchase surcharges depending on payer/payee tickboxes
                        'linked to purchase invoice
                        oSurcharge = Nothing
                    End If
                Case "EstimateFromInvoice"
                    If Me.mblnPandL Then
                    Else
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.InvoiceNo = Me.mstrInvoiceNo
                        strSQL = oSurcharge.GetDocumentSurchargesQuery("EstimateFromInvoice")  'for sales or purchase surcharges depending on payer/payee tickboxes
                        oSurcharge = Nothing
                    End If
                Case "Estimate"
                    If Me.mblnPandL Then
                    Else
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.EstimateNo = Me.mstrEstimateNo
                        ' With GetAll every surcharge is listed so the user can pick which to add;
                        ' without it only those already on the estimate are loaded, with their
                        ' values.
                        If Me.mblnGetAll Then
                            strSQL = oSurcharge.GetAllSurchargesQuery("Estimate")
                        Else
                            strSQL = oSurcharge.GetDocumentSurchargesQuery("Estimate")  'get only those in the estimate for editing
                        End If
                        oSurcharge = Nothing
                    End If
                Case "Price"
                    If Me.mblnPandL Then
                        Dim oSurcharge As clsSurcharges
                        oSurcharge = New clsSurcharges
                        oSurcharge.DatabaseLogon = Me.mdl
                        oSurcharge.ContractNo = Me.mstrContractNo
                        oSurcharge.InvoiceNo = Me.mstrInvoiceNo
                        strSQL = oSurcharge.GetActualSurchargesQuery("Price")
                        oSurcharge = Nothing
                    Else
                    End If
                Case Else
            End Select

            dbComm = New SqlCommand(strSQL, dbConn)
            dbDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            dbDataAdapter.SelectCommand = dbComm
            ' All rows are read into memory by one Fill before the grid is touched, so a query
            ' error leaves the previous grid contents in place.
            dbDataAdapter.Fill(dsLookup, "Lookup")

            ' Clearing first makes grid row col the same record as query row col, which the loop
            ' below relies on when it adds a row and then addresses it by that index.
            Me.dgvData.Rows.Clear()
            With Me.dgvData
                Dim dr As DataRow
                Dim dblValue As Double
                Dim intDataCol As Integer

                i = dsLookup.Tables(0).Rows.Count()
                For col = 0 To dsLookup.Tables(0).Rows.Count() - 1
                    dr = dsLookup.Tables(0).Rows.Item(col)
                    .Rows.Add()
                    .Rows.Item(col).Height = 18  'P-Ex Pro version
                    Select Case Me.mstrDataMode
                        Case "Contract"
                            .Rows(col).Cells(Me.mgcContractNo).Value = dr("ContractNumber")
                            .Rows(col).Cells(Me.mgcSurchargeCode).Value = dr("SURCHARGE_CODE")
                            .Rows(col).Cells(Me.mgcSurchargeName).Value = dr("SURCHARGE_NAME")
                            ' Actual values are shown as stored, formatted to two decimals;
                            ' nothing is recalculated in P&L mode.
                            If Me.mblnPandL Then
                                .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dr("ACTUAL_VALUE"), "0.00")
                                .Rows(col).Cells(Me.mgcSurchargeLocked).Value = dr("SURCHARGE_LOCKED")
                            Else
                                .Rows(col).Cells(Me.mgcSurchargeValue).Value = Format(dr("SURCHARGE_VALUE"), "0.00")
                                .Rows(col).Cells(Me.mgcSurchargePercentage).Value = Format(dr("SURCHARGE_PERCENTAGE"), "0.0000")

                                intDataCol = 0
                                ' LEV surcharges are charged on contract mass instead of by their
                                ' application code: percentage × mass / 100, so 0.5 with a mass of
                                ' 2000 gives 10.00. Index 5 is the same column as
                                ' mgcSurchargePercentage, so the percentage cell is marked as the
                                ' save source.
                                If dr("SURCHARGE_CODE") = "LEV" Then
                                    intDataCol = 5
                                    dblValue = dr("SURCHARGE_PERCENTAGE") * Melnoro.Common.clsLookups.GetContractMass(Me.mdl, Me.mstrSalesOrderNo) / 100
                                Else
                                    dblValue = SetValueFromDatarow(dr, intDataCol)
                                End If

                                .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dblValue, "0.00")
                                ' The green back colour records whether the value or the
                                ' percentage cell produced the calculated amount. SaveSurcharges
                                ' finds the field to write by this colour, so a row with no green
                                ' cell cannot be saved in Contract, Invoice or Recharge mode.
                                If intDataCol > 0 Then .Rows(col).Cells(intDataCol).Style.BackColor = Color.LightGreen
                            End If
                        Case "Invoice", "Recharge"
                            .Rows(col).Cells(Me.mgcSurchargeCode).Value = dr("SURCHARGE_CODE")
                            .Rows(col).Cells(Me.mgcSurchargeName).Value = dr("SURCHARGE_NAME")
                            If Me.mblnPandL Then
                                .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dr("ACTUAL_VALUE"), "0.00")
                                .Rows(col).Cells(Me.mgcSurchargeLocked).Value = dr("SURCHARGE_LOCKED")
                            Else
                                .Rows(col).Cells(Me.mgcSurchargeValue).Value = Format(dr("SURCHARGE_VALUE"), "0.00")
                                .Rows(col).Cells(Me.mgcSurchargePercentage).Value = Format(dr("SURCHARGE_PERCENTAGE"), "0.0000")
                                ' Price and quantity are shown only for sales invoices; Recharge
                                ' rows leave these cells empty.
                                If Me.mstrDataMode = "Invoice" Then
                                    .Rows(col).Cells(Me.mgcSurchargePrice).Value = Format(dr("SURCHARGE_PRICE"), "0.00")
                                    .Rows(col).Cells(Me.mgcSurchargeQty).Value = Format(dr("SURCHARGE_QUANTITY"), "0")
                                End If

                                intDataCol = 0
                                dblValue = SetValueFromDatarow(dr, intDataCol)
                                .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dblValue, "0.00")
                                If intDataCol > 0 Then .Rows(col).Cells(intDataCol).Style.BackColor = Color.LightGreen
                            End If
                            If Me.mstrDataMode = "Recharge" Then
                                .Rows(col).Cells(Me.mgcSurchargeDetail).Value = dr("SURCHARGE_DETAIL")
                            End If
                        Case "EstimateFromInvoice"
                            ' The estimate number is taken from the first row's DOCUMENT_NO and
                            ' replaces whatever EstimateNo held; with no rows it stays unchanged.
                            ' These rows get no green cell because nothing is saved in this mode.
                            If col = 0 Then Me.mstrEstimateNo = dr("DOCUMENT_NO")
                            .Rows(col).Cells(Me.mgcSurchargeCode).Value = dr("SURCHARGE_CODE")
                            .Rows(col).Cells(Me.mgcSurchargeName).Value = dr("SURCHARGE_NAME")

                            intDataCol = 0
                            dblValue = SetValueFromDatarow(dr, intDataCol)
                            .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dblValue, "0.00")
                        Case "Estimate"
                            .Rows(col).Cells(Me.mgcSurchargeCode).Value = dr("SURCHARGE_CODE")
                            .Rows(col).Cells(Me.mgcSurchargeName).Value = dr("SURCHARGE_NAME")

                            intDataCol = 0
                            ' GetAll rows have no stored values to calculate from, so the
                            ' calculated value is 0 and only the column to fill is marked.
                            If Me.mblnGetAll Then
                                SetOptionsAndDefaultsFromDatarow(dr, intDataCol)
                                dblValue = 0
                            Else
                                dblValue = SetValueFromDatarow(dr, intDataCol)
                            End If
                            .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dblValue, "0.00")
                            If intDataCol > 0 Then .Rows(col).Cells(intDataCol).Style.BackColor = Color.LightGreen
                        Case "Price"
                            .Rows(col).Cells(Me.mgcSurchargeCode).Value = dr("SURCHARGE_CODE")
                            .Rows(col).Cells(Me.mgcSurchargeName).Value = dr("SURCHARGE_NAME")
                            If Me.mblnPandL Then
                                .Rows(col).Cells(Me.mgcCalculatedValue).Value = Format(dr("ACTUAL_VALUE"), "0.00")
                            Else
                            End If
                        Case Else
                    End Select
                Next

                ' Alignment is applied after the loop, so it holds even when no rows were loaded.
                .Columns(Me.mgcCalculatedValue).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                .Columns(Me.mgcCalculatedValue).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End With
            dbDataAdapter = Nothing
            dsLookup = Nothing

        Catch ex As Exception
            ' The message is shown and the same text, prefixed with the date and version, is
            ' appended to the error log. The method then carries on to style the grid, close the
            ' connection and return i.
            sError = ex.Message & ":" & vbNewLine & vbNewLine _
                   & ssStrings.ssStackTraceLastEntry(ex.StackTrace)
            MessageBox.Show("An Error occurred populating the surcharges:" & vbNewLine & sError, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
            sError = Format(Date.Today, "dd/MM/yy") & " " _
                   & "(version " & Me.mdl.AppAndVersion(4) & ") Error in ucSurcharges|PopulateSurcharges: " _
                   & sError
            ssLogFiles.AddToFile(Me.mdl.ErrorLogFile, sError)
        End Try

        ' Runs after the Try on both the normal and the error path, so the grid is styled even
        ' when loading failed.
        ssControls.SetGridStyle(dgvData, 12, 21, 0, False, False, 0, 0)

        ' Reached on both paths through the Try; the same connection is used only by this method
        ' and is not kept between calls.
        dbConn.Close()
        Return i

    End Function

    ''' <summary>
    ''' Starts as True and becomes False only when ssControls.TestTextInGrid returns 0 while
    ''' searching the code column for strSurchargeCode. blnPartial is passed through unchanged, so
    ''' the matching rule is whatever that helper applies.
    ''' </summary>
    Public Function GridContainsSurcharge(ByVal strSurchargeCode As String, Optional ByVal blnPartial As Boolean = False) As Boolean

        GridContainsSurcharge = True
        If ssControls.TestTextInGrid(dgvData, mgcSurchargeCode, strSurchargeCode, blnPartial) = 0 Then
            GridContainsSurcharge = False
        End If

    End Function

    ''' <summary>
    ''' Writes each grid row back to the database, one record at a time, with no transaction. In
    ''' P&amp;L mode every row becomes an actual surcharge. Otherwise only Contract, Invoice and
    ''' Recharge rows are saved. True only means the loop finished: failures on single rows are
    ''' reported by message box, not by the return value. An error that stops the loop is shown and
    ''' gives False.
    ''' </summary>
    Public Function SaveSurcharges() As Boolean
        ' Starts False so that only a run that leaves the Try normally returns True.
        SaveSurcharges = False

        Dim dblDefault As Double
        Dim intDefault As Integer
        Dim i As Integer
        Dim intCol As Integer
        Dim intValueCol As Integer
        Dim strSurcharge As String
        Dim sUserText As String = ""

        Try
            '******************************************
            If Me.mblnPandL Then
                ' Every row is saved, taking the amount from the calculated column and the lock
                ' flag from the lock column; no green-cell lookup is needed in P&L mode.
                For i = 0 To Me.dgvData.Rows.Count - 1
                    strSurcharge = ssControls.GetValueFromCellAsString(dgvData.Rows.Item(i).Cells(mgcSurchargeCode))
                    dblDefault = ssControls.GetValueFromCellAsDouble(dgvData.Rows.Item(i).Cells(mgcCalculatedValue), False)
                    intDefault = ssControls.GetValueFromCellAsInteger(dgvData.Rows.Item(i).Cells(mgcSurchargeLocked))

                    Dim oACS As New clsSTASurchargeActual
                    oACS.ConnectString = Me.mdl.ConnectString
                    oACS.ContractNumber = Me.mstrContractNo
                    oACS.InvoiceNumber = Me.mstrInvoiceNo
                    oACS.SurchargeCode = strSurcharge
                    oACS.ActualValue = dblDefault
                    ' Only Contract mode keeps the grid's lock flag; in every other mode the
                    ' actual record is stored unlocked.
                    If Me.mstrDataMode = "Contract" Then
                        oACS.SurchargeLocked = intDefault
                    Else
                        oACS.SurchargeLocked = False
                    End If

                    Dim blnSave As Boolean = False
                    ' Zero-value rule: a zero for a record that already exists asks whether to
                    ' delete it, and answering No saves it as zero. A zero with no stored record
                    ' asks whether to create it. A non-zero value is always saved. The contract
                    ' and document branches below repeat the same rule.
                    If dblDefault = 0 Then
                        If oACS.Retrieve() Then
                            If MessageBox.Show("Surcharge code " & strSurcharge & " is zero value. Delete it?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                ' A Delete result of 0 is treated as failure and shown with the
                                ' object's ErrorMessage; the loop then moves on to the next row.
                                If oACS.Delete() = 0 Then
                                    MessageBox.Show("Error deleting actual surcharge:" & vbNewLine & oACS.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End If
                            Else
                                oACS.ActualValue = dblDefault
                                blnSave = True  'allow zero value surcharge to be saved
                            End If
                        Else
                            If MessageBox.Show("Save actual surcharge code " & strSurcharge & " with zero value?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                blnSave = True  'allow zero value surcharge to be saved
                            End If
                        End If
                    Else
                        blnSave = True
                    End If

                    If blnSave Then
                        ' For actual surcharges a Save result of 0 means failure. The contract
                        ' branch tests for an empty string and the document branch for False,
                        ' following what each class returns.
                        If oACS.Save() = 0 Then
                            MessageBox.Show("Error saving actual surcharge:" & vbNewLine & oACS.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        End If
                    End If

                    oACS = Nothing
                Next
            Else
                Select Case Me.mstrDataMode
                    Case "Contract"
                        For i = 0 To Me.dgvData.Rows.Count - 1
                            strSurcharge = ssControls.GetValueFromCellAsString(dgvData.Rows.Item(i).Cells(mgcSurchargeCode))
                            'columns for value or percentage
                            intValueCol = 0
                            ' Scans every cell of the row for the green mark set by
                            ' PopulateSurcharges. If more than one cell is green the last one
                            ' wins, and 0 means none because column 0 is never marked.
                            For intCol = 0 To Me.dgvData.Columns.Count - 1
                                If dgvData.Rows.Item(i).Cells(intCol).Style.BackColor = Color.LightGreen Then
                                    intValueCol = intCol 'is the col no of v or %.
                                Else
                                End If
                            Next
                            If intValueCol = 0 Then
                                MessageBox.Show("Error determining which type of value to add!", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Else
                                dblDefault = ssControls.GetValueFromCellAsDouble(dgvData.Rows.Item(i).Cells(intValueCol), False)
                                Dim oSCO As clsSTASurchargeContract
                                oSCO = New clsSTASurchargeContract
                                oSCO.ConnectString = Me.mdl.ConnectString
                                oSCO.ContractNumber = Me.mstrContractNo
                                oSCO.SurchargeCode = strSurcharge
                                ' Both fields are zeroed first, so the record holds only the value
                                ' or the percentage chosen by the green column, never both.
                                oSCO.SurchargePercentage = 0
                                oSCO.SurchargeValue = 0

                                Select Case intValueCol
                                    Case mgcSurchargeValue
                                        oSCO.SurchargeValue = dblDefault
                                    Case mgcSurchargePercentage
                                        oSCO.SurchargePercentage = dblDefault
                                    Case Else
                                        MessageBox.Show("Can't decide how to save surcharge value!", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End Select

                                Dim blnSave As Boolean = False
                                If dblDefault = 0 Then
                                    If oSCO.Retrieve() Then
                                        If MessageBox.Show("Surcharge code " & strSurcharge & " is zero value. Delete it?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                            If oSCO.Delete() = 0 Then
                                                MessageBox.Show("Error deleting contract surcharge:" & vbNewLine & oSCO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                            End If
                                        Else
                                            Select Case intValueCol
                                                Case mgcSurchargeValue
                                                    oSCO.SurchargeValue = dblDefault
                                                Case mgcSurchargePercentage
                                                    oSCO.SurchargePercentage = dblDefault
                                                Case Else
                                                    MessageBox.Show("Can't decide how to save surcharge value!", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                            End Select
                                            blnSave = True  'allow zero value surcharge to be saved
                                        End If
                                    Else
                                        If MessageBox.Show("Save contract surcharge code " & strSurcharge & " with zero value?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                            blnSave = True  'allow zero value surcharge to be saved
                                        End If
                                    End If
                                Else
                                    blnSave = True
                                End If
                                'save contract surcharge
                                If blnSave Then
                                    ' An empty string from Save is treated as failure.
                                    If oSCO.Save() = "" Then
                                        MessageBox.Show("Error saving contract surcharge:" & vbNewLine & oSCO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    End If
                                End If
                                oSCO = Nothing
                            End If
                        Next
                    Case "Invoice", "Recharge"
                        For i = 0 To Me.dgvData.Rows.Count - 1
                            strSurcharge = ssControls.GetValueFromCellAsString(dgvData.Rows.Item(i).Cells(mgcSurchargeCode))
                            If Me.mstrDataMode = "Recharge" Then
                                ' Detail text is read only for Recharge rows and written to the
                                ' document surcharge below, replacing what is stored.
                                sUserText = ssControls.GetValueFromCellAsString(dgvData.Rows.Item(i).Cells(mgcSurchargeDetail))
                            End If
                            'columns for value or percentage
                            intValueCol = 0
                            For intCol = 0 To Me.dgvData.Columns.Count - 1
                                If dgvData.Rows.Item(i).Cells(intCol).Style.BackColor = Color.LightGreen Then
                                    intValueCol = intCol 'is the col no of v or %.
                                Else
                                End If
                            Next
                            If intValueCol = 0 Then
                                MessageBox.Show("Error determining which type of value to add!", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Else
                                ' The amount comes from the green cell, so for a percentage
                                ' surcharge the stored percentage is saved, not the calculated
                                ' amount.
                                dblDefault = ssControls.GetValueFromCellAsDouble(dgvData.Rows.Item(i).Cells(intValueCol), False)

                                Dim oDSO As New PEx.Common.clsDocumentSurcharge
                                oDSO.ConnectString = Me.mdl.ConnectString
                                oDSO.Company = Me.mdl.CompanyCode
                                ' Document surcharges are keyed by label SFSI, the numeric part of
                                ' the invoice number, the code and replica sequence 0. The invoice
                                ' number must be SFSI followed only by digits, so SFSI001234 gives
                                ' 1234; other text makes Convert.ToInt32 throw, and the Catch ends
                                ' the whole save.
                                oDSO.DocumentLabel = "SFSI"
                                'test for number of labels in mstrInvoiceNumber
                                'need to code for this as purchase invoice numbers are PFNNNNNNSLDD.
                                oDSO.DocumentNo = Convert.ToInt32(Replace(Me.mstrInvoiceNo, "SFSI", ""))
                                oDSO.SurchargeCode = strSurcharge
                                oDSO.SurchargeReplicaSeq = 0
                                oDSO.SurchargePercentage = 0
                                oDSO.SurchargePrice = 0
                                oDSO.SurchargeQuantity = 0
                                oDSO.SurchargeValue = 0
                                If Me.mstrDataMode = "Recharge" Then
                                    oDSO.SurchargeDetail = sUserText
                                End If

                                Select Case intValueCol
                                    Case mgcSurchargeValue
                                        oDSO.SurchargeValue = dblDefault
                                    Case mgcSurchargePercentage
                                        oDSO.SurchargePercentage = dblDefault
                                    Case mgcSurchargePrice
                                        oDSO.SurchargePrice = dblDefault
                                    Case Else
                                        MessageBox.Show("Can't decide how to save surcharge value!", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                End Select

                                Dim blnSave As Boolean = False
                                If dblDefault = 0 Then
                                    If oDSO.Retrieve() Then
                                        If MessageBox.Show("Surcharge code " & strSurcharge & " is zero value. Delete it?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                            If oDSO.Delete() = 0 Then
                                                MessageBox.Show("Error deleting surcharge:" & vbNewLine & oDSO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                            End If
                                        Else
                                            Select Case intValueCol
                                                Case mgcSurchargeValue
                                                    oDSO.SurchargeValue = dblDefault
                                                Case mgcSurchargePercentage
                                                    oDSO.SurchargePercentage = dblDefault
                                                Case mgcSurchargePrice
                                                    oDSO.SurchargePrice = dblDefault
                                                Case Else
                                                    MessageBox.Show("Can't decide how to save surcharge value!", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                            End Select
                                            blnSave = True  'allow zero value surcharge to be saved
                                        End If
                                    Else
                                        If MessageBox.Show("Save surcharge code " & strSurcharge & " with zero value?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                                            blnSave = True  'allow zero value surcharge to be saved
                                        End If
                                    End If
                                Else
                                    blnSave = True
                                End If
                                'save invoice surcharge
                                If blnSave Then
                                    ' A False result from Save is treated as failure and reported;
                                    ' the loop continues with the next row.
                                    If oDSO.Save() = False Then
                                        MessageBox.Show("Error saving surcharge:" & vbNewLine & oDSO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                    End If
                                End If
                                oDSO = Nothing
                            End If
                        Next
                    ' Estimate, EstimateFromInvoice and Price modes write nothing outside P&L
                    ' mode, and the method still returns True for them.
                    Case "Estimate"
                    Case "EstimateFromInvoice"
                    Case "Price"
                    Case Else
                End Select
            End If

            '******************************************

            SaveSurcharges = True
        Catch ex As Exception
            ' Rows after the failing one stay unsaved, so the user is told.
            MessageBox.Show("An Error occurred saving the surcharges:" & vbNewLine & ex.Message, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function

    ''' <summary>
    ''' Removes every grid row whose code equals strCode without touching the database. Walking from
    ''' last to first keeps the indexes of rows not yet visited valid after each RemoveAt, and rows
    ''' with an empty code cell are skipped before the comparison.
    ''' </summary>
    Public Sub RemoveRow(ByVal strCode As String)
        'remove row with strCode by direct deletion in grid

        Dim row As Int16
        With Me.dgvData
            For row = .Rows.Count - 1 To 0 Step -1
                If Not .Rows(row).Cells(Me.mgcSurchargeCode).Value = Nothing Then
                    If .Rows(row).Cells(Me.mgcSurchargeCode).Value = strCode Then
                        .Rows.RemoveAt(row)
                    End If
                End If
            Next
        End With

    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Computes a row's calculated amount from SURCHARGE_APPLICATION and reports through intDataCol
    ''' which grid column it came from, 0 for none. VS uses the value as is. VP divides it by the
    ''' rate, so 150 at 1.5 gives 100.00. PS takes the percentage of the sales value. PP takes the
    ''' percentage of the purchase value divided by the rate, so 2 of 3000 at 1.2 gives 50.00.
    ''' </summary>
    Private Function SetValueFromDatarow(ByVal drLookup As DataRow, ByRef intDataCol As Integer) As Double
        SetValueFromDatarow = 0
        intDataCol = 0
        ' A null application code makes CStr throw, which ends PopulateSurcharges through its
        ' Catch. A null value or percentage instead gives 0 and still marks its column.
        Select Case CStr(drLookup("SURCHARGE_APPLICATION"))
            Case "VS"
                If Not drLookup.IsNull("SURCHARGE_VALUE") Then _
                    SetValueFromDatarow = Math.Round(drLookup("SURCHARGE_VALUE"), 2)
                intDataCol = mgcSurchargeValue
            Case "VP"
                If Not drLookup.IsNull("SURCHARGE_VALUE") Then _
                    SetValueFromDatarow = Math.Round(drLookup("SURCHARGE_VALUE") / Me.mdblFXR, 2)
                intDataCol = mgcSurchargeValue
            Case "PS"   '% sales
                If Not drLookup.IsNull("SURCHARGE_PERCENTAGE") Then _
                    SetValueFromDatarow = Math.Round(((drLookup("SURCHARGE_PERCENTAGE") * Me.mdblSalesValue) / mintConversion), 2)
                intDataCol = mgcSurchargePercentage
            Case "PP"   '% purchase
                If Not drLookup.IsNull("SURCHARGE_PERCENTAGE") Then _
                    SetValueFromDatarow = Math.Round(((drLookup("SURCHARGE_PERCENTAGE") * Me.mdblPurchaseValue) / mintConversion) / Me.mdblFXR, 2)
                intDataCol = mgcSurchargePercentage
            ' US and UP rows, and any unknown code, return 0 and leave intDataCol at 0, so they
            ' get no green cell and SaveSurcharges cannot save them.
            Case "US"   'using sp value but this may not be available yet
                SetValueFromDatarow = 0
            Case "UP"
                SetValueFromDatarow = 0
            Case Else
                SetValueFromDatarow = 0
        End Select

    End Function

    ''' <summary>
    ''' Used for GetAll estimate rows: it only chooses the column to mark, without calculating.
    ''' Unlike SetValueFromDatarow, it marks US and UP rows on the value column.
    ''' </summary>
    Private Sub SetOptionsAndDefaultsFromDatarow(ByVal drLookup As DataRow, ByRef intDataCol As Integer)
        intDataCol = 0
        Select Case CStr(drLookup("SURCHARGE_APPLICATION"))
            ' Fixed-amount applications, including US and UP, point the user at the value column.
            Case "VS", "VP", "US", "UP"
                intDataCol = mgcSurchargeValue
            Case "PS", "PP"
                intDataCol = mgcSurchargePercentage
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Deletes the selected surcharge straight from the database after the user confirms, then
    ''' reloads the grid with PopulateSurcharges. The reload discards unsaved edits on other rows.
    ''' In Estimate, EstimateFromInvoice and Price modes nothing happens after the question, and
    ''' when deletion fails the grid is left as it was.
    ''' </summary>
    Private Sub cmsGridDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmsGridDelete.Click

        ' CurrentCell is Nothing when the grid is empty or nothing is selected.
        If Me.dgvData.CurrentCell Is Nothing Then
            Exit Sub
        End If
        Dim rowIndex As Integer
        rowIndex = Me.dgvData.CurrentCell.RowIndex
        If rowIndex < 0 Then
            Exit Sub
        End If

        Dim strCode As String = ssControls.GetValueFromCellAsString(Me.dgvData.Rows(rowIndex).Cells(mgcSurchargeCode))
        ' Rows without a code cannot be matched to a stored record, so they are ignored.
        If strCode = "" Then
            Exit Sub
        End If
        If MessageBox.Show("Are you sure you want to delete this " & strCode & " surcharge?", gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
            Exit Sub
        End If

        Select Case Me.mstrDataMode
            Case "Contract"
                'purge the surcharge

                Dim oSCO As clsSTASurchargeContract
                oSCO = New clsSTASurchargeContract
                oSCO.ConnectString = Me.mdl.ConnectString
                oSCO.ContractNumber = Me.mstrContractNo
                oSCO.SurchargeCode = strCode
                ' A Delete result of 0 is treated as failure; the grid is only reloaded after a
                ' successful delete.
                If oSCO.Delete() = 0 Then
                    MessageBox.Show("Error deleting surcharge:" & vbNewLine & oSCO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Surcharge deleted.", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Me.PopulateSurcharges()
                End If
                oSCO = Nothing
            Case "Invoice", "Recharge"

                Dim oDSO As New PEx.Common.clsDocumentSurcharge
                oDSO.ConnectString = Me.mdl.ConnectString
                oDSO.Company = Me.mdl.CompanyCode
                ' Uses the same key as SaveSurcharges: label SFSI, the digits of the invoice
                ' number and replica sequence 0. Here a non-numeric invoice number throws from
                ' Convert.ToInt32 with no Catch in this handler.
                oDSO.DocumentLabel = "SFSI"
                'test for number of labels in mstrInvoiceNumber
                oDSO.DocumentNo = Convert.ToInt32(Replace(Me.mstrInvoiceNo, "SFSI", ""))
                oDSO.SurchargeCode = strCode
                oDSO.SurchargeReplicaSeq = 0
                If oDSO.Delete() = 0 Then
                    MessageBox.Show("Error deleting surcharge:" & vbNewLine & oDSO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Surcharge deleted.", Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Me.PopulateSurcharges()
                End If
                oDSO = Nothing
            Case "Estimate"
            Case "EstimateFromInvoice"
            Case "Price"


            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Shows the stored detail text of the selected surcharge. The document label and number are
    ''' set only for Invoice, Recharge and Estimate; in other modes Retrieve runs with just the
    ''' company, code and sequence, and SetMode disables this item in Contract mode.
    ''' </summary>
    Private Sub cmsGridShowDetail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmsGridShowDetail.Click
        If Me.dgvData.CurrentCell Is Nothing Then
            Exit Sub
        End If
        Dim rowIndex As Integer
        rowIndex = Me.dgvData.CurrentCell.RowIndex
        If rowIndex < 0 Then
            Exit Sub
        End If

        Dim strCode As String = ssControls.GetValueFromCellAsString(Me.dgvData.Rows(rowIndex).Cells(mgcSurchargeCode))
        If strCode = "" Then
            Exit Sub
        End If

        Dim oDSO As PEx.Common.clsDocumentSurcharge
        oDSO = New PEx.Common.clsDocumentSurcharge
        oDSO.ConnectString = Me.mdl.ConnectString
        oDSO.Company = Me.mdl.CompanyCode
        Select Case Me.mstrDataMode
            Case "Contract"
            Case "Invoice", "Recharge"
                oDSO.DocumentLabel = "SFSI"
                'test for number of labels in mstrInvoiceNumber
                oDSO.DocumentNo = Convert.ToInt32(Replace(Me.mstrInvoiceNo, "SFSI", ""))
            Case "Estimate"
                ' Estimates are keyed by label SFES and the digits after it, so the estimate
                ' number must be SFES followed only by digits.
                oDSO.DocumentLabel = "SFES"
                'test for number of labels in mstrEstimateNumber
                oDSO.DocumentNo = Convert.ToInt32(Replace(Me.mstrEstimateNo, "SFES", ""))
            Case "EstimateFromInvoice"
            Case "Price"
            Case Else
        End Select
        oDSO.SurchargeCode = strCode
        oDSO.SurchargeReplicaSeq = 0
        ' A failed Retrieve shows the object's ErrorMessage instead of the detail text.
        If oDSO.Retrieve() Then
            MessageBox.Show("Surcharge detail is:" & vbNewLine & oDSO.SurchargeDetail, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            MessageBox.Show("Error finding surcharge detail:" & vbNewLine & oDSO.ErrorMessage, Me.mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        oDSO = Nothing
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Write-only: the logon is held for the control's own calls and cannot be read back through
    ''' this property.
    ''' </summary>
    Public WriteOnly Property DatabaseLogon() As clsDatabaseLogon
        Set(ByVal Value As clsDatabaseLogon)
            Me.mdl = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting the mode does not relayout the grid or reload values; SetMode must be called
    ''' afterwards.
    ''' </summary>
    Public Property DataMode() As String
        Get
            Return Me.mstrDataMode
        End Get
        Set(ByVal Value As String)
            Me.mstrDataMode = Value
        End Set
    End Property

    Public Property ContractNo() As String
        Get
            Return Me.mstrContractNo
        End Get
        Set(ByVal Value As String)
            Me.mstrContractNo = Value
        End Set
    End Property

    Public Property InvoiceNo() As String
        Get
            Return Me.mstrInvoiceNo
        End Get
        Set(ByVal Value As String)
            Me.mstrInvoiceNo = Value
        End Set
    End Property

    Public Property PurchaseInvoiceMode() As Boolean
        Get
            Return Me.mblnPurchaseInvoiceMode
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnPurchaseInvoiceMode = Value
        End Set
    End Property

    Public Property EstimateNo() As String
        Get
            Return Me.mstrEstimateNo
        End Get
        Set(ByVal Value As String)
            Me.mstrEstimateNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only by the Contract branch of SetMode.
    ''' </summary>
    Public ReadOnly Property ProfitCurrency() As String
        Get
            Return Me.mstrProfitCurrency
        End Get
    End Property

    ''' <summary>
    ''' Reads the value column through ssControls.GetValueFromGridColumn. Only non-P&amp;L Contract,
    ''' Invoice and Recharge rows fill that column, with text formatted to two decimals.
    ''' </summary>
    Public ReadOnly Property TotalValue() As Double
        Get
            Return ssControls.GetValueFromGridColumn(Me.dgvData, Me.mgcSurchargeValue)
        End Get
    End Property

    ''' <summary>
    ''' In P&amp;L mode this column holds the stored actual values, including edits; otherwise it
    ''' holds the amounts calculated by PopulateSurcharges.
    ''' </summary>
    Public ReadOnly Property TotalCalculatedValue() As Double
        Get
            Return ssControls.GetValueFromGridColumn(Me.dgvData, Me.mgcCalculatedValue)
        End Get
    End Property

    ''' <summary>
    ''' The grid's row count is narrowed to Int16 on return.
    ''' </summary>
    Public ReadOnly Property RowCount() As Int16
        Get
            Return CInt(Me.dgvData.Rows.Count)
        End Get
    End Property

#End Region

End Class
