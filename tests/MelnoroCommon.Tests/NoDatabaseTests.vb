''' <summary>
''' The jobs that need no database: SQL fragments, fixed code lists, product descriptions.
''' </summary>
Public Class NoDatabaseTests

    <Fact>
    Public Sub EstimateFragmentsSelectTheCrossReferencedEstimate()
        Dim strSql As String = clsEstimate.GetEstimateDocNoFromContract("CC'01", "SO")
        Assert.StartsWith("(", strSql)
        Assert.EndsWith(")", strSql)
        Assert.Contains("WHERE MATCH_NO = ", strSql)
        Assert.Contains("REFERENCE_1 = 'CC''01'", strSql)
        Assert.Contains("DOCUMENT_TYPE = 'SO'", strSql)

        ' The invoice form returns a complete SELECT, not a parenthesised fragment. It lists
        ' DOCUMENT_NO values whose MATCH_NO is among those found for the invoice document, and it
        ' ends on the CE document-type filter.
        strSql = clsEstimate.GetEstimateDocNoFromInvoice("SFSI7", True, True)
        Assert.StartsWith("SELECT DOCUMENT_NO", strSql)
        Assert.Contains("WHERE MATCH_NO IN ", strSql)
        Assert.Contains("WHERE DOCUMENT_NO = 'SFSI7'", strSql)
        Assert.EndsWith("DOCUMENT_TYPE = 'CE'", strSql)
    End Sub

    <Fact>
    Public Sub SurchargeCodeListsAndDefaults()
        Dim dt As DataTable = clsSurcharges.GetSurchargeApplications()
        ' The array comparison checks the CODE column row by row, so the same codes in another
        ' order would fail.
        Assert.Equal(New String() {"XXX", "VS", "VP", "PS", "PP", "US", "UP"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CODE"))).ToArray())
        dt = clsSurcharges.GetSurchargeLevels()
        ' Joining the codes into one string shows each level code is one character long, in this
        ' exact order.
        Assert.Equal("XCIOERNPT", String.Join("", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CODE")))))

        ' GetDefaultSurcharge is given only this in-memory set: one table with SURCHARGE_CODE and
        ' a Double DEFAULT_VALUE.
        Dim ds As New DataSet
        ds.Tables.Add()
        ds.Tables(0).Columns.Add("SURCHARGE_CODE")
        ds.Tables(0).Columns.Add("DEFAULT_VALUE", GetType(Double))
        ds.Tables(0).Rows.Add("LEV", 2.5)
        ds.Tables(0).Rows.Add("CRED", 0.75)
        Assert.Equal(0.75, clsSurcharges.GetDefaultSurcharge(ds, "CRED"))
        ' A code with no row gives 0 rather than raising an error.
        Assert.Equal(0, clsSurcharges.GetDefaultSurcharge(ds, "LOC"))
    End Sub

    <Fact>
    Public Sub DescribeProductSplitsTheNumberedLayers()
        ' The layer digits split the name. The first part is upper-cased and followed by a colon,
        ' later parts are joined by comma and space, and a full stop closes it. With True only the
        ' first part returns; one part gets no punctuation; Nothing gives "".
        Assert.Equal("APPLE: GREEN, LARGE.", clsSTAProduct.DescribeProduct("Apple1Green2Large"))
        Assert.Equal("APPLE", clsSTAProduct.DescribeProduct("Apple1Green2Large", True))
        Assert.Equal("COD", clsSTAProduct.DescribeProduct("Cod"))
        Assert.Equal("", clsSTAProduct.DescribeProduct(Nothing))
    End Sub

    <Fact>
    Public Sub LocalAppAndVersionNamesTheSystemFiles()
        ' gstrAppTitle is shared state, so the old title is kept here and put back after the
        ' check.
        Dim strSaved As String = clsGlobals.gstrAppTitle
        clsGlobals.gstrAppTitle = "Trader"
        ' The result is the application title followed by " V4 System Files".
        Assert.Equal("Trader V4 System Files", clsGlobals.LocalAppAndVersion())
        clsGlobals.gstrAppTitle = strSaved
    End Sub

    <Fact>
    Public Sub FixedChoiceCombosListCodesAndDescriptions()
        ' Each pair holds the CODE expected on the first item and the fill method under test.
        Dim fill As New List(Of Tuple(Of String, Action(Of ComboBox))) From {
            Tuple.Create(Of String, Action(Of ComboBox))("XXX", AddressOf clsPopulate.PopulateReportComboDM),
            Tuple.Create(Of String, Action(Of ComboBox))("XXX", AddressOf clsPopulate.PopulateReportComboAS),
            Tuple.Create(Of String, Action(Of ComboBox))("A", AddressOf clsPopulate.PopulateSTASStatusCombo),
            Tuple.Create(Of String, Action(Of ComboBox))("20", AddressOf clsPopulate.PopulateSTAContainerCombo),
            Tuple.Create(Of String, Action(Of ComboBox))("0", AddressOf clsPopulate.PopulateSTAProductTableCombo),
            Tuple.Create(Of String, Action(Of ComboBox))("0", AddressOf clsPopulate.PopulateSTAMasterTableCombo),
            Tuple.Create(Of String, Action(Of ComboBox))("XX", AddressOf clsPopulate.PopulateAdjustmentTypesCombo)}
        For Each t In fill
            Using cbo As New ComboBox
                ' A ComboBox that is not on a form has no BindingContext. Without one, a bound
                ' DataSource never fills Items, and the count below would be zero.
                cbo.BindingContext = New BindingContext
                t.Item2.Invoke(cbo)
                Assert.Equal("DESCRIPTION", cbo.DisplayMember)
                Assert.True(cbo.Items.Count > 1)
                ' Items are DataRowViews, so each fill method binds a table with CODE and
                ' DESCRIPTION columns.
                Assert.Equal(t.Item1, CStr(CType(cbo.Items(0), DataRowView)("CODE")))
            End Using
        Next
    End Sub

End Class
