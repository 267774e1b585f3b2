''' <summary>
''' Test helper: contracts, containers, invoices (record classes) and documents, lines, sub-items (PEx stand-in).
''' Numbers come from a range of its own (97000000 up), apart from other tests' rows.
''' </summary>
Public MustInherit Class DocumentTestData

    Protected ReadOnly mdl As PEx.Common.clsDatabaseLogon
    Private Shared mintLast As Integer = 97000000

    Protected Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    Protected Shared Function NextNo() As Integer
        Return Threading.Interlocked.Increment(mintLast)
    End Function

    ''' <summary>A contract header; intDocumentNo is its SFSO/SFPO number.</summary>
    Protected Function NewContract(Optional ByVal intDocumentNo As Integer = 0,
                                Optional ByVal intAlert As Integer = 0, Optional ByVal datShipment As Date = Nothing) As String
        Dim ch As New clsSTAContractHeader
        ch.ConnectString = mdl.ConnectString
        ch.ContractNumber = "DT" & NextNo()
        ch.ContractDate = Date.Today
        ch.DocumentNo = intDocumentNo
        ch.Alert = intAlert
        ch.ShipmentDate = datShipment
        Assert.Equal(ch.ContractNumber, ch.SaveToDatabase())
        Return ch.ContractNumber
    End Function

    ''' <summary>A document header labelled strLabel (SFSO, SFPO, SFES, SFEP, SFDS, SFGR, SFSI) and numbered intNo.</summary>
    Protected Function NewDoc(ByVal strLabel As String, ByVal intNo As Integer,
                           ByVal strContract As String, Optional ByVal intExtRecID As Integer = 0) As String
        Dim intPrototype As Integer = Array.IndexOf({"", "SFPO", "SFSO", "SFGR", "SFDS"}, strLabel)
        If intPrototype < 0 Then intPrototype = If(strLabel = "SFSI", 14, If(strLabel = "SFEP", 18, 19))
        Dim doc As New PEx.Common.clsDocument(Nothing, "")
        doc.DatabaseLogon = mdl
        Assert.True(doc.CreateNew(False, intPrototype, Nothing, intNo))
        doc.Reference1 = strContract
        doc.ExtRecID = intExtRecID
        Assert.True(doc.Insert(strLabel, intNo), "document " & strLabel & intNo & " " & doc.ReturnCode)
        Return doc.DocumentNumber
    End Function

    ''' <summary>A line: sub-item quantities count cartons ("0005") of dblInnerQty kilos unless told otherwise.</summary>
    Protected Sub NewLine(ByVal strDocNo As String, ByVal strItem As String, ByVal intRIS As Integer,
                       ByVal dblQty As Double, Optional ByVal intContractItemID As Integer = 0, Optional ByVal dblInnerQty As Double = 1,
                       Optional ByVal strUom As String = "0003", Optional ByVal strPricePer As String = "0003",
                       Optional ByVal strOuterUom As String = "0005", Optional ByVal dblOuterQty As Double = 0,
                       Optional ByVal strParent As String = Nothing, Optional ByVal dblDelivered As Double = 0)
        Dim pdi As New PEx.Common.clsProactisDocumentItem With {.ConnectString = mdl.ConnectString, .Company = mdl.CompanyCode,
            .DocumentNo = strDocNo, .ItemId = strItem, .ReplicaItemSeq = intRIS, .Description = strItem & " line", .Quantity = dblQty, .DeliveredQuantity = dblDelivered,
            .UomCode = strUom, .PricePerUomCode = strPricePer, .OuterUoM = strOuterUom, .OuterQty = dblOuterQty, .InnerQty = dblInnerQty,
            .InnerConvFactor = 1, .ContractItemID = intContractItemID, .ParentDocumentNo = strParent}
        Assert.True(pdi.Save(""), pdi.ErrorMessage)
    End Sub

    Protected Sub NewSub(ByVal strDocNo As String, ByVal strItem As String, ByVal intRIS As Integer,
                      ByVal intSeq As Integer, ByVal strDesc As String, ByVal dblQty As Double, Optional ByVal dblDelivered As Double = 0,
                      Optional ByVal dblGross As Double = 0, Optional ByVal dblClaim As Double = 0, Optional ByVal dblComm As Double = 0,
                      Optional ByVal intLineNo As Integer = 0, Optional ByVal intContractItemID As Integer = 0)
        Dim si As New PEx.Common.clsDocumentSubItem With {.ConnectString = mdl.ConnectString, .Company = mdl.CompanyCode,
            .DocumentNo = strDocNo, .ItemId = strItem, .ReplicaItemSeq = intRIS, .SubitemSeq = intSeq, .Description = strDesc,
            .Quantity = dblQty, .DeliveredQuantity = dblDelivered, .DocumentGrossPrice = dblGross, .DocumentClaim = dblClaim,
            .DocumentCommission = dblComm, .DocumentNetPrice = dblGross - dblClaim - dblComm, .LineNo = intLineNo,
            .ContractItemID = intContractItemID}
        Assert.True(si.Save(""), si.ErrorMessage)
    End Sub

    Protected Function NewContainer(ByVal strContract As String, Optional ByVal strNumber As String = "",
                                 Optional ByVal datFinalETA As Date = Nothing, Optional ByVal datDocsIn As Date = Nothing,
                                 Optional ByVal dblInsValue As Double = 0) As Integer
        Dim c As New clsSTAContainer With {.ConnectString = mdl.ConnectString, .ContractNumber = strContract,
            .ContainerNumber = If(strNumber = "", "CN" & NextNo(), strNumber), .FinalETA = datFinalETA, .DocsIN = datDocsIn, .InsValue = dblInsValue}
        Dim intID As Integer = c.Save()
        Assert.True(intID > 0, c.ErrorMessage)
        Return intID
    End Function

    ''' <summary>An invoice row numbered SFSI&lt;InvoiceID&gt;, as a new sales invoice is.</summary>
    Protected Function NewInvoice(ByVal strContract As String, ByVal intContainerID As Integer,
                               Optional ByVal intBankID As Integer = 0, Optional ByVal datSupplierPaid As Date = Nothing,
                               Optional ByVal dblSupplierPaid As Double = 0, Optional ByVal bytEstimateApplied As Byte = 0) As Integer
        Dim inv As New clsSTAInvoice With {.ConnectString = mdl.ConnectString, .InvoiceNumber = "SFSI-NEW", .ContractNumber = strContract,
            .ContainerNumber = "CN", .ContainerID = intContainerID, .BankID = intBankID, .DateSupplierPaid = datSupplierPaid,
            .AmountSupplierPaid = dblSupplierPaid, .EstimateApplied = bytEstimateApplied}
        Dim intID As Integer = inv.Save()
        Assert.True(intID > 0, inv.ErrorMessage)
        inv.InvoiceID = intID
        inv.InvoiceNumber = "SFSI" & intID
        Assert.Equal(intID, inv.Save())
        Return intID
    End Function

    ''' <summary>Runs SQL with parameters @p0, @p1 ... (reads, and what the host system sets itself).</summary>
    Protected Function Sql(ByVal strSQL As String, ParamArray args() As Object) As DataTable
        Return TestSetup.Query(mdl, strSQL, args)
    End Function

    ''' <summary>One line's columns, as "QUANTITY|DELIVERED_QUANTITY|..." of the names given.</summary>
    Protected Function LineOf(ByVal strDocNo As String, ByVal strItem As String, ByVal strColumns As String) As String
        Dim dt = Sql("SELECT " & strColumns.Replace("|", ",") & " FROM DSDBA.DOCUMENT_ITEMS WHERE DOCUMENT_NO = @p0 AND ITEM_ID = @p1", strDocNo, strItem)
        If dt.Rows.Count = 0 Then Return "none"
        Return String.Join("|", dt.Rows(0).ItemArray.Select(Function(o) If(TypeOf o Is Double, Math.Round(CDbl(o), 4).ToString(Globalization.CultureInfo.InvariantCulture), Convert.ToString(o))))
    End Function

    ''' <summary>A document's sub-items as "SEQ:DESCRIPTION:QUANTITY:LINE_NO" in SUBITEM_SEQ order, comma-separated.</summary>
    Protected Function SubsOf(ByVal strDocNo As String, Optional ByVal strExtra As String = "") As String
        Dim dt = Sql("SELECT SUBITEM_SEQ, DESCRIPTION, QUANTITY, LINE_NO" & strExtra & " FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE DOCUMENT_NO = @p0 ORDER BY ITEM_ID, SUBITEM_SEQ", strDocNo)
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray.Select(Function(o) Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)))))
    End Function

End Class

''' <summary>
''' Document lines and sub-items of a contract (clsUpdates) against the SQL Server stand-in.
''' </summary>
<Collection("Database")>
Public Class DocumentTests
    Inherits DocumentTestData

    Public Sub New(ByVal fixture As SqlServerFixture)
        MyBase.New(fixture)
    End Sub

    ''' <summary>A contract with SO/PO estimates, a DS/GR shipment pair of its container and an SI invoice, numbered by one invoice id.</summary>
    Private Function NewShippedContract(ByRef intInvoiceID As Integer, ByRef intOrderNo As Integer) As String
        intOrderNo = NextNo()
        Dim strContract = NewContract(intOrderNo)
        Dim intContainerID = NewContainer(strContract)
        intInvoiceID = NewInvoice(strContract, intContainerID)
        NewDoc("SFSO", intOrderNo, strContract)
        NewDoc("SFPO", intOrderNo, strContract)
        For Each strLabel In {"SFDS", "SFGR", "SFSI"}
            NewDoc(strLabel, intInvoiceID, strContract, If(strLabel = "SFSI", intInvoiceID, intContainerID))
        Next
        Return strContract
    End Function

    Private Const mstrTotals As String = "QUANTITY|DELIVERED_QUANTITY|DOCUMENT_PRICE|DOCUMENT_NET_VALUE|OUTER_QTY"

    <Fact>
    Public Sub PurchaseLineTotalsComeFromSubItems()
        Dim intNo = NextNo()
        Dim strContract = NewContract()
        Dim strPO = NewDoc("SFPO", intNo, strContract), strGR = NewDoc("SFGR", intNo, strContract), strPI = NewDoc("SFSI", intNo, strContract)
        For Each strDoc In {strPO, strGR, strPI}
            NewLine(strDoc, "PRAWN", 1, 0, dblInnerQty:=10, dblOuterQty:=7)
        Next
        NewSub(strPO, "PRAWN", 1, 1, "Any", 1, 1, 9)
        NewSub(strGR, "PRAWN", 1, 1, "Small", 5, 4, 2)
        NewSub(strGR, "PRAWN", 1, 2, "Large", 5, 5, 3)
        NewSub(strPI, "PRAWN", 1, 1, "Small", 9, 0, 3, 0.5)

        Assert.True(clsUpdates.UpdatePurchaseContractFromSubItems(mdl, strContract, False, True, False))

        ' Goods received: kilos from cartons of 10, price weighted by delivered kilos.
        Assert.Equal("100|90|2.5556|230|9", LineOf(strGR, "PRAWN", mstrTotals))
        ' The estimate is totalled from the goods received sub-items, weighted by ordered kilos; its outer quantity stays.
        Assert.Equal("100|90|2.5|250|7", LineOf(strPO, "PRAWN", mstrTotals))
        ' The invoice: ordered kilos, value less claim, outer quantity rebuilt.
        Assert.Equal("90|0|3|225|9", LineOf(strPI, "PRAWN", mstrTotals))
    End Sub

    <Fact>
    Public Sub SalesLineTotalsComeFromSubItems()
        Dim intNo = NextNo()
        Dim strContract = NewContract()
        Dim strSO = NewDoc("SFSO", intNo, strContract), strDS = NewDoc("SFDS", intNo, strContract), strSI = NewDoc("SFSI", intNo, strContract)
        For Each strDoc In {strSO, strDS, strSI}
            NewLine(strDoc, "COD", 1, 0, dblInnerQty:=10, dblOuterQty:=7)
        Next
        NewSub(strSO, "COD", 1, 1, "Fillet", 3, 3, 4)
        NewSub(strDS, "COD", 1, 1, "Fillet", 4, 2, 4, 0, 1)
        NewSub(strSI, "COD", 1, 1, "Fillet", 2, 0, 4)

        ' Numbers given: each document is loaded as named. Delivered counts as invoiced on shipment and estimate.
        Assert.True(clsUpdates.UpdateSalesContractFromSubItems(mdl, strContract, False, True, False, strSO, strDS, strSI))
        Assert.Equal("40|20|4|60|2|20", LineOf(strDS, "COD", mstrTotals & "|INVOICED_QUANTITY"))
        Assert.Equal("40|20|4|120|7|20", LineOf(strSO, "COD", mstrTotals & "|INVOICED_QUANTITY"))
        Assert.Equal("20|0|4|80|2", LineOf(strSI, "COD", mstrTotals))

        ' Estimate only: its own sub-items, and the outer quantity rebuilt when asked.
        Assert.True(clsUpdates.UpdateSalesContractFromSubItems(mdl, strContract, True, True, False, blnFixOQ:=True))
        Assert.Equal("30|30|4|120|3|30", LineOf(strSO, "COD", mstrTotals & "|INVOICED_QUANTITY"))
        Assert.Equal("40|20|4|60|2", LineOf(strDS, "COD", mstrTotals))

        ' No sales estimate: the user is told, the other passes still run.
        Dim strNoSO = NewContract()
        Dim strDS2 = NewDoc("SFDS", NextNo(), strNoSO)
        NewLine(strDS2, "COD", 1, 0)
        NewSub(strDS2, "COD", 1, 1, "Fillet", 5, 5, 2)
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.True(clsUpdates.UpdateSalesContractFromSubItems(mdl, strNoSO, False, True, False))
            Assert.Contains(da.Seen, Function(s) s.Contains("Error loading sales contract for update!"))
        End Using
        Assert.Equal("5|5|2|10|5", LineOf(strDS2, "COD", mstrTotals))
    End Sub

    <Fact>
    Public Sub ContractItemIsPushedToShipmentAndInvoice()
        Dim intInv, intOrder As Integer
        Dim strContract = NewShippedContract(intInv, intOrder)
        NewLine("SFSO" & intOrder, "HAKE", 1, 10, 501)
        NewSub("SFSO" & intOrder, "HAKE", 1, 1, "A", 4, 4, 5)
        NewSub("SFSO" & intOrder, "HAKE", 1, 2, "B", 6, 6, 6)
        NewLine("SFPO" & intOrder, "HAKE", 1, 10, 501)
        NewSub("SFPO" & intOrder, "HAKE", 1, 1, "A", 4, 4, 3)

        Assert.True(clsUpdates.UpdateShipmentAndInvoiceItemFromContract(mdl, strContract, "HAKE", 1, True, False))

        ' Shipment lines come from the estimates, then are totalled from their copied sub-items.
        Dim strLine = "STATUS|PARENT_DOCUMENT_NO|CONTRACT_ITEMID|STOCK_SUBLOCATION|" & mstrTotals
        Assert.Equal("D|SFSO" & intOrder & "|501|0002|10|10|5.6|56|10", LineOf("SFDS" & intInv, "HAKE", strLine))
        Assert.Equal("D|SFPO" & intOrder & "|501|0002|4|4|3|12|4", LineOf("SFGR" & intInv, "HAKE", strLine))
        Assert.Equal("1:A:4:,2:B:6:", SubsOf("SFDS" & intInv))
        Assert.Equal("1:A:4:", SubsOf("SFGR" & intInv))
        ' The invoice line is open ('B') and takes the shipment's sub-items.
        Assert.Equal("B|SFSO" & intOrder & "|501|", LineOf("SFSI" & intInv, "HAKE", "STATUS|PARENT_DOCUMENT_NO|CONTRACT_ITEMID|STOCK_SUBLOCATION"))
        Assert.Equal("1:A:4:,2:B:6:", SubsOf("SFSI" & intInv))
    End Sub

    <Fact>
    Public Sub SourceDocumentCopiesReplaceOldSubItemsAndNeedOneInvoice()
        Dim intInv, intOrder As Integer
        Dim strContract = NewShippedContract(intInv, intOrder)
        NewLine("SFSO" & intOrder, "HAKE", 1, 10, 502)
        NewSub("SFSO" & intOrder, "HAKE", 1, 1, "A", 4, 4, 5)
        NewLine("SFPO" & intOrder, "HAKE", 1, 10, 502)
        NewSub("SFDS" & intInv, "HAKE", 1, 9, "Old", 1)
        NewSub("SFDS" & intInv, "LING", 1, 1, "Other item", 1)

        ' Shipment only: the invoice is left alone; the old sub-items of the item are replaced, other items' kept.
        Assert.True(clsUpdates.UpdateShipmentAndInvoiceItemFromContract(mdl, strContract, "HAKE", 1, True, True))
        Assert.Equal("1:A:4:,1:Other item:1:0", SubsOf("SFDS" & intInv))
        Assert.Equal("none", LineOf("SFSI" & intInv, "HAKE", "STATUS"))
        Assert.Equal("", SubsOf("SFSI" & intInv))

        ' An item on no estimate writes nothing, yet counts as done.
        Assert.True(clsUpdates.AddOrUpdateItemFromSourceDocument(mdl, "SFSI" & intInv, "NOPE", 1, strContract, False, True, True))
        Assert.Equal("none", LineOf("SFSI" & intInv, "NOPE", "STATUS"))
        ' An invoice copies its sub-items from the shipment, not from the estimate.
        NewSub("SFDS" & intInv, "HAKE", 1, 2, "Shipped only", 2)
        Assert.True(clsUpdates.UpdateSubItemsFromSourceDocument(mdl, "SFSI" & intInv, "HAKE", 1, strContract, False, True))
        Assert.Equal("1:A:4:,2:Shipped only:2:", SubsOf("SFSI" & intInv))

        ' A second invoice on the contract: no single shipment to update; the user is told.
        NewInvoice(strContract, 0)
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.False(clsUpdates.UpdateShipmentAndInvoiceItemFromContract(mdl, strContract, "HAKE", 1, True, False))
            Assert.Contains(da.Seen, Function(s) s.Contains("Error identifying Shipment/Invoice to update"))
        End Using
    End Sub

    <Fact>
    Public Sub ShipmentAndInvoiceSubItemsLineUpWithTheEstimate()
        Dim intInv, intOrder As Integer
        Dim strContract = NewShippedContract(intInv, intOrder)
        NewSub("SFSO" & intOrder, "SOLE", 1, 1, "Small", 1, 1, 5, 0.1, 0.2, 2)
        NewSub("SFSO" & intOrder, "SOLE", 1, 2, "Large", 1, 1, 6, 0, 0, 1)
        NewSub("SFPO" & intOrder, "SOLE", 1, 1, "Large", 1, 1, 4, 0, 0, 7)
        NewSub("SFPO" & intOrder, "SOLE", 1, 2, "Small", 1, 1, 3, 0, 0, 8)
        For Each strDoc In {"SFSO" & intOrder, "SFPO" & intOrder, "SFDS" & intInv, "SFGR" & intInv, "SFSI" & intInv}
            NewLine(strDoc, "SOLE", 1, 2)
        Next
        For Each strDoc In {"SFDS" & intInv, "SFGR" & intInv, "SFSI" & intInv}
            NewSub(strDoc, "SOLE", 1, 1, "Large", 1, 1, 9)
            NewSub(strDoc, "SOLE", 1, 2, "Small", 1, 1, 9)
        Next

        ' LINE_NO of the sales estimate goes to every other document of the contract, by sub-item sequence.
        Assert.True(clsUpdates.ReorderShipmentAndInvoiceItemFromContract(mdl, strContract, "SOLE", 1))
        Assert.Equal("1:Large:1:2,2:Small:1:1", SubsOf("SFDS" & intInv))
        Assert.Equal("1:Large:1:2,2:Small:1:1", SubsOf("SFSI" & intInv))
        Assert.Equal("1:Large:1:7,2:Small:1:8", SubsOf("SFPO" & intOrder))
        ' A contract with its estimates only has nothing else to line up.
        Dim intOnly = NextNo(), strOnly = NewContract(intOnly)
        NewDoc("SFSO", intOnly, strOnly) : NewDoc("SFPO", intOnly, strOnly)
        NewLine("SFSO" & intOnly, "SOLE", 1, 2)
        NewSub("SFSO" & intOnly, "SOLE", 1, 1, "Small", 1, 1, 5)
        Using da As New DialogAnswerer()
            Assert.True(clsUpdates.ReorderShipmentAndInvoiceItemFromContract(mdl, strOnly, "SOLE", 1))
        End Using

        ' By description: DS takes sequence and prices of the sales estimate, GR of the purchase one, SI the sequence only.
        Const strPrices As String = ", DOCUMENT_GROSS_PRICE, DOCUMENT_CLAIM, DOCUMENT_COMMISSION, DOCUMENT_NET_PRICE"
        Assert.True(clsUpdates.FixUpDocument(mdl, strContract, "DS"))
        Assert.Equal("1:Small:1:1:5:0.1:0.2:4.7,2:Large:1:2:6:0:0:6", SubsOf("SFDS" & intInv, strPrices))
        Assert.True(clsUpdates.FixUpDocument(mdl, strContract, "GR"))
        Assert.Equal("1:Large:1:2:4:0:0:4,2:Small:1:1:3:0:0:3", SubsOf("SFGR" & intInv, strPrices))
        Assert.True(clsUpdates.FixUpDocument(mdl, strContract, "SI"))
        Assert.Equal("1:Small:1:1:9:0:0:9,2:Large:1:2:9:0:0:9", SubsOf("SFSI" & intInv, strPrices))
        ' Nothing to match gives False.
        Assert.False(clsUpdates.FixUpDocument(mdl, NewContract(), "DS"))
    End Sub

    <Fact>
    Public Sub ContractItemLinesAndSubItemsAreDeleted()
        Dim intInv, intOrder As Integer
        NewShippedContract(intInv, intOrder)
        Dim intItem = NextNo(), intOther = NextNo()
        For Each strDoc In {"SFPO" & intOrder, "SFDS" & intInv, "SFGR" & intInv, "SFSI" & intInv}
            NewLine(strDoc, "TUNA", 1, 1, intItem)
            NewLine(strDoc, "TUNA", 2, 1, intOther)
            NewSub(strDoc, "TUNA", 1, 1, "Loin", 1, intContractItemID:=intItem)
            NewSub(strDoc, "TUNA", 2, 1, "Loin", 1, intContractItemID:=intOther)
        Next

        ' Only the item's lines on documents of the listed types go.
        Assert.Equal(2, clsUpdates.DeleteDocItemsForContractItem(mdl, intItem, "('GR','SI')"))
        Assert.Equal(2, Sql("SELECT * FROM DSDBA.DOCUMENT_ITEMS WHERE CONTRACT_ITEMID = @p0", intItem).Rows.Count)
        Assert.Equal(4, Sql("SELECT * FROM DSDBA.DOCUMENT_ITEMS WHERE CONTRACT_ITEMID = @p0", intOther).Rows.Count)

        ' Sub-items: by type list, or on the one invoice named; forced, every sub-item of that invoice.
        Assert.Equal(2, clsUpdates.DeleteSubItemsForContractItem(mdl, intItem, "('DS','GR')"))
        Assert.Equal(1, clsUpdates.DeleteSubItemsForContractItem(mdl, intItem, "('PO')", "SFSI" & intInv))
        Assert.Equal(1, Sql("SELECT * FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE CONTRACT_ITEMID = @p0", intItem).Rows.Count)
        Assert.Equal(1, clsUpdates.DeleteSubItemsForContractItem(mdl, intItem, "", "SFSI" & intInv, True))
        Assert.Equal("", SubsOf("SFSI" & intInv))
        Assert.Equal(3, Sql("SELECT * FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE CONTRACT_ITEMID = @p0", intOther).Rows.Count)
        ' A type list that is not a parenthesised list is an error: nothing deleted.
        Assert.Equal(0, clsUpdates.DeleteDocItemsForContractItem(mdl, intOther, "'GR'"))
        Assert.Equal(0, clsUpdates.DeleteSubItemsForContractItem(mdl, intOther, "GR"))
    End Sub

End Class
