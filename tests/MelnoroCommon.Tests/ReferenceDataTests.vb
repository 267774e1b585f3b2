''' <summary>
''' Products, companies, banks, countries, ports, settings and rates, through the library's record
''' classes and look-ups against the SQL Server stand-in. Names, codes and contracts start with "R7"
''' so no other test meets them.
''' </summary>
<Collection("Database")>
Public Class ReferenceDataTests

    ''' <summary>
    ''' The logon every test here shares. Its ConnectString is copied into each record object before
    ''' Save or Retrieve, and the logon itself goes to the static look-ups, so SQL inserts and
    ''' library reads hit the same database.
    ''' </summary>
    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test but hands all of them the one
    ''' fixture of the "Database" collection. TestSetup.Logon turns that fixture into the logon the
    ''' tests use.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    ''' <summary>Runs SQL for rows no library class writes (document system, currencies); values as @p0, @p1, ...</summary>
    Private Sub Exec(ByVal strSQL As String, ParamArray values() As Object)
        ' Uses the same logon as the record classes, so rows written here are visible to the
        ' library's look-ups in the same test.
        TestSetup.Query(mdl, strSQL, values)
    End Sub

    ''' <summary>
    ''' Adds an active country through the record class and returns its new ID. Asserting a positive
    ''' ID stops the test at once with the class's ErrorMessage, instead of letting a later look-up
    ''' fail for no clear reason.
    ''' </summary>
    Private Function NewCountry(ByVal strName As String, Optional ByVal dblCreditInsurance As Double = 0) As Integer
        Dim ct As New clsSTACountry With {.ConnectString = mdl.ConnectString, .CountryName = strName, .CreditInsurance = dblCreditInsurance, .Active = 1}
        Dim intID As Integer = ct.Save()
        Assert.True(intID > 0, ct.ErrorMessage)
        Return intID
    End Function

    ''' <summary>
    ''' By default the company has no country (0), no type (0) and is active (1). Passing bytActive
    ''' = 0 makes an inactive row, which the duplicate search below needs.
    ''' </summary>
    Private Function NewCompany(ByVal strName As String, Optional ByVal intCountry As Integer = 0, Optional ByVal intType As Integer = 0,
                                Optional ByVal bytActive As Byte = 1) As Integer
        ' Only the name, country, type and active flag are set. Other fields keep their defaults,
        ' so look-ups on them read as empty.
        Dim co As New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyName = strName, .Country = intCountry,
                                          .CompanyType = intType, .Active = bytActive}
        Dim intID As Integer = co.Save()
        Assert.True(intID > 0, co.ErrorMessage)
        Return intID
    End Function

    ''' <summary>
    ''' Every flag column is written as 0. Only the contract number and the two company IDs matter
    ''' to the currency look-up tested below.
    ''' </summary>
    Private Sub NewContractHeader(ByVal strContract As String, ByVal intCustomer As Integer, ByVal intSupplier As Integer)
        ' The three values fill @p0, @p1 and @p2 in order: contract, customer, supplier.
        Exec("INSERT INTO PCSDBA.STA_CONTRACT_HEADERS (ContractNumber, CustomerID, SupplierID, ShippingComplete, ClaimsComplete," &
             " WasCancelled, CashContract, Viewed) VALUES (@p0, @p1, @p2, 0, 0, 0, 0, 0)", strContract, intCustomer, intSupplier)
    End Sub

    ''' <summary>
    ''' COMPANY is always 'SEA'. The test ties each document to a contract only through REFERENCE_1,
    ''' and relies on DOCUMENT_CURRENCY and STATUS to pick the contract currency.
    ''' </summary>
    Private Sub NewDocument(ByVal strDocNo As String, ByVal strType As String, ByVal strStatus As String, ByVal strContract As String, ByVal strCurrency As String)
        Exec("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE, STATUS, REFERENCE_1, DOCUMENT_CURRENCY)" &
             " VALUES ('SEA', @p0, @p1, @p2, @p3, @p4)", strDocNo, strType, strStatus, strContract, strCurrency)
    End Sub

    ''' <summary>
    ''' Each call adds a further detail row, even for the same contract. This is how one contract
    ''' gets several rates with different maturity dates.
    ''' </summary>
    Private Function NewCurrencyDetail(ByVal strContract As String, ByVal strCurrency As String, ByVal dblRate As Double, ByVal datMaturity As Date) As Integer
        Dim cd As New clsSTACurrencyDetail With {.ConnectString = mdl.ConnectString, .ContractNumber = strContract, .Currency = strCurrency,
                                                 .ExchangeRate = dblRate, .MaturityDate = datMaturity}
        Dim intID As Integer = cd.Save()
        Assert.True(intID > 0, cd.ErrorMessage)
        Return intID
    End Function

    <Fact>
    Public Sub CompanyRecordAndAddress()
        Dim intCountry As Integer = NewCountry("R7 Land B1")
        ' The address holds a '|' so the round trip shows the whole string is stored and read back
        ' as one value.
        Dim co As New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyName = "R7 Fish B1", .Address = "1 Quay|Dock Road",
                                          .City = "Grimsby", .PostCode = "DN31 3AA", .Country = intCountry, .Currency = "GBP",
                                          .CreditInsuranceLimit = 5000, .Phone = "01472", .BankCollection = 1, .Active = 1, .AlwaysCreditInsure = 1}
        ' A first Save inserts the row, returns its ID and also fills CompanyID on the same
        ' object. That is why the second Save below updates instead of inserting.
        Dim intID As Integer = co.Save()
        Assert.True(intID > 0, co.ErrorMessage)
        Assert.Equal(intID, co.CompanyID)
        ' Changing fields on the saved object and saving again must return the same ID, so no
        ' second row is created.
        co.CompanyName = "R7 Fish B1 Ltd"
        co.Phone = ""
        Assert.Equal(intID, co.Save())

        ' A fresh object with only the ID set reads the row back. The asserts therefore see stored
        ' values, not fields left on the first object.
        Dim co2 As New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyID = intID}
        Assert.True(co2.Retrieve(), co2.ErrorMessage)
        Assert.Equal("R7 Fish B1 Ltd", co2.CompanyName)
        Assert.Equal("1 Quay|Dock Road", co2.Address)
        Assert.Equal(intCountry, co2.Country)
        Assert.Equal(5000.0, co2.CreditInsuranceLimit)
        ' Phone was saved as an empty string and reads back as Nothing, so empty text round-trips
        ' as a null value.
        Assert.Null(co2.Phone)
        ' BankID was never set and reads back as 0.
        Assert.Equal(0, co2.BankID)
        Assert.NotEqual(CByte(0), co2.BankCollection)
        Assert.Equal(CByte(1), co2.AlwaysCreditInsure)

        ' GetAddress resolves the country ID to its name, "R7 Land B1", alongside the address
        ' fields.
        Dim co3 As New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyID = intID}
        Assert.True(co3.GetAddress(), co3.ErrorMessage)
        Assert.Equal("R7 Land B1", co3.CountryName)
        Assert.Equal("Grimsby", co3.City)
        Assert.Equal("DN31 3AA", co3.PostCode)

        Dim coNoName As New clsSTACompany With {.ConnectString = mdl.ConnectString}
        ' Save refuses a company with no name: it returns 0 and names the missing field in
        ' ErrorMessage.
        Assert.Equal(0, coNoName.Save())
        Assert.Contains("CompanyName", coNoName.ErrorMessage)

        ' Delete returns the number of rows removed: 1 the first time and 0 once the row is gone.
        ' After that, Retrieve and GetAddress both return False.
        Assert.Equal(1, co3.Delete())
        Assert.False(co3.Retrieve())
        Assert.False(co3.GetAddress())
        Assert.Equal(0, co3.Delete())
    End Sub

    <Fact>
    Public Sub CompanyLookupsAndDefaultBank()
        ' The placeholder companies that GetUnknownCompany should lead to are created first, under
        ' the exact names the loop expects.
        Dim intCustomer As Integer = NewCompany("UNKNOWN CUSTOMER")
        Dim intSupplier As Integer = NewCompany("UNKNOWN SUPPLIER")
        ' Each pair is a ledger code and the expected company. The code is compared
        ' case-sensitively: lower-case "sa" gives the unknown supplier, just as "PU" does.
        For Each kv In {("SA", "UNKNOWN CUSTOMER"), ("PU", "UNKNOWN SUPPLIER"), ("sa", "UNKNOWN SUPPLIER")}
            Dim co As New clsSTACompany With {.ConnectString = mdl.ConnectString, .CompanyID = clsSTACompany.GetUnknownCompany(mdl, kv.Item1)}
            Assert.True(co.Retrieve())
            Assert.Equal(kv.Item2, co.CompanyName)
        Next

        ' A credit-insurance figure of 0.35 lets the look-up be checked against a non-zero value.
        ' The country-less company must give "" and 0.0 rather than an error.
        Dim intCountry As Integer = NewCountry("R7 Land B2", 0.35)
        Dim intCo As Integer = NewCompany("R7 Fish B2", intCountry)
        Dim intNoCountry As Integer = NewCompany("R7 Nowhere B2")
        ' The two classes' GetAccountCountry give the same answer for a company with and without a
        ' country.
        Assert.Equal("R7 Land B2", clsSTACompany.GetAccountCountry(mdl, intCo))
        Assert.Equal("R7 Land B2", clsLookups.GetAccountCountry(mdl, intCo))
        Assert.Equal("", clsSTACompany.GetAccountCountry(mdl, intNoCountry))
        Assert.Equal("", clsLookups.GetAccountCountry(mdl, intNoCountry))
        Assert.Equal(0.35, clsLookups.GetCountryCreditInsurance(mdl, intCo))
        Assert.Equal(0.0, clsLookups.GetCountryCreditInsurance(mdl, intNoCountry))

        ' A customer's bank: none (NULL) reads as 0; SetBankForCustomer gives -1 when a row changed.
        Assert.Equal(0, clsLookups.GetBankForCustomer(mdl, intCo))
        Assert.Equal(-1, clsUpdates.SetBankForCustomer(mdl, intCo, 42))
        Assert.Equal(42, clsLookups.GetBankForCustomer(mdl, intCo))
        ' A company ID that matches no row changes nothing, so the call returns 0 rather than -1.
        Assert.Equal(0, clsUpdates.SetBankForCustomer(mdl, -7, 42))

        ' Duplicates: either name, case aside, any status, never the company being edited.
        Dim ct As New clsSTACompanyType With {.ConnectString = mdl.ConnectString, .CompanyType = "R7 Customer", .Active = True}
        ' A named company type lets the duplicate result show the type's text instead of an ID.
        Dim intType As Integer = ct.Save()
        Dim intDup1 As Integer = NewCompany("R7 O'Hara B2", 0, intType)
        ' The second company is inactive. Its name differs from the second search name only in
        ' letter case.
        Dim intDup2 As Integer = NewCompany("R7 O'HARA LTD B2", 0, intType, 0)
        ' The first search name matches intDup1 and the second matches intDup2 case-insensitively.
        ' Passing intDup1 as the company being edited leaves only intDup2, reported with its type
        ' text and status "Inactive".
        Dim dt As DataTable = clsLookups.GetDuplicateCompanies(mdl, "R7 O'Hara B2", "R7 O'Hara Ltd B2", intDup1)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(intDup2, CInt(dt.Rows(0)("CompanyID")))
        Assert.Equal("R7 Customer", dt.Rows(0)("CompanyType"))
        Assert.Equal("Inactive", dt.Rows(0)("Status"))
        ' With 0 as the edited ID, nothing is excluded and both rows come back.
        Assert.Equal(2, clsLookups.GetDuplicateCompanies(mdl, "R7 O'Hara B2", "R7 O'Hara Ltd B2", 0).Rows.Count)
        ' When nothing matches, the result is Nothing rather than an empty table, so callers must
        ' test for Nothing before reading Rows.
        Assert.Null(clsLookups.GetDuplicateCompanies(mdl, "R7 Nobody B2", "R7 Nobody Ltd B2", 0))

        ' Sector: the customer's own entry, else its country's, else the default.
        Dim intOther As Integer = NewCompany("R7 Other B2", intCountry)
        ' intCo gets its own 'RETAIL' entry. intOther shares intCo's country, so it falls back to
        ' that country's 'EXPORT' entry. intNoCountry has neither entry and gets the supplied
        ' default "HOME".
        Exec("INSERT INTO PCSDBA.D_REPORT_INDEX_ITEMS (REPORT_INDEX_ITEM_TYPE, REPORT_INDEX_ITEM_RECID, REPORT_INDEX_VALUE_CODE) VALUES ('CUSTOMER', @p0, 'RETAIL')", intCo)
        Exec("INSERT INTO PCSDBA.D_REPORT_INDEX_ITEMS (REPORT_INDEX_ITEM_TYPE, REPORT_INDEX_ITEM_RECID, REPORT_INDEX_VALUE_CODE) VALUES ('COUNTRY', @p0, 'EXPORT')", intCountry)
        Assert.Equal("RETAIL", clsLookups.GetDefaultSectorForContract(mdl, intCo, "HOME"))
        Assert.Equal("EXPORT", clsLookups.GetDefaultSectorForContract(mdl, intOther, "HOME"))
        Assert.Equal("HOME", clsLookups.GetDefaultSectorForContract(mdl, intNoCountry, "HOME"))
    End Sub

    <Fact>
    Public Sub ConditionRoundTrip()
        ' Properties are set one by one here rather than with an initialiser; the round trip is
        ' the same.
        Dim c As New clsSTACondition
        c.ConnectString = mdl.ConnectString
        c.Condition = "Frozen"
        c.Active = 1
        Dim intID As Integer = c.Save()
        Assert.True(intID > 0, c.ErrorMessage)

        Dim c2 As New clsSTACondition
        c2.ConnectString = mdl.ConnectString
        c2.ConditionID = intID
        Assert.True(c2.Retrieve())
        Assert.Equal("Frozen", c2.Condition)
        c2.Condition = "Chilled"
        ' Saving the retrieved object with a new name updates the row in place and returns its
        ' existing ID.
        Assert.Equal(intID, c2.Save())

        Dim c3 As New clsSTACondition
        c3.ConnectString = mdl.ConnectString
        c3.ConditionID = intID
        ' A third object confirms the change reached the database, not just c2.
        Assert.True(c3.Retrieve())
        Assert.Equal("Chilled", c3.Condition)

        Dim cEmpty As New clsSTACondition
        cEmpty.ConnectString = mdl.ConnectString
        cEmpty.Condition = ""
        ' An empty Condition is refused: Save returns 0 and leaves a non-empty ErrorMessage.
        Assert.Equal(0, cEmpty.Save())
        Assert.NotEqual("", cEmpty.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ContractStatusCodeLooksUpTheSeededStatuses()
        ' Codes match the seeded statuses case-insensitively: "cl" finds 11. An unknown code such
        ' as "QQ" gives 0, not an error.
        Assert.Equal(2, clsLookups.GetContractStatusCode(mdl, "NC"))
        Assert.Equal(11, clsLookups.GetContractStatusCode(mdl, "cl"))
        Assert.Equal(0, clsLookups.GetContractStatusCode(mdl, "QQ"))
    End Sub

    <Fact>
    Public Sub SimpleMasterRowsRoundTrip()
        ' One connection string is reused by all the record classes in this test.
        Dim cs As String = mdl.ConnectString

        Dim ct As New clsSTACompanyType With {.ConnectString = cs, .CompanyType = "R7 Agent", .Ledger = "PL", .Active = True}
        Dim intType As Integer = ct.Save()
        Assert.True(intType > 0, ct.ErrorMessage)
        ' CompanyType's Active is a Boolean, while the other master classes here use a Byte flag.
        ct.Active = False
        Assert.Equal(intType, ct.Save())
        Dim ct2 As New clsSTACompanyType With {.ConnectString = cs, .CompanyTypeID = intType}
        Assert.True(ct2.Retrieve(), ct2.ErrorMessage)
        Assert.Equal("R7 Agent", ct2.CompanyType)
        Assert.Equal("PL", ct2.Ledger)
        Assert.False(ct2.Active)
        ' Delete returns 1 for the row removed, after which Retrieve finds nothing.
        Assert.Equal(1, ct2.Delete())
        Assert.False(ct2.Retrieve())

        Dim pk As New clsSTAPacking With {.ConnectString = cs, .PackingCode = "R7BLK", .Packing = "Block frozen", .Active = 1}
        Dim intPacking As Integer = pk.Save()
        Assert.True(intPacking > 0, pk.ErrorMessage)
        Dim pk2 As New clsSTAPacking With {.ConnectString = cs, .PackingID = intPacking}
        Assert.True(pk2.Retrieve(), pk2.ErrorMessage)
        Assert.Equal("Block frozen", pk2.Packing)
        ' Blanking the code on an existing row is refused just as on a new one. ErrorMessage names
        ' PackingCode.
        pk2.PackingCode = ""
        Assert.Equal(0, pk2.Save())
        Assert.Contains("PackingCode", pk2.ErrorMessage)

        Dim st As New clsSTAShippingTerm With {.ConnectString = cs, .ShippingTermCode = "R7F", .ShippingTerm = "Free on board", .NamedPlace = "Hull", .StandardCode = 1, .Active = 1}
        Dim intTerm As Integer = st.Save()
        Assert.True(intTerm > 0, st.ErrorMessage)
        ' Only NamedPlace changes, so the update must keep the code and StandardCode, as the
        ' read-back checks.
        st.NamedPlace = "Leith"
        Assert.Equal(intTerm, st.Save())
        Dim st2 As New clsSTAShippingTerm With {.ConnectString = cs, .ShippingTermID = intTerm}
        Assert.True(st2.Retrieve(), st2.ErrorMessage)
        Assert.Equal("R7F", st2.ShippingTermCode)
        Assert.Equal("Leith", st2.NamedPlace)
        Assert.Equal(CByte(1), st2.StandardCode)

        Dim pt As New clsZENTEZOPaymentTerm With {.ConnectString = cs, .PaymentTermCode = "R730", .PaymentTerm = "30 days", .Active = 1}
        Dim intPay As Integer = pt.Save()
        Assert.True(intPay > 0, pt.ErrorMessage)
        Dim pt2 As New clsZENTEZOPaymentTerm With {.ConnectString = cs, .PaymentTermID = intPay}
        Assert.True(pt2.Retrieve(), pt2.ErrorMessage)
        Assert.Equal("30 days", pt2.PaymentTerm)
        ' Nothing is refused in the same way as an empty string would be.
        pt2.PaymentTerm = Nothing
        Assert.Equal(0, pt2.Save())
        Assert.Contains("PaymentTerm", pt2.ErrorMessage)

        ' The brand is saved inactive, and CompanyID is stored as given; the read-back expects 5.
        Dim br As New clsSTABrand With {.ConnectString = cs, .Brand = "R7 Ocean", .CompanyID = 5, .Active = 0}
        Dim intBrand As Integer = br.Save()
        Assert.True(intBrand > 0, br.ErrorMessage)
        Dim br2 As New clsSTABrand With {.ConnectString = cs, .BrandID = intBrand}
        Assert.True(br2.Retrieve(), br2.ErrorMessage)
        Assert.Equal("R7 Ocean", br2.Brand)
        Assert.Equal(5, br2.CompanyID)
        br2.Brand = ""
        ' A blank brand is refused with 0.
        Assert.Equal(0, br2.Save())

        ' Statuses are the seeded rows; ID 0 is NI, so a Save from ID 0 updates NI rather than adding a status.
        ' One is saved back unchanged.
        Dim sts As New clsSTAContractStatus With {.ConnectString = cs, .ContractStatusCode = "do"}
        Assert.True(sts.RetrieveFromCode(), sts.ErrorMessage)
        Assert.Equal(9, sts.ContractStatusID)
        Assert.Equal("Dormant", sts.ContractStatus)
        ' Only the letter case of the code changes. Row 9 is therefore updated in place and its ID
        ' returned, and the read-back shows the code is now stored in upper case.
        sts.ContractStatusCode = "DO"
        Assert.Equal(9, sts.Save())
        Dim sts2 As New clsSTAContractStatus With {.ConnectString = cs, .ContractStatusID = 9}
        Assert.True(sts2.Retrieve(), sts2.ErrorMessage)
        Assert.Equal("DO", sts2.ContractStatusCode)
        Assert.Equal("Dormant", sts2.ContractStatus)
        ' A blank status text is refused, and ErrorMessage names ContractStatus.
        sts2.ContractStatus = ""
        Assert.Equal(0, sts2.Save())
        Assert.Contains("ContractStatus", sts2.ErrorMessage)
    End Sub

    <Fact>
    Public Sub BankRecordRoundTrip()
        Dim bk As New clsSTABank With {.ConnectString = mdl.ConnectString, .Company = "SEA", .BankName = "R7 Bank", .Address1 = "1 High St",
                                       .SortCode = "40-01-02", .AccountName = "Melnoro", .AccountNo = "12345678", .CurrencyCode = "GBP",
                                       .Iban = "GB00R7", .Balance = 125.5, .LastSheet = 3}
        Dim intID As Integer = bk.Save()
        Assert.True(intID > 0, bk.ErrorMessage)
        bk.BankName = "R7 Bank plc"
        ' Setting Balance to 0 on update must overwrite the earlier 125.5, as the read-back of 0.0
        ' shows.
        bk.Balance = 0
        Assert.Equal(intID, bk.Save())

        Dim bk2 As New clsSTABank With {.ConnectString = mdl.ConnectString, .BankID = intID}
        Assert.True(bk2.Retrieve(), bk2.ErrorMessage)
        Assert.Equal("R7 Bank plc", bk2.BankName)
        Assert.Equal("12345678", bk2.AccountNo)
        Assert.Equal("GB00R7", bk2.Iban)
        Assert.Equal(3, bk2.LastSheet)
        Assert.Equal(0.0, bk2.Balance)
        ' Bic was never set and reads back as Nothing.
        Assert.Null(bk2.Bic)

        ' SortCode is required on update: Save returns 0 and ErrorMessage names the field.
        bk2.SortCode = ""
        Assert.Equal(0, bk2.Save())
        Assert.Contains("SortCode", bk2.ErrorMessage)
        Assert.Equal(1, bk2.Delete())
        Assert.False(bk2.Retrieve())
    End Sub

    <Fact>
    Public Sub CountriesAndPorts()
        Dim ct As New clsSTACountry With {.ConnectString = mdl.ConnectString, .CountryName = "R7 Land B6", .Currency = "NOK", .Lc = 0.5,
                                          .Duty = 2, .Commission = 1.5, .CreditInsurance = 0.25, .Active = 1}
        Dim intCountry As Integer = ct.Save()
        Assert.True(intCountry > 0, ct.ErrorMessage)
        ' Only Duty changes on this update. Currency and CreditInsurance must survive it, as the
        ' read-back checks.
        ct.Duty = 3
        Assert.Equal(intCountry, ct.Save())
        Dim ct2 As New clsSTACountry With {.ConnectString = mdl.ConnectString, .CountryID = intCountry}
        Assert.True(ct2.Retrieve(), ct2.ErrorMessage)
        Assert.Equal("NOK", ct2.Currency)
        Assert.Equal(3.0, ct2.Duty)
        Assert.Equal(0.25, ct2.CreditInsurance)
        ' A blank country name is refused with 0.
        ct2.CountryName = ""
        Assert.Equal(0, ct2.Save())

        Dim pt As New clsSTAPort With {.ConnectString = mdl.ConnectString, .Port = "R7 Haven", .CountryID = intCountry, .Active = 1}
        Dim intPort As Integer = pt.Save()
        Assert.True(intPort > 0, pt.ErrorMessage)
        Dim pt2 As New clsSTAPort With {.ConnectString = mdl.ConnectString, .PortID = intPort}
        Assert.True(pt2.Retrieve(), pt2.ErrorMessage)
        Assert.Equal("R7 Haven", pt2.Port)
        Assert.Equal(intCountry, pt2.CountryID)
        ' GetCountryName resolves the port's CountryID to the country saved above.
        Assert.Equal("R7 Land B6", pt2.GetCountryName())

        ' A port without a country has no country name.
        Dim ptNone As New clsSTAPort With {.ConnectString = mdl.ConnectString, .Port = "R7 Nowhere", .Active = 1}
        Assert.True(ptNone.Save() > 0, ptNone.ErrorMessage)
        ' With CountryID left at 0, the name comes back as "" rather than an error.
        Assert.Equal("", ptNone.GetCountryName())
        ptNone.Port = ""
        Assert.Equal(0, ptNone.Save())

        ' Reused for a port without a country, pt2 holds no country of the port read before.
        pt2.PortID = ptNone.PortID
        ' Retrieve overwrites CountryID with the new row's 0, so the country of the port read
        ' earlier is not carried over.
        Assert.True(pt2.Retrieve(), pt2.ErrorMessage)
        Assert.Equal(0, pt2.CountryID)
        ' Saving a country whose ID matches no row inserts it and gives the new row's ID.
        Dim ct3 As New clsSTACountry With {.ConnectString = mdl.ConnectString, .CountryID = intCountry + 1000, .CountryName = "R7 Land C1", .Active = 1}
        Dim intNew As Integer = ct3.Save()
        ' The new ID must lie between intCountry and intCountry + 1000. This shows the ID set on
        ' the object was not used for the insert.
        Assert.True(intNew > intCountry AndAlso intNew < intCountry + 1000, ct3.ErrorMessage)
        Assert.Equal(intNew, clsLookups.GetCountryFromName(mdl, "R7 Land C1"))

        ' Name look-ups ignore case. A name with no match gives 0 for both countries and ports.
        Assert.Equal(intCountry, clsLookups.GetCountryFromName(mdl, "r7 land b6"))
        Assert.Equal(intPort, clsLookups.GetPortFromName(mdl, "R7 HAVEN"))
        Assert.Equal(0, clsLookups.GetCountryFromName(mdl, "R7 Atlantis"))
        Assert.Equal(0, clsLookups.GetPortFromName(mdl, "R7 Atlantis"))
    End Sub

    <Fact>
    Public Sub SystemSettingsRowRoundTrip()
        Dim ss As New clsSTASystemSettings With {.ConnectString = mdl.ConnectString, .SystemTemplatesFolder = "R7 Templates",
                                                 .PoundsPerKilo = 2.2, .PoundsUom = "0004", .ShippingAlertDays = 5,
                                                 .TermsTextSa = "Sale terms", .TermsTextPu = "Purchase terms"}
        ' Sale and purchase terms texts are both required, as the refused saves below show.
        Dim intID As Integer = ss.Save()
        Assert.True(intID > 1, ss.ErrorMessage)
        ss.SystemTemplatesFolder = "R7 Templates 2"
        Assert.Equal(intID, ss.Save())

        Dim ss2 As New clsSTASystemSettings With {.ConnectString = mdl.ConnectString, .SettingsID = intID}
        Assert.True(ss2.Retrieve(), ss2.ErrorMessage)
        Assert.Equal("R7 Templates 2", ss2.SystemTemplatesFolder)
        Assert.Equal(2.2, ss2.PoundsPerKilo)
        Assert.Equal(5, ss2.ShippingAlertDays)
        Assert.Equal("Purchase terms", ss2.TermsTextPu)

        ' Required fields are reported one at a time. With the folder missing, the message names
        ' SystemTemplatesFolder; once the folder is filled, the blank TermsTextSa is reported.
        Dim ssNone As New clsSTASystemSettings With {.ConnectString = mdl.ConnectString, .TermsTextSa = "x", .TermsTextPu = "y"}
        Assert.Equal(0, ssNone.Save())
        Assert.Contains("SystemTemplatesFolder", ssNone.ErrorMessage)
        ssNone.SystemTemplatesFolder = "R7"
        ssNone.TermsTextSa = ""
        Assert.Equal(0, ssNone.Save())
        Assert.Contains("TermsTextSa", ssNone.ErrorMessage)

        ' Delete returns 1, then 0 once the row is gone.
        Assert.Equal(1, ss2.Delete())
        Assert.False(ss2.Retrieve())
        Assert.Equal(0, ss2.Delete())
    End Sub

    <Fact>
    Public Sub InterestRates()
        ' The currency master row is what lets R7I rates count; R7X is deliberately left out.
        Exec("INSERT INTO SQSDBA.M_CURRENCY (CURRENCY, TITLE) VALUES ('R7I', 'R7 Interest')")
        ' Four changes, the last 30 days ahead, so it is not yet in force today.
        For Each kv In {(#1/10/2020#, 4.0), (#3/1/2020#, 5.0), (#6/1/2020#, 6.5), (Date.Today.AddDays(30), 9.0)}
            Dim ir As New clsSTAInterestRateHistory With {.ConnectString = mdl.ConnectString, .DateOfChange = kv.Item1, .Currency = "R7I", .NewRate = kv.Item2}
            Assert.True(ir.Save() > 0, ir.ErrorMessage)
        Next
        ' A rate for a currency missing from the currency master is never used.
        Dim irX As New clsSTAInterestRateHistory With {.ConnectString = mdl.ConnectString, .DateOfChange = #1/1/2020#, .Currency = "R7X", .NewRate = 7}
        ' Save and update still work for a currency missing from the master. Only the rate
        ' look-ups ignore it.
        Dim intX As Integer = irX.Save()
        irX.NewRate = 7.5
        Assert.Equal(intX, irX.Save())
        Dim irX2 As New clsSTAInterestRateHistory With {.ConnectString = mdl.ConnectString, .ChangeID = intX}
        Assert.True(irX2.Retrieve(), irX2.ErrorMessage)
        Assert.Equal(7.5, irX2.NewRate)
        Assert.Equal(#1/1/2020#, irX2.DateOfChange)
        ' A blank currency is refused with 0.
        irX2.Currency = ""
        Assert.Equal(0, irX2.Save())

        ' Today's rate: the latest change already in force, as a fraction.
        Assert.Equal(0.065, clsInterest.GetInterestRate(mdl, "R7I"), 10)
        Assert.Equal(0.065, clsLookups.GetInterestRate(mdl, "R7I"), 10)
        Assert.Equal(0.0, clsInterest.GetInterestRate(mdl, "R7X"))
        Assert.Equal(0.0, clsLookups.GetInterestRate(mdl, "R7X"))

        ' On a given day (SQL date text), as stored.
        Assert.Equal(5.0, clsLookups.GetInterestRate(mdl, "R7I", "20200401"))
        Assert.Equal(4.0, clsLookups.GetInterestRate(mdl, "R7I", "20200301"))
        Assert.Equal(0.0, clsLookups.GetInterestRate(mdl, "R7I", "20200101"))

        ' The changes in a range, both ends included, in date order.
        Dim ds As DataSet = clsLookups.GetInterestRates(mdl, "R7I", "20200110", "20200601 23:59:59")
        Assert.NotNull(ds)
        Assert.Equal({4.0, 5.0, 6.5}, ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("NEWRATE"))).ToArray())
        Assert.Equal(#3/1/2020#, CDate(ds.Tables(0).Rows(1)("DATEOFCHANGE")))
        ' 1 February to 1 April holds only the March change. A range with no change, or a currency
        ' outside the master, gives Nothing rather than an empty set.
        Assert.Equal(1, clsLookups.GetInterestRates(mdl, "R7I", "20200201", "20200401").Tables(0).Rows.Count)
        Assert.Null(clsLookups.GetInterestRates(mdl, "R7I", "20200401", "20200501"))
        Assert.Null(clsLookups.GetInterestRates(mdl, "R7X", "20190101", "20201231"))
    End Sub

    <Fact>
    Public Sub CurrenciesAndExchangeRates()
        ' R7U needs a master row so its title can be found and so it appears in the currency table
        ' checked at the end.
        Exec("INSERT INTO SQSDBA.M_CURRENCY (CURRENCY, TITLE) VALUES ('R7U', 'R7 Dollar')")

        ' Currency detail rows of a contract: the most recent maturity is the rate per pound, the first row the contract's first rate.
        Dim intFirst As Integer = NewCurrencyDetail("R7B9A", "R7U", 1.1, #6/1/2024#)
        NewCurrencyDetail("R7B9A", "R7U", 1.25, #9/1/2024#)
        NewCurrencyDetail("R7B9A", "R7U", 1.3, #1/1/2024#)
        Dim cd As New clsSTACurrencyDetail With {.ConnectString = mdl.ConnectString, .CurrencyDetailID = intFirst}
        Assert.True(cd.Retrieve(), cd.ErrorMessage)
        Assert.Equal("R7B9A", cd.ContractNumber)
        Assert.Equal(1.1, cd.ExchangeRate)
        Assert.Equal(#6/1/2024#, cd.MaturityDate)
        ' DealNumber and Closed are set only on update, and the read-back confirms both were
        ' stored.
        cd.DealNumber = "D1"
        cd.Closed = 1
        Assert.Equal(intFirst, cd.Save())
        Dim cd2 As New clsSTACurrencyDetail With {.ConnectString = mdl.ConnectString, .CurrencyDetailID = intFirst}
        Assert.True(cd2.Retrieve())
        Assert.Equal("D1", cd2.DealNumber)
        Assert.Equal(CByte(1), cd2.Closed)
        Dim cdNone As New clsSTACurrencyDetail With {.ConnectString = mdl.ConnectString, .Currency = "R7U"}
        ' A detail row without a contract number is refused, and ErrorMessage names
        ' ContractNumber.
        Assert.Equal(0, cdNone.Save())
        Assert.Contains("ContractNumber", cdNone.ErrorMessage)

        Assert.Equal(1.25, clsLookups.GetRatePerGBP(mdl, "R7U"))
        ' A currency or contract with no detail rows gives a neutral 1.0.
        Assert.Equal(1.0, clsLookups.GetRatePerGBP(mdl, "R7N"))
        Assert.Equal(1.1, clsLookups.GetFirstRateForContract(mdl, "R7B9A"))
        Assert.Equal(1.0, clsLookups.GetFirstRateForContract(mdl, "R7B9NONE"))

        ' GetExchangeRate: 0 without a detail row, 1 for a missing rate, else the rate.
        NewCurrencyDetail("R7B9B", "R7U", 1.4, #1/1/2024#)
        NewCurrencyDetail("R7B9C", "R7U", 0, #1/1/2024#)
        Assert.Equal(1.4, clsSTAContractHeader.GetExchangeRate(mdl, "R7B9B"))
        Assert.Equal(1.0, clsSTAContractHeader.GetExchangeRate(mdl, "R7B9C"))
        Assert.Equal(0.0, clsSTAContractHeader.GetExchangeRate(mdl, "R7B9NONE"))

        ' GetContractExchangeRate: the invoice's profit-data rate, else the contract's first rate (found through the invoice when no contract is given).
        For Each kv In {("R7I1", 1.6), ("R7I2", 0.0)}
            Exec("INSERT INTO PCSDBA.STA_INVOICE_PROFIT_DATA (ContractNumber, InvoiceNumber, InvoiceValueGoods, InvoiceValueTotal, ExchangeRate," &
                 " SupplierPaidValue, InAspic, CustomerCreditTotal, SupplierDebitTotal, EstimateApplied) VALUES ('R7B9A', @p0, 0, 0, @p1, 0, 0, 0, 0, 0)", kv.Item1, kv.Item2)
        Next
        ' The invoice row links R7I2 to contract R7B9A.
        Exec("INSERT INTO PCSDBA.STA_INVOICES (InvoiceNumber, ContractNumber, ContainerNumber, ManuallyRaised, EstimateApplied) VALUES ('R7I2', 'R7B9A', 'C1', 0, 0)")
        Assert.Equal(1.6, clsSTAContractHeader.GetContractExchangeRate(mdl, "R7B9A", "R7I1"))
        Assert.Equal(1.1, clsSTAContractHeader.GetContractExchangeRate(mdl, "R7B9A", "R7I2"))
        ' An invoice with no profit-data row gives 1.0, even with the contract named.
        Assert.Equal(1.0, clsSTAContractHeader.GetContractExchangeRate(mdl, "R7B9A", "R7I9"))
        ' The first detail's rate was saved as 0, i.e. NULL: no positive rate, so 1.
        Exec("INSERT INTO PCSDBA.STA_INVOICE_PROFIT_DATA (ContractNumber, InvoiceNumber, InvoiceValueGoods, InvoiceValueTotal, ExchangeRate," &
             " SupplierPaidValue, InAspic, CustomerCreditTotal, SupplierDebitTotal, EstimateApplied) VALUES ('R7B9C', 'R7I3', 0, 0, 0, 0, 0, 0, 0, 0)")
        Assert.Equal(1.0, clsSTAContractHeader.GetContractExchangeRate(mdl, "R7B9C", "R7I3"))

        ' Contract currency: the live SO's (or PO's) currency or its title, else the customer's (supplier's) company code without "SEA_".
        Dim intCustomer As Integer = NewCompany("R7 Buyer B9")
        Dim intSupplier As Integer = NewCompany("R7 Seller B9")
        ' Only the customer gets a company code, 'SEA_EUR'. The fallback strips "SEA_" to give
        ' "EUR". The supplier's code stays unset, and the purchase side reads "UNKNOWN".
        Exec("UPDATE PCSDBA.STA_COMPANIES SET COMPANY = 'SEA_EUR' WHERE CompanyID = @p0", intCustomer)
        NewContractHeader("R7B9D", intCustomer, intSupplier)
        ' Status 'ZZ' does not make this order live, so its USD is ignored and the customer
        ' fallback applies.
        NewDocument("R7SO1", "SO", "ZZ", "R7B9D", "USD")
        Assert.Equal("EUR", clsLookups.GetContractCurrency(mdl, "R7B9D", False))
        Assert.Equal("UNKNOWN", clsLookups.GetContractCurrency(mdl, "R7B9D", False, True))
        ' Status 'A' orders are live. The SO's R7U is used, or its title "R7 Dollar" when the
        ' third argument is True, and the PO's GBP is used for the purchase side.
        NewDocument("R7SO2", "SO", "A", "R7B9D", "R7U")
        NewDocument("R7PO2", "PO", "A", "R7B9D", "GBP")
        Assert.Equal("R7U", clsLookups.GetContractCurrency(mdl, "R7B9D", False))
        Assert.Equal("R7 Dollar", clsLookups.GetContractCurrency(mdl, "R7B9D", True))
        Assert.Equal("GBP", clsLookups.GetContractCurrency(mdl, "R7B9D", False, True))
        ' An unknown contract has neither documents nor companies and gives "".
        Assert.Equal("", clsLookups.GetContractCurrency(mdl, "R7B9NONE", False))

        Dim dt As DataTable = clsDatasets.GetProactisCurrencyDataTable(mdl)
        Dim codes As String() = dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CODE"))).ToArray()
        ' The rows must already be in case-insensitive CODE order, with the master title as
        ' DESCRIPTION.
        Assert.Equal(codes.OrderBy(Function(c) c, StringComparer.OrdinalIgnoreCase).ToArray(), codes)
        Assert.Equal("R7 Dollar", dt.Rows(Array.IndexOf(codes, "R7U"))("DESCRIPTION"))
    End Sub

End Class
