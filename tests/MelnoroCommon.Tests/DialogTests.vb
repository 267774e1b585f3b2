''' <summary>
''' The library's dialogs opened through clsShowSeafoodForms, and ucSurcharges in Contract mode, driven
''' under Xvfb; modal dialogs are answered by DialogAnswerer.
''' </summary>
<Collection("Database")>
Public Class DialogTests

    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon

    ''' <summary>
    ''' xUnit passes the shared database fixture of the "Database" collection into each new test
    ''' instance, and every SQL helper below opens its own connection with this logon's
    ''' ConnectString.
    ''' </summary>
    Public Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    <Fact>
    Public Sub ChooseStringListsTheItemsAndReturnsTheChoice()
        ' The table has two columns with different values. The listed items asserted below (DLG-A
        ' to DLG-C) show that the dialog lists the ContractNumber column and not "Other".
        Dim dt As New DataTable
        dt.Columns.Add("ContractNumber")
        dt.Columns.Add("Other")
        For Each s In {"DLG-A", "DLG-B", "DLG-C"}
            dt.Rows.Add(s, "x" & s)
        Next
        ' These font preferences are global and outlive this test. The assertions expect family
        ' "Melnoro" to pick up size 14, while family "Other" further down does not.
        clsGlobals.gcUOP.PreferredFontFace = "DejaVu Sans"
        clsGlobals.gcUOP.PreferredFontSize = 14
        Dim lstListed As New List(Of String), sngFont As Single
        Dim strChoice As String
        ' The answer runs on the dialog after the answerer's tick returns. It records the items
        ' and the font before choosing index 1 and clicking Select, so the captured values can
        ' only be asserted after the dialog has closed.
        Using da As New DialogAnswerer(Sub(frm)
                                           Dim lst = ListOf(frm)
                                           lstListed.AddRange(lst.Items.Cast(Of Object).Select(Function(o) o.ToString()))
                                           sngFont = frm.Font.Size
                                           lst.SelectedIndex = 1
                                           DialogAnswerer.Click("Select")(frm)
                                       End Sub)
            ' This call blocks in the modal loop until the dialog closes. The answerer's timer
            ' keeps ticking on this thread meanwhile, which is how the dialog gets answered.
            strChoice = clsShowSeafoodForms.ShowChooseStringForm(mdl, "Choose Contract", "Pick one", "Melnoro", dt)
            ' The part after "|" is the dialog's label texts joined by spaces. Here that is the
            ' title followed by the prompt.
            Assert.Equal("Choose Contract|Choose Contract Pick one", da.Seen.Single())
        End Using
        Assert.Equal(New String() {"DLG-A", "DLG-B", "DLG-C"}, lstListed.ToArray())
        Assert.Equal(14, sngFont)
        ' Index 1 of the three rows gives the second string, DLG-B.
        Assert.Equal("DLG-B", strChoice)

        ' Another family keeps the designer font; an empty list leaves Select disabled and Cancel gives Nothing.
        Dim blnEnabled As Boolean = True
        Using da As New DialogAnswerer(Sub(frm)
                                           sngFont = frm.Font.Size
                                           blnEnabled = ButtonOf(frm, "Select").Enabled
                                           DialogAnswerer.Click("Cancel")(frm)
                                       End Sub)
            ' Clone copies the columns but no rows, so the list is empty.
            strChoice = clsShowSeafoodForms.ShowChooseStringForm(mdl, "Choose", "", "Other", dt.Clone())
        End Using
        ' This only checks that the size 14 preference was not applied. It does not check for any
        ' particular designer size.
        Assert.NotEqual(14, sngFont)
        Assert.False(blnEnabled)
        Assert.Null(strChoice)
    End Sub

    <Fact>
    Public Sub ChooseStringWarnsOnOKWithNothingSelectedAndStaysOpen()
        Dim dt As New DataTable
        dt.Columns.Add("ContractNumber")
        dt.Rows.Add("DLG-X")
        dt.Rows.Add("DLG-Y")
        Dim strChoice As String, blnOpen As Boolean
        ' The answers are used in order, one per modal form. The OK answer is kept for the warning
        ' box that opens when Select is clicked with nothing selected.
        Using da As New DialogAnswerer(Sub(frm)
                                           Dim lst = ListOf(frm)
                                           lst.SelectedIndex = 1
                                           ' OnDoubleClick is protected, so reflection is used to
                                           ' raise the list's DoubleClick handling while item 1 is
                                           ' selected.
                                           GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lst, {EventArgs.Empty})
                                           lst.ClearSelected()
                                           ' The warning opens modally inside this click. The next
                                           ' tick answers it with OK, which is possible only
                                           ' because this answer itself ran after its own tick had
                                           ' returned.
                                           DialogAnswerer.Click("Select")(frm)
                                           ' The answer captures the dialog's visibility right
                                           ' after the warning is dismissed, so the test can show
                                           ' that a failed Select leaves it open.
                                           blnOpen = frm.Visible
                                           lst.SelectedIndex = 0
                                           DialogAnswerer.Click("Select")(frm)
                                       End Sub, DialogAnswerer.Click("OK"))
            strChoice = clsShowSeafoodForms.ShowChooseStringForm(mdl, "Choose Contract", "", "Melnoro", dt)
            ' Seen(0) is the choose dialog and Seen(1) is the warning box.
            Assert.Equal(2, da.Seen.Count)
            Assert.EndsWith("|You must select an item from the list!", da.Seen(1))
        End Using
        Assert.True(blnOpen)
        ' DLG-X at index 0, not DLG-Y, is expected, because the final Select decides the returned
        ' string.
        Assert.Equal("DLG-X", strChoice)
    End Sub

    <Fact>
    Public Sub ChooseValueReturnsTheChosenCode()
        Dim dt As New DataTable
        dt.Columns.Add("CODE")
        dt.Columns.Add("DESCRIPTION")
        dt.Rows.Add("7", "Cold store North")
        dt.Rows.Add("12", "Cold store South")
        Dim lstListed As New List(Of String)
        Dim intChoice As Integer
        Using da As New DialogAnswerer(Sub(frm)
                                           Dim lst = ListOf(frm)
                                           For i = 0 To lst.Items.Count - 1
                                               ' GetItemText returns each item's displayed text,
                                               ' which here is the DESCRIPTION column.
                                               lstListed.Add(lst.GetItemText(lst.Items(i)))
                                           Next
                                           lst.SelectedIndex = 1
                                           DialogAnswerer.Click("Select")(frm)
                                       End Sub)
            intChoice = clsShowSeafoodForms.ShowChooseValueForm(mdl, "Cold store", "Select a cold store", "Melnoro", dt)
        End Using
        Assert.Equal(New String() {"Cold store North", "Cold store South"}, lstListed.ToArray())
        ' Row 2's CODE is the string "12", and the dialog returns it as the integer 12.
        Assert.Equal(12, intChoice)

        ' OK with nothing selected warns and keeps the dialog open for a choice.
        Using da As New DialogAnswerer(Sub(frm)
                                           ' This is the same nothing-selected warning as in the
                                           ' string dialog. The second answer clicks OK on it, and
                                           ' then index 0 is chosen.
                                           ListOf(frm).ClearSelected()
                                           DialogAnswerer.Click("Select")(frm)
                                           ListOf(frm).SelectedIndex = 0
                                           DialogAnswerer.Click("Select")(frm)
                                       End Sub, DialogAnswerer.Click("OK"))
            intChoice = clsShowSeafoodForms.ShowChooseValueForm(mdl, "Cold store", "", "Melnoro", dt)
            Assert.EndsWith("|You must select an item from the list!", da.Seen.Last())
        End Using
        Assert.Equal(7, intChoice)
    End Sub

    <Fact>
    Public Sub CreditLimitInfoShowsTheFiguresOfTheCustomersContracts()
        ' The customer gets a 100,000 EUR credit insurance limit, which is the starting figure for
        ' the balances asserted at the end.
        Exec("INSERT INTO PCSDBA.STA_COMPANIES (CompanyName, CreditInsuranceLimit, Currency, BankCollection, Active, AlwaysCreditInsure)" &
             " VALUES (@Name, 100000, 'EUR', 0, 1, 0)", "@Name", "DLG Credit Customer")
        ' The customer is looked up again by name to get its generated CompanyID, so the name must
        ' match exactly one row.
        Dim intCustomer As Integer = CInt(Exec("SELECT CompanyID FROM PCSDBA.STA_COMPANIES WHERE CompanyName = @Name", "@Name", "DLG Credit Customer"))
        ' This contract 15,000; other open contracts 20,000 and a cash one of 5,000 (left out); unpaid invoice 30,000.
        For Each c In {New With {.No = "DLGC1", .Progress = "NC", .Cash = 0, .Doc = "SO", .Value = 15000},
                       New With {.No = "DLGC2", .Progress = "NC", .Cash = 0, .Doc = "SO", .Value = 20000},
                       New With {.No = "DLGC3", .Progress = "IE", .Cash = 1, .Doc = "SO", .Value = 5000},
                       New With {.No = "DLGC4", .Progress = "IV", .Cash = 0, .Doc = "SI", .Value = 30000}}
            ' Each contract belongs to the customer. CashContract 1 marks DLGC3, which is the
            ' contract excluded from the figures.
            Exec("INSERT INTO PCSDBA.STA_CONTRACT_HEADERS (ContractNumber, CustomerID, ShippingComplete, ClaimsComplete, Progress, WasCancelled, CashContract, Viewed)" &
                 " VALUES (@No, @Cust, 0, 0, @Progress, 0, @Cash, 0)", "@No", c.No, "@Cust", intCustomer, "@Progress", c.Progress, "@Cash", c.Cash)
            ' The document number is built as "SF" + type + contract, for example "SFSODLGC1". The
            ' contract number goes in REFERENCE_1, which is how a document is tied to its
            ' contract.
            AddDocument("SF" & c.Doc & c.No, c.Doc, c.No, c.Value)
        Next

        ' The expected row order of the DataType column is Account, Contract, Uninvoiced, Unpaid.
        Dim dt As DataTable = clsSTACompany.GetCreditInfo(mdl, "DLGC1", intCustomer, True)
        Assert.Equal("Account Contract Uninvoiced Unpaid", String.Join(" ", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DataType")))))
        Dim dicShown As New Dictionary(Of String, String)
        Using da As New DialogAnswerer(Sub(frm)
                                           ' Only labels whose names end in "Data" are kept, keyed
                                           ' by name, so the figures can be asserted after the
                                           ' dialog closes.
                                           For Each lbl In DialogAnswerer.AllControls(frm).OfType(Of Label).Where(Function(l) l.Name.EndsWith("Data"))
                                               dicShown(lbl.Name) = lbl.Text
                                           Next
                                           DialogAnswerer.Click("Done")(frm)
                                       End Sub)
            clsShowSeafoodForms.ShowCreditLimitInfo(mdl, "Credit limit", "DLG Credit Customer", dt, "DLGC1")
            Assert.StartsWith("Credit limit|", da.Seen.Single())
        End Using
        ' Figures are expected with thousands separators and no decimals.
        Assert.Equal("100,000", dicShown("lblCreditLimitData"))
        Assert.Equal("EUR", dicShown("lblCurrencyData"))
        Assert.Equal("30,000", dicShown("lblUnPaidsData"))
        Assert.Equal("20,000", dicShown("lblUninvoicedData"))
        ' The first balance is 100,000 - 30,000 unpaid - 20,000 uninvoiced = 50,000.
        Assert.Equal("50,000", dicShown("lblCreditLimitBal1Data"))
        Assert.Equal("15,000", dicShown("lblThisContractData"))
        ' The second balance is 50,000 - 15,000 for this contract = 35,000.
        Assert.Equal("35,000", dicShown("lblCreditLimitBal2Data"))
    End Sub

    <Fact>
    Public Sub ContractSurchargesLoadEditSaveAndDelete()
        Const strContract As String = "DLGS1"
        ' The sales order (20,000) and the purchase order (16,000) are the bases for the
        ' percentage surcharges.
        AddDocument("SFSODLGS1", "SO", strContract, 20000)
        AddDocument("SFPODLGS1", "PO", strContract, 16000)
        For Each s In {New With {.Code = "BANKV", .Pct = 0.0, .Value = 150.0},
                       New With {.Code = "CRED", .Pct = 1.5, .Value = 0.0},
                       New With {.Code = "SPC", .Pct = 2.0, .Value = 0.0}}
            Dim sc As New clsSTASurchargeContract
            sc.ConnectString = mdl.ConnectString
            sc.ContractNumber = strContract
            sc.SurchargeCode = s.Code
            sc.SurchargePercentage = s.Pct
            sc.SurchargeValue = s.Value
            ' Save is expected to return the contract number when it succeeds.
            Assert.Equal(strContract, sc.Save())
        Next

        ' The control is hosted on a real form, shown under Xvfb. Both objects are disposed when
        ' the Using block ends.
        Using frm As New Form, ucs As New ucSurcharges
            ucs.Dock = DockStyle.Fill
            frm.Controls.Add(ucs)
            ucs.DatabaseLogon = mdl
            ucs.DataMode = "Contract"
            ucs.ContractNo = strContract
            frm.Show()
            ucs.SetMode(False)
            ' PopulateSurcharges returns the number of rows it loaded, one per saved surcharge.
            Assert.Equal(3, ucs.PopulateSurcharges())
            Dim dgv As DataGridView = ucs.Controls.OfType(Of DataGridView).Single()
            ' Value (VS) as is, CRED 1.5 % of the sales order, SPC 2 % of the purchase order.
            Assert.Equal("CRED=300.00 BANKV=150.00 SPC=320.00", String.Join(" ", dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(2).Value & "=" & r.Cells(8).Value)))
            ' The total is 300 + 150 + 320 = 770. That is 1.5 % of 20,000, plus the fixed 150,
            ' plus 2 % of 16,000.
            Assert.Equal(770, ucs.TotalCalculatedValue)
            Assert.True(ucs.GridContainsSurcharge("SPC"))

            ' Edit BANKV's value, set CRED's percentage to zero (asked: delete it? Yes) and save.
            RowOf(dgv, "BANKV").Cells(4).Value = "175.00"
            ' In this grid, cell 2 is the code, 4 the value, 5 the percentage and 8 the calculated
            ' value. CRED already has value 0, so a zero percentage makes it a zero surcharge.
            RowOf(dgv, "CRED").Cells(5).Value = "0"
            Using da As New DialogAnswerer(DialogAnswerer.Click("Yes"))
                ' The delete question is answered Yes, and the save still reports success.
                Assert.True(ucs.SaveSurcharges())
                ' Cutting the string at "|" drops the caption so that only the message is
                ' compared.
                Assert.Equal("|Surcharge code CRED is zero value. Delete it?", da.Seen.Single().Substring(da.Seen.Single().IndexOf("|"c)))
            End Using
            ' CRED is gone, BANKV now has value 175, and SPC keeps 2 % with value 0. CDbl renders
            ' 175.0 as "175".
            Assert.Equal("BANKV:0:175 SPC:2:0", ContractSurcharges(strContract))

            ' The grid's menu: Show detail is off in Contract mode; Delete asks, deletes the row and reloads.
            Dim cms = dgv.ContextMenuStrip.Items.Cast(Of ToolStripItem)
            ' Menu items are found by their text.
            Assert.False(cms.Single(Function(i) i.Text = "Show detail").Enabled)
            ' The grid is reloaded after the save, before a row is chosen for Delete.
            ucs.PopulateSurcharges()
            ' Setting CurrentCell selects the row that the Delete item acts on.
            dgv.CurrentCell = RowOf(dgv, "SPC").Cells(2)
            ' Two modal boxes are expected: the delete confirmation, answered Yes, and a following
            ' message, answered OK.
            Using da As New DialogAnswerer(DialogAnswerer.Click("Yes"), DialogAnswerer.Click("OK"))
                cms.Single(Function(i) i.Text = "Delete").PerformClick()
                Assert.Equal(2, da.Seen.Count)
            End Using
            Assert.Equal("BANKV:0:175", ContractSurcharges(strContract))
            ' After the reload only BANKV remains in the grid.
            Assert.Equal(1, ucs.RowCount)
            Assert.False(ucs.GridContainsSurcharge("SPC"))
        End Using
    End Sub

    Private Shared Function ListOf(ByVal frm As Form) As ListBox
        ' Single throws unless the dialog holds exactly one ListBox, searched through all nested
        ' controls.
        Return DialogAnswerer.AllControls(frm).OfType(Of ListBox).Single()
    End Function

    Private Shared Function ButtonOf(ByVal frm As Form, ByVal strText As String) As Button
        ' Buttons are matched the same way DialogAnswerer.Click matches them, with "&" removed
        ' from the text.
        Return DialogAnswerer.AllControls(frm).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = strText)
    End Function

    Private Shared Function RowOf(ByVal dgv As DataGridView, ByVal strCode As String) As DataGridViewRow
        ' Column 2 holds the surcharge code. Single throws if the code is absent or appears more
        ' than once.
        Return dgv.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(2).Value) = strCode)
    End Function

    ''' <summary>The contract's surcharge rows as "CODE:percentage:value", by code.</summary>
    Private Function ContractSurcharges(ByVal strContract As String) As String
        ' ISNULL turns a missing percentage or value into 0, so the CDbl calls below never receive
        ' DBNull.
        Using cn As New SqlConnection(mdl.ConnectString), cmd As New SqlCommand("SELECT SURCHARGE_CODE, ISNULL(SURCHARGE_PERCENTAGE, 0), ISNULL(SURCHARGE_VALUE, 0)" &
                " FROM PCSDBA.STA_SURCHARGES_CONTRACT WHERE ContractNumber = @No ORDER BY SURCHARGE_CODE", cn)
            cmd.Parameters.AddWithValue("@No", strContract)
            cn.Open()
            Dim lst As New List(Of String)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    ' Each row becomes CODE:percentage:value, and ORDER BY keeps the codes
                    ' alphabetical.
                    lst.Add(rdr.GetString(0) & ":" & CDbl(rdr(1)) & ":" & CDbl(rdr(2)))
                End While
            End Using
            Return String.Join(" ", lst)
        End Using
    End Function

    Private Sub AddDocument(ByVal strDocNo As String, ByVal strType As String, ByVal strContract As String, ByVal dblValue As Double)
        ' Every document is stored with status 'AU', currency EUR and exchange rate 1, so its net
        ' value is already in EUR.
        Exec("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE, STATUS, REFERENCE_1, DOCUMENT_CURRENCY, EXCHANGE_RATE, DOCUMENT_NET_VALUE)" &
             " VALUES (@Company, @DocNo, @Type, 'AU', @Contract, 'EUR', 1, @Value)",
             "@Company", TestSetup.Company, "@DocNo", strDocNo, "@Type", strType, "@Contract", strContract, "@Value", dblValue)
    End Sub

    ''' <summary>Runs one statement with name/value parameter pairs; returns the first value it selects.</summary>
    Private Function Exec(ByVal strSql As String, ByVal ParamArray pairs() As Object) As Object
        Using cn As New SqlConnection(mdl.ConnectString), cmd As New SqlCommand(strSql, cn)
            ' The pairs are read two at a time: the even index is the parameter name and the next
            ' item is its value.
            For i = 0 To pairs.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(pairs(i)), pairs(i + 1))
            Next
            cn.Open()
            ' ExecuteScalar returns the first column of the first row. For an INSERT it returns
            ' Nothing, and callers ignore that.
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Class
