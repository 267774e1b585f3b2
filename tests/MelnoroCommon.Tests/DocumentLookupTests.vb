''' <summary>
''' Look-ups over documents, invoices and containers (clsLookups and clsDatasets) against the SQL
''' Server stand-in, on rows made with DocumentTestData (DocumentTests.vb).
''' </summary>
<Collection("Database")>
Public Class DocumentLookupTests
    Inherits DocumentTestData

    ''' <summary>
    ''' The Database collection keeps these tests from running in parallel with others in that
    ''' collection. The fixture goes to DocumentTestData, which builds the logon that every look-up
    ''' below is given.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlServerFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>A header column the document system sets itself (invoice status, net value, title, parent).</summary>
    Private Sub SetDoc(ByVal strDocNo As String, ByVal strColumn As String, ByVal objValue As Object)
        ' Only the value and the document number travel as parameters @p0 and @p1. The column name
        ' is joined into the statement text, so callers pass a literal column of DSDBA.DOCUMENTS.
        Sql("UPDATE DSDBA.DOCUMENTS SET " & strColumn & " = @p0 WHERE DOCUMENT_NO = @p1", objValue, strDocNo)
    End Sub

    Private Sub Cancel(ByVal strDocNo As String)
        ' The document is opened by number alone. SetAsCancelled must return True, so a cancel
        ' that fails stops the test here rather than at a later look-up assertion.
        Dim doc As New PEx.Common.clsDocument(Nothing, "") With {.DatabaseLogon = mdl, .DocumentNumber = strDocNo}
        Assert.True(doc.SetAsCancelled(False))
    End Sub

    <Fact>
    Public Sub DocumentInvoiceAndContainerCounts()
        ' One number serves both orders, so they read SFSO<n> and SFPO<n>. NewDoc ties each
        ' document to the contract through Reference1.
        Dim intNo = NextNo()
        Dim strContract = NewContract()
        ' With True the check holds only while the contract has no SO or PO document. With False
        ' it holds while there is at most one live SO: the second SO below turns it False, and
        ' cancelling that SO turns it True again.
        Assert.True(clsLookups.TestContractOrderCount(mdl, strContract, True))
        NewDoc("SFSO", intNo, strContract)
        NewDoc("SFPO", intNo, strContract)
        Assert.False(clsLookups.TestContractOrderCount(mdl, strContract, True))
        Assert.True(clsLookups.TestContractOrderCount(mdl, strContract, False))
        Dim strSO2 = NewDoc("SFSO", NextNo(), strContract)
        ' GetDocCountForRef1 returns a Short, hence 2S. It counts the two SO documents carrying
        ' the contract in Reference1.
        Assert.Equal(2S, clsLookups.GetDocCountForRef1(mdl, strContract, "SO"))
        Assert.False(clsLookups.TestContractOrderCount(mdl, strContract, False))
        Cancel(strSO2)
        Assert.True(clsLookups.TestContractOrderCount(mdl, strContract, False))

        ' Shipment documents and invoices of a container.
        Dim intCont = NewContainer(strContract)
        Assert.Equal(1, clsLookups.GetContainerCountForContract(mdl, strContract))
        Assert.True(clsLookups.TestShipmentDocsCount(mdl, intCont, True))
        Dim intInv = NewInvoice(strContract, intCont)
        ' The shipment pair is numbered by the invoice id but carries the container id as
        ' ExtRecID. The container look-ups below match on ExtRecID.
        NewDoc("SFDS", intInv, strContract, intCont)
        NewDoc("SFGR", intInv, strContract, intCont)
        Assert.False(clsLookups.TestShipmentDocsCount(mdl, intCont, True))
        Assert.True(clsLookups.TestShipmentDocsCount(mdl, intCont, False))
        ' A second DS under a fresh number but the same ExtRecID makes the DS count 2. That fails
        ' the False check, just as a second SO did for the contract.
        NewDoc("SFDS", NextNo(), strContract, intCont)
        Assert.Equal(2S, clsLookups.GetDocCountForExtRecID(mdl, intCont, "DS"))
        Assert.False(clsLookups.TestShipmentDocsCount(mdl, intCont, False))

        Assert.True(clsLookups.TestInvoiceDocsCount(mdl, intInv, True))
        ' The invoice document carries the invoice id as its ExtRecID, and TestInvoiceDocsCount
        ' finds it by that id.
        Dim strSI = NewDoc("SFSI", intInv, strContract, intInv)
        Assert.False(clsLookups.TestInvoiceDocsCount(mdl, intInv, True))
        Assert.True(clsLookups.TestInvoiceDocsCount(mdl, intInv, False))
        ' TestInvoiceCount counts invoice rows of the container, not documents: one invoice
        ' passes, and the second NewInvoice makes 2 and fails it.
        Assert.True(clsLookups.TestInvoiceCount(mdl, intCont, False))
        NewInvoice(strContract, intCont)
        Assert.Equal(2S, clsLookups.GetInvoiceCountForContainer(mdl, intCont))
        Assert.False(clsLookups.TestInvoiceCount(mdl, intCont, False))

        ' Invoices (SI) or shipments (DS) of a contract; a status narrows the invoices.
        SetDoc(strSI, "INVOICE_STATUS", "AV")
        ' Worked count: the contract has one SI and two DS documents. False counts the SI (1); the
        ' AV filter keeps it, IV drops it to 0, and True counts the two DS documents.
        Assert.Equal(1, clsLookups.GetNumberOfInvoicesForContract(mdl, strContract, False))
        Assert.Equal(1, clsLookups.GetNumberOfInvoicesForContract(mdl, strContract, False, "AV"))
        Assert.Equal(0, clsLookups.GetNumberOfInvoicesForContract(mdl, strContract, False, "IV"))
        Assert.Equal(2, clsLookups.GetNumberOfInvoicesForContract(mdl, strContract, True))

        ' Customer orders are SORD<n>, supplier orders PORD<n>.
        NewDoc("SORD", intNo, "")
        ' The order has an empty contract, so only the number and the SA/PU choice find it.
        ' Nothing was made under the supplier label with this number.
        Assert.True(clsLookups.CheckOrderExists(mdl, intNo.ToString, "SA"))
        Assert.False(clsLookups.CheckOrderExists(mdl, intNo.ToString, "PU"))
    End Sub

    <Fact>
    Public Sub SpuriousContainersAreLiveShipmentsOfAnotherContractsContainer()
        Dim strContract1 = NewContract()
        Dim strContract2 = NewContract()
        Dim intCont1 = NewContainer(strContract1)
        Dim intCont2 = NewContainer(strContract2)
        ' A DS of contract 1 on its own container is no spurious link.
        NewDoc("SFDS", NextNo(), strContract1, intCont1)
        Assert.False(clsLookups.ContractHasSpuriousContainers(mdl, strContract1))
        ' Contract 2's DS sits on contract 1's container but is cancelled, so it is left out.
        Cancel(NewDoc("SFDS", NextNo(), strContract2, intCont1))
        Assert.False(clsLookups.ContractHasSpuriousContainers(mdl, strContract2))
        ' A live GR of contract 1 on contract 2's container is enough, so GR counts as well as DS.
        NewDoc("SFGR", NextNo(), strContract1, intCont2)
        Assert.True(clsLookups.ContractHasSpuriousContainers(mdl, strContract1))
    End Sub

    <Fact>
    Public Sub DocumentNumberDateAndStatus()
        Dim intNo = NextNo()
        ' The header's DocumentNo is intNo, which gives SFSO<intNo> while no SO document exists.
        Dim strContract = NewContract(intNo)
        ' No document yet: SO and PO numbers are built from the header; other types have none.
        Assert.Equal("SFSO" & intNo, clsLookups.GetDocumentNumberForContract(mdl, strContract, "SO"))
        Assert.Equal("", clsLookups.GetDocumentNumberForContract(mdl, strContract, "DS"))
        ' These orders take numbers other than the header's, so getting strSO back shows the
        ' document was found rather than the number rebuilt.
        Dim strSO = NewDoc("SFSO", NextNo(), strContract)
        Dim strPO = NewDoc("SFPO", NextNo(), strContract)
        Assert.Equal(strSO, clsLookups.GetDocumentNumberForContract(mdl, strContract, "SO"))
        Dim strSI = NewDoc("SFSI", NextNo(), strContract)
        ' The invoice and the single PO share the contract, which is how the PO is reached.
        Assert.Equal(strPO, clsLookups.GetDocumentRelatedToInvoice(mdl, strSI, "PO"))
        ' A second live SO makes the SO ambiguous. The contract falls back to the header-built
        ' number, which matches neither document, and the invoice's related SO comes back empty.
        NewDoc("SFSO", NextNo(), strContract)
        Assert.Equal("SFSO" & intNo, clsLookups.GetDocumentNumberForContract(mdl, strContract, "SO"))
        Assert.Equal("", clsLookups.GetDocumentRelatedToInvoice(mdl, strSI, "SO"))

        ' Invoice status: unset reads as advanced; invoices count by it.
        Assert.Equal("AV", clsLookups.GetDocumentStatus(mdl, strSI, True))
        Assert.Equal("UA", clsLookups.GetDocumentStatus(mdl, strSI, False))
        Assert.Equal("", clsLookups.GetDocumentStatus(mdl, "SFSI0", True))
        ' The SI number is empty while the status is unset and appears once the status is IV.
        Assert.Equal("", clsLookups.GetDocumentNumberForContract(mdl, strContract, "SI"))
        SetDoc(strSI, "INVOICE_STATUS", "IV")
        Assert.Equal("IV", clsLookups.GetDocumentStatus(mdl, strSI, True))
        Assert.Equal(strSI, clsLookups.GetDocumentNumberForContract(mdl, strContract, "SI"))
        ' Only the date part is compared, since the returned value may carry a time of day.
        Assert.Equal(Date.Today, clsLookups.GetInvoiceDateForContract(mdl, strContract).Date)

        ' Shipment documents by label and invoice id.
        Dim intInv = NextNo()
        ' The GR is looked up by its label and numeric id, not by its full document number.
        Dim doc As New PEx.Common.clsDocument(Nothing, "") With {.DatabaseLogon = mdl, .DocumentNumber = NewDoc("SFGR", intInv, strContract)}
        Assert.Equal("UA", clsLookups.GetGoodsDocumentStatus(mdl, "SFGR", intInv))
        ' Authorising moves the status from UA to A. No DS exists with this id, hence the empty
        ' string.
        Assert.True(doc.AuthoriseDocument(True, Date.Today, False, True, False))
        Assert.Equal("A", clsLookups.GetGoodsDocumentStatus(mdl, "SFGR", intInv))
        Assert.Equal("", clsLookups.GetGoodsDocumentStatus(mdl, "SFDS", intInv))

        ' The purchase invoice whose lines come from goods received note PGRN<id>: one, or none.
        Dim strPI = NewDoc("PINV", NextNo(), strContract)
        NewLine(strPI, "COD", 1, 1, strParent:="PGRN" & intInv)
        NewLine(strPI, "COD", 2, 1, strParent:="PGRN" & intInv)
        ' Two lines of one invoice with the same parent still make one invoice. A line on a second
        ' PINV with that parent makes two, and the look-up then returns an empty string.
        Assert.Equal(strPI, clsLookups.GetPurchaseInvoiceFromGRN(mdl, intInv))
        NewLine(NewDoc("PINV", NextNo(), strContract), "COD", 1, 1, strParent:="PGRN" & intInv)
        Assert.Equal("", clsLookups.GetPurchaseInvoiceFromGRN(mdl, intInv))

        ' A document found by title and trader, cancelled ones left out.
        Dim strTrader = "TR" & NextNo()
        Dim strCancelled = NewDoc("SFES", NextNo(), strTrader)
        SetDoc(strCancelled, "DOCUMENT_TITLE", "Cod loins")
        Cancel(strCancelled)
        ' Only the cancelled document holds the title so far, so nothing is found.
        Assert.Equal("", clsLookups.GetPrototypeFromTitle(mdl, "Cod loins", strTrader))
        Dim strProto = NewDoc("SFES", NextNo(), strTrader)
        SetDoc(strProto, "DOCUMENT_TITLE", "Cod loins")
        Assert.Equal(strProto, clsLookups.GetPrototypeFromTitle(mdl, "Cod loins", strTrader))
    End Sub

    <Fact>
    Public Sub InvoicesToContainersAndDocuments()
        Dim strContract = NewContract()
        Dim intCont = NewContainer(strContract, datDocsIn:=#3/1/2026#, dblInsValue:=1234.5)
        Dim intInv1 = NewInvoice(strContract, intCont, datSupplierPaid:=#2/2/2026#, bytEstimateApplied:=1)
        ' The SI is numbered by the invoice id and carries it as ExtRecID, the link the invoice
        ' look-ups below follow.
        Dim strInv1 = NewDoc("SFSI", intInv1, strContract, intInv1)
        SetDoc(strInv1, "INVOICE_STATUS", "AV")

        ' The result is "id|document number" while the contract has one invoice. The same call
        ' gives an empty string once three exist.
        Assert.Equal(intInv1 & "|" & strInv1, clsLookups.GetOnlyInvoiceForContract(mdl, strContract))
        Assert.Equal(intInv1, clsLookups.GetInvoiceIDForDocument(mdl, strInv1))
        ' A missing document gives invoice id 0, and invoice id 0 gives Nothing.
        Assert.Equal(0, clsLookups.GetInvoiceIDForDocument(mdl, "SFSI0"))
        Assert.Equal(strInv1, clsLookups.GetInvoiceNoFromID(mdl, intInv1))
        Assert.Null(clsLookups.GetInvoiceNoFromID(mdl, 0))
        Assert.Equal(intCont, clsLookups.GetContainerIDForInvoice(mdl, intInv1))
        Assert.True(clsLookups.HasEstimateBeenApplied(mdl, strInv1))
        Assert.Equal(#2/2/2026#, clsLookups.GetSupplierPaidDateForContainer(mdl, strContract, intCont))
        Assert.Equal(#3/1/2026#, clsLookups.GetDoxInDateForContainer(mdl, intCont))
        ' A container saved without DocsIn gives Date.MinValue, the value Nothing takes for a VB
        ' Date.
        Assert.Equal(Date.MinValue, clsLookups.GetDoxInDateForContainer(mdl, NewContainer(strContract)))
        ' The insurance value is set only on the container, so it is reached from the invoice
        ' document through the invoice row's ContainerID.
        Assert.Equal(1234.5, clsLookups.GetInsuranceValue(mdl, strInv1))

        ' Cold-store charges add up; none gives 0.
        Assert.Equal(0.0, clsLookups.GetColdStoreCharges(mdl, strContract, strInv1))
        ' Worked sum: no charge rows give 0.0, and charges of 10.0 and 15.5 give 25.5.
        For Each dblValue In {10.0, 15.5}
            Dim csc As New clsSTAColdStoreCharge With {.ConnectString = mdl.ConnectString, .ContractNumber = strContract,
                .InvoiceNumber = strInv1, .ChargeDate = Date.Today, .ChargeValue = dblValue}
            Assert.True(csc.Save() > 0, csc.ErrorMessage)
        Next
        Assert.Equal(25.5, clsLookups.GetColdStoreCharges(mdl, strContract, strInv1))

        ' The first payment (not adjustment) of the invoice.
        Assert.Equal(Date.MinValue, clsLookups.GetPaymentDate(mdl, strInv1))
        ' The adjustment is the earliest row, yet the expected date is the earlier of the two
        ' payments. So adjustments are passed over and the earliest payment is taken.
        For Each p In {Tuple.Create("Payment", #4/10/2026#), Tuple.Create("Payment", #4/5/2026#), Tuple.Create("Adjustment", #4/1/2026#)}
            Sql("INSERT INTO PCSDBA.STA_PAYMENTS (ContractNumber, InvoiceNumber, Currency, PaymentValue, PaymentType, PaymentDate, EntryDate)" &
                " VALUES (@p0, @p1, 'USD', 100, @p2, @p3, @p3)", strContract, strInv1, p.Item1, p.Item2)
        Next
        Assert.Equal(#4/5/2026#, clsLookups.GetPaymentDate(mdl, strInv1))

        ' More invoices: one without a document, then one whose document is cancelled.
        Dim intInv2 = NewInvoice(strContract, intCont)
        Dim intInv3 = NewInvoice(strContract, intCont)
        SetDoc(NewDoc("SFSI", intInv3, strContract, intInv3), "INVOICE_STATUS", "ZZ")
        Assert.Equal("", clsLookups.GetOnlyInvoiceForContract(mdl, strContract))
        ' The default call gives intInv1, whose document is AV. The fourth argument True gives the
        ' invoice with no document, and the third True gives the one with status ZZ.
        Assert.Equal(intInv1, clsLookups.GetInvoiceIDForContainer(mdl, intCont))
        Assert.Equal(intInv2, clsLookups.GetInvoiceIDForContainer(mdl, intCont, False, True))
        Assert.Equal(intInv3, clsLookups.GetInvoiceIDForContainer(mdl, intCont, True))
        ' intInv1 was saved first, so it has no prior invoice. intInv3 was saved after two others.
        Assert.True(clsLookups.ContractHasPriorInvoices(mdl, strContract, intInv3))
        Assert.False(clsLookups.ContractHasPriorInvoices(mdl, strContract, intInv1))
        ' SFSI<intInv2> names no document, so no estimate flag is found.
        Assert.False(clsLookups.HasEstimateBeenApplied(mdl, "SFSI" & intInv2))
    End Sub

    <Fact>
    Public Sub QuantitiesMassAndValuesOnDocuments()
        Dim strContract = NewContract()
        Dim strSO = NewDoc("SFSO", NextNo(), strContract)
        ' Line A is quantity 10 with 3 cartons of inner 2. Line B is quantity 5 under unit 0004
        ' with 2 cartons of inner 10.
        NewLine(strSO, "A", 1, 10, dblInnerQty:=2, dblOuterQty:=3)
        NewLine(strSO, "B", 1, 5, dblInnerQty:=10, strUom:="0004", dblOuterQty:=2)
        NewSub(strSO, "A", 1, 1, "x", 3)
        NewSub(strSO, "B", 1, 1, "x", 2)
        ' Only item A gets a net value, written by SQL.
        Sql("UPDATE DSDBA.DOCUMENT_ITEMS SET DOCUMENT_NET_VALUE = 100 WHERE DOCUMENT_NO = @p0 AND ITEM_ID = 'A'", strSO)

        Assert.Equal(15.0, clsLookups.GetTotalQtyForDocument(mdl, strSO))
        Assert.Equal(100.0, clsLookups.GetDocumentNetValue(mdl, strSO))
        Assert.Equal(0.0, clsLookups.GetDocumentNetValue(mdl, "SFSO0"))
        ' Kilos: 3 cartons of 2 kg, and 2 cartons of 10 lb.
        Assert.Equal(6 + 20 / 2.20462, clsLookups.GetContractMass(mdl, strSO), 6)
        ' False sums the line quantities, 10 + 5. True sums the sub-item quantities, 3 + 2.
        Assert.Equal(15.0, clsLookups.GetQuantityOnDocument(mdl, strSO, False, False))
        Assert.Equal(5.0, clsLookups.GetQuantityOnDocument(mdl, strSO, True, False))
        ' Replica sequence 1 of A is taken by the line made above; 2 is free.
        Assert.False(clsLookups.IsReplicaSeqAvailable(mdl, strSO, "A", 1))
        Assert.True(clsLookups.IsReplicaSeqAvailable(mdl, strSO, "A", 2))

        ' Shipments give delivered quantity unless the original is asked for.
        Dim strDS = NewDoc("SFDS", NextNo(), strContract)
        ' The second flag asks for the original quantity: 10 rather than the 8 delivered.
        NewLine(strDS, "A", 1, 10, dblDelivered:=8)
        Assert.Equal(8.0, clsLookups.GetQuantityOnDocument(mdl, strDS, False, False))
        Assert.Equal(10.0, clsLookups.GetQuantityOnDocument(mdl, strDS, False, True))
        ' True searches the shipments: the DS holds A but not B, though the SO holds B.
        Assert.True(clsLookups.ItemExistsOnInvoice(mdl, strContract, True, "A", 1))
        Assert.False(clsLookups.ItemExistsOnInvoice(mdl, strContract, True, "B", 1))

        ' Invoiced quantity by invoice status: advanced or invoiced.
        Dim strAV = NewDoc("SFSI", NextNo(), strContract), strIV = NewDoc("SFSI", NextNo(), strContract)
        ' The AV invoice has 7 of A with outer 1. The IV invoice has 4 of B, with unit, price-per
        ' and outer unit all 0004, and outer 2.
        NewLine(strAV, "A", 1, 7, dblOuterQty:=1)
        NewLine(strIV, "B", 1, 4, strUom:="0004", strPricePer:="0004", strOuterUom:="0004", dblOuterQty:=2)
        SetDoc(strAV, "INVOICE_STATUS", "AV")
        SetDoc(strIV, "INVOICE_STATUS", "IV")
        ' With the second flag True only AV invoices count (7); with False only IV invoices count
        ' (4). The first flag True gives outer quantity instead, the IV line's 2.
        Assert.Equal(7.0, clsLookups.GetInvoicedQuantityOnContract(mdl, strContract, False, True))
        Assert.Equal(4.0, clsLookups.GetInvoicedQuantityOnContract(mdl, strContract, False, False))
        Assert.Equal(2.0, clsLookups.GetInvoicedQuantityOnContract(mdl, strContract, True, False))
        ' Only the IV invoice has every unit code at 0004; the AV one keeps NewLine's defaults.
        Assert.True(clsLookups.InvoiceIsAllInLbs(mdl, strIV))
        Assert.False(clsLookups.InvoiceIsAllInLbs(mdl, strAV))
        ' False searches the invoices, and B is on the IV one.
        Assert.True(clsLookups.ItemExistsOnInvoice(mdl, strContract, False, "B", 1))
    End Sub

    <Fact>
    Public Sub InvoiceProfitInputsAndCommissions()
        Dim intOrder = NextNo(), intItem = NextNo()
        Dim strContract = NewContract(intOrder)
        ' The supplier-paid amount of 40000 is the base of one percentage commission below.
        Dim intInv = NewInvoice(strContract, NewContainer(strContract), dblSupplierPaid:=40000)
        Dim strSI = NewDoc("SFSI", intInv, strContract, intInv)
        Dim strGR = NewDoc("SFGR", intInv, strContract)
        Dim strSO = NewDoc("SFSO", intOrder, strContract), strPO = NewDoc("SFPO", intOrder, strContract)
        ' Invoice: 10 cartons of 20 kg, from shipment SFDS<id>; the goods received note and both orders hold the same item.
        NewLine(strSI, "SOLE", 1, 200, intItem, 20)
        SetDoc(strSI, "PARENT_DOCUMENT_NO", "SFDS" & intInv)
        ' Sub-item: 10 cartons, 10 delivered, gross 5, claim 0, commission 0.05.
        NewSub(strSI, "SOLE", 1, 1, "x", 10, 10, 5, 0, 0.05)
        ' All four documents hold the same 200 of SOLE for contract item intItem.
        For Each strDoc In {strGR, strSO, strPO}
            NewLine(strDoc, "SOLE", 1, 200, intItem, 20)
        Next
        NewSub(strGR, "SOLE", 1, 1, "x", 10, 10, 4)
        NewSub(strPO, "SOLE", 1, 1, "x", 10, 10, 4, 0.3, 0.1)
        NewSub(strSO, "SOLE", 1, 1, "x", 10, 10, 5, 0.2, 0.4)
        SetDoc(strSI, "DOCUMENT_NET_VALUE", 1000)
        SetDoc(strPO, "DOCUMENT_NET_VALUE", 30000)
        SetDoc(strSO, "DOCUMENT_NET_VALUE", 50000)
        ' Invoice surcharges: IVALP at 2% and IVALV at a flat 50. Both are saved against label
        ' SFSI and the numeric invoice id.
        For Each s In {Tuple.Create("IVALP", 2.0, 0.0), Tuple.Create("IVALV", 0.0, 50.0)}
            Dim ds As New PEx.Common.clsDocumentSurcharge With {.ConnectString = mdl.ConnectString, .Company = mdl.CompanyCode,
                .DocumentLabel = "SFSI", .DocumentNo = intInv, .SurchargeCode = s.Item1, .SurchargePercentage = s.Item2, .SurchargeValue = s.Item3}
            Assert.True(ds.Save(), ds.ErrorMessage)
        Next
        For Each s In {Tuple.Create("SPC", 2.5), Tuple.Create("CPC", 3.0)}
            Dim sc As New clsSTASurchargeContract With {.ConnectString = mdl.ConnectString, .ContractNumber = strContract,
                .SurchargeCode = s.Item1, .SurchargePercentage = s.Item2}
            Assert.Equal(strContract, sc.Save())
        Next

        Dim dblKilos, dblGoods, dblTotal, dblClaim, dblComm As Double
        ' Worked: 200 kilos and goods 1000 from the invoice; the total is 1000 + 2% of 1000 + 50 =
        ' 1070.
        Assert.True(clsLookups.GetRelatedInvoiceValues(mdl, strSI, dblKilos, dblGoods, dblTotal))
        Assert.Equal("200|1000|1070", String.Join("|", dblKilos, dblGoods, dblTotal))
        ' These equal per-unit amounts over 200. Purchase uses the PO's claim 0.3 and commission
        ' 0.1, giving 60 and 20. Sales uses the SO's 0.2 and 0.4, giving 40 and 80.
        Assert.True(clsLookups.GetPurchClaimAndCommOnInvoice(mdl, strSI, dblClaim, dblComm))
        Assert.Equal("60|20", String.Join("|", Math.Round(dblClaim, 6), Math.Round(dblComm, 6)))
        Assert.True(clsLookups.GetSalesClaimAndCommOnInvoice(mdl, strSI, dblClaim, dblComm))
        Assert.Equal("40|80", String.Join("|", Math.Round(dblClaim, 6), Math.Round(dblComm, 6)))
        ' 20 equals the PO's 0.1 over 200, and 10 equals the invoice's 0.05 over 200. Passing SO
        ' as the type gives 0.
        Assert.Equal(20.0, clsLookups.GetUnitPurchCommission(mdl, strSI, "SI"), 6)
        Assert.Equal(0.0, clsLookups.GetUnitPurchCommission(mdl, strSI, "SO"))
        Assert.Equal(10.0, clsLookups.GetUnitSalesCommission(mdl, strSI), 6)
        ' Percentage commissions: of the order's value, or of what the supplier was paid / the invoice's value.
        Assert.Equal(750.0, clsLookups.GetSurchargePurchCommission(mdl, strContract, "SO"), 6)
        Assert.Equal(1000.0, clsLookups.GetSurchargePurchCommission(mdl, strContract, "SI", strSI), 6)
        Assert.Equal(1500.0, clsLookups.GetSurchargeSalesCommission(mdl, strContract), 6)
        Assert.Equal(30.0, clsLookups.GetSurchargeSalesCommission(mdl, strContract, strSI), 6)
    End Sub

    <Fact>
    Public Sub BankClauseOfInvoice()
        ' Address2 is left empty, and the expected clause has no empty part for it. The sort code
        ' is set but does not appear.
        Dim b As New clsSTABank With {.ConnectString = mdl.ConnectString, .Company = mdl.CompanyCode, .BankName = "Fish Bank",
            .Address1 = "1 Quay", .Address3 = "Dock 3", .PostTown = "Hull", .Postcode = "HU1 1AA", .Bic = "FISHGB2L",
            .AccountName = "Melnoro Seafood", .CurrencyCode = "USD", .AccountNo = "12345678", .Iban = "GB00FISH", .SortCode = "00-00-00"}
        Dim intBank = b.Save()
        Assert.True(intBank > 0, b.ErrorMessage)
        Dim strContract = NewContract()
        Dim intInv = NewInvoice(strContract, 0, intBank)
        ' Pipes separate the clause's lines, and the double pipe gives an empty line. The last
        ' line quotes the contract number.
        Assert.Equal("PLEASE PAY THIS INVOICE TO:|Fish Bank, 1 Quay, Dock 3|Hull HU1 1AA|SWIFT/BIC: FISHGB2L||" &
                     "FOR ACCOUNT OF Melnoro Seafood,|USD ACCOUNT NUMBER 12345678|IBAN NO: GB00FISH|QUOTING REFERENCE: " & strContract,
                     clsLookups.GetBankClauseForInvoice(mdl, "SFSI" & intInv))
        ' An invoice with bank id 0 gives an empty clause.
        Assert.Equal("", clsLookups.GetBankClauseForInvoice(mdl, "SFSI" & NewInvoice(strContract, 0)))
    End Sub

    <Fact>
    Public Sub DocumentNumberRangeIsReadAndAdvanced()
        ' The label is R plus the counter's last three digits, zero-padded.
        Dim strLabel = "R" & (NextNo() Mod 1000).ToString("000")
        Sql("INSERT INTO DSDBA.DOCUMENT_RANGES (DOCUMENT_LABEL, START_RANGE, END_RANGE, DOCUMENT_NO_SEQ) VALUES (@p0, 1000, 1007, 1005)", strLabel)
        ' A read gives the stored sequence plus one, 1006, and does not advance it, so the second
        ' read matches.
        Assert.Equal(strLabel & "1006", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
        Assert.Equal(strLabel & "1006", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
        ' Set advances the sequence, so the next read is 1007, the range's end.
        Assert.True(clsLookups.SetNextDocumentNumber(mdl, strLabel))
        Assert.Equal(strLabel & "1007", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
        ' 1008 would pass END_RANGE, so the read is empty and a further Set returns False. An
        ' unknown label also reads empty.
        Assert.True(clsLookups.SetNextDocumentNumber(mdl, strLabel))
        ' The range is used up.
        Assert.Equal("", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
        Assert.False(clsLookups.SetNextDocumentNumber(mdl, strLabel))
        Assert.Equal("", clsLookups.GetNextPExDocumentNo(mdl, "NONE"))
        ' A further range, not used yet, is read and advanced from its start.
        Sql("INSERT INTO DSDBA.DOCUMENT_RANGES (DOCUMENT_LABEL, START_RANGE, END_RANGE, DOCUMENT_NO_SEQ) VALUES (@p0, 5000, 5999, 0)", strLabel)
        Assert.Equal(strLabel & "5000", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
        Assert.True(clsLookups.SetNextDocumentNumber(mdl, strLabel))
        Assert.Equal(strLabel & "5001", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
        ' A fresh range starts at its start.
        Sql("UPDATE DSDBA.DOCUMENT_RANGES SET DOCUMENT_NO_SEQ = 0 WHERE DOCUMENT_LABEL = @p0", strLabel)
        Assert.Equal(strLabel & "1000", clsLookups.GetNextPExDocumentNo(mdl, strLabel))
    End Sub

    <Fact>
    Public Sub LateShipmentsAndTraderAlerts()
        Dim strOpen = NewContract(), strClosed = NewContract()
        ' The contract is closed by retrieving its header, setting Closed and saving it back.
        Dim ch As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString, .ContractNumber = strClosed}
        Assert.True(ch.Retrieve())
        ch.Closed = Date.Today
        Assert.Equal(strClosed, ch.SaveToDatabase())
        Dim strLate = "LATE" & NextNo(), strOnTime = "ONTIME" & NextNo(), strOfClosed = "CLOSED" & NextNo()
        ' An ETA three days ahead is late, and thirty days ahead is not. The closed contract's
        ' container is left out even though its ETA has passed.
        NewContainer(strOpen, strLate, Date.Today.AddDays(3))
        NewContainer(strOpen, strOnTime, Date.Today.AddDays(30))
        NewContainer(strClosed, strOfClosed, Date.Today.AddDays(-3))
        Dim lstLate = clsLookups.GetLateShipments(mdl).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CONTAINERNUMBER"))).ToList()
        Assert.Contains(strLate, lstLate)
        Assert.DoesNotContain(strOnTime, lstLate)
        Assert.DoesNotContain(strOfClosed, lstLate)

        ' Contracts due to ship within their alert days, with no container sailed.
        Dim strDue = NewContract(0, 5, Date.Today.AddDays(3)), strLater = NewContract(0, 5, Date.Today.AddDays(10))
        Dim strNoAlert = NewContract(0, 0, Date.Today.AddDays(-3))
        Dim lstAlerts = clsDatasets.GetTraderAlertList(mdl).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ContractNumber"))).ToList()
        Assert.Contains(strDue, lstAlerts)
        Assert.DoesNotContain(strLater, lstAlerts)
        Assert.DoesNotContain(strNoAlert, lstAlerts)
        ' One sailed container keeps a contract off the list; two unsailed ones list it once.
        Dim strPart = NewContract(0, 5, Date.Today.AddDays(3)), strTwo = NewContract(0, 5, Date.Today.AddDays(3))
        ' NewContainer takes no ETD, so this SQL marks one container as sailed, leaving strPart's
        ' second container unsailed.
        Sql("UPDATE PCSDBA.STA_CONTAINERS SET ETD = @p0 WHERE ContainerID = @p1", Date.Today, NewContainer(strPart))
        NewContainer(strPart) : NewContainer(strTwo) : NewContainer(strTwo)
        lstAlerts = clsDatasets.GetTraderAlertList(mdl).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ContractNumber"))).ToList()
        Assert.DoesNotContain(strPart, lstAlerts)
        ' strTwo must appear exactly once despite its two unsailed containers.
        Assert.Single(lstAlerts.Where(Function(c) c = strTwo))
    End Sub

    ''' <summary>An answer for the choose-invoice dialog: selects the item shown as strText and clicks Select.</summary>
    Private Shared Function Pick(ByVal strText As String) As Action(Of Form)
        ' This runs on the dialog's form. It takes the first ListBox, selects the item whose
        ' displayed text is strText, then clicks Select. First throws when no item matches,
        ' failing the test.
        Return Sub(frm)
                   Dim lst = DialogAnswerer.AllControls(frm).OfType(Of ListBox).First()
                   lst.SelectedIndex = Enumerable.Range(0, lst.Items.Count).First(Function(i) lst.GetItemText(lst.Items(i)) = strText)
                   DialogAnswerer.Click("Select")(frm)
               End Sub
    End Function

    <Fact>
    Public Sub ContainerIsLinkedToItsShipmentPair()
        ' Two invoices on one container, each with a DS/GR pair carrying the container id, make
        ' the container number ambiguous.
        Dim strContract = NewContract(), strContNo = "CK" & NextNo()
        Dim intCont = NewContainer(strContract, strContNo)
        Dim intInv1 = NewInvoice(strContract, intCont), intInv2 = NewInvoice(strContract, intCont)
        For Each intID In {intInv1, intInv2}
            NewDoc("SFDS", intID, strContract, intCont)
            NewDoc("SFGR", intID, strContract, intCont)
        Next
        ' CheckShipmentDocs fills both by reference. strDocs becomes "DS|GR" document numbers, or
        ' "|" when nothing is linked.
        Dim blnCancelled As Boolean, strDocs As String = ""
        Dim strLog = IO.Path.GetTempFileName()

        ' An invoice id pins the pair.
        Assert.True(clsLookups.CheckShipmentDocs(blnCancelled, mdl, strContNo, intInv2, strDocs, strLog, False))
        Assert.Equal("SFDS" & intInv2 & "|SFGR" & intInv2, strDocs)
        ' By container number alone several pairs are no link, and none is deleted.
        Assert.False(clsLookups.CheckShipmentDocs(blnCancelled, mdl, strContNo, 0, strDocs, strLog, False))
        Assert.Equal("|", strDocs)
        Assert.False(blnCancelled)

        ' Cold store: the user picks the invoice, and its pair comes back; no pick, no link.
        Using da As New DialogAnswerer(Pick("SFSI" & intInv1))
            Assert.True(clsLookups.CheckShipmentDocs(blnCancelled, mdl, strContNo, 0, strDocs, strLog, True))
        End Using
        Assert.Equal("SFDS" & intInv1 & "|SFGR" & intInv1, strDocs)
        ' With no answer given, the single dialog shown yields no pick.
        Using da As New DialogAnswerer()
            Assert.False(clsLookups.CheckShipmentDocs(blnCancelled, mdl, strContNo, 0, strDocs, strLog, True))
            Assert.Single(da.Seen)
        End Using
        Assert.Equal("|", strDocs)
        ' Given an invoice id, the cold-store path links the pair without a dialog.
        Assert.True(clsLookups.CheckShipmentDocs(blnCancelled, mdl, strContNo, intInv1, strDocs, strLog, True))
        Assert.Equal("SFDS" & intInv1 & "|SFGR" & intInv1, strDocs)

        ' By container id: the surplus pair is deleted and logged, the survivor reported.
        Assert.True(clsLookups.CheckShipmentDocs(blnCancelled, mdl, "", 0, strDocs, strLog, False, intCont))
        Assert.True(blnCancelled)
        ' Which pair survives is not fixed, so the expected string is read back from the table.
        ' Ordering by DOCUMENT_TYPE puts DS before GR, as strDocs does.
        Dim lstLeft = Sql("SELECT DOCUMENT_NO FROM DSDBA.DOCUMENTS WHERE EXTRECID = @p0 AND DOCUMENT_TYPE IN ('DS','GR') ORDER BY DOCUMENT_TYPE", intCont).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))
        Assert.Equal(String.Join("|", lstLeft), strDocs)
        Dim strLogText = IO.File.ReadAllText(strLog)
        ' The temporary log is deleted before its text is checked, so a failing assertion leaves
        ' no file behind.
        IO.File.Delete(strLog)
        Assert.Contains("deleted as duplicate DS!", strLogText)
        Assert.Contains("deleted as duplicate GR!", strLogText)
    End Sub

End Class
