Imports System.Globalization

''' <summary>
''' Surcharge rows, a contract's and an invoice's surcharges, the invoice P&amp;L, the surcharge SQL and
''' lists, and the surcharge control, through clsSurcharges, the clsSTASurcharge* classes and ucSurcharges
''' against the SQL Server stand-in.
''' </summary>
<Collection("Database")>
Public Class SurchargeTests

    ''' <summary>
    ''' Logon built from the shared fixture; each test instance gets its own, and every helper below
    ''' sends its SQL through it.
    ''' </summary>
    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon
    ''' <summary>
    ''' Shared, so it keeps counting across the separate instances created for each test. Contract,
    ''' Doc and Estimate take the next value from it, which gives each test fresh contract and
    ''' document numbers in the shared database. The tests of this collection run one at a time, so
    ''' the unguarded increments do not collide.
    ''' </summary>
    Private Shared mintNext As Integer = 1200000

    ''' <summary>
    ''' The collection fixture is passed in, so all tests here log on to the same running database
    ''' process.
    ''' </summary>
    Public Sub New(fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    Private Function Scalar(strSql As String, ParamArray values() As Object) As Object
        Return TestSetup.Scalar(mdl, strSql, values)
    End Function

    ''' <summary>The rows of a query as "a:b|c:d" (numbers in invariant form).</summary>
    Private Function Rows(strSql As String, ParamArray values() As Object) As String
        ' Convert.ToString with the invariant culture writes 12.34 rather than 12,34 whatever the
        ' machine's culture. A database null becomes an empty string, so a row with two null
        ' columns reads as "MARI::".
        Dim dt As DataTable = TestSetup.Query(mdl, strSql, values)
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray.Select(Function(o) Convert.ToString(o, CultureInfo.InvariantCulture)))))
    End Function

    Private Function NewId(strTable As String, strIdColumn As String, strColumns As String, ParamArray values() As Object) As Integer
        Scalar("INSERT INTO " & strTable & " (" & strColumns & ") VALUES (" & String.Join(", ", Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)) & ")", values)
        Return CInt(Scalar("SELECT MAX(" & strIdColumn & ") FROM " & strTable))
    End Function

    ''' <summary>
    ''' Inserts a DSDBA.DOCUMENTS row numbered label &amp; number and returns that document number.
    ''' When intNo is 0 the next counter value is used, so "SFSO" gives e.g. "SFSO1200001". Every
    ''' document gets company 'SEA', status 'UA' and exchange rate 1.25; REFERENCE_1 holds the
    ''' contract number.
    ''' </summary>
    Private Function Doc(strLabel As String, strType As String, strContract As String, dblValue As Double,
                         Optional strCurrency As String = "USD", Optional strRef2 As String = "", Optional strRef6 As String = "",
                         Optional intNo As Integer = 0) As String
        ' An explicit intNo lets Estimate give its sales and purchase documents the same number.
        If intNo = 0 Then
            mintNext += 1
            intNo = mintNext
        End If
        Scalar("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE, DOCUMENT_DATE, STATUS, INVOICE_STATUS, REFERENCE_1, REFERENCE_2, REFERENCE_6," &
               " DOCUMENT_CURRENCY, EXCHANGE_RATE, DOCUMENT_NET_VALUE) VALUES ('SEA', @p0, @p1, @p2, 'UA', 'UA', @p3, @p4, @p5, @p6, 1.25, @p7)",
               strLabel & intNo, strType, New Date(2026, 1, 5), strContract, strRef2, strRef6, strCurrency, dblValue)
        Return strLabel & intNo
    End Function

    ''' <summary>
    ''' AlwaysCreditInsure is stored as 1 or 0 and the company is always active. objAgent is the id
    ''' of another company row, or Nothing for none.
    ''' </summary>
    Private Function Company(intCountry As Integer, blnBank As Boolean, dblBulkLC As Double, blnAlwaysInsure As Boolean,
                             objAgent As Object, dblCommission As Double) As Integer
        Return NewId("PCSDBA.STA_COMPANIES", "CompanyID", "CompanyName, Country, BankCollection, BulkLC, AlwaysCreditInsure, AgentID, Commission, Active",
                     "Surcharge test company", intCountry, blnBank, dblBulkLC, If(blnAlwaysInsure, 1, 0), objAgent, dblCommission, 1)
    End Function

    ''' <summary>
    ''' A contract with its SO (net 900) and PO (net 800) in strCurrency, a customer in strCountry (credit insurance
    ''' 0.25) and the customer's shipping terms strTerm.
    ''' </summary>
    Private Function Contract(strCountry As String, strTerm As String, Optional strCPDays As String = "",
                              Optional blnBank As Boolean = False, Optional dblBulkLC As Double = 0, Optional blnAlwaysInsure As Boolean = False,
                              Optional dblCustAgent As Double = 0, Optional dblSuppAgent As Double = 0,
                              Optional strCurrency As String = "USD", Optional strPrefix As String = "SX") As String
        ' The contract number uses the same counter as documents, so the prefix and number never
        ' repeat within a run.
        mintNext += 1
        Dim strContract As String = strPrefix & mintNext
        ' A new country row per contract, with LC, Duty and Commission at 0 and credit insurance
        ' 0.25. The country name need not be unique, so "UK" and "USA" can be inserted by several
        ' tests.
        Dim intCountry As Integer = NewId("PCSDBA.STA_COUNTRIES", "CountryID", "CountryName, LC, Duty, Commission, CreditInsurance, Active", strCountry, 0, 0, 0, 0.25, 1)
        ' The inner Company call creates the customer's agent first, carrying the agent commission
        ' dblCustAgent; its id becomes the customer's AgentID. The customer is the only party
        ' placed in the contract's country.
        Dim intCustomer As Integer = Company(intCountry, blnBank, dblBulkLC, blnAlwaysInsure, Company(0, False, 0, False, Nothing, dblCustAgent), 0)
        ' The supplier has country 0 and its own agent company, which carries dblSuppAgent.
        Dim intSupplier As Integer = Company(0, False, 0, False, Company(0, False, 0, False, Nothing, dblSuppAgent), 0)
        ' The shipping term's code and name are both strTerm, e.g. "CIF"; its id is stored on the
        ' SO and looked up again by Invoice.
        Dim intTerm As Integer = NewId("PCSDBA.STA_SHIPPINGTERMS", "ShippingTermID", "ShippingTermCode, ShippingTerm, StandardCode, Active", strTerm, strTerm, 0, 1)
        Scalar("INSERT INTO PCSDBA.STA_CONTRACT_HEADERS (ContractNumber, SupplierID, CustomerID, ShippingComplete, ClaimsComplete, WasCancelled, CashContract, Viewed)" &
               " VALUES (@p0, @p1, @p2, 0, 0, 0, 0, 0)", strContract, intSupplier, intCustomer)
        ' The SO keeps the term id in REFERENCE_2 and the credit-days text in REFERENCE_6, so a
        ' non-numeric value such as "abc" is stored as given.
        Doc("SFSO", "SO", strContract, 900, strCurrency, intTerm.ToString(), strCPDays)
        Doc("SFPO", "PO", strContract, 800, strCurrency)
        Return strContract
    End Function

    ''' <summary>A sales invoice of the contract (net 5000, rate 1.25) with its STA_INVOICES row; returns its number.</summary>
    Private Function Invoice(strContract As String, Optional dblSupplierPaid As Double = 2500, Optional objDateSupplierPaid As Object = Nothing) As String
        ' The invoice copies the SO's term and currency, so a contract made in "XIN" gets an
        ' invoice in "XIN".
        Dim strTerm As String = CStr(Scalar("SELECT REFERENCE_2 FROM DSDBA.DOCUMENTS WHERE REFERENCE_1 = @p0 AND DOCUMENT_TYPE = 'SO'", strContract))
        Dim strCurrency As String = CStr(Scalar("SELECT DOCUMENT_CURRENCY FROM DSDBA.DOCUMENTS WHERE REFERENCE_1 = @p0 AND DOCUMENT_TYPE = 'SO'", strContract))
        ' Every invoice has net value 5000 at rate 1.25 (from Doc), the base for the percentages
        ' asserted in the P&L and control tests.
        Dim strInvoice As String = Doc("SFSI", "SI", strContract, 5000, strCurrency, strTerm)
        ' The STA_INVOICES row has container 'CONT1', supplier payment dblSupplierPaid (2500
        ' unless given), and EstimateApplied 0. The EstimateApplied flag is set to 1 later in the
        ' estimate test.
        Scalar("INSERT INTO PCSDBA.STA_INVOICES (InvoiceNumber, ContractNumber, ContainerNumber, AmountSupplierPaid, DateSupplierPaid, ManuallyRaised, EstimateApplied)" &
               " VALUES (@p0, @p1, 'CONT1', @p2, @p3, 0, 0)", strInvoice, strContract, dblSupplierPaid, objDateSupplierPaid)
        Return strInvoice
    End Function

    ''' <summary>
    ''' Looks up the STA_INVOICES identity of an invoice number, which CreateInvoiceSurcharges takes
    ''' as its first argument.
    ''' </summary>
    Private Function InvoiceID(strInvoice As String) As Integer
        Return CInt(Scalar("SELECT InvoiceID FROM PCSDBA.STA_INVOICES WHERE InvoiceNumber = @p0", strInvoice))
    End Function

    ''' <summary>The contract's estimate pair SFES/SFEP (nets 1000/800, rate 1.25), cross-referenced to its SO.</summary>
    Private Function Estimate(strContract As String) As String
        ' One counter value is shared by SFES and SFEP, so the pair reads e.g. SFES1200009 /
        ' SFEP1200009. Their REFERENCE_1 stays empty; the link to the contract goes through
        ' DOCUMENT_XREF instead.
        mintNext += 1
        Dim strES As String = Doc("SFES", "SO", "", 1000, intNo:=mintNext)
        Doc("SFEP", "PO", "", 800, intNo:=mintNext)
        Dim strSO As String = CStr(Scalar("SELECT DOCUMENT_NO FROM DSDBA.DOCUMENTS WHERE REFERENCE_1 = @p0 AND DOCUMENT_TYPE = 'SO'", strContract))
        ' One above the highest match number in the table (1 when it is empty), so the two
        ' cross-reference rows below form a new group of their own.
        Dim intMatch As Integer = CInt(Scalar("SELECT ISNULL(MAX(MATCH_NO), 0) + 1 FROM DSDBA.DOCUMENT_XREF"))
        ' The SO is entered with type 'CT' and the estimate with 'CE' under the same match number;
        ' this pair is what ties the estimate to the contract.
        Scalar("INSERT INTO DSDBA.DOCUMENT_XREF (DOCUMENT_NO, MATCH_NO, DOCUMENT_TYPE) VALUES (@p0, @p1, 'CT')", strSO, intMatch)
        Scalar("INSERT INTO DSDBA.DOCUMENT_XREF (DOCUMENT_NO, MATCH_NO, DOCUMENT_TYPE) VALUES (@p0, @p1, 'CE')", strES, intMatch)
        Return strES
    End Function

    ''' <summary>
    ''' Splits the document number into its four-letter label and its numeric part. Mid is 1-based,
    ''' so "SFSI1200005" gives "SFSI" and 1200005. This relies on every label used here being four
    ''' characters long.
    ''' </summary>
    Private Sub DocSurcharge(strDocNo As String, strCode As String, dblPercentage As Double, dblValue As Double, Optional strDetail As String = Nothing)
        Scalar("INSERT INTO PCSDBA.D_DOCUMENT_SURCHARGES (COMPANY, DOCUMENT_LABEL, DOCUMENT_NO, SURCHARGE_CODE, SURCHARGE_REPLICA_SEQ, SURCHARGE_PERCENTAGE," &
               " SURCHARGE_VALUE, SURCHARGE_DETAIL) VALUES ('SEA', @p0, @p1, @p2, 0, @p3, @p4, @p5)", Left(strDocNo, 4), CInt(Mid(strDocNo, 5)), strCode, dblPercentage, dblValue, strDetail)
    End Sub

    ''' <summary>
    ''' Percentage and value are Objects so a test can pass Nothing, as the zero-value and BANKP
    ''' rows do.
    ''' </summary>
    Private Sub ContractSurcharge(strContract As String, strCode As String, objPercentage As Object, objValue As Object)
        Scalar("INSERT INTO PCSDBA.STA_SURCHARGES_CONTRACT (ContractNumber, SURCHARGE_CODE, SURCHARGE_PERCENTAGE, SURCHARGE_VALUE) VALUES (@p0, @p1, @p2, @p3)",
               strContract, strCode, objPercentage, objValue)
    End Sub

    ''' <summary>
    ''' An actual (P&amp;L) value of one surcharge for one invoice of the contract; blnLocked marks
    ''' it as one the P&amp;L calculation must keep.
    ''' </summary>
    Private Sub ActualSurcharge(strContract As String, strInvoice As String, strCode As String, dblValue As Double, Optional blnLocked As Boolean = False)
        Scalar("INSERT INTO PCSDBA.STA_SURCHARGES_ACTUAL (ContractNumber, InvoiceNumber, SURCHARGE_CODE, ACTUAL_VALUE, SURCHARGE_LOCKED) VALUES (@p0, @p1, @p2, @p3, @p4)",
               strContract, strInvoice, strCode, dblValue, blnLocked)
    End Sub

    ''' <summary>
    ''' An empty InvoiceNo is the default for contract-only work.
    ''' </summary>
    Private Function Surcharges(strContract As String, Optional strInvoice As String = "") As clsSurcharges
        Return New clsSurcharges With {.DatabaseLogon = mdl, .ContractNo = strContract, .InvoiceNo = strInvoice}
    End Function

    ''' <summary>
    ''' Runs the SQL text exactly as a query builder returns it, with no parameters, through a plain
    ''' adapter on the logon's connection string. Returns the SURCHARGE_CODE column joined by commas
    ''' in the query's own order, which the asserts depend on.
    ''' </summary>
    Private Function Codes(strSql As String) As String
        Dim dt As New DataTable
        Call New SqlDataAdapter(strSql, mdl.ConnectString).Fill(dt)
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SURCHARGE_CODE"))))
    End Function

    <Fact>
    Public Sub SurchargeRowsSaveRetrieveDelete()
        ' Save returns the surcharge code on success. The second Save of the same code overwrites
        ' the value, which the Retrieve below shows as 2.5.
        Dim sd As New clsSTASurchargeDefault With {.ConnectString = mdl.ConnectString, .SurchargeCode = "H1DEF", .DefaultValue = 1.5}
        Assert.Equal("H1DEF", sd.Save())
        sd.DefaultValue = 2.5
        Assert.Equal("H1DEF", sd.Save())
        Dim sd2 As New clsSTASurchargeDefault With {.ConnectString = mdl.ConnectString, .SurchargeCode = "H1DEF"}
        Assert.True(sd2.Retrieve())
        Assert.Equal(2.5, sd2.DefaultValue)
        ' Delete returns the number of rows removed, so 1 here; the Retrieve after it finds
        ' nothing.
        Assert.Equal(1, sd2.Delete())
        Assert.False(sd2.Retrieve())
        ' An empty code is not saved, and Save returns "" instead of the code.
        Assert.Equal("", New clsSTASurchargeDefault With {.ConnectString = mdl.ConnectString, .SurchargeCode = ""}.Save())

        ' Only the percentage is set at first. The second Save adds the value 40 to the same row,
        ' and Retrieve then reads back both numbers.
        Dim sc As New clsSTASurchargeContract With {.ConnectString = mdl.ConnectString, .ContractNumber = "H1CON", .SurchargeCode = "LEV", .SurchargePercentage = 2.5}
        Assert.Equal("H1CON", sc.Save())
        sc.SurchargeValue = 40
        Assert.Equal("H1CON", sc.Save())
        Dim sc2 As New clsSTASurchargeContract With {.ConnectString = mdl.ConnectString, .ContractNumber = "H1CON", .SurchargeCode = "LEV"}
        Assert.True(sc2.Retrieve())
        Assert.Equal({2.5, 40.0}, {sc2.SurchargePercentage, sc2.SurchargeValue})
        Assert.Equal(1, sc2.Delete())
        Assert.False(sc2.Retrieve())

        Dim sa As New clsSTASurchargeActual With {.ConnectString = mdl.ConnectString, .ContractNumber = "H1CON", .InvoiceNumber = "SFSI1", .SurchargeCode = "INT",
                                                  .ActualValue = 12.34, .SurchargeLocked = True}
        ' Unlike the other two row classes, this Save returns a row count, not a key.
        Assert.Equal(1, sa.Save())
        Dim sa2 As New clsSTASurchargeActual With {.ConnectString = mdl.ConnectString, .ContractNumber = "H1CON", .InvoiceNumber = "SFSI1", .SurchargeCode = "INT"}
        Assert.True(sa2.Retrieve())
        Assert.Equal(12.34, sa2.ActualValue)
        Assert.True(sa2.SurchargeLocked)
        sa2.SurchargeLocked = False
        Assert.Equal(1, sa2.Save())
        ' Read straight from the table to confirm the unlocking reached the database, not just the
        ' object.
        Assert.Equal("12.34:False", Rows("SELECT ACTUAL_VALUE, SURCHARGE_LOCKED FROM PCSDBA.STA_SURCHARGES_ACTUAL WHERE ContractNumber = 'H1CON'"))
        Assert.Equal(1, sa2.Delete())
        Assert.False(sa2.Retrieve())
        ' No InvoiceNumber: Save returns 0 and names the missing field in ErrorMessage.
        Dim saNoInvoice As New clsSTASurchargeActual With {.ConnectString = mdl.ConnectString, .ContractNumber = "H1CON", .SurchargeCode = "INT"}
        Assert.Equal(0, saNoInvoice.Save())
        Assert.Contains("InvoiceNumber", saNoInvoice.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ContractSurchargesFromTheDefaults()
        ' Seeds the default of each contract-level code this test relies on. The defaults stay in
        ' the shared database; BANKV 25 and BANKF 15 turn up in the expectations below.
        For Each d In {Tuple.Create("LEV", 2.5), Tuple.Create("CRED", 0.5), Tuple.Create("LOC", 0.75), Tuple.Create("MARI", 0.2), Tuple.Create("USMARI", 0.3),
                       Tuple.Create("BANKV", 25.0), Tuple.Create("BANKF", 15.0), Tuple.Create("SPC", 9.0), Tuple.Create("CPC", 9.0), Tuple.Create("REJ", 0.0)}
            Assert.Equal(d.Item1, New clsSTASurchargeDefault With {.ConnectString = mdl.ConnectString, .SurchargeCode = d.Item1, .DefaultValue = d.Item2}.Save())
        Next
        Dim dt As New DataTable
        ' Asked for one code, the defaults query returns a single row of code, name, application,
        ' level and default value.
        Call New SqlDataAdapter(Surcharges("").GetDefaultSurchargesQuery("LEV"), mdl.ConnectString).Fill(dt)
        Assert.Equal("LEV|Levy|PS|C|2.5", String.Join("|", dt.Rows.Cast(Of DataRow).Single().ItemArray))
        ' Intersect ignores any other codes in the default list, so this checks only that all ten
        ' seeded codes are present.
        Assert.Equal(10, Codes(Surcharges("").GetDefaultSurchargesQuery()).Split(","c).Intersect({"LEV", "CRED", "REJ", "LOC", "MARI", "USMARI", "BANKV", "BANKF", "SPC", "CPC"}).Count())
        Const strSql As String = "SELECT SURCHARGE_CODE, ISNULL(SURCHARGE_PERCENTAGE, 0), ISNULL(SURCHARGE_VALUE, 0) FROM PCSDBA.STA_SURCHARGES_CONTRACT WHERE ContractNumber = @p0" &
                                 " AND SURCHARGE_CODE IN ('LEV', 'CRED', 'LOC', 'MARI', 'USMARI', 'BANKV', 'BANKF', 'SPC', 'CPC', 'REJ') ORDER BY SURCHARGE_CODE"

        ' UK customer, CIF, credit days, bank collection, bulk LC, agents on both sides; BANKF already agreed.
        Dim strUK As String = Contract("UK", "CIF", "30", True, 1, False, 1.5, 2)
        ' s is reassigned to the USA contract further down; the deletion checks at the end of this
        ' test act on that second contract.
        Dim s As clsSurcharges = Surcharges(strUK)
        ' Nothing exists before creation, even when rows without a value are counted (argument
        ' False).
        Assert.False(s.ContractSurchargesExist(False))
        ' BANKF agreed up front at 99 stays 99 after creation, where the default would have been
        ' 15.
        ContractSurcharge(strUK, "BANKF", 0, 99)
        Using da As New DialogAnswerer()
            Assert.True(s.CreateContractSurcharges())
        End Using
        ' CPC 1.5 and SPC 2 equal the customer's and supplier's agent commissions, and LOC 1
        ' equals the bulk LC. CRED 0.75 equals the default 0.5 plus the country's 0.25. MARI
        ' belongs to this CIF contract, while USMARI, REJ and BANKP are absent.
        Assert.Equal("BANKF:0:99|BANKV:0:25|CPC:1.5:0|CRED:0.75:0|LEV:2.5:0|LOC:1:0|MARI:0.2:0|SPC:2:0", Rows(strSql, strUK))

        ' USA customer, delivered terms, no credit days but always insured, no bank collection, no agents.
        Dim strUSA As String = Contract("USA", "DDP", "abc", False, 0, True)
        s = Surcharges(strUSA)
        Using da As New DialogAnswerer()
            Assert.True(s.CreateContractSurcharges())
        End Using
        ' With no agents there is no CPC or SPC; LOC takes the default 0.75 and BANKF the default
        ' 15; USMARI replaces MARI.
        Assert.Equal("BANKF:0:15|CRED:0.75:0|LOC:0.75:0|USMARI:0.3:0", Rows(strSql, strUSA))
        Assert.True(s.ContractSurchargesExist(True))

        ' No customer: nothing can be worked out, and the caller is told so.
        Dim strNoCustomer As String = Contract("UK", "CIF")
        ' Clearing CustomerID leaves no customer, country or agents to derive values from.
        Scalar("UPDATE PCSDBA.STA_CONTRACT_HEADERS SET CustomerID = NULL WHERE ContractNumber = @p0", strNoCustomer)
        Assert.False(Surcharges(strNoCustomer).CreateContractSurcharges())
        Assert.Equal("", Rows(strSql, strNoCustomer))

        ' Rows without a value count only when asked for; deletion clears the contract's rows alone.
        Dim strZero As String = Contract("UK", "FOB")
        ' LEV with percentage 0 and no value is counted only when the check is told to include
        ' such rows (argument False).
        ContractSurcharge(strZero, "LEV", 0, Nothing)
        Assert.False(Surcharges(strZero).ContractSurchargesExist(True))
        Assert.True(Surcharges(strZero).ContractSurchargesExist(False))
        ' s now belongs to the USA contract. Its rows go, while the UK contract's rows remain.
        Assert.True(s.DeleteContractSurcharges())
        Assert.False(s.ContractSurchargesExist(False))
        Assert.True(Surcharges(strUK).ContractSurchargesExist(False))
    End Sub

    <Fact>
    Public Sub InvoiceSurchargesFromTheEstimate()
        Dim strContract As String = Contract("Ruritania", "CIF")
        Dim strES As String = Estimate(strContract)
        ' Of the four estimate rows, only CREDI ends up on the invoice. LCI carries neither a
        ' percentage nor a value.
        DocSurcharge(strES, "CREDI", 1.5, 0)
        DocSurcharge(strES, "LCI", 0, 0)
        DocSurcharge(strES, "INT", 0, 40)
        DocSurcharge(strES, "LEV", 2, 0)
        Dim strInvoice As String = Invoice(strContract)
        Dim s As clsSurcharges = Surcharges(strContract, strInvoice)
        ' GetInvoiceSurcharges returns Nothing, not an empty DataSet, while the invoice has no
        ' rows.
        Assert.Null(s.GetInvoiceSurcharges())
        Using da As New DialogAnswerer()
            ' The empty Seen list shows the creation ran without any message box.
            Assert.True(s.CreateInvoiceSurcharges(InvoiceID(strInvoice), "", True))
            Assert.Empty(da.Seen)
        End Using
        Const strSql As String = "SELECT SURCHARGE_CODE, SURCHARGE_PERCENTAGE, SURCHARGE_VALUE FROM PCSDBA.D_DOCUMENT_SURCHARGES" &
                                 " WHERE DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = @p0 ORDER BY SURCHARGE_CODE"
        Assert.Equal("CREDI:1.5:0", Rows(strSql, strInvoice))
        Dim ds As DataSet = s.GetInvoiceSurcharges()
        ' The returned DataSet carries the surcharge's name and application from the master data,
        ' not just the code.
        Assert.Equal("CREDI|Credit Insurance (Inv)|PS", String.Join("|", ds.Tables(0).Rows(0)("SURCHARGE_CODE"), ds.Tables(0).Rows(0)("SURCHARGE_NAME"), ds.Tables(0).Rows(0)("SURCHARGE_APPLICATION")))

        ' Surcharges already there, an invoice already costed, a later invoice: nothing is added.
        Assert.False(s.CreateInvoiceSurcharges(InvoiceID(strInvoice), "", True))
        Dim strLater As String = Invoice(strContract)
        ' The second invoice of the same contract gets nothing from the estimate.
        Assert.False(Surcharges(strContract, strLater).CreateInvoiceSurcharges(InvoiceID(strLater), "", True))
        Assert.Equal("", Rows(strSql, strLater))
        ' Once the invoice is marked as having had the estimate applied, a changed estimate
        ' percentage (2) is not copied on a normal call.
        Scalar("UPDATE PCSDBA.STA_INVOICES SET EstimateApplied = 1 WHERE InvoiceNumber = @p0", strInvoice)
        Scalar("UPDATE PCSDBA.D_DOCUMENT_SURCHARGES SET SURCHARGE_PERCENTAGE = 2 WHERE SURCHARGE_CODE = 'CREDI' AND DOCUMENT_NO = @p0", CInt(Mid(strES, 5)))
        Assert.False(s.CreateInvoiceSurcharges(InvoiceID(strInvoice), "", True))
        ' An administrator's re-creation replaces the invoice-level rows.
        Assert.True(s.CreateInvoiceSurcharges(InvoiceID(strInvoice), "", True, True))
        Assert.Equal("CREDI:2:0", Rows(strSql, strInvoice))
        ' Deletion takes the invoice-level rows alone.
        DocSurcharge(strInvoice, "CUP", 0, 5)
        Assert.Equal("CUP", CStr(s.GetInvoiceSurcharges("CU").Tables(0).Rows.Cast(Of DataRow).Single()("SURCHARGE_CODE")))
        Assert.True(s.DeleteInvoiceSurcharges())
        Assert.Equal("CUP:0:5", Rows(strSql, strInvoice))
        ' DeleteEstimateSurcharges works on EstimateNo, which must be set first; it clears every
        ' row of the SFES document.
        s.EstimateNo = strES
        Assert.True(s.DeleteEstimateSurcharges())
        Assert.Equal("", Rows(strSql, strES))

        ' A contract without an estimate: nothing to apply, and no error.
        Dim strBare As String = Contract("Ruritania", "CIF")
        Dim strBareInvoice As String = Invoice(strBare)
        Dim sBare As clsSurcharges = Surcharges(strBare, strBareInvoice)
        Using da As New DialogAnswerer()
            ' With no estimate linked, creation returns False, shows no message and leaves
            ' ErrorMessage empty, so callers can tell "nothing to do" apart from a failure.
            Assert.False(sBare.CreateInvoiceSurcharges(InvoiceID(strBareInvoice), "", True))
            Assert.Empty(da.Seen)
        End Using
        Assert.Equal("", sBare.ErrorMessage)
    End Sub

    <Fact>
    Public Sub PandLFromContractAndInvoiceSurcharges()
        ' Contract 1 (USD): bank collection, a line invoiced with sales claim and commission, contract surcharges, a group.
        Dim strContract As String = Contract("Ruritania", "CIF", blnBank:=True)
        Dim strInvoice As String = Invoice(strContract)
        Dim strSO As String = CStr(Scalar("SELECT DOCUMENT_NO FROM DSDBA.DOCUMENTS WHERE REFERENCE_1 = @p0 AND DOCUMENT_TYPE = 'SO'", strContract))
        ' The counter still holds the invoice's number, reused to name the goods-receipt and
        ' parent documents for the same line.
        Dim intItem As Integer = mintNext
        Dim strGR As String = "SFGR" & intItem
        ' The same line (100 units at net 50, claim 2, commission 0.5) goes on the invoice, an
        ' SFGR document and the SO. Only the invoice is given the SFDS parent below.
        For Each strDoc In {strInvoice, strGR, strSO}
            Scalar("INSERT INTO DSDBA.DOCUMENT_ITEMS (COMPANY, DOCUMENT_NO, ITEM_ID, REPLICA_ITEM_SEQ, CONTRACT_ITEMID, QUANTITY, OUTER_UOM, UOM_CODE, PRICE_PER_UOM_CODE," &
                   " INNER_QTY, INNER_CONV_FACTOR, PARENT_DOCUMENT_NO) VALUES ('SEA', @p0, 'FISH', 0, @p1, 100, '0003', '0003', '0003', 1, 1, @p2)", strDoc, intItem, "SFDS" & intItem)
            Scalar("INSERT INTO PCSDBA.D_DOCUMENT_SUBITEMS (COMPANY, DOCUMENT_NO, ITEM_ID, REPLICA_ITEM_SEQ, SUBITEM_SEQ, QUANTITY, DOCUMENT_NET_PRICE, DOCUMENT_CLAIM," &
                   " DOCUMENT_COMMISSION) VALUES ('SEA', @p0, 'FISH', 0, 1, 100, 50, 2, 0.5)", strDoc)
        Next
        Scalar("UPDATE DSDBA.DOCUMENTS SET PARENT_DOCUMENT_NO = @p0 WHERE DOCUMENT_NO = @p1", "SFDS" & intItem, strInvoice)
        ContractSurcharge(strContract, "BANKV", 0, 35)
        ' BANKP has only a percentage; its P&L value is asserted as 0.02 x 5000 = 100.
        ContractSurcharge(strContract, "BANKP", 0.02, Nothing)
        ContractSurcharge(strContract, "BANKF", 0, 10)
        ContractSurcharge(strContract, "CRED", 1, 0)
        ContractSurcharge(strContract, "REJ", 0.5, 0)
        ContractSurcharge(strContract, "LOC", 0.4, 0)
        ' CRED and REJ form group GINS, and the P&L stores them as one GINS actual row: 1% + 0.5%
        ' of 5000 = 50 + 25 = 75.
        Scalar("INSERT INTO PCSDBA.D_SURCHARGE_GROUPS (COMPANY, SURCHARGE_GROUP_CODE, SURCHARGE_CODE) VALUES ('SEA', 'GINS', 'CRED')")
        Scalar("INSERT INTO PCSDBA.D_SURCHARGE_GROUPS (COMPANY, SURCHARGE_GROUP_CODE, SURCHARGE_CODE) VALUES ('SEA', 'GINS', 'REJ')")
        ' LOC is locked at 7, so the contract's LOC 0.4% does not replace it.
        ActualSurcharge(strContract, strInvoice, "LOC", 7, True)
        ' CREDI 0.01 on the contract's estimate, applied to this first invoice: 0.01 x 5000 = 50.
        DocSurcharge(Estimate(strContract), "CREDI", 0.01, 0)
        Dim blnApplied As Boolean = False
        Dim s As clsSurcharges = Surcharges(strContract, strInvoice)
        Using da As New DialogAnswerer()
            ' blnApplied is passed by reference and comes back True because the estimate was
            ' applied during the calculation.
            Assert.True(s.CalculatePandLData(True, blnApplied))
            Assert.Empty(da.Seen)
        End Using
        Assert.True(blnApplied)
        Const strSql As String = "SELECT SURCHARGE_CODE, ACTUAL_VALUE FROM PCSDBA.STA_SURCHARGES_ACTUAL WHERE ContractNumber = @p0 ORDER BY SURCHARGE_CODE"
        ' Outlays from claim 2 and commission 0.5 on 100 kg; GINS = CRED 1% + REJ 0.5% of 5000; BANKP 0.02 x 5000; LOC stays
        ' locked; CREDI 0.01 x 5000 from the estimate, applied to this first invoice.
        Assert.Equal("BANKF:10|BANKP:100|BANKV:35|CCLM:-200|CREDI:50|CUP:50|GINS:75|LOC:7", Rows(strSql, strContract))
        Dim pd As New clsSTAInvoiceProfitData With {.ConnectString = mdl.ConnectString, .ContractNumber = strContract, .InvoiceNumber = strInvoice}
        Assert.True(pd.Retrieve())
        ' Goods and total are the invoice's 5000 and the supplier payment is the default 2500. The
        ' profit rate is 1.0 even though every document is stored at 1.25.
        Assert.Equal({5000.0, 5000.0, 2500.0, 1.0}, {pd.InvoiceValueGoods, pd.InvoiceValueTotal, pd.SupplierPaidValue, pd.ExchangeRate})
        Assert.Equal({"USD", "USD"}, {pd.ProfitCurrency, pd.SupplierCurrency})
        ' The calculation leaves a MARI contract row with null percentage and value, shown as
        ' "MARI::".
        Assert.Equal("MARI::", Rows("SELECT SURCHARGE_CODE, SURCHARGE_PERCENTAGE, SURCHARGE_VALUE FROM PCSDBA.STA_SURCHARGES_CONTRACT WHERE ContractNumber = @p0 AND SURCHARGE_CODE = 'MARI'", strContract))

        ' A locked group keeps its value when one of its rows changes.
        Scalar("UPDATE PCSDBA.STA_SURCHARGES_ACTUAL SET SURCHARGE_LOCKED = 1 WHERE ContractNumber = @p0 AND SURCHARGE_CODE = 'GINS'", strContract)
        ' With GINS locked, raising CRED to 2% (which would give 125) leaves GINS at 75.
        Scalar("UPDATE PCSDBA.STA_SURCHARGES_CONTRACT SET SURCHARGE_PERCENTAGE = 2 WHERE ContractNumber = @p0 AND SURCHARGE_CODE = 'CRED'", strContract)
        Assert.True(s.CalculatePandLData(False, blnApplied))
        Assert.Equal("GINS:75", Rows(strSql.Replace("ORDER BY", "AND SURCHARGE_CODE = 'GINS' ORDER BY"), strContract))

        ' DeleteActualSurcharges keeps the P&L-only outlays.
        Assert.True(s.DeleteActualSurcharges())
        ' CCLM, CUP and GINS survive; the rows taken from contract surcharges and the estimate are
        ' removed.
        Assert.Equal("CCLM:-200|CUP:50|GINS:75", Rows(strSql, strContract))

        ' Contract 2: interest on the supplier payment (36500 from 1 Jan to the 2 Mar due date, 5% then 8% from 31 Jan, 365 days).
        Scalar("INSERT INTO SQSDBA.M_CURRENCY (CURRENCY, TITLE) VALUES ('XIN', 'Interest test')")
        Scalar("INSERT INTO PCSDBA.STA_INTERESTRATEHISTORY (DateOfChange, Currency, NewRate) VALUES (@p0, 'XIN', 5)", New Date(2025, 12, 1))
        Scalar("INSERT INTO PCSDBA.STA_INTERESTRATEHISTORY (DateOfChange, Currency, NewRate) VALUES (@p0, 'XIN', 8)", New Date(2026, 1, 31))
        Try
            Dim strContract2 As String = Contract("Ruritania", "FOB", strCurrency:="XIN")
            ' 36500 paid to the supplier, with the supplier payment date set. The invoice gets a
            ' due date below, and interest runs between the two.
            Dim strInvoice2 As String = Invoice(strContract2, 36500, New Date(2026, 1, 1))
            Scalar("UPDATE DSDBA.DOCUMENTS SET DUE_DATE = @p0 WHERE DOCUMENT_NO = @p1", New Date(2026, 3, 2), strInvoice2)
            ContractSurcharge(strContract2, "BANKF", 0, 10)
            Dim s2 As clsSurcharges = Surcharges(strContract2, strInvoice2)
            Using da As New DialogAnswerer()
                Assert.True(s2.CalculatePandLData(False, blnApplied))
                Assert.Empty(da.Seen)
            End Using
            ' 390 = 30 days at 5% (36500 x 0.05 / 365 = 5 a day, 150) plus 30 days at 8% (8 a day,
            ' 240).
            Assert.Equal("BANKF:10|INT:390", Rows(strSql, strContract2))
            ' A locked interest row is kept on a new calculation.
            Scalar("UPDATE PCSDBA.STA_SURCHARGES_ACTUAL SET ACTUAL_VALUE = 3, SURCHARGE_LOCKED = 1 WHERE ContractNumber = @p0 AND SURCHARGE_CODE = 'INT'", strContract2)
            ' The locked value 3 is kept instead of 390 being worked out again.
            Assert.True(s2.CalculatePandLData(False, blnApplied))
            Assert.Equal("BANKF:10|INT:3", Rows(strSql, strContract2))
        Finally
            Scalar("DELETE FROM SQSDBA.M_CURRENCY WHERE CURRENCY = 'XIN'")
        End Try

        ' Contract 3 (CIF): marine insurance in a group, 0.5% of the container's insured value 6000, charged once.
        Dim strContract3 As String = Contract("Ruritania", "CIF")
        Dim strInvoice3 As String = Invoice(strContract3)
        ' A container row with insured value 6000, linked to the invoice below so MARI can be
        ' charged on it.
        Dim intContainer As Integer = NewId("PCSDBA.STA_CONTAINERS", "ContainerID", "ContainerNumber, ContractNumber, Special, InsValue", "CONT1", strContract3, 0, 6000)
        Scalar("UPDATE PCSDBA.STA_INVOICES SET ContainerID = @p0 WHERE InvoiceNumber = @p1", intContainer, strInvoice3)
        ContractSurcharge(strContract3, "MARI", 0.5, 0)
        ' Group GMAR holds MARI, so the result is stored as GMAR: 0.5% of 6000 = 30. The Finally
        ' block deletes the group so it does not outlast this test.
        Scalar("INSERT INTO PCSDBA.D_SURCHARGE_GROUPS (COMPANY, SURCHARGE_GROUP_CODE, SURCHARGE_CODE) VALUES ('SEA', 'GMAR', 'MARI')")
        Try
            Assert.True(Surcharges(strContract3, strInvoice3).CalculatePandLData(False, blnApplied))
            Assert.Equal("GMAR:30", Rows(strSql.Replace("ORDER BY", "AND SURCHARGE_CODE = 'GMAR' ORDER BY"), strContract3))
        Finally
            Scalar("DELETE FROM PCSDBA.D_SURCHARGE_GROUPS WHERE SURCHARGE_GROUP_CODE = 'GMAR'")
        End Try

        ' An invoice without its document: the P&L stops with a message.
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            ' "SFSI0" has no document row, so the calculation stops, returns False and shows an
            ' "Error retrieving contract data" message.
            Assert.False(Surcharges(strContract, "SFSI0").CalculatePandLData(False, blnApplied))
            Assert.Contains("Error retrieving contract data", da.Seen(0))
        End Using
    End Sub

    <Fact>
    Public Sub SurchargeQueriesSelectTheirModesRows()
        ' The apostrophe in the contract number checks that the query builders' SQL text copes
        ' with a quote inside a contract number.
        Dim strContract As String = Contract("Ruritania", "CIF", strPrefix:="S'X")
        Dim strES As String = Estimate(strContract)
        Dim strInvoice As String = Invoice(strContract)
        For Each c In {"CREDI", "INT", "LEV"}
            DocSurcharge(strES, c, 1, 0)
        Next
        For Each c In {"CUP", "SUP", "CREDI", "IVALP", "LEV"}
            DocSurcharge(strInvoice, c, 0, 3)
        Next
        For Each c In {"LEV", "CREDI", "INT", "CUP", "IVALP"}
            ActualSurcharge(strContract, strInvoice, c, 1)
        Next
        ContractSurcharge(strContract, "LEV", 2, Nothing)
        ContractSurcharge(strContract, "CRED", 0, 0)
        Dim s As clsSurcharges = Surcharges(strContract, strInvoice)
        ' The Estimate query modes read the estimate from EstimateNo.
        s.EstimateNo = strES

        ' LEV was also on the estimate but is left out; Estimate mode gives CREDI and INT.
        Assert.Equal("CREDI,INT", Codes(s.GetDocumentSurchargesQuery("Estimate")))
        Assert.Equal("CREDI", Codes(s.GetDocumentSurchargesQuery("EstimateFromInvoice")))
        ' The order CREDI, IVALP, CUP, SUP is not alphabetical and is asserted as returned. LEV on
        ' the invoice is left out.
        Assert.Equal("CREDI,IVALP,CUP,SUP", Codes(s.GetDocumentSurchargesQuery("Invoice")))
        Assert.Equal("IVALP", Codes(s.GetDocumentSurchargesQuery("Recharge")))
        ' In purchase invoice mode the same Invoice query gives only SUP.
        s.PurchaseInvoiceMode = True
        Assert.Equal("SUP", Codes(s.GetDocumentSurchargesQuery("Invoice")))

        Assert.Equal("LEV", Codes(s.GetActualSurchargesQuery("Contract")))
        Assert.Equal("CREDI,CUP,INT", Codes(s.GetActualSurchargesQuery("Invoice")))
        Assert.Equal("IVALP", Codes(s.GetActualSurchargesQuery("Recharge")))
        ' No seeded actual row fits the Price mode, so its query returns no rows.
        Assert.Equal("", Codes(s.GetActualSurchargesQuery("Price")))
        Assert.Equal("LEV,CREDI,IVALP,CUP,INT", Codes(s.GetActualSurchargesQuery("")))
        ' True leaves out CRED, whose percentage and value are both 0; False lists it.
        Assert.Equal("LEV", Codes(s.GetContractSurchargesQuery(True)))
        Assert.Equal("LEV,CRED", Codes(s.GetContractSurchargesQuery(False)))

        ' Each mode lists its levels (the seeded codes in print order).
        For Each t In {Tuple.Create("Estimate", "EIT", "CREDI,LCI,INT"), Tuple.Create("Invoice", "PIT", "CREDI,LCI,CUP,SUP,CCLM,SCLM,INT"),
                       Tuple.Create("Recharge", "RN", "IVALP,IVALV"), Tuple.Create("Contract", "C", "LEV,CRED,REJ,OCC,LOC,MARI,USMARI,BANKV,BANKF,BANKP,SPC,CPC"),
                       Tuple.Create("", "CIOERNPT", "LEV,CPC,CREDI,IVALV,CUP,INT")}
            ' Each level list must contain only its levels' letters (checked letter by letter with
            ' Contains on the string). The seeded codes must appear in the given order, with other
            ' codes in between ignored.
            Dim dtAll As New DataTable
            Call New SqlDataAdapter(s.GetAllSurchargesQuery(t.Item1), mdl.ConnectString).Fill(dtAll)
            Assert.All(dtAll.Rows.Cast(Of DataRow), Sub(r) Assert.Contains(CStr(r("SURCHARGE_LEVEL")), t.Item2))
            Assert.Equal(t.Item3, String.Join(",", dtAll.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SURCHARGE_CODE"))).Where(Function(c) t.Item3.Split(","c).Contains(c))))
        Next

    End Sub

    <Fact>
    Public Sub SurchargeListsAndValidation()
        Dim s As clsSurcharges = Surcharges("")
        ' The type list is a ready SQL fragment with quotes, "'I','T'", placed into the query as
        ' is.
        Dim ds As DataSet = s.GetSpecificSurchargeTypes("'I','T'", True)
        Assert.Equal("CREDI,INT,LCI", String.Join(",", ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SURCHARGE_CODE"))).OrderBy(Function(c) c)))
        ' The same type gives 2 rows with False and Nothing with True, so the second argument
        ' narrows the rows. A type with no rows gives Nothing too.
        Assert.Equal(2, s.GetSpecificSurchargeTypes("'N'", False).Tables(0).Rows.Count)
        Assert.Null(s.GetSpecificSurchargeTypes("'N'", True))
        Assert.Null(s.GetSpecificSurchargeTypes("'Q'", False))

        ' A BindingContext lets the data-bound combo fill its Items and SelectedValue without a
        ' parent form.
        Using cbo As New ComboBox With {.BindingContext = New BindingContext}
            ' This filter is passed with its brackets, "('P')", unlike the list given to
            ' GetSpecificSurchargeTypes.
            clsSurcharges.PopulateSurchargesCombo(mdl, cbo, "('P')")
            Assert.Equal("<Select Surcharge>|Customer Claim|Customer Duty|Supplier Claim|Supplier Duty",
                         String.Join("|", cbo.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("DESCRIPTION")))))
            ' The combo starts on a "<Select Surcharge>" entry whose value is "XX", listed before
            ' the real surcharges.
            Assert.Equal("XX", CStr(cbo.SelectedValue))
        End Using

        ' BANKV accepts 25 but not 0.5, CRED accepts 0.5, and SPC rejects 2. An unknown code is
        ' accepted.
        Assert.True(clsSurcharges.ValidateSurchargeValue(mdl, "BANKV", 25))
        Assert.False(clsSurcharges.ValidateSurchargeValue(mdl, "BANKV", 0.5))
        Assert.True(clsSurcharges.ValidateSurchargeValue(mdl, "CRED", 0.5))
        Assert.False(clsSurcharges.ValidateSurchargeValue(mdl, "SPC", 2))
        Assert.True(clsSurcharges.ValidateSurchargeValue(mdl, "NOSUCH", 2))
    End Sub

    Private Shared Function Grid(uc As ucSurcharges) As DataGridView
        ' The control's first DataGridView, found among all its nested controls.
        Return DialogAnswerer.AllControls(uc).OfType(Of DataGridView).First()
    End Function

    ''' <summary>
    ''' Reads cells by column index. The tests use 2 for the code, 4 for the value, 5 for the
    ''' percentage, 8 for the calculated value and 10 for the detail.
    ''' </summary>
    Private Shared Function GridText(uc As ucSurcharges, ParamArray cols() As Integer) As String
        Return String.Join("|", Grid(uc).Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join(":", cols.Select(Function(c) Convert.ToString(r.Cells(c).Value)))))
    End Function

    Private Shared Sub ClickMenu(uc As ucSurcharges, strItem As String)
        ' Finds the menu item through reflection on its non-public instance property, then clicks
        ' it as the user would.
        CType(uc.GetType().GetProperty(strItem, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(uc), ToolStripMenuItem).PerformClick()
    End Sub

    ''' <summary>
    ''' A new control every call: the form is emptied, properties are set before the control is
    ''' added, then SetMode and PopulateSurcharges run in that order.
    ''' </summary>
    Private Function Control(frm As Form, strMode As String, strContract As String, strInvoice As String, blnPandL As Boolean,
                             Optional strEstimate As String = "", Optional blnGetAll As Boolean = False) As ucSurcharges
        frm.Controls.Clear()
        Dim uc As New ucSurcharges With {.DatabaseLogon = mdl, .DataMode = strMode, .ContractNo = strContract, .InvoiceNo = strInvoice, .EstimateNo = strEstimate}
        frm.Controls.Add(uc)
        uc.SetMode(blnPandL, blnGetAll)
        uc.PopulateSurcharges()
        Return uc
    End Function

    <Fact>
    Public Sub ControlEditsAndSavesInvoiceSurcharges()
        Dim strContract As String = Contract("Ruritania", "CIF")
        Dim strInvoice As String = Invoice(strContract)
        DocSurcharge(strInvoice, "CREDI", 2, 0)
        DocSurcharge(strInvoice, "CUP", 0, 30)
        DocSurcharge(strInvoice, "SUP", 0, 50)
        Const strSql As String = "SELECT SURCHARGE_CODE, SURCHARGE_PERCENTAGE, SURCHARGE_VALUE FROM PCSDBA.D_DOCUMENT_SURCHARGES" &
                                 " WHERE DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = @p0 ORDER BY SURCHARGE_CODE"
        Using frm As New Form
            ' The form is shown so the control and its grid have window handles while bound.
            frm.Show()
            ' Sales value 5000 at rate 1.25: CREDI 2% = 100, CUP 30, SUP 50 / 1.25 = 40.
            Dim uc As ucSurcharges = Control(frm, "Invoice", strContract, strInvoice, False)
            ' 2% of 5000 = 100; CUP 30 as is; SUP 50 / 1.25 = 40, because the supplier value is
            ' divided by the document rate.
            Assert.Equal("CREDI:100.00|CUP:30.00|SUP:40.00", GridText(uc, 2, 8))
            ' Calculated total 100 + 30 + 40 = 170; the raw-value total is 30 + 50 = 80.
            Assert.Equal({3, 170, 80}, {CInt(uc.RowCount), CInt(uc.TotalCalculatedValue), CInt(uc.TotalValue)})
            ' The match ignores case ("cup" finds CUP). With True the partial code "CRE" finds
            ' CREDI, while LEV is not in the grid.
            Assert.True(uc.GridContainsSurcharge("cup"))
            Assert.True(uc.GridContainsSurcharge("CRE", True))
            Assert.False(uc.GridContainsSurcharge("LEV"))

            ' Edited percentage saved; a zero value deleted after the user agrees.
            Grid(uc).Rows(0).Cells(5).Value = "3"
            ' Setting CUP's value to 0 leads Save to ask whether to delete it; the answer Yes
            ' removes the row.
            Grid(uc).Rows(1).Cells(4).Value = "0"
            Using da As New DialogAnswerer(DialogAnswerer.Click("Yes"))
                Assert.True(uc.SaveSurcharges())
                Assert.Contains("CUP is zero value. Delete it?", da.Seen.Single())
            End Using
            Assert.Equal("CREDI:3:0|SUP:0:50", Rows(strSql, strInvoice))

            ' A purchase invoice number does not convert: the save stops and says so.
            uc.InvoiceNo = "PF000123SL01"
            Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
                Assert.False(uc.SaveSurcharges())
                Assert.Contains("An Error occurred saving the surcharges", da.Seen.Single())
            End Using

            ' The grid menu deletes the current row's surcharge and reloads.
            uc = Control(frm, "Invoice", strContract, strInvoice, False)
            ' After the earlier save the rows are CREDI and SUP, so row 1 is SUP. The delete asks
            ' first and then reports, giving two dialogs.
            Grid(uc).CurrentCell = Grid(uc).Rows(1).Cells(2)
            Using da As New DialogAnswerer(DialogAnswerer.Click("Yes"), DialogAnswerer.Click("OK"))
                ClickMenu(uc, "cmsGridDelete")
                Assert.Equal(2, da.Seen.Count)
            End Using
            Assert.Equal("CREDI:3:0", Rows(strSql, strInvoice))
            Assert.Equal(1, CInt(uc.RowCount))
            ' Removes the grid row by code; the row count drops to 0.
            uc.RemoveRow("CREDI")
            Assert.Equal(0, CInt(uc.RowCount))
        End Using
    End Sub

    <Fact>
    Public Sub ControlSavesRechargeDetailsAndActualValues()
        Dim strContract As String = Contract("Ruritania", "CIF")
        Dim strInvoice As String = Invoice(strContract)
        ' A recharge value with detail text, read back through column 10.
        DocSurcharge(strInvoice, "IVALV", 0, 20, "Port dues")
        ActualSurcharge(strContract, strInvoice, "CREDI", 12.5)
        ActualSurcharge(strContract, strInvoice, "INT", 4)
        ActualSurcharge(strContract, strInvoice, "LEV", 9)
        ' A master surcharge of level 'O' for this test, so Price mode has a code of its own to
        ' show.
        Scalar("INSERT INTO PCSDBA.M_SURCHARGES (COMPANY, SURCHARGE_CODE, SURCHARGE_NAME, SURCHARGE_APPLICATION, SURCHARGE_LEVEL, STATUS, PRINT_SEQ)" &
               " VALUES ('SEA', 'PRCX', 'Price test', 'US', 'O', 'A', 1)")
        ActualSurcharge(strContract, strInvoice, "PRCX", 6)
        Using frm As New Form
            frm.Show()
            Dim uc As ucSurcharges = Control(frm, "Recharge", strContract, strInvoice, False)
            Assert.Equal("IVALV:20.00:Port dues", GridText(uc, 2, 8, 10))
            Grid(uc).CurrentCell = Grid(uc).Rows(0).Cells(2)
            Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
                ClickMenu(uc, "cmsGridShowDetail")
                ' Carriage returns are dropped so the text compares the same whichever line ending
                ' the message uses.
                Assert.Contains("Surcharge detail is:" & vbLf & "Port dues", da.Seen.Single().Replace(vbCr, ""))
            End Using
            Grid(uc).Rows(0).Cells(10).Value = "Port and quay dues"
            Assert.True(uc.SaveSurcharges())
            ' The DOCUMENT_NO filter alone picks out the row, since each invoice number is unique
            ' within the run.
            Assert.Equal("20:Port and quay dues", Rows("SELECT SURCHARGE_VALUE, SURCHARGE_DETAIL FROM PCSDBA.D_DOCUMENT_SURCHARGES WHERE DOCUMENT_NO = @p0", CInt(Mid(strInvoice, 5))))

            ' P&L: the invoice's actual values (not the contract-level LEV), edited and saved unlocked.
            uc = Control(frm, "Invoice", strContract, strInvoice, True)
            ' LEV and PRCX also have actual rows for this invoice but are not shown in the Invoice
            ' P&L grid.
            Assert.Equal("CREDI:12.50|INT:4.00", GridText(uc, 2, 8))
            Grid(uc).Rows(0).Cells(8).Value = "20"
            Using da As New DialogAnswerer()
                Assert.True(uc.SaveSurcharges())
                Assert.Empty(da.Seen)
            End Using
            ' CREDI now holds the edited 20, the other rows keep their values, and every row reads
            ' unlocked after the save.
            Assert.Equal("CREDI:20:False|INT:4:False|LEV:9:False|PRCX:6:False", Rows("SELECT SURCHARGE_CODE, ACTUAL_VALUE, SURCHARGE_LOCKED FROM PCSDBA.STA_SURCHARGES_ACTUAL" &
                                                                       " WHERE ContractNumber = @p0 ORDER BY SURCHARGE_CODE", strContract))
            ' Price P&L: the price-based actual values.
            uc = Control(frm, "Price", strContract, strInvoice, True)
            Assert.Equal("PRCX:6.00", GridText(uc, 2, 8))
        End Using
    End Sub

    <Fact>
    Public Sub ControlListsEstimateSurcharges()
        Dim strContract As String = Contract("Ruritania", "CIF")
        Dim strES As String = Estimate(strContract)
        Dim strInvoice As String = Invoice(strContract)
        DocSurcharge(strES, "CREDI", 2, 0)
        DocSurcharge(strES, "INT", 0, 10)
        Using frm As New Form
            frm.Show()
            ' The get-all flag lists every estimate-level surcharge with zero values, including
            ' LCI, which has no row on the estimate.
            Dim uc As ucSurcharges = Control(frm, "Estimate", strContract, "", False, strES, True)
            Assert.Equal("CREDI:0.00|LCI:0.00|INT:0.00", GridText(uc, 2, 8))
            ' The estimate's own: CREDI 2% of its sales value 1000, INT 10 at its rate 1.25.
            uc = Control(frm, "Estimate", strContract, "", False, strES)
            ' CREDI 2% of the estimate's sales value 1000 = 20; INT 10 / 1.25 = 8.
            Assert.Equal("CREDI:20.00|INT:8.00", GridText(uc, 2, 8))
            ' From the invoice: the estimate's invoice-level surcharges on the estimate's sales value (2% of 1000).
            uc = Control(frm, "EstimateFromInvoice", strContract, strInvoice, False)
            Assert.Equal("CREDI:20.00", GridText(uc, 2, 8))
            ' EstimateFromInvoice is given no EstimateNo, yet the control ends up holding the
            ' contract's estimate number.
            Assert.Equal(strES, uc.EstimateNo)
        End Using
    End Sub

End Class
