''' <summary>
''' Containers, invoices, payments, stock and audit through the library's
''' record classes and helpers against the SQL Server stand-in.
''' </summary>
<Collection("Database")>
Public Class InvoiceStockTests

    ''' <summary>
    ''' Logon whose ConnectString every record object gets, and which the static helpers take
    ''' directly.
    ''' </summary>
    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon

    Public Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    ''' <summary>A key of this file's own: "I10" and 8 hex digits.</summary>
    Private Shared Function Uniq() As String
        ' Eight random hex digits from a new GUID, so counts filtered by one of these keys see
        ' only rows made by the current test.
        Return "I10" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>Runs SQL with @p0, @p1 ... bound to the values; returns the first column of the first row.</summary>
    Private Function Sql(ByVal strSQL As String, ParamArray values() As Object) As Object
        Return TestSetup.Scalar(mdl, strSQL, values)
    End Function

    Private Function NewContainer(ByVal strContainer As String, ByVal strContract As String) As clsSTAContainer
        ' Only the connection and the two numbers are set; every other field keeps its default.
        Dim c As New clsSTAContainer
        c.ConnectString = mdl.ConnectString
        c.ContainerNumber = strContainer
        c.ContractNumber = strContract
        Return c
    End Function

    Private Function NewInvoice(ByVal strInvoice As String, ByVal strContract As String) As clsSTAInvoice
        Dim inv As New clsSTAInvoice
        inv.ConnectString = mdl.ConnectString
        inv.InvoiceNumber = strInvoice
        inv.ContractNumber = strContract
        ' The container number comes from the invoice number because Save refuses a blank one, as
        ' the last step of the invoice test shows.
        inv.ContainerNumber = "CONT-" & strInvoice
        Return inv
    End Function

    ' ---- G1 ----

    <Fact>
    Public Sub ContainerSaveRetrieveByNumbersOrIDAndDelete()
        Dim strContract As String = Uniq()
        Dim c As clsSTAContainer = NewContainer("MSKU1234567", strContract)
        c.Bol = "BOL-1"
        ' The time of day is set so the round trip can show that Etd keeps it.
        c.Etd = #3/4/2026 10:30:00 AM#
        c.ColdStore = 3
        c.Special = 1
        c.InsValue = 1234.5
        c.InsCertDate = #5/6/2026#
        ' Save returns the row's ContainerID on success and 0 on failure, with the reason in
        ' ErrorMessage.
        Dim intID As Integer = c.Save()
        Assert.True(intID > 0, c.ErrorMessage)

        Dim c2 As clsSTAContainer = NewContainer("MSKU1234567", strContract)
        ' With False the lookup goes by container and contract number; c3 below sets only the ID
        ' and passes True.
        Assert.True(c2.RetrieveFromNumbersOrID(False), c2.ErrorMessage)
        Assert.Equal(intID, c2.ContainerID)
        Assert.Equal("BOL-1", c2.Bol)
        Assert.Equal(#3/4/2026 10:30:00 AM#, c2.Etd)
        Assert.Equal(3, c2.ColdStore)
        ' Special reads back as a Byte, so the expected value is cast to match.
        Assert.Equal(CByte(1), c2.Special)
        Assert.Equal(1234.5, c2.InsValue)
        Assert.Equal(#5/6/2026#, c2.InsCertDate)

        c2.Notes = "Late"
        c2.ColdStore = 0
        ' An object that already has an ID is updated in place and returns the same ID; the count
        ' by contract below confirms that no second row appeared.
        Assert.Equal(intID, c2.Save())
        Dim c3 As New clsSTAContainer
        c3.ConnectString = mdl.ConnectString
        c3.ContainerID = intID
        Assert.True(c3.RetrieveFromNumbersOrID(True))
        Assert.Equal("Late", c3.Notes)
        Assert.Equal(0, c3.ColdStore)
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM PCSDBA.STA_CONTAINERS WHERE ContractNumber = @p0", strContract)))

        ' the object reused for a container without those details keeps none of the first one's
        c2.ContainerID = NewContainer("MSKU7654321", strContract).Save()
        Assert.True(c2.RetrieveFromNumbersOrID(True))
        ' Converted to strings so one array can hold all three; the retrieve must reset Bol to
        ' Nothing and InsValue and Etd to zero instead of keeping c2's earlier values.
        Assert.Equal({Nothing, "0", "0"}, {c2.Bol, CStr(c2.InsValue), CStr(c2.Etd.Ticks)})

        ' Delete returns the number of rows removed, and a retrieve by the same ID then fails.
        Assert.Equal(1, c3.Delete())
        Dim c4 As New clsSTAContainer
        c4.ConnectString = mdl.ConnectString
        c4.ContainerID = intID
        Assert.False(c4.Retrieve())
    End Sub

    <Fact>
    Public Sub ContainerNeedsBothNumbersAndOneMatchingRow()
        Dim strContract As String = Uniq()
        Dim cNoNumber As clsSTAContainer = NewContainer("", strContract)
        ' A blank container number or a Nothing contract number makes Save return 0 and name the
        ' missing property.
        Assert.Equal(0, cNoNumber.Save())
        Assert.Contains("ContainerNumber", cNoNumber.ErrorMessage)
        Dim cNoContract As clsSTAContainer = NewContainer("TCKU1", Nothing)
        Assert.Equal(0, cNoContract.Save())
        Assert.Contains("ContractNumber", cNoContract.ErrorMessage)

        ' the same container on the other contract is not found; two rows for the pair find nothing
        Assert.True(NewContainer("TCKU1", strContract).Save() > 0)
        Assert.False(NewContainer("TCKU1", Uniq()).RetrieveFromNumbersOrID(False))
        Assert.True(NewContainer("TCKU1", strContract).RetrieveFromNumbersOrID(False))
        Assert.True(NewContainer("TCKU1", strContract).Save() > 0)
        Assert.False(NewContainer("TCKU1", strContract).RetrieveFromNumbersOrID(False))
    End Sub

    ' ---- G2 ----

    <Fact>
    Public Sub InvoiceSaveRetrieveByNumberOrIDAndDelete()
        Dim strContract As String = Uniq()
        Dim strInvoice As String = Uniq()
        Dim inv As clsSTAInvoice = NewInvoice(strInvoice, strContract)
        ' ContainerID is not checked against any container; 77 just round-trips.
        inv.ContainerID = 77
        inv.Destination = "Grimsby"
        inv.DatePaid = #7/8/2026#
        inv.AmountSupplierPaid = 950.25
        inv.ManuallyRaised = 1
        inv.AllocationNo = 12
        inv.AllocationDate = #7/9/2026#
        Dim intID As Integer = inv.Save()
        Assert.True(intID > 0, inv.ErrorMessage)
        Assert.Equal(intID, inv.InvoiceID)

        Dim inv2 As New clsSTAInvoice
        inv2.ConnectString = mdl.ConnectString
        inv2.InvoiceNumber = strInvoice
        ' Only the invoice number is set; the contract number is loaded from the row.
        Assert.True(inv2.RetrieveByInvoiceNoOrID(False), inv2.ErrorMessage)
        Assert.Equal(intID, inv2.InvoiceID)
        Assert.Equal(strContract, inv2.ContractNumber)
        Assert.Equal(77, inv2.ContainerID)
        Assert.Equal(#7/8/2026#, inv2.DatePaid)
        ' RetrieveByInvoiceNoOrID reads AllocationNo as 0 while Retrieve below reads 12, so the
        ' two retrieves do not load the same columns.
        Assert.Equal(0, inv2.AllocationNo)

        Dim inv3 As New clsSTAInvoice
        inv3.ConnectString = mdl.ConnectString
        inv3.InvoiceID = intID
        Assert.True(inv3.Retrieve(), inv3.ErrorMessage)
        Assert.Equal(strInvoice, inv3.InvoiceNumber)
        Assert.Equal(950.25, inv3.AmountSupplierPaid)
        Assert.Equal(CByte(1), inv3.ManuallyRaised)
        Assert.Equal(12, inv3.AllocationNo)
        Assert.Equal(#7/9/2026#, inv3.AllocationDate)
        inv3.Destination = "Hull"
        ' Saving with an ID updates the row and keeps the ID.
        Assert.Equal(intID, inv3.Save())
        Dim inv4 As New clsSTAInvoice
        inv4.ConnectString = mdl.ConnectString
        inv4.InvoiceID = intID
        Assert.True(inv4.RetrieveByInvoiceNoOrID(True))
        Assert.Equal("Hull", inv4.Destination)

        Assert.Equal(1, inv4.Delete())
        Assert.False(inv4.Retrieve())

        ' NewInvoice filled the container number, so it is blanked here to make Save fail.
        Dim invBad As clsSTAInvoice = NewInvoice(Uniq(), strContract)
        invBad.ContainerNumber = ""
        Assert.Equal(0, invBad.Save())
        Assert.Contains("ContainerNumber", invBad.ErrorMessage)
    End Sub

    <Fact>
    Public Sub OrphanInvoiceIsSpuriousOnlyWithoutDocumentAndOriginAndIsDeleted()
        Dim strContract As String = Uniq()
        Dim invOrphan As clsSTAInvoice = NewInvoice(Uniq(), strContract)
        Dim intOrphan As Integer = invOrphan.Save()
        Dim invOrigin As clsSTAInvoice = NewInvoice(Uniq(), strContract)
        invOrigin.Origin = "Chile"
        Dim intOrigin As Integer = invOrigin.Save()
        Dim invDespatch As clsSTAInvoice = NewInvoice(Uniq(), strContract)
        Dim intDespatch As Integer = invDespatch.Save()
        Dim invNumbered As clsSTAInvoice = NewInvoice(Uniq(), strContract)
        Dim intNumbered As Integer = invNumbered.Save()
        ' A DS document numbered SFDS plus the invoice's ID, and an SI document with the invoice's
        ' number; either one, like an Origin, stops the invoice looking spurious.
        Sql("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE) VALUES ('SEA', @p0, 'DS')", "SFDS" & intDespatch)
        Sql("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE) VALUES ('SEA', @p0, 'SI')", invNumbered.InvoiceNumber)

        Assert.True(clsSTAInvoice.InvoiceAppearsSpurious(mdl, intOrphan))
        Assert.False(clsSTAInvoice.InvoiceAppearsSpurious(mdl, intOrigin))
        Assert.False(clsSTAInvoice.InvoiceAppearsSpurious(mdl, intDespatch))
        Assert.False(clsSTAInvoice.InvoiceAppearsSpurious(mdl, intNumbered))

        ' Once the row is gone, the spurious check returns False because there is no invoice left
        ' to judge.
        Assert.True(clsSTAInvoice.DeleteInvoiceRecord(mdl, intOrphan))
        Assert.False(clsSTAInvoice.InvoiceAppearsSpurious(mdl, intOrphan))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM PCSDBA.STA_INVOICES WHERE InvoiceID = @p0", intOrphan)))
    End Sub

    ' ---- G3 ----

    <Fact>
    Public Sub NewInvoiceForAContainerTakesTheNextSFSINumber()
        Dim strContract As String = Uniq()
        Dim intContainer As Integer = NewContainer("CAIU7654321", strContract).Save()
        Assert.True(intContainer > 0)

        ' The SFSI counter before the call; CreateNewInvoice is expected to add one, store it, and
        ' build the invoice number as SFSI plus the new value.
        Dim intSeq As Integer = CInt(Sql("SELECT DOCUMENT_NO_SEQ FROM DSDBA.DOCUMENT_RANGES WHERE DOCUMENT_LABEL = 'SFSI'"))
        Dim strInvoice As String = ""
        Dim intID As Integer = clsSTAInvoice.CreateNewInvoice(mdl, intContainer, strContract, strInvoice)
        Assert.True(intID > 0)
        Assert.Equal("SFSI" & (intSeq + 1), strInvoice)
        Assert.Equal(intSeq + 1, CInt(Sql("SELECT DOCUMENT_NO_SEQ FROM DSDBA.DOCUMENT_RANGES WHERE DOCUMENT_LABEL = 'SFSI'")))
        Dim inv As New clsSTAInvoice
        inv.ConnectString = mdl.ConnectString
        inv.InvoiceID = intID
        Assert.True(inv.Retrieve())
        Assert.Equal(strInvoice, inv.InvoiceNumber)
        ' The container and contract numbers are copied from the container row that the ID points
        ' to.
        Assert.Equal("CAIU7654321", inv.ContainerNumber)
        Assert.Equal(intContainer, inv.ContainerID)
        Assert.Equal(strContract, inv.ContractNumber)

        ' an unknown container gives 0 and leaves the number alone
        Dim strNone As String = "unchanged"
        ' No container has this ID, so the result is 0 and the ByRef number keeps its value.
        Assert.Equal(0, clsSTAInvoice.CreateNewInvoice(mdl, Integer.MaxValue, strContract, strNone))
        Assert.Equal("unchanged", strNone)
    End Sub

    ' ---- G4 ----

    <Fact>
    Public Sub InvoiceProfitDataSaveRetrieveAndDelete()
        Dim strContract As String = Uniq()
        Dim strInvoice As String = Uniq()
        Dim pd As New clsSTAInvoiceProfitData
        pd.ConnectString = mdl.ConnectString
        pd.ContractNumber = strContract
        pd.InvoiceNumber = strInvoice
        pd.InvoiceValueGoods = 1000
        pd.InvoiceValueTotal = 1100
        pd.ExchangeRate = 1.25
        pd.PaymentDue = #9/30/2026#
        pd.ProfitCurrency = "USD"
        ' Save returns rows affected, 1 each time; the second call updates the same contract and
        ' invoice pair, since only one row exists afterwards.
        Assert.Equal(1, pd.Save())
        pd.InvoiceValueTotal = 1150
        Assert.Equal(1, pd.Save())

        Dim pd2 As New clsSTAInvoiceProfitData
        pd2.ConnectString = mdl.ConnectString
        pd2.ContractNumber = strContract
        ' The test expects the lower-cased invoice number to find the row saved in upper case.
        pd2.InvoiceNumber = strInvoice.ToLower()
        Assert.True(pd2.Retrieve(), pd2.ErrorMessage)
        Assert.Equal(1150, pd2.InvoiceValueTotal)
        Assert.Equal(1.25, pd2.ExchangeRate)
        Assert.Equal(#9/30/2026#, pd2.PaymentDue)
        Assert.Equal("USD", pd2.ProfitCurrency)
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM PCSDBA.STA_INVOICE_PROFIT_DATA WHERE ContractNumber = @p0", strContract)))

        Assert.Equal(1, pd2.Delete())
        Assert.False(pd2.Retrieve())

        Dim pdBad As New clsSTAInvoiceProfitData
        pdBad.ConnectString = mdl.ConnectString
        pdBad.ContractNumber = strContract
        ' Without an invoice number, Save returns 0 and names the missing property.
        Assert.Equal(0, pdBad.Save())
        Assert.Contains("InvoiceNumber", pdBad.ErrorMessage)
    End Sub

    ' ---- G5 ----

    Private Function NewPayment(ByVal strContract As String, ByVal strInvoice As String, ByVal strType As String,
                                ByVal dtPaid As Date, ByVal dblValue As Double) As clsZENTEZOPayment
        ' Every field that Save checks is filled; the entry date is today.
        Dim p As New clsZENTEZOPayment
        p.ConnectString = mdl.ConnectString
        p.ContractNumber = strContract
        p.InvoiceNumber = strInvoice
        p.Currency = "USD"
        p.PaymentType = strType
        p.PaymentDate = dtPaid
        p.EntryDate = Today
        p.PaymentValue = dblValue
        Return p
    End Function

    <Fact>
    Public Sub PaymentSaveRetrieveDeleteAndFirstPaymentDate()
        Dim strContract As String = Uniq()
        Dim strInvoice As String = Uniq()
        Dim p As clsZENTEZOPayment = NewPayment(strContract, strInvoice, "Payment", #10/20/2026#, 500)
        p.CompanyID = 4
        p.AllocationNo = 9
        Dim intID As Integer = p.Save()
        Assert.True(intID > 0, p.ErrorMessage)
        Assert.True(NewPayment(strContract, strInvoice, "Payment", #10/5/2026#, 200).Save() > 0)
        Assert.True(NewPayment(strContract, strInvoice, "Refund", #10/1/2026#, 50).Save() > 0)

        ' Of the two Payment rows, the earlier date is expected; the Refund row, dated earlier
        ' still, is not counted. An unknown invoice gives Nothing.
        Assert.Equal(#10/5/2026#, clsLookups.GetPaymentDate(mdl, strInvoice))
        Assert.Equal(Nothing, clsLookups.GetPaymentDate(mdl, Uniq()))

        Dim p2 As New clsZENTEZOPayment
        p2.ConnectString = mdl.ConnectString
        p2.PaymentID = intID
        Assert.True(p2.Retrieve(), p2.ErrorMessage)
        Assert.Equal(strInvoice, p2.InvoiceNumber)
        Assert.Equal(4, p2.CompanyID)
        Assert.Equal(500, p2.PaymentValue)
        Assert.Equal(#10/20/2026#, p2.PaymentDate)
        Assert.Equal(9, p2.AllocationNo)
        p2.PaymentValue = 450
        Assert.Equal(intID, p2.Save())
        ' The update is checked directly in STA_PAYMENTS.
        Assert.Equal(450.0, CDbl(Sql("SELECT PaymentValue FROM PCSDBA.STA_PAYMENTS WHERE PaymentID = @p0", intID)))

        ' Payment Delete returns a Boolean, where most other record classes here return a row
        ' count.
        Assert.True(p2.Delete())
        Assert.False(p2.Retrieve())

        ' Nothing as a Date is its default value; Save refuses it and names PaymentDate.
        Dim pBad As clsZENTEZOPayment = NewPayment(strContract, strInvoice, "Payment", Nothing, 1)
        Assert.Equal(0, pBad.Save())
        Assert.Contains("PaymentDate", pBad.ErrorMessage)
    End Sub

    <Fact>
    Public Sub PaymentAdjustmentSaveRetrieveAndDelete()
        Dim strContract As String = Uniq()
        Dim a As New clsSTAPaymentAdjustment
        a.ConnectString = mdl.ConnectString
        a.ContractNumber = strContract
        a.Currency = "GBP"
        a.AdjustmentType = "CN"
        a.AdjustmentNo = "CN-1"
        ' Negative adjustment values are stored and read back as they are.
        a.AdjustmentValue = -25.5
        a.AdjustmentDate = #11/2/2026#
        a.EntryDate = #11/3/2026#
        a.AdjustmentNotes = "Short weight"
        Dim intID As Integer = a.Save()
        Assert.True(intID > 0, a.ErrorMessage)

        Dim a2 As New clsSTAPaymentAdjustment
        a2.ConnectString = mdl.ConnectString
        a2.AdjustmentID = intID
        Assert.True(a2.Retrieve(), a2.ErrorMessage)
        Assert.Equal(strContract, a2.ContractNumber)
        Assert.Equal(-25.5, a2.AdjustmentValue)
        Assert.Equal(#11/2/2026#, a2.AdjustmentDate)
        Assert.Equal("Short weight", a2.AdjustmentNotes)
        a2.AllocationNo = 3
        Assert.Equal(intID, a2.Save())

        ' The test expects -1 from Delete here, not a row count, yet the row is gone afterwards.
        Assert.Equal(-1, a2.Delete())
        Assert.False(a2.Retrieve())

        ' Resetting the ID to 0 makes Save insert, so the blank-notes check on insert is what
        ' fails.
        a.AdjustmentID = 0
        a.AdjustmentNotes = ""
        Assert.Equal(0, a.Save())
        Assert.Contains("AdjustmentNotes", a.ErrorMessage)
    End Sub

    ' ---- G6 ----

    <Fact>
    Public Sub ColdStoreChargeSaveAndRetrieve()
        Dim strContract As String = Uniq()
        Dim csc As New clsSTAColdStoreCharge
        csc.ConnectString = mdl.ConnectString
        csc.ContractNumber = strContract
        csc.InvoiceNumber = "SFSI1"
        csc.ChargeDate = #12/1/2026#
        csc.ChargeValue = 87.5
        ' The first Save inserts and returns the new ID; the second updates the same row.
        Dim intID As Integer = csc.Save()
        Assert.True(intID > 0, csc.ErrorMessage)
        csc.ChargeValue = 90
        Assert.Equal(intID, csc.Save())

        Dim csc2 As New clsSTAColdStoreCharge
        csc2.ConnectString = mdl.ConnectString
        csc2.ColdStoreChargeID = intID
        Assert.True(csc2.Retrieve(), csc2.ErrorMessage)
        Assert.Equal(strContract, csc2.ContractNumber)
        Assert.Equal(#12/1/2026#, csc2.ChargeDate)
        Assert.Equal(90, csc2.ChargeValue)

        Dim cscBad As New clsSTAColdStoreCharge
        cscBad.ConnectString = mdl.ConnectString
        cscBad.ContractNumber = strContract
        ' No invoice number makes Save return 0 and name the property.
        Assert.Equal(0, cscBad.Save())
        Assert.Contains("InvoiceNumber", cscBad.ErrorMessage)
    End Sub

    ' ---- J1-J3 ----

    ''' <summary>
    ''' A shipment document of the contract: item COD (cartons of 2 x 10 kg, priced per kg) with sub-items
    ''' 1 "A|Large", 10 "A|Medium" and 2 "B|Small", and item HAKE (cases of 5 lb, priced per lb) with
    ''' sub-item 1 "|Mixed"; dblDelivered scales the delivered quantities 10, 6, 4 and 2.
    ''' </summary>
    Private Sub MakeShipment(ByVal strDoc As String, ByVal strContract As String, ByVal strType As String, ByVal dblDelivered As Double)
        ' The contract goes into REFERENCE_1 and the status starts at UA; a successful
        ' authorisation is expected to change it to A.
        Sql("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE, REFERENCE_1, STATUS) VALUES ('SEA', @p0, @p1, @p2, 'UA')",
            strDoc, strType, strContract)
        ' @p4 fills both UOM_CODE and PRICE_PER_UOM_CODE, so each item is priced in the unit it is
        ' counted in.
        Const strItem As String = "INSERT INTO DSDBA.DOCUMENT_ITEMS (COMPANY, DOCUMENT_NO, ITEM_ID, REPLICA_ITEM_SEQ, OUTER_UOM, UOM_CODE," &
            " PRICE_PER_UOM_CODE, INNER_QTY, INNER_CONV_FACTOR) VALUES ('SEA', @p0, @p1, @p2, @p3, @p4, @p4, @p5, @p6)"
        ' COD has an inner quantity of 2 and a factor of 10, so one delivered outer unit posts 20.
        Sql(strItem, strDoc, "COD", 1, "0005", "0003", 2, 10)
        ' HAKE has no conversion factor; its quantity comes from the inner quantity of 5 and is
        ' then divided by 2.20462, as the transaction test expects.
        Sql(strItem, strDoc, "HAKE", 2, "0009", "0004", 5, Nothing)
        Const strSub As String = "INSERT INTO PCSDBA.D_DOCUMENT_SUBITEMS (COMPANY, DOCUMENT_NO, ITEM_ID, REPLICA_ITEM_SEQ, SUBITEM_SEQ," &
            " QUALIFIER, DESCRIPTION, QUANTITY, DELIVERED_QUANTITY, DOCUMENT_NET_PRICE) VALUES ('SEA', @p0, @p1, @p2, @p3, @p4, @p5, 0, @p6, @p7)"
        ' QUANTITY is 0 on every sub-item, so only DELIVERED_QUANTITY feeds the postings.
        ' Sequences 1, 10 and 2 are inserted out of order to show that posting sorts them as
        ' numbers.
        Sql(strSub, strDoc, "COD", 1, 1, "A", "Large", 10 * dblDelivered, 5)
        Sql(strSub, strDoc, "COD", 1, 10, "A", "Medium", 6 * dblDelivered, 4.5)
        Sql(strSub, strDoc, "COD", 1, 2, "B", "Small", 4 * dblDelivered, 4)
        ' A Nothing qualifier gives the item count "|Mixed", with nothing before the bar.
        Sql(strSub, strDoc, "HAKE", 2, 1, Nothing, "Mixed", 2 * dblDelivered, 3)
    End Sub

    Private Function StockRows(ByVal strDoc As String) As DataTable
        ' Reads all stock rows of the document in SEQUENCE_NO order, with every column, for
        ' row-by-row checks.
        Using da As New SqlDataAdapter("SELECT * FROM PCSDBA.STA_STOCK_TRANSACTIONS WHERE DOCUMENT_NO = @p0 ORDER BY SEQUENCE_NO", mdl.ConnectString)
            da.SelectCommand.Parameters.AddWithValue("@p0", strDoc)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' The balance row must exist; a missing row fails the test with the item named instead of
    ''' reading as 0.
    ''' </summary>
    Private Function Balance(ByVal strContract As String, ByVal strItem As String, ByVal strCount As String, ByVal strLocation As String) As Double
        Dim sb As New clsSTAStockBalance
        sb.ConnectString = mdl.ConnectString
        sb.Company = TestSetup.Company
        sb.ContractNo = strContract
        sb.ItemId = strItem
        sb.ItemCount = strCount
        sb.StockLocation = strLocation
        Assert.True(sb.Retrieve(), "no balance for " & strItem & " " & strCount)
        Return sb.Quantity
    End Function

    <Fact>
    Public Sub AuthoriseInboundShipmentPostsItsStock()
        Dim strContract As String = Uniq()
        Dim strDoc As String = "SFGR" & strContract
        MakeShipment(strDoc, strContract, "GR", 1)
        ' A period covering the authorisation date; the posted rows are expected to take their
        ' year code and period from it.
        Sql("INSERT INTO DSDBA.ACCOUNTING_PERIODS (COMPANY, YEARCODE, PERIOD, START_DATE, END_DATE) VALUES ('SEA', 'I10Y', '3', @p0, @p1)",
            #3/1/2091#, #3/31/2091#)

        Using da As New DialogAnswerer()
            ' An empty Seen after the call shows that a successful authorisation shows no message.
            Assert.True(clsStock.AuthoriseShipmentDetails(mdl, "RE", strDoc, "COLD1", #3/15/2091#))
            Assert.Empty(da.Seen)
        End Using
        Assert.Equal("A", CStr(Sql("SELECT STATUS FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = @p0", strDoc)))
        Dim dt As DataTable = StockRows(strDoc)
        Assert.Equal(4, dt.Rows.Count)
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r)
                                                   Assert.Equal("I10Y", CStr(r("YEARCODE")))
                                                   Assert.Equal("3", CStr(r("PERIOD")))
                                                   Assert.Equal("COLD1", CStr(r("STOCK_LOCATION")))
                                                   Assert.Equal("N", CStr(r("REVERSE_TRANSACTION")))
                                               End Sub)
        ' Large: 10 delivered cartons x 2 x 10 = 200.
        Assert.Equal(200, Balance(strContract, "COD", "A|Large", "COLD1"))
        Assert.True(clsLookups.DocumentHasStockTransactions(mdl, "SFGR", strContract))
    End Sub

    <Fact>
    Public Sub AuthoriseShipmentFailuresWarnAndLeaveTheDocumentUnauthorised()
        Dim strContract As String = Uniq()
        Dim strDoc As String = "SFDS" & strContract
        MakeShipment(strDoc, strContract, "DS", 1)
        Sql("INSERT INTO DSDBA.ACCOUNTING_PERIODS (COMPANY, YEARCODE, PERIOD, START_DATE, END_DATE) VALUES ('SEA', 'I10Z', '4', @p0, @p1)",
            #4/1/2092#, #4/30/2092#)

        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"))
            ' An unknown document gives the cannot-be-found warning; a date that no period covers
            ' gives the accounting-period warning; the document stays UA either way.
            Assert.False(clsStock.AuthoriseShipmentDetails(mdl, "RE", Uniq(), "COLD1", #4/2/2092#))
            Assert.False(clsStock.AuthoriseShipmentDetails(mdl, "DE", strDoc, "COLD1", #4/2/1950#))
            Assert.Equal("UA", CStr(Sql("SELECT STATUS FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = @p0", strDoc)))
            ' no stock location: the first transaction fails and the authorisation is undone
            Assert.False(clsStock.AuthoriseShipmentDetails(mdl, "DE", strDoc, "", #4/2/2092#))
            Assert.Equal("UA", CStr(Sql("SELECT STATUS FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = @p0", strDoc)))
            Assert.Equal(0, StockRows(strDoc).Rows.Count)
            ' The document is marked authorised by hand, so this call fails with the
            ' could-not-authorise warning.
            Sql("UPDATE DSDBA.DOCUMENTS SET STATUS = 'A' WHERE DOCUMENT_NO = @p0", strDoc)
            Assert.False(clsStock.AuthoriseShipmentDetails(mdl, "DE", strDoc, "COLD1", #4/2/2092#))
            Assert.Equal(4, da.Seen.Count)
            Assert.Contains("inbound shipment details cannot be found", da.Seen(0))
            Assert.Contains("accounting period for the outbound", da.Seen(1))
            Assert.Contains("Could not create transactions for the outbound shipment:", da.Seen(2))
            Assert.Contains("StockLocation", da.Seen(2))
            Assert.Contains("Could not authorise the outbound shipment", da.Seen(3))
        End Using

        ' the last sub-item cannot be posted: the three posted before it are removed again
        Sql("UPDATE DSDBA.DOCUMENTS SET STATUS = 'UA' WHERE DOCUMENT_NO = @p0", strDoc)
        ' With HAKE's delivered quantity null, its sub-item (the last to post) fails after the
        ' three COD rows.
        Sql("UPDATE PCSDBA.D_DOCUMENT_SUBITEMS SET DELIVERED_QUANTITY = NULL WHERE DOCUMENT_NO = @p0 AND ITEM_ID = 'HAKE'", strDoc)
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.False(clsStock.AuthoriseShipmentDetails(mdl, "DE", strDoc, "COLD1", #4/2/2092#))
            Assert.Contains("Could not create transactions for the outbound shipment:", da.Seen.Single())
        End Using
        Assert.Equal("UA", CStr(Sql("SELECT STATUS FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = @p0", strDoc)))
        ' No balance rows remain for the contract, so the balance changes from the three posted
        ' rows are undone as well.
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM PCSDBA.STA_STOCK_BALANCE WHERE CONTRACT_NO = @p0", strContract)))
        Assert.Equal(0, StockRows(strDoc).Rows.Count)
        Assert.False(clsLookups.DocumentHasStockTransactions(mdl, "SFDS", strContract))
    End Sub

    <Fact>
    Public Sub StockTransactionsInAndOutGiveTheBalance()
        Dim strContract As String = Uniq()
        Dim strIn As String = "SFGR" & strContract
        Dim strOut As String = "SFDS" & strContract
        MakeShipment(strIn, strContract, "GR", 1)
        ' The outbound document carries half the delivered quantities: 5, 3, 2 and 1.
        MakeShipment(strOut, strContract, "DS", 0.5)
        Dim strError As String = ""
        ' After the date come year code, period, transaction type, two flags, then the optional
        ' batch and warehouse reference; strError holds the reason on failure.
        Assert.True(clsStock.CreateStockTransactions(mdl, strError, strIn, "COLD1", #6/1/2026#, "2026", "6", "RE", "N", "N", "B-77", "WR-9"), strError)

        Dim dt As DataTable = StockRows(strIn)
        Assert.Equal(4, dt.Rows.Count)
        ' ordered by item sequence, then by sub-item sequence as numbers: 1-1, 1-2, 1-10, 2-1
        Assert.Equal(New String() {"A|Large", "B|Small", "A|Medium", "|Mixed"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITEM_COUNT"))).ToArray())
        ' 10 x 2 x 10 = 200 for Large, 4 x 20 = 80 for Small, 6 x 20 = 120 for Medium.
        Assert.Equal(New Double() {200, 80, 120}, dt.Rows.Cast(Of DataRow).Take(3).Select(Function(r) CDbl(r("QUANTITY"))).ToArray())
        ' HAKE: 2 cases x 5 = 10, divided by 2.20462, is about 4.536, checked to three places.
        Assert.Equal(2 * 5 / 2.20462, CDbl(dt.Rows(3)("QUANTITY")), 3)
        Assert.Equal(5.0, CDbl(dt.Rows(0)("PRICE")))
        ' The price moves the other way: 3 x 2.20462 is about 6.614.
        Assert.Equal(3 * 2.20462, CDbl(dt.Rows(3)("PRICE")), 3)
        Assert.Equal(#6/1/2026#, CDate(dt.Rows(0)("TRANSACTION_DATE")))
        ' Each row's time is the given date plus its position in seconds, so the fourth row is
        ' three seconds later than the first.
        Assert.Equal(#6/1/2026 12:00:03 AM#, CDate(dt.Rows(3)("TRANSACTION_DATE")))
        Assert.Equal("B-77", CStr(dt.Rows(0)("BATCH_NO")))
        Assert.Equal("WR-9", CStr(dt.Rows(0)("WAREHOUSE_REFERENCE")))
        Assert.Equal("GR", CStr(dt.Rows(0)("DOCUMENT_TYPE")))
        Assert.Equal(strContract, CStr(dt.Rows(0)("CONTRACT_NO")))
        ' The balance is written with the transactions, with no separate call.
        Assert.Equal(80, Balance(strContract, "COD", "B|Small", "COLD1"))

        ' DE posts negative quantities: Large 5 x 20 = 100 gives -100. Outbound rows get no price
        ' and no batch.
        Assert.True(clsStock.CreateStockTransactions(mdl, strError, strOut, "COLD1", #6/2/2026#, "2026", "6", "DE", "N", "N"), strError)
        dt = StockRows(strOut)
        Assert.Equal(-100.0, CDbl(dt.Rows(0)("QUANTITY")))
        Assert.True(dt.Rows(0).IsNull("PRICE"))
        Assert.True(dt.Rows(0).IsNull("BATCH_NO"))
        ' 200 - 100 = 100 for Large, 80 - 40 = 40 for Small, and HAKE 10/2.20462 - 5/2.20462 =
        ' 5/2.20462.
        Assert.Equal(100, Balance(strContract, "COD", "A|Large", "COLD1"))
        Assert.Equal(40, Balance(strContract, "COD", "B|Small", "COLD1"))
        Assert.Equal(5 / 2.20462, Balance(strContract, "HAKE", "|Mixed", "COLD1"), 3)

        ' a transaction written by hand counts once the balance is recalculated for its document
        Dim st As New clsSTAStockTransaction
        st.ConnectString = mdl.ConnectString
        st.Company = TestSetup.Company
        st.ContractNo = strContract
        st.DocumentNo = strOut
        st.DocumentType = "DS"
        st.ItemId = "COD"
        st.ItemCount = "A|Large"
        st.SequenceNo = 5
        st.StockLocation = "COLD1"
        st.Quantity = -50
        st.TransactionDate = #6/3/2026#
        st.TransactionType = "DE"
        st.Yearcode = "2026"
        st.Period = "6"
        st.ReverseTransaction = "N"
        st.ColdstoreTransaction = "Y"
        ' Saving a transaction alone leaves the balance unchanged at 100.
        Dim intID As Integer = st.Save()
        Assert.True(intID > 0, st.ErrorMessage)
        Assert.Equal(100, Balance(strContract, "COD", "A|Large", "COLD1"))
        ' Recalculating for the outbound document counts the hand-made row: 100 - 50 = 50, while
        ' Small stays at 40.
        Assert.True(clsStock.UpdateSTAStockBalance(strError, mdl, strContract, strOut, "DS"), strError)
        Assert.Equal(50, Balance(strContract, "COD", "A|Large", "COLD1"))
        Assert.Equal(40, Balance(strContract, "COD", "B|Small", "COLD1"))

        ' no rows on the document: nothing to post, still True
        Assert.True(clsStock.CreateStockTransactions(mdl, strError, Uniq(), "COLD1", #6/2/2026#, "2026", "6", "RE", "N", "N"))
    End Sub

    <Fact>
    Public Sub StockTransactionAndBalanceRows()
        Dim strContract As String = Uniq()
        Dim st As New clsSTAStockTransaction
        st.ConnectString = mdl.ConnectString
        st.Company = TestSetup.Company
        st.ContractNo = strContract
        st.DocumentNo = "I10G" & 4711
        st.DocumentType = "GR"
        st.ItemId = "COD"
        st.ItemCount = "A|Large"
        st.SequenceNo = 1
        st.StockLocation = "COLD2"
        st.Quantity = 12.5
        st.Price = 4.25
        st.TransactionDate = #6/5/2026 8:00:01 AM#
        st.TransactionType = "RE"
        st.Yearcode = "2026"
        st.Period = "6"
        st.ReverseTransaction = "N"
        st.ColdstoreTransaction = "N"
        Dim intID As Integer = st.Save()
        Assert.True(intID > 0, st.ErrorMessage)
        ' The label and the number are joined into the document number I10G4711; the inbound test
        ' likewise passed SFGR and the contract number.
        Assert.True(clsLookups.DocumentHasStockTransactions(mdl, "I10G", "4711"))

        Dim st2 As New clsSTAStockTransaction
        st2.ConnectString = mdl.ConnectString
        st2.Id = intID
        Assert.True(st2.Retrieve(), st2.ErrorMessage)
        Assert.Equal(strContract, st2.ContractNo)
        Assert.Equal(4.25, st2.Price)
        Assert.Equal(#6/5/2026 8:00:01 AM#, st2.TransactionDate)
        st2.Quantity = 13
        Assert.Equal(intID, st2.Save())
        Assert.Equal(13.0, CDbl(Sql("SELECT QUANTITY FROM PCSDBA.STA_STOCK_TRANSACTIONS WHERE ID = @p0", intID)))
        Assert.Equal(1, st2.Delete())
        Assert.False(st2.Retrieve())
        Assert.False(clsLookups.DocumentHasStockTransactions(mdl, "I10G", "4711"))
        st.Id = 0
        st.Period = ""
        ' With the ID reset to 0, Save inserts, and a blank Period makes it return 0 and name the
        ' property.
        Assert.Equal(0, st.Save())
        Assert.Contains("Period", st.ErrorMessage)

        Dim sb As New clsSTAStockBalance
        sb.ConnectString = mdl.ConnectString
        sb.Company = TestSetup.Company
        sb.ContractNo = strContract
        sb.ItemId = "COD"
        sb.ItemCount = "A|Large"
        sb.StockLocation = "COLD2"
        sb.Quantity = 30
        ' Balance Save returns a Boolean; the second Save updates the same row for the same
        ' company, contract, item, count and location, as the count of 1 shows.
        Assert.True(sb.Save(), sb.ErrorMessage)
        sb.Quantity = 25
        Assert.True(sb.Save(), sb.ErrorMessage)
        Assert.Equal(25, Balance(strContract, "COD", "A|Large", "COLD2"))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM PCSDBA.STA_STOCK_BALANCE WHERE CONTRACT_NO = @p0", strContract)))
        Assert.Equal(1, sb.Delete())
        Assert.False(sb.Retrieve())
        sb.StockLocation = ""
        ' A blank location makes Save return False and name StockLocation.
        Assert.False(sb.Save())
        Assert.Contains("StockLocation", sb.ErrorMessage)
    End Sub

    ' ---- K1 ----

    <Fact>
    Public Sub AuditEventAndDocumentEventSaveRetrieveDelete()
        Dim strContract As String = Uniq()
        Dim ev As New clsSTAAuditEvent
        ev.ConnectString = mdl.ConnectString
        ev.ContractNumber = strContract
        ev.EventType = "STATUS"
        ev.EventDate = #12/2/2026 9:15:00 AM#
        ev.EventUserName = "TESTER"
        ev.EventWinUserName = "tester"
        ev.EventSource = "Contracts"
        ev.OldValue = "NC"
        ev.NewValue = "IE"
        ' Save returns the new AuditTrailID, or 0 with ErrorMessage set.
        Dim intID As Integer = ev.Save()
        Assert.True(intID > 0, ev.ErrorMessage)
        Dim ev2 As New clsSTAAuditEvent
        ev2.ConnectString = mdl.ConnectString
        ev2.AuditTrailID = intID
        Assert.True(ev2.Retrieve(), ev2.ErrorMessage)
        Assert.Equal(strContract, ev2.ContractNumber)
        Assert.Equal(#12/2/2026 9:15:00 AM#, ev2.EventDate)
        Assert.Equal("IE", ev2.NewValue)
        Assert.Equal(1, ev2.Delete())
        Assert.False(ev2.Retrieve())
        ev.AuditTrailID = 0
        ' With the ID reset to 0, a blank OldValue makes the insert fail.
        ev.OldValue = ""
        Assert.Equal(0, ev.Save())
        Assert.Contains("OldValue", ev.ErrorMessage)

        Dim doc As New clsSTAAuditDocument
        doc.ConnectString = mdl.ConnectString
        doc.ContractNumber = strContract
        doc.DocumentNumber = "SFSO1"
        doc.EventType = "PRINT"
        doc.EventUserName = "TESTER"
        doc.EventWinUserName = "tester"
        doc.EventSource = "Contracts"
        doc.Result = "OK"
        intID = doc.Save()
        Assert.True(intID > 0, doc.ErrorMessage)
        Dim doc2 As New clsSTAAuditDocument
        doc2.ConnectString = mdl.ConnectString
        doc2.AuditDocsID = intID
        Assert.True(doc2.Retrieve(), doc2.ErrorMessage)
        Assert.Equal("SFSO1", doc2.DocumentNumber)
        ' No EventDate was set, and it reads back as Nothing.
        Assert.Equal(Nothing, doc2.EventDate)
        doc2.ErrorText = "Printer offline"
        doc2.Result = "Failed"
        Assert.Equal(intID, doc2.Save())
        ' The ErrorText property is stored in the Error column.
        Assert.Equal("Printer offline", CStr(Sql("SELECT Error FROM PCSDBA.STA_AUDIT_DOCS WHERE AuditDocsID = @p0", intID)))
        Assert.Equal(1, doc2.Delete())
        Assert.False(doc2.Retrieve())
    End Sub

    ' ---- K2 ----

    <Fact>
    Public Sub ObjectUseIsCountedPerUserAndSkippedForTheMappedUsers()
        Dim strObject As String = Uniq()
        Dim strLog As String = IO.Path.GetTempFileName()
        ' The first two calls differ only in the case of the user, type and object, and are
        ' expected to count as one row with usage 2; the domain prefix is dropped from the stored
        ' user.
        clsUpdates.AddObjectAuditEntry(mdl, "CORP\jsmith", "Form", strObject, strLog)
        clsUpdates.AddObjectAuditEntry(mdl, "CORP\JSmith", "form", strObject.ToLower(), strLog)
        clsUpdates.AddObjectAuditEntry(mdl, "ajones", "Form", strObject, strLog)
        clsUpdates.AddObjectAuditEntry(mdl, "CORP\developer", "Form", strObject, strLog)
        clsUpdates.AddObjectAuditEntry(mdl, "CORP\Sam", "Form", strObject, strLog)

        Dim au As New clsSTAObjectAuditUse
        au.ConnectString = mdl.ConnectString
        au.ObjectType = "Form"
        au.ObjectName = strObject
        au.ObjectUser = "jsmith"
        Assert.True(au.Retrieve(), au.ErrorMessage)
        Assert.Equal(2L, au.Usage)
        Assert.Equal(Today, au.LastUpdated)
        au.ObjectUser = "ajones"
        Assert.True(au.Retrieve())
        Assert.Equal(1L, au.Usage)
        ' Only two rows exist, so the last two logon names add nothing.
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM dbo.Audit_ObjectUse WHERE ObjectName = @p0", strObject)))
        ' The log file stays empty, so none of the calls logged anything.
        Assert.Equal("", IO.File.ReadAllText(strLog))

        ' a sysadmin logon is never counted
        Dim dlSA As New PEx.Common.clsDatabaseLogon
        dlSA.ConnectString = mdl.ConnectString
        ' With user name SA the call makes no change, and the usage stays at 2.
        dlSA.UserName = "SA"
        clsUpdates.AddObjectAuditEntry(dlSA, "CORP\jsmith", "Form", strObject, strLog)
        au.ObjectUser = "jsmith"
        Assert.True(au.Retrieve())
        Assert.Equal(2L, au.Usage)

        ' Usage and LastUpdated can also be set directly and saved.
        au.Usage = 10
        au.LastUpdated = #1/2/2026#
        Assert.True(au.Save())
        Assert.True(au.Retrieve())
        Assert.Equal(10L, au.Usage)
        Assert.Equal(1, au.Delete())
        Assert.False(au.Retrieve())
        au.LastUpdated = Nothing
        ' A LastUpdated of Nothing makes Save return False and name the property.
        Assert.False(au.Save())
        Assert.Contains("LastUpdated", au.ErrorMessage)
        IO.File.Delete(strLog)
    End Sub

End Class
