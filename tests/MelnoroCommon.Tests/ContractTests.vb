''' <summary>
''' Contract headers, numbers, status, closing, cancelling, copying and contract items,
''' through the library against the SQL Server stand-in. Contracts of this file are numbered "0K..."
''' (below every lettered prefix, so they never lead the contract numbering); its own documents are
''' numbered from 40801 (above 32767, the Int16 limit, which a document number may pass). Contracts
''' that must lead the numbering are removed again by their test.
''' </summary>
<Collection("Database")>
Public Class ContractTests

    ''' <summary>
    ''' Logon built once per test instance from the shared fixture; its ConnectString is the
    ''' connection used by every helper query and library object below, and the static library calls
    ''' take it as their first argument.
    ''' </summary>
    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon
    ''' <summary>
    ''' Shared rather than per instance, because xUnit builds a new ContractTests for each test; the
    ''' counter therefore keeps climbing across every test of the run, and the first NextDocNo call
    ''' returns 40801.
    ''' </summary>
    Private Shared mintDocNo As Integer = 40800

    Public Sub New(ByVal fixture As SqlServerFixture)
        ' The fixture comes in through the "Database" collection, so tests of that collection
        ' share one database and all rows they write stay visible to each other.
        mdl = TestSetup.Logon(fixture)
    End Sub

#Region "Helpers"

    ''' <summary>Runs SQL with parameters (name, value pairs); a SELECT gives its rows.</summary>
    Private Function Query(ByVal strSQL As String, ByVal ParamArray params() As Object) As DataTable
        ' Each call opens its own connection and runs outside any transaction, so what a statement
        ' writes is already stored when the next helper or library call reads it, and it stays
        ' after the test.
        Using cn As New SqlConnection(mdl.ConnectString)
            cn.Open()
            Dim cmd As New SqlCommand(strSQL, cn)
            ' Parameters come as pairs: an even index holds the name and the next index its value,
            ' so ("@C", "0K1001") adds one parameter @C.
            For i As Integer = 0 To params.Length - 1 Step 2
                ' A Nothing value is bound as DBNull.Value, so passing Nothing sends SQL NULL
                ' instead of failing to infer a type.
                cmd.Parameters.AddWithValue(CStr(params(i)), If(params(i + 1), DBNull.Value))
            Next
            Dim dt As New DataTable
            ' Only text that begins with the exact upper-case word SELECT is read into the table;
            ' an INSERT, UPDATE or DELETE runs as a non-query and the table returned stays without
            ' columns or rows.
            If strSQL.StartsWith("SELECT") Then dt.Load(cmd.ExecuteReader()) Else cmd.ExecuteNonQuery()
            Return dt
        End Using
    End Function

    ''' <summary>The first column of a SELECT as text, one entry a row ("" for NULL).</summary>
    Private Function Values(ByVal strSQL As String, ByVal ParamArray params() As Object) As String()
        ' Converted with the invariant culture, so a decimal column reads as "1.5" on any machine;
        ' rows keep the order of the SELECT's ORDER BY, which the array asserts depend on.
        Return Query(strSQL, params).Rows.Cast(Of DataRow).Select(Function(r) If(r.IsNull(0), "", Convert.ToString(r(0), Globalization.CultureInfo.InvariantCulture))).ToArray()
    End Function

    ''' <summary>
    ''' Removes header rows only, matched by exact number; items and documents of the contract are
    ''' left. The Finally blocks call it so that lettered contracts cannot lead the numbering for
    ''' later tests.
    ''' </summary>
    Private Sub DropContracts(ByVal ParamArray strNos() As String)
        For Each strNo In strNos
            Query("DELETE FROM PCSDBA.STA_CONTRACT_HEADERS WHERE ContractNumber = @C", "@C", strNo)
        Next
    End Sub

    Private Function NewHeader(ByVal strNo As String, Optional ByVal strProgress As String = "NC", Optional ByVal intDocNo As Integer = 0,
                               Optional ByVal intCustomer As Integer = 0, Optional ByVal intSupplier As Integer = 0) As clsSTAContractHeader
        ' Every header gets the same fixed contract date and creator; progress defaults to "NC",
        ' and document number, customer and supplier to 0.
        Dim h As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString, .ContractNumber = strNo, .ContractDate = #3/15/2023#,
            .Progress = strProgress, .DocumentNo = intDocNo, .CustomerID = intCustomer, .SupplierID = intSupplier, .Creator = "TESTER"}
        ' SaveToDatabase returns the saved number, so a failed save stops the test here instead of
        ' at a later, less clear assert.
        Assert.Equal(strNo, h.SaveToDatabase())
        Return h
    End Function

    Private Function Header(ByVal strNo As String) As clsSTAContractHeader
        ' Reads the stored row back by number, so asserts see what the database holds and not the
        ' in-memory object; the library's error message becomes the failure text.
        Dim h As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString, .ContractNumber = strNo}
        Assert.True(h.Retrieve(), h.ErrorMessage)
        Return h
    End Function

    Private Function NewItem(ByVal strNo As String, ByVal intProduct As Integer) As Integer
        ' Every helper item has quantity 10 and total 80; only the product differs between calls.
        Dim ci As New clsSTAContractItem With {.ConnectString = mdl.ConnectString, .ContractNumber = strNo, .ProductID = intProduct, .ItemQty = 10, .Total = 80}
        Dim intID As Integer = ci.Save()
        ' Save returns the new ContractItemID, and a value above 0 marks success.
        Assert.True(intID > 0, ci.ErrorMessage)
        Return intID
    End Function

    Private Shared Function NextDocNo() As Integer
        ' Incremented before it is returned, so consecutive calls give 40801, 40802, and so on,
        ' and no two documents of the run share a number.
        mintDocNo += 1
        Return mintDocNo
    End Function

    ''' <summary>A document header made as the library makes them: from a prototype, inserted under its number.</summary>
    Private Function NewDocument(ByVal intPrototype As Integer, ByVal strLabel As String, ByVal intNo As Integer, ByVal strContract As String,
                                 Optional ByVal strReference As String = "") As String
        ' The document number the library builds is the label followed by the number (e.g. "SFSO"
        ' & 40801), as the copy test's queries and the Substring(4) in the progress test rely on.
        Dim doc As New PEx.Common.clsDocument(Nothing)
        doc.DatabaseLogon = mdl
        Assert.True(doc.CreateNew(False, intPrototype, , intNo))
        ' REFERENCE_1 carries the contract number; every query below finds a contract's documents
        ' through it, and the "R2-" reference lets the copy test see REFERENCE_2 carried over.
        doc.Reference1 = strContract
        doc.DocumentReference = strReference
        doc.Reference2 = "R2-" & strContract
        doc.Ledger = "SL"
        doc.Account = "K8ACC"
        doc.DocCurrencyCode = "GBP"
        ' Insert writes the row under the label and number given; ReturnCode explains a failure.
        Assert.True(doc.Insert(strLabel, intNo), "Insert " & strLabel & intNo & ": " & doc.ReturnCode)
        Return doc.DocumentNumber
    End Function

    ''' <summary>A sales invoice document of the contract with its net value and invoice status.</summary>
    Private Function NewInvoice(ByVal strContract As String, ByVal dblNet As Double, ByVal strInvoiceStatus As String) As String
        ' Prototype 14 under label SFSI with a fresh number; the net value and invoice status are
        ' then written straight into the stored row by SQL.
        Dim strDocNo As String = NewDocument(14, "SFSI", NextDocNo(), strContract)
        Query("UPDATE DSDBA.DOCUMENTS SET DOCUMENT_NET_VALUE = @V, INVOICE_STATUS = @S WHERE DOCUMENT_NO = @D",
              "@V", dblNet, "@S", strInvoiceStatus, "@D", strDocNo)
        Return strDocNo
    End Function

    ''' <summary>A document line (quantity = its sub-items' total) with a sub-item for each quantity given.</summary>
    Private Sub NewLine(ByVal strDocNo As String, ByVal strItemID As String, ByVal intContractItem As Integer, ByVal dblOuter As Double,
                        ByVal ParamArray dblSubQty() As Double)
        ' The line quantity is the sum of the sub-item quantities, e.g. sub-items 30 and 50 give
        ' 80 against an outer quantity of 100; ReplicaItemSeq 1 allows only one line per item ID
        ' in a document.
        Dim li As New PEx.Common.clsProactisDocumentItem With {.ConnectString = mdl.ConnectString, .Company = TestSetup.Company,
            .DocumentNo = strDocNo, .ItemId = strItemID, .ReplicaItemSeq = 1, .Description = strItemID & " line", .Quantity = dblSubQty.Sum(),
            .OuterQty = dblOuter, .OuterUoM = "0005", .UomCode = "0003", .PricePerUomCode = "0003", .ContractItemID = intContractItem, .Status = "A"}
        Assert.True(li.Save(""), li.ErrorMessage)
        ' One sub-item per quantity, numbered from 1 and described "Size 1", "Size 2" and so on;
        ' the estimate test looks for the "Size 1" text.
        For i As Integer = 0 To dblSubQty.Length - 1
            NewSubItem(strDocNo, strItemID, i + 1, dblSubQty(i), "Size " & (i + 1), intContractItem)
        Next
    End Sub

    Private Sub NewSubItem(ByVal strDocNo As String, ByVal strItemID As String, ByVal intSeq As Integer, ByVal dblQty As Double,
                           ByVal strDescription As String, Optional ByVal intContractItem As Integer = 0)
        ' Delivered quantity equals quantity here; the copy test expects 0 delivered on the copied
        ' sub-items, which shows the copy resets it.
        Dim si As New PEx.Common.clsDocumentSubItem With {.ConnectString = mdl.ConnectString, .Company = TestSetup.Company,
            .DocumentNo = strDocNo, .ItemId = strItemID, .ReplicaItemSeq = 1, .SubitemSeq = intSeq, .LineNo = intSeq, .Quantity = dblQty,
            .DeliveredQuantity = dblQty, .Description = strDescription, .Qualifier = "Q", .DocumentGrossPrice = 2.5, .DocumentNetPrice = 2.5,
            .ContractItemID = intContractItem}
        Assert.True(si.Save(""), si.ErrorMessage)
    End Sub

    ''' <summary>A customer (two address lines, city, country) and a supplier (city, country).</summary>
    Private Sub NewParties(ByRef intCustomer As Integer, ByRef intSupplier As Integer)
        ' The country is saved first because both companies store its ID; its name ends each
        ' assembled address.
        Dim ct As New clsSTACountry With {.ConnectString = mdl.ConnectString, .CountryName = "Iceland", .Active = 1}
        Dim intCountry As Integer = ct.Save()
        Assert.True(intCountry > 0, ct.ErrorMessage)
        ' The customer's two address lines are held in one field split by '|'; the print flags set
        ' to "Y" here are what PopulateContractPrintVariables reports later.
        Dim co As New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyName = "K8 Customer", .Address = "Quay 1|Dock Road",
            .City = "Hull", .Country = intCountry, .PrintSupplierName = "Y", .PrintShippingMarks = "Y", .Active = 1}
        intCustomer = co.Save()
        Assert.True(intCustomer > 0, co.ErrorMessage)
        ' The supplier has no address lines, so its assembled address starts at the city.
        co = New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyName = "K8 Supplier", .City = "Reykjavik", .Country = intCountry, .Active = 1}
        intSupplier = co.Save()
        Assert.True(intSupplier > 0, co.ErrorMessage)
    End Sub

#End Region

    <Fact>
    Public Sub HeaderSavesRetrievesAndShowsItsParties()
        Dim intCust, intSupp As Integer
        NewParties(intCust, intSupp)
        Dim h As clsSTAContractHeader = NewHeader("0K1001", "NC", 0, intCust, intSupp)
        h.Notes = "First"
        h.Etd = #4/1/2023#
        Assert.Equal("0K1001", h.SaveToDatabase())

        ' A fresh read proves Notes, Etd and CustomerID were stored by the second save, not merely
        ' kept in memory.
        Dim h2 As clsSTAContractHeader = Header("0K1001")
        Assert.Equal("First", h2.Notes)
        Assert.Equal(#4/1/2023#, h2.Etd)
        Assert.Equal(intCust, h2.CustomerID)
        ' A header that never set them reads ProgressName "New Contract" for "NC" and 3 for
        ' DPsPriceSales.
        Assert.Equal("New Contract", h2.ProgressName)
        Assert.Equal(3, h2.DPsPriceSales)
        ' RetrieveDetails fills the party names and builds each address from the '|'-split lines,
        ' city and country name, joined by vbCr.
        Assert.True(h2.RetrieveDetails(), h2.ErrorMessage)
        Assert.Equal("New Contract", h2.ContractStatus)
        Assert.Equal("K8 Customer", h2.CustomerName)
        Assert.Equal("K8 Supplier", h2.SupplierName)
        Assert.Equal("Quay 1" & vbCr & "Dock Road" & vbCr & "Hull" & vbCr & "Iceland", h2.CustomerAddress)
        Assert.Equal("Reykjavik" & vbCr & "Iceland", h2.SupplierAddress)

        ' Shipping status True stores 1 and False stores 0; each value is checked through a fresh
        ' Header read.
        Assert.True(clsSTAContractHeader.SetContractShippingStatus(mdl, "0K1001", True))
        Assert.Equal(CByte(1), Header("0K1001").ShippingComplete)
        Assert.True(clsSTAContractHeader.SetContractShippingStatus(mdl, "0K1001", False))
        Assert.Equal(CByte(0), Header("0K1001").ShippingComplete)

        ' No supplier: the details find nothing; no number: nothing is saved
        Dim h3 As clsSTAContractHeader = NewHeader("0K1002", "NC", 0, intCust)
        Assert.False(h3.RetrieveDetails())
        Dim hEmpty As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString, .Progress = "NC"}
        ' A header without a number is not saved: the result is empty and ErrorMessage names
        ' ContractNumber.
        Assert.Equal("", hEmpty.SaveToDatabase())
        Assert.Contains("ContractNumber", hEmpty.ErrorMessage)
        Dim hMissing As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString, .ContractNumber = "0K1999"}
        ' Retrieve of a number that was never saved returns False instead of throwing.
        Assert.False(hMissing.Retrieve())
    End Sub

    <Fact>
    Public Sub ContractNumbersFollowTheHighestAndBackFillUnusedOnes()
        ' The highest suffix leads (999, so the next wraps to 001); 999 before 001 is unused, 998 is not
        Try
            ' These asserts show the date choosing the two-letter prefix (CC for one date, AA for
            ' the earlier one) while the suffix follows the highest stored suffix, so 999 wraps to
            ' 001.
            NewHeader("ZZK8999")
            NewHeader("CC998")
            NewHeader("CC999", "NU")
            Assert.Equal("CC001", clsSTAContractHeader.GetNewContractNumber(mdl, #3/15/2023#))
            Assert.Equal("AA001", clsSTAContractHeader.GetNewContractNumber(mdl, #10/1/2021#))

            Dim strNo As String = ""
            ' The answerer clicks OK on the one dialog and records its text in Seen; the proposed
            ' number is the unused CC999, stored with progress "NU".
            Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
                Assert.True(clsSTAContractHeader.NextContractNumberValid(mdl, strNo, #3/15/2023#))
                Assert.Contains("The next contract number is CC999.", da.Seen.Single())
            End Using
            Assert.Equal("CC999", strNo)
            strNo = ""
            ' Cancel makes the check return False, but strNo still receives the proposed number.
            Using da As New DialogAnswerer(DialogAnswerer.Click("Cancel"))
                Assert.False(clsSTAContractHeader.NextContractNumberValid(mdl, strNo, #3/15/2023#))
            End Using
            Assert.Equal("CC999", strNo)

            Assert.True(clsSTAContractHeader.ContractExists(mdl, "CC998"))
            Assert.False(clsSTAContractHeader.ContractExists(mdl, "CC997"))
            ' A partial number is completed to a stored contract: "999" gives ZZK8999 although
            ' CC999 also ends in 999, and text that matches nothing gives "".
            Assert.Equal("ZZK8999", clsSTAContractHeader.IsValidContract(mdl, "999"))
            Assert.Equal("CC998", clsSTAContractHeader.IsValidContract(mdl, "C998"))
            Assert.Equal("", clsSTAContractHeader.IsValidContract(mdl, "K8X"))
            Assert.Equal("ZZK8999", clsSTAContractHeader.GetValidContract(mdl, "K8999"))
            Assert.Equal("", clsSTAContractHeader.GetValidContract(mdl, "K8X"))
        Finally
            ' Dropped in Finally so that a failed assert cannot leave these lettered contracts
            ' leading the numbering for other tests.
            DropContracts("ZZK8999", "CC998", "CC999")
        End Try

        ' A backdated contract took the next suffix under an earlier prefix: a further contract
        ' of that period goes above it instead of repeating its number.
        Try
            ' Worked case: ZK019 took suffix 019 after ZL018, so the next ZK number is ZK020, not
            ' a second ZK019, while the ZL period continues at ZL019.
            NewHeader("ZL018")
            NewHeader("ZK019")
            Assert.Equal("ZK020", clsSTAContractHeader.GetNewContractNumber(mdl, #11/15/2046#))
            Assert.Equal("ZL019", clsSTAContractHeader.GetNewContractNumber(mdl, #12/15/2046#))
        Finally
            DropContracts("ZL018", "ZK019")
        End Try
    End Sub

    <Fact>
    Public Sub AssignDocumentNoGivesSalesAndPurchaseTheNextNumber()
        ' The sequence is read before and after: AssignDocumentNo gives the header the next SFSO
        ' number and moves the SFPO range to the same value, so both orders of the contract can
        ' share it.
        Dim strSQL As String = "SELECT DOCUMENT_NO_SEQ FROM DSDBA.DOCUMENT_RANGES WHERE DOCUMENT_LABEL = @L"
        Dim intBefore As Integer = CInt(Values(strSQL, "@L", "SFSO")(0))
        Dim h As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString}
        Assert.True(h.AssignDocumentNo(), h.ErrorMessage)
        Assert.Equal(intBefore + 1, h.DocumentNo)
        Assert.Equal({CStr(intBefore + 1)}, Values(strSQL, "@L", "SFSO"))
        Assert.Equal({CStr(intBefore + 1)}, Values(strSQL, "@L", "SFPO"))
    End Sub

    <Fact>
    Public Sub ProgressFollowsItemsPrintsShipmentsInvoicesAndPayments()
        Const C As String = "0K4001"
        Dim intDoc As Integer = NextDocNo()
        Dim h As clsSTAContractHeader = NewHeader(C, "IE", intDoc)
        ' Fixes every argument but the old status and the sixth; the item section below shows that
        ' the sixth turns entered into awaiting delivery.
        Dim fnStatus = Function(strOld As String, blnEnough As Boolean) h.GetNewContractStatus(mdl, "", "", strOld, True, blnEnough)
        ' Without items, an empty, "CL" or "NC" status comes back unchanged.
        Assert.Equal("", fnStatus("", False))
        Assert.Equal("CL", fnStatus("CL", False))
        Assert.Equal("NC", fnStatus("NC", False))
        ' The eighth argument set True gives "SR" straight from "NC".
        Assert.Equal("SR", h.GetNewContractStatus(mdl, "", "", "NC", True, False, False, True))
        ' GetContractStatus reads the stored progress; an unknown contract gives "".
        Assert.Equal("IE", clsLookups.GetContractStatus(mdl, C))
        Assert.Equal("", clsLookups.GetContractStatus(mdl, "0K4999"))

        ' Items: entered; printed (or enough prints): awaiting delivery
        Dim intItem As Integer = NewItem(C, 41)
        ' With one item, "NC" becomes "IE", or "AD" when the sixth argument is True.
        Assert.Equal(1, h.GetItemCount())
        Assert.Equal("IE", fnStatus("NC", False))
        Assert.Equal("AD", fnStatus("NC", True))
        Dim strSO As String = NewDocument(2, "SFSO", intDoc, C)
        Dim strPO As String = NewDocument(1, "SFPO", intDoc, C)
        Assert.False(h.ContractIsPrinted())
        ' One printed copy of the sales order is enough for ContractIsPrinted, after which "IE"
        ' moves to "AD" without the flag.
        Query("UPDATE DSDBA.DOCUMENTS SET COPIES_PRINTED = 1 WHERE DOCUMENT_NO = @D", "@D", strSO)
        Assert.True(h.ContractIsPrinted())
        Assert.Equal("AD", fnStatus("IE", False))

        ' Value of items not entered, per document line: the SO line (outer 100, sub-items 30 + 50,
        ' quantity 80) lacks 20 / 80 of its quantity; the PO line of the same item is complete
        NewLine(strSO, "K8COD", intItem, 100, 30, 50)
        NewLine(strPO, "K8COD", intItem, 100, 60, 40)
        ' Worked: the SO line has outer 100 against quantity 30 + 50 = 80, so 20 is not entered;
        ' the PO line's 60 + 40 = 100 adds nothing. After progress "AD" is saved the same data
        ' gives 1.0.
        Assert.Equal(20.0, clsSTAContractHeader.GetValueItemsNotEntered(mdl, C))
        h.Progress = "AD" : h.SaveToDatabase()
        Assert.Equal(1.0, clsSTAContractHeader.GetValueItemsNotEntered(mdl, C))

        ' Shipped, then invoices awaiting value, mixed, all invoiced
        Assert.False(h.ContractHasShipment())
        ' A container row naming the contract is what ContractHasShipment finds; with no invoices
        ' yet the invoice code is "X" and "AD" becomes "SR".
        Query("INSERT INTO PCSDBA.STA_CONTAINERS (ContainerNumber, ContractNumber, Special) VALUES ('K8BOX1', @C, 0)", "@C", C)
        Assert.True(h.ContractHasShipment())
        Assert.Equal("X", h.ContractHasInvoices())
        Assert.Equal("SR", fnStatus("AD", False))
        ' Invoice codes seen here: "A" when the only invoice is "AV", "M" for mixed statuses, "N"
        ' once every invoice is "IV".
        Dim strInv1 As String = NewInvoice(C, 600, "AV")
        Assert.Equal("A", h.ContractHasInvoices())
        Assert.Equal("AV", fnStatus("SR", False))
        Dim strInv2 As String = NewInvoice(C, 400, "IV")
        Assert.Equal("M", h.ContractHasInvoices())
        Query("UPDATE DSDBA.DOCUMENTS SET INVOICE_STATUS = 'IV' WHERE DOCUMENT_NO = @D", "@D", strInv1)
        Assert.Equal("N", h.ContractHasInvoices())
        Assert.Equal("IV", fnStatus("AV", False))

        ' Invoice 1 is worth 600 + 5% = 630, invoice 2 400
        Query("INSERT INTO PCSDBA.D_DOCUMENT_SURCHARGES (COMPANY, DOCUMENT_LABEL, DOCUMENT_NO, SURCHARGE_CODE, SURCHARGE_REPLICA_SEQ, SURCHARGE_PERCENTAGE)" &
              " VALUES ('SEA', 'SFSI', @N, 'IVALP', 1, 5)", "@N", CInt(strInv1.Substring(4)))
        ' Linking both invoices to the contract in STA_INVOICES is what the unpaid and
        ' supplier-paid checks read.
        For Each strInv In {strInv1, strInv2}
            Query("INSERT INTO PCSDBA.STA_INVOICES (InvoiceNumber, ContractNumber, ContainerNumber, ManuallyRaised, EstimateApplied) VALUES (@I, @C, 'K8BOX1', 0, 0)",
                  "@I", strInv, "@C", C)
        Next
        Assert.True(h.ContractHasUnpaidInvoices())
        Assert.True(h.ContractHasBlankSupplierPaidDates())
        Assert.False(h.AreAllInvoicesPaid("IV", True))
        Dim strPay As String = "INSERT INTO PCSDBA.STA_PAYMENTS (ContractNumber, InvoiceNumber, Currency, PaymentValue, PaymentType, PaymentDate, EntryDate)" &
                               " VALUES (@C, @I, 'GBP', @V, 'BACS', @D, @D)"
        ' Paid 630 + 380 = 1010 against 630 + 400 = 1030 due, so not all is paid.
        Query(strPay, "@C", C, "@I", strInv1, "@V", 630.0, "@D", Date.Today)
        Query(strPay, "@C", C, "@I", strInv2, "@V", 380.0, "@D", Date.Today)
        Assert.False(h.AreAllInvoicesPaid("IV", True))
        ' An "SC" adjustment adds to the paid total, any other takes off
        Dim strAdj As String = "INSERT INTO PCSDBA.STA_PAYMENT_ADJUSTMENTS (ContractNumber, Currency, AdjustmentType, AdjustmentNo, AdjustmentValue, AdjustmentDate, EntryDate, AdjustmentNotes)" &
                               " VALUES (@C, 'GBP', @T, 'K8ADJ', @V, @D, @D, '')"
        ' Worked: 1010 + 20 (SC) − 10 (WO) = 1020, still short of 1030; the further SC of 10 below
        ' makes 1030.
        Query(strAdj, "@C", C, "@T", "SC", "@V", 20.0, "@D", Date.Today)
        Query(strAdj, "@C", C, "@T", "WO", "@V", 10.0, "@D", Date.Today)
        Assert.False(h.AreAllInvoicesPaid("IV", True))
        Query(strAdj, "@C", C, "@T", "SC", "@V", 10.0, "@D", Date.Today)
        Assert.True(h.AreAllInvoicesPaid("IV", True))
        Assert.True(h.ContractHasUnpaidInvoices()) ' per invoice, adjustments left out: 380 < 400
        ' With the fourth argument True, "IV" moves to "FP" once all is paid; with False a
        ' question is shown, where No keeps "IV" and Yes gives "FP".
        Assert.Equal("FP", fnStatus("IV", False))
        Using da As New DialogAnswerer(DialogAnswerer.Click("No"), DialogAnswerer.Click("Yes"))
            Assert.Equal("IV", h.GetNewContractStatus(mdl, "", "", "IV", False, False))
            Assert.Equal("FP", h.GetNewContractStatus(mdl, "", "", "IV", False, False))
            Assert.Equal(2, da.Seen.Count)
            Assert.Contains("'Fully Paid'", da.Seen(0))
        End Using
        ' A further 20 brings invoice 2 to its 400, so no invoice is left unpaid.
        Query(strPay, "@C", C, "@I", strInv2, "@V", 20.0, "@D", Date.Today)
        Assert.False(h.ContractHasUnpaidInvoices())
        Query("UPDATE PCSDBA.STA_INVOICES SET DateSupplierPaid = @D WHERE ContractNumber = @C", "@D", Date.Today, "@C", C)
        Assert.False(h.ContractHasBlankSupplierPaidDates())
    End Sub

    <Fact>
    Public Sub CloseContractRefusesUnsettledContractsAndClosesOthers()
        ' Each contract is set up to meet a different refusal, in the order of the messages
        ' checked below; only 0K5004 has nothing to settle.
        NewHeader("0K5001", "AV")
        NewHeader("0K5002", "SR")
        NewInvoice("0K5002", 100, "IV")
        NewHeader("0K5003", "SR")
        Dim strInv As String = NewInvoice("0K5003", 100, "IV")
        ' 0K5003's invoice is paid in full and linked, but its supplier-paid date stays blank,
        ' which is the last refusal.
        Query("INSERT INTO PCSDBA.STA_PAYMENTS (ContractNumber, InvoiceNumber, Currency, PaymentValue, PaymentType, PaymentDate, EntryDate)" &
              " VALUES ('0K5003', @I, 'GBP', 100, 'BACS', @D, @D)", "@I", strInv, "@D", Date.Today)
        Query("INSERT INTO PCSDBA.STA_INVOICES (InvoiceNumber, ContractNumber, ContainerNumber, ManuallyRaised, EstimateApplied) VALUES (@I, '0K5003', 'K8BOX', 0, 0)", "@I", strInv)
        NewHeader("0K5004", "SR")
        NewHeader("0K5005", "IE")

        ' Six OK clicks, one for each message the six CloseContract calls raise.
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"),
                                       DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"))
            For Each strNo In {"0K5999", "0K5001", "0K5002", "0K5003"}
                Assert.False(clsSTAContractHeader.CloseContract(mdl, strNo))
            Next
            Assert.True(clsSTAContractHeader.CloseContract(mdl, "0K5004"))
            ' Typed in lower case: the row is found and written, but the number read back differs, so the
            ' save counts as failed and nothing says the contract was closed
            Assert.False(clsSTAContractHeader.CloseContract(mdl, "0k5005"))
            Assert.Equal(6, da.Seen.Count)
            Assert.Contains("Could not retrieve details for contract 0K5999", da.Seen(0))
            Assert.Contains("invoiced but not fully paid", da.Seen(1))
            Assert.Contains("unpaid invoices", da.Seen(2))
            Assert.Contains("blank supplier paid dates", da.Seen(3))
            Assert.Contains("Contract 0K5004 closed.", da.Seen(4))
            Assert.Contains("Could not save details for contract 0k5005", da.Seen(5))
        End Using
        ' Closing stores progress "CL" and today as Closed, while a refused contract keeps its
        ' progress.
        Dim h As clsSTAContractHeader = Header("0K5004")
        Assert.Equal("CL", h.Progress)
        Assert.Equal(Date.Today, h.Closed)
        Assert.Equal("SR", Header("0K5003").Progress)
    End Sub

    <Fact>
    Public Sub CancelContractCancelsItsOrdersAndUnCancelReopensThem()
        Const C As String = "0K6001"
        Dim intDoc As Integer = NextDocNo()
        NewHeader(C, "AD", intDoc)
        Dim strSO As String = NewDocument(2, "SFSO", intDoc, C)
        Dim strPO As String = NewDocument(1, "SFPO", intDoc, C)
        ' Lines tied to no contract item (0), so only the document and line statuses matter here.
        NewLine(strSO, "K8COD", 0, 10, 10)
        NewLine(strPO, "K8COD", 0, 10, 10)
        NewHeader("0K6002", "IV")
        NewHeader("0K6003", "NC")
        Dim strDocs As String = "SELECT STATUS FROM DSDBA.DOCUMENTS WHERE REFERENCE_1 = @C ORDER BY DOCUMENT_NO"

        ' Yes confirms cancelling 0K6001 and OK acknowledges it; OK dismisses the refusal for
        ' 0K6002 ("IV"); No declines the question for 0K6003, so it stays "NC".
        Using da As New DialogAnswerer(DialogAnswerer.Click("Yes"), DialogAnswerer.Click("OK"), DialogAnswerer.Click("OK"), DialogAnswerer.Click("No"))
            Assert.True(clsSTAContractHeader.CancelContract(mdl, C))
            Assert.False(clsSTAContractHeader.CancelContract(mdl, "0K6002"))
            Assert.False(clsSTAContractHeader.CancelContract(mdl, "0K6003"))
            Assert.Equal(4, da.Seen.Count)
            Assert.Contains("Contract 0K6001 cancelled.", da.Seen(1))
            Assert.Contains("Can't cancel contract 0K6002", da.Seen(2))
        End Using
        ' Cancelling stores progress "ZZ", sets WasCancelled to 1, records today as Closed and
        ' gives both orders status "ZZ".
        Dim h As clsSTAContractHeader = Header(C)
        Assert.Equal("ZZ", h.Progress)
        Assert.Equal(CByte(1), h.WasCancelled)
        Assert.Equal(Date.Today, h.Closed)
        Assert.Equal({"ZZ", "ZZ"}, Values(strDocs, "@C", C))
        Assert.Equal("NC", Header("0K6003").Progress)

        ' Un-cancelling puts both documents back to "UA", clears CANCELLED_BY and sets their lines
        ' to "B"; a contract with no orders gives False.
        Assert.True(clsUpdates.UnCancelOrders(mdl, C))
        Assert.Equal({"UA", "UA"}, Values(strDocs, "@C", C))
        Assert.Equal({"", ""}, Values("SELECT CANCELLED_BY FROM DSDBA.DOCUMENTS WHERE REFERENCE_1 = @C", "@C", C))
        Assert.Equal({"B", "B"}, Values("SELECT STATUS FROM DSDBA.DOCUMENT_ITEMS WHERE DOCUMENT_NO IN (@S, @P)", "@S", strSO, "@P", strPO))
        Assert.False(clsUpdates.UnCancelOrders(mdl, "0K6003"))
    End Sub

    <Fact>
    Public Sub CopyContractCopiesHeaderItemsEstimatesLinesAndSubItems()
        Const C As String = "0K7001"
        Dim intDoc As Integer = NextDocNo()
        ' Customer 7 and supplier 8 are bare IDs; only the supplier is checked on the copy.
        Dim hOld As clsSTAContractHeader = NewHeader(C, "SR", intDoc, 7, 8)
        hOld.Notes = "Copy me"
        hOld.ShipmentText = "Week 12"
        hOld.SaveToDatabase()
        Dim intItem1 As Integer = NewItem(C, 71)
        Dim intItem2 As Integer = NewItem(C, 72)
        Dim strSO As String = NewDocument(2, "SFSO", intDoc, C, "CUST-REF")
        Dim strPO As String = NewDocument(1, "SFPO", intDoc, C)
        For Each strDoc In {strSO, strPO}
            NewLine(strDoc, "K8COD", intItem1, 100, 30, 50)
            NewLine(strDoc, "K8HAKE", intItem2, 20, 20)
        Next
        Dim strNew As String = ""
        Try
            ' With ZZK8999 stored, the expected new number ends in 001, and it is worked out
            ' before the copy takes it.
            NewHeader("ZZK8999")
            Dim strExpected As String = clsSTAContractHeader.GetNewContractNumber(mdl, Date.Today)
            Assert.EndsWith("001", strExpected)
            ' An answerer with no clicks: the copy must show no message at all.
            Using da As New DialogAnswerer()
                strNew = clsUpdates.CopyContract(mdl, C, , True)
                Assert.Empty(da.Seen)
            End Using
            Assert.Equal(strExpected, strNew)

            Dim hNew As clsSTAContractHeader = Header(strNew)
            ' The copy starts at "NC", keeps notes and supplier, and leaves ShipmentText unset
            ' (Nothing).
            Assert.Equal("NC", hNew.Progress)
            Assert.Equal("Copy me", hNew.Notes)
            Assert.Null(hNew.ShipmentText)
            Assert.Equal(8, hNew.SupplierID)
            Dim intNo As Integer = hNew.DocumentNo
            ' Both orders are made again under the new document number; the SO reference becomes
            ' "Ref Not Copied", the PO one stays empty, and REFERENCE_2 is copied.
            Assert.Equal({"SFPO" & intNo & "|PO||R2-" & C, "SFSO" & intNo & "|SO|Ref Not Copied|R2-" & C},
                         Values("SELECT DOCUMENT_NO + '|' + DOCUMENT_TYPE + '|' + ISNULL(REFERENCE, '') + '|' + REFERENCE_2 FROM DSDBA.DOCUMENTS" &
                                " WHERE REFERENCE_1 = @C ORDER BY DOCUMENT_NO", "@C", strNew))

            Dim intItems() As Integer = clsLookups.GetContractItemArray(mdl, strNew)
            Assert.Equal(2, intItems.Length)
            Assert.Equal({"71", "72"}, Values("SELECT ProductID FROM PCSDBA.STA_CONTRACT_ITEMS WHERE ContractNumber = @C ORDER BY ContractItemID", "@C", strNew))
            ' Copied lines get status "B", quantities rebuilt from the sub-items (30 + 50 = 80)
            ' and the IDs of the new contract's items in place of the old ones; copied sub-items
            ' show 0 delivered.
            For Each strDoc In {"SFSO" & intNo, "SFPO" & intNo} ' line quantities rebuilt from the sub-items
                Assert.Equal({"K8COD|B|100|80|" & intItems(0), "K8HAKE|B|20|20|" & intItems(1)},
                             Values("SELECT ITEM_ID + '|' + STATUS + '|' + CAST(OUTER_QTY AS VARCHAR) + '|' + CAST(QUANTITY AS VARCHAR) + '|' + CAST(CONTRACT_ITEMID AS VARCHAR)" &
                                    " FROM DSDBA.DOCUMENT_ITEMS WHERE DOCUMENT_NO = @D ORDER BY ITEM_ID", "@D", strDoc))
                Assert.Equal({"K8COD|1|30|0|" & intItems(0), "K8COD|2|50|0|" & intItems(0), "K8HAKE|1|20|0|" & intItems(1)},
                             Values("SELECT ITEM_ID + '|' + CAST(SUBITEM_SEQ AS VARCHAR) + '|' + CAST(QUANTITY AS VARCHAR) + '|' + CAST(DELIVERED_QUANTITY AS VARCHAR)" &
                                    " + '|' + CAST(CONTRACT_ITEMID AS VARCHAR) FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE DOCUMENT_NO = @D ORDER BY ITEM_ID, SUBITEM_SEQ", "@D", strDoc))
            Next

            ' Onto an existing contract: it keeps its document number and status, its items are replaced
            Dim intDoc2 As Integer = NextDocNo()
            ' Copying onto 0K7002 keeps its number and document number, but its progress becomes
            ' the source's "SR" and its product 79 item is replaced by 71 and 72.
            NewHeader("0K7002", "IE", intDoc2)
            NewItem("0K7002", 79)
            Using da As New DialogAnswerer()
                Dim strTarget As String = clsUpdates.CopyContract(mdl, C, "0K7002", True)
                Assert.Empty(da.Seen)
                Assert.Equal("0K7002", strTarget)
            End Using
            Assert.Equal("SR", Header("0K7002").Progress)
            Assert.Equal({"71", "72"}, Values("SELECT ProductID FROM PCSDBA.STA_CONTRACT_ITEMS WHERE ContractNumber = '0K7002' ORDER BY ContractItemID"))
            ' Each order of the target ends with the source's three sub-items.
            Assert.Equal({"SFPO" & intDoc2 & "|3", "SFSO" & intDoc2 & "|3"},
                         Values("SELECT D.DOCUMENT_NO + '|' + CAST((SELECT COUNT(*) FROM PCSDBA.D_DOCUMENT_SUBITEMS S WHERE S.DOCUMENT_NO = D.DOCUMENT_NO) AS VARCHAR)" &
                                " FROM DSDBA.DOCUMENTS D WHERE D.REFERENCE_1 = '0K7002' ORDER BY D.DOCUMENT_NO"))

            Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ' An unknown source gives "" and one message.
                Assert.Equal("", clsUpdates.CopyContract(mdl, "0K7999", , True))
                Assert.Contains("Could not retrieve contract to copy from.", da.Seen.Single())
            End Using
        Finally
            ' Only the lettered contract and the copy are dropped; the "0K" contracts sort below
            ' every lettered prefix and can stay.
            DropContracts("ZZK8999", strNew)
        End Try
    End Sub

    <Fact>
    Public Sub NewPartyReferencesGoToTheOtherDocumentsOfTheirSide()
        Const C As String = "0K8001"
        Dim strDocs As New Dictionary(Of String, String)
        ' One document per label, all with reference "OLD"; each tuple pairs a prototype with its
        ' label.
        For Each p In {Tuple.Create(2, "SFSO"), Tuple.Create(4, "SFDS"), Tuple.Create(14, "SFSI"), Tuple.Create(1, "SFPO"), Tuple.Create(3, "SFGR"), Tuple.Create(11, "SFPI")}
            strDocs(p.Item2) = NewDocument(p.Item1, p.Item2, NextDocNo(), C, "OLD")
        Next
        Dim h As clsSTAContractHeader = NewHeader(C)
        ' The second argument names the document type left out: "DS" keeps SFDS at "OLD", and ""
        ' lets the supplier reference reach SFPO, SFGR and SFPI.
        h.UpdateCustomerRef("NEWC", "DS")
        h.UpdateSupplierRef("NEWS", "")
        Dim fnRef = Function(strLabel As String) Values("SELECT REFERENCE FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO = @D", "@D", strDocs(strLabel)).Single()
        Assert.Equal({"NEWC", "OLD", "NEWC", "NEWS", "NEWS", "NEWS"}, {"SFSO", "SFDS", "SFSI", "SFPO", "SFGR", "SFPI"}.Select(fnRef).ToArray())
        ' With "GR" left out, SFPO and SFPI change to "GR2" while SFGR keeps "NEWS".
        h.UpdateSupplierRef("GR2", "GR")
        Assert.Equal({"GR2", "NEWS", "GR2"}, {"SFPO", "SFGR", "SFPI"}.Select(fnRef).ToArray())
    End Sub

    <Fact>
    Public Sub PartyDataForPrinting()
        Const C As String = "0K9001"
        Dim intCust, intSupp As Integer
        NewParties(intCust, intSupp)
        Dim h As clsSTAContractHeader = NewHeader(C, "NC", 0, intCust, intSupp)
        ' "SO" uses the customer and "PO" the supplier; name and address are joined by vbCr, or by
        ' '|' between name and address when the second argument is True.
        Assert.Equal("K8 Customer" & vbCr & "Quay 1" & vbCr & "Dock Road" & vbCr & "Hull" & vbCr & "Iceland", h.GetNameAndAddress("SO", False))
        Assert.Equal("K8 Customer|Quay 1" & vbCr & "Dock Road" & vbCr & "Hull" & vbCr & "Iceland", h.GetNameAndAddress("SO", True))
        Assert.Equal("K8 Supplier" & vbCr & "Reykjavik" & vbCr & "Iceland", h.GetNameAndAddress("PO", False))

        Dim strSupp As String = "x", strPrintName As String = "x", strMarks As String = "x", strRef As String = "x"
        ' Without a sales order the call returns False and resets the outputs from "x" to "", "N",
        ' "N" and "".
        Assert.False(clsSTAContractHeader.PopulateContractPrintVariables(mdl, C, strSupp, strPrintName, strMarks, strRef))
        Assert.Equal({"", "N", "N", ""}, {strSupp, strPrintName, strMarks, strRef})
        NewDocument(2, "SFSO", NextDocNo(), C, "CUST-PO-9")
        ' Once a sales order exists, the supplier name, the customer's two "Y" print flags and the
        ' order's reference come back.
        Assert.True(clsSTAContractHeader.PopulateContractPrintVariables(mdl, C, strSupp, strPrintName, strMarks, strRef))
        Assert.Equal({"K8 Supplier", "Y", "Y", "CUST-PO-9"}, {strSupp, strPrintName, strMarks, strRef})

        ' "S" gives the customer ID and "P" the supplier ID; an unknown contract gives 0.
        Assert.Equal(intCust, clsSTAContractHeader.GetCompanyID(mdl, C, "S"))
        Assert.Equal(intSupp, clsSTAContractHeader.GetCompanyID(mdl, C, "P"))
        Assert.Equal(0, clsSTAContractHeader.GetCompanyID(mdl, "0K9999", "S"))
        ' A contract saved with no supplier stores NULL, which reads as 0.
        NewHeader("0K9002", "NC", 0, intCust)
        Assert.Equal(0, clsSTAContractHeader.GetCompanyID(mdl, "0K9002", "P"))
    End Sub

    <Fact>
    Public Sub RedundantEstimateLinesGoOnceEveryItemHasAProduct()
        Const C As String = "0KA001"
        Dim intDoc As Integer = NextDocNo()
        Dim h As clsSTAContractHeader = NewHeader(C, "IE", intDoc)
        NewItem(C, 81)
        ' This item's product is 0, so not every item has a product yet.
        Dim intItem2 As Integer = NewItem(C, 0)
        Dim strSO As String = NewDocument(2, "SFSO", intDoc, C)
        Dim strPO As String = NewDocument(1, "SFPO", intDoc, C)
        For Each strDoc In {strSO, strPO}
            NewLine(strDoc, "Estimate", 0, 50, 20, 30)
            NewLine(strDoc, "K8COD", 0, 10, 10)
        Next
        Dim strLines As String = "SELECT DOCUMENT_NO + '/' + ITEM_ID FROM DSDBA.DOCUMENT_ITEMS WHERE DOCUMENT_NO IN (@S, @P) ORDER BY DOCUMENT_NO, ITEM_ID"
        Dim strSubs As String = "SELECT COUNT(*) FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE DOCUMENT_NO IN (@S, @P) AND ITEM_ID = @I"

        Dim intCount As Integer = -1
        ' With a productless item both calls succeed but all four lines stay; intCount comes back
        ' as 1.
        Assert.True(h.DeleteRedundantEstimateItems(intCount))
        Assert.Equal(1, intCount)
        Assert.Equal(4, Values(strLines, "@S", strSO, "@P", strPO).Length)
        Assert.True(h.DeleteRedundantEstimateSubItems(intCount))
        Assert.Equal(4, Values(strLines, "@S", strSO, "@P", strPO).Length)

        ' Giving the second item product 82 leaves every item with a product, so the estimate
        ' lines now count as redundant.
        Dim ci As New clsSTAContractItem With {.ConnectString = mdl.ConnectString, .ContractItemID = intItem2}
        Assert.True(ci.Retrieve())
        ci.ProductID = 82
        Assert.Equal(intItem2, ci.Save())
        ' Lines only: the sub-items stay
        Assert.True(h.DeleteRedundantEstimateSubItems(intCount))
        Assert.Equal(0, intCount)
        Assert.Equal({strPO & "/K8COD", strSO & "/K8COD"}, Values(strLines, "@S", strSO, "@P", strPO))
        Assert.Equal({"4"}, Values(strSubs, "@S", strSO, "@P", strPO, "@I", "Estimate"))
        ' Lines and sub-items
        For Each strDoc In {strSO, strPO}
            NewLine(strDoc, "Estimate", 0, 50, 20, 30)
        Next
        ' The Items variant removes the re-added Estimate lines together with all Estimate
        ' sub-items, while K8COD keeps its two.
        Assert.True(h.DeleteRedundantEstimateItems(intCount))
        Assert.Equal({strPO & "/K8COD", strSO & "/K8COD"}, Values(strLines, "@S", strSO, "@P", strPO))
        Assert.Equal({"0"}, Values(strSubs, "@S", strSO, "@P", strPO, "@I", "Estimate"))
        Assert.Equal({"2"}, Values(strSubs, "@S", strSO, "@P", strPO, "@I", "K8COD"))

        ' The "[Count]" sub-item of the sales estimate and its purchase twin
        Dim intEst As Integer = NextDocNo()
        Dim strES As String = NewDocument(19, "SFES", intEst, C)
        Dim strEP As String = NewDocument(18, "SFEP", intEst, C)
        For Each strDoc In {strES, strEP}
            NewLine(strDoc, "Estimate", 0, 50, 50)
            NewSubItem(strDoc, "Estimate", 2, 0, "[Count]")
        Next
        ' Called on the sales estimate only, it removes both "[Count]" sub-items and returns 2,
        ' leaving each "Size 1"; a second call finds none and returns 0.
        Assert.Equal(2, clsUpdates.DeleteSubItemsShowingCount(mdl, strES))
        Assert.Equal({"Size 1", "Size 1"}, Values("SELECT DESCRIPTION FROM PCSDBA.D_DOCUMENT_SUBITEMS WHERE DOCUMENT_NO IN (@S, @P)", "@S", strES, "@P", strEP))
        Assert.Equal(0, clsUpdates.DeleteSubItemsShowingCount(mdl, strES))
    End Sub

    <Fact>
    Public Sub ContractItemsSaveRetrieveDeleteAndLookUp()
        Const C As String = "0KD001"
        NewHeader(C)
        ' A contract without items gives the array {-1} and first ID 0.
        Assert.Equal({-1}, clsLookups.GetContractItemArray(mdl, C))
        Assert.Equal(0, clsLookups.GetFirstContractItemID(mdl, C))

        Dim ci As New clsSTAContractItem With {.ConnectString = mdl.ConnectString, .ContractNumber = C, .ProductID = 91, .PackingAdditional = "10x1kg",
            .F1 = 1.5, .AsPercent = 1, .About = "About", .ItemQty = 100, .SalePriceBase = "USD", .SalePricePer = 3}
        Dim intID1 As Integer = ci.Save()
        Assert.True(intID1 > 0, ci.ErrorMessage)
        ci.ItemQty = 120
        ' A second Save of the same object updates its row and returns the same ID.
        Assert.Equal(intID1, ci.Save())
        Dim ci2 As New clsSTAContractItem With {.ConnectString = mdl.ConnectString, .ContractItemID = intID1}
        Assert.True(ci2.Retrieve(), ci2.ErrorMessage)
        Assert.Equal({C, "91", "10x1kg", "1", "About", "120", "USD", "3"},
                     {ci2.ContractNumber, CStr(ci2.ProductID), ci2.PackingAdditional, CStr(ci2.AsPercent), ci2.About, CStr(ci2.ItemQty), ci2.SalePriceBase, CStr(ci2.SalePricePer)})
        Assert.Equal(1.5, ci2.F1)
        Dim intID2 As Integer = NewItem(C, 92)
        Dim intID3 As Integer = NewItem(C, 91)
        Assert.Equal({intID1, intID2, intID3}, clsLookups.GetContractItemArray(mdl, C))
        Assert.Equal(intID1, clsLookups.GetFirstContractItemID(mdl, C))
        ' The sequence is the item's place among the contract's items of the same product, counted
        ' from 0: the two product 91 items give 0 and 1, the only 92 item 0.
        Assert.Equal(0, clsLookups.GetSequenceFromContractItem(mdl, C, 91, intID1))
        Assert.Equal(1, clsLookups.GetSequenceFromContractItem(mdl, C, 91, intID3))
        Assert.Equal(0, clsLookups.GetSequenceFromContractItem(mdl, C, 92, intID2))

        ' After the first item is deleted, the array and the first ID start at intID2.
        Assert.True(ci2.Delete())
        Dim ciGone As New clsSTAContractItem With {.ConnectString = mdl.ConnectString, .ContractItemID = intID1}
        Assert.False(ciGone.Retrieve())
        Assert.Equal({intID2, intID3}, clsLookups.GetContractItemArray(mdl, C))
        Assert.Equal(intID2, clsLookups.GetFirstContractItemID(mdl, C))

        Dim blnOK As Boolean = False
        Dim h As New clsSTAContractHeader With {.ConnectString = mdl.ConnectString, .ContractNumber = C}
        ' DeleteContractItems returns the number removed (2, then 0) and sets blnOK True both
        ' times.
        Assert.Equal(2, h.DeleteContractItems(blnOK))
        Assert.True(blnOK)
        Assert.Equal({-1}, clsLookups.GetContractItemArray(mdl, C))
        Assert.Equal(0, h.DeleteContractItems(blnOK))
        Assert.True(blnOK)

        ' An item without ContractNumber is not saved: Save returns 0 and ErrorMessage names the
        ' field.
        Dim ciEmpty As New clsSTAContractItem With {.ConnectString = mdl.ConnectString, .ProductID = 91}
        Assert.Equal(0, ciEmpty.Save())
        Assert.Contains("ContractNumber", ciEmpty.ErrorMessage)
    End Sub

End Class
