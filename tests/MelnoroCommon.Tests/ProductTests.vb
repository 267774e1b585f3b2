''' <summary>
''' Products and layered product codes through clsSTAProduct and the product-code
''' table classes against the SQL Server stand-in. Codes start with "P7" so no other test meets them.
''' </summary>
<Collection("Database")>
Public Class ProductTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own logon from the shared
    ''' collection fixture.
    ''' </summary>
    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon

    Public Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    ''' <summary>Saves one row of product-code table 1-5 (commodity, type/specie, descriptions 1-3) as its class does.</summary>
    Private Function SaveElement(ByVal intTable As Integer, ByVal strCode As String, ByVal strDescription As String,
                                 Optional ByVal bytActive As Byte = 1) As String
        ' The five table classes are driven late-bound through the same member names
        ' (ConnectString, Code, Description, Active, Save, ErrorMessage), and tables 1 to 5 map to
        ' them in this order.
        Dim o As Object
        Select Case intTable
            Case 1 : o = New clsZENTEZOProdCommodity
            Case 2 : o = New clsSTAProdTypeSpecie
            Case 3 : o = New clsZENTEZOProdDescription1
            Case 4 : o = New clsSTAProdDescription2
            Case Else : o = New clsSTAProdDescription3
        End Select
        o.ConnectString = mdl.ConnectString
        o.Code = strCode
        o.Description = strDescription
        o.Active = bytActive
        Dim strSaved As String = o.Save()
        ' Save returns the code on success; on failure the class's ErrorMessage becomes the
        ' assertion message.
        Assert.True(strSaved = strCode, CStr(o.ErrorMessage))
        Return strSaved
    End Function

    ''' <summary>
    ''' A fresh instance reads the row back, so the result reflects what was stored, not what is
    ''' held in memory.
    ''' </summary>
    Private Function StoredProductName(ByVal intID As Integer) As String
        Dim p As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductID = intID}
        Assert.True(p.Retrieve())
        Return p.ProductName
    End Function

    <Fact>
    Public Sub ProductRecordRoundTrip()
        Dim p As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductCode = "P7A1/X", .ProductName = "Apple1Green", .Active = 1}
        ' A first Save inserts and returns the new ID, which is above zero. Saving the same object
        ' again updates the row and returns the same ID.
        Dim intID As Integer = p.Save()
        Assert.True(intID > 0, p.ErrorMessage)
        p.ProductName = "Apple1Red"
        Assert.Equal(intID, p.Save())

        Dim p2 As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductCode = "P7A1/X"}
        ' RetrieveFromCode looks the product up by ProductCode alone and fills in the ID, name and
        ' Active flag.
        Assert.True(p2.RetrieveFromCode(), p2.ErrorMessage)
        Assert.Equal(intID, p2.ProductID)
        Assert.Equal("Apple1Red", p2.ProductName)
        Assert.Equal(CByte(1), p2.Active)

        Dim p3 As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductID = intID}
        Assert.True(p3.Retrieve())
        Assert.Equal("P7A1/X", p3.ProductCode)
        ' Delete returns the number of rows removed: 1 the first time, 0 once the row is gone.
        Assert.Equal(1, p3.Delete())
        Assert.False(p3.Retrieve())
        Assert.Equal(0, p3.Delete())

        Dim pMissing As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductCode = "P7A1/NONE"}
        Assert.False(pMissing.RetrieveFromCode())
        ' A code with no row fails with the same "Not a unique code" message.
        Assert.Equal("Not a unique code", pMissing.ErrorMessage)
        Dim pNoName As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductCode = "P7A1/Y"}
        ' A failed Save returns 0 and names the missing field. With a code but no name it names
        ' ProductName; with both empty it names ProductCode.
        Assert.Equal(0, pNoName.Save())
        Assert.Contains("ProductName", pNoName.ErrorMessage)
        pNoName.ProductCode = ""
        Assert.Equal(0, pNoName.Save())
        Assert.Contains("ProductCode", pNoName.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ProductCodeIsCheckedAndDescribed()
        SaveElement(1, "P7A2C", "Apple")
        SaveElement(2, "P7A2T", "Green")
        SaveElement(3, "P7A2D1", "Large")
        SaveElement(4, "P7A2D2", "Boxed")
        ' The description-3 element is saved inactive so the active-only checks below can tell the
        ' two lookups apart.
        SaveElement(5, "P7A2D3", "Frozen", 0)

        Dim strName As String = ""
        ' ValidProduct returns "" on success and builds the name in the ByRef argument. The
        ' commodity description comes first, then each later layer's description prefixed by its
        ' position: Apple, 1Green, 2Large.
        Assert.Equal("", clsSTAProduct.ValidProduct(mdl, "P7A2C/P7A2T/P7A2D1", strName))
        Assert.Equal("Apple1Green2Large", strName)
        Assert.Equal("APPLE: GREEN, LARGE.", clsSTAProduct.DescribeProduct(strName))
        ' Skipped layers leave no marker; the digits keep the layer's position.
        Assert.Equal("", clsSTAProduct.ValidProduct(mdl, "P7A2C//P7A2D1/P7A2D2/P7A2D3", strName))
        Assert.Equal("Apple2Large3Boxed4Frozen", strName)
        ' Codes compare as SQL Server compares them: case and trailing spaces do not count.
        Assert.Equal("", clsSTAProduct.ValidProduct(mdl, "p7a2c/P7A2T ", strName))
        Assert.Equal("Apple1Green", strName)

        ' Failures come back as "message|caption". The captions differ in spacing ("Entry  -"
        ' against "Entry -"), so these comparisons must match exactly.
        Assert.Equal("Commodity Code is mandatory!|Invalid Entry  - error!", clsSTAProduct.ValidProduct(mdl, "/P7A2T", strName))
        Assert.Equal("Commodity 'P7A2X' not recognised!|Invalid Entry - error!", clsSTAProduct.ValidProduct(mdl, "P7A2X", strName))
        Assert.Equal("Type/Specie P7A2X not recognised!|Invalid Entry - error!", clsSTAProduct.ValidProduct(mdl, "P7A2C/P7A2X", strName))
        ' Each slot is looked up in its own table, so P7A2D1 is valid in slot 3 but not recognised
        ' in slot 4, the description-2 slot.
        Assert.Equal("Description 2 P7A2D1 not recognised!|Invalid Entry  - error!", clsSTAProduct.ValidProduct(mdl, "P7A2C/P7A2T/P7A2D1/P7A2D1", strName))

        ' ValidProductCode takes active rows only; ValidProduct takes inactive ones as well.
        Assert.True(clsSTAProduct.ValidProductCode(mdl, "P7A2C/P7A2T//P7A2D2"))
        Assert.False(clsSTAProduct.ValidProductCode(mdl, "P7A2C/P7A2T/P7A2D1/P7A2D2/P7A2D3"))
        Assert.False(clsSTAProduct.ValidProductCode(mdl, "P7A2C/P7A2D1"))
        ' ProductElementExists returns the element's description, or "". True drops inactive rows,
        ' and the table number limits the search to one table.
        Assert.Equal("Frozen", clsSTAProduct.ProductElementExists(mdl, "P7A2D3", 5))
        Assert.Equal("", clsSTAProduct.ProductElementExists(mdl, "P7A2D3", 5, True))
        Assert.Equal("", clsSTAProduct.ProductElementExists(mdl, "P7A2D3", 4))

        Assert.Equal("Apple", clsSTAProduct.GetCommodityFromProduct(mdl, "P7A2C/P7A2T"))
        ' An unknown commodity gives "Code " plus the code rather than an empty string.
        Assert.Equal("Code P7A2Z", clsSTAProduct.GetCommodityFromProduct(mdl, "P7A2Z/P7A2T"))

        Dim p As New clsSTAProduct With {.ConnectString = mdl.ConnectString, .ProductCode = "P7A2C/P7A2T", .ProductName = "Apple1Green", .Active = 1}
        Dim intID As Integer = p.Save()
        ' For a saved product the string is "ID^code|name"; for a code with no product the code
        ' comes back unchanged.
        Assert.Equal(intID & "^P7A2C/P7A2T|Apple1Green", clsSTAProduct.GetProductString(mdl, "P7A2C/P7A2T"))
        Assert.Equal("P7A2C/P7A2D1", clsSTAProduct.GetProductString(mdl, "P7A2C/P7A2D1"))
    End Sub

    <Fact>
    Public Sub TypedProductCodeCreatesOrRenamesTheProduct()
        SaveElement(1, "P7A3C", "Cod")
        SaveElement(2, "P7A3T", "Atlantic")

        ' The incoming text is discarded: the ByRef name is replaced by the name built from the
        ' layers.
        Dim strName As String = "typed by the user"
        ' No product has this code yet, so CheckProductEntry creates one and returns its new ID.
        Dim intID As Integer = clsSTAProduct.CheckProductEntry(mdl, "P7A3C/P7A3T", strName)
        Assert.True(intID > 0)
        Assert.Equal("Cod1Atlantic", strName)
        Assert.Equal("Cod1Atlantic", StoredProductName(intID))

        ' The same code with an unchanged name (case aside) returns the product and asks nothing.
        SaveElement(2, "P7A3T", "ATLANTIC")
        Using da As New DialogAnswerer()
            Assert.Equal(intID, clsSTAProduct.CheckProductEntry(mdl, "P7A3C/P7A3T", strName))
            Assert.Empty(da.Seen)
        End Using

        ' A changed layer description renames the product when the user agrees ...
        SaveElement(2, "P7A3T", "Pacific")
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.Equal(intID, clsSTAProduct.CheckProductEntry(mdl, "P7A3C/P7A3T", strName))
            ' The refused-code dialog below records ValidProduct's two halves in the other order
            ' from its "message|caption" result.
            Assert.Equal({"Melnoro Tests|Product name has been changed - OK to save?"}, da.Seen)
        End Using
        Assert.Equal("Cod1Pacific", strName)
        Assert.Equal("Cod1Pacific", StoredProductName(intID))

        ' ... and keeps the stored name when the user cancels.
        SaveElement(2, "P7A3T", "Arctic")
        Using da As New DialogAnswerer(DialogAnswerer.Click("Cancel"))
            Assert.Equal(intID, clsSTAProduct.CheckProductEntry(mdl, "P7A3C/P7A3T", strName))
            Assert.Single(da.Seen)
        End Using
        ' Cancel leaves the stored name and also resets the ByRef name to it, so it reads
        ' Cod1Pacific, not Cod1Arctic.
        Assert.Equal("Cod1Pacific", strName)
        Assert.Equal("Cod1Pacific", StoredProductName(intID))

        ' An invalid code is refused with the check's message and creates nothing.
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.Equal(0, clsSTAProduct.CheckProductEntry(mdl, "P7A3C/P7A3X", strName))
            Assert.Equal({"Invalid Entry - error!|Type/Specie P7A3X not recognised!"}, da.Seen)
        End Using
        ' The refused code created no product, so the lookup returns the bare code.
        Assert.Equal("P7A3C/P7A3X", clsSTAProduct.GetProductString(mdl, "P7A3C/P7A3X"))
    End Sub

    <Fact>
    Public Sub StockItemIsCreatedOnceWithStockDefaults()
        ' ValidateSTAItemID creates a missing item and still returns True. The item read back
        ' shows the defaults it was given.
        Assert.True(clsSTAProduct.ValidateSTAItemID(mdl, "P7A4ITEM"))
        Dim itm As New PEx.Common.clsItem With {.ConnectString = mdl.ConnectString, .Company = mdl.CompanyCode, .ItemId = "P7A4ITEM"}
        Assert.True(itm.Retrieve(False, False), itm.ErrorMessage)
        Assert.Equal("A", itm.Status)
        Assert.Equal("Y", itm.StockItem)
        Assert.Equal("ST", itm.StockDescModule)
        Assert.Equal("TESTER", itm.InsertedBy)

        ' An existing item is kept as it is.
        itm.Status = "I"
        Assert.Equal("P7A4ITEM", itm.Save())
        Assert.True(clsSTAProduct.ValidateSTAItemID(mdl, "P7A4ITEM"))
        Dim itm2 As New PEx.Common.clsItem With {.ConnectString = mdl.ConnectString, .Company = mdl.CompanyCode, .ItemId = "P7A4ITEM"}
        Assert.True(itm2.Retrieve(False, False))
        Assert.Equal("I", itm2.Status)

    End Sub

    <Fact>
    Public Sub ProductCodeTablesRoundTrip()
        For intTable As Integer = 1 To 5
            Dim strCode As String = "P7A5T" & intTable
            ' Saving the same code twice updates the row instead of adding a second one; the
            ' retrieve below sees only the second values.
            SaveElement(intTable, strCode, "First")
            SaveElement(intTable, strCode, "Second", 0)
            Dim o As Object = Nothing
            Select Case intTable
                Case 1 : o = New clsZENTEZOProdCommodity
                Case 2 : o = New clsSTAProdTypeSpecie
                Case 3 : o = New clsZENTEZOProdDescription1
                Case 4 : o = New clsSTAProdDescription2
                Case 5 : o = New clsSTAProdDescription3
            End Select
            o.ConnectString = mdl.ConnectString
            o.Code = strCode
            Assert.True(o.Retrieve(), "table " & intTable)
            Assert.Equal("Second", CStr(o.Description))
            Assert.Equal(CByte(0), CByte(o.Active))
            ' The product check reads the same table: the saved row is an element of a product code.
            Assert.Equal("Second", clsSTAProduct.ProductElementExists(mdl, strCode, intTable))

            ' An empty description makes Save return "" and name Description. The row stays, which
            ' is why Delete still removes one row.
            o.Description = ""
            Assert.Equal("", CStr(o.Save()))
            Assert.Contains("Description", CStr(o.ErrorMessage))
            Assert.Equal(1, CInt(o.Delete()))
            Assert.False(o.Retrieve())
            Assert.Equal("", clsSTAProduct.ProductElementExists(mdl, strCode, intTable))
        Next

        ' A commodity saved with its ledger and account is a valid product code.
        Dim c As New clsZENTEZOProdCommodity With {.ConnectString = mdl.ConnectString, .Code = "P7A5C", .Description = "Hake",
                                                   .Active = 1, .Ledger = "SL", .Account = "4000"}
        Assert.Equal("P7A5C", c.Save())
        Dim c2 As New clsZENTEZOProdCommodity With {.ConnectString = mdl.ConnectString, .Code = "P7A5C"}
        Assert.True(c2.Retrieve())
        Assert.Equal("SL", c2.Ledger)
        Assert.Equal("4000", c2.Account)
        Dim strName As String = ""
        ' A single-layer code yields just the commodity description, with no digits.
        Assert.Equal("", clsSTAProduct.ValidProduct(mdl, "P7A5C", strName))
        Assert.Equal("Hake", strName)
        ' A commodity with no Code is refused: Save returns "" and the message names Code.
        Dim cNew As New clsZENTEZOProdCommodity With {.ConnectString = mdl.ConnectString, .Description = "No code"}
        Assert.Equal("", cNew.Save())
        Assert.Contains("Code", cNew.ErrorMessage)
    End Sub

End Class
