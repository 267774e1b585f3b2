' Reads and writes rows of the STA product and brand tables through ADO.NET, and checks product
' codes made of up to five separator-delimited parts against five lookup tables. A clsSTAProduct
' instance carries a connection string plus an ID, code, name and active flag. Retrieve or
' RetrieveFromCode loads them, Save or Delete writes them, and query failures are recorded in
' ErrorMessage rather than thrown. Its shared methods connect through a clsDatabaseLogon instead.
' ValidProduct splits a code, checks each part through ProductElementExists and joins the part
' descriptions with digits, which DescribeProduct later splits apart again. CheckProductEntry runs
' that check before finding or inserting the product row, and clsSTABrand follows the same
' load-and-save pattern for brands.
Imports PEx.Common
Imports PEx.Net
Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Instance members work on the fields below and need ConnectString set first; each call opens and
''' closes its own connection. Shared members ignore instance state and connect through the
''' clsDatabaseLogon passed in.
''' </summary>
Public Class clsSTAProduct

    Private mstrConnection As String
    ''' <summary>
    ''' When True, the messages of caught exceptions are also written to the console.
    ''' </summary>
    Private mblnTesting As Boolean
    ''' <summary>
    ''' Instance methods set this only on failure and never clear it, so it can still hold an
    ''' earlier call's message.
    ''' </summary>
    Private mstrErrorMessage As String

    Private mintProductID As Integer
    Private mstrProductCode As String
    Private mstrProductName As String
    ''' <summary>
    ''' Read from and written to the Active column as-is; it stays 0 unless set or loaded.
    ''' </summary>
    Private mbytActive As Byte

    ''' <summary>
    ''' Loads all four fields from the STA_PRODUCTS row whose ProductCode equals mstrProductCode,
    ''' and returns True only when exactly one row matches. Zero matches and several matches both
    ''' leave the fields unchanged and set the 'Not a unique code' message.
    ''' </summary>
    Public Function RetrieveFromCode() As Boolean

        Dim strSQL As String
        Dim sqlConnect As New SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drLookup As DataRow

        RetrieveFromCode = False

        sqlConnect.ConnectionString = mstrConnection
        ' The connection is opened before the Try, so a failure to connect is not caught here and
        ' reaches the caller.
        sqlConnect.Open()

        Try
            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PRODUCTS" & vbNewLine
            strSQL = strSQL & " WHERE ProductCode = @ProductCode" & vbNewLine

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            ' If() swaps a Nothing code for an empty string, so the parameter always carries a
            ' string value.
            sqlCommand.Parameters.AddWithValue("@ProductCode", If(mstrProductCode, ""))
            sqlDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dsLookup, "Lookup")

            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                ' The item values are converted implicitly to the field types. A DBNull in any of
                ' these columns raises an exception, which the Catch turns into ErrorMessage.
                mintProductID = drLookup.Item("ProductID")
                mstrProductCode = drLookup.Item("ProductCode")
                mstrProductName = drLookup.Item("ProductName")
                mbytActive = drLookup.Item("Active")
                RetrieveFromCode = True
            Else
                mstrErrorMessage = "Not a unique code"
            End If

            sqlDataAdapter = Nothing
            dsLookup = Nothing
        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try

        sqlConnect.Close()

    End Function

    ''' <summary>
    ''' Builds 'ProductID^ProductCode|ProductName' for the product whose code matches; for example,
    ''' ID 42, code AB and name Apples give '42^AB|Apples'. If not exactly one row matches, or any
    ''' step fails, the input code comes back unchanged, because the result is seeded with it and
    ''' the exception is swallowed.
    ''' </summary>
    Public Shared Function GetProductString(ByVal dl As clsDatabaseLogon, ByVal strProductCode As String) As String

        Dim strSQL As String
        Dim dsLookup As DataSet
        Dim drLookup As DataRow
        Dim sqlConnect As SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter

        GetProductString = strProductCode

        Try
            sqlConnect = New SqlConnection
            sqlConnect.ConnectionString = dl.ConnectString
            sqlConnect.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PRODUCTS" & vbNewLine
            strSQL = strSQL & " WHERE ProductCode = @ProductCode"

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            sqlCommand.Parameters.AddWithValue("@ProductCode", If(strProductCode, ""))
            sqlDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dsLookup, "Lookup")

            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                ' Assigning the integer ID to the String result turns it into text, so the
                ' following & and + join strings.
                GetProductString = drLookup.Item("ProductID")
                GetProductString = GetProductString & "^"
                GetProductString = GetProductString + drLookup.Item("ProductCode")
                GetProductString = GetProductString & "|"
                GetProductString = GetProductString + drLookup.Item("Productname")
            End If

            sqlDataAdapter = Nothing
            dsLookup = Nothing
            sqlConnect.Close()
        Catch ex As Exception
        Finally
            ' Runs whether or not the query succeeded; the earlier Close inside the Try does not
            ' stop it.
            If sqlConnect IsNot Nothing Then sqlConnect.Close()
        End Try

    End Function

    ''' <summary>
    ''' Until a commodity row is found, the result is "Code " followed by what ssLeftOfChar
    ''' gives for the separator. Database errors reach the caller.
    ''' </summary>
    Public Shared Function GetCommodityFromProduct(ByVal dl As clsDatabaseLogon, _
                                                   ByVal strProductCode As String) As String

        Dim strSQL As String
        Dim dsLookup As DataSet
        Dim drLookup As DataRow
        Dim sqlConnect As SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter

        GetCommodityFromProduct = "Code " & ssLeftOfChar(strProductCode, clsGlobals.gstrProductCodeSeparator)

        sqlConnect = New SqlConnection
        sqlConnect.ConnectionString = dl.ConnectString
        sqlConnect.Open()

        Try
        strSQL = "SELECT Description"
        strSQL += " FROM PCSDBA.STA_PROD_COMMODITY"
        strSQL += " WHERE Code = @Code"

        sqlCommand = New SqlCommand(strSQL, sqlConnect)
        ' The same ssLeftOfChar result used for the default is the Code looked up.
        sqlCommand.Parameters.AddWithValue("@Code", If(ssLeftOfChar(strProductCode, clsGlobals.gstrProductCodeSeparator), ""))
        sqlDataAdapter = New SqlDataAdapter
        dsLookup = New DataSet("dsLookup")
        sqlDataAdapter.SelectCommand = sqlCommand
        sqlDataAdapter.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count > 0 Then
            drLookup = dsLookup.Tables(0).Rows(0)
            ' Item(0) is Description, the only column selected; if several rows match, the first
            ' one's value is used.
            GetCommodityFromProduct = drLookup.Item(0)
        End If

        sqlDataAdapter = Nothing
        dsLookup = Nothing
        Finally
        sqlConnect.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validates the code, then finds or creates the STA_PRODUCTS row and returns its ProductID. It
    ''' returns 0 when validation fails, when a new product has no name, or when the insert does not
    ''' report one row. strProductName is ByRef: ValidProduct first replaces it with the name built
    ''' from the code's part descriptions, and it is set back to the stored name if the user
    ''' declines to save a change.
    ''' </summary>
    Public Shared Function CheckProductEntry(ByVal dl As clsDatabaseLogon, _
                                             ByVal strProductCode As String, _
                                             ByRef strProductName As String) As Integer

        Dim strSQL As String
        Dim dsLookup As DataSet
        Dim drLookup As DataRow
        Dim sqlConnect As New SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim sqlCommandBuilder As SqlCommandBuilder
        Dim intRows As Integer, strTestName As String, varMB As MsgBoxResult

        CheckProductEntry = 0

        ' A non-empty result has the form 'message|caption'. The dialog below shows the text
        ' before the first '|' as the message and the rest as the caption.
        strTestName = ValidProduct(dl, strProductCode, strProductName)

        If strTestName <> "" Then
            MessageBox.Show(strTestName.Substring(0, _
                                                  strTestName.IndexOf("|")), _
                            strTestName.Substring(strTestName.IndexOf("|") + 1), _
                            MessageBoxButtons.OK, MessageBoxIcon.Stop)
            ' Returns 0 without touching STA_PRODUCTS. If a later part failed, ValidProduct may
            ' already have rebuilt strProductName partly.
            Exit Function
        End If

        sqlConnect.ConnectionString = dl.ConnectString
        sqlConnect.Open()
        ' The Using disposes the connection when the block ends, including when the query or
        ' insert throws.
        Using sqlConnect

        strSQL = "SELECT *"
        strSQL += " FROM PCSDBA.STA_PRODUCTS"
        strSQL += " WHERE ProductCode = @ProductCode"
        sqlCommand = New SqlCommand(strSQL, sqlConnect)
        sqlCommand.Parameters.AddWithValue("@ProductCode", If(strProductCode, ""))
        sqlDataAdapter = New SqlDataAdapter
        dsLookup = New DataSet("dsLookup")
        sqlDataAdapter.SelectCommand = sqlCommand
        sqlDataAdapter.Fill(dsLookup, "Lookup")
        ' The command builder derives INSERT and UPDATE commands from the SELECT; without it, the
        ' adapter's Update calls below would have no command to run.
        sqlCommandBuilder = New SqlCommandBuilder(sqlDataAdapter)

            If dsLookup.Tables(0).Rows.Count > 0 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                ' Names are compared case-insensitively, so a change only in letter case does not
                ' prompt.
                If UCase(strProductName) <> UCase(drLookup.Item("ProductName")) Then
                    varMB = MessageBox.Show("Product name has been changed - OK to save?", _
                                            dl.AppAndVersion(2), _
                                            MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
                    ' MessageBox.Show returns a DialogResult, compared here with MsgBoxResult.Ok,
                    ' which has the same underlying value as DialogResult.OK.
                    If varMB = MsgBoxResult.Ok Then
                        drLookup.Item("ProductName") = strProductName
                        sqlDataAdapter.Update(dsLookup, "Lookup")
                    Else
                        ' Declining puts the stored name back into the caller's ByRef variable, so
                        ' the caller sees what the database still holds.
                        strProductName = drLookup.Item("ProductName")
                    End If
                End If
                ' The existing ID is returned whether or not the name was saved.
                CheckProductEntry = drLookup.Item("ProductID")
            Else
                ' An empty name means no row is created and 0 is returned.
                If strProductName <> "" Then
                    ' The row is added to the table before its values are set; because its state
                    ' is Added, Update sends it as an INSERT.
                    drLookup = dsLookup.Tables(0).NewRow()
                    dsLookup.Tables(0).Rows.Add(drLookup)
                    drLookup.Item("ProductCode") = strProductCode
                    drLookup.Item("ProductName") = strProductName
                    ' New products always start active; nothing from the caller sets this value.
                    drLookup.Item("Active") = 1
                    intRows = sqlDataAdapter.Update(dsLookup, "Lookup")
                    If intRows = 1 Then
                        Dim sqlCommand2 As New SqlCommand
                        sqlCommand2.Connection = sqlConnect
                        ' @@IDENTITY belongs to the session, so it must run on the same open
                        ' connection as the insert to read the new ProductID.
                        sqlCommand2.CommandText = "SELECT @@IDENTITY"
                        CheckProductEntry = sqlCommand2.ExecuteScalar()
                    End If
                End If
            End If
        End Using

        sqlDataAdapter = Nothing
        dsLookup = Nothing
        sqlConnect.Close()

    End Function

    ''' <summary>
    ''' Returns True when clsItem.Retrieve finds the item for the logon's company. When it does not,
    ''' a new item with the fixed settings below is saved, and True is returned only if Save hands
    ''' back the same ID. Any exception is swallowed and gives False.
    ''' </summary>
    Public Shared Function ValidateSTAItemID(dl As clsDatabaseLogon, _
                                             strItemID As String) As Boolean

        ValidateSTAItemID = False
        Dim itemSTA As New PEx.Common.clsItem
        Try
            With itemSTA
                .ConnectString = dl.ConnectString
                .Company = dl.CompanyCode
                .ItemId = strItemID
                If Not .Retrieve(False, False) Then
                    'Insert new Item
                    .Status = "A"
                    .GoodsOrService = "G"
                    .BatchTracking = "N"
                    .DeactZeroBatch = "N"
                    .TaxCode = "Z"
                    .SkuUnits = "-1"
                    .StockItem = "Y"
                    .StockDescModule = "ST"
                    .UomGroup = "-1"
                    .AveragePrice = 0.0#
                    .FixedPrice = 0.0#
                    .AlternativePrice = 0.0#
                    .Inspection = "N"
                    .BackOrders = "N"
                    .CarriageItem = "N"
                    .SalesUom = "-1"
                    .PurchUom = "-1"
                    .GenericItem = "N"
                    .PostCostOfSales = "N"
                    .InsertedBy = dl.UserName
                    Dim strTest As String
                    strTest = .Save()
                    ' Success is judged only by the string from Save equalling the requested ID.
                    If strTest = strItemID Then ValidateSTAItemID = True
                Else
                    ValidateSTAItemID = True
                End If
            End With
        Catch ex As Exception

        End Try
        itemSTA = Nothing

    End Function

    ''' <summary>
    ''' Splits the code at the configured separator into up to five parts and checks each present
    ''' part against its lookup table. It returns '' on success, or 'message|caption' at the first
    ''' failure. On success, strProductName holds the commodity description followed, for each later
    ''' present part, by a digit and that part's description. The digit is 1 before the type/specie
    ''' and 2, 3 and 4 before descriptions 1 to 3.
    ''' </summary>
    Public Shared Function ValidProduct(dl As clsDatabaseLogon, _
                                         ByVal strProductCode As String, _
                                         ByRef strProductName As String) As String

        ' Index 0 is unused. Indexes 1 to 5 hold the parts and the 1-based positions of the
        ' separators that end them.
        Dim strCode(5) As String, intSeparator(5) As Integer
        Dim intElement As Integer
        Dim sProductName As String
        ValidProduct = ""

        intElement = 1
        ' InStr gives a 1-based position, or 0 when the separator is absent. At 0 the whole code
        ' is the commodity; at 1 the code starts with a separator and has no commodity.
        intSeparator(intElement) = InStr(strProductCode, clsGlobals.gstrProductCodeSeparator)
        If intSeparator(intElement) = 0 Then
        ElseIf intSeparator(intElement) = 1 Then
            ValidProduct = "Commodity Code is mandatory!|Invalid Entry  - error!"
            Exit Function
        End If
        If intSeparator(intElement) = 0 Then
            strCode(intElement) = strProductCode
        Else
            strCode(intElement) = Left(strProductCode, intSeparator(intElement) - 1)

            ' Worked example with ~ as the separator: 'AP~GA~RD' has its first separator at 3, so
            ' part 1 is 'AP'. The search from 4 finds 6, so part 2 is Mid(code, 4, 2) = 'GA'. The
            ' search from 7 finds nothing, so part 3 is the rest, 'RD', and the loop stops. Parts
            ' after the last one found stay Nothing, and text after a fifth separator is not read.
            For intElement = 2 To 5
                intSeparator(intElement) = InStr(intSeparator(intElement - 1) + 1, strProductCode, clsGlobals.gstrProductCodeSeparator)
                If intSeparator(intElement) > 0 Then
                    strCode(intElement) = Mid(strProductCode, _
                                              intSeparator(intElement - 1) + 1, _
                                              intSeparator(intElement) - intSeparator(intElement - 1) - 1)
                Else
                    strCode(intElement) = Mid(strProductCode, intSeparator(intElement - 1) + 1)
                    Exit For
                End If
            Next
        End If

        ' The commodity part is always looked up, with inactive rows included; an empty code
        ' reaches this lookup as an empty commodity.
        sProductName = ProductElementExists(dl, _
                                            strCode(1), 1)
        If sProductName = "" Then
            ValidProduct = "Commodity '" & strCode(1) & "' not recognised!|" & _
                            "Invalid Entry - error!"
            Exit Function
        Else
            strProductName = sProductName
        End If

        ' Empty parts, such as the one between two adjacent separators, are skipped rather than
        ' rejected.
        If ssNz(strCode(2), "") <> "" Then
            sProductName = ProductElementExists(dl, strCode(2), 2)
            If sProductName = "" Then
                ValidProduct = "Type/Specie " & strCode(2) & " not recognised!|" & _
                                "Invalid Entry - error!"
                Exit Function
            Else
                ' The digit 1 joins the commodity and type/specie descriptions; DescribeProduct
                ' later splits at it.
                strProductName = strProductName & "1" & sProductName
            End If
        End If

        For intElement = 3 To 5
            If ssNz(strCode(intElement), "") <> "" Then
                sProductName = ProductElementExists(dl, strCode(intElement), intElement)
                If sProductName = "" Then
                    ' intElement - 2 turns part numbers 3 to 5 into the description numbers 1 to 3
                    ' shown to the user.
                    ValidProduct = "Description " & intElement - 2 & " " & strCode(intElement) & " not recognised!|" & _
                                    "Invalid Entry  - error!"
                    Exit Function
                Else
                    ' intElement - 1 gives the joining digits 2, 3 and 4 for descriptions 1 to 3.
                    strProductName = strProductName & (intElement - 1) & sProductName
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Checks every non-empty part against its lookup table, counting active rows only. It returns
    ''' False at the first unknown or inactive part, or when a non-empty sixth or later part exists.
    ''' Unlike ValidProduct, it allows an empty first part, shows no dialog and builds no name. An
    ''' empty code returns True, since Split then yields a single empty element.
    ''' </summary>
    Public Shared Function ValidProductCode(dl As clsDatabaseLogon, ByVal strProductCode As String) As Boolean

        Dim strTest As String, intIndex As Short
        ' CChar keeps only the first character of the separator string, so the split uses that
        ' single character.
        Dim strCode() As String = strProductCode.Split(CChar(clsGlobals.gstrProductCodeSeparator))
        For intIndex = 0 To CShort(strCode.GetUpperBound(0))
            If strCode(intIndex) <> "" Then
                ' Index 5 or above is a sixth or later part, and it fails only when non-empty.
                If intIndex > 4 Then Return False
                ' Part indexes 0 to 4 map to lookup levels 1 to 5. For example, with ~ as the
                ' separator, 'AP~~RD' checks AP at level 1, skips the empty part and checks RD at
                ' level 3.
                strTest = ProductElementExists(dl, strCode(intIndex), intIndex + 1, True)
                If strTest = "" Then
                    Return False
                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns the Description of the first row whose Code equals strTest in the table that
    ''' intWhich picks (1 commodity, 2 type/specie, 3 to 5 descriptions 1 to 3), or '' when none
    ''' matches. Callers treat '' as not found, so a match with an empty Description counts as
    ''' missing. With blnActiveOnly, only rows with Active = 1 count.
    ''' </summary>
    Public Shared Function ProductElementExists(dl As clsDatabaseLogon, ByVal strTest As String, _
                                                ByVal intWhich As Integer, Optional blnActiveOnly As Boolean = False) As String
        Dim strSQL As String
        Dim dsLookup As DataSet
        Dim drLookup As DataRow
        Dim sqlConnect As New SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim blnFound As Boolean = False

        ProductElementExists = ""

        sqlConnect.ConnectionString = dl.ConnectString
        sqlConnect.Open()

        ' There is no Catch, so database errors, and failures to connect above, reach the caller.
        ' An intWhich outside 1 to 5 leaves the statement without a FROM clause, and the database
        ' rejects it.
        Try
        strSQL = "SELECT Description" & vbNewLine
        Select Case intWhich
            Case 1
                strSQL += " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            Case 2
                strSQL += " FROM PCSDBA.STA_PROD_TYPE_SPECIE" & vbNewLine
            Case 3
                strSQL += " FROM PCSDBA.STA_PROD_DESCRIPTION_1" & vbNewLine
            Case 4
                strSQL += " FROM PCSDBA.STA_PROD_DESCRIPTION_2" & vbNewLine
            Case 5
                strSQL += " FROM PCSDBA.STA_PROD_DESCRIPTION_3" & vbNewLine
        End Select
        strSQL += " WHERE Code = @Code" & vbNewLine
        If blnActiveOnly Then strSQL += " AND Active = 1"

        sqlCommand = New SqlCommand(strSQL, sqlConnect)
        sqlCommand.Parameters.AddWithValue("@Code", If(strTest, ""))
        sqlDataAdapter = New SqlDataAdapter
        dsLookup = New DataSet("dsLookup")
        sqlDataAdapter.SelectCommand = sqlCommand
        sqlDataAdapter.Fill(dsLookup, "Lookup")

        If dsLookup.Tables(0).Rows.Count > 0 Then
            drLookup = dsLookup.Tables(0).Rows(0)
            ProductElementExists = drLookup.Item("Description")
        End If

        sqlDataAdapter = Nothing
        dsLookup = Nothing
        Finally
        sqlConnect.Close()
        End Try

    End Function

    ''' <summary>
    ''' Turns the digit-joined name from ValidProduct into upper-case text. The base before the
    ''' first joining digit comes first, then ': ', the later descriptions separated by ', ', and a
    ''' full stop. With blnBase, only the upper-cased base is returned. Nothing or '' gives '', and
    ''' no database is used.
    ''' </summary>
    Public Shared Function DescribeProduct(ByVal strProductCode As String, _
                                           Optional blnBase As Boolean = False) As String

        Dim intPos(4) As Integer, intSeparator As Integer, strProduct As String
        Dim strDescription As String
        Dim strCode(4) As String

        DescribeProduct = ""

        If strProductCode Is Nothing Then Exit Function
        If strProductCode = "" Then Exit Function

        strProduct = strProductCode
        strDescription = ""

        ' Each position is the first occurrence of that digit anywhere in the original string,
        ' found before any trimming.
        For intSeparator = 1 To 4
            intPos(intSeparator) = InStr(strProduct, CStr(intSeparator))
        Next

        ' Parts are cut off from the right, 4 down to 1, so that each Left keeps the earlier
        ' positions valid when the digits run in ascending order, as ValidProduct writes them.
        ' Example: 'APPLE1GALA2RED' has 1 at 6 and 2 at 11. Cutting at 11 gives part 2 'RED' and
        ' leaves 'APPLE1GALA'; cutting at 6 gives part 1 'GALA' and leaves 'APPLE'. The result is
        ' 'APPLE: GALA, RED.'.
        If intPos(4) > 0 Then
            strCode(4) = Mid(strProduct, intPos(4) + 1)
            strProduct = Left(strProduct, intPos(4) - 1)
        End If
        If intPos(3) > 0 Then
            strCode(3) = Mid(strProduct, intPos(3) + 1)
            strProduct = Left(strProduct, intPos(3) - 1)
        End If
        If intPos(2) > 0 Then
            strCode(2) = Mid(strProduct, intPos(2) + 1)
            strProduct = Left(strProduct, intPos(2) - 1)
        End If
        If intPos(1) > 0 Then
            strCode(1) = Mid(strProduct, intPos(1) + 1)
            strProduct = Left(strProduct, intPos(1) - 1)
        End If

        If strCode(1) <> "" Then
            strDescription += strCode(1)
        End If
        If strCode(2) <> "" Then
            If strDescription <> "" Then
                strDescription += ", "
            End If
            strDescription += strCode(2)
        End If
        If strCode(3) <> "" Then
            If strDescription <> "" Then
                strDescription += ", "
            End If
            strDescription += strCode(3)
        End If
        If strCode(4) <> "" Then
            If strDescription <> "" Then
                strDescription += ", "
            End If
            strDescription += strCode(4)
        End If

        ' When there are no parts, the base is returned without a colon or full stop.
        If strDescription = "" Then
            DescribeProduct = strProduct
        Else
            DescribeProduct = strProduct & ": " & strDescription & "."
        End If

        DescribeProduct = UCase(DescribeProduct)

        ' blnBase discards the descriptions built above and keeps only the base.
        If blnBase Then
            DescribeProduct = UCase(strProduct)
        End If

    End Function

    ''' <summary>
    ''' Writes the fields to the STA_PRODUCTS row whose ProductID equals mintProductID, adding a new
    ''' row when none exists, and returns the ID. For a new row the ID is read back and stored in
    ''' mintProductID. Returns 0 when an exception is caught, or when ProductCode or ProductName is
    ''' Nothing or empty, in which case ErrorMessage says which.
    ''' </summary>
    Public Function Save() As Integer

        Dim strSQL As String
        Dim sqlConnect As New SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim sqlCommandBuilder As SqlCommandBuilder
        Dim dsInsert As DataSet
        Dim drInsert As DataRow
        Dim intRows As Integer
        Dim blnNewRow As Boolean = False

        Save = 0

        sqlConnect.ConnectionString = mstrConnection
        sqlConnect.Open()

        Try
            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PRODUCTS" & vbNewLine
            strSQL = strSQL & " WHERE ProductID = " & CStr(mintProductID) & vbNewLine

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            sqlDataAdapter = New SqlDataAdapter
            dsInsert = New DataSet("dsInsert")
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dsInsert, "Insert")
            ' The builder supplies the INSERT or UPDATE command that Update uses below.
            sqlCommandBuilder = New SqlCommandBuilder(sqlDataAdapter)

            Using sqlConnect
                If dsInsert.Tables(0).Rows.Count = 0 Then
                    drInsert = dsInsert.Tables(0).NewRow()
                    dsInsert.Tables(0).Rows.Add(drInsert)
                    blnNewRow = True
                Else
                    drInsert = dsInsert.Tables(0).Rows(0)
                End If
                ' In VB a Nothing string equals '', so an unset code is rejected too, and the row
                ' left in the DataSet is never sent.
                If mstrProductCode <> "" Then
                    drInsert.Item("ProductCode") = mstrProductCode
                Else
                    mstrErrorMessage = "The property for string field ProductCode cannot be null."
                    Exit Function
                End If
                If mstrProductName <> "" Then
                    drInsert.Item("ProductName") = mstrProductName
                Else
                    mstrErrorMessage = "The property for string field ProductName cannot be null."
                    Exit Function
                End If
                drInsert.Item("Active") = mbytActive
                intRows = sqlDataAdapter.Update(dsInsert, "Insert")
                If intRows = 1 Then
                    If blnNewRow Then
                        Dim sqlCommand2 As New SqlCommand
                        sqlCommand2.Connection = sqlConnect
                        sqlCommand2.CommandText = "SELECT @@IDENTITY"
                        ' Runs on the same connection as the insert, because @@IDENTITY belongs to
                        ' the session; an updated row keeps its existing ID.
                        mintProductID = sqlCommand2.ExecuteScalar()
                    End If
                End If
            End Using
            Save = mintProductID

            sqlDataAdapter = Nothing
            dsInsert = Nothing
        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try

        sqlConnect.Close()

    End Function

    ''' <summary>
    ''' Loads the code, name and active flag for mintProductID. With no matching row it returns
    ''' False and sets no message; ErrorMessage is set only when an exception is caught.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim strSQL As String
        Dim sqlConnect As New SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drLookup As DataRow

        Retrieve = False

        sqlConnect.ConnectionString = mstrConnection
        sqlConnect.Open()

        Try
            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PRODUCTS" & vbNewLine
            strSQL = strSQL & " WHERE ProductID = " & CStr(mintProductID) & vbNewLine

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            sqlDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dsLookup, "Lookup")

            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                mintProductID = drLookup.Item("ProductID")
                mstrProductCode = drLookup.Item("ProductCode")
                mstrProductName = drLookup.Item("ProductName")
                mbytActive = drLookup.Item("Active")
                Retrieve = True
            End If

            sqlDataAdapter = Nothing
            dsLookup = Nothing
        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try

        sqlConnect.Close()

    End Function


    ''' <summary>
    ''' Deletes the row for mintProductID and returns the affected row count: 1 when the row
    ''' existed, and 0 when it did not or when an exception was caught.
    ''' </summary>
    Public Function Delete() As Integer

        Dim strSQL As String
        Dim sqlConnect As New SqlConnection
        Dim sqlCommand As SqlCommand

        Delete = 0

        sqlConnect.ConnectionString = mstrConnection
        sqlConnect.Open()

        Try
            strSQL = "DELETE" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PRODUCTS" & vbNewLine
            strSQL = strSQL & " WHERE ProductID = " & CStr(mintProductID) & vbNewLine

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            Delete = sqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try

        sqlConnect.Close()

    End Function

    ''' <summary>
    ''' Must be set before calling any instance method, since each one opens its own connection with
    ''' it.
    ''' </summary>
    Public Property ConnectString() As String
        Get
            Return mstrConnection
        End Get
        Set(ByVal MyValue As String)
            mstrConnection = MyValue
        End Set
    End Property

    Public Property Testing() As Boolean
        Get
            Return mblnTesting
        End Get
        Set(ByVal MyValue As Boolean)
            mblnTesting = MyValue
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set( _
          ByVal Value As String)

            mstrErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Selects the row for Retrieve, Save and Delete; Save replaces it with the new identity after
    ''' an insert.
    ''' </summary>
    Public Property ProductID() As Integer
        Get
            Return mintProductID
        End Get
        Set( _
          ByVal Value As Integer)

            mintProductID = Value
        End Set
    End Property

    Public Property ProductCode() As String
        Get
            Return mstrProductCode
        End Get
        Set( _
          ByVal Value As String)

            mstrProductCode = Value
        End Set
    End Property

    Public Property ProductName() As String
        Get
            Return mstrProductName
        End Get
        Set( _
          ByVal Value As String)

            mstrProductName = Value
        End Set
    End Property

    Public Property Active() As Byte
        Get
            Return mbytActive
        End Get
        Set( _
          ByVal Value As Byte)

            mbytActive = Value
        End Set
    End Property

End Class


''' <summary>
''' Follows the same instance pattern as clsSTAProduct for STA_BRANDS rows keyed by BrandID, without
''' a Testing flag. Here each method opens the connection inside the Try, so connection failures are
''' also caught into ErrorMessage.
''' </summary>
Public Class clsSTABrand

    Private mstrConnection As String
    Private mstrErrorMessage As String

    Private mintBrandID As Integer
    Private mstrBrand As String
    Private mintCompanyID As Integer
    Private mbytActive As Byte

    Public Function Save() As Integer

        Dim strSQL As String
        Dim sqlConnect As SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim sqlCommandBuilder As SqlCommandBuilder
        Dim dsInsert As DataSet
        Dim drInsert As DataRow
        Dim intRows As Integer
        Dim blnNewRow As Boolean = False

        Save = 0

        Try
            sqlConnect = New SqlConnection
            sqlConnect.ConnectionString = mstrConnection
            sqlConnect.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_BRANDS" & vbNewLine
            strSQL = strSQL & " WHERE BrandID = " & CStr(mintBrandID) & vbNewLine

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            sqlDataAdapter = New SqlDataAdapter
            dsInsert = New DataSet("dsInsert")
            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dsInsert, "Insert")
            sqlCommandBuilder = New SqlCommandBuilder(sqlDataAdapter)

            Using sqlConnect
                If dsInsert.Tables(0).Rows.Count = 0 Then
                    drInsert = dsInsert.Tables(0).NewRow()
                    dsInsert.Tables(0).Rows.Add(drInsert)
                    blnNewRow = True
                Else
                    drInsert = dsInsert.Tables(0).Rows(0)
                End If
                If mstrBrand <> "" Then
                    drInsert.Item("Brand") = mstrBrand
                Else
                    mstrErrorMessage = "The property for string field Brand cannot be null."
                    ' Exit Function inside the Using still runs the Finally below, which closes
                    ' the connection.
                    Exit Function
                End If
                drInsert("CompanyID") = mintCompanyID
                drInsert.Item("Active") = mbytActive
                intRows = sqlDataAdapter.Update(dsInsert, "Insert")
                If intRows = 1 Then
                    If blnNewRow Then
                        Dim sqlCommand2 As New SqlCommand
                        sqlCommand2.Connection = sqlConnect
                        sqlCommand2.CommandText = "SELECT @@IDENTITY"
                        mintBrandID = sqlCommand2.ExecuteScalar()
                    End If
                End If
            End Using
            Save = mintBrandID

            sqlDataAdapter = Nothing
            dsInsert = Nothing
            sqlConnect.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            ' Runs on every path, including the early exit for an empty Brand.
            If sqlConnect IsNot Nothing Then sqlConnect.Close()
        End Try

    End Function


    ''' <summary>
    ''' Loads Brand, CompanyID and Active for mintBrandID and returns True only when exactly one row
    ''' matches. When none matches, ErrorMessage is left untouched.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim strSQL As String
        Dim sqlConnect As SqlConnection
        Dim sqlCommand As SqlCommand
        Dim sqlDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drLookup As DataRow

        Retrieve = False

        Try
            sqlConnect = New SqlConnection
            sqlConnect.ConnectionString = mstrConnection
            sqlConnect.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_BRANDS" & vbNewLine
            strSQL = strSQL & " WHERE BrandID = " & CStr(mintBrandID) & vbNewLine

            sqlCommand = New SqlCommand(strSQL, sqlConnect)
            sqlDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            sqlDataAdapter.SelectCommand = sqlCommand
            sqlDataAdapter.Fill(dsLookup, "Lookup")

            If dsLookup.Tables(0).Rows.Count = 1 Then
                drLookup = dsLookup.Tables(0).Rows(0)
                mintBrandID = drLookup.Item("BrandID")
                mstrBrand = drLookup.Item("Brand")
                mintCompanyID = drLookup.Item("CompanyID")
                mbytActive = drLookup.Item("Active")
                Retrieve = True
            End If

            sqlDataAdapter = Nothing
            dsLookup = Nothing
            sqlConnect.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        Finally
            If sqlConnect IsNot Nothing Then sqlConnect.Close()
        End Try

    End Function

    Public Property ConnectString() As String
        Get
            Return mstrConnection
        End Get
        Set( _
          ByVal Value As String)

            mstrConnection = Value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set( _
          ByVal Value As String)

            mstrErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Key used by Retrieve and Save; Save replaces it with the new identity after an insert.
    ''' </summary>
    Public Property BrandID() As Integer
        Get
            Return mintBrandID
        End Get
        Set( _
          ByVal Value As Integer)

            mintBrandID = Value
        End Set
    End Property

    Public Property Brand() As String
        Get
            Return mstrBrand
        End Get
        Set( _
          ByVal Value As String)

            mstrBrand = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored with the brand row by Save; Retrieve does not filter on it.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return mintCompanyID
        End Get
        Set( _
          ByVal Value As Integer)

            mintCompanyID = Value
        End Set
    End Property

    Public Property Active() As Byte
        Get
            Return mbytActive
        End Get
        Set( _
          ByVal Value As Byte)

            mbytActive = Value
        End Set
    End Property

End Class
