''' <summary>
''' A caller of the library: sets up the logon and clsGlobals as a trading program does at start-up,
''' lets the user choose a contract and shows its surcharges in ucSurcharges, with Save.
''' Usage: MelnoroExample.exe "connection string" [company code]
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ' Exit code 2 marks a missing connection string; the company code is optional.
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: MelnoroExample.exe ""<connection string>"" [company code]")
            Environment.Exit(2)
        End If

        Dim dl As New PEx.Common.clsDatabaseLogon
        dl.ConnectString = args(0)
        ' A missing second argument gives company "SEA".
        dl.CompanyCode = If(args.Length > 1, args(1), "SEA")
        dl.UserName = Environment.UserName
        dl.AppAndVersion(2) = "Melnoro Example"
        dl.AppAndVersion(4) = "1.0"

        clsGlobals.gdl = dl
        clsGlobals.gstrAppTitle = "Melnoro Example"
        clsGlobals.gcUOP = New PEx.Common.clsUserOptions
        clsGlobals.gcSTASS = New clsSTASystemSettings
        clsGlobals.gcSTASS.ConnectString = dl.ConnectString
        clsGlobals.gcSTASS.SettingsID = 1
        clsGlobals.gcSTASS.Retrieve()

        Application.EnableVisualStyles()

        Dim dsContracts As DataSet = clsDatasets.GetContractList(dl, "AC", False)
        ' A Nothing result becomes an empty table, and a table without columns gets one
        ' ContractNumber column, so the chooser always receives a table with at least one column.
        Dim dtContracts As DataTable = If(dsContracts Is Nothing, New DataTable, dsContracts.Tables(0))
        If dtContracts.Columns.Count = 0 Then dtContracts.Columns.Add("ContractNumber")

        Dim strContract As String = clsShowSeafoodForms.ShowChooseStringForm(dl, "Choose Contract", _
            "Select the contract whose surcharges you want to see", "Melnoro", dtContracts)
        ' A Nothing or empty choice ends Main before any window opens.
        If strContract Is Nothing OrElse strContract = "" Then Exit Sub

        Dim frm As New Form
        frm.Text = "Surcharges for contract " & strContract
        frm.Size = New Size(900, 420)
        Dim ucs As New ucSurcharges
        ucs.Dock = DockStyle.Fill
        ucs.DatabaseLogon = dl
        ucs.DataMode = "Contract"
        ucs.ContractNo = strContract
        Dim btnSave As New Button
        btnSave.Text = "&Save"
        btnSave.Dock = DockStyle.Bottom
        ' A confirmation is shown only when SaveSurcharges returns True; on False nothing is shown
        ' here.
        AddHandler btnSave.Click, Sub()
                                      If ucs.SaveSurcharges() Then MessageBox.Show("Surcharges saved.", frm.Text)
                                  End Sub
        ' The Fill control is added before the button because WinForms docks the last-added
        ' control first. The button then takes the bottom strip and ucs fills the rest; in the
        ' other order ucs would cover the button.
        frm.Controls.Add(ucs)
        frm.Controls.Add(btnSave)
        ' These calls run in Load, after the logon, mode and contract number have been set above.
        AddHandler frm.Load, Sub()
                                 ucs.SetMode(False)
                                 ucs.PopulateSurcharges()
                             End Sub
        ' Application.Run blocks until the form is closed, so Main ends with the window.
        Application.Run(frm)
    End Sub

End Module
