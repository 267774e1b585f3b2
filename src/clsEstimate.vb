' Finds a contract's sales estimate number and its paired purchase estimate number, loads either
' document, and reads currency, reference and date fields for an estimate. ContractNo must be set
' first: GetSalesDocumentNo runs the cross-reference SQL built by GetEstimateDocNoFromContract and
' keeps the first number starting "SFES". GetPurchaseDocumentNo swaps "SFES" for "SFEP" in that
' number, and the two Get...Document methods load whichever number they get through the supplied
' logon. The shared methods need no instance: two only build SQL text, and the other two query the
' database directly by sales estimate number. When nothing is found, callers get "", Nothing,
' False or an empty date.
Partial Public Class clsEstimate

    Private mstrContractNo As String


#Region "Public Property Methods"

    Public Property ContractNo() As String
        Get
            ContractNo = mstrContractNo
        End Get
        Set(ByVal Value As String)
            mstrContractNo = Value
        End Set
    End Property

#End Region


#Region "Direct Methods and Functions"

    ''' <summary>
    ''' Gives back a loaded document only when a sales estimate number exists and Retrieve returns
    ''' True. In every other case the function's result is never assigned, so the caller receives
    ''' Nothing.
    ''' </summary>
    Public Function GetSalesDocument(ByVal dl As PEx.Common.clsDatabaseLogon) As PEx.Common.clsProactisDocument
        Dim cEst As PEx.Common.clsProactisDocument = Nothing
        Dim strDocNo As String = GetSalesDocumentNo(dl)
        Dim blnOK As Boolean


        ' An empty number skips building a document at all, so no retrieval is attempted.
        If strDocNo <> "" Then
            cEst = New PEx.Common.clsProactisDocument
            cEst.ConnectString = dl.ConnectString
            cEst.Company = dl.CompanyCode
            cEst.DocumentNo = strDocNo
            blnOK = cEst.Retrieve(False, "")


            If blnOK Then
                GetSalesDocument = cEst
            End If
            ' Clearing the local does not affect the caller, because the function's return value
            ' already holds its own reference to the object.
            cEst = Nothing

        End If

    End Function

    ''' <summary>
    ''' Without an As clause this returns Object. Replace changes every "SFES" in the number, not
    ''' just a leading one; for example "SFES00123" becomes "SFEP00123". An empty sales number
    ''' passes through as "".
    ''' </summary>
    Public Function GetPurchaseDocumentNo(ByVal dl As PEx.Common.clsDatabaseLogon)
        ' Melnoro document numbering assumes 1-to-1 relationship between SO & PO documents.
        Dim strDocNo As String

        strDocNo = GetSalesDocumentNo(dl)

        If strDocNo <> "" Then
            strDocNo = Replace(strDocNo, "SFES", "SFEP")

        End If

        GetPurchaseDocumentNo = strDocNo

    End Function

    ''' <summary>
    ''' Follows the same steps as GetSalesDocument, but uses the derived purchase number. If a
    ''' contract has no sales estimate, there is never a purchase document either, because the
    ''' purchase number is only ever derived from the sales one.
    ''' </summary>
    Public Function GetPurchaseDocument(ByVal dl As PEx.Common.clsDatabaseLogon) As PEx.Common.clsProactisDocument
        Dim cEst As PEx.Common.clsProactisDocument = Nothing
        Dim strDocNo As String = GetPurchaseDocumentNo(dl)
        Dim blnOK As Boolean

        If strDocNo <> "" Then
            cEst = New PEx.Common.clsProactisDocument
            cEst.ConnectString = dl.ConnectString
            cEst.Company = dl.CompanyCode
            cEst.DocumentNo = strDocNo
            blnOK = cEst.Retrieve(False, "")
            If blnOK Then
                GetPurchaseDocument = cEst
            End If
            cEst = Nothing

        End If

    End Function

    ''' <summary>
    ''' The contract's sales estimate number (SFES...), found through DSDBA.DOCUMENT_XREF as
    ''' GetEstimateDocNoFromContract selects it for the contract's SO. "" when there is none.
    ''' </summary>
    Public Function GetSalesDocumentNo(ByVal dl As PEx.Common.clsDatabaseLogon) As String
        Dim strDocNo As String = ""
        Dim cnLookup As New SqlClient.SqlConnection
        Dim ex As Exception
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As New DataSet("dsLookup")
        Dim dr As DataRow

        ' Returns before any connection is opened, so an unset contract costs no database work.
        If mstrContractNo = "" Then Return ""

        cnLookup.ConnectionString = dl.ConnectString
        cnLookup.Open()

        Try
            ' The query runs on its own, so its brackets are left off. IN is used because the
            ' outer MATCH_NO comparison must accept more than one value from the subquery; with =
            ' that comparison fails once the subquery returns several rows.
            da = New SqlClient.SqlDataAdapter(GetEstimateDocNoFromContract(mstrContractNo, "SO", True, True), cnLookup)
            da.Fill(ds, "Lookup")

            ' The query has no ORDER BY, so when several CE rows start with "SFES", the first one
            ' in the returned order wins. Rows with any other prefix are ignored.
            For Each dr In ds.Tables(0).Rows
                If Left(CStr(dr.Item(0)), 4) = "SFES" Then
                    strDocNo = CStr(dr.Item(0))
                    Exit For
                End If
            Next

        Catch ex

        End Try

        cnLookup.Close()

        GetSalesDocumentNo = strDocNo

    End Function

#End Region

#Region "'Shared' Methods & Functions"

    ''' <summary>
    ''' Returns SQL text and does not run it. The innermost select finds the contract's live
    ''' document of the given type, and the next level takes that document's MATCH_NO from its 'CT'
    ''' cross-reference row. The outer select then returns every 'CE' document sharing that match
    ''' number. The innermost comparison uses =, so it expects at most one such document per
    ''' contract.
    ''' </summary>
    Public Shared Function GetEstimateDocNoFromContract(ByVal strContract As String, ByVal strDocumentType As String, Optional ByVal blnOmitBrackets As Boolean = False, Optional ByVal blnUseIN As Boolean = False) As String
        Dim strSql As String = ""

        ' With brackets, the text can be placed inside another statement as a subquery.
        If Not blnOmitBrackets Then strSql = "(" & vbNewLine

        strSql += "SELECT DOCUMENT_NO" & vbNewLine
        strSql += " FROM DSDBA.DOCUMENT_XREF" & vbNewLine

        If blnUseIN Then
            strSql += " WHERE MATCH_NO IN " & vbNewLine
        Else
            strSql += " WHERE MATCH_NO = " & vbNewLine
        End If

        strSql += " (SELECT MATCH_NO " & vbNewLine
        strSql += " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
        strSql += " WHERE DOCUMENT_NO = " & vbNewLine
        strSql += " (SELECT DOCUMENT_NO" & vbNewLine
        strSql += " FROM DSDBA.DOCUMENTS" & vbNewLine
        ' Single quotes are doubled to keep the value inside the literal; for example, O'Neil
        ' becomes 'O''Neil'.
        strSql += " WHERE REFERENCE_1 = '" & Replace(strContract, "'", "''") & "'" & vbNewLine       ' Match on contract no
        strSql += " AND DOCUMENT_TYPE = '" & Replace(strDocumentType, "'", "''") & "'" & vbNewLine
        strSql += " AND STATUS <> 'ZZ')" & vbNewLine                    ' Ignore COs with status ZZ
        strSql += " AND DOCUMENT_TYPE = 'CT'" & vbNewLine
        strSql += " ) AND DOCUMENT_TYPE = 'CE'"

        If Not blnOmitBrackets Then strSql += ")"

        GetEstimateDocNoFromContract = strSql

    End Function

    ''' <summary>
    ''' Builds the same chain as GetEstimateDocNoFromContract, but starts from an invoice. The
    ''' invoice's REFERENCE_1 supplies the contract reference, which is then matched to the 'SO'
    ''' document. Unlike the contract version, there is no STATUS filter here.
    ''' </summary>
    Public Shared Function GetEstimateDocNoFromInvoice(ByVal strInvoiceNo As String, Optional ByVal blnOmitBrackets As Boolean = False, Optional ByVal blnUseIN As Boolean = False) As String
        Dim strSql As String = ""

        If Not blnOmitBrackets Then strSql = "(" & vbNewLine

        strSql += "SELECT DOCUMENT_NO" & vbNewLine
        strSql += " FROM DSDBA.DOCUMENT_XREF" & vbNewLine

        If blnUseIN Then
            strSql += " WHERE MATCH_NO IN " & vbNewLine
        Else
            strSql += " WHERE MATCH_NO = " & vbNewLine
        End If

        strSql += " (SELECT MATCH_NO " & vbNewLine
        strSql += " FROM DSDBA.DOCUMENT_XREF" & vbNewLine
        strSql += " WHERE DOCUMENT_NO = " & vbNewLine
        strSql += " (SELECT DOCUMENT_NO" & vbNewLine
        strSql += " FROM DSDBA.DOCUMENTS" & vbNewLine
        strSql += " WHERE REFERENCE_1 = " & vbNewLine
        strSql += " (SELECT REFERENCE_1" & vbNewLine
        strSql += " FROM DSDBA.DOCUMENTS" & vbNewLine
        strSql += " WHERE DOCUMENT_NO = '" & Replace(strInvoiceNo, "'", "''") & "')" & vbNewLine        ' Match on contract no
        strSql += " AND DOCUMENT_TYPE = 'SO')" & vbNewLine
        strSql += " AND DOCUMENT_TYPE = 'CT'" & vbNewLine
        strSql += " ) AND DOCUMENT_TYPE = 'CE'"

        If Not blnOmitBrackets Then strSql += ")"

        GetEstimateDocNoFromInvoice = strSql

    End Function

    ''' <summary>
    ''' The ByRef outputs are cleared first, so the caller sees "" for anything not found. The first
    ''' query reads the sell currency and REFERENCE_2 from the sales estimate, and the second reads
    ''' the buy currency from the "SFEP" counterpart. The function returns True once both queries
    ''' finish, even when neither found a row.
    ''' </summary>
    Public Shared Function GetDataForLoad(ByVal dl As PEx.Common.clsDatabaseLogon, ByVal strSalesEstimate As String, ByRef strMyRef As String, ByRef strSellCurrency As String, ByRef strBuyCurrency As String) As Boolean

        Dim blnOK As Boolean = False
        Dim cnLookup As New SqlClient.SqlConnection
        Dim ex As Exception
        Dim strSql As String
        Dim Command As SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet

        strMyRef = ""
        strSellCurrency = ""
        strBuyCurrency = ""

        cnLookup.ConnectionString = dl.ConnectString
        cnLookup.Open()

        Try

            strSql = "SELECT DOCUMENT_CURRENCY," & vbNewLine
            strSql += " REFERENCE_2" & vbNewLine
            strSql += " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSql += " WHERE DOCUMENT_NO = @DocumentNo"
            Command = New SqlClient.SqlCommand(strSql, cnLookup)
            Command.Parameters.AddWithValue("@DocumentNo", CStr(strSalesEstimate))
            da = New SqlClient.SqlDataAdapter
            ds = New DataSet("dsLookup")

            da.SelectCommand = Command
            da.Fill(ds, "Lookup")

            ' Exactly one row is required; zero or several rows leave the outputs as "". CStr on a
            ' database null raises an exception, which ends in the catch block with False
            ' returned.
            If ds.Tables(0).Rows.Count = 1 Then
                strSellCurrency = CStr(ds.Tables(0).Rows(0).Item(0))
                strMyRef = CStr(ds.Tables(0).Rows(0).Item(1))
            End If

            strSql = "SELECT DOCUMENT_CURRENCY" & vbNewLine
            strSql += " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSql += " WHERE DOCUMENT_NO = @DocumentNo"
            Command = New SqlClient.SqlCommand(strSql, cnLookup)
            Command.Parameters.AddWithValue("@DocumentNo", Replace(strSalesEstimate, "SFES", "SFEP"))
            da = New SqlClient.SqlDataAdapter
            ds = New DataSet("dsLookup")

            da.SelectCommand = Command
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count = 1 Then
                strBuyCurrency = CStr(ds.Tables(0).Rows(0).Item(0))
            End If

            blnOK = True

            da = Nothing
            ds = Nothing

        Catch ex

        End Try

        cnLookup.Close()

        GetDataForLoad = blnOK

    End Function

    ''' <summary>
    ''' Returns the estimate's DOCUMENT_DATE when exactly one row matches. Otherwise, or if the
    ''' query block raises, it returns Date's default value of 1 January year 1, which the caller
    ''' must treat as no date.
    ''' </summary>
    Public Shared Function GetEstimateDate(ByVal dl As PEx.Common.clsDatabaseLogon, ByVal strSalesEstimate As String) As Date

        Dim datTemp As Date = Nothing
        Dim cnLookup As New SqlClient.SqlConnection
        Dim ex As Exception
        Dim strSql As String
        Dim Command As SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter
        Dim ds As DataSet

        cnLookup.ConnectionString = dl.ConnectString
        cnLookup.Open()

        Try

            strSql = "SELECT DOCUMENT_DATE" & vbNewLine
            strSql += " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSql += " WHERE DOCUMENT_NO = @DocumentNo"
            Command = New SqlClient.SqlCommand(strSql, cnLookup)
            Command.Parameters.AddWithValue("@DocumentNo", CStr(strSalesEstimate))
            da = New SqlClient.SqlDataAdapter
            ds = New DataSet("dsLookup")

            da.SelectCommand = Command
            da.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count = 1 Then
                datTemp = CDate(ds.Tables(0).Rows(0).Item(0))
            End If

            da = Nothing
            ds = Nothing

        Catch ex

        End Try

        cnLookup.Close()

        GetEstimateDate = datTemp

    End Function

#End Region

End Class
