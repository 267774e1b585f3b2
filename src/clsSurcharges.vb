Imports PEx.Common
Imports PEx.Net
Imports System.Data.SqlClient
Imports System.Windows.Forms

Partial Public Class clsSurcharges
    ''' <summary>
    ''' Every database method reads ConnectString, CompanyCode, AppAndVersion or ErrorLogFile from
    ''' this logon object, so DatabaseLogon must be assigned before any instance method runs. In
    ''' CreateContractSurcharges, CreateInvoiceSurcharges and CalculatePandLData the first access
    ''' sits outside any Try, so a missing logon throws straight to the caller there.
    ''' </summary>
    Private mdl As clsDatabaseLogon
    ''' <summary>
    ''' Read by the contract, actual-surcharge and delete queries. The parameterised queries
    ''' substitute an empty string when it is Nothing, and the concatenated query strings pass it
    ''' through SqlText, which does the same.
    ''' </summary>
    Private mstrContractNo As String
    ''' <summary>
    ''' Matched against the document label followed directly by the document number as text, so it
    ''' must hold the two run together with no separator.
    ''' </summary>
    Private mstrInvoiceNo As String
    ''' <summary>
    ''' Read only in the "Invoice" branch of GetDocumentSurchargesQuery, where True narrows the rows
    ''' to the purchase applications PP and VP.
    ''' </summary>
    Private mblnPurchaseInvoiceMode As Boolean
    ''' <summary>
    ''' Used by the "Estimate" query mode and by DeleteEstimateSurcharges, which treats the first
    ''' four characters as the document label and parses the rest as the document number.
    ''' </summary>
    Private mstrEstimateNo As String
    ''' <summary>
    ''' Written by the Catch blocks of most methods and cleared only at the start of
    ''' GetEstimatedSurcharges, so a message can survive from an earlier failed call.
    ''' </summary>
    Private mstrErrorMessage As String

#Region " Properties "
    ''' <summary>
    ''' Write-only: the logon can be set but never read back from this class.
    ''' </summary>
    Public WriteOnly Property DatabaseLogon() As clsDatabaseLogon
        Set(ByVal Value As clsDatabaseLogon)
            mdl = Value
        End Set
    End Property
    Public Property ContractNo() As String
        Get
            Return mstrContractNo
        End Get
        Set(ByVal Value As String)
            mstrContractNo = Value
        End Set
    End Property
    Public Property InvoiceNo() As String
        Get
            Return mstrInvoiceNo
        End Get
        Set(ByVal Value As String)
            mstrInvoiceNo = Value
        End Set
    End Property
    Public Property PurchaseInvoiceMode() As Boolean
        Get
            Return mblnPurchaseInvoiceMode
        End Get
        Set(ByVal Value As Boolean)
            mblnPurchaseInvoiceMode = Value
        End Set
    End Property
    Public Property EstimateNo() As String
        Get
            Return mstrEstimateNo
        End Get
        Set(ByVal Value As String)
            mstrEstimateNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Callers read this after a method returns False or Nothing. Because most methods never reset
    ''' it, check it right after the call that failed.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the active master surcharges whose level is in the given list, optionally only those
    ''' flagged for estimate use. The result is Nothing both when no row matches and when an
    ''' exception is caught, so only ErrorMessage tells the two apart.
    ''' </summary>
    Public Function GetSpecificSurchargeTypes(ByVal strSurchargeTypesIn As String, ByVal blnEstimateUseOnly As Boolean) As DataSet

        Dim dsOut As DataSet = Nothing
        Dim cn As New SqlConnection
        Dim strQuery As String

        Try
            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            strQuery = "SELECT M.SURCHARGE_CODE," & vbNewLine
            strQuery &= " M.SURCHARGE_NAME," & vbNewLine
            strQuery &= " M.SURCHARGE_APPLICATION" & vbNewLine
            strQuery &= " FROM PCSDBA.M_SURCHARGES M" & vbNewLine
            strQuery &= " WHERE M.STATUS = 'A'" & vbNewLine
            ' strSurchargeTypesIn is placed inside the parentheses verbatim, so it must already be
            ' a comma-separated list of quoted level codes such as 'C','I'. An empty string
            ' produces "IN ()", which SQL Server rejects, and the Catch records that as
            ' ErrorMessage.
            strQuery &= " AND M.SURCHARGE_LEVEL IN (" & strSurchargeTypesIn & ")" & vbNewLine
            If blnEstimateUseOnly Then
                ' ISNULL maps a missing flag to 0, so rows with no ESTIMATE_USE value are left out
                ' when only estimate surcharges are wanted.
                strQuery &= " AND ISNULL(M.ESTIMATE_USE, 0) = 1"
            End If

            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dsOut = ds
            End If

            da = Nothing
            ds = Nothing

            cn.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            ' The Finally closes the connection again, which matters when an exception skipped the
            ' Close in the body. Closing an already closed SqlConnection has no effect.
            cn.Close()
        End Try

        Return dsOut

    End Function

    ''' <summary>
    ''' Builds the contract's surcharge rows from STA_SURCHARGES_DEFAULT. Each default code is
    ''' checked against the surcharge master (clsSurcharge) and adjusted by facts about the
    ''' contract: customer country, credit days, shipping term, bank collection and agent
    ''' commissions. It is then saved as a clsSTASurchargeContract row, unless such a row already
    ''' exists or the adjusted value is zero. Returns True when the pass finishes, even when there
    ''' are no defaults. Returns False when the contract query does not give exactly one row or an
    ''' exception is caught.
    ''' </summary>
    Public Function CreateContractSurcharges() As Boolean

        Dim blnOut As Boolean = False
        Dim cn As New SqlConnection
        Dim strQuery As String
        Dim dl As clsSurcharge
        Dim sc As clsSTASurchargeContract

        ' The connection is opened before the Try, so a bad connect string or an unreachable
        ' server throws to the caller instead of filling ErrorMessage.
        cn.ConnectionString = mdl.ConnectString
        cn.Open()

        Try
            Dim drDefault As DataRow
            Dim strLookAhead As String
            Dim blnValid As Boolean

            ' Every default row is read, with no company or status filter. Each row must supply
            ' SURCHARGE_CODE and DEFAULT_VALUE, which are read by name below.
            strQuery = "SELECT *" & vbNewLine
            strQuery &= " FROM PCSDBA.STA_SURCHARGES_DEFAULT"
            Dim cmd0 As New SqlCommand(strQuery, cn)
            Dim da0 As New SqlDataAdapter
            Dim ds0 As New DataSet("dsDefaults")
            da0.SelectCommand = cmd0
            da0.Fill(ds0, "Defaults")

            ' Returns one row per live sales order of the contract ('SO' documents not in status
            ' 'ZZ'). ISNULL gives every flag and commission a 0 or empty default, so the Select
            ' Case below can compare values without DBNull checks. Country and agents come through
            ' LEFT JOINs. Shipping term, customer and supplier use INNER JOINs, so a contract
            ' missing any of those produces no row.
            strQuery = "SELECT ISNULL(CY.CountryName,'') AS CountryName," & vbNewLine
            strQuery &= " ISNULL(CY.CreditInsurance,0) AS CreditInsurance," & vbNewLine
            strQuery &= " ISNULL(CUST.BulkLC,0) AS BulkLC," & vbNewLine
            strQuery &= " ISNULL(CUST.AlwaysCreditinsure,0) AS AlwaysCreditinsure," & vbNewLine
            strQuery &= " ISNULL(CUST.BankCollection,0) AS BankCollection," & vbNewLine
            strQuery &= " ISNULL(ST.ShippingTermCode,'') AS ShippingTermCode," & vbNewLine
            strQuery &= " ISNULL(D.REFERENCE_6,'') AS CPDays," & vbNewLine
            strQuery &= " ISNULL(SA.Commission,0) AS SupplierAgentCommission," & vbNewLine
            strQuery &= " ISNULL(CA.Commission,0) AS CustomerAgentCommission" & vbNewLine
            strQuery &= " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbNewLine
            strQuery &= " INNER JOIN DSDBA.DOCUMENTS D" & vbNewLine
            strQuery &= " ON D.REFERENCE_1 = CH.CONTRACTNUMBER" & vbNewLine
            strQuery &= " INNER JOIN PCSDBA.STA_SHIPPINGTERMS ST" & vbNewLine
            strQuery &= " ON ST.SHIPPINGTERMID = D.REFERENCE_2" & vbNewLine
            strQuery &= " INNER JOIN PCSDBA.STA_COMPANIES CUST" & vbNewLine
            strQuery &= " ON CUST.CompanyID = CH.CUSTOMERID " & vbNewLine
            strQuery &= " LEFT JOIN PCSDBA.STA_COMPANIES CA" & vbNewLine
            strQuery &= " ON CUST.AGENTID = CA.CompanyID" & vbNewLine
            strQuery &= " INNER JOIN PCSDBA.STA_COMPANIES SUPP" & vbNewLine
            strQuery &= " ON SUPP.CompanyID = CH.SUPPLIERID" & vbNewLine
            strQuery &= " LEFT JOIN PCSDBA.STA_COMPANIES SA" & vbNewLine
            strQuery &= " ON SUPP.AGENTID = SA.CompanyID" & vbNewLine
            strQuery &= " LEFT JOIN PCSDBA.STA_COUNTRIES CY" & vbNewLine
            strQuery &= " ON CY.CountryID = CUST.COUNTRY" & vbNewLine
            strQuery &= " WHERE CH.CONTRACTNUMBER = @ContractNo" & vbNewLine
            strQuery &= " AND D.DOCUMENT_TYPE = 'SO'" & vbNewLine
            strQuery &= " AND D.STATUS <> 'ZZ'"
            Dim drContract As DataRow
            Dim cmd1 As New SqlCommand(strQuery, cn)
            cmd1.Parameters.AddWithValue("@ContractNo", If(mstrContractNo, ""))
            Dim da1 As New SqlDataAdapter
            Dim ds1 As New DataSet("dsContract")
            da1.SelectCommand = cmd1
            da1.Fill(ds1, "Contract")

            If ds0.Tables(0).Rows.Count > 0 Then
                ' Exactly one row is required. With two live sales orders the count is 2, and the
                ' method leaves through Exit Try just as it does when no row is found.
                If ds1.Tables(0).Rows.Count = 1 Then
                    drContract = ds1.Tables(0).Rows(0)

                    Dim intCount As Integer
                    Dim dblValue As Double

                    For intCount = 0 To ds0.Tables(0).Rows.Count - 1
                        drDefault = ds0.Tables(0).Rows(intCount)

                        dl = New clsSurcharge
                        dl.ConnectString = mdl.ConnectString
                        dl.Company = mdl.CompanyCode
                        dl.SurchargeCode = drDefault("SURCHARGE_CODE")
                        ' A default whose code is missing from the master shows a warning and is
                        ' skipped, and the loop carries on with the next default.
                        If dl.Retrieve() Then
                            'merge value and surcharge to have a conbination of surcharge code regading the country we ship to
                            sc = New clsSTASurchargeContract
                            sc.ConnectString = mdl.ConnectString
                            sc.ContractNumber = mstrContractNo
                            sc.SurchargeCode = drDefault("SURCHARGE_CODE")
                            ' CDbl throws on a DBNull DEFAULT_VALUE. The outer Catch turns that
                            ' into a False return, and the remaining defaults are not processed.
                            dblValue = CDbl(drDefault("DEFAULT_VALUE"))
                            Select Case sc.SurchargeCode
                                Case "LEV"
                                    ' The levy survives only for UK customers. Any other country
                                    ' name zeroes it, including the empty string that ISNULL gives
                                    ' a customer with no country.
                                    If drContract("CountryName") <> "UK" Then
                                        dblValue = 0
                                    End If

                                Case "CRED"
                                    'check Always credit inusre of the customer
                                    strLookAhead = CStr(drContract("CPDays"))
                                    ' Credit insurance applies when CPDays is a positive whole
                                    ' number or the customer is flagged always-insure. The
                                    ' country's CreditInsurance rate is then added to the default,
                                    ' e.g. default 0.5 plus country 0.25 gives 0.75; otherwise the
                                    ' value is zeroed. Convert.ToInt16 throws for numeric text
                                    ' that is not an Int16 whole number, such as "1.5" or "40000",
                                    ' which ends the whole pass through the outer Catch.
                                    blnValid = False
                                    If IsNumeric(strLookAhead) Then
                                        If Convert.ToInt16(strLookAhead) > 0 Then
                                            blnValid = True
                                        End If
                                    End If
                                    If drContract("AlwaysCreditinsure") <> 0 Then
                                        blnValid = True
                                    End If
                                    If blnValid Then
                                        dblValue += drContract("CreditInsurance")
                                    Else
                                        dblValue = 0
                                    End If

                                Case "LOC"
                                    ' Letter of credit
                                    If drContract("BulkLC") = 1 Then
                                        ' When the customer's BulkLC flag is 1, the value becomes
                                        ' that flag, 1. Any other flag value keeps the default.
                                        dblValue = drContract("BulkLC")
                                    End If

                                Case "MARI"
                                    strLookAhead = CStr(drContract("ShippingTermCode"))
                                    ' Marine insurance is kept only when the customer shipping
                                    ' term is CIF or starts with "D", and never for USA customers.
                                    ' USMARI below is the mirror case, kept only for USA customers
                                    ' on those terms. So a UK customer on a "DAP" term keeps the
                                    ' MARI default, while USMARI becomes zero.
                                    If strLookAhead = "CIF" Or Left(strLookAhead, 1) = "D" Then
                                        ' Keep value
                                        If drContract("CountryName") = "USA" Then
                                            dblValue = 0
                                        End If
                                    Else
                                        dblValue = 0
                                    End If

                                Case "USMARI"
                                    strLookAhead = CStr(drContract("ShippingTermCode"))
                                    If strLookAhead = "CIF" Or Left(strLookAhead, 1) = "D" Then
                                        ' Keep value
                                        If drContract("CountryName") <> "USA" Then
                                            dblValue = 0
                                        End If
                                    Else
                                        dblValue = 0
                                    End If

                                Case "BANKV"
                                    ' BANKV is kept only when the customer has BankCollection set.
                                    ' BANKF and any code not listed here keep their default
                                    ' unchanged.
                                    If drContract("BankCollection") = 0 Then
                                        dblValue = 0
                                    End If

                                Case "BANKF"

                                Case "SPC"
                                    ' Agent commissions replace the default outright. The query's
                                    ' ISNULL yields 0 when the supplier or customer has no agent,
                                    ' so the surcharge is then not saved.
                                    dblValue = drContract("SupplierAgentCommission")

                                Case "CPC"
                                    dblValue = drContract("CustomerAgentCommission")

                                Case Else

                            End Select
                            ' An existing contract surcharge row is left untouched, so running the
                            ' method again never overwrites values edited on the contract; only
                            ' missing codes are created.
                            If sc.Retrieve() Then

                            Else
                                ' Value applications (VP, VS) store dblValue as an amount, and
                                ' percentage applications (PP, PS) store it as a percentage. Any
                                ' other application sets neither field but still reaches the Save
                                ' below when dblValue is non-zero.
                                Select Case dl.SurchargeApplication
                                    Case "VP", "VS"
                                        sc.SurchargePercentage = 0
                                        sc.SurchargeValue = dblValue

                                    Case "PP", "PS"
                                        sc.SurchargePercentage = dblValue
                                        sc.SurchargeValue = 0

                                    Case Else

                                End Select

                                ' Zero-valued surcharges are not written, so later reads through
                                ' ContractSurchargesExist or GetContractSurcharges see only the
                                ' surcharges that apply.
                                If dblValue <> 0 Then
                                    ' Save signals failure with an empty string. The failure is
                                    ' shown, but the loop continues and the method can still
                                    ' return True.
                                    If sc.Save() = "" Then
                                        MessageBox.Show("Error saving contract surcharge:" & vbNewLine & sc.ErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    End If
                                End If
                            End If
                            sc = Nothing
                        Else
                            MessageBox.Show("Error retrieving surcharge type:" & vbNewLine & dl.ErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        dl = Nothing
                    Next
                Else
                    ' No single contract row (e.g. no customer or shipping terms): nothing is
                    ' created, and the caller explains what the contract lacks.
                    Exit Try
                End If
            End If

            ds1 = Nothing
            da1 = Nothing
            da0 = Nothing
            ds0 = Nothing
            ' Reached only when the defaults were processed or the defaults table was empty. An
            ' empty defaults table therefore returns True having created nothing.
            blnOut = True

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        sc = Nothing

        cn.Close()

        Return blnOut

    End Function

    ''' <summary>
    ''' Removes every contract surcharge row for ContractNo, regardless of level or value. True
    ''' means the DELETE ran, even when it matched no rows.
    ''' </summary>
    Public Function DeleteContractSurcharges() As Boolean

        Dim blnOut As Boolean = False
        Dim strQuery As String

        Try
            Dim cn As New SqlConnection
            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            Dim cmd As SqlCommand
            ' The Using block closes and disposes the connection on both success and exception, so
            ' the Close below is only a second call.
            Using cn
                cmd = New SqlCommand
                cmd.Connection = cn

                strQuery = "DELETE" & vbNewLine
                strQuery &= " FROM PCSDBA.STA_SURCHARGES_CONTRACT" & vbNewLine
                strQuery &= " WHERE ContractNumber = @ContractNo" & vbNewLine
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("@ContractNo", If(mstrContractNo, ""))
                cmd.ExecuteNonQuery()
                blnOut = True
            End Using

            cn.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try

        Return blnOut

    End Function

    ''' <summary>
    ''' True when the contract has at least one surcharge row. With blnOnlyWithValue, only rows
    ''' whose percentage or value is non-zero count. On error it returns False and sets
    ''' ErrorMessage, so False on its own does not prove that none exist.
    ''' </summary>
    Public Function ContractSurchargesExist(ByVal blnOnlyWithValue As Boolean) As Boolean

        Dim blnOut As Boolean = False
        Dim cn As New SqlConnection

        Try
            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            Dim strQuery As String
            strQuery = GetContractSurchargesQuery(blnOnlyWithValue)
            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                blnOut = True
            End If

            da = Nothing
            ds = Nothing

            cn.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            cn.Close()
        End Try

        Return blnOut

    End Function

    Public Function CreateInvoiceSurcharges(ByVal mintInvoiceID As Integer, ByVal gstrErrorLogFile As String, _
                                            ByVal blnUseNewSurcharges As Boolean, Optional ByVal blnAdminRecreate As Boolean = False) As Boolean

        Dim blnOut As Boolean = False
        Dim strMessage As String

        Dim strSurchargeCode As String = ""
        Dim strSurchargeApplication As String = ""
        Dim strSurchargeLevel As String = ""

        Dim objSTAInvoice As New clsSTAInvoice
        objSTAInvoice.ConnectString = mdl.ConnectString
        objSTAInvoice.InvoiceID = mintInvoiceID
        objSTAInvoice.Retrieve()

        Dim blnInvoiceAlreadyCosted As Boolean
        ' An admin recreate ignores the invoice's EstimateApplied flag. Further down it also
        ' deletes the invoice-level surcharges first, so the copy can run again.
        If blnAdminRecreate Then
            blnInvoiceAlreadyCosted = False
        Else
            blnInvoiceAlreadyCosted = objSTAInvoice.EstimateApplied <> 0
        End If
        ' Both guards are worked out before anything changes, so a later invoice on the contract
        ' never receives estimated surcharges, not even on an admin recreate.
        Dim blnContractIsFirstInvoice As Boolean = Not clsLookups.ContractHasPriorInvoices(mdl, mstrContractNo, mintInvoiceID)
        If blnInvoiceAlreadyCosted Then
            GoTo ExitSub
        End If
        If Not blnContractIsFirstInvoice Then
            GoTo ExitSub
        End If
        If blnAdminRecreate Then
            DeleteInvoiceSurcharges()
        End If

        Dim dsOldSurcharges As DataSet = GetInvoiceSurcharges()
        If dsOldSurcharges Is Nothing Then
            Dim dsNewSurcharges As DataSet = GetEstimatedSurcharges()
            If dsNewSurcharges Is Nothing Then
                ' GetEstimatedSurcharges clears ErrorMessage first, so a non-empty message here
                ' means the lookup failed rather than found nothing. The failure is shown, logged
                ' to gstrErrorLogFile with today's date, and the method returns False.
                If mstrErrorMessage <> "" Then
                    strMessage = "Error Code " & mstrErrorMessage
                    MessageBox.Show("An Error occurred retrieving estimated surcharges:" & vbNewLine & strMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    strMessage = Format(DateTime.Today, "dd/MM/yy") & " (version " & mdl.AppAndVersion(4) & ") Error in clsSTAInvoice|CreateInvoiceSurcharges: " & strMessage
                    ssLogFiles.AddToFile(gstrErrorLogFile, strMessage)
                    GoTo ExitSub
                Else
                    ' No estimated surcharges.
                End If
            Else
                Dim objEstimate As New clsEstimate
                objEstimate.ContractNo = mstrContractNo
                Dim dobjPurchaseDocument As clsProactisDocument = objEstimate.GetPurchaseDocument(mdl)
                Dim dblTotalPurchaseValue As Double = dobjPurchaseDocument.DocumentNetValue
                Dim dobjSalesDocument As clsProactisDocument = objEstimate.GetSalesDocument(mdl)
                Dim dblFXR As Double = dobjSalesDocument.DocumentExchRate
                Dim dblTotalSalesValue As Double = dobjSalesDocument.DocumentNetValue
                objEstimate = Nothing
                dobjSalesDocument = Nothing
                dobjPurchaseDocument = Nothing
                Dim intCount As Short
                Dim dblSurchargeValue As Double
                Dim drEstimate As DataRow
                ' Each row runs in its own Try, so an exception on one surcharge is shown and
                ' logged and the loop moves to the next row. A failed Save instead jumps to
                ' ExitSub and leaves the rows already saved in place.
                For intCount = 0 To dsNewSurcharges.Tables(0).Rows.Count - 1
                    drEstimate = dsNewSurcharges.Tables(0).Rows(intCount)
                    Try
                        strSurchargeCode = drEstimate("SURCHARGE_CODE")
                        strSurchargeApplication = drEstimate("SURCHARGE_APPLICATION")
                        strSurchargeLevel = drEstimate("SURCHARGE_LEVEL")
                        dblSurchargeValue = 0
                        'Skip surcharge levels not relevant to the invoice
                        If strSurchargeLevel = "E" OrElse strSurchargeLevel = "T" Then
                            Continue For
                        End If
                        Dim objNewSurcharge As New clsDocumentSurcharge
                        objNewSurcharge.ConnectString = mdl.ConnectString
                        objNewSurcharge.Company = mdl.CompanyCode
                        ' The invoice number is split into a four-character label and a parsed
                        ' number, e.g. "ABCD0042" gives label "ABCD" and number 42. A number of
                        ' four characters or fewer makes Right or CInt throw, and the row's Catch
                        ' handles it.
                        objNewSurcharge.DocumentLabel = Left(objSTAInvoice.InvoiceNumber, 4)
                        objNewSurcharge.DocumentNo = CInt(Right(objSTAInvoice.InvoiceNumber, Len(objSTAInvoice.InvoiceNumber) - 4))
                        objNewSurcharge.SurchargeCode = strSurchargeCode
                        objNewSurcharge.SurchargeReplicaSeq = 0
                        ' Percentage applications copy SURCHARGE_PERCENTAGE unchanged, and value
                        ' applications round SURCHARGE_VALUE to four decimals. Any other
                        ' application, such as the unit-price codes US and UP, leaves
                        ' dblSurchargeValue at 0, so that row is not saved.
                        Select Case strSurchargeApplication
                            Case "PP"
                                dblSurchargeValue = (drEstimate("SURCHARGE_PERCENTAGE"))
                                objNewSurcharge.SurchargePercentage = dblSurchargeValue
                                objNewSurcharge.SurchargeValue = 0

                            Case "PS"
                                dblSurchargeValue = (drEstimate("SURCHARGE_PERCENTAGE"))
                                objNewSurcharge.SurchargePercentage = dblSurchargeValue
                                objNewSurcharge.SurchargeValue = 0

                            Case "VP"
                                dblSurchargeValue = Math.Round(drEstimate("SURCHARGE_VALUE"), 4)
                                objNewSurcharge.SurchargePercentage = 0
                                objNewSurcharge.SurchargeValue = dblSurchargeValue

                            Case "VS"
                                dblSurchargeValue = Math.Round(drEstimate("SURCHARGE_VALUE"), 4)
                                objNewSurcharge.SurchargePercentage = 0
                                objNewSurcharge.SurchargeValue = dblSurchargeValue

                            Case Else
                                dblSurchargeValue = 0
                        End Select
                        ' Only non-zero amounts are written; for example, a PS row with percentage
                        ' 0 produces no invoice surcharge.
                        If dblSurchargeValue <> 0 Then
                            If objNewSurcharge.Save() = False Then
                                strMessage = "Error Code " & objNewSurcharge.ErrorMessage
                                MessageBox.Show("An Error occurred saving surcharge ('" & strSurchargeCode & "'):" & vbNewLine & strMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                strMessage = Format(DateTime.Today, "dd/MM/yy") & " (version " & mdl.AppAndVersion(4) & ") Error in clsSTAInvoice|CreateInvoiceSurcharges: " & strMessage
                                ssLogFiles.AddToFile(mdl.ErrorLogFile, strMessage)
                                objNewSurcharge = Nothing
                                GoTo ExitSub
                            End If
                        End If
                    Catch ex As Exception
                        strMessage = ex.Message & ":" & vbNewLine & vbNewLine & ssStrings.ssStackTraceLastEntry(ex.StackTrace)
                        MessageBox.Show("An Error occurred estimated surcharge (code: '" & strSurchargeCode & "'):" & vbNewLine & strMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        strMessage = Format(DateTime.Today, "dd/MM/yy") & " (version " & mdl.AppAndVersion(4) & ") Error in clsSTAInvoice|LoadEstimatedSurcharges: " & strMessage
                        ssLogFiles.AddToFile(gstrErrorLogFile, strMessage)
                    End Try
                Next
                blnOut = True

                objEstimate = Nothing
                dobjPurchaseDocument = Nothing
            End If
        End If
' ExitSub is reached both through the GoTo guards and by falling through, so objSTAInvoice is
' released on every path.
ExitSub:
        objSTAInvoice = Nothing

        Return blnOut

    End Function

    ''' <summary>
    ''' The estimate's document surcharges (GetDocumentSurchargesQuery "Estimate"), for EstimateNo or
    ''' else the contract's sales estimate. Nothing when there are none; ErrorMessage set on failure.
    ''' </summary>
    Function GetEstimatedSurcharges() As DataSet

        Dim dsOut As DataSet = Nothing
        Dim cn As New SqlConnection
        ' EstimateNo is saved here and restored at the end. A number looked up from the contract
        ' therefore serves only this query, and EstimateNo keeps whatever the caller set.
        Dim strSavedEstimateNo As String = mstrEstimateNo

        ' Clearing the message lets callers tell "no rows" (Nothing with an empty ErrorMessage)
        ' from a failure (Nothing with a message).
        mstrErrorMessage = ""
        Try
            If mstrEstimateNo = "" Then
                Dim objEstimate As New clsEstimate
                objEstimate.ContractNo = mstrContractNo
                ' With no estimate number set, the contract's sales document number is used
                ' instead. If that lookup returns an empty string, no query runs and Nothing comes
                ' back without an error message.
                mstrEstimateNo = objEstimate.GetSalesDocumentNo(mdl)
            End If

            If mstrEstimateNo <> "" Then
                cn.ConnectionString = mdl.ConnectString
                cn.Open()

                ' The query text reads mstrEstimateNo, so it must be built after the lookup above
                ' has filled it in.
                Dim da As New SqlDataAdapter(GetDocumentSurchargesQuery("Estimate"), cn)
                Dim ds As New DataSet("dsLookup")
                da.Fill(ds, "Lookup")

                If ds.Tables(0).Rows.Count > 0 Then
                    dsOut = ds
                End If

                cn.Close()
            End If

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            cn.Close()
        End Try
        mstrEstimateNo = strSavedEstimateNo

        Return dsOut

    End Function

    Public Function GetInvoiceSurcharges(Optional ByVal strSurchargeCodeStarts As String = "") As DataSet

        Dim dsOut As DataSet = Nothing
        Dim cn As New SqlConnection

        Try
            Dim strQuery As String

            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            strQuery = "SELECT DS.COMPANY," & vbNewLine
            strQuery &= " DS.DOCUMENT_LABEL," & vbNewLine
            strQuery &= " DS.DOCUMENT_NO," & vbNewLine
            strQuery &= " DS.SURCHARGE_CODE," & vbNewLine
            strQuery &= " DS.SURCHARGE_REPLICA_SEQ," & vbNewLine
            strQuery &= " ISNULL(DS.SURCHARGE_PERCENTAGE,0) AS SURCHARGE_PERCENTAGE," & vbNewLine
            strQuery &= " ISNULL(DS.SURCHARGE_VALUE,0) AS SURCHARGE_VALUE," & vbNewLine
            strQuery &= " ISNULL(DS.SURCHARGE_PRICE,0) AS SURCHARGE_PRICE," & vbNewLine
            strQuery &= " ISNULL(DS.SURCHARGE_QUANTITY,0) AS SURCHARGE_QUANTITY," & vbNewLine
            strQuery &= " ISNULL(DS.SURCHARGE_ISNEGATIVE,0) AS SURCHARGE_ISNEGATIVE," & vbNewLine
            strQuery &= " ISNULL(DS.SURCHARGE_DETAIL,'') AS SURCHARGE_DETAIL,"
            strQuery &= " M.SURCHARGE_NAME," & vbNewLine
            strQuery &= " M.SURCHARGE_APPLICATION" & vbNewLine
            strQuery &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES DS" & vbNewLine
            strQuery &= " INNER JOIN PCSDBA.M_SURCHARGES M" & vbNewLine
            strQuery &= " ON M.SURCHARGE_CODE = DS.SURCHARGE_CODE" & vbNewLine
            ' Rows are matched on the label and number concatenated, so InvoiceNo must be the
            ' label followed directly by the number as SQL Server renders it as text.
            strQuery &= " WHERE DS.DOCUMENT_LABEL + CAST(DS.DOCUMENT_NO AS VARCHAR) = @InvoiceNo"
            strQuery &= " AND M.SURCHARGE_LEVEL IN ('T','C','I','P')" & vbNewLine
            If strSurchargeCodeStarts <> "" Then
                ' The prefix is passed as a parameter and the '%' is appended in SQL, so "CR"
                ' matches every code beginning with CR. A % or _ inside the prefix still acts as a
                ' wildcard.
                strQuery &= " AND DS.SURCHARGE_CODE LIKE @SurchargeCodeStarts + '%'"
            End If

            Dim cmd As New SqlCommand(strQuery, cn)
            cmd.Parameters.AddWithValue("@InvoiceNo", If(mstrInvoiceNo, ""))
            ' The prefix parameter is always added. When the LIKE clause is absent, SQL Server
            ' ignores the unused parameter.
            cmd.Parameters.AddWithValue("@SurchargeCodeStarts", If(strSurchargeCodeStarts, ""))
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dsOut = ds
            End If

            da = Nothing
            ds = Nothing

            cn.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            cn.Close()
        End Try

        Return dsOut

    End Function

    ''' <summary>
    ''' Deletes only the invoice's surcharges whose master level is 'I'. Rows of other levels stay.
    ''' So do rows whose code has no master record, because the subquery then yields NULL, which
    ''' never equals 'I'.
    ''' </summary>
    Public Function DeleteInvoiceSurcharges() As Boolean

        Dim blnOut As Boolean = False
        Dim strQuery As String

        Try
            Dim cn As New SqlConnection
            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            Dim cmd As SqlCommand
            Using cn
                cmd = New SqlCommand
                cmd.Connection = cn

                strQuery = "DELETE" & vbNewLine
                strQuery &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbNewLine
                strQuery &= " WHERE DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = @InvoiceNo" & vbNewLine
                strQuery &= " AND (SELECT SURCHARGE_LEVEL" _
                        & " FROM PCSDBA.M_SURCHARGES" _
                        & " WHERE SURCHARGE_CODE = PCSDBA.D_DOCUMENT_SURCHARGES.SURCHARGE_CODE) = 'I'"
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("@InvoiceNo", If(mstrInvoiceNo, ""))
                cmd.ExecuteNonQuery()
                blnOut = True
            End Using

            cn.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try

        Return blnOut

    End Function

    ''' <summary>
    ''' Deletes every document surcharge of the estimate in EstimateNo, whatever its level. On any
    ''' exception it returns False without setting ErrorMessage. That happens, for example, when
    ''' EstimateNo is shorter than four characters or its tail is not an integer.
    ''' </summary>
    Public Function DeleteEstimateSurcharges() As Boolean

        Dim blnOut As Boolean = False
        Dim strQuery As String

        Try
            Dim cn As New SqlConnection
            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            Dim cmd As SqlCommand
            Using cn
                cmd = New SqlCommand
                cmd.Connection = cn

                strQuery = "DELETE FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbNewLine
                strQuery &= " WHERE DOCUMENT_LABEL = @DocumentLabel" & vbNewLine
                ' For "ABCD0042" this gives DOCUMENT_LABEL 'ABCD' and DOCUMENT_NO = 42; the number
                ' is parsed to Int32 before it goes into the SQL text.
                strQuery &= " AND DOCUMENT_NO = " & Convert.ToInt32(Right(mstrEstimateNo, Len(mstrEstimateNo) - 4))
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("@DocumentLabel", Left(mstrEstimateNo, 4))
                cmd.ExecuteNonQuery()
                blnOut = True
            End Using

            cn.Close()

        Catch ex As Exception

        End Try

        Return blnOut

    End Function

    ''' <summary>
    ''' Recomputes the invoice's actual profit-and-loss surcharges (clsSTASurchargeActual rows) in
    ''' stages: profit header data, duty and levy outlays, grouped totals, ungrouped surcharges,
    ''' then interest. Contract and invoice surcharges are turned into amounts, and locked actual
    ''' rows keep their stored values. DatabaseLogon, ContractNo and InvoiceNo must be set. Returns
    ''' True only when all three counted stages complete, and any Exit Function returns False.
    ''' blnEstimateAlreadyApplied is ByRef and becomes True once the estimate has been copied to the
    ''' invoice.
    ''' </summary>
    Public Function CalculatePandLData(ByVal blnFirstInvoiceOnContract As Boolean, ByRef blnEstimateAlreadyApplied As Boolean) As Boolean

        Dim blnOut As Boolean = False

        Dim objInvoiceProfitData As clsSTAInvoiceProfitData
        Dim objActualSurcharge As clsSTASurchargeActual
        Dim dsOut As DataSet
        ' Despite its name, this counts completed stages, not errors. It is raised after the
        ' profit data save, the grouped pass and the ungrouped pass, and the result is True only
        ' when it reaches 3.
        Dim intErrorCount As Integer

        Dim dtNewSurcharges As DataTable = Nothing
        Dim drNewSurcharge As DataRow
        Dim dtOldSurcharges As DataTable
        Dim drOldSurcharge As DataRow
        Dim dtContractSurcharges As DataTable
        Dim drContractSurcharge As DataRow
        Dim dtInvoiceSurcharges As DataTable = Nothing
        Dim drInvoiceSurcharge As DataRow
        Dim dtSurchargeCodes As DataTable
        Dim strMessage As String
        Dim strMainKey As String
        Dim strSurchargeCode As String
        Dim strQuery As String
        Dim dblCustomerLevy As Double
        Dim dblSupplierLevy As Double
        Dim dblCustomerDuty As Double
        Dim dblSupplierDuty As Double
        Dim dblInsuranceValue As Double
        Dim dblInsertValue As Double
        Dim dblInvoiceValueGoods As Double
        Dim dblInvoiceValueTotal As Double
        Dim dblSupplierPaidValue As Double
        Dim datPaymentDate As DateTime
        Dim dblFirstRate As Double
        Dim dblContractCurrencyPrice As Double
        Dim dblSurchargeValue As Double
        Dim dateToDate As DateTime
        Dim intLineCount As Short
        Dim intLoop As Short
        Dim intCount As Short

        ' The day-count base for interest: 365 by default, switched to 360 below when the profit
        ' currency is USD.
        Dim dblDays As Integer = 365
        ' Get lookup data.
        dtNewSurcharges = GetGroupedSurcharges(mdl)
        ' Both tables are Nothing when their query finds nothing or fails, because those helpers
        ' discard exceptions. The passes below then skip their loops.
        dtOldSurcharges = GetUnGroupedSurcharges(mdl)
        Dim dobjDefaultSurcharges As DataSet
        Dim dtDefaultSurcharges As DataTable = Nothing
        Dim dobjContractSurcharges As DataSet
        Dim dobjInvoiceSurcharges As DataSet
        Dim strSQL As String = ""

        Dim strActualQuery As String = GetDefaultSurchargesQuery()
        ' strSQL goes in empty and is read back after the call as a message, which is why it is
        ' cleared again before the next ssGetDataset.
        dobjDefaultSurcharges = PEx.Common.ssDatabaseServices.ssGetDataset(mdl, strSQL, strActualQuery, "", "", 0)
        If dobjDefaultSurcharges Is Nothing Then
        Else
            dtDefaultSurcharges = dobjDefaultSurcharges.Tables(0)
        End If

        strSQL = ""
        Dim drInvoiceHeader As DataRow
        strQuery = GetPandLDataQuery(mstrInvoiceNo)
        dsOut = PEx.Common.ssDatabaseServices.ssGetDataset(mdl, strSQL, strQuery, "", "", 0)
        If dsOut Is Nothing Then
            If strSQL = "" Then
                strSQL = "No records found!"
            End If
            MessageBox.Show("Error retrieving contract data:" & vbNewLine & strSQL, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
        Else
            ' Only the first header row is used. ShippingTerm, BankCollection, the currencies and
            ' the payment dates used later all come from it.
            drInvoiceHeader = dsOut.Tables(0).Rows(0)
        End If

        ' Put levies and duty values into profit surcharges
        clsLookups.GetPurchClaimAndCommOnInvoice(mdl, mstrInvoiceNo, dblSupplierLevy, dblSupplierDuty)
        clsLookups.GetSalesClaimAndCommOnInvoice(mdl, mstrInvoiceNo, dblCustomerLevy, dblCustomerDuty)

        ' Ensure that the exchange rate is populated and replace if necessary.
        dblFirstRate = clsLookups.GetFirstRateForContract(mdl, mstrContractNo)
        ' A zero first rate is replaced by 1, so the supplier paid value, supplier duty and
        ' supplier levy can be divided by it below. At rate 1 they pass through unchanged.
        If dblFirstRate = 0 Then
            dblFirstRate = 1
        End If

        Dim dblInvoiceFXR As Double
        clsLookups.GetRelatedInvoiceValues(mdl, mstrInvoiceNo, dblInvoiceFXR, dblInvoiceValueGoods, dblInvoiceValueTotal)
        datPaymentDate = clsLookups.GetPaymentDate(mdl, mstrInvoiceNo)
        dblInsuranceValue = clsLookups.GetInsuranceValue(mdl, mstrInvoiceNo)
        ' The insert value for positive marine percentages is the insurance value when that is
        ' positive, otherwise the invoice total; e.g. insurance 0 and total 20000 give 20000.
        If dblInsuranceValue > 0 Then
            dblInsertValue = dblInsuranceValue
        Else
            dblInsertValue = dblInvoiceValueTotal
        End If

        ' Makes sure a MARI contract surcharge row exists, saving a zero value when it is missing.
        ' An existing row is not changed.
        Dim objScMarine As New clsSTASurchargeContract
        objScMarine.ConnectString = mdl.ConnectString
        objScMarine.ContractNumber = mstrContractNo
        objScMarine.SurchargeCode = "MARI"
        If objScMarine.Retrieve() Then
        Else
            objScMarine.SurchargeValue = 0
            objScMarine.Save()
        End If
        objScMarine = Nothing

        Dim objInvoice As New clsSTAInvoice
        objInvoice.ConnectString = mdl.ConnectString
        objInvoice.InvoiceNumber = mstrInvoiceNo
        ' The invoice record supplies AmountSupplierPaid and InvoiceID. If it cannot be read, the
        ' method stops, and the MARI row above is the only thing written.
        If objInvoice.RetrieveByInvoiceNoOrID(False) = False Then
            MessageBox.Show("Error retrieving invoice record:" & vbNewLine & objInvoice.ErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            objInvoice = Nothing
            Exit Function
        Else
            dblSupplierPaidValue = objInvoice.AmountSupplierPaid
        End If
        ' Example: supplier paid 12500 at a first rate of 1.25 gives a contract currency price of
        ' 10000. This is the base for LOC, for PP percentages and, later, for the interest
        ' principal.
        dblContractCurrencyPrice = dblSupplierPaidValue / dblFirstRate

        ' The estimate is copied to the invoice only on the first invoice and only once, and the
        ' ByRef flag tells the caller not to try again. The copy runs before GetInvoiceSurcharges
        ' below, so the copied rows feed into this calculation.
        If blnFirstInvoiceOnContract And Not blnEstimateAlreadyApplied Then
            If CreateInvoiceSurcharges(objInvoice.InvoiceID, mdl.ErrorLogFile, True, False) Then
                blnEstimateAlreadyApplied = True
            End If
        End If
        ' An invoice-level LCI surcharge marks a bulk letter of credit. It suppresses the contract
        ' LOC percentage in both the grouped and the ungrouped pass.
        Dim blnBulkLetterOfCreditAvailable As Boolean = False
        dobjInvoiceSurcharges = GetInvoiceSurcharges("")
        If dobjInvoiceSurcharges Is Nothing Then
        Else
            dtInvoiceSurcharges = dobjInvoiceSurcharges.Tables(0)
            For intLineCount = 0 To dtInvoiceSurcharges.Rows.Count - 1
                If dtInvoiceSurcharges.Rows(intLineCount)("SURCHARGE_CODE") = "LCI" Then
                    blnBulkLetterOfCreditAvailable = True
                End If
            Next
        End If
        ' Only contract surcharges with a non-zero value are tested here. If none exist, they are
        ' recreated from the defaults and then all rows are re-read, zero ones included. A failed
        ' recreation stops the method with False.
        dobjContractSurcharges = GetContractSurcharges(mdl, mstrContractNo, True)
        If dobjContractSurcharges Is Nothing Then
            If CreateContractSurcharges() Then
                ' Contract surcharges have been recreated from the defaults.
            Else
                ' Some error message may be displayed from the clsSTASurchargeContract object.
                If mstrErrorMessage <> "" Then
                    MessageBox.Show("Contract surcharges could not be recreated!" & vbNewLine & mstrErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show("Contract surcharges could not be recreated!" & vbNewLine & _
                                    "Please check that the contract has a customer, a supplier and customer shipping terms." & vbNewLine & _
                                    "If necessary, also update the invoice from the contract.", mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                Exit Function
            End If
            dobjContractSurcharges = GetContractSurcharges(mdl, mstrContractNo)
            If dobjContractSurcharges Is Nothing Then
            Else
                dtContractSurcharges = dobjContractSurcharges.Tables(0)
            End If
        Else
            dtContractSurcharges = dobjContractSurcharges.Tables(0)
        End If
        objInvoiceProfitData = New clsSTAInvoiceProfitData
        objInvoiceProfitData.ConnectString = mdl.ConnectString
        objInvoiceProfitData.ContractNumber = mstrContractNo
        objInvoiceProfitData.InvoiceNumber = mstrInvoiceNo
        ' Whether or not a profit data row exists, the fields below are set and saved, so the Save
        ' either updates the row or creates it.
        If objInvoiceProfitData.Retrieve() Then
        Else

        End If
        If Not drInvoiceHeader.IsNull("DateSupplierPaid") Then
            objInvoiceProfitData.SupplierPaid = drInvoiceHeader("DateSupplierPaid")
        End If
        If Not drInvoiceHeader.IsNull("PaymentDueDate") Then
            objInvoiceProfitData.PaymentDue = drInvoiceHeader("PaymentDueDate")
        End If
        objInvoiceProfitData.SupplierCurrency = drInvoiceHeader("SupplierCurrency")
        objInvoiceProfitData.ProfitCurrency = drInvoiceHeader("ProfitCurrency")
        ' Goods and total are rounded to two decimals for storage. The unrounded values are still
        ' the ones used in the surcharge calculations below.
        objInvoiceProfitData.InvoiceValueGoods = Math.Round(dblInvoiceValueGoods, 2)
        objInvoiceProfitData.InvoiceValueTotal = Math.Round(dblInvoiceValueTotal, 2)
        objInvoiceProfitData.SupplierPaidValue = dblSupplierPaidValue
        objInvoiceProfitData.ExchangeRate = dblFirstRate
        ' Reset to 0 before saving. The Retrieve after the save reloads the stored row, and
        ' CustomerCreditTotal is later added to the interest principal.
        objInvoiceProfitData.CustomerCreditTotal = 0
        ' An existing PaymentMade is kept. The looked-up payment date is used only when none is
        ' stored and the lookup actually returned a date.
        If objInvoiceProfitData.PaymentMade = New DateTime() Then
            If datPaymentDate <> New DateTime() Then
                objInvoiceProfitData.PaymentMade = datPaymentDate
            End If
        End If
        ' A Save result of 0 is treated as failure and stops the whole calculation. Success counts
        ' as the first of the three stages.
        If objInvoiceProfitData.Save() = 0 Then
            MessageBox.Show("Error saving invoice profit data:" & vbNewLine & objInvoiceProfitData.ErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
        Else
            intErrorCount += 1
        End If
        objInvoiceProfitData.Retrieve()

        ' Populate the duty and levy surcharges.
        Dim intOutlayCount As Short
        Dim strOutlayCode As String
        Dim dblOutlayValue As Double
        Dim blnGroupLocked As Boolean

        ' Count 1 writes customer duty (CUP), 2 supplier duty (SUP) and 3 the negated customer
        ' levy (CCLM); counts 4 to 6 all fall to Case Else and write SCLM. Supplier amounts are
        ' divided by the first rate, e.g. supplier duty 250 at rate 1.25 gives 200. Zero amounts
        ' are not saved.
        For intOutlayCount = 1 To 6
            objActualSurcharge = New clsSTASurchargeActual
            objActualSurcharge.ConnectString = mdl.ConnectString
            objActualSurcharge.ContractNumber = mstrContractNo
            objActualSurcharge.InvoiceNumber = mstrInvoiceNo
            If objActualSurcharge.Retrieve() Then
            End If
            Select Case intOutlayCount
                Case 1
                    strOutlayCode = "CUP"
                    dblOutlayValue = dblCustomerDuty

                Case 2
                    strOutlayCode = "SUP"
                    dblOutlayValue = dblSupplierDuty / dblFirstRate

                Case 3
                    strOutlayCode = "CCLM"
                    dblOutlayValue = -dblCustomerLevy

                Case Else
                    strOutlayCode = "SCLM"
                    dblOutlayValue = dblSupplierLevy / dblFirstRate
            End Select
            objActualSurcharge.SurchargeCode = strOutlayCode
            If dblOutlayValue <> 0 Then
                objActualSurcharge.ActualValue = dblOutlayValue
                If objActualSurcharge.Save() = 0 Then
                    MessageBox.Show("Error saving UP surcharge " & objActualSurcharge.SurchargeCode & " :" & vbNewLine & objActualSurcharge.ErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
        Next
        ' Reset so the grouped pass starts its running total from zero.
        dblOutlayValue = 0

        ' strMainKey starts as the value from ssStrings.ssEncryptionKey, which acts as the marker
        ' that no group has started yet. The check inside the loop skips saving a group total
        ' while strMainKey still holds this value.
        strMainKey = ssStrings.ssEncryptionKey()
        objActualSurcharge = New clsSTASurchargeActual
        ' Rows arrive ordered by group code and then surcharge code, so all codes of a group are
        ' consecutive. On each change of group code, the previous group's running total is saved,
        ' and a fresh actual row is retrieved for the new group. Every matching contract and
        ' invoice surcharge of the group's codes then adds into dblOutlayValue.
        If dtNewSurcharges IsNot Nothing Then
            For intLineCount = 0 To dtNewSurcharges.Rows.Count - 1
                drNewSurcharge = dtNewSurcharges.Rows(intLineCount)
                If drNewSurcharge("SURCHARGE_GROUP_CODE") <> strMainKey Then
                    If strMainKey <> ssStrings.ssEncryptionKey Then
                        If dblOutlayValue <> 0 Then
                            Console.WriteLine("Grouped surcharge total: " & strMainKey & " value: " & dblOutlayValue)
                            objActualSurcharge.ActualValue = dblOutlayValue
                            If objActualSurcharge.Save() = 0 Then
                                If MessageBox.Show("Error saving profit surcharge (group) " & strMainKey & ":" & vbNewLine & objActualSurcharge.ErrorMessage & vbNewLine & "Continue?", _
                                            mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                    objActualSurcharge = New clsSTASurchargeActual
                    objActualSurcharge.ConnectString = mdl.ConnectString
                    objActualSurcharge.ContractNumber = mstrContractNo
                    objActualSurcharge.InvoiceNumber = mstrInvoiceNo
                    strMainKey = drNewSurcharge("SURCHARGE_GROUP_CODE")
                    objActualSurcharge.SurchargeCode = strMainKey
                    dblOutlayValue = 0
                    blnGroupLocked = False
                    If objActualSurcharge.Retrieve() Then
                        blnGroupLocked = objActualSurcharge.SurchargeLocked
                    End If
                End If
                ' A locked group keeps its stored value, so its codes are skipped. The group
                ' change above still fires when the next group starts.
                If blnGroupLocked Then
                    Continue For
                End If
                strSurchargeCode = drNewSurcharge("SURCHARGE_CODE")
                ' Contract surcharges are scanned for the current code. Percentages on contract
                ' rows are whole-number percentages, hence the division by 100 in each case.
                If dtContractSurcharges IsNot Nothing Then
                    For intLoop = 0 To dtContractSurcharges.Rows.Count - 1
                        drContractSurcharge = dtContractSurcharges.Rows(intLoop)
                        If drContractSurcharge("SURCHARGE_CODE") = strSurchargeCode Then
                            Select Case strSurchargeCode
                                Case "CRED", "REJ", "OCC"
                                    If Not drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE") Then
                                        ' e.g. an invoice total of 20000 with a contract
                                        ' percentage of 1.5 adds 300.00.
                                        dblOutlayValue += Math.Round((dblInvoiceValueTotal * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                    End If

                                Case "LEV"
                                    If Not drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE") Then
                                        ' The levy is a percentage of dblInvoiceFXR, the first
                                        ' value returned by GetRelatedInvoiceValues, not of the
                                        ' invoice total.
                                        dblOutlayValue += Math.Round((dblInvoiceFXR * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                    End If

                                Case "LOC"
                                    If blnBulkLetterOfCreditAvailable = False Then
                                        If Not drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE") Then
                                            ' e.g. a contract currency price of 10000 at 2 percent
                                            ' adds 200.00, unless an LCI invoice surcharge was
                                            ' found.
                                            dblOutlayValue += Math.Round((dblContractCurrencyPrice * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                        End If
                                    End If

                                Case "MARI", "USMARI"
                                    If Not drInvoiceHeader.IsNull("CustomerShippingTerm") Then
                                        ' A positive percentage is charged once, on the insert value below, as the
                                        ' ungrouped calculation's later assignment does.
                                        If (drInvoiceHeader("CustomerShippingTerm") = "CIF" Or Left(drInvoiceHeader("CustomerShippingTerm"), 1) = "D") And drContractSurcharge("SURCHARGE_PERCENTAGE") <= 0 Then
                                            dblOutlayValue += Math.Round((dblInsuranceValue * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                        End If
                                    End If
                                    ' When insurance is present but the contract percentage is 0,
                                    ' this code's DEFAULT_VALUE from the defaults table is used
                                    ' instead, and the last matching default row wins. Insurance
                                    ' 30000 with a default of 0.15 adds 45.00.
                                    If dblInsuranceValue > 0 And drContractSurcharge("SURCHARGE_PERCENTAGE") = 0 Then
                                        For intCount = 0 To dtDefaultSurcharges.Rows.Count - 1
                                            If dtDefaultSurcharges.Rows(intCount)("SURCHARGE_CODE") = strSurchargeCode Then
                                                If Not dtDefaultSurcharges.Rows(intCount).IsNull("DEFAULT_VALUE") Then
                                                    dblSurchargeValue = dtDefaultSurcharges.Rows(intCount)("DEFAULT_VALUE")
                                                End If
                                            End If
                                        Next
                                        dblOutlayValue += Math.Round((dblInsuranceValue * dblSurchargeValue) / 100, 2)
                                    End If
                                    If drContractSurcharge("SURCHARGE_PERCENTAGE") > 0 Then
                                        dblOutlayValue += Math.Round((dblInsertValue * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                    End If

                                Case "BANKV"
                                    ' Bank value charges apply only when the customer uses bank
                                    ' collection. A USD profit currency takes the contract value
                                    ' as is. GBP divides it by GetRatePerGBP("USD"), and EUR
                                    ' divides by that rate and then multiplies by
                                    ' GetRatePerGBP("EUR"). With value 50, USD rate 1.25 and EUR
                                    ' rate 1.15, GBP gives 40 and EUR gives 46. Other currencies
                                    ' add nothing.
                                    If drInvoiceHeader("BankCollection") = True Then
                                        If drInvoiceHeader("ProfitCurrency") <> "USD" Then
                                            If drInvoiceHeader("ProfitCurrency") = "GBP" Then
                                                dblOutlayValue += CDbl(If(drContractSurcharge.IsNull("SURCHARGE_VALUE"), 0, drContractSurcharge("SURCHARGE_VALUE"))) / clsLookups.GetRatePerGBP(mdl, "USD")
                                            End If
                                            If drInvoiceHeader("ProfitCurrency") = "EUR" Then
                                                dblOutlayValue += CDbl(If(drContractSurcharge.IsNull("SURCHARGE_VALUE"), 0, drContractSurcharge("SURCHARGE_VALUE"))) / clsLookups.GetRatePerGBP(mdl, "USD") * clsLookups.GetRatePerGBP(mdl, "EUR")
                                            End If
                                        Else
                                            dblOutlayValue += CDbl(If(drContractSurcharge.IsNull("SURCHARGE_VALUE"), 0, drContractSurcharge("SURCHARGE_VALUE")))
                                        End If
                                    End If

                                Case "BANKP"
                                    ' Same currency routing as BANKV, but here the amount is the
                                    ' invoice total times the stored percentage, with no division
                                    ' by 100 and no rounding. A total of 20000 with a stored 0.002
                                    ' in USD adds 40.
                                    If drInvoiceHeader("BankCollection") = True Then
                                        If drInvoiceHeader("ProfitCurrency") <> "USD" Then
                                            If drInvoiceHeader("ProfitCurrency") = "GBP" Then
                                                dblOutlayValue += dblInvoiceValueTotal * CDbl(If(drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE"), 0, drContractSurcharge("SURCHARGE_PERCENTAGE"))) / clsLookups.GetRatePerGBP(mdl, "USD")
                                            End If
                                            If drInvoiceHeader("ProfitCurrency") = "EUR" Then
                                                dblOutlayValue += dblInvoiceValueTotal * CDbl(If(drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE"), 0, drContractSurcharge("SURCHARGE_PERCENTAGE"))) / clsLookups.GetRatePerGBP(mdl, "USD") * clsLookups.GetRatePerGBP(mdl, "EUR")
                                            End If
                                        Else
                                            dblOutlayValue += dblInvoiceValueTotal * CDbl(If(drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE"), 0, drContractSurcharge("SURCHARGE_PERCENTAGE")))
                                        End If
                                    End If

                                Case Else
                                    ' Any other code goes through CalculateSurcharge with
                                    ' conversion 100. A result of -1 marks an unknown application
                                    ' and triggers a question. Answering No returns False, leaving
                                    ' the current group unsaved.
                                    dblSurchargeValue = CalculateSurcharge(drNewSurcharge, drContractSurcharge, dblInvoiceValueGoods, dblContractCurrencyPrice, dblFirstRate, 100)
                                    If dblSurchargeValue = -1 Then
                                        If MessageBox.Show("Invalid invoice surcharge application found for: " & strMainKey & "|" & strSurchargeCode & vbNewLine & _
                                        "Continue?", mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                            Exit Function
                                        End If
                                    Else
                                        dblOutlayValue += dblSurchargeValue
                                    End If
                            End Select
                            If dblOutlayValue <> 0 Then
                                Console.WriteLine("Grouped contract surcharge: " & strMainKey & "|" & strSurchargeCode & " value: " & dblOutlayValue)
                            End If
                        End If
                    Next
                End If
                If dtInvoiceSurcharges IsNot Nothing Then
                    For intLoop = 0 To dtInvoiceSurcharges.Rows.Count - 1
                        drInvoiceSurcharge = dtInvoiceSurcharges.Rows(intLoop)
                        If drInvoiceSurcharge("SURCHARGE_CODE") = strSurchargeCode Then
                            ' Invoice document surcharges use conversion 1, so their stored
                            ' percentage multiplies the value directly instead of being divided by
                            ' 100.
                            dblSurchargeValue = CalculateSurcharge(drNewSurcharge, drInvoiceSurcharge, dblInvoiceValueGoods, dblContractCurrencyPrice, dblFirstRate, 1)
                            If dblSurchargeValue = -1 Then
                                If MessageBox.Show("Invalid invoice surcharge application found for: " & strMainKey & "|" & strSurchargeCode & vbNewLine & _
                                "Continue?", mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                    Exit Function
                                End If
                            Else
                                ' A CREDI invoice surcharge replaces the running total instead of
                                ' adding to it, so amounts accumulated earlier in the same group
                                ' are dropped.
                                If strSurchargeCode = "CREDI" Then
                                    dblOutlayValue = dblSurchargeValue
                                Else
                                    dblOutlayValue += dblSurchargeValue
                                End If
                            End If
                            If dblOutlayValue <> 0 Then
                                Console.WriteLine("Grouped invoice surcharge: " & strMainKey & "|" & strSurchargeCode & " value: " & dblOutlayValue)
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' Inside the loop a group is saved only when the next group starts, so the last group's
        ' total is saved here.
        If dblOutlayValue <> 0 Then
            Console.WriteLine("Grouped surcharge total: " & strMainKey & " value: " & dblOutlayValue)
            objActualSurcharge.ActualValue = dblOutlayValue
            If objActualSurcharge.Save() = 0 Then
                If MessageBox.Show("Error saving profit surcharge (group) " & strMainKey & ":" & vbNewLine & objActualSurcharge.ErrorMessage & vbNewLine & "Continue?", _
                            mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    Exit Function
                End If
            End If
        End If
        ' The second stage is counted even when there are no grouped surcharges at all.
        intErrorCount += 1

        ' Populate the ungrouped surcharges.
        strMainKey = ssStrings.ssEncryptionKey
        objActualSurcharge = New clsSTASurchargeActual
        ' Each code that belongs to no group gets its own actual row. Unlike the grouped pass, the
        ' contract cases assign rather than add, so the last matching contract row sets the value.
        ' Invoice surcharges for the same code then add on top, except CREDI, which replaces the
        ' value.
        If dtOldSurcharges IsNot Nothing Then
            For intLineCount = 0 To dtOldSurcharges.Rows.Count - 1
                drOldSurcharge = dtOldSurcharges.Rows(intLineCount)
                objActualSurcharge = New clsSTASurchargeActual
                objActualSurcharge.ConnectString = mdl.ConnectString
                objActualSurcharge.ContractNumber = mstrContractNo
                objActualSurcharge.InvoiceNumber = mstrInvoiceNo
                strSurchargeCode = drOldSurcharge("SURCHARGE_CODE")
                objActualSurcharge.SurchargeCode = strSurchargeCode
                ' A locked actual row keeps its stored value.
                If objActualSurcharge.Retrieve() Then
                    If objActualSurcharge.SurchargeLocked Then
                        Continue For
                    End If
                End If
                dblOutlayValue = 0
                If dtContractSurcharges IsNot Nothing Then
                    For intLoop = 0 To dtContractSurcharges.Rows.Count - 1
                        drContractSurcharge = dtContractSurcharges.Rows(intLoop)
                        If drContractSurcharge("SURCHARGE_CODE") = strSurchargeCode Then
                            Select Case strSurchargeCode
                                Case "CRED", "REJ", "OCC"
                                    If Not drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE") Then
                                        dblOutlayValue = Math.Round((dblInvoiceValueTotal * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                    End If

                                Case "LEV"
                                    If Not drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE") Then
                                        dblOutlayValue = Math.Round((dblInvoiceFXR * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                    End If

                                Case "LOC"
                                    If blnBulkLetterOfCreditAvailable = False Then
                                        If Not drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE") Then
                                            dblOutlayValue = Math.Round((dblContractCurrencyPrice * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                        End If
                                    End If

                                ' For CIF or D terms the insurance-based amount is set first. The
                                ' later branches may overwrite it: with the default value when the
                                ' percentage is 0 and insurance exists, or with the insert-value
                                ' amount when the percentage is positive.
                                Case "MARI", "USMARI"
                                    If Not drInvoiceHeader.IsNull("CustomerShippingTerm") Then
                                        If drInvoiceHeader("CustomerShippingTerm") = "CIF" Or Left(drInvoiceHeader("CustomerShippingTerm"), 1) = "D" Then
                                            dblOutlayValue = Math.Round((dblInsuranceValue * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                        End If
                                    End If
                                    If dblInsuranceValue > 0 And drContractSurcharge("SURCHARGE_PERCENTAGE") = 0 Then
                                        For intCount = 0 To dtDefaultSurcharges.Rows.Count - 1
                                            If dtDefaultSurcharges.Rows(intCount)("SURCHARGE_CODE") = strSurchargeCode Then
                                                If Not dtDefaultSurcharges.Rows(intCount).IsNull("DEFAULT_VALUE") Then
                                                    dblSurchargeValue = dtDefaultSurcharges.Rows(intCount)("DEFAULT_VALUE")
                                                End If
                                            End If
                                        Next
                                        dblOutlayValue = Math.Round((dblInsuranceValue * dblSurchargeValue) / 100, 2)
                                    End If
                                    If drContractSurcharge("SURCHARGE_PERCENTAGE") > 0 Then
                                        dblOutlayValue = Math.Round((dblInsertValue * drContractSurcharge("SURCHARGE_PERCENTAGE")) / 100, 2)
                                    End If

                                Case "BANKV"
                                    If drInvoiceHeader("BankCollection") = True Then
                                        If drInvoiceHeader("ProfitCurrency") <> "USD" Then
                                            If drInvoiceHeader("ProfitCurrency") = "GBP" Then
                                                dblOutlayValue = CDbl(If(drContractSurcharge.IsNull("SURCHARGE_VALUE"), 0, drContractSurcharge("SURCHARGE_VALUE"))) / clsLookups.GetRatePerGBP(mdl, "USD")
                                            End If
                                            If drInvoiceHeader("ProfitCurrency") = "EUR" Then
                                                dblOutlayValue = CDbl(If(drContractSurcharge.IsNull("SURCHARGE_VALUE"), 0, drContractSurcharge("SURCHARGE_VALUE"))) / clsLookups.GetRatePerGBP(mdl, "USD") * clsLookups.GetRatePerGBP(mdl, "EUR")
                                            End If
                                        Else
                                            dblOutlayValue = CDbl(If(drContractSurcharge.IsNull("SURCHARGE_VALUE"), 0, drContractSurcharge("SURCHARGE_VALUE")))
                                        End If
                                    End If

                                Case "BANKP"
                                    If drInvoiceHeader("BankCollection") = True Then
                                        If drInvoiceHeader("ProfitCurrency") <> "USD" Then
                                            If drInvoiceHeader("ProfitCurrency") = "GBP" Then
                                                dblOutlayValue = dblInvoiceValueTotal * CDbl(If(drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE"), 0, drContractSurcharge("SURCHARGE_PERCENTAGE"))) / clsLookups.GetRatePerGBP(mdl, "USD")
                                            End If
                                            If drInvoiceHeader("ProfitCurrency") = "EUR" Then
                                                dblOutlayValue = dblInvoiceValueTotal * CDbl(If(drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE"), 0, drContractSurcharge("SURCHARGE_PERCENTAGE"))) / clsLookups.GetRatePerGBP(mdl, "USD") * clsLookups.GetRatePerGBP(mdl, "EUR")
                                            End If
                                        Else
                                            dblOutlayValue = dblInvoiceValueTotal * CDbl(If(drContractSurcharge.IsNull("SURCHARGE_PERCENTAGE"), 0, drContractSurcharge("SURCHARGE_PERCENTAGE")))
                                        End If
                                    End If

                                Case Else
                                    ' Here too -1 flags an unknown application, and answering No
                                    ' returns False. Otherwise the result becomes the code's
                                    ' value.
                                    dblSurchargeValue = CalculateSurcharge(drOldSurcharge, drContractSurcharge, dblInvoiceValueGoods, dblContractCurrencyPrice, dblFirstRate, 100)
                                    If dblSurchargeValue = -1 Then
                                        If MessageBox.Show("Invalid invoice surcharge application found for: " & strSurchargeCode & vbNewLine & _
                                        "Continue?", mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                            Exit Function
                                        End If
                                    Else
                                        dblOutlayValue = dblSurchargeValue
                                    End If
                            End Select

                            If dblOutlayValue <> 0 Then
                                Console.WriteLine("Ungrouped contract surcharge: " & strSurchargeCode & " value: " & dblOutlayValue)
                            End If
                        End If
                    Next
                End If
                If dtInvoiceSurcharges IsNot Nothing Then
                    For intLoop = 0 To dtInvoiceSurcharges.Rows.Count - 1
                        drInvoiceSurcharge = dtInvoiceSurcharges.Rows(intLoop)
                        If drInvoiceSurcharge("SURCHARGE_CODE") = strSurchargeCode Then
                            dblSurchargeValue = CalculateSurcharge(drOldSurcharge, drInvoiceSurcharge, dblInvoiceValueGoods, dblContractCurrencyPrice, dblFirstRate, 1)
                            If dblSurchargeValue = -1 Then
                                If MessageBox.Show("Invalid invoice surcharge application found for: " & strMainKey & "|" & strSurchargeCode & vbNewLine & _
                                "Continue?", mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                    Exit Function
                                End If
                            Else
                                If strSurchargeCode = "CREDI" Then
                                    dblOutlayValue = dblSurchargeValue
                                Else
                                    dblOutlayValue += dblSurchargeValue
                                End If
                            End If
                        End If
                    Next
                End If

                ' Only non-zero results are saved, so a code whose value works out to 0 keeps
                ' whatever actual value was stored before.
                If dblOutlayValue <> 0 Then
                    Console.WriteLine("Ungrouped invoice surcharge: " & strSurchargeCode & " value: " & dblOutlayValue)
                    objActualSurcharge.ActualValue = dblOutlayValue
                    If objActualSurcharge.Save() = 0 Then
                        If MessageBox.Show("Error saving profit surcharge (group) " & strMainKey & ":" & vbNewLine & objActualSurcharge.ErrorMessage & vbNewLine & "Continue?", _
                                    mdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                            Exit Function
                        End If
                    End If
                End If
            Next
        End If
        ' The third and last counted stage; the interest stage below does not affect the result.
        intErrorCount += 1

        ' Calculate and save interest.
        dtDefaultSurcharges = Nothing
        dtContractSurcharges = Nothing
        dtInvoiceSurcharges = Nothing
        dtNewSurcharges = Nothing
        dtOldSurcharges = Nothing
        drContractSurcharge = Nothing
        drInvoiceSurcharge = Nothing
        drNewSurcharge = Nothing
        drOldSurcharge = Nothing
        Dim dblInterestValue As Double = 0
        objActualSurcharge = New clsSTASurchargeActual
        objActualSurcharge.ConnectString = mdl.ConnectString
        objActualSurcharge.ContractNumber = mstrContractNo
        objActualSurcharge.InvoiceNumber = mstrInvoiceNo
        objActualSurcharge.SurchargeCode = "INT"
        ' A locked INT row keeps its stored interest, and the method jumps past the interest
        ' stage.
        If objActualSurcharge.Retrieve() Then
            If objActualSurcharge.SurchargeLocked Then
                GoTo FinishedPnL
            End If
        End If

        ' Interest runs only when DateSupplierPaid is present and later than DateTime's default
        ' value.
        If Not drInvoiceHeader.IsNull("DateSupplierPaid") Then
            ' We do not run interest until the invoice has been paid.
            If drInvoiceHeader("DateSupplierPaid") > New DateTime Then

                ' A failed or empty master list shows a message and returns False, after the
                ' outlay, grouped and ungrouped values have already been saved.
                dsOut = GetAllSurcharges(mdl)
                If dsOut Is Nothing Then
                    MessageBox.Show("Error retrieving surcharge list.", mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Function
                Else
                    dtSurchargeCodes = dsOut.Tables(0)
                End If
                dsOut = GetActualSurcharges(mdl, mstrContractNo, mstrInvoiceNo)
                If dsOut Is Nothing Then
                Else
                    dtOldSurcharges = dsOut.Tables(0)
                End If

                Dim strFromDate As String
                Dim strToDate As String
                Dim intDays As Integer
                Dim intTotalDays As Integer

                ' The interest period ends at PaymentMade when that is set, otherwise at
                ' PaymentDue, otherwise today.
                If objInvoiceProfitData.PaymentMade <> New DateTime Then
                    dateToDate = objInvoiceProfitData.PaymentMade
                Else
                    If objInvoiceProfitData.PaymentDue <> New DateTime Then
                        dateToDate = objInvoiceProfitData.PaymentDue
                    Else
                        dateToDate = Date.Today
                    End If
                End If
                ' Only USD uses a 360-day base; every other profit currency keeps 365.
                Select Case objInvoiceProfitData.ProfitCurrency
                    Case "USD"
                        dblDays = 360
                End Select
                dblContractCurrencyPrice += objInvoiceProfitData.CustomerCreditTotal
                If dtOldSurcharges IsNot Nothing Then
                    For intLineCount = 0 To dtSurchargeCodes.Rows.Count - 1
                        Select Case dtSurchargeCodes.Rows(intLineCount).Item("SURCHARGE_LEVEL")
                            Case "I", "O"
                                strSurchargeCode = dtSurchargeCodes.Rows(intLineCount).Item("SURCHARGE_CODE")
                                For intLoop = 0 To dtOldSurcharges.Rows.Count - 1
                                    If dtOldSurcharges.Rows(intLoop).Item("SURCHARGE_CODE") = strSurchargeCode Then
                                        dblContractCurrencyPrice += dtOldSurcharges.Rows(intLoop)("ACTUAL_VALUE")
                                    End If
                                Next
                            Case Else
                        End Select
                    Next
                End If
                ' Interest will be calculated using the supplier payment date not the payment profile dates.
                strFromDate = ssDatesAndTimes.ssSQLDateString(objInvoiceProfitData.SupplierPaid)
                ' The from and to strings bound the rate-change lookup. The rate in force on the
                ' from date is fetched separately by GetInterestRate.
                strToDate = ssDatesAndTimes.ssSQLDateString2359(dateToDate)
                Dim datTo As String
                Dim dblRate As Double
                dblRate = clsLookups.GetInterestRate(mdl, objInvoiceProfitData.ProfitCurrency, strFromDate)
                dsOut = clsLookups.GetInterestRates(mdl, objInvoiceProfitData.ProfitCurrency, strFromDate, strToDate)
                If dsOut IsNot Nothing Then
                    If dsOut.Tables(0).Rows.Count > 0 Then
                        ' The first period starts at the supplier paid date. It is converted to
                        ' text here and parsed back with Convert.ToDateTime for each DateDiff.
                        Dim strPrevDate As String = objInvoiceProfitData.SupplierPaid

                        ' Each rate change closes a period running from the previous date to
                        ' DATEOFCHANGE at the rate then in force, after which NEWRATE applies.
                        ' Take a principal of 10000 at 5 percent, a change to 6 percent after 73
                        ' days and an end at day 146, on a 365 base. That gives 100 + 120 = 220.
                        For intLineCount = 0 To dsOut.Tables(0).Rows.Count - 1
                            datTo = dsOut.Tables(0).Rows(intLineCount).Item("DATEOFCHANGE")
                            intDays = DateDiff(DateInterval.Day, Convert.ToDateTime(strPrevDate), Convert.ToDateTime(datTo))
                            dblInterestValue += (dblContractCurrencyPrice * dblRate / (dblDays) / 100) * intDays
                            strPrevDate = datTo
                            dblRate = dsOut.Tables(0).Rows(intLineCount).Item("NEWRATE")
                        Next
                        ' The final period runs from the last change to the end date at the last
                        ' NEWRATE.
                        intDays = DateDiff(DateInterval.Day, Convert.ToDateTime(strPrevDate), Convert.ToDateTime(dateToDate))
                        dblInterestValue += (dblContractCurrencyPrice * dblRate / (dblDays) / 100) * intDays
                    Else
                        ' With no rate changes, one rate covers the whole period; e.g. 10000 at 5
                        ' percent for 73 days on a 365 base gives 100.
                        intTotalDays = DateDiff(DateInterval.Day, objInvoiceProfitData.SupplierPaid, dateToDate)
                        dblInterestValue = (dblContractCurrencyPrice * dblRate / (dblDays)) * intTotalDays / 100
                    End If
                Else
                    ' A lookup that returns Nothing falls back to the same single-rate formula.
                    intTotalDays = DateDiff(DateInterval.Day, objInvoiceProfitData.SupplierPaid, dateToDate)
                    dblInterestValue = (dblContractCurrencyPrice * dblRate / (dblDays)) * intTotalDays / 100
                End If

                ' Only positive interest is stored, rounded to two decimals. Zero or negative
                ' interest leaves the INT row as it was.
                If dblInterestValue > 0 Then
                    dblInterestValue = Math.Round(dblInterestValue, 2)

                    objActualSurcharge.ActualValue = dblInterestValue
                    If objActualSurcharge.Save() = 0 Then
                        MessageBox.Show("Error saving interest:" & vbNewLine & objActualSurcharge.ErrorMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
                If dblOutlayValue <> 0 Then
                    Console.WriteLine("Interest surcharge: value: " & dblInterestValue)
                End If
            End If
        End If
        ' End of interest calculations.

FinishedPnL:

        Try

        Catch ex As Exception
            strMessage = ex.Message
            MessageBox.Show("An Error occurred in the P&L calculations for " & mstrContractNo & "/" & mstrInvoiceNo & ":" & vbNewLine & _
                       strMessage, mdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
            strMessage = Format(DateTime.Today, "dd/MM/yy") & " Error in clsSurcharges:CalculatePandLData: " & strMessage
            ssLogFiles.AddToFile(mdl.ErrorLogFile, strMessage)
        End Try

        ' True only when all three counted stages finished.
        If intErrorCount = 3 Then
            blnOut = True
        End If

        objInvoice = Nothing
        dsOut = Nothing
        dtOldSurcharges = Nothing
        dtSurchargeCodes = Nothing
        drInvoiceHeader = Nothing
        objInvoiceProfitData = Nothing
        objActualSurcharge = Nothing

        GC.Collect()

        Return blnOut

    End Function

    ''' <summary>
    ''' Deletes the invoice's actual surcharges except those whose master level is 'P'. Rows with no
    ''' master record give a NULL level, which fails the &lt;&gt; 'P' test, so those are kept as
    ''' well.
    ''' </summary>
    Public Function DeleteActualSurcharges() As Boolean

        Dim blnOut As Boolean = False
        Dim strQuery As String

        Try
            Dim cn As New SqlConnection
            cn.ConnectionString = mdl.ConnectString
            cn.Open()

            Dim cmd As SqlCommand
            Using cn
                cmd = New SqlCommand
                cmd.Connection = cn

                strQuery = "DELETE" & vbNewLine
                strQuery &= " FROM PCSDBA.STA_SURCHARGES_ACTUAL" & vbNewLine
                strQuery &= " WHERE ContractNumber = @ContractNo" & vbNewLine
                strQuery &= " AND InvoiceNumber = @InvoiceNo" & vbNewLine
                strQuery &= " AND (SELECT SURCHARGE_LEVEL FROM PCSDBA.M_SURCHARGES" _
                        & " WHERE SURCHARGE_CODE = PCSDBA.STA_SURCHARGES_ACTUAL.SURCHARGE_CODE) <> 'P'"
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("@ContractNo", If(mstrContractNo, ""))
                cmd.Parameters.AddWithValue("@InvoiceNo", If(mstrInvoiceNo, ""))
                cmd.ExecuteNonQuery()
                blnOut = True
            End Using

            cn.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try

        Return blnOut

    End Function

    ''' <summary>
    ''' Builds a master-list query whose amount columns are fixed zeros plus an empty detail,
    ''' matching the amount columns of GetDocumentSurchargesQuery. The mode picks the allowed
    ''' levels, and an unrecognised mode adds no level filter.
    ''' </summary>
    Public Function GetAllSurchargesQuery(ByVal strMode As String) As String

        Dim strQuery As String

        strQuery = "SELECT SURCHARGE_CODE," & vbNewLine
        strQuery &= " SURCHARGE_NAME," & vbNewLine
        strQuery &= " SURCHARGE_APPLICATION," & vbNewLine
        strQuery &= " SURCHARGE_LEVEL," & vbNewLine
        strQuery &= " 0 AS SURCHARGE_PERCENTAGE," & vbNewLine
        strQuery &= " 0 AS SURCHARGE_VALUE," & vbNewLine
        strQuery &= " 0 AS SURCHARGE_PRICE," & vbNewLine
        strQuery &= " 0 AS SURCHARGE_QUANTITY," & vbNewLine
        strQuery &= " 0 AS SURCHARGE_ISNEGATIVE," & vbNewLine
        strQuery &= " '' AS SURCHARGE_DETAIL"
        strQuery &= " FROM PCSDBA.M_SURCHARGES" & vbNewLine
        strQuery &= " WHERE COMPANY = '" & mdl.CompanyCode & "'" & vbNewLine

        Select Case strMode
            Case "Estimate"
                strQuery &= " AND SURCHARGE_LEVEL IN ('E','I','T')" & vbNewLine

            Case "Invoice"
                strQuery &= " AND SURCHARGE_LEVEL IN ('P','I','T')" & vbNewLine

            Case "Recharge"
                strQuery &= " AND SURCHARGE_LEVEL IN ('R','N')" & vbNewLine

            Case "Contract"
                strQuery &= " AND SURCHARGE_LEVEL IN ('C')" & vbNewLine

            Case Else

        End Select

        ' Sorted by print sequence, then by name.
        strQuery &= " ORDER BY PRINT_SEQ, SURCHARGE_NAME"

        Return strQuery

    End Function

    Public Function GetDocumentSurchargesQuery(ByVal strMode As String) As String

        Dim strQuery As String

        strQuery = "SELECT DS.COMPANY," & vbNewLine
        strQuery &= " DS.DOCUMENT_LABEL + CAST(DS.DOCUMENT_NO AS VARCHAR) AS DOCUMENT_NO," & vbNewLine
        strQuery &= " DS.SURCHARGE_CODE," & vbNewLine
        strQuery &= " DS.SURCHARGE_REPLICA_SEQ," & vbNewLine
        strQuery &= " M.SURCHARGE_NAME," & vbNewLine
        strQuery &= " M.SURCHARGE_APPLICATION," & vbNewLine
        strQuery &= " M.SURCHARGE_LEVEL," & vbNewLine
        strQuery &= " ISNULL(DS.SURCHARGE_PERCENTAGE,0) AS SURCHARGE_PERCENTAGE," & vbNewLine
        strQuery &= " ISNULL(DS.SURCHARGE_VALUE,0) AS SURCHARGE_VALUE," & vbNewLine
        strQuery &= " ISNULL(DS.SURCHARGE_PRICE,0) AS SURCHARGE_PRICE," & vbNewLine
        strQuery &= " ISNULL(DS.SURCHARGE_QUANTITY,0) AS SURCHARGE_QUANTITY," & vbNewLine
        strQuery &= " ISNULL(DS.SURCHARGE_ISNEGATIVE,0) AS SURCHARGE_ISNEGATIVE," & vbNewLine
        strQuery &= " ISNULL(DS.SURCHARGE_DETAIL,'') AS SURCHARGE_DETAIL"
        strQuery &= " FROM PCSDBA.D_DOCUMENT_SURCHARGES DS" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.M_SURCHARGES M" & vbNewLine
        strQuery &= " ON M.COMPANY = DS.COMPANY" & vbNewLine
        strQuery &= " AND M.SURCHARGE_CODE = DS.SURCHARGE_CODE" & vbNewLine
        strQuery &= " WHERE DS.COMPANY = '" & mdl.CompanyCode & "'" & vbNewLine
        strQuery &= " AND DS.DOCUMENT_LABEL + CAST(DS.DOCUMENT_NO AS VARCHAR) = "

        Select Case strMode
            Case "Estimate"
                strQuery &= "'" & SqlText(mstrEstimateNo) & "'" & vbNewLine
                strQuery &= " AND M.SURCHARGE_LEVEL IN ('E','I','T')" & vbNewLine

            Case "EstimateFromInvoice"
                ' The returned text is appended straight after "= " with no quotes added, so it
                ' must already be a complete SQL expression, such as a quoted literal.
                strQuery &= clsEstimate.GetEstimateDocNoFromInvoice(mstrInvoiceNo, False, True) & vbNewLine
                strQuery &= " AND M.SURCHARGE_LEVEL IN ('I')" & vbNewLine

            Case "Invoice"
                strQuery &= "'" & SqlText(mstrInvoiceNo) & "'" & vbNewLine
                strQuery &= " AND M.SURCHARGE_LEVEL IN ('P','I','T','N')" & vbNewLine
                ' In purchase invoice mode, only the purchase-side applications PP and VP are
                ' returned.
                If mblnPurchaseInvoiceMode Then
                    strQuery &= " AND M.SURCHARGE_APPLICATION IN ('PP','VP')" & vbNewLine
                End If

            Case "Recharge"
                strQuery &= "'" & SqlText(mstrInvoiceNo) & "'" & vbNewLine
                strQuery &= " AND M.SURCHARGE_LEVEL IN ('R','N')" & vbNewLine

            Case Else
        End Select
        strQuery &= " ORDER BY M.PRINT_SEQ, DS.SURCHARGE_CODE"

        Return strQuery

    End Function

    ''' <summary>
    ''' Joins the invoice document to its STA invoice, contract, customer shipping term, customer,
    ''' supplier and the contract's purchase order documents ('PO' with the same REFERENCE_1). One
    ''' row comes back per matching purchase order, and CalculatePandLData uses only the first.
    ''' BULKLC comes from the supplier's agent through a LEFT JOIN, so it is NULL when the supplier
    ''' has no agent.
    ''' </summary>
    Private Function GetPandLDataQuery(ByVal strInvoiceNo As String) As String

        Dim strQuery As String

        strQuery = "SELECT D.DOCUMENT_NO As InvoiceNumber," & vbNewLine
        strQuery &= " D.REFERENCE_1 As ContractNumber," & vbNewLine
        strQuery &= " I.CONTAINERID," & vbNewLine
        strQuery &= " D.CREATED_DATE," & vbNewLine
        strQuery &= " D.DOCUMENT_DATE," & vbNewLine
        strQuery &= " D.DUE_DATE As PaymentDueDate," & vbNewLine
        strQuery &= " D.INVOICE_STATUS," & vbNewLine
        strQuery &= " I.DATESUPPLIERPAID As DateSupplierpaid," & vbNewLine
        strQuery &= " DP.REFERENCE_6 AS SPDAYS," & vbNewLine
        strQuery &= " D.REFERENCE_6 AS CPDAYS," & vbNewLine
        strQuery &= " STS.SHIPPINGTERMCODE AS CUSTOMERSHIPPINGTERM," & vbNewLine
        strQuery &= " D.DOCUMENT_CURRENCY AS PROFITCURRENCY," & vbNewLine
        strQuery &= " CO_1.BANKCOLLECTION," & vbNewLine
        strQuery &= " CO_3.BULKLC," & vbNewLine
        strQuery &= " DP.DOCUMENT_CURRENCY AS SUPPLIERCURRENCY," & vbNewLine
        ' The following is not currently used on P&L calcs.
        strQuery &= " (SELECT C.COUNTRYNAME" & vbNewLine
        strQuery &= " FROM PCSDBA.STA_COUNTRIES C" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.STA_PORTS P" & vbNewLine
        strQuery &= " ON C.CountryID = P.CountryID" & vbNewLine
        strQuery &= " WHERE P.PORTID = CH.DESTINATION) AS PORTCOUNTRY" & vbNewLine
        strQuery &= " FROM DSDBA.DOCUMENTS D" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.STA_INVOICES I" & vbNewLine
        strQuery &= " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.STA_CONTRACT_HEADERS CH" & vbNewLine
        strQuery &= " ON I.CONTRACTNUMBER = CH.CONTRACTNUMBER" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.STA_SHIPPINGTERMS STS" & vbNewLine
        strQuery &= " ON STS.SHIPPINGTERMID = D.REFERENCE_2" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.STA_COMPANIES AS CO_1" & vbNewLine
        strQuery &= " ON CH.CUSTOMERID = CO_1.CompanyID" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.STA_COMPANIES AS CO_2" & vbNewLine
        strQuery &= " ON CH.SUPPLIERID = CO_2.CompanyID" & vbNewLine
        strQuery &= " LEFT JOIN PCSDBA.STA_COMPANIES AS CO_3" & vbNewLine
        strQuery &= " ON CO_2.AGENTID = CO_3.CompanyID" & vbNewLine
        strQuery &= " INNER JOIN DSDBA.DOCUMENTS DP" & vbNewLine
        strQuery &= " ON DP.REFERENCE_1 = D.REFERENCE_1" & vbNewLine
        strQuery &= " WHERE DP.DOCUMENT_TYPE = 'PO'" & vbNewLine
        strQuery &= " AND D.DOCUMENT_NO = '" & SqlText(strInvoiceNo) & "'"

        Return strQuery

    End Function

    ''' <summary>
    ''' With a code, the query returns that one default, unsorted; without one, it returns all
    ''' defaults in print order.
    ''' </summary>
    Public Function GetDefaultSurchargesQuery(Optional ByVal strCode As String = "") As String

        Dim strQuery As String

        strQuery = "SELECT SD.SURCHARGE_CODE," & vbNewLine
        strQuery &= " M.SURCHARGE_NAME," & vbNewLine
        strQuery &= " M.SURCHARGE_APPLICATION," & vbNewLine
        strQuery &= " M.SURCHARGE_LEVEL," & vbNewLine
        strQuery &= " SD.DEFAULT_VALUE" & vbNewLine
        strQuery &= " FROM PCSDBA.STA_SURCHARGES_DEFAULT SD" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.M_SURCHARGES M" & vbNewLine
        strQuery &= " ON M.SURCHARGE_CODE = SD.SURCHARGE_CODE" & vbNewLine
        If strCode <> "" Then
            strQuery &= " WHERE SD.SURCHARGE_CODE = '" & SqlText(strCode) & "'" & vbNewLine
        Else
            strQuery &= " ORDER BY M.PRINT_SEQ, SD.SURCHARGE_CODE"
        End If

        Return strQuery

    End Function

    ''' <summary>
    ''' The mode selects the levels returned for the contract and invoice. An empty or unrecognised
    ''' mode adds no level filter, which is what GetActualSurcharges relies on to see every level.
    ''' </summary>
    Public Function GetActualSurchargesQuery(ByVal strMode As String) As String

        Dim strQuery As String
        Dim strSurchargeLevels As String

        strQuery = "SELECT SCA.ContractNumber," & vbNewLine
        strQuery &= " SCA.SURCHARGE_CODE," & vbNewLine
        strQuery &= " M.SURCHARGE_NAME," & vbNewLine
        strQuery &= " M.SURCHARGE_APPLICATION," & vbNewLine
        strQuery &= " M.SURCHARGE_LEVEL," & vbNewLine
        strQuery &= " SCA.SURCHARGE_LOCKED," & vbNewLine
        strQuery &= " ISNULL(SCA.ACTUAL_VALUE,0) AS ACTUAL_VALUE" & vbNewLine
        strQuery &= " FROM PCSDBA.STA_SURCHARGES_ACTUAL SCA" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.M_SURCHARGES M" & vbNewLine
        strQuery &= " ON M.SURCHARGE_CODE = SCA.SURCHARGE_CODE" & vbNewLine
        Select Case strMode
            Case "Purchase"
                strSurchargeLevels = "('Todo')"
            Case "Contract"
                strSurchargeLevels = "('C')"
            Case "Invoice"
                strSurchargeLevels = "('T','I','P')"
            Case "Price"
                strSurchargeLevels = "('O')"
            Case "Recharge"
                strSurchargeLevels = "('R','N')"
            Case Else
                strSurchargeLevels = ""
        End Select
        strQuery &= " WHERE SCA.ContractNumber = '" & SqlText(mstrContractNo) & "'" & vbNewLine
        strQuery &= " AND SCA.InvoiceNumber = '" & SqlText(mstrInvoiceNo) & "'" & vbNewLine
        If strSurchargeLevels <> "" Then
            strQuery &= " AND M.SURCHARGE_LEVEL IN " & strSurchargeLevels & vbNewLine
        End If
        strQuery &= " ORDER BY M.PRINT_SEQ, SCA.SURCHARGE_CODE" & vbNewLine

        Return strQuery

    End Function

    ''' <summary>
    ''' blnOnlyWithValue keeps only rows whose percentage or value is non-zero after ISNULL.
    ''' CalculatePandLData uses that form to decide whether the contract surcharges must be
    ''' recreated.
    ''' </summary>
    Public Function GetContractSurchargesQuery(ByVal blnOnlyWithValue As Boolean) As String

        Dim strQuery As String

        strQuery = "SELECT SC.ContractNumber," & vbNewLine
        strQuery &= " SC.SURCHARGE_CODE," & vbNewLine
        strQuery &= " M.SURCHARGE_NAME," & vbNewLine
        strQuery &= " M.SURCHARGE_APPLICATION," & vbNewLine
        strQuery &= " M.SURCHARGE_LEVEL," & vbNewLine
        strQuery &= " ISNULL(SC.SURCHARGE_PERCENTAGE,0) AS SURCHARGE_PERCENTAGE," & vbNewLine
        strQuery &= " ISNULL(SC.SURCHARGE_VALUE,0) AS SURCHARGE_VALUE" & vbNewLine
        strQuery &= " FROM PCSDBA.STA_SURCHARGES_CONTRACT SC" & vbNewLine
        strQuery &= " INNER JOIN PCSDBA.M_SURCHARGES M" & vbNewLine
        strQuery &= " ON M.SURCHARGE_CODE = SC.SURCHARGE_CODE" & vbNewLine
        strQuery &= " WHERE SC.ContractNumber = '" & SqlText(mstrContractNo) & "'" & vbNewLine
        If blnOnlyWithValue Then
            strQuery &= " AND (ISNULL(SC.SURCHARGE_PERCENTAGE,0) <> 0" & vbNewLine
            strQuery &= " OR ISNULL(SC.SURCHARGE_VALUE,0) <> 0)" & vbNewLine
        End If
        strQuery &= " ORDER BY M.PRINT_SEQ, SC.SURCHARGE_CODE" & vbNewLine

        Return strQuery

    End Function

    ''' <summary>
    ''' Scans the first table for SURCHARGE_CODE = strCode and returns 0 when the code is absent.
    ''' When several rows share the code, the last match wins. A matching row's DEFAULT_VALUE must
    ''' not be DBNull.
    ''' </summary>
    Public Shared Function GetDefaultSurcharge(ByVal dsIn As DataSet, ByVal strCode As String) As Double

        Dim dblOut As Double = 0
        Dim intLookAhead As Short

        For intLookAhead = 0 To dsIn.Tables(0).Rows.Count - 1
            If dsIn.Tables(0).Rows(intLookAhead)("SURCHARGE_CODE") = strCode Then
                dblOut = dsIn.Tables(0).Rows(intLookAhead)("DEFAULT_VALUE")
            End If
        Next

        Return dblOut

    End Function

    ''' <summary>
    ''' Fills a combo with a placeholder row (code XX) followed by the active surcharges of the
    ''' given levels. Sorting by the constant first column and then by description keeps the
    ''' placeholder first. strSurchargeLevelAsInClause is inserted verbatim and must include its
    ''' parentheses, e.g. "('C','I')". Errors are shown in a message box.
    ''' </summary>
    Public Shared Sub PopulateSurchargesCombo(ByVal dl As clsDatabaseLogon, ByVal cboToPop As ComboBox, ByVal strSurchargeLevelAsInClause As String)

        Dim cn As New SqlConnection
        cn.ConnectionString = dl.ConnectString
        cn.Open()

        Try
            Dim strQuery As String
            ' UNION also removes exact duplicate rows.
            strQuery = "SELECT 1, 'XX' AS CODE, '<Select Surcharge>' AS DESCRIPTION" & vbNewLine
            strQuery &= " UNION SELECT 2, SURCHARGE_CODE AS CODE," & vbNewLine
            strQuery &= " SURCHARGE_NAME AS DESCRIPTION" & vbNewLine
            strQuery &= " FROM PCSDBA.M_SURCHARGES" & vbNewLine
            strQuery &= " WHERE SURCHARGE_LEVEL IN " & strSurchargeLevelAsInClause & vbNewLine
            strQuery &= " AND STATUS = 'A'" & vbNewLine
            strQuery &= " ORDER BY 1, 3"

            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            cboToPop.DataSource = Nothing
            cboToPop.DataSource = ds.Tables(0)
            cboToPop.ValueMember = "CODE"
            cboToPop.DisplayMember = "DESCRIPTION"
            ' Index 0 selects the placeholder row. The fallback to -1 covers a list that cannot
            ' take that index.
            Try
                cboToPop.SelectedIndex = 0
            Catch exIndex As Exception
                cboToPop.SelectedIndex = -1
            End Try

            da = Nothing
            ds = Nothing

        Catch ex As Exception
            MessageBox.Show("Error populating surcharge list:" & vbNewLine & ex.Message, "STA Common", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        cn.Close()

    End Sub

    ''' <summary>
    ''' A fixed list of application codes with a "XXX" placeholder first. By the descriptions, the
    ''' first letter separates value, percentage and unit price, and the second letter separates
    ''' sales from purchase. GetGroupedSurcharges and GetUnGroupedSurcharges leave out codes
    ''' starting with U.
    ''' </summary>
    Public Shared Function GetSurchargeApplications() As DataTable

        Dim dtOut As New DataTable
        Dim strRow(1) As String

        dtOut.Columns.Add("CODE")
        dtOut.Columns.Add("DESCRIPTION")

        strRow(0) = "XXX"
        strRow(1) = "<Select Application>"
        dtOut.Rows.Add(strRow)
        strRow(0) = "VS"
        strRow(1) = "Value on sales"
        dtOut.Rows.Add(strRow)
        strRow(0) = "VP"
        strRow(1) = "Value on purchase"
        dtOut.Rows.Add(strRow)
        strRow(0) = "PS"
        strRow(1) = "Percentage on sales"
        dtOut.Rows.Add(strRow)
        strRow(0) = "PP"
        strRow(1) = "Percentage on purchase"
        dtOut.Rows.Add(strRow)
        strRow(0) = "US"
        strRow(1) = "Unit Price on sales"
        dtOut.Rows.Add(strRow)
        strRow(0) = "UP"
        strRow(1) = "Unit Price on purchase"
        dtOut.Rows.Add(strRow)

        Return dtOut

    End Function

    ''' <summary>
    ''' A fixed list of level codes with an "X" placeholder first. These are the letters filtered on
    ''' in this class's queries; for example, E and R are excluded from the P&amp;L passes, and P
    ''' rows survive DeleteActualSurcharges.
    ''' </summary>
    Public Shared Function GetSurchargeLevels() As DataTable

        Dim dtOut As New DataTable
        Dim strRow(1) As String

        dtOut.Columns.Add("CODE")
        dtOut.Columns.Add("DESCRIPTION")

        strRow(0) = "X"
        strRow(1) = "<Select Level>"
        dtOut.Rows.Add(strRow)
        strRow(0) = "C"
        strRow(1) = "Contract"
        dtOut.Rows.Add(strRow)
        strRow(0) = "I"
        strRow(1) = "Invoice"
        dtOut.Rows.Add(strRow)
        strRow(0) = "O"
        strRow(1) = "Price (order) based"
        dtOut.Rows.Add(strRow)
        strRow(0) = "E"
        strRow(1) = "Estimate only"
        dtOut.Rows.Add(strRow)
        strRow(0) = "R"
        strRow(1) = "Customer invoice recharge"
        dtOut.Rows.Add(strRow)
        strRow(0) = "N"
        strRow(1) = "Customer invoice costs"
        dtOut.Rows.Add(strRow)
        strRow(0) = "P"
        strRow(1) = "Profit and Loss only"
        dtOut.Rows.Add(strRow)
        strRow(0) = "T"
        strRow(1) = "Interest"
        dtOut.Rows.Add(strRow)

        Return dtOut

    End Function

    ''' <summary>
    ''' Returns the names as a ready-made SQL IN list, parentheses and quotes included.
    ''' </summary>
    Public Shared Function GetStandardSurchargeNamesOld() As String

        Dim strOut As String

        strOut = "('Sales Commission',"
        strOut &= "'Cybezo Sales Commission',"
        strOut &= "'Letter of Credit',"
        strOut &= "'Invoice LC',"
        strOut &= "'Marine Insurance',"
        strOut &= "'USA Marine Insurance',"
        strOut &= "'Rejection Insurance',"
        strOut &= "'Credit Insurance',"
        strOut &= "'Credit Insurance (Inv)',"
        strOut &= "'Country Credit Insurance',"
        strOut &= "'Levy',"
        strOut &= "'Haulage',"
        strOut &= "'Freight',"
        strOut &= "'Forwarding',"
        strOut &= "'Duty',"
        strOut &= "'Duty (percent)',"
        strOut &= "'Interest')"

        Return strOut

    End Function

    ''' <summary>
    ''' Value applications need at least 1 and percentage applications at most 1, so 0.5 fails for
    ''' VS and 2 fails for PP. Any other application fails. If the surcharge cannot be retrieved,
    ''' the result stays True.
    ''' </summary>
    Public Shared Function ValidateSurchargeValue(ByVal dl As clsDatabaseLogon, ByVal strSurchargeCode As String, ByVal dblSurchargeValue As Double) As Boolean

        Dim blnOut As Boolean = True
        Dim objSurcharge As New clsSurcharge
        objSurcharge.ConnectString = dl.ConnectString
        objSurcharge.Company = dl.CompanyCode
        objSurcharge.SurchargeCode = strSurchargeCode
        If objSurcharge.Retrieve() Then
            Select Case objSurcharge.SurchargeApplication
                Case "VS", "VP"
                    If dblSurchargeValue < 1 Then
                        blnOut = False
                    End If

                Case "PS", "PP"
                    If dblSurchargeValue > 1 Then
                        blnOut = False
                    End If

                Case Else
                    blnOut = False
            End Select
        End If
        objSurcharge = Nothing

        Return blnOut

    End Function

    ''' <summary>
    ''' Rows are selected by ContractNo through GetContractSurchargesQuery. An error shows a message
    ''' box instead of setting ErrorMessage and returns Nothing, the same result as when no rows are
    ''' found.
    ''' </summary>
    Private Function GetContractSurcharges(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, Optional ByVal blnOnlyWithValue As Boolean = False) As DataSet

        Dim dsOut As DataSet = Nothing
        Dim cn As New SqlConnection
        Dim strQuery As String

        strQuery = GetContractSurchargesQuery(blnOnlyWithValue)

        cn.ConnectionString = dl.ConnectString
        cn.Open()

        Try

            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dsOut = ds
            End If

            da = Nothing
            ds = Nothing

        Catch ex As Exception
            MessageBox.Show("Error populating surcharges:" & vbNewLine & ex.Message, "Contract Surcharges", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        cn.Close()

        Return dsOut

    End Function

    ''' <summary>
    ''' Selected through GetActualSurchargesQuery("") by ContractNo and InvoiceNo, so every level is
    ''' returned. Errors show a message box and return Nothing.
    ''' </summary>
    Private Function GetActualSurcharges(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, ByVal strInvoiceNo As String) As DataSet

        Dim dsOut As DataSet = Nothing
        Dim cn As New SqlConnection
        Dim strQuery As String

        strQuery = GetActualSurchargesQuery("")

        cn.ConnectionString = dl.ConnectString
        cn.Open()

        Try

            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dsOut = ds
            End If

            da = Nothing
            ds = Nothing

        Catch ex As Exception
            MessageBox.Show("Error populating surcharges:" & vbNewLine & ex.Message, "Contract Surcharges", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        cn.Close()

        Return dsOut

    End Function

    Private Function GetAllSurcharges(ByVal dl As clsDatabaseLogon) As DataSet

        Dim dsOut As DataSet = Nothing
        Dim cn As New SqlConnection
        Dim strQuery As String

        cn.ConnectionString = dl.ConnectString
        cn.Open()

        Try
            strQuery = "SELECT SURCHARGE_CODE, SURCHARGE_APPLICATION, SURCHARGE_LEVEL" _
                    & " FROM PCSDBA.M_SURCHARGES" _
                    & " WHERE STATUS = 'A'"
            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dsOut = ds
            End If

            da = Nothing
            ds = Nothing

        Catch ex As Exception
            MessageBox.Show("Error populating surcharge list:" & vbNewLine & ex.Message, "Contract Surcharges", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        cn.Close()

        Return dsOut

    End Function

    ''' <summary>
    ''' Returns grouped rows ordered by group code and then surcharge code; CalculatePandLData
    ''' depends on this order to detect group changes. Unit-price applications and levels E and R
    ''' are excluded, and a failure returns Nothing without any message.
    ''' </summary>
    Private Function GetGroupedSurcharges(ByVal dl As clsDatabaseLogon) As DataTable

        Dim dtOut As DataTable = Nothing
        Dim cn As New SqlConnection
        Dim strQuery As String

        cn.ConnectionString = dl.ConnectString
        cn.Open()

        Try
            strQuery = "SELECT SG.SURCHARGE_GROUP_CODE," & vbNewLine
            strQuery &= " SG.SURCHARGE_CODE," & vbNewLine
            strQuery &= " M.SURCHARGE_APPLICATION," & vbNewLine
            strQuery &= " M.SURCHARGE_LEVEL" & vbNewLine
            strQuery &= " FROM PCSDBA.D_SURCHARGE_GROUPS SG" & vbNewLine
            strQuery &= " INNER JOIN PCSDBA.M_SURCHARGES M" & vbNewLine
            strQuery &= " ON M.COMPANY = SG.COMPANY" & vbNewLine
            strQuery &= " AND M.SURCHARGE_CODE = SG.SURCHARGE_CODE " & vbNewLine
            strQuery &= " WHERE M.COMPANY = '" & dl.CompanyCode & "'" & vbNewLine
            strQuery &= " AND LEFT(M.SURCHARGE_APPLICATION,1) <> 'U'" & vbNewLine
            strQuery &= " AND M.SURCHARGE_LEVEL NOT IN ('E','R')" & vbNewLine
            strQuery &= " ORDER BY SG.SURCHARGE_GROUP_CODE," & vbNewLine
            strQuery &= " SG.SURCHARGE_CODE"

            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dtOut = ds.Tables(0)
            End If

            da = Nothing
            ds = Nothing

        Catch ex As Exception

        End Try

        cn.Close()

        Return dtOut

    End Function

    ''' <summary>
    ''' Returns the company's master surcharges whose code appears in no surcharge group at all,
    ''' since the subquery has no company filter. The exclusions are the same as for the grouped
    ''' list, so a code of this company falls into at most one of the two P&amp;L passes.
    ''' </summary>
    Private Function GetUnGroupedSurcharges(ByVal dl As clsDatabaseLogon) As DataTable

        Dim dtOut As DataTable = Nothing
        Dim cn As New SqlConnection
        Dim strQuery As String

        cn.ConnectionString = dl.ConnectString
        cn.Open()

        Try
            strQuery = "SELECT M.SURCHARGE_CODE," & vbNewLine
            strQuery &= " M.SURCHARGE_APPLICATION," & vbNewLine
            strQuery &= " M.SURCHARGE_LEVEL" & vbNewLine
            strQuery &= " FROM PCSDBA.M_SURCHARGES M" & vbNewLine
            strQuery &= " WHERE M.COMPANY = '" & dl.CompanyCode & "'" & vbNewLine
            strQuery &= " AND M.SURCHARGE_CODE NOT IN (" & vbNewLine
            strQuery &= " SELECT DISTINCT SURCHARGE_CODE" & vbNewLine
            strQuery &= " FROM PCSDBA.D_SURCHARGE_GROUPS)" & vbNewLine
            strQuery &= " AND LEFT(M.SURCHARGE_APPLICATION,1) <> 'U'" & vbNewLine
            strQuery &= " AND M.SURCHARGE_LEVEL NOT IN ('E','R')" & vbNewLine
            strQuery &= " ORDER BY M.SURCHARGE_CODE"

            Dim cmd As New SqlCommand(strQuery, cn)
            Dim da As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            da.SelectCommand = cmd
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count > 0 Then
                dtOut = ds.Tables(0)
            End If

            da = Nothing
            ds = Nothing

        Catch ex As Exception

        End Try

        cn.Close()

        Return dtOut

    End Function

    ''' <summary>
    ''' Turns one surcharge row into an amount according to drOut's application. VS takes the value
    ''' as is, and VP divides it by dblFXR. PS takes a percentage of dblSalesValue, and PP takes a
    ''' percentage of dblPurchaseValue divided by dblFXR. Each result is rounded to two decimals.
    ''' intConversion divides the percentage: callers pass 100 for contract rows and 1 for invoice
    ''' rows. Zero, negative or NULL inputs give 0, and an unknown application gives -1.
    ''' </summary>
    Private Function CalculateSurcharge(ByVal drOut As DataRow, ByVal drIn As DataRow, _
                                        ByVal dblSalesValue As Double, ByVal dblPurchaseValue As Double, _
                                        ByVal dblFXR As Double, ByVal intConversion As Integer) As Double

        Dim dblOut As Double = 0

        Select Case drOut("SURCHARGE_APPLICATION")
            Case "VS"
                If Not drIn.IsNull("SURCHARGE_VALUE") Then
                    If drIn("SURCHARGE_VALUE") > 0 Then
                        dblOut = Math.Round(drIn("SURCHARGE_VALUE"), 2)
                    End If
                End If

            Case "VP"
                If Not drIn.IsNull("SURCHARGE_VALUE") Then
                    If drIn("SURCHARGE_VALUE") > 0 Then
                        ' e.g. a value of 250 at an FXR of 1.25 gives 200.00.
                        dblOut = Math.Round((drIn("SURCHARGE_VALUE") / dblFXR), 2)
                    End If
                End If

            Case "PS"
                If Not drIn.IsNull("SURCHARGE_PERCENTAGE") Then
                    If drIn("SURCHARGE_PERCENTAGE") > 0 Then
                        dblOut = Math.Round((drIn("SURCHARGE_PERCENTAGE") * dblSalesValue) / intConversion, 2)
                    End If
                End If

            Case "PP"
                If Not drIn.IsNull("SURCHARGE_PERCENTAGE") Then
                    If drIn("SURCHARGE_PERCENTAGE") > 0 Then
                        ' e.g. percentage 2 on a purchase value of 10000 with conversion 100 gives
                        ' 200, which divided by an FXR of 1.25 gives 160.00.
                        dblOut = Math.Round(((drIn("SURCHARGE_PERCENTAGE") * dblPurchaseValue) / intConversion) / dblFXR, 2)
                    End If
                End If

            Case Else
                dblOut = -1
        End Select

        Return dblOut

    End Function

    ''' <summary>
    ''' Doubles each single quote so the text can sit inside a quoted SQL literal, e.g. AB'C becomes
    ''' AB''C. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal strValue As String) As String
        Return If(strValue, "").Replace("'", "''")
    End Function

End Class
