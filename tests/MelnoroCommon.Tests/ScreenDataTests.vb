''' <summary>
''' Data sets, pickers, combos and lists for screens, filling real WinForms
''' controls. Rows made here use contract numbers starting Q12, document numbers 812xxx and names
''' starting Q12.
''' </summary>
<Collection("Database")>
Public Class ScreenDataTests

    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon

    ''' <summary>
    ''' xUnit supplies the SqlServerFixture of the "Database" collection, whose tests run one at a
    ''' time. xUnit makes a new instance for each test, so the logon is built afresh per test.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

#Region "Rows"

    ''' <summary>Inserts one row (values as parameters) and returns its identity, or 0. Columns starting
    ''' with "*" give the identity column's value too.</summary>
    Private Function Row(ByVal strTable As String, ByVal strColumns As String, ParamArray values() As Object) As Integer
        ' Each call opens its own connection, so IDENTITY_INSERT and @@IDENTITY below apply only
        ' to this one insert.
        Using cn As New SqlConnection(mdl.ConnectString)
            cn.Open()
            ' A leading "*" means the column list includes the identity column and its value is
            ' supplied. The star is stripped before the list reaches SQL.
            Dim blnID = strColumns.StartsWith("*")
            strColumns = strColumns.TrimStart("*"c)
            ' IDENTITY_INSERT must be on for an explicit identity value to be accepted. It is
            ' turned off again after the insert, on the same connection.
            If blnID Then Call New SqlCommand("SET IDENTITY_INSERT " & strTable & " ON", cn).ExecuteNonQuery()
            ' Parameter names are generated by position, @p0 to @pN-1. The column list must name
            ' exactly as many columns as there are values, in the same order, or the INSERT fails.
            ' For example, Company passes six values, giving @p0 to @p5.
            Dim strNames = String.Join(",", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i))
            Using cmd As New SqlCommand("INSERT INTO " & strTable & " (" & strColumns & ") VALUES (" & strNames & ")", cn)
                For i = 0 To values.Length - 1
                    ' Nothing becomes DBNull, because a parameter whose Value is Nothing is
                    ' treated as not supplied.
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
            If blnID Then Call New SqlCommand("SET IDENTITY_INSERT " & strTable & " OFF", cn).ExecuteNonQuery()
            ' @@IDENTITY is the last identity value made on this connection. After an
            ' IDENTITY_INSERT it is the value supplied, such as 812901 for the company type below.
            ' For a table without an identity column it is NULL, which is returned as 0.
            Using cmd As New SqlCommand("SELECT @@IDENTITY", cn)
                Dim o = cmd.ExecuteScalar()
                Return If(IsDBNull(o), 0, CInt(o))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes one contract header with the four completion and viewed flags fixed at 0. A defaulted
    ''' date is 15 Jan 2030, since VB date literals are month/day. Closed, Destination and
    ''' DocumentNo are Object, so Nothing stores NULL, while supplier and customer default to 0.
    ''' </summary>
    Private Sub Contract(ByVal strNo As String, ByVal strProgress As String, Optional ByVal dtDate As Date = #1/15/2030#,
                         Optional ByVal intSupp As Integer = 0, Optional ByVal intCust As Integer = 0, Optional ByVal dtClosed As Object = Nothing,
                         Optional ByVal intCancelled As Integer = 0, Optional ByVal intDest As Object = Nothing, Optional ByVal intDocNo As Object = Nothing)
        Row("PCSDBA.STA_CONTRACT_HEADERS", "ContractNumber,ContractDate,Progress,SupplierID,CustomerID,Closed,WasCancelled,Destination,DocumentNo,ShippingComplete,ClaimsComplete,CashContract,Viewed",
            strNo, dtDate, strProgress, intSupp, intCust, dtClosed, intCancelled, intDest, intDocNo, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Writes one document under TestSetup.Company in GBP. REFERENCE_1 holds the contract number,
    ''' or the trader in the estimates test, and EXTRECID links a container, invoice or company. The
    ''' default date of 1 Mar 2030 is shown as 01/03/2030 by the list views.
    ''' </summary>
    Private Sub Doc(ByVal strNo As String, ByVal strType As String, ByVal strRef1 As String, Optional ByVal strStatus As String = "A",
                    Optional ByVal strInvStatus As String = Nothing, Optional ByVal dtDate As Date = #3/1/2030#,
                    Optional ByVal dblNet As Object = Nothing, Optional ByVal intExt As Object = Nothing, Optional ByVal strRef As String = Nothing)
        Row("DSDBA.DOCUMENTS", "COMPANY,DOCUMENT_NO,DOCUMENT_TYPE,REFERENCE_1,STATUS,INVOICE_STATUS,DOCUMENT_DATE,DOCUMENT_NET_VALUE,EXTRECID,REFERENCE,DOCUMENT_CURRENCY",
            TestSetup.Company, strNo, strType, strRef1, strStatus, strInvStatus, dtDate, dblNet, intExt, strRef, "GBP")
    End Sub

    ''' <summary>
    ''' Writes one document line whose description is the item id plus " line". Outer UOM, inner
    ''' quantity and conversion factor are fixed, so only quantity, net value, UOM and parent vary
    ''' between calls.
    ''' </summary>
    Private Sub Item(ByVal strDoc As String, ByVal strItem As String, ByVal intRIS As Integer, ByVal intCI As Integer,
                     ByVal dblQty As Double, ByVal dblNet As Double, Optional ByVal strUOM As String = "0003", Optional ByVal strParent As String = Nothing)
        Row("DSDBA.DOCUMENT_ITEMS", "COMPANY,DOCUMENT_NO,ITEM_ID,REPLICA_ITEM_SEQ,CONTRACT_ITEMID,DESCRIPTION,OUTER_QTY,OUTER_UOM,INNER_QTY,INNER_CONV_FACTOR,UOM_CODE,PRICE_PER_UOM_CODE,DOCUMENT_NET_VALUE,PARENT_DOCUMENT_NO",
            TestSetup.Company, strDoc, strItem, intRIS, intCI, strItem & " line", dblQty, "0005", 10, 2, strUOM, "0003", dblNet, strParent)
    End Sub

    ''' <summary>
    ''' Writes one sub-item under replica item 1 with qualifier "Q", a gross price equal to the net
    ''' price, and a claim of 0.5. Its description, "count n", is what the SUBITEM_COUNT ordering in
    ''' the tests sorts on. A Nothing intLine stores a NULL line number.
    ''' </summary>
    Private Sub SubItem(ByVal strDoc As String, ByVal strItem As String, ByVal intSeq As Integer, ByVal intLine As Object,
                        ByVal dblQty As Double, ByVal dblPrice As Double, Optional ByVal intCI As Integer = 0)
        Row("PCSDBA.D_DOCUMENT_SUBITEMS", "COMPANY,DOCUMENT_NO,ITEM_ID,REPLICA_ITEM_SEQ,SUBITEM_SEQ,LINE_NO,QUALIFIER,DESCRIPTION,QUANTITY,DOCUMENT_NET_PRICE,DOCUMENT_GROSS_PRICE,DOCUMENT_CLAIM,CONTRACT_ITEMID",
            TestSetup.Company, strDoc, strItem, 1, intSeq, intLine, "Q", "count " & intSeq, dblQty, dblPrice, dblPrice, 0.5, intCI)
    End Sub

    ''' <summary>
    ''' Adds a company and returns its new ID. intType may be Nothing, or an ID with no type row;
    ''' the tests use both.
    ''' </summary>
    Private Function Company(ByVal strName As String, ByVal intType As Object, Optional ByVal intActive As Integer = 1, Optional ByVal intCountry As Object = Nothing) As Integer
        Return Row("PCSDBA.STA_COMPANIES", "CompanyName,CompanyType,Active,Country,BankCollection,AlwaysCreditInsure", strName, intType, intActive, intCountry, False, 0)
    End Function

    ''' <summary>
    ''' Adds a country and returns its ID. ACCOUNT ties it to a ledger row in SQSDBA.M_ACCOUNT_GBP,
    ''' which the ledger-driven pickers read.
    ''' </summary>
    Private Function Country(ByVal strName As String, ByVal intActive As Integer, Optional ByVal strAccount As String = Nothing) As Integer
        Return Row("PCSDBA.STA_COUNTRIES", "CountryName,Active,ACCOUNT,LC,Duty,Commission,CreditInsurance", strName, intActive, strAccount, 0, 0, 0, 0)
    End Function

    ''' <summary>
    ''' Adds a container on a contract and returns its ID. A set DocsIN moves a container from the
    ''' NDI list to the NDO list in ContainerListsFollowDocsAndClosing.
    ''' </summary>
    Private Function Container(ByVal strNo As String, ByVal strContract As String, Optional ByVal intSpecial As Integer = 0,
                               Optional ByVal dtDocsIn As Object = Nothing, Optional ByVal dtETD As Object = Nothing) As Integer
        Return Row("PCSDBA.STA_CONTAINERS", "ContainerNumber,ContractNumber,Special,DocsIN,ETD", strNo, strContract, intSpecial, dtDocsIn, dtETD)
    End Function

    ''' <summary>
    ''' Adds an invoice for a container and returns its ID. ContainerNumber is stored as "C" plus
    ''' the ID, so 0 gives "C0". PaymentID stays NULL unless a payment is passed.
    ''' </summary>
    Private Function Invoice(ByVal strNo As String, ByVal strContract As String, ByVal intContainer As Integer, Optional ByVal intPayment As Object = Nothing) As Integer
        Return Row("PCSDBA.STA_INVOICES", "InvoiceNumber,ContractNumber,ContainerNumber,ContainerID,PaymentID,ManuallyRaised,EstimateApplied",
                   strNo, strContract, "C" & intContainer, intContainer, intPayment, 0, 0)
    End Function

    ''' <summary>
    ''' Adds a GBP BACS payment whose entry date equals its payment date and returns its ID. Two
    ''' identical calls make two rows.
    ''' </summary>
    Private Function Payment(ByVal strContract As String, ByVal strInvoice As String, ByVal dblValue As Double, ByVal dtDate As Date) As Integer
        Return Row("PCSDBA.STA_PAYMENTS", "ContractNumber,InvoiceNumber,Currency,PaymentValue,PaymentType,PaymentDate,EntryDate",
                   strContract, strInvoice, "GBP", dblValue, "BACS", dtDate, dtDate)
    End Function

    ''' <summary>
    ''' Adds one surcharge with replica sequence 1. Pass either a percentage or a value and Nothing
    ''' for the other, as the IVALP and IVALV calls do.
    ''' </summary>
    Private Sub Surcharge(ByVal strLabel As String, ByVal intNo As Integer, ByVal strCode As String, ByVal dblPercent As Object, ByVal dblValue As Object)
        Row("PCSDBA.D_DOCUMENT_SURCHARGES", "COMPANY,DOCUMENT_LABEL,DOCUMENT_NO,SURCHARGE_CODE,SURCHARGE_REPLICA_SEQ,SURCHARGE_PERCENTAGE,SURCHARGE_VALUE",
            TestSetup.Company, strLabel, intNo, strCode, 1, dblPercent, dblValue)
    End Sub

    ''' <summary>
    ''' CStr throws on DBNull, so use this only for columns that are never NULL in the returned
    ''' rows.
    ''' </summary>
    Private Shared Function Col(ByVal ds As DataSet, ByVal strColumn As String) As String()
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(strColumn))).ToArray()
    End Function

    Private Shared Function Texts(ByVal ctl As ListControl) As String()
        ' Anything that is not a ComboBox is cast to ListBox, so any other ListControl type
        ' throws. GetItemText honours DisplayMember on bound items.
        Dim items As IList = If(TypeOf ctl Is ComboBox, CType(CType(ctl, ComboBox).Items, IList), CType(CType(ctl, ListBox).Items, IList))
        Return items.Cast(Of Object).Select(Function(o) ctl.GetItemText(o)).ToArray()
    End Function

    Private Shared Function Rows(ByVal lvw As ListView) As String()
        ' The first subitem is the item's own text, so each row reads as its first column followed
        ' by the rest.
        Return lvw.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
    End Function

    Private Shared Function Bound(Of T As {Control, New})() As T
        Dim ctl As New T
        ' A control that is not on a form has no BindingContext, and without one a DataSource
        ' binding fills neither Items nor SelectedValue.
        ctl.BindingContext = New BindingContext
        Return ctl
    End Function

#End Region

    <Fact>
    Public Sub ContractHistoryMixesOrdersInvoicesAndPayments()
        Contract("Q12-H1", "IV")
        Doc("SFSO812001", "SO", "Q12-H1")
        Item("SFSO812001", "COD", 1, 0, 10, 600)
        Item("SFSO812001", "HAKE", 1, 0, 5, 400)
        Doc("SFSO812002", "SO", "Q12-H1")
        Item("SFSO812002", "COD", 1, 0, 2, 250)
        ' The ZZ status makes this order one the history must ignore.
        Doc("SFSO812003", "SO", "Q12-H1", "ZZ")
        Item("SFSO812003", "COD", 1, 0, 99, 9999)
        Doc("SFSI812004", "SI", "Q12-H1", "A", "AV", #4/1/2030#, 1000)
        Item("SFSI812004", "COD", 1, 0, 15, 1000)
        Surcharge("SFSI", 812004, "IVALP", 20, Nothing)
        Doc("SFSI812005", "SI", "Q12-H1", "A", "IV", #4/2/2030#, 500)
        Item("SFSI812005", "COD", 1, 0, 5, 500)
        Surcharge("SFSI", 812005, "IVALV", Nothing, 30)
        Doc("SFSI812006", "SI", "Q12-H1", "A", "IV", #4/3/2030#, 800)
        Item("SFSI812006", "COD", 1, 0, 8, 800)
        ' SFSI812006 gets a document but no STA_INVOICES row.
        Invoice("SFSI812004", "Q12-H1", 0)
        Invoice("SFSI812005", "Q12-H1", 0)
        Payment("Q12-H1", "SFSI812005", 700, #5/1/2030#)

        Dim ds = clsDatasets.GetContractHistory(mdl, "Q12-H1")
        Assert.NotNull(ds)
        ' Sorting by DOC_DATE keeps the checks independent of the returned order: the order row (1
        ' Mar), the two invoices (1 and 2 Apr), then the payment (1 May).
        Dim rows = ds.Tables(0).Rows.Cast(Of DataRow).OrderBy(Function(r) CDate(r("DOC_DATE"))).ToList()
        ' Four rows means the ZZ order and SFSI812006 are both left out.
        Assert.Equal(4, rows.Count)
        ' The order row sums the two kept orders: ORDERED 600 + 400 + 250 = 1250 and QUANTITY 10 +
        ' 5 + 2 = 17.
        Assert.Equal({"Ordered", "1250", "17", ""}, {rows(0)("DOC_STATUS"), rows(0)("ORDERED"), rows(0)("QUANTITY"), rows(0)("INV_NUM")}.Select(Function(o) CStr(o)))
        ' ADVANCED adds the 20 percent IVALP surcharge to the 1000 net: 1000 + 200 = 1200.
        Assert.Equal({"SFSI812004", "Advanced", "1000", "1200", "0"}, {rows(1)("INV_NUM"), rows(1)("DOC_STATUS"), rows(1)("NET_ADVANCED"), rows(1)("ADVANCED"), rows(1)("INVOICED")}.Select(Function(o) CStr(o)))
        ' INVOICED adds the IVALV surcharge as a flat value: 500 + 30 = 530.
        Assert.Equal({"SFSI812005", "Normal", "500", "530", "0"}, {rows(2)("INV_NUM"), rows(2)("DOC_STATUS"), rows(2)("NET_INVOICED"), rows(2)("INVOICED"), rows(2)("ADVANCED")}.Select(Function(o) CStr(o)))
        Assert.Equal({"SFSI812005", "700"}, {rows(3)("INV_NUM"), rows(3)("PAID")}.Select(Function(o) CStr(o)))
        ' A contract number typed in another case or with trailing spaces finds the same rows.
        Assert.Equal(4, clsDatasets.GetContractHistory(mdl, "q12-h1 ").Tables(0).Rows.Count)
        ' An unknown contract is expected to give Nothing rather than an empty data set.
        Assert.Null(clsDatasets.GetContractHistory(mdl, "Q12-NONE"))
        ' A second payment of the same amount on the same day is a row of its own.
        Payment("Q12-H1", "SFSI812005", 700, #5/1/2030#)
        Assert.Equal(5, clsDatasets.GetContractHistory(mdl, "Q12-H1").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub DocumentLinesAndSubItemsPairSalesWithPurchases()
        ' All lines and sub-items share this contract item, which comes back as
        ' PARENT_CONTRACT_ITEMID. Q12PK comes back as PACKING.
        Dim intPack = Row("PCSDBA.STA_PACKINGS", "PackingCode,Packing,Active", "Q12PK", "Q12 cartons", 1)
        Dim intCI = Row("PCSDBA.STA_CONTRACT_ITEMS", "ContractNumber,PackingID,F1,F2,AsPercent", "Q12-S1", intPack, 10, 2, 0)
        Contract("Q12-S1", "AD")
        Dim intCont = Container("Q12C-S1", "Q12-S1")
        For Each strDoc In {"SFSO812101", "SFPO812101", "SFDS812102", "SFGR812102"}
            ' DS and GR documents get the container ID as EXTRECID. The SO/PO pair gets none, and
            ' its shipment rows show CONTAINER_ID 0.
            Dim blnShip = strDoc.StartsWith("SFDS") OrElse strDoc.StartsWith("SFGR")
            ' Substring(2, 2) takes the type from the number; for example, "SFGR812102" gives
            ' "GR".
            Doc(strDoc, strDoc.Substring(2, 2), "Q12-S1", intExt:=If(blnShip, CObj(intCont), Nothing))
            Item(strDoc, "COD", 1, intCI, 4, 100)
            ' Sales-side documents (SO, DS) price sub-items at 12.5 and purchase-side ones (PO,
            ' GR) at 9. The second sub-item is one less in each case.
            Dim dblPrice = If(strDoc.StartsWith("SFSO") OrElse strDoc.StartsWith("SFDS"), 12.5, 9)
            SubItem(strDoc, "COD", 1, 2, 3, dblPrice, intCI)
            SubItem(strDoc, "COD", 2, Nothing, 1, dblPrice - 1, intCI)
        Next
        Item("SFSO812101", "BAD", 1, 0, 1, 1, "XXXX")

        Dim ds = clsDatasets.GetDocumentItems(mdl, "C", "SFSO812101")
        ' Only COD is expected from the "C" form, so the BAD line with UOM XXXX drops out. The
        ' stored UOM codes come back as the texts listed.
        Assert.Equal({"COD|Carton|kg|GBP"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("ITEM_ID") & "|" & r("OUTER_UOM") & "|" & r("UOM") & "|" & r("DOCUMENT_CURRENCY")))
        ' The plain form keeps BAD and lists it before COD, although COD was inserted first.
        Assert.Equal({"BAD", "COD"}, Col(clsDatasets.GetDocumentItems(mdl, "SFSO812101"), "ITEM_ID"))
        Assert.Null(clsDatasets.GetDocumentItems(mdl, "C", "SFSO812999"))
        Assert.Null(clsDatasets.GetDocumentItems(mdl, "SFSO812999"))

        ds = clsDatasets.GetDocumentSubItems(mdl, "C", "SFSO812101", "COD", 1)
        ' Each sales sub-item pairs with the purchase sub-item of the same sequence: "count 1"
        ' gives 12.5 against 9, and "count 2" gives 11.5 against 8.
        Assert.Equal({"12.5|9", "11.5|8"}, ds.Tables(0).Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("SUBITEM_COUNT"))).Select(Function(r) r("SP") & "|" & r("PP")))
        Assert.Equal(2, clsDatasets.GetDocumentSubItems(mdl, "S", "SFDS812102", "COD", 1).Tables(0).Rows.Count)
        ' Sub-items without a line number come first.
        Assert.Equal({"2", "1"}, Col(clsDatasets.GetSubItems(mdl, "SFSO812101", "COD", 1), "SUBITEM_SEQ"))
        Assert.Equal({"2", "1"}, Col(clsDatasets.GetSubItemsForContractItem(mdl, intCI, "SFSO812101"), "SUBITEM_SEQ"))
        ' The document has no item sequence 2, so Nothing is expected.
        Assert.Null(clsDatasets.GetSubItems(mdl, "SFSO812101", "COD", 2))

        ds = clsDatasets.GetShipmentItems(mdl, "Q12-S1", 0, 0, True)
        ' NET_SA and NET_PU equal the unit prices less the 0.5 claim, with no multiplying by
        ' quantity. Sequence 1 gives 12.5 − 0.5 = 12 and 9 − 0.5 = 8.5; sequence 2 gives 11 and
        ' 7.5 and is expected first.
        Assert.Equal({"SFSO812101|SFPO812101|2|11|7.5|Q12PK|0", "SFSO812101|SFPO812101|1|12|8.5|Q12PK|0"},
                     ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("SALES_DOC"), r("PURCH_DOC"), r("SEQSA"), r("NET_SA"), r("NET_PU"), r("PACKING"), r("CONTAINER_ID"))))
        ds = clsDatasets.GetShipmentItems(mdl, "Q12-S1", intCont, 812102, False)
        ' The container plus the shared number 812102 returns the DS/GR pair, carrying the
        ' container ID and the contract item.
        Assert.Equal({"SFDS812102|SFGR812102|" & intCont & "|" & intCI}, ds.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) CInt(r("SEQSA")) = 1).Select(Function(r) String.Join("|", r("SALES_DOC"), r("PURCH_DOC"), r("CONTAINER_ID"), r("PARENT_CONTRACT_ITEMID"))))
        Assert.Null(clsDatasets.GetShipmentItems(mdl, "Q12-S1", intCont, 812103, False))
        ' A number with no documents gives Nothing, and so does the False form when given no
        ' container and no number.
        Assert.Null(clsDatasets.GetShipmentItems(mdl, "Q12-S1", 0, 0, False))
    End Sub

    <Fact>
    Public Sub ContractListFiltersByStatusChoice()
        Dim intCtry = Country("Q12 Listland", 1)
        Dim intSupp = Company("Q12 List Supplier", Nothing)
        Dim intCust = Company("Q12 List Customer", Nothing, intCountry:=intCtry)
        ' Every contract uses this supplier, and the lists below filter on it.
        Contract("Q12-L-NC", "NC", intSupp:=intSupp, intCust:=intCust)
        Contract("Q12-L-IE", "IE", intSupp:=intSupp, dtClosed:=#2/1/2030#)
        Contract("Q12-L-NU", "NU", intSupp:=intSupp)
        Contract("Q12-L-NI", "NI", intSupp:=intSupp)
        Contract("Q12-L-ZZ", "AD", intSupp:=intSupp, dtClosed:=#2/1/2030#, intCancelled:=1)
        Contract("Q12-L-SR", "SR", #6/1/2030#, intSupp:=intSupp)
        Contract("Q12-L-QQ", "QQ", intSupp:=intSupp)
        Container("Q12C-L1", "Q12-L-NC")
        Container("Q12C-L2", "Q12-L-NC")

        ' Keeps the suffix after "Q12-L-" (six characters) and turns Nothing into "". The expected
        ' suffixes run in descending contract-number order.
        Dim lst = Function(strStatus As String, blnProgress As Boolean) As String
                      Dim ds = clsDatasets.GetContractList(mdl, strStatus, False, intSuppID:=intSupp, blnUseProgress:=blnProgress)
                      Return If(ds Is Nothing, "", String.Join(",", Col(ds, "ContractNumber").Select(Function(c) c.Substring(6))))
                  End Function
        ' From the data above, IC gives NC; AC gives SR, NI and NC; CL gives closed IE; ZZ gives
        ' the cancelled contract; AB gives NU; US gives ZZ, NC and IE; and SH gives SR.
        Assert.Equal("NC", lst("IC", False))
        Assert.Equal("SR,NI,NC", lst("AC", False))
        Assert.Equal("NI", lst("NI", False))
        Assert.Equal("IE", lst("CL", False))
        Assert.Equal("ZZ", lst("ZZ", False))
        Assert.Equal("NU", lst("AB", False))
        Assert.Equal("ZZ,NC,IE", lst("US", False))
        Assert.Equal("SR", lst("SH", False))
        ' With progress used, "*" drops SR, and "SR" then lists only SR.
        Assert.Equal("ZZ,NU,NI,NC,IE", lst("*", True))
        Assert.Equal("SR", lst("SR", True))
        ' Any other choice lists every contract, and still takes the filters.
        Assert.Equal("ZZ,SR,NU,NI,NC,IE", lst("*", False))

        ' The range 1 Jun to 1 Jun keeps only SR, the one contract dated 6/1/2030.
        Dim dsList = clsDatasets.GetContractList(mdl, "AC", False, #6/1/2030#, #6/1/2030#, intSupp)
        Assert.Equal({"Q12-L-SR"}, Col(dsList, "ContractNumber"))
        ' The contract is found through container Q12C-L2. The names come from the supplier, the
        ' customer and the customer's country.
        dsList = clsDatasets.GetContractList(mdl, "AC", False, intCustID:=intCust, strContainerNo:="Q12C-L2")
        Assert.Equal({"Q12-L-NC|New Contract|Q12 List Supplier|Q12 List Customer|Q12 Listland"},
                     dsList.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("ContractNumber"), r("StatusName"), r("SupplierName"), r("CustomerName"), r("CountryName"))))
        ' With the third argument True, the one IC contract, which has two containers, is expected
        ' as two rows.
        Assert.Equal(2, clsDatasets.GetContractList(mdl, "IC", True, intSuppID:=intSupp).Tables(0).Rows.Count)
        Assert.Null(clsDatasets.GetContractList(mdl, "AC", False, intCustID:=intCust, strContainerNo:="Q12C-NONE"))
    End Sub

    <Fact>
    Public Sub ContainerListsFollowDocsAndClosing()
        Dim intPort = Row("PCSDBA.STA_PORTS", "Port,Active", "Q12 Harbour", 1)
        Dim intLine = Company("Q12 Shipping Line", Nothing)
        ' OPEN and SHUT have the port as Destination; NOPORT has none.
        Contract("Q12-K-OPEN", "AD", intDest:=intPort)
        Contract("Q12-K-SHUT", "CL", dtClosed:=#2/1/2030#, intDest:=intPort)
        Contract("Q12-K-NOPORT", "AD")
        Dim intC1 = Container("Q12C-K1", "Q12-K-OPEN")
        ' Row is used directly to set DocsIN and a shipping line, which Container cannot set.
        Row("PCSDBA.STA_CONTAINERS", "ContainerNumber,ContractNumber,Special,DocsIN,ShippingLine", "Q12C-K2", "Q12-K-OPEN", 0, #3/1/2030#, intLine)
        Container("Q12C-K3", "Q12-K-SHUT")
        Container("Q12C-K4", "Q12-K-NOPORT")

        Dim has = Function(strStatus As String, strNo As String) clsDatasets.GetContainerList(mdl, strStatus, strNo) IsNot Nothing
        ' K1, with no DocsIN, is found under NDI; K2, which has one, is found under NDO. The empty
        ' status finds K2 on the open contract but not K3 on the closed one.
        Assert.Equal({True, False, True, True, False}, {has("NDI", "Q12C-K1"), has("NDI", "Q12C-K2"), has("NDO", "Q12C-K2"), has("", "Q12C-K2"), has("", "Q12C-K3")})
        ' CL finds K3 but not the open K1. K4, whose contract has no destination, is missing under
        ' the same empty status that found K2.
        Assert.Equal({True, False, False}, {has("CL", "Q12C-K3"), has("CL", "Q12C-K1"), has("", "Q12C-K4")})
        Dim ds = clsDatasets.GetContainerList(mdl, "NDO", "Q12C-K2")
        ' ShippingLine and Destination come back as the company and port names, not their IDs.
        Assert.Equal("Q12-K-OPEN|Q12 Shipping Line|Q12 Harbour", String.Join("|", ds.Tables(0).Rows(0)("ContractNumber"), ds.Tables(0).Rows(0)("ShippingLine"), ds.Tables(0).Rows(0)("Destination")))

        Assert.Equal({"Q12C-K1", "Q12C-K2"}, Col(clsDatasets.GetContractContainers(mdl, "Q12-K-OPEN"), "ContainerNumber").OrderBy(Function(c) c))
        Assert.Null(clsDatasets.GetContractContainers(mdl, "Q12-K-NONE"))

        Doc("SFSO812201", "SO", "Q12-K-OPEN")
        Doc("SFDS812202", "DS", "Q12-K-OPEN", intExt:=intC1)
        Doc("SFSO812203", "SO", "Q12-K-OPEN", "ZZ")
        ds = clsDatasets.GetContractDocumentsForContract(mdl, "Q12-K-OPEN")
        ' The ZZ order is left out. The DS document's EXTRECID resolves to Q12C-K1, and the SO's
        ' null CONTAINERNUMBER becomes "" through ToString.
        Assert.Equal({"SFDS812202|DS|Q12C-K1", "SFSO812201|SO|"}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r("DOCUMENT_NO"), r("DOCUMENT_TYPE"), r("CONTAINERNUMBER").ToString())).OrderBy(Function(x) x))
        Assert.Null(clsDatasets.GetContractDocumentsForContract(mdl, "Q12-K-NONE"))
    End Sub

    <Fact>
    Public Sub CompanyListsAndMasterTables()
        ' The "*" column list supplies 812901 as the identity, so intType holds that value.
        Dim intType = Row("PCSDBA.STA_COMPANYTYPES", "*CompanyTypeID,CompanyType,Active", 812901, "Q12 Packer", 1)
        Dim intCtry = Country("Q12 Coland", 1)
        Company("Q12 Beta", intType, 0, intCtry)
        Company("Q12 Alpha", intType)
        ' 812999 is a type ID with no type row.
        Company("Q12 Typeless", 812999)

        Dim ds = clsDatasets.GetSTACompanies(mdl, intType, True)
        ' The True form returns type and country names and still lists the inactive Beta. Alpha's
        ' null country joins as "" under &.
        Assert.Equal({"Q12 Alpha|Q12 Packer|", "Q12 Beta|Q12 Packer|Q12 Coland"}, ds.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) CStr(r("COMPANYNAME")).StartsWith("Q12")).Select(Function(r) r("COMPANYNAME") & "|" & r("COMPANYTYPE") & "|" & r("COUNTRYNAME")))
        ds = clsDatasets.GetSTACompanies(mdl, intType, False)
        ' The False form returns ACTIVE as Y or N, and COUNTRY as the country name.
        Assert.Equal({"Q12 Alpha|Y|", "Q12 Beta|N|Q12 Coland"}, ds.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) CStr(r("COMPANYNAME")).StartsWith("Q12")).Select(Function(r) r("COMPANYNAME") & "|" & r("ACTIVE") & "|" & r("COUNTRY")))
        ' A company whose type has no row is kept only in the short list.
        Assert.Equal({"Q12 Typeless"}, Col(clsDatasets.GetSTACompanies(mdl, 812999, True), "COMPANYNAME"))
        Assert.Null(clsDatasets.GetSTACompanies(mdl, 812999, False))
        ' Typeless appears for type 0, so 0 is expected to widen the short list beyond one type.
        Assert.Contains("Q12 Typeless", Col(clsDatasets.GetSTACompanies(mdl, 0, True), "COMPANYNAME"))

        Row("PCSDBA.STA_PACKINGS", "PackingCode,Packing,Active", "Q12Z", "Q12 last code", 1)
        Row("PCSDBA.STA_PACKINGS", "PackingCode,Packing,Active", "Q12Y", "Q12 off", 0)
        Row("PCSDBA.STA_PACKINGS", "PackingCode,Packing,Active", "Q12A", "Q12 first code", 1)
        ' Keeps only four-character codes that start with Q12, which leaves out the Q12PK of
        ' another test.
        Dim mine = Function(dsM As DataSet) String.Join(",", Col(dsM, "PackingCode").Where(Function(c) c.StartsWith("Q12") AndAlso c.Length = 4))
        ' The active-only form gives ascending codes, and the extra True reverses them. The
        ' inactive Q12Y appears only in the False form, which is also descending.
        Assert.Equal("Q12A,Q12Z", mine(clsDatasets.GetMasterData(mdl, "PCSDBA.STA_PACKINGS", True)))
        Assert.Equal("Q12Z,Q12A", mine(clsDatasets.GetMasterData(mdl, "PCSDBA.STA_PACKINGS", True, True)))
        Assert.Equal("Q12Z,Q12Y,Q12A", mine(clsDatasets.GetMasterData(mdl, "PCSDBA.STA_PACKINGS", False)))
    End Sub

    <Fact>
    Public Sub StandardComboReadsTheNamedMasterTable()
        Dim intCtry = Country("Q12 Portland", 1)
        ' Three ports are in this country, one of them inactive, and one port has CountryID 0.
        Dim intZeta = Row("PCSDBA.STA_PORTS", "Port,CountryID,Active", "Q12 Zeta Port", intCtry, 1)
        Row("PCSDBA.STA_PORTS", "Port,CountryID,Active", "Q12 Alpha Port", intCtry, 1)
        Row("PCSDBA.STA_PORTS", "Port,CountryID,Active", "Q12 Dead Port", intCtry, 0)
        Row("PCSDBA.STA_PORTS", "Port,CountryID,Active", "Q12 Other Port", 0, 1)

        Dim cbo = Bound(Of ComboBox)()
        ' The placeholder comes first, then the country's active ports by name, and the selected
        ' value is 0.
        clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Port", 2, True, intCtry)
        Assert.Equal({"<Select Port>", "Q12 Alpha Port", "Q12 Zeta Port"}, Texts(cbo))
        Assert.Equal(0, CInt(cbo.SelectedValue))
        ' With inactive rows and the extra arguments, "<All Ports>" follows the placeholder, and
        ' their codes are -1 and -2.
        clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Port", 2, False, intCtry, True, 0, True)
        Assert.Equal({"<Select Port>", "<All Ports>", "Q12 Alpha Port", "Q12 Dead Port", "Q12 Zeta Port"}, Texts(cbo))
        Assert.Equal({-1, -2}, {CInt(CType(cbo.Items(0), DataRowView)("CODE")), CInt(CType(cbo.Items(1), DataRowView)("CODE"))})
        ' One real entry is preselected.
        clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Port", 2, True, intCtry, intIDisLtEq:=intZeta)
        ' Zeta was inserted before Alpha and Dead, so its identity is the smallest of this
        ' country's ports.
        Assert.Equal(intZeta, CInt(cbo.SelectedValue))

        Row("PCSDBA.STA_PAYMENTTERMS", "PaymentTermCode,PaymentTerm,Active", "Q12N", "Q12 net thirty", 1)
        ' Format 3 joins code and name with ": "; format 1 shows the code alone.
        clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Payment Term", 3, True)
        Assert.Contains("Q12N: Q12 net thirty", Texts(cbo))
        clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Payment Term", 1, True)
        Assert.Equal("<Select Payment Term>", Texts(cbo)(0))
        Assert.Contains("Q12N", Texts(cbo))
        ' A format of 4 is expected to throw.
        Assert.ThrowsAny(Of Exception)(Sub() clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Port", 4, True))
    End Sub

    <Fact>
    Public Sub YearAndMonthCombosListContractDatesNewestFirst()
        Contract("Q12-Y1", "NC", #3/5/2091#)
        Contract("Q12-Y2", "NC", #11/20/2092#)
        Contract("Q12-Y3", "NC", #11/2/2092#)
        Dim cbo = Bound(Of ComboBox)()
        clsPopulate.PopulateSTAYearsCombo(mdl, cbo)
        Dim years = Texts(cbo)
        ' Two contracts in 2092 give one year entry. The list runs newest first, and its first
        ' year is selected.
        Assert.Equal({"2092", "2091"}, years.Where(Function(y) y.StartsWith("209")))
        Assert.Equal(years.OrderByDescending(Function(y) y), years)
        Assert.Equal(years(0), CStr(cbo.SelectedValue))
        clsPopulate.PopulateSTAMonthsCombo(mdl, cbo)
        Dim months = Texts(cbo)
        ' Months read "yyyy-MM". Y2 and Y3 both fall in November 2092 and give one entry.
        Assert.Equal({"2092-11", "2091-03"}, months.Where(Function(m) m.StartsWith("209")))
        Assert.Equal(months.OrderByDescending(Function(m) m, StringComparer.Ordinal), months)
    End Sub

    <Fact>
    Public Sub CompanyPickersListOneTypeWithPlaceholders()
        Dim intType = Row("PCSDBA.STA_COMPANYTYPES", "*CompanyTypeID,CompanyType,Active", 812902, "Q12 Grower", 1)
        ' The retired type gets a generated ID and is inactive.
        Row("PCSDBA.STA_COMPANYTYPES", "CompanyType,Active", "Q12 Retired type", 0)
        Country("Q12 Typeland", 1)
        Dim intMango = Company("Q12 Mango", intType)
        Company("Q12 Kiwi", intType, 0)
        ' A company with an empty name: it is kept out of every list and combo below, but it is in
        ' the data table.
        Company("", intType)

        Dim lst = Bound(Of ListBox)()
        ' The active-only list holds Mango alone and selects it; the inactive Kiwi joins when the
        ' flag is False.
        clsPopulate.PopulateSTACompanyList(mdl, lst, intType, True)
        Assert.Equal({"Q12 Mango"}, Texts(lst))
        Assert.Equal(intMango, CInt(lst.SelectedValue))
        clsPopulate.PopulateSTACompanyList(mdl, lst, intType, False)
        Assert.Equal({"Q12 Kiwi", "Q12 Mango"}, Texts(lst))

        Dim cbo = Bound(Of ComboBox)()
        ' The last two arguments name the placeholders; with both present, the first placeholder
        ' stays selected.
        clsPopulate.PopulateSTACompanyCombo(mdl, cbo, intType, False, True, True, "Grower", "Growers")
        Assert.Equal({"<Select Grower>", "<All Growers>", "Q12 Kiwi", "Q12 Mango"}, Texts(cbo))
        Assert.Equal(0, cbo.SelectedIndex)
        ' The default wording "Company" is used, and the single real entry, Mango, is selected
        ' rather than the placeholder.
        clsPopulate.PopulateSTACompanyCombo(mdl, cbo, intType, True, True, False)
        Assert.Equal({"<Select Company>", "Q12 Mango"}, Texts(cbo))
        Assert.Equal(intMango, CInt(cbo.SelectedValue))
        clsPopulate.PopulateSTACompanyCombo(mdl, cbo, intType, False, False, False)
        Assert.Equal({"Q12 Kiwi", "Q12 Mango"}, Texts(cbo))

        Dim dt = clsPopulate.GetSTACompanyDatatable(mdl, intType)
        ' The data table keeps the empty-named company, sorted first, and the inactive Kiwi.
        Assert.Equal({"", "Q12 Kiwi", "Q12 Mango"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))))
        ' A type with no companies gives Nothing.
        Assert.Null(clsPopulate.GetSTACompanyDatatable(mdl, 812998))

        ' True lists active types behind the placeholder; False adds the retired type.
        clsPopulate.PopulateSTACompanyTypeCombo(mdl, cbo, True)
        Assert.Equal("<Select Company Type>", Texts(cbo)(0))
        Assert.Contains("Q12 Grower", Texts(cbo))
        Assert.DoesNotContain("Q12 Retired type", Texts(cbo))
        clsPopulate.PopulateSTACompanyTypeCombo(mdl, cbo, False)
        Assert.Contains("Q12 Retired type", Texts(cbo))
    End Sub

    <Fact>
    Public Sub CountryPickersFollowActiveAndLedgerFlags()
        Country("Q12 Awake Land", 1, "Q12A1")
        Country("Q12 Sleepy Land", 0, "Q12A2")
        ' Awake's account has INPUTALLOWED N and Sleepy's has Y. Q12A3 is a COUNTRY ledger row
        ' with no country, and Q12A4 is in another ledger.
        Row("SQSDBA.M_ACCOUNT_GBP", "LEDGER,ACCOUNT,TITLE,INPUTALLOWED", "COUNTRY", "Q12A1", "Q12 Awake ledger", "N")
        Row("SQSDBA.M_ACCOUNT_GBP", "LEDGER,ACCOUNT,TITLE,INPUTALLOWED", "COUNTRY", "Q12A2", "Q12 Sleepy ledger", "Y")
        Row("SQSDBA.M_ACCOUNT_GBP", "LEDGER,ACCOUNT,TITLE,INPUTALLOWED", "COUNTRY", "Q12A3", "Q12 Ledger only", "Y")
        Row("SQSDBA.M_ACCOUNT_GBP", "LEDGER,ACCOUNT,TITLE,INPUTALLOWED", "BANK", "Q12A4", "Q12 Other ledger", "Y")

        Dim lst = Bound(Of ListBox)()
        ' EndsWith is case-sensitive here, so the "Land" names pass while the "land" countries of
        ' other tests, such as Q12 Listland, are dropped.
        Dim mine = Function(ctl As ListControl) Texts(ctl).Where(Function(t) t.StartsWith("Q12") AndAlso Not t.EndsWith("land")).ToArray()
        clsPopulate.PopulateSTACountryList(mdl, lst, True, False, False)
        Assert.Equal({"Q12 Awake Land"}, mine(lst))
        clsPopulate.PopulateSTACountryList(mdl, lst, False, False, False)
        Assert.Equal({"Q12 Awake Land", "Q12 Sleepy Land"}, mine(lst))
        ' With all three flags, only the COUNTRY-ledger account without a country is listed, and
        ' its value is the account code.
        clsPopulate.PopulateSTACountryList(mdl, lst, True, True, True)
        Assert.Equal({"Q12 Ledger only"}, mine(lst))
        lst.SelectedIndex = Texts(lst).ToList().IndexOf("Q12 Ledger only")
        Assert.Equal("Q12A3", CStr(lst.SelectedValue))
        ' With only the third flag, Sleepy is dropped even though inactive rows are asked for. It
        ' differs from Awake in Active and in its ledger row's INPUTALLOWED.
        clsPopulate.PopulateSTACountryList(mdl, lst, False, False, True)
        Assert.Equal({"Q12 Awake Land"}, mine(lst))

        Dim cbo = Bound(Of ComboBox)()
        ' (True, True) puts "<All Countries>" first and lists only active countries; (False,
        ' False) uses "<Select Country>" and lists both.
        clsPopulate.PopulateSTACountryCombo(mdl, cbo, True, True)
        Assert.Equal("<All Countries>", Texts(cbo)(0))
        Assert.Equal({"Q12 Awake Land"}, mine(cbo))
        clsPopulate.PopulateSTACountryCombo(mdl, cbo, False, False)
        Assert.Equal("<Select Country>", Texts(cbo)(0))
        Assert.Equal({"Q12 Awake Land", "Q12 Sleepy Land"}, mine(cbo))

        Dim dt = clsPopulate.GetSTACountryDatatable(mdl)
        Assert.Equal({"Q12 Awake Land", "Q12 Sleepy Land"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))).Where(Function(t) t.EndsWith(" Land")))
    End Sub

    <Fact>
    Public Sub ProductPickersListCommoditiesAndLayers()
        Row("PCSDBA.STA_PROD_COMMODITY", "Code,Description,Active,ACCOUNT", "Q12FISH", "Q12 Fish", 1, "Q12P1")
        Row("PCSDBA.STA_PROD_COMMODITY", "Code,Description,Active,ACCOUNT", "Q12OLD", "Q12 Old", 0, "Q12P2")
        Row("PCSDBA.STA_PROD_DESCRIPTION_1", "Code,Description,Active", "Q12LG", "Q12 Large", 1)
        ' Q12P1 gives Fish a ledger row, and Q12P9 is a COMMODITY ledger row with no commodity.
        ' Old's Q12P2 has no ledger row.
        Row("SQSDBA.M_ACCOUNT_GBP", "LEDGER,ACCOUNT,TITLE,INPUTALLOWED", "COMMODITY", "Q12P1", "Q12 Fish ledger", "N")
        Row("SQSDBA.M_ACCOUNT_GBP", "LEDGER,ACCOUNT,TITLE,INPUTALLOWED", "COMMODITY", "Q12P9", "Q12 Unlisted", "Y")

        Dim lst = Bound(Of ListBox)()
        Dim mine = Function(ctl As ListControl) Texts(ctl).Where(Function(t) t.StartsWith("Q12")).ToArray()
        clsPopulate.PopulateSTAProductList(mdl, lst, True, False, False)
        Assert.Equal({"Q12 Fish"}, mine(lst))
        clsPopulate.PopulateSTAProductList(mdl, lst, False, False, False)
        Assert.Equal({"Q12 Fish", "Q12 Old"}, mine(lst))
        ' The second flag lists the ledger-only account. The third flag keeps Fish, which has a
        ' ledger row, and drops Old.
        clsPopulate.PopulateSTAProductList(mdl, lst, False, True, False)
        Assert.Equal({"Q12 Unlisted"}, mine(lst))
        clsPopulate.PopulateSTAProductList(mdl, lst, False, False, True)
        Assert.Equal({"Q12 Fish"}, mine(lst))
        lst.SelectedIndex = Texts(lst).ToList().IndexOf("Q12 Fish")
        Assert.Equal("Q12FISH", CStr(lst.SelectedValue))

        Dim cbo = Bound(Of ComboBox)()
        ' Format 1 lists "CODE : Description" behind a "<Select Item>" row whose code is XXX, and
        ' leaves out the inactive Old. Format 3 reads the description-1 table, and format 0
        ' throws.
        clsPopulate.PopulateSTAProductCombo(mdl, cbo, 1)
        Assert.Equal("<Select Item>", Texts(cbo)(0))
        Assert.Equal("XXX", CStr(CType(cbo.Items(0), DataRowView)("CODE")))
        Assert.Contains("Q12FISH : Q12 Fish", Texts(cbo))
        Assert.DoesNotContain("Q12OLD : Q12 Old", Texts(cbo))
        clsPopulate.PopulateSTAProductCombo(mdl, cbo, 3)
        Assert.Contains("Q12LG : Q12 Large", Texts(cbo))
        Assert.ThrowsAny(Of Exception)(Sub() clsPopulate.PopulateSTAProductCombo(mdl, cbo, 0))
    End Sub

    <Fact>
    Public Sub BankPickersShowCurrencyAndName()
        For Each b In {({"USD", "Q12 Yankee Bank", "Y"}), ({"EUR", "Q12 Euro Bank", "N"}), ({"GBP", "Q12 Null Bank", Nothing})}
            ' Three banks for company Q12X, with InputAllowed Y, N and NULL.
            Row("PCSDBA.STA_BANKS", "Company,CurrencyCode,BankName,InputAllowed,Address1,SortCode,AccountName,AccountNo", "Q12X", b(0), b(1), b(2), "1 Quay", "00-00-00", "Q12", "1")
        Next
        Dim lst = Bound(Of ListBox)()
        ' True keeps only the Y bank; False lists all three, ordered by currency.
        clsPopulate.PopulateSTABanksList(mdl, lst, "Q12X", True)
        Assert.Equal({"USD: Q12 Yankee Bank"}, Texts(lst))
        clsPopulate.PopulateSTABanksList(mdl, lst, "Q12X", False)
        Assert.Equal({"EUR: Q12 Euro Bank", "GBP: Q12 Null Bank", "USD: Q12 Yankee Bank"}, Texts(lst))
        ' Passing no company gives an empty list.
        clsPopulate.PopulateSTABanksList(mdl, lst, Nothing, False)
        Assert.Empty(Texts(lst))

        Dim cbo = Bound(Of ComboBox)()
        Dim mine = Function() Texts(cbo).Where(Function(t) t.Contains("Q12")).ToArray()
        ' The combo takes no company, so mine keeps only the Q12 banks. True keeps the Y bank
        ' behind a selected placeholder.
        clsPopulate.PopulateSTABanksCombo(mdl, cbo, True)
        Assert.Equal("<Select Bank>", Texts(cbo)(0))
        Assert.Equal(0, cbo.SelectedIndex)
        Assert.Equal({"USD: Q12 Yankee Bank"}, mine())
        clsPopulate.PopulateSTABanksCombo(mdl, cbo, False)
        Assert.Equal({"EUR: Q12 Euro Bank", "GBP: Q12 Null Bank", "USD: Q12 Yankee Bank"}, mine())
    End Sub

    <Fact>
    Public Sub BrandsGridShowsACompanysBrands()
        Dim intCo = Company("Q12 Branded", Nothing)
        ' Brands with Active 1 and 2. The grid shows 2 as 0, and the active-only combo leaves it
        ' out. The third brand belongs to another company.
        Dim intB1 = Row("PCSDBA.STA_BRANDS", "Brand,CompanyID,Active", "Q12 Sea Star", intCo, 1)
        Dim intB2 = Row("PCSDBA.STA_BRANDS", "Brand,CompanyID,Active", "Q12 Old Star", intCo, 2)
        Row("PCSDBA.STA_BRANDS", "Brand,CompanyID,Active", "Q12 Elsewhere", intCo + 1000, 1)
        Using dgv As New DataGridView
            dgv.BindingContext = New BindingContext
            ' With no new-row line, the grid's rows are only the brands, read from cells 0 to 2.
            dgv.AllowUserToAddRows = False
            dgv.Columns.Add("ID", "ID")
            dgv.Columns.Add("Brand", "Brand")
            dgv.Columns.Add("Active", "Active")
            clsPopulate.PopulateSTABrandsGrid(mdl, dgv, intCo)
            Dim grid = Function() dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells(0).Value, r.Cells(1).Value, r.Cells(2).Value)).ToArray()
            Assert.Equal({intB1 & "|Q12 Sea Star|1", intB2 & "|Q12 Old Star|0"}, grid())
            ' An unknown company clears the rows left by the first call.
            clsPopulate.PopulateSTABrandsGrid(mdl, dgv, 812997)
            Assert.Empty(grid())
        End Using
        Dim cbo = Bound(Of ComboBox)()
        clsPopulate.PopulateSTAStandardCombo(mdl, cbo, "Brand", 2, True, intCo)
        Assert.Equal({"<Select Brand>", "Q12 Sea Star"}, Texts(cbo))
    End Sub

    <Fact>
    Public Sub ContractNumberCombosFilterByStatusInvoicesAndDates()
        Dim intCust = Company("Q12 Combo Customer", Nothing)
        Contract("Q12-N-1", "NC", #8/9/2093#, intCust:=intCust)
        Contract("Q12-N-2", "IE", intCust:=intCust)
        Contract("Q12-N-3", "NU", intCust:=intCust)
        Contract("Q12-N-4", "NC", intCust:=intCust, dtClosed:=#2/1/2030#)
        Doc("SFSO812301", "SO", "Q12-N-1", dtDate:=#7/10/2030#, strRef:="Q12REF-A")
        Doc("SFSO812302", "SO", "Q12-N-1", dtDate:=#6/10/2030#)
        Doc("SFSO812303", "SO", "Q12-N-1", "ZZ")
        Doc("SFSI812304", "SI", "Q12-N-2", strInvStatus:="IV")
        Doc("SFSO812305", "SO", "Q12-N-4", strRef:="Q12REF-D")

        Dim cbo = Bound(Of ComboBox)()
        ' The statuses are SQL literals. The count includes the placeholder, so three contracts
        ' give 4. NU is left out, and the placeholder's value is XXXXX.
        Assert.Equal(4, clsPopulate.PopulateContractNumberCombo(mdl, cbo, "'NC','IE'", False, intCustomer:=intCust))
        Assert.Equal({"<Select>", "Q12-N-1", "Q12-N-2", "Q12-N-4"}, Texts(cbo))
        Assert.Equal("XXXXX", CStr(cbo.SelectedValue))
        ' True leaves out the closed N-4.
        clsPopulate.PopulateContractNumberCombo(mdl, cbo, "", True, intCustomer:=intCust)
        Assert.Equal({"<Select>", "Q12-N-1", "Q12-N-2"}, Texts(cbo))
        ' "'NU'" in the fifth argument leaves out NU. With several entries the combo stays enabled
        ' despite blnLockIfNone.
        clsPopulate.PopulateContractNumberCombo(mdl, cbo, "", False, "'NU'", intCustomer:=intCust, blnLockIfNone:=True)
        Assert.Equal({"<Select>", "Q12-N-1", "Q12-N-2", "Q12-N-4"}, Texts(cbo))
        Assert.True(cbo.Enabled)
        ' A single contract is preselected and the combo stays locked.
        Assert.Equal(2, clsPopulate.PopulateContractNumberCombo(mdl, cbo, "", True, "", True, "'IV'", intCustomer:=intCust, blnLockIfNone:=True))
        ' "'IV'" keeps contracts with an SI document of invoice status IV, here only N-2, so the
        ' count is 2 with the placeholder.
        Assert.Equal("Q12-N-2", CStr(cbo.SelectedValue))
        Assert.False(cbo.Enabled)
        ' The range 1 Jul to 10 Jul includes SFSO812301 on its end date, while SFSO812302 (10 Jun)
        ' and N-4's order (1 Mar) fall outside. The single entry is selected even without the lock
        ' flag.
        Assert.Equal(2, clsPopulate.PopulateContractNumberCombo(mdl, cbo, "'NC'", False, strDocType:="SO", dtStartDate:=#7/1/2030#, dtEndDate:=#7/10/2030#, intCustomer:=intCust))
        Assert.Equal("Q12-N-1", CStr(cbo.SelectedValue))
        ' Supplier 812996 has no contracts, so only the placeholder remains (1) and the lock
        ' disables the combo.
        Assert.Equal(1, clsPopulate.PopulateContractNumberCombo(mdl, cbo, "'NC'", False, intCustomer:=intCust, intSupplier:=812996, blnLockIfNone:=True))
        Assert.False(cbo.Enabled)

        clsPopulate.PopulateContractDateCombo(mdl, cbo)
        Dim dates = Texts(cbo)
        Assert.Equal("<Select Date>", dates(0))
        ' Dates show as dd/MM/yyyy, so #8/9/2093# (9 August) appears as "09/08/2093".
        Assert.Contains("09/08/2093", dates)
        Assert.Equal(dates.Skip(1).OrderByDescending(Function(d) Date.ParseExact(d, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)), dates.Skip(1))

        clsPopulate.PopulateContractCustRefCombo(mdl, cbo, "'NC'", False)
        Assert.Equal("<Select Reference>", Texts(cbo)(0))
        ' The references come from the SO documents of NC contracts: A from N-1 and D from the
        ' closed N-4. Each entry's value is its contract number.
        Assert.Equal({"Q12REF-A", "Q12REF-D"}, Texts(cbo).Where(Function(t) t.StartsWith("Q12")))
        cbo.SelectedIndex = Texts(cbo).ToList().IndexOf("Q12REF-A")
        Assert.Equal("Q12-N-1", CStr(cbo.SelectedValue))
        clsPopulate.PopulateContractCustRefCombo(mdl, cbo, "", True)
        ' True drops the reference of the closed N-4.
        Assert.Equal({"Q12REF-A"}, Texts(cbo).Where(Function(t) t.StartsWith("Q12")))

        Dim dt = clsPopulate.GetContractDocumentsDatatable(mdl, "Q12-N-1", "SO")
        ' The ZZ document 812303 is left out, and a contract with no PO documents gives Nothing.
        Assert.Equal({"SFSO812301", "SFSO812302"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Null(clsPopulate.GetContractDocumentsDatatable(mdl, "Q12-N-1", "PO"))
    End Sub

    <Fact>
    Public Sub InvoiceAndContainerListsOfAContract()
        Contract("Q12-V", "IV")
        Contract("Q12-V-SHUT", "IV", dtClosed:=#2/1/2030#)
        ' C1 and C3 have Special 1 and C2 has 0. Invoice 9 is inserted after invoice 10, so its ID
        ' is higher.
        Dim intC1 = Container("Q12C-V1", "Q12-V", 1)
        Dim intC2 = Container("Q12C-V2", "Q12-V")
        Dim intC3 = Container("Q12C-V3", "Q12-V-SHUT", 1)
        Dim intPay = Payment("Q12-V", "SFSI812410", 300, #5/1/2030#)
        Dim intI10 = Invoice("SFSI812410", "Q12-V", intC1, intPay)
        Dim intI9 = Invoice("SFSI81249", "Q12-V", intC1)
        Dim intI11 = Invoice("SFSI812411", "Q12-V", intC2)
        Dim intI12 = Invoice("SFSI812412", "Q12-V-SHUT", intC3)
        Doc("SFSI812410", "SI", "Q12-V", strInvStatus:="IV", dblNet:=1000, intExt:=intI10)
        Item("SFSI812410", "COD", 1, 0, 4, 400)
        Item("SFSI812410", "HAKE", 1, 0, 6, 600)
        Surcharge("SFSI", 812410, "IVALP", 2.5, Nothing)
        Surcharge("SFSI", 812410, "IVALV", Nothing, 40)
        Doc("SFSI81249", "SI", "Q12-V", strInvStatus:="AV", dblNet:=200, intExt:=intI9, dtDate:=#2/1/2030#)
        Doc("SFSI812411", "SI", "Q12-V", "ZZ", "ZZ", intExt:=intI11)
        Doc("SFSI812412", "SI", "Q12-V-SHUT", strInvStatus:="IV", intExt:=intI12)

        Dim lst = Bound(Of ListBox)()
        clsPopulate.PopulateContractInvoiceList(mdl, lst, "Q12-V")
        ' The cancelled SFSI812411 and the other contract's invoice are not listed. The first
        ' entry's invoice ID is the selected value.
        Assert.Equal({"SFSI81249", "SFSI812410"}, Texts(lst))
        Assert.Equal(intI9, CInt(lst.SelectedValue))
        clsPopulate.PopulateContractContainerList(mdl, lst, "Q12-V")
        ' Only Q12-V's containers are listed; C3 belongs to Q12-V-SHUT.
        Assert.Equal({"Q12C-V1", "Q12C-V2"}, Texts(lst))

        Using lvw As New ListView
            Assert.True(clsPopulate.PopulateContractInvoiceListView(mdl, lvw, "Q12-V"))
            ' For invoice 10, the 10 matches its item quantities 4 + 6, and the value is 1000 +
            ' 2.5 percent (25) + 40 = 1065.00, with 300.00 paid from the linked payment. The
            ' cancelled invoice shows zeros.
            Assert.Equal({intI9 & "|SFSI81249|01/02/2030|Advanced|0|200.00|0.00|Y", intI10 & "|SFSI812410|01/03/2030|Normal|10|1065.00|300.00|Y",
                          intI11 & "|SFSI812411|01/03/2030|Cancelled|0|0.00|0.00|N"}, Rows(lvw))

            Assert.True(clsPopulate.PopulateAllInvoicesListView(mdl, lvw, 1000))
            ' The filter "|Q12-V" also matches Q12-V-SHUT rows. N, C and A follow the statuses IV,
            ' ZZ and AV. Rows run from the latest document date back, and the 1 or 0 before each
            ' container ID matches that container's Special.
            Assert.Equal({intI12 & "|SFSI812412|N|Q12-V-SHUT|01/03/2030|||||1|" & intC3, intI11 & "|SFSI812411|C|Q12-V|01/03/2030|||||0|" & intC2,
                          intI10 & "|SFSI812410|N|Q12-V|01/03/2030|||||1|" & intC1, intI9 & "|SFSI81249|A|Q12-V|01/02/2030|||||1|" & intC1},
                         Rows(lvw).Where(Function(r) r.Contains("|Q12-V")))
            ' The number argument caps the rows, so 1 gives a single item.
            Assert.True(clsPopulate.PopulateAllInvoicesListView(mdl, lvw, 1))
            Assert.Equal(1, lvw.Items.Count)

            clsPopulate.PopulateColdStoreListView(mdl, lvw)
            ' The cold-store view omits the cancelled invoice and the closed contract's invoice,
            ' and "AV" narrows it to the advance.
            Assert.Equal({intI10 & "|" & intC1 & "|Q12-V|Q12C-V1|SFSI812410|Normal", intI9 & "|" & intC1 & "|Q12-V|Q12C-V1|SFSI81249|Advance"},
                         Rows(lvw).Where(Function(r) r.Contains("|Q12-V")))
            clsPopulate.PopulateColdStoreListView(mdl, lvw, "AV")
            Assert.Equal({intI9 & "|" & intC1 & "|Q12-V|Q12C-V1|SFSI81249|Advance"}, Rows(lvw).Where(Function(r) r.Contains("|Q12-V")))
        End Using
    End Sub

    <Fact>
    Public Sub ContactsListShowsACompanysContacts()
        Dim intCo = Company("Q12 Contacted", Nothing)
        Dim intK1 = Row("PCSDBA.STA_CONTACTS", "Salutation,Forename,Surname,Phone,Notes,CompanyID", "Ms", "Ann", "Lee", "0123", "buyer", intCo)
        Dim intK2 = Row("PCSDBA.STA_CONTACTS", "Salutation,Forename,Surname,CompanyID", "Mr", "Bo", "Ray", intCo) ' no phone, no notes
        Row("PCSDBA.STA_CONTACTS", "Salutation,Forename,Surname,Phone,Notes,CompanyID", "Mr", "Cy", "Elsewhere", "0", "", intCo + 1000)
        Using lvw As New ListView
            clsPopulate.PopulateSTAContactsList(mdl, lvw, intCo)
            ' Missing phone and notes show as empty subitems, the other company's contact is left
            ' out, and an unknown company empties the view.
            Assert.Equal({intK1 & "|Ms|Ann|Lee|0123|buyer", intK2 & "|Mr|Bo|Ray||"}, Rows(lvw))
            clsPopulate.PopulateSTAContactsList(mdl, lvw, 812995)
            Assert.Empty(Rows(lvw))
        End Using
    End Sub

    <Fact>
    Public Sub EstimatesListShowsContractsAndTraders()
        Dim intCust = Company("Q12 Est Customer", Nothing)
        Dim intSupp = Company("Q12 Est Supplier", Nothing)
        Contract("Q12-E1", "NC", intDocNo:=812501)
        For Each e In {({"812501", "A", "", "2/1/2030", "Q12TRADER"}), ({"812502", "QS", "QS-1", "2/2/2030", "Q12trader"}),
                       ({"812503", "ZZ", "", "2/3/2030", "Q12TRADER"}), ({"812504", "A", "", "2/4/2030", "Q12DUPER"})}
            ' Each estimate is an SFES sales document and an SFEP purchase document, with the
            ' trader as REFERENCE_1 and the customer or supplier as EXTRECID. 812502's trader is
            ' lower case, and 812503 has status ZZ.
            Doc("SFES" & e(0), "SO", e(4), e(1), dtDate:=CDate(e(3)), intExt:=intCust, strRef:=e(2))
            Doc("SFEP" & e(0), "PO", e(4), e(1), dtDate:=CDate(e(3)), intExt:=intSupp)
        Next
        Doc("SFSO812501", "SO", "Q12-E1")
        Doc("SFSO812514", "SO", "Q12-E4")
        Doc("SFSO812524", "SO", "Q12-E5")
        For Each x In {({"SFES812501", "812501", "SO"}), ({"SFSO812501", "812501", "CT"}),
                       ({"SFES812504", "812504", "SO"}), ({"SFSO812514", "812504", "CT"}), ({"SFSO812524", "812504", "CT"})}
            ' Each xref row shares MATCH_NO with an estimate. This links SFES812501 to Q12-E1, and
            ' SFES812504 to both Q12-E4 and Q12-E5.
            Row("DSDBA.DOCUMENT_XREF", "DOCUMENT_NO,MATCH_NO,DOCUMENT_TYPE", x(0), CInt(x(1)), x(2))
        Next

        Using lvw As New ListView
            Assert.Equal(2, clsPopulate.PopulateEstimatesList(mdl, lvw, False, "", "Q12TRADER", Nothing, intSupp, intCust))
            ' 502 matches despite its lower-case trader and is listed first. The ZZ estimate is
            ' absent. The second column holds the QS reference or else the contract number.
            Assert.Equal({"SFES812502|QS-1|Q12 Est Customer|Q12 Est Supplier|02/02/2030|Q12TRADER|Quick Saved",
                          "SFES812501|Q12-E1|Q12 Est Customer|Q12 Est Supplier|01/02/2030|Q12TRADER|Authorised"}, Rows(lvw))
            Assert.Equal(1, clsPopulate.PopulateEstimatesList(mdl, lvw, True, "Q12TRADER", "", #2/2/2030#, 0, 0))
            ' Passing the customer as the supplier finds nothing, so each ID is matched only on
            ' its own side.
            Assert.Equal(0, clsPopulate.PopulateEstimatesList(mdl, lvw, False, "", "Q12TRADER", Nothing, intCust, 0))

            ' An estimate with no QS reference gets one row per contract.
            Assert.Equal(1, clsPopulate.PopulateEstimatesListWithDupes(mdl, lvw, False, False, "", "Q12DUPER", Nothing, 0, 0))
            ' The return value counts estimates (1), while the view holds a row for each of
            ' 812504's two contracts. The seventh column reads "Saved normally" for status A.
            Assert.Equal({"SFES812504|Q12-E4|Saved normally", "SFES812504|Q12-E5|Saved normally"},
                         Rows(lvw).Select(Function(r) String.Join("|", r.Split("|"c)(0), r.Split("|"c)(1), r.Split("|"c)(6))))
            Assert.Equal(2, clsPopulate.PopulateEstimatesListWithDupes(mdl, lvw, True, False, "", "Q12TRADER", Nothing, 0, 0))
            Assert.Equal({"SFES812502|QS-1|Quick Saved", "SFES812501|Q12-E1|Saved normally"},
                         Rows(lvw).Select(Function(r) String.Join("|", r.Split("|"c)(0), r.Split("|"c)(1), r.Split("|"c)(6))))
            ' The reference QS-1 selects the one quick-saved estimate.
            Assert.Equal(1, clsPopulate.PopulateEstimatesListWithDupes(mdl, lvw, False, False, "", "", Nothing, 0, 0, "QS-1"))
        End Using
        Assert.Equal({"Q12-E4", "Q12-E5"}, clsPopulate.GetContractNumbersForEstimate(mdl, "SFES812504").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).OrderBy(Function(c) c))
        Assert.Equal({"Q12-E1"}, clsPopulate.GetContractNumbersForEstimate(mdl, "SFES812501").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        ' An estimate with no xref rows gives Nothing.
        Assert.Null(clsPopulate.GetContractNumbersForEstimate(mdl, "SFES812502"))

        Dim cbo = Bound(Of ComboBox)()
        clsPopulate.PopulateTraderCombo(mdl, cbo)
        Assert.Equal("<All Traders>", cbo.Text)
        ' Q12TRADER and Q12trader yield one entry after upper-casing, so each trader is listed
        ' only once regardless of case.
        Assert.Equal({"Q12DUPER", "Q12TRADER"}, Texts(cbo).Where(Function(t) t.ToUpper.StartsWith("Q12")).Select(Function(t) t.ToUpper))
    End Sub

End Class
