''' <summary>
''' Maps one row of PCSDBA.STA_COMPANIES, keyed by CompanyID, onto private fields exposed as
''' properties, and adds shared lookups that connect through a clsDatabaseLogon. Callers set
''' ConnectString and CompanyID first, because GetAddress, Retrieve, Save and Delete each open their
''' own connection from mstrConnection and select by mintCompanyID. Retrieve fills the fields from
''' the row, callers change them through the properties, and Save writes them back through a data
''' adapter. Save inserts when no row matches and then replaces CompanyID with the new identity.
''' Instance methods catch exceptions raised inside their Try blocks, store the message in
''' ErrorMessage and return False or 0. No method clears ErrorMessage on success, so it can still
''' hold a message from an earlier call.
''' </summary>
Public Class clsSTACompany

    ''' <summary>
    ''' Country name text, filled only by GetAddress from STA_COUNTRIES. Retrieve and Save neither
    ''' read nor write it, so after Retrieve it still holds whatever GetAddress last set.
    ''' </summary>
    Private mstrCountryName As String
    ''' <summary>
    ''' Connection string for every instance method. Each call opens a new SqlConnection from it and
    ''' closes it before returning.
    ''' </summary>
    Private mstrConnection As String
    ''' <summary>
    ''' Holds the last exception message or validation error from an instance method. It is only
    ''' ever overwritten, never reset when a call succeeds.
    ''' </summary>
    Private mstrErrorMessage As String
    ''' <summary>
    ''' Key used in the WHERE clause of every instance method. Retrieve reloads it from the row, and
    ''' Save replaces it with the identity read back after an insert.
    ''' </summary>
    Private mintCompanyID As Int32
    Private mintCompanyType As Int32
    Private mstrCompanyName As String
    Private mstrAddress As String
    Private mstrCity As String
    Private mstrRegion As String
    Private mstrPostCode As String
    Private mintCountry As Int32
    Private mintPort As Int32
    Private mstrPhone As String
    Private mstrFax As String
    Private mstrEmail As String
    ''' <summary>
    ''' Numeric and ID fields default to 0, and Save writes 0 as NULL. Retrieve sets a field to
    ''' 0 when its column is NULL, so 0 and NULL round-trip to each other.
    ''' </summary>
    Private mdblCreditInsuranceLimit As Double = 0
    Private mstrCurrency As String
    Private mdblPercentOfSalesInvoice As Double = 0
    Private mintCompanyStatus As Int32
    Private mstrVATnumber As String
    Private mintAgentID As Int32
    Private mdblBulkLC As Double = 0
    Private mdblCommission As Double = 0
    Private mstrCostsNotes As String
    Private mstrInits As String
    ''' <summary>
    ''' This flag, Active and AlwaysCreditInsure are the Byte fields. Save stores them as they
    ''' stand, 0 included, and never as NULL, unlike the other numeric fields.
    ''' </summary>
    Private mbytBankCollection As Byte
    Private mstrCompanyNotes As String
    Private mbytActive As Byte
    Private mstrFDARegNo As String
    Private mintParentCompanyID As Int32
    Private mstrInsuranceNotes As String
    Private mbytAlwaysCreditInsure As Byte
    Private mintBankID As Int32
    Private mstrPrintSupplierName As String
    Private mstrPrintShippingMarks As String
    Private mstrLanguageCode As String
    Private mstrCreditInsuranceCurrency As String


    ''' <summary>
    ''' Loads only the address fields and the country name for CompanyID. Returns True only when
    ''' exactly one row matches. A NULL column clears its field. Returns False with ErrorMessage
    ''' set on any exception.
    ''' </summary>
    Public Function GetAddress() As Boolean

        Dim blnExists As Boolean = False

        ' Created outside the Try so that the Finally block can close it whether or not the query
        ' succeeds.
        Dim cnDB As New SqlClient.SqlConnection

        Try
            Dim strSQL As String

            cnDB.ConnectionString = mstrConnection
            cnDB.Open()

            ' CO.* brings back every company column, but only Address, City, Region, PostCode and
            ' CountryName are copied. All other fields keep their current values.
            strSQL = "SELECT CO.*," & vbNewLine
            strSQL += " CT.CountryName" & vbNewLine
            strSQL += " FROM PCSDBA.STA_COMPANIES CO" & vbNewLine
            ' LEFT JOIN so a company with no country, or with a country ID missing from
            ' STA_COUNTRIES, is still found. CountryName is then NULL and mstrCountryName
            ' is cleared.
            strSQL += " LEFT JOIN PCSDBA.STA_COUNTRIES CT" & vbNewLine
            strSQL += " ON CO.COUNTRY = CT.CountryID" & vbNewLine
            ' The integer ID is concatenated into the SQL text, so with the default of 0 the query
            ' asks for CompanyID = 0.
            strSQL += " WHERE CO.CompanyID = " & mintCompanyID & vbNewLine

            Dim cmdToExecute As SqlClient.SqlCommand
            cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
            Dim adpCompanies As New SqlClient.SqlDataAdapter
            Dim dstCompanies As New DataSet("dsLookup")
            adpCompanies.SelectCommand = cmdToExecute
            adpCompanies.Fill(dstCompanies, "Lookup")

            ' When no row matches, the fields are left as they were and False is returned without
            ' touching ErrorMessage. An empty result and a caught exception therefore both return
            ' False, and only the exception writes a message.
            If dstCompanies.Tables(0).Rows.Count = 1 Then
                Dim rowData As DataRow
                rowData = dstCompanies.Tables(0).Rows(0)
                If Not rowData.IsNull("Address") Then mstrAddress = CStr(rowData("Address")) Else mstrAddress = Nothing
                If Not rowData.IsNull("City") Then mstrCity = CStr(rowData("City")) Else mstrCity = Nothing
                If Not rowData.IsNull("Region") Then mstrRegion = CStr(rowData("Region")) Else mstrRegion = Nothing
                If Not rowData.IsNull("PostCode") Then mstrPostCode = CStr(rowData("PostCode")) Else mstrPostCode = Nothing
                ' The column is spelled Countryname here and CountryName in the SQL. DataRow
                ' lookup by name falls back to a case-insensitive match, so both refer to the same
                ' column.
                If Not rowData.IsNull("Countryname") Then mstrCountryName = CStr(rowData("Countryname")) Else mstrCountryName = Nothing
                blnExists = True
            End If
            adpCompanies = Nothing
            dstCompanies = Nothing
            ' Close runs again in Finally. Closing an already closed SqlConnection does nothing,
            ' so the second call has no effect.
            cnDB.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            cnDB.Close()
        End Try

        Return blnExists

    End Function

    ''' <summary>
    ''' Read-only and set only by GetAddress. It stays Nothing until GetAddress has found the
    ''' company and a matching country.
    ''' </summary>
    Public ReadOnly Property CountryName() As String
        Get
            Return mstrCountryName
        End Get
    End Property

    ''' <summary>
    ''' Returns the CompanyID of a placeholder company looked up by its fixed name. Returns 0 when
    ''' no such row exists or when the query throws inside the Try.
    ''' </summary>
    Public Shared Function GetUnknownCompany(ByVal dl As PEx.Common.clsDatabaseLogon, _
                                             ByVal strModule As String) As Int32
        Dim lngID As Int32 = 0
        Dim strSQL As String
        Dim cnDB As New SqlClient.SqlConnection
        Dim rowData As DataRow

        ' The connection is opened before the Try, so a connection failure propagates to the
        ' caller instead of producing 0.
        cnDB.ConnectionString = dl.ConnectString
        cnDB.Open()

        Try
            strSQL = "SELECT CompanyID"
            strSQL += " FROM PCSDBA.STA_COMPANIES"
            ' Only the exact string "SA" selects the customer name. Nothing, "" or any other
            ' module code selects 'UNKNOWN SUPPLIER'.
            If strModule = "SA" Then
                strSQL += " WHERE CompanyName = 'UNKNOWN CUSTOMER'"
            Else
                strSQL += " WHERE CompanyName = 'UNKNOWN SUPPLIER'"
            End If
            Dim cmdToExecute As SqlClient.SqlCommand
            cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
            Dim adpCompanies As New SqlClient.SqlDataAdapter
            Dim dstCompanies As New DataSet("dsLookup")
            adpCompanies.SelectCommand = cmdToExecute
            adpCompanies.Fill(dstCompanies, "Lookup")

            ' If several companies share the name, the first row returned is used. The query has
            ' no ORDER BY, so which row comes first is not fixed.
            If dstCompanies.Tables(0).Rows.Count > 0 Then
                rowData = dstCompanies.Tables(0).Rows(0)
                lngID = CInt(rowData(0))
            End If

            adpCompanies = Nothing
            dstCompanies = Nothing
        Catch ex As Exception

        End Try

        ' An exception inside the Try is dropped without setting any message, so the caller sees
        ' only the 0 default.
        cnDB.Close()
        Return lngID

    End Function

    ''' <summary>
    ''' Returns the country name of company lngID. It returns "" when the company doesn't exist or
    ''' its Country has no match in STA_COUNTRIES, because the INNER JOIN drops such rows.
    ''' </summary>
    Public Shared Function GetAccountCountry(ByVal dl As PEx.Common.clsDatabaseLogon, _
                                             ByVal lngID As Long) As String
        Dim strCountry As String = ""
        Dim strSQL As String
        Dim cnDB As New SqlClient.SqlConnection
        Dim rowData As DataRow

        ' The connection is opened before the Try, so a connection failure reaches the caller
        ' directly.
        cnDB.ConnectionString = dl.ConnectString
        cnDB.Open()
        ' There is no Catch, so a query exception propagates to the caller once Finally has closed
        ' the connection.
        Try

        strSQL = "SELECT ct.CountryName" & vbNewLine
        strSQL += " FROM PCSDBA.STA_COUNTRIES ct" & vbNewLine
        strSQL += " INNER JOIN PCSDBA.STA_COMPANIES c" & vbNewLine
        strSQL += " ON ct.CountryID = c.Country" & vbNewLine
        strSQL += " WHERE c.CompanyID = " & lngID
        Dim cmdToExecute As SqlClient.SqlCommand
        cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
        Dim adpCompanies As New SqlClient.SqlDataAdapter
        Dim dstCompanies As New DataSet("dsLookup")
        adpCompanies.SelectCommand = cmdToExecute
        adpCompanies.Fill(dstCompanies, "Lookup")

        ' Only the first row is read, and only its first column, CountryName.
        If dstCompanies.Tables(0).Rows.Count > 0 Then
            rowData = dstCompanies.Tables(0).Rows(0)
            strCountry = CStr(rowData(0))
        End If

        adpCompanies = Nothing
        dstCompanies = Nothing

        Finally
            cnDB.Close()
        End Try
        Return strCountry
    End Function

    ''' <summary>
    ''' Builds one table of rows for a customer, each marked by DataType: the customer's own
    ''' 'Account' row, 'Contract' rows for strContractNo, and 'Uninvoiced' and 'Unpaid' rows for the
    ''' customer's other contracts. Returns Nothing, not an empty table, when nothing matches.
    ''' Exceptions from the query propagate.
    ''' </summary>
    Public Shared Function GetCreditInfo(ByVal dl As PEx.Common.clsDatabaseLogon, _
                                    ByVal strContractNo As String, _
                                    ByVal intCustomerID As Integer, _
                                    ByVal blnExcCashContracts As Boolean) As DataTable
        Dim tblCreditInfo As DataTable = Nothing
        Dim strSQL As String
        Dim cnDB As New SqlClient.SqlConnection

        cnDB.ConnectionString = dl.ConnectString
        cnDB.Open()
        Try

        ' The first SELECT fixes the result column names: DataType, ContractNo, DocumentNo,
        ' DocumentValue, Currency and CashContract. The later branches only supply values by
        ' position.
        strSQL = "SELECT 'Account' AS DataType," & vbNewLine
        ' For the Account row, ContractNo holds the customer ID as text, and DocumentValue is its
        ' CreditInsuranceLimit with NULL read as 0.
        strSQL += " CAST(COMPANYID AS VARCHAR) AS ContractNo," & vbNewLine
        strSQL += " '' AS DocumentNo," & vbNewLine
        strSQL += " ISNULL(CREDITINSURANCELIMIT,0) AS DocumentValue," & vbNewLine
        strSQL += " Currency," & vbNewLine
        ' The Account row always reports CashContract as 0, so filtering the result on
        ' CashContract never removes it.
        strSQL += " 0 AS CashContract" & vbNewLine
        strSQL += " FROM PCSDBA.STA_COMPANIES" & vbNewLine
        strSQL += " WHERE COMPANYID = " & intCustomerID & vbNewLine
        ' UNION, not UNION ALL, removes rows that are identical in all six columns. Two documents
        ' that agree in every returned column therefore appear once.
        strSQL += " UNION" & vbNewLine
        ' Contract branch: SO documents whose status isn't 'ZZ' and whose REFERENCE_1 equals the
        ' contract number. The blnExcCashContracts filter below does not apply to this branch.
        strSQL += " SELECT 'Contract'," & vbNewLine
        strSQL += " D.REFERENCE_1," & vbNewLine
        strSQL += " D.DOCUMENT_NO," & vbNewLine
        strSQL += " ISNULL(D.DOCUMENT_NET_VALUE,0) AS DOCUMENT_NET_VALUE," & vbNewLine
        strSQL += " D.DOCUMENT_CURRENCY," & vbNewLine
        ' Correlated lookup of the contract header's CashContract. It yields NULL when no header
        ' has this reference as its contract number.
        strSQL += " (SELECT CashContract FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        strSQL += " WHERE CONTRACTNUMBER = D.REFERENCE_1) AS CashContract" & vbNewLine
        strSQL += " FROM DSDBA.DOCUMENTS D" & vbNewLine
        strSQL += " WHERE D.DOCUMENT_TYPE = 'SO'" & vbNewLine
        strSQL += " AND D.STATUS <> 'ZZ'" & vbNewLine
        ' strContractNo is sent as a parameter. When it is Nothing it is replaced by "" below,
        ' which matches only documents whose REFERENCE_1 is an empty string.
        strSQL += " AND D.REFERENCE_1 = @ContractNo" & vbNewLine
        strSQL += " UNION" & vbNewLine
        ' Uninvoiced branch: SO documents, status not 'ZZ', for the same customer's other
        ' contracts whose PROGRESS is one of NC, IE, AD or SR.
        strSQL += " SELECT 'Uninvoiced'," & vbNewLine
        strSQL += " D.REFERENCE_1," & vbNewLine
        strSQL += " D.DOCUMENT_NO," & vbNewLine
        strSQL += " ISNULL(D.DOCUMENT_NET_VALUE,0) AS DOCUMENT_NET_VALUE," & vbNewLine
        strSQL += " D.DOCUMENT_CURRENCY, " & vbNewLine
        strSQL += " (SELECT CashContract FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        strSQL += " WHERE CONTRACTNUMBER = D.REFERENCE_1) AS CashContract" & vbNewLine
        strSQL += " FROM DSDBA.DOCUMENTS D" & vbNewLine
        strSQL += " WHERE D.DOCUMENT_TYPE = 'SO'" & vbNewLine
        strSQL += " AND D.STATUS <> 'ZZ'" & vbNewLine
        strSQL += " AND D.REFERENCE_1 IN (" & vbNewLine
        strSQL += " SELECT CONTRACTNUMBER" & vbNewLine
        strSQL += " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        ' Excluding strContractNo keeps the current contract's documents out of this branch, since
        ' the Contract branch already lists them.
        strSQL += " WHERE CONTRACTNUMBER <> @ContractNo" & vbNewLine
        strSQL += " AND CUSTOMERID = " & intCustomerID & vbNewLine
        strSQL += " AND PROGRESS IN ('NC','IE','AD','SR')" & vbNewLine
        ' Appended inside the subquery before its closing bracket, so it restricts which contracts
        ' qualify. Example: with blnExcCashContracts True, another contract at PROGRESS 'NC' with
        ' CASHCONTRACT 1 adds no Uninvoiced rows. With False, its SO documents are listed.
        If blnExcCashContracts = True Then
            strSQL += " AND CASHCONTRACT = 0" & vbNewLine
        End If
        strSQL += " )" & vbNewLine
        strSQL += " UNION" & vbNewLine
        ' Unpaid branch: SI documents for the customer's other contracts at PROGRESS AV or IV,
        ' with the same contract exclusion and optional cash filter as the Uninvoiced branch.
        strSQL += " SELECT 'Unpaid'," & vbNewLine
        strSQL += " D.REFERENCE_1," & vbNewLine
        strSQL += " D.DOCUMENT_NO," & vbNewLine
        strSQL += " ISNULL(D.DOCUMENT_NET_VALUE,0) AS DOCUMENT_NET_VALUE," & vbNewLine
        strSQL += " D.DOCUMENT_CURRENCY, " & vbNewLine
        strSQL += " (SELECT CashContract FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        strSQL += " WHERE CONTRACTNUMBER = D.REFERENCE_1) AS CashContract" & vbNewLine
        strSQL += " FROM DSDBA.DOCUMENTS D" & vbNewLine
        strSQL += " WHERE D.DOCUMENT_TYPE = 'SI'" & vbNewLine
        strSQL += " AND D.STATUS <> 'ZZ'" & vbNewLine
        strSQL += " AND D.REFERENCE_1 IN (" & vbNewLine
        strSQL += " SELECT CONTRACTNUMBER" & vbNewLine
        strSQL += " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbNewLine
        strSQL += " WHERE CONTRACTNUMBER <> @ContractNo" & vbNewLine
        strSQL += " AND CUSTOMERID = " & intCustomerID & vbNewLine
        strSQL += " AND PROGRESS IN ('AV','IV')" & vbNewLine
        If blnExcCashContracts = True Then
            strSQL += " AND CASHCONTRACT = 0" & vbNewLine
        End If
        strSQL += " )"
        ' Sorts by DataType, then ContractNo. The kinds therefore come out in the order Account,
        ' Contract, Uninvoiced, Unpaid, each sorted by contract.
        strSQL += " ORDER BY 1, 2"

        Dim cmdToExecute As SqlClient.SqlCommand
        cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
        ' If(strContractNo, "") turns Nothing into "". A parameter whose Value is Nothing is
        ' treated as not supplied, which would make the query fail.
        cmdToExecute.Parameters.AddWithValue("@ContractNo", If(strContractNo, ""))
        Dim adpCompanies As New SqlClient.SqlDataAdapter
        Dim dstCompanies As New DataSet("dsLookup")
        adpCompanies.SelectCommand = cmdToExecute
        adpCompanies.Fill(dstCompanies, "Lookup")

        ' With no rows, tblCreditInfo stays Nothing, so callers must test for Nothing rather than
        ' for a row count of zero.
        If dstCompanies.Tables(0).Rows.Count > 0 Then
            tblCreditInfo = dstCompanies.Tables(0)
        End If

        adpCompanies = Nothing
        dstCompanies = Nothing

        Finally
            cnDB.Close()
        End Try
        Return tblCreditInfo
    End Function

    ''' <summary>
    ''' Writes every field to the row for CompanyID, inserting a new row when none matches. It
    ''' returns the CompanyID held afterwards rather than a row count: the new identity after an
    ''' insert and the unchanged ID after an update. It returns 0 when CompanyName is empty or an
    ''' exception is caught.
    ''' </summary>
    Public Function Save() As Integer

        Dim intRecordsAffected As Integer = 0

        Dim cnDB As New SqlClient.SqlConnection

        Try
            Dim strSQL As String
            Dim rowData As DataRow
            Dim cmdToExecute As SqlClient.SqlCommand
            Dim adpCompany As SqlClient.SqlDataAdapter
            Dim dstCompany As DataSet
            Dim cmdCommandBuilder As SqlClient.SqlCommandBuilder
            Dim intResult As Int32
            Dim blnNewRow As Boolean = False

            cnDB.ConnectionString = mstrConnection
            cnDB.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL += " FROM PCSDBA.STA_COMPANIES" & vbNewLine
            ' The same select serves both cases. An existing row is edited in place, while zero
            ' rows leads to an insert, for any unmatched ID, 0 included.
            strSQL += " WHERE CompanyID = " & mintCompanyID & vbNewLine

            cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
            adpCompany = New SqlClient.SqlDataAdapter
            dstCompany = New DataSet("dsInsert")
            adpCompany.SelectCommand = cmdToExecute
            adpCompany.Fill(dstCompany, "Insert")
            ' The command builder derives the adapter's INSERT and UPDATE commands from this
            ' SelectCommand. It must be created after SelectCommand is set and before Update runs.
            cmdCommandBuilder = New SqlClient.SqlCommandBuilder(adpCompany)

            ' End Using disposes cnDB, including when the early Return below leaves the block.
            Using cnDB
                'If the record can't be found then create a new instance
                'also create a new (blank) row
                If dstCompany.Tables(0).Rows.Count = 0 Then
                    rowData = dstCompany.Tables(0).NewRow
                    dstCompany.Tables(0).Rows.Add(rowData)
                    blnNewRow = True
                Else
                    'Else get the existing record
                    rowData = dstCompany.Tables(0).Rows(0)
                End If

                'Required strings
                If mintCompanyType <> 0 Then
                    ' A CompanyType of 0 is written as NULL, like the other optional numbers.
                    rowData("CompanyType") = mintCompanyType
                Else
                    rowData("CompanyType") = DBNull.Value
                End If
                ' VB compares Nothing as equal to "", so an unset or empty CompanyName both stop
                ' the save here. No database write happens, 0 is returned and CompanyID is left
                ' unchanged.
                If mstrCompanyName <> "" Then
                    rowData("CompanyName") = mstrCompanyName
                Else
                    mstrErrorMessage = "The property for string field CompanyName cannot be null."
                    Return 0
                End If
                ' Every optional string follows this rule: Nothing or "" becomes NULL, and
                ' anything else is stored as it stands. Retrieve turns NULL back into Nothing, so
                ' "" comes back as Nothing.
                If mstrAddress <> "" Then
                    rowData("Address") = mstrAddress
                Else
                    rowData("Address") = DBNull.Value
                End If
                If mstrCity <> "" Then
                    rowData("City") = mstrCity
                Else
                    rowData("City") = DBNull.Value
                End If
                If mstrRegion <> "" Then
                    rowData("Region") = mstrRegion
                Else
                    rowData("Region") = DBNull.Value
                End If
                If mstrPostCode <> "" Then
                    rowData("PostCode") = mstrPostCode
                Else
                    rowData("PostCode") = DBNull.Value
                End If
                If mintCountry <> 0 Then
                    rowData("Country") = mintCountry
                Else
                    rowData("Country") = DBNull.Value
                End If
                If mintPort <> 0 Then
                    rowData("Port") = mintPort
                Else
                    rowData("Port") = DBNull.Value
                End If
                If mstrPhone <> "" Then
                    rowData("Phone") = mstrPhone
                Else
                    rowData("Phone") = DBNull.Value
                End If
                If mstrFax <> "" Then
                    rowData("Fax") = mstrFax
                Else
                    rowData("Fax") = DBNull.Value
                End If
                If mstrEmail <> "" Then
                    rowData("Email") = mstrEmail
                Else
                    rowData("Email") = DBNull.Value
                End If
                If mdblCreditInsuranceLimit <> 0 Then
                    rowData("CreditInsuranceLimit") = mdblCreditInsuranceLimit
                Else
                    rowData("CreditInsuranceLimit") = DBNull.Value
                End If
                If mstrCurrency <> "" Then
                    rowData("Currency") = mstrCurrency
                Else
                    rowData("Currency") = DBNull.Value
                End If
                If mdblPercentOfSalesInvoice <> 0 Then
                    rowData("PercentOfSalesInvoice") = mdblPercentOfSalesInvoice
                Else
                    rowData("PercentOfSalesInvoice") = DBNull.Value
                End If
                If mintCompanyStatus <> 0 Then
                    rowData("CompanyStatus") = mintCompanyStatus
                Else
                    rowData("CompanyStatus") = DBNull.Value
                End If
                If mstrVATnumber <> "" Then
                    rowData("VATnumber") = mstrVATnumber
                Else
                    rowData("VATnumber") = DBNull.Value
                End If
                If mintAgentID <> 0 Then
                    rowData("AgentID") = mintAgentID
                Else
                    rowData("AgentID") = DBNull.Value
                End If
                If mdblBulkLC <> 0 Then
                    rowData("BulkLC") = mdblBulkLC
                Else
                    rowData("BulkLC") = DBNull.Value
                End If
                If mdblCommission <> 0 Then
                    rowData("Commission") = mdblCommission
                Else
                    rowData("Commission") = DBNull.Value
                End If
                If mstrCostsNotes <> "" Then
                    rowData("CostsNotes") = mstrCostsNotes
                Else
                    rowData("CostsNotes") = DBNull.Value
                End If
                If mstrInits <> "" Then
                    rowData("Inits") = mstrInits
                Else
                    rowData("Inits") = DBNull.Value
                End If

                'Required sinteger
                rowData("BankCollection") = mbytBankCollection

                'Required strings
                If mstrCompanyNotes <> "" Then
                    rowData("CompanyNotes") = mstrCompanyNotes
                Else
                    rowData("CompanyNotes") = DBNull.Value
                End If

                'Required sinteger
                rowData("Active") = mbytActive

                'Required strings
                If mstrFDARegNo <> "" Then
                    rowData("FDARegNo") = mstrFDARegNo
                Else
                    rowData("FDARegNo") = DBNull.Value
                End If
                If mintParentCompanyID <> 0 Then
                    rowData("ParentCompanyID") = mintParentCompanyID
                Else
                    rowData("ParentCompanyID") = DBNull.Value
                End If
                If mstrInsuranceNotes <> "" Then
                    rowData("InsuranceNotes") = mstrInsuranceNotes
                Else
                    rowData("InsuranceNotes") = DBNull.Value
                End If

                'Required sinteger
                rowData("AlwaysCreditInsure") = mbytAlwaysCreditInsure

                ' Tested with > 0 rather than <> 0, so a negative BankID is also stored as NULL
                ' and reads back as 0.
                If mintBankID > 0 Then
                    rowData("BankID") = mintBankID
                Else
                    rowData("BankID") = System.DBNull.Value
                End If
                'Required strings
                If mstrPrintSupplierName <> "" Then
                    rowData("PrintSupplierName") = mstrPrintSupplierName
                Else
                    rowData("PrintSupplierName") = DBNull.Value
                End If
                If mstrPrintShippingMarks <> "" Then
                    rowData("PrintShippingMarks") = mstrPrintShippingMarks
                Else
                    rowData("PrintShippingMarks") = DBNull.Value
                End If
                If mstrLanguageCode <> "" Then
                    rowData("LanguageCode") = mstrLanguageCode
                Else
                    rowData("LanguageCode") = DBNull.Value
                End If
                If mstrCreditInsuranceCurrency <> "" Then
                    rowData("CreditInsuranceCurrency") = mstrCreditInsuranceCurrency
                Else
                    rowData("CreditInsuranceCurrency") = DBNull.Value
                End If

                ' Update runs the generated INSERT for the added row or the UPDATE for the edited
                ' one, and returns the number of rows affected.
                intResult = adpCompany.Update(dstCompany, "Insert")

                If intResult = 1 Then
                    ' The identity is read only for an insert that affected exactly one row.
                    ' Otherwise mintCompanyID keeps the value it had.
                    If blnNewRow Then
                        'Need to get the newly created id
                        Dim cmdGetID As New SqlClient.SqlCommand
                        cmdGetID.Connection = cnDB
                        ' @@IDENTITY is the last identity value generated in this connection's
                        ' session, so it has to run on the same open cnDB before End Using
                        ' disposes it. Example: if the insert produced 57, CompanyID becomes 57
                        ' and Save returns 57.
                        cmdGetID.CommandText = "SELECT @@IDENTITY"
                        mintCompanyID = CInt(cmdGetID.ExecuteScalar)
                    End If
                End If
            End Using

            ' Example: saving changes to existing company 12 returns 12, whatever the row count
            ' reported by Update.
            intRecordsAffected = mintCompanyID

            adpCompany = Nothing
            dstCompany = Nothing
            cnDB.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            cnDB.Close()
        End Try

        Return intRecordsAffected

    End Function

    ''' <summary>
    ''' Loads every field for CompanyID and returns True only when exactly one row matches. A
    ''' NULL column clears its field. CompanyName, BankCollection, Active and
    ''' AlwaysCreditInsure are read without a NULL test. A NULL in one of them throws, the
    ''' method returns False with ErrorMessage set, and the fields read before it have already
    ''' been overwritten.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim blnExists As Boolean = False

        Dim cnDB As New SqlClient.SqlConnection

        Try
            Dim strSQL As String

            cnDB.ConnectionString = mstrConnection
            cnDB.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL += " FROM PCSDBA.STA_COMPANIES" & vbNewLine
            ' Selects every company column so each field can be refreshed. CountryName is not
            ' among them and keeps its GetAddress value.
            strSQL += " WHERE CompanyID = " & mintCompanyID & vbNewLine

            Dim cmdToExecute As SqlClient.SqlCommand
            cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
            Dim adpCompanies As New SqlClient.SqlDataAdapter
            Dim dstCompanies As New DataSet("dsLookup")
            adpCompanies.SelectCommand = cmdToExecute
            adpCompanies.Fill(dstCompanies, "Lookup")

            ' With no match, nothing is changed and False is returned without an error message.
            If dstCompanies.Tables(0).Rows.Count = 1 Then
                Dim rowData As DataRow
                rowData = dstCompanies.Tables(0).Rows(0)
                ' Reassigned from the row, which holds the same value that was used in the WHERE
                ' clause.
                mintCompanyID = CInt(rowData("CompanyID"))
                If Not rowData.IsNull("CompanyType") Then mintCompanyType = CInt(rowData("CompanyType")) Else mintCompanyType = 0
                mstrCompanyName = CStr(rowData("CompanyName"))
                If Not rowData.IsNull("Address") Then mstrAddress = CStr(rowData("Address")) Else mstrAddress = Nothing
                If Not rowData.IsNull("City") Then mstrCity = CStr(rowData("City")) Else mstrCity = Nothing
                If Not rowData.IsNull("Region") Then mstrRegion = CStr(rowData("Region")) Else mstrRegion = Nothing
                If Not rowData.IsNull("PostCode") Then mstrPostCode = CStr(rowData("PostCode")) Else mstrPostCode = Nothing
                ' Numeric columns map NULL to 0 and string columns map NULL to Nothing. This
                ' mirrors how Save writes those values as NULL.
                If Not rowData.IsNull("Country") Then mintCountry = CInt(rowData("Country")) Else mintCountry = 0
                If Not rowData.IsNull("Port") Then mintPort = CInt(rowData("Port")) Else mintPort = 0
                If Not rowData.IsNull("Phone") Then mstrPhone = CStr(rowData("Phone")) Else mstrPhone = Nothing
                If Not rowData.IsNull("Fax") Then mstrFax = CStr(rowData("Fax")) Else mstrFax = Nothing
                If Not rowData.IsNull("Email") Then mstrEmail = CStr(rowData("Email")) Else mstrEmail = Nothing
                If Not rowData.IsNull("CreditInsuranceLimit") Then mdblCreditInsuranceLimit = CDbl(rowData("CreditInsuranceLimit")) Else mdblCreditInsuranceLimit = 0
                If Not rowData.IsNull("Currency") Then mstrCurrency = CStr(rowData("Currency")) Else mstrCurrency = Nothing
                If Not rowData.IsNull("PercentOfSalesInvoice") Then mdblPercentOfSalesInvoice = CDbl(rowData("PercentOfSalesInvoice")) Else mdblPercentOfSalesInvoice = 0
                If Not rowData.IsNull("CompanyStatus") Then mintCompanyStatus = CInt(rowData("CompanyStatus")) Else mintCompanyStatus = 0
                If Not rowData.IsNull("VATnumber") Then mstrVATnumber = CStr(rowData("VATnumber")) Else mstrVATnumber = Nothing
                If Not rowData.IsNull("AgentID") Then mintAgentID = CInt(rowData("AgentID")) Else mintAgentID = 0
                If Not rowData.IsNull("BulkLC") Then mdblBulkLC = CDbl(rowData("BulkLC")) Else mdblBulkLC = 0
                If Not rowData.IsNull("Commission") Then mdblCommission = CDbl(rowData("Commission")) Else mdblCommission = 0
                If Not rowData.IsNull("CostsNotes") Then mstrCostsNotes = CStr(rowData("CostsNotes")) Else mstrCostsNotes = Nothing
                If Not rowData.IsNull("Inits") Then mstrInits = CStr(rowData("Inits")) Else mstrInits = Nothing
                ' CByte throws on a value outside 0 to 255 as well as on NULL, and either case
                ' ends the load through the Catch below.
                mbytBankCollection = CByte(rowData("BankCollection"))
                If Not rowData.IsNull("CompanyNotes") Then mstrCompanyNotes = CStr(rowData("CompanyNotes")) Else mstrCompanyNotes = Nothing
                mbytActive = CByte(rowData("Active"))
                If Not rowData.IsNull("FDARegNo") Then mstrFDARegNo = CStr(rowData("FDARegNo")) Else mstrFDARegNo = Nothing
                If Not rowData.IsNull("ParentCompanyID") Then mintParentCompanyID = CInt(rowData("ParentCompanyID")) Else mintParentCompanyID = 0
                If Not rowData.IsNull("InsuranceNotes") Then mstrInsuranceNotes = CStr(rowData("InsuranceNotes")) Else mstrInsuranceNotes = Nothing
                mbytAlwaysCreditInsure = CByte(rowData("AlwaysCreditInsure"))
                If Not rowData.IsNull("BankID") Then mintBankID = CInt(rowData("BankID")) Else mintBankID = 0
                If Not rowData.IsNull("PrintSupplierName") Then mstrPrintSupplierName = CStr(rowData("PrintSupplierName")) Else mstrPrintSupplierName = Nothing
                If Not rowData.IsNull("PrintShippingMarks") Then mstrPrintShippingMarks = CStr(rowData("PrintShippingMarks")) Else mstrPrintShippingMarks = Nothing
                If Not rowData.IsNull("LanguageCode") Then mstrLanguageCode = CStr(rowData("LanguageCode")) Else mstrLanguageCode = Nothing
                If Not rowData.IsNull("CreditInsuranceCurrency") Then mstrCreditInsuranceCurrency = CStr(rowData("CreditInsuranceCurrency")) Else mstrCreditInsuranceCurrency = Nothing
                blnExists = True
            End If
            adpCompanies = Nothing
            dstCompanies = Nothing
            cnDB.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            cnDB.Close()
        End Try

        Return blnExists

    End Function

    ''' <summary>
    ''' Deletes the row for CompanyID and returns the number of rows removed, or 0 when nothing
    ''' matches or the delete throws. The fields, CompanyID included, keep their values, so a later
    ''' Save finds no row and inserts them as a new company.
    ''' </summary>
    Public Function Delete() As Int32

        Dim intRecordsAffected As Int32 = 0
        Dim strSQL As String
        Dim cnDB As New SqlClient.SqlConnection

        cnDB.ConnectionString = mstrConnection
        ' The connection is opened before the Try, so a connection failure propagates instead of
        ' being stored in ErrorMessage.
        cnDB.Open()

        Try
            strSQL = "DELETE" & vbNewLine
            strSQL += " FROM pcsdba.sta_companies" & vbNewLine
            strSQL += " WHERE CompanyID = " & mintCompanyID & vbNewLine

            Dim cmdToExecute As SqlClient.SqlCommand
            cmdToExecute = New SqlClient.SqlCommand(strSQL, cnDB)
            ' If the delete throws, the count stays at 0 and the Catch stores the message.
            intRecordsAffected = cmdToExecute.ExecuteNonQuery()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try

        cnDB.Close()
        Return intRecordsAffected

    End Function

    ''' <summary>
    ''' Must be set before any instance method. The shared methods ignore it and use the
    ''' clsDatabaseLogon they are passed.
    ''' </summary>
    Public Property ConnectString() As String
        Get
            Return mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Writable, so a caller can clear it before a call and then tell from it whether that call
    ''' caught an exception.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting it only chooses which row the next call works on. Nothing is loaded until Retrieve
    ''' or GetAddress runs.
    ''' </summary>
    Public Property CompanyID() As Int32
        Get
            Return mintCompanyID
        End Get
        Set(ByVal Value As Int32)
            mintCompanyID = Value
        End Set
    End Property

    Public Property CompanyType() As Int32
        Get
            Return mintCompanyType
        End Get
        Set(ByVal Value As Int32)
            mintCompanyType = Value
        End Set
    End Property

    ''' <summary>
    ''' Save refuses to write anything while this is Nothing or "".
    ''' </summary>
    Public Property CompanyName() As String
        Get
            Return mstrCompanyName
        End Get
        Set(ByVal Value As String)
            mstrCompanyName = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return mstrAddress
        End Get
        Set(ByVal Value As String)
            mstrAddress = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return mstrCity
        End Get
        Set(ByVal Value As String)
            mstrCity = Value
        End Set
    End Property

    Public Property Region() As String
        Get
            Return mstrRegion
        End Get
        Set(ByVal Value As String)
            mstrRegion = Value
        End Set
    End Property

    Public Property PostCode() As String
        Get
            Return mstrPostCode
        End Get
        Set(ByVal Value As String)
            mstrPostCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Country ID, joined to STA_COUNTRIES.CountryID by GetAddress and GetAccountCountry.
    ''' </summary>
    Public Property Country() As Int32
        Get
            Return mintCountry
        End Get
        Set(ByVal Value As Int32)
            mintCountry = Value
        End Set
    End Property

    Public Property Port() As Int32
        Get
            Return mintPort
        End Get
        Set(ByVal Value As Int32)
            mintPort = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return mstrPhone
        End Get
        Set(ByVal Value As String)
            mstrPhone = Value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return mstrFax
        End Get
        Set(ByVal Value As String)
            mstrFax = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return mstrEmail
        End Get
        Set(ByVal Value As String)
            mstrEmail = Value
        End Set
    End Property

    Public Property CreditInsuranceLimit() As Double
        Get
            Return mdblCreditInsuranceLimit
        End Get
        Set(ByVal Value As Double)
            mdblCreditInsuranceLimit = Value
        End Set
    End Property

    Public Property Currency() As String
        Get
            Return mstrCurrency
        End Get
        Set(ByVal Value As String)
            mstrCurrency = Value
        End Set
    End Property

    Public Property PercentOfSalesInvoice() As Double
        Get
            Return mdblPercentOfSalesInvoice
        End Get
        Set(ByVal Value As Double)
            mdblPercentOfSalesInvoice = Value
        End Set
    End Property

    Public Property CompanyStatus() As Int32
        Get
            Return mintCompanyStatus
        End Get
        Set(ByVal Value As Int32)
            mintCompanyStatus = Value
        End Set
    End Property

    Public Property VATnumber() As String
        Get
            Return mstrVATnumber
        End Get
        Set(ByVal Value As String)
            mstrVATnumber = Value
        End Set
    End Property

    Public Property AgentID() As Int32
        Get
            Return mintAgentID
        End Get
        Set(ByVal Value As Int32)
            mintAgentID = Value
        End Set
    End Property

    Public Property BulkLC() As Double
        Get
            Return mdblBulkLC
        End Get
        Set(ByVal Value As Double)
            mdblBulkLC = Value
        End Set
    End Property

    Public Property Commission() As Double
        Get
            Return mdblCommission
        End Get
        Set(ByVal Value As Double)
            mdblCommission = Value
        End Set
    End Property

    Public Property CostsNotes() As String
        Get
            Return mstrCostsNotes
        End Get
        Set(ByVal Value As String)
            mstrCostsNotes = Value
        End Set
    End Property

    Public Property Inits() As String
        Get
            Return mstrInits
        End Get
        Set(ByVal Value As String)
            mstrInits = Value
        End Set
    End Property

    Public Property BankCollection() As Byte
        Get
            Return mbytBankCollection
        End Get
        Set(ByVal Value As Byte)
            mbytBankCollection = Value
        End Set
    End Property

    Public Property CompanyNotes() As String
        Get
            Return mstrCompanyNotes
        End Get
        Set(ByVal Value As String)
            mstrCompanyNotes = Value
        End Set
    End Property

    Public Property Active() As Byte
        Get
            Return mbytActive
        End Get
        Set(ByVal Value As Byte)
            mbytActive = Value
        End Set
    End Property

    Public Property FDARegNo() As String
        Get
            Return mstrFDARegNo
        End Get
        Set(ByVal Value As String)
            mstrFDARegNo = Value
        End Set
    End Property

    Public Property ParentCompanyID() As Int32
        Get
            Return mintParentCompanyID
        End Get
        Set(ByVal Value As Int32)
            mintParentCompanyID = Value
        End Set
    End Property

    Public Property InsuranceNotes() As String
        Get
            Return mstrInsuranceNotes
        End Get
        Set(ByVal Value As String)
            mstrInsuranceNotes = Value
        End Set
    End Property

    Public Property AlwaysCreditInsure() As Byte
        Get
            Return mbytAlwaysCreditInsure
        End Get
        Set(ByVal Value As Byte)
            mbytAlwaysCreditInsure = Value
        End Set
    End Property

    ''' <summary>
    ''' Only values above 0 are saved. Zero or a negative value is stored as NULL.
    ''' </summary>
    Public Property BankID() As Int32
        Get
            Return mintBankID
        End Get
        Set(ByVal Value As Int32)
            mintBankID = Value
        End Set
    End Property

    Public Property PrintSupplierName() As String
        Get
            Return mstrPrintSupplierName
        End Get
        Set(ByVal Value As String)
            mstrPrintSupplierName = Value
        End Set
    End Property

    Public Property PrintShippingMarks() As String
        Get
            Return mstrPrintShippingMarks
        End Get
        Set(ByVal Value As String)
            mstrPrintShippingMarks = Value
        End Set
    End Property

    Public Property LanguageCode() As String
        Get
            Return mstrLanguageCode
        End Get
        Set(ByVal Value As String)
            mstrLanguageCode = Value
        End Set
    End Property

    Public Property CreditInsuranceCurrency() As String
        Get
            Return mstrCreditInsuranceCurrency
        End Get
        Set(ByVal Value As String)
            mstrCreditInsuranceCurrency = Value
        End Set
    End Property

End Class
