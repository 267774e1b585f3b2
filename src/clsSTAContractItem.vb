' Maps one row of PCSDBA.STA_CONTRACT_ITEMS, keyed by ContractItemID, onto private fields exposed
' through plain properties. A caller sets ConnectString and ContractItemID, then calls Retrieve to
' load the row, Save to insert or update it, or Delete to remove it. Each method opens its own
' connection, so no connection is held between calls. No method lets an exception escape: a
' failure leaves its message in ErrorMessage and the method returns False or 0. No method clears
' ErrorMessage, so an old message can outlive a later success.
Imports System.Data.SqlClient

Public Class clsSTAContractItem
    ''' <summary>
    ''' Connection string for every data method; it must be set through ConnectString before Delete,
    ''' Save or Retrieve is called.
    ''' </summary>
    Private mstrConnection As String
    ''' <summary>
    ''' Last failure text, written by the Catch blocks and by the ContractNumber check in Save, and
    ''' read or reset only through ErrorMessage.
    ''' </summary>
    Private mstrErrorMessage As String
    ''' <summary>
    ''' Key of the row the methods act on; Save replaces it with the new identity after an insert,
    ''' and Retrieve leaves it unchanged when no row matches.
    ''' </summary>
    Private mintContractItemID As Integer
    Private mstrContractNumber As String
    Private mintProductID As Integer
    Private mintPackingID As Integer
    Private mstrPackingAdditional As String
    Private mdblF1 As Double
    Private mdblF2 As Double
    Private mintPackedWeight As Integer
    Private mstrProductAdditional As String
    ''' <summary>
    ''' Unlike the other numeric fields, this one is written on every Save without a zero test, so 0
    ''' is stored as 0 rather than NULL.
    ''' </summary>
    Private mbytAsPercent As Byte                                           'tinyint
    Private mstrAbout As String
    Private mdblTotal As Double
    Private mintItemQty As Integer
    Private mstrPurchasePriceBase As String
    Private mintPurchasePricePer As Integer
    Private mstrSalePriceBase As String
    Private mintSalePricePer As Integer
    Private mintBrandID As Integer

    ''' <summary>
    ''' Deletes the row matching mintContractItemID and returns True once the command has run, even
    ''' when no row matched, because the affected-row count from ExecuteNonQuery is not checked. Any
    ''' exception returns False with its message in ErrorMessage, and the object's fields are left
    ''' as they were.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim blnDeleted As Boolean = False
        Try
            Dim strSQL As String
            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = mstrConnection
            myConnection.Open()

            ' SqlConnection1 refers to the same object as myConnection, so the Using block
            ' disposes that connection when it ends, including when an exception leaves the block.
            Using SqlConnection1 As SqlConnection = myConnection
                Dim SqlCommand1 As New SqlCommand
                SqlCommand1.Connection = myConnection

                strSQL = "DELETE " & vbNewLine

                strSQL += " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbNewLine
                strSQL += " WHERE ContractItemID = @ContractItemID" & vbNewLine

                SqlCommand1.CommandText = strSQL
                SqlCommand1.Parameters.AddWithValue("@ContractItemID", mintContractItemID)
                SqlCommand1.ExecuteNonQuery()
                blnDeleted = True
            End Using
            myConnection.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        Return blnDeleted
    End Function

    ''' <summary>
    ''' Inserts or updates the row for mintContractItemID and returns its ID, or 0 when
    ''' ContractNumber is missing or any step throws. It loads the existing row through a data
    ''' adapter, copies every field into it and lets the adapter write the change back, so an ID
    ''' with no matching row, such as 0 on a new instance, leads to an insert.
    ''' </summary>
    Public Function Save() As Integer
        Dim intNewID As Integer = 0
        Try
            Dim strSQL As String
            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = mstrConnection
            myConnection.Open()
            Using SqlConnection1 As SqlConnection = myConnection

            ' Selecting the current row first gives the adapter the table's schema, which the
            ' command builder needs, and shows whether this save is an insert or an update.
            strSQL = "SELECT *" & vbNewLine

            strSQL += " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbNewLine
            strSQL += " WHERE ContractItemID = @ContractItemID" & vbNewLine

            Dim SqlCommand1 As New SqlCommand(strSQL, myConnection)
            SqlCommand1.Parameters.AddWithValue("@ContractItemID", mintContractItemID)
            Dim SqlDataAdapter1 As New SqlDataAdapter
            Dim dsInsert As New DataSet("dsInsert")
            SqlDataAdapter1.SelectCommand = SqlCommand1
            SqlDataAdapter1.Fill(dsInsert, "Insert")
            Dim myRow As DataRow
            ' cb is not referenced again, but creating it attaches generated INSERT and UPDATE
            ' commands to SqlDataAdapter1; without it the Update call below has no command to run
            ' for the changed row.
            Dim cb As New SqlCommandBuilder(SqlDataAdapter1)

            Dim blnNewRow As Boolean = False
                ' With no matching row, a blank row is added so that Update issues an INSERT;
                ' otherwise the loaded row is edited in place and Update issues an UPDATE.
                If dsInsert.Tables(0).Rows.Count = 0 Then
                    blnNewRow = True
                    myRow = dsInsert.Tables(0).NewRow
                    dsInsert.Tables(0).Rows.Add(myRow)
                Else
                    myRow = dsInsert.Tables(0).Rows(0)
                End If

                ' Nothing compares equal to "" in Visual Basic, so both an unset and an empty
                ' ContractNumber stop the save here. The function then returns 0 before Update
                ' runs, nothing is written, and the Using block still disposes the connection.
                If mstrContractNumber <> "" Then
                    myRow("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Exit Function
                End If

                ' Comparing an Integer with Nothing compares it with 0. For example, ProductID = 0
                ' stores NULL, and Retrieve turns that NULL back into 0. The same rule applies to
                ' every numeric field below except AsPercent.
                If mintProductID <> Nothing Then
                    myRow("ProductID") = mintProductID
                Else
                    myRow("ProductID") = System.DBNull.Value
                End If

                If mintPackingID <> Nothing Then
                    myRow("PackingID") = mintPackingID
                Else
                    myRow("PackingID") = System.DBNull.Value
                End If

                ' Empty or unset strings are stored as NULL; Retrieve reads a NULL back as
                ' Nothing, not as an empty string.
                If mstrPackingAdditional <> "" Then
                    myRow("PackingAdditional") = mstrPackingAdditional
                Else
                    myRow("PackingAdditional") = System.DBNull.Value
                End If

                ' For a Double the test is against 0.0, so an F1 of exactly 0 is stored as NULL
                ' rather than 0.
                If mdblF1 <> Nothing Then
                    myRow("F1") = mdblF1
                Else
                    myRow("F1") = System.DBNull.Value
                End If

                If mdblF2 <> Nothing Then
                    myRow("F2") = mdblF2
                Else
                    myRow("F2") = System.DBNull.Value
                End If

                If mintPackedWeight <> Nothing Then
                    myRow("PackedWeight") = mintPackedWeight
                Else
                    myRow("PackedWeight") = System.DBNull.Value
                End If

                If mstrProductAdditional <> "" Then
                    myRow("ProductAdditional") = mstrProductAdditional
                Else
                    myRow("ProductAdditional") = System.DBNull.Value
                End If

                ' Written as is, so this column always receives a value, 0 included.
                myRow("AsPercent") = mbytAsPercent

                If mstrAbout <> "" Then
                    myRow("About") = mstrAbout
                Else
                    myRow("About") = System.DBNull.Value
                End If

                If mdblTotal <> Nothing Then
                    myRow("Total") = mdblTotal
                Else
                    myRow("Total") = System.DBNull.Value
                End If

                If mintItemQty <> Nothing Then
                    myRow("ItemQty") = mintItemQty
                Else
                    myRow("ItemQty") = System.DBNull.Value
                End If

                If mstrPurchasePriceBase <> "" Then
                    myRow("PurchasePriceBase") = mstrPurchasePriceBase
                Else
                    myRow("PurchasePriceBase") = System.DBNull.Value
                End If

                If mintPurchasePricePer <> Nothing Then
                    myRow("PurchasePricePer") = mintPurchasePricePer
                Else
                    myRow("PurchasePricePer") = System.DBNull.Value
                End If

                If mstrSalePriceBase <> "" Then
                    myRow("SalePriceBase") = mstrSalePriceBase
                Else
                    myRow("SalePriceBase") = System.DBNull.Value
                End If

                If mintSalePricePer <> Nothing Then
                    myRow("SalePricePer") = mintSalePricePer
                Else
                    myRow("SalePricePer") = System.DBNull.Value
                End If

                If mintBrandID <> Nothing Then
                    myRow("BrandID") = mintBrandID
                Else
                    myRow("BrandID") = System.DBNull.Value
                End If

                ' Update sends the one added or changed row and returns the number of rows
                ' affected. Any count other than 1 leaves mintContractItemID as it was.
                Dim intInsertCount As Integer = SqlDataAdapter1.Update(dsInsert, "Insert")
                If intInsertCount = 1 Then
                    ' The identity is read only for a record that was inserted. On update
                    ' the known ID is kept and returned.
                    If blnNewRow Then
                        Dim SqlCommand2 As New SqlCommand
                        SqlCommand2.Connection = myConnection
                        ' @@IDENTITY reports the last identity created in this session, so the
                        ' query must run on myConnection, the same open connection that performed
                        ' the insert. ExecuteScalar returns an Object that is converted to Integer
                        ' on assignment.
                        SqlCommand2.CommandText = "SELECT @@IDENTITY"
                        mintContractItemID = SqlCommand2.ExecuteScalar()
                    End If
                End If
            ' After an insert this is the new identity; after an update it is the ID the caller
            ' supplied.
            intNewID = mintContractItemID
            SqlDataAdapter1 = Nothing
            dsInsert = Nothing
            myConnection.Close()
            End Using

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        Return intNewID
    End Function

    ''' <summary>
    ''' Loads the row for mintContractItemID into the fields and returns True only when exactly one
    ''' row comes back. With no matching row, the fields are left untouched and the result is False.
    ''' </summary>
    Public Function Retrieve() As Boolean
        Dim blnFound As Boolean = False
        Try
            Dim strSQL As String
            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = mstrConnection
            myConnection.Open()
            Using SqlConnection1 As SqlConnection = myConnection
            strSQL = "SELECT *" & vbNewLine

            strSQL += " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbNewLine
            strSQL += " WHERE ContractItemID = @ContractItemID" & vbNewLine

            Dim SqlCommand1 As New SqlCommand(strSQL, myConnection)
            SqlCommand1.Parameters.AddWithValue("@ContractItemID", mintContractItemID)
            Dim SqlDataAdapter1 As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            SqlDataAdapter1.SelectCommand = SqlCommand1
            SqlDataAdapter1.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim myRow As DataRow
                myRow = dsLookup.Tables(0).Rows(0)
                mintContractItemID = myRow("ContractItemID")
                ' ContractNumber here and AsPercent below are converted without an IsNull check. A
                ' NULL in either column makes the conversion throw, and the Catch then returns
                ' False after the fields assigned before that point have already changed.
                mstrContractNumber = myRow("ContractNumber")
                ' A NULL column resets the field to 0 or Nothing, as on a new instance.
                If Not myRow.IsNull("ProductID") Then mintProductID = myRow("ProductID") Else mintProductID = 0
                If Not myRow.IsNull("PackingID") Then mintPackingID = myRow("PackingID") Else mintPackingID = 0
                If Not myRow.IsNull("PackingAdditional") Then mstrPackingAdditional = myRow("PackingAdditional") Else mstrPackingAdditional = Nothing
                If Not myRow.IsNull("F1") Then mdblF1 = myRow("F1") Else mdblF1 = 0
                If Not myRow.IsNull("F2") Then mdblF2 = myRow("F2") Else mdblF2 = 0
                If Not myRow.IsNull("PackedWeight") Then mintPackedWeight = myRow("PackedWeight") Else mintPackedWeight = 0
                If Not myRow.IsNull("ProductAdditional") Then mstrProductAdditional = myRow("ProductAdditional") Else mstrProductAdditional = Nothing
                mbytAsPercent = myRow("AsPercent")
                If Not myRow.IsNull("About") Then mstrAbout = myRow("About") Else mstrAbout = Nothing
                If Not myRow.IsNull("Total") Then mdblTotal = myRow("Total") Else mdblTotal = 0
                If Not myRow.IsNull("ItemQty") Then mintItemQty = myRow("ItemQty") Else mintItemQty = 0
                If Not myRow.IsNull("PurchasePriceBase") Then mstrPurchasePriceBase = myRow("PurchasePriceBase") Else mstrPurchasePriceBase = Nothing
                If Not myRow.IsNull("PurchasePricePer") Then mintPurchasePricePer = myRow("PurchasePricePer") Else mintPurchasePricePer = 0
                If Not myRow.IsNull("SalePriceBase") Then mstrSalePriceBase = myRow("SalePriceBase") Else mstrSalePriceBase = Nothing
                If Not myRow.IsNull("SalePricePer") Then mintSalePricePer = myRow("SalePricePer") Else mintSalePricePer = 0
                If Not myRow.IsNull("BrandID") Then mintBrandID = myRow("BrandID") Else mintBrandID = 0
                blnFound = True
            End If
            SqlDataAdapter1 = Nothing
            dsLookup = Nothing
            myConnection.Close()
            End Using

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        Return blnFound
    End Function

    ''' <summary>
    ''' Must be set before Delete, Save or Retrieve, each of which opens a new connection from this
    ''' string.
    ''' </summary>
    Public Property ConnectString() As String
        Get
            ConnectString = mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' No data method clears this, so a caller that checks it should reset it before the call whose
    ''' outcome it tests.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ErrorMessage = mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Set before Retrieve, Save or Delete to choose the row; read after Save to get the identity
    ''' of an inserted row.
    ''' </summary>
    Public Property ContractItemID() As Integer
        Get
            ContractItemID = mintContractItemID
        End Get
        Set(ByVal Value As Integer)
            mintContractItemID = Value
        End Set
    End Property

    ''' <summary>
    ''' Required by Save: an empty or unset value makes Save return 0 without writing anything.
    ''' </summary>
    Public Property ContractNumber() As String
        Get
            ContractNumber = mstrContractNumber
        End Get
        Set(ByVal Value As String)
            mstrContractNumber = Value
        End Set
    End Property

    Public Property ProductID() As Integer
        Get
            ProductID = mintProductID
        End Get
        Set(ByVal Value As Integer)
            mintProductID = Value
        End Set
    End Property

    Public Property PackingID() As Integer
        Get
            PackingID = mintPackingID
        End Get
        Set(ByVal Value As Integer)
            mintPackingID = Value
        End Set
    End Property

    Public Property PackingAdditional() As String
        Get
            PackingAdditional = mstrPackingAdditional
        End Get
        Set(ByVal Value As String)
            mstrPackingAdditional = Value
        End Set
    End Property

    Public Property F1() As Double
        Get
            F1 = mdblF1
        End Get
        Set(ByVal Value As Double)
            mdblF1 = Value
        End Set
    End Property

    Public Property F2() As Double
        Get
            F2 = mdblF2
        End Get
        Set(ByVal Value As Double)
            mdblF2 = Value
        End Set
    End Property

    Public Property PackedWeight() As Integer
        Get
            PackedWeight = mintPackedWeight
        End Get
        Set(ByVal Value As Integer)
            mintPackedWeight = Value
        End Set
    End Property

    Public Property ProductAdditional() As String
        Get
            ProductAdditional = mstrProductAdditional
        End Get
        Set(ByVal Value As String)
            mstrProductAdditional = Value
        End Set
    End Property

    ''' <summary>
    ''' The only numeric property that Save stores even when it is 0.
    ''' </summary>
    Public Property AsPercent() As Byte
        Get
            AsPercent = mbytAsPercent
        End Get
        Set(ByVal Value As Byte)
            mbytAsPercent = Value
        End Set
    End Property

    Public Property About() As String
        Get
            About = mstrAbout
        End Get
        Set(ByVal Value As String)
            mstrAbout = Value
        End Set
    End Property

    Public Property Total() As Double
        Get
            Total = mdblTotal
        End Get
        Set(ByVal Value As Double)
            mdblTotal = Value
        End Set
    End Property

    Public Property ItemQty() As Integer
        Get
            ItemQty = mintItemQty
        End Get
        Set(ByVal Value As Integer)
            mintItemQty = Value
        End Set
    End Property

    Public Property PurchasePriceBase() As String
        Get
            PurchasePriceBase = mstrPurchasePriceBase
        End Get
        Set(ByVal Value As String)
            mstrPurchasePriceBase = Value
        End Set
    End Property

    Public Property PurchasePricePer() As Integer
        Get
            PurchasePricePer = mintPurchasePricePer
        End Get
        Set(ByVal Value As Integer)
            mintPurchasePricePer = Value
        End Set
    End Property

    Public Property SalePriceBase() As String
        Get
            SalePriceBase = mstrSalePriceBase
        End Get
        Set(ByVal Value As String)
            mstrSalePriceBase = Value
        End Set
    End Property

    Public Property SalePricePer() As Integer
        Get
            SalePricePer = mintSalePricePer
        End Get
        Set(ByVal Value As Integer)
            mintSalePricePer = Value
        End Set
    End Property

    Public Property BrandID() As Integer
        Get
            BrandID = mintBrandID
        End Get
        Set(ByVal Value As Integer)
            mintBrandID = Value
        End Set
    End Property

End Class
