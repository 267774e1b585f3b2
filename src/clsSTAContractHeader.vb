' Reads and writes one row of PCSDBA.STA_CONTRACT_HEADERS through private fields, and answers
' questions about the contract's documents, invoices, payments and containers that decide its
' progress code. Instance methods use the connection string in ConnectString and the key in
' ContractNumber, so both must be set first. Each opens its own connection per call, and most
' catch query errors into ErrorMessage and return a default value. Retrieve fills the fields,
' callers change them, and SaveToDatabase writes every field back, with zero numbers, empty
' strings and unset dates stored as NULL. GetNewContractStatus chains the query methods into a
' status code, and the shared CloseContract and CancelContract run Retrieve, checks and
' SaveToDatabase behind message boxes. The other shared methods take a clsDatabaseLogon and look
' up contract numbers, company IDs, exchange rates and print settings.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports PEx.Common
Imports PEx.Net

Public Class clsSTAContractHeader
    ''' <summary>
    ''' Connection string for every instance method. Each call opens and closes its own
    ''' SqlConnection with it, so it must be set through ConnectString before any instance call. The
    ''' shared methods never read it; they use the connect string of the clsDatabaseLogon they
    ''' receive.
    ''' </summary>
    Private mstrConnection As String
    ''' <summary>
    ''' Holds the Message of the last exception caught by an instance method, or the missing-key
    ''' text from SaveToDatabase. No method clears it, so a caller reading it after a later
    ''' successful call can still see an older message.
    ''' </summary>
    Private mstrErrorMessage As String
    Private mstrContractNumber As String
    ''' <summary>
    ''' Date fields treat the Date default (midnight on 1 January 0001) as "no value":
    ''' SaveToDatabase stores that value as NULL, and Retrieve assigns it back when the column is
    ''' NULL, so a NULL date survives a load and save.
    ''' </summary>
    Private mdtContractDate As Date
    ''' <summary>
    ''' Integer fields treat 0 as "no value": SaveToDatabase stores 0 as NULL, so a real zero cannot
    ''' be kept in these columns, and Retrieve turns NULL back into 0.
    ''' </summary>
    Private mintContainers As Integer
    Private mintSupplierID As Integer
    Private mintCustomerID As Integer
    ''' <summary>
    ''' String fields are stored as NULL when Nothing or empty, because VB compares Nothing equal to
    ''' an empty string. Retrieve sets them to Nothing for a NULL column.
    ''' </summary>
    Private mstrProfitCurrency As String
    Private mintAlert As Integer
    Private mstrDateQualifier As String
    Private mdtShipmentDate As Date
    Private mstrShipmentText As String
    Private mintOrigin As Integer
    Private mintDestination As Integer
    Private mintVia As Integer
    ''' <summary>
    ''' The two Byte flags, WasCancelled, CashContract and Viewed are always written as they stand,
    ''' so 0 is stored as 0, and Retrieve reads them with no NULL check.
    ''' </summary>
    Private mbytShippingComplete As Byte
    Private mbytClaimsComplete As Byte
    Private mstrProgress As String
    Private mstrCreator As String
    Private mdtClosed As Date
    Private mbytWasCancelled As Byte
    Private mstrNotes As String
    Private mdtEtd As Date
    Private mdtEta As Date
    Private mstrAdminNotes As String
    Private mstrTraderNotes As String
    Private mstrEstimateNotes As String
    ''' <summary>
    ''' Number shared by the contract's linked documents. AssignDocumentNo sets it from the document
    ''' range counter, and CancelContract puts "SFSO" and "SFPO" in front of it to name the
    ''' documents it cancels.
    ''' </summary>
    Private mintDocumentNo As Integer
    ''' <summary>
    ''' Retrieve resets these four to 0, 3, 0 and 3 before reading and keeps those values for NULL
    ''' columns; SaveToDatabase writes 0 as NULL like the other integers.
    ''' </summary>
    Private mintDPsQtySales As Integer
    Private mintDPsPriceSales As Integer
    Private mintDPsQtyPurch As Integer
    Private mintDPsPricePurch As Integer
    Private mstrSalesSector As String
    Private mintCashContract As Integer
    Private mintViewed As Integer
    ''' <summary>
    ''' Status text that Retrieve takes from its join with STA_CONTRACTSTATUSES. It has no setter,
    ''' and SaveToDatabase never writes it.
    ''' </summary>
    Private mstrProgressName As String
    ''' <summary>
    ''' Filled only by RetrieveDetails, and only from non-NULL columns, so a value from an earlier
    ''' call stays when the new row has NULL there. None of these is saved.
    ''' </summary>
    Public ContractStatus As String
    Public CustomerName As String
    Public SupplierName As String
    Public CustomerAddress As String
    Public SupplierAddress As String

    ''' <summary>
    ''' Inserts or updates the header row for ContractNumber and returns that number on success, or
    ''' an empty string on failure with ErrorMessage set. It selects the existing row into a
    ''' DataSet, lets a SqlCommandBuilder derive INSERT and UPDATE commands from that SELECT, edits
    ''' or adds the row in memory and then calls Update once. Every column except the key is
    ''' rewritten from the fields, so a caller changing one property should call Retrieve first, or
    ''' the other columns get whatever the fields hold, often NULL.
    ''' </summary>
    Public Function SaveToDatabase() As String

        Dim strCommand As String
        Dim strResult As String = ""
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim objCommandBuilder As SqlCommandBuilder
        Dim dsInsert As DataSet
        Dim drInsert As DataRow
        Dim intResult As Integer

        Try
            ' Open Database Connection
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            ' Open runs inside the Try, so a bad connection string or an unreachable server ends
            ' in the Catch, with ErrorMessage set and an empty string returned.
            objConnection.Open()

            ' Check whether record already exists
            strCommand = "SELECT *" & vbCrLf
            strCommand = strCommand & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
            strCommand = strCommand & " WHERE ContractNumber = @ContractNumber" & vbCrLf
            ' SELECT * gives the adapter the table's full column set. The command builder derives
            ' matching INSERT and UPDATE statements from this SELECT, and it needs the primary key
            ' or a unique column in the result to build the UPDATE.
            objCommand = New SqlCommand(strCommand, objConnection)
            ' A Nothing number is sent as an empty string, so the lookup finds no row and the
            ' insert branch below then rejects it.
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsInsert = New DataSet("dsInsert")
            objDataAdapter.SelectCommand = objCommand
            ' Fill creates table "Insert" as Tables(0) with the header's columns even when no row
            ' matches, so NewRow below gets the right shape.
            objDataAdapter.Fill(dsInsert, "Insert")

            ' Insert new row into data set. If primary key was given, use that
            objCommandBuilder = New SqlCommandBuilder(objDataAdapter)
            ' The Using block disposes the connection on every exit from it, including the early
            ' Return for a missing number. The later Close calls on the disposed connection do not
            ' throw.
            Using objConnection
                ' No match: a new row is added in the Added state, so Update will INSERT it. The
                ' key is required only on this branch, since an existing row already has one.
                If dsInsert.Tables(0).Rows.Count = 0 Then
                    drInsert = dsInsert.Tables(0).NewRow
                    dsInsert.Tables(0).Rows.Add(drInsert)
                    ' Nothing also fails this test, because VB compares Nothing equal to "".
                    ' Returning here skips Update, so the added row is never written and the
                    ' caller gets an empty string.
                    If mstrContractNumber <> "" Then
                        drInsert.Item("ContractNumber") = mstrContractNumber
                    Else
                        mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                        Return strResult
                    End If
                Else
                    ' Match: the first row is edited in place, which marks it Modified so Update
                    ' issues an UPDATE. ContractNumber itself is not reassigned on this branch.
                    drInsert = dsInsert.Tables(0).Rows(0)
                End If
                ' Populate non-null values
                If mdtContractDate <> #12:00:00 AM# Then
                    drInsert.Item("ContractDate") = mdtContractDate
                Else
                    drInsert.Item("ContractDate") = DBNull.Value
                End If
                ' Zero means "not set" for every integer column here. Example: Containers 0 saves
                ' as NULL and Containers 2 saves as 2.
                If mintContainers <> 0 Then
                    drInsert.Item("Containers") = mintContainers
                Else
                    drInsert.Item("Containers") = DBNull.Value
                End If
                If mintSupplierID <> 0 Then
                    drInsert.Item("SupplierID") = mintSupplierID
                Else
                    drInsert.Item("SupplierID") = DBNull.Value
                End If
                If mintCustomerID <> 0 Then
                    drInsert.Item("CustomerID") = mintCustomerID
                Else
                    drInsert.Item("CustomerID") = DBNull.Value
                End If
                If mstrProfitCurrency <> "" Then
                    drInsert.Item("ProfitCurrency") = mstrProfitCurrency
                Else
                    drInsert.Item("ProfitCurrency") = DBNull.Value
                End If
                If mintAlert <> 0 Then
                    drInsert.Item("Alert") = mintAlert
                Else
                    drInsert.Item("Alert") = DBNull.Value
                End If
                If mstrDateQualifier <> "" Then
                    drInsert.Item("DateQualifier") = mstrDateQualifier
                Else
                    drInsert.Item("DateQualifier") = DBNull.Value
                End If
                If mdtShipmentDate <> #12:00:00 AM# Then
                    drInsert.Item("ShipmentDate") = mdtShipmentDate
                Else
                    drInsert.Item("ShipmentDate") = DBNull.Value
                End If
                If mstrShipmentText <> "" Then
                    drInsert.Item("ShipmentText") = mstrShipmentText
                Else
                    drInsert.Item("ShipmentText") = DBNull.Value
                End If
                If mintOrigin <> 0 Then
                    drInsert.Item("Origin") = mintOrigin
                Else
                    drInsert.Item("Origin") = DBNull.Value
                End If
                If mintDestination <> 0 Then
                    drInsert.Item("Destination") = mintDestination
                Else
                    drInsert.Item("Destination") = DBNull.Value
                End If
                If mintVia <> 0 Then
                    drInsert.Item("Via") = mintVia
                Else
                    drInsert.Item("Via") = DBNull.Value
                End If
                ' These flags are written unconditionally, so 0 is stored as 0 rather than NULL,
                ' unlike the integer columns around them.
                drInsert.Item("ShippingComplete") = mbytShippingComplete
                drInsert.Item("ClaimsComplete") = mbytClaimsComplete
                If mstrProgress <> "" Then
                    drInsert.Item("Progress") = mstrProgress
                Else
                    drInsert.Item("Progress") = DBNull.Value
                End If
                If mstrCreator <> "" Then
                    drInsert.Item("Creator") = mstrCreator
                Else
                    drInsert.Item("Creator") = DBNull.Value
                End If
                If mdtClosed <> #12:00:00 AM# Then
                    drInsert.Item("Closed") = mdtClosed
                Else
                    drInsert.Item("Closed") = DBNull.Value
                End If
                drInsert.Item("WasCancelled") = mbytWasCancelled
                If mstrNotes <> "" Then
                    drInsert.Item("Notes") = mstrNotes
                Else
                    drInsert.Item("Notes") = DBNull.Value
                End If
                If mdtEtd <> #12:00:00 AM# Then
                    drInsert.Item("ETD") = mdtEtd
                Else
                    drInsert.Item("ETD") = DBNull.Value
                End If
                If mdtEta <> #12:00:00 AM# Then
                    drInsert.Item("ETA") = mdtEta
                Else
                    drInsert.Item("ETA") = DBNull.Value
                End If
                If mstrAdminNotes <> "" Then
                    drInsert.Item("AdminNotes") = mstrAdminNotes
                Else
                    drInsert.Item("AdminNotes") = DBNull.Value
                End If
                If mstrTraderNotes <> "" Then
                    drInsert.Item("TraderNotes") = mstrTraderNotes
                Else
                    drInsert.Item("TraderNotes") = DBNull.Value
                End If
                If mstrEstimateNotes <> "" Then
                    drInsert.Item("EstimateNotes") = mstrEstimateNotes
                Else
                    drInsert.Item("EstimateNotes") = DBNull.Value
                End If
                If mintDocumentNo <> 0 Then
                    drInsert.Item("DocumentNo") = mintDocumentNo
                Else
                    drInsert.Item("DocumentNo") = DBNull.Value
                End If
                ' The DPs columns follow the zero-means-NULL rule as well. Example: a stored 0 is
                ' loaded by Retrieve as 0, written back here as NULL, and loaded as 0 again next
                ' time.
                If mintDPsQtySales <> 0 Then
                    drInsert.Item("DPsQtySales") = mintDPsQtySales
                Else
                    drInsert.Item("DPsQtySales") = DBNull.Value
                End If
                If mintDPsPriceSales <> 0 Then
                    drInsert.Item("DPsPriceSales") = mintDPsPriceSales
                Else
                    drInsert.Item("DPsPriceSales") = DBNull.Value
                End If
                If mintDPsQtyPurch <> 0 Then
                    drInsert.Item("DPsQtyPurch") = mintDPsQtyPurch
                Else
                    drInsert.Item("DPsQtyPurch") = DBNull.Value
                End If
                If mintDPsPricePurch <> 0 Then
                    drInsert.Item("DPsPricePurch") = mintDPsPricePurch
                Else
                    drInsert.Item("DPsPricePurch") = DBNull.Value
                End If
                If mstrSalesSector <> "" Then
                    drInsert.Item("SalesSector") = mstrSalesSector
                Else
                    drInsert.Item("SalesSector") = DBNull.Value
                End If
                ' CashContract and Viewed, like the Byte flags, are stored even when 0.
                drInsert.Item("CashContract") = mintCashContract
                drInsert.Item("Viewed") = mintViewed
                ' One Update call sends the single row with the command matching its state. The
                ' row count it returns is not tested, so success means only that no exception was
                ' raised.
                intResult = objDataAdapter.Update(dsInsert, "Insert")
            End Using

            ' Return Contract Number
            strResult = mstrContractNumber

            ' Close Connection
            objDataAdapter = Nothing
            dsInsert = Nothing
            objConnection.Close()

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        Finally
            ' Finally closes the connection on the exception path too; Close on a closed or
            ' disposed connection does nothing.
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try

        ' Return value
        Return strResult

    End Function

    ''' <summary>
    ''' Loads the header row for ContractNumber plus the name of its progress code. Returns True
    ''' only when exactly one row matches. A NULL column clears its field, except the
    ''' decimal-place fields, which keep the defaults set below.
    ''' </summary>
    Public Function Retrieve() As Boolean

        ' Purpose : Retrieve details of a specified record from the database
        Dim strSearch As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim blnResult As Boolean = False

        ' These defaults are set before the query so that they apply even when no row matches or
        ' the Try fails; every other field keeps its earlier value in those cases. Example: an
        ' unknown number returns False and leaves DPsPriceSales at 3.
        mintDPsQtySales = 0
        mintDPsPriceSales = 3
        mintDPsQtyPurch = 0
        mintDPsPricePurch = 3
        Try
            ' Open Database Connection
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            ' Open runs inside the Try, so a connection failure returns False with ErrorMessage
            ' set.
            objConnection.Open()

            ' Define SQL Statement to retrieve the specified record
            strSearch = "SELECT H.*," & vbCrLf
            ' H.* keeps the header's own column names, and the status text arrives as an extra
            ' CONTRACTSTATUS column, read later as "ContractStatus" because DataRow lookups by
            ' name ignore case.
            strSearch = strSearch & " S.CONTRACTSTATUS" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS H" & vbCrLf
            ' The left join keeps the row when Progress has no matching status. ProgressName is
            ' then cleared.
            strSearch = strSearch & " LEFT JOIN PCSDBA.STA_CONTRACTSTATUSES S" & vbCrLf
            strSearch = strSearch & " ON S.CONTRACTSTATUSCODE = H.PROGRESS" & vbCrLf
            strSearch = strSearch & " WHERE H.ContractNumber = @ContractNumber" & vbCrLf

            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")

            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                ' Only exactly one row counts as found. With no row the method returns False and
                ' leaves the fields as they were, apart from the DPs defaults.
                drRecord = dsLookup.Tables(0).Rows(0)
                ' Populate object with data received
                mstrContractNumber = CType(drRecord.Item("ContractNumber"), String)
                ' The stored contract number has just replaced the one used for the lookup. Each
                ' nullable column sets its field to the type's empty value on NULL (Nothing, 0 or
                ' the Date default), the values SaveToDatabase writes back as NULL.
                If drRecord.IsNull("ContractDate") = False Then mdtContractDate = CType(drRecord.Item("ContractDate"), Date) Else mdtContractDate = Nothing
                If drRecord.IsNull("Containers") = False Then mintContainers = CType(drRecord.Item("Containers"), Integer) Else mintContainers = 0
                If drRecord.IsNull("SupplierID") = False Then mintSupplierID = CType(drRecord.Item("SupplierID"), Integer) Else mintSupplierID = 0
                If drRecord.IsNull("CustomerID") = False Then mintCustomerID = CType(drRecord.Item("CustomerID"), Integer) Else mintCustomerID = 0
                If drRecord.IsNull("ProfitCurrency") = False Then mstrProfitCurrency = CType(drRecord.Item("ProfitCurrency"), String) Else mstrProfitCurrency = Nothing
                If drRecord.IsNull("Alert") = False Then mintAlert = CType(drRecord.Item("Alert"), Integer) Else mintAlert = 0
                If drRecord.IsNull("DateQualifier") = False Then mstrDateQualifier = CType(drRecord.Item("DateQualifier"), String) Else mstrDateQualifier = Nothing
                If drRecord.IsNull("ShipmentDate") = False Then mdtShipmentDate = CType(drRecord.Item("ShipmentDate"), Date) Else mdtShipmentDate = Nothing
                If drRecord.IsNull("ShipmentText") = False Then mstrShipmentText = CType(drRecord.Item("ShipmentText"), String) Else mstrShipmentText = Nothing
                If drRecord.IsNull("Origin") = False Then mintOrigin = CType(drRecord.Item("Origin"), Integer) Else mintOrigin = 0
                If drRecord.IsNull("Destination") = False Then mintDestination = CType(drRecord.Item("Destination"), Integer) Else mintDestination = 0
                If drRecord.IsNull("Via") = False Then mintVia = CType(drRecord.Item("Via"), Integer) Else mintVia = 0
                ' ShippingComplete, ClaimsComplete, WasCancelled, CashContract and Viewed are cast
                ' without a NULL check. A NULL in any of them throws, the Catch records the
                ' message, and the method returns False with the fields read before it already
                ' changed.
                mbytShippingComplete = CType(drRecord.Item("ShippingComplete"), Byte)
                mbytClaimsComplete = CType(drRecord.Item("ClaimsComplete"), Byte)
                If drRecord.IsNull("Progress") = False Then mstrProgress = CType(drRecord.Item("Progress"), String) Else mstrProgress = Nothing
                If drRecord.IsNull("Creator") = False Then mstrCreator = CType(drRecord.Item("Creator"), String) Else mstrCreator = Nothing
                If drRecord.IsNull("Closed") = False Then mdtClosed = CType(drRecord.Item("Closed"), Date) Else mdtClosed = Nothing
                mbytWasCancelled = CType(drRecord.Item("WasCancelled"), Byte)
                If drRecord.IsNull("Notes") = False Then mstrNotes = CType(drRecord.Item("Notes"), String) Else mstrNotes = Nothing
                If drRecord.IsNull("ETD") = False Then mdtEtd = CType(drRecord.Item("ETD"), Date) Else mdtEtd = Nothing
                If drRecord.IsNull("ETA") = False Then mdtEta = CType(drRecord.Item("ETA"), Date) Else mdtEta = Nothing
                If drRecord.IsNull("AdminNotes") = False Then mstrAdminNotes = CType(drRecord.Item("AdminNotes"), String) Else mstrAdminNotes = Nothing
                If drRecord.IsNull("TraderNotes") = False Then mstrTraderNotes = CType(drRecord.Item("TraderNotes"), String) Else mstrTraderNotes = Nothing
                If drRecord.IsNull("EstimateNotes") = False Then mstrEstimateNotes = CType(drRecord.Item("EstimateNotes"), String) Else mstrEstimateNotes = Nothing
                If drRecord.IsNull("DocumentNo") = False Then mintDocumentNo = CType(drRecord.Item("DocumentNo"), Integer) Else mintDocumentNo = 0
                ' ContractStatus comes from the left-joined status table and is NULL when Progress
                ' has no matching code, which clears ProgressName.
                If drRecord.IsNull("ContractStatus") = False Then mstrProgressName = CType(drRecord.Item("ContractStatus"), String) Else mstrProgressName = Nothing
                ' No Else here: a NULL keeps the default assigned before the query instead of
                ' clearing the field.
                If drRecord.IsNull("DPsQtySales") = False Then mintDPsQtySales = CType(drRecord.Item("DPsQtySales"), Integer)
                If drRecord.IsNull("DPsPriceSales") = False Then mintDPsPriceSales = CType(drRecord.Item("DPsPriceSales"), Integer)
                If drRecord.IsNull("DPsQtyPurch") = False Then mintDPsQtyPurch = CType(drRecord.Item("DPsQtyPurch"), Integer)
                If drRecord.IsNull("DPsPricePurch") = False Then mintDPsPricePurch = CType(drRecord.Item("DPsPricePurch"), Integer)
                If drRecord.IsNull("SalesSector") = False Then mstrSalesSector = CType(drRecord.Item("SalesSector"), String) Else mstrSalesSector = Nothing
                mintCashContract = CType(drRecord.Item("CashContract"), Integer)
                mintViewed = CType(drRecord.Item("Viewed"), Integer)
                blnResult = True
            End If
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing
            ' Close connection
            objConnection.Close()

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        Finally
            ' Finally closes the connection whether the query succeeded or threw.
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try

        ' Return value
        Return blnResult

    End Function

    ''' <summary>
    ''' Must be set before any instance method runs; the shared methods do not read it.
    ''' </summary>
    Public Property ConnectString() As String
        Get
            ' Connection String Property Get
            ConnectString = mstrConnection
        End Get
        Set(ByVal Value As String)
            ' Connection String Property Let
            mstrConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Callers read this after a False, zero or empty result to see the reason. It is not reset
    ''' between calls.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ' Error Message Property Get
            ErrorMessage = mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            ' Error Message Property Let
            mstrErrorMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the contract every instance method works on. Nothing is checked when it is set; an
    ''' unknown number only shows up as an empty or False result from the queries.
    ''' </summary>
    Public Property ContractNumber() As String
        Get
            ' ContractNumber Property Get
            ContractNumber = mstrContractNumber
        End Get
        Set(ByVal Value As String)
            ' ContractNumber Property Let
            mstrContractNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Assign Nothing to have SaveToDatabase store NULL.
    ''' </summary>
    Public Property ContractDate() As Date
        Get
            ' ContractDate Property Get
            ContractDate = mdtContractDate
        End Get
        Set(ByVal Value As Date)
            ' ContractDate Property Let
            mdtContractDate = Value
        End Set
    End Property

    Public Property Containers() As Integer
        Get
            ' Containers Property Get
            Containers = mintContainers
        End Get
        Set(ByVal Value As Integer)
            ' Containers Property Let
            mintContainers = Value
        End Set
    End Property

    ''' <summary>
    ''' Also read by GetNameAndAddress for "PO" lookups; 0 is saved as NULL and matches no company.
    ''' </summary>
    Public Property SupplierID() As Integer
        Get
            ' SupplierID Property Get
            SupplierID = mintSupplierID
        End Get
        Set(ByVal Value As Integer)
            ' SupplierID Property Let
            mintSupplierID = Value
        End Set
    End Property

    ''' <summary>
    ''' Also read by GetNameAndAddress for "SO" lookups; 0 is saved as NULL and matches no company.
    ''' </summary>
    Public Property CustomerID() As Integer
        Get
            ' CustomerID Property Get
            CustomerID = mintCustomerID
        End Get
        Set(ByVal Value As Integer)
            ' CustomerID Property Let
            mintCustomerID = Value
        End Set
    End Property

    Public Property ProfitCurrency() As String
        Get
            ' ProfitCurrency Property Get
            ProfitCurrency = mstrProfitCurrency
        End Get
        Set(ByVal Value As String)
            ' ProfitCurrency Property Let
            mstrProfitCurrency = Value
        End Set
    End Property

    Public Property Alert() As Integer
        Get
            ' Alert Property Get
            Alert = mintAlert
        End Get
        Set(ByVal Value As Integer)
            ' Alert Property Let
            mintAlert = Value
        End Set
    End Property

    Public Property DateQualifier() As String
        Get
            ' DateQualifier Property Get
            DateQualifier = mstrDateQualifier
        End Get
        Set(ByVal Value As String)
            ' DateQualifier Property Let
            mstrDateQualifier = Value
        End Set
    End Property

    Public Property ShipmentDate() As Date
        Get
            ' ShipmentDate Property Get
            ShipmentDate = mdtShipmentDate
        End Get
        Set(ByVal Value As Date)
            ' ShipmentDate Property Let
            mdtShipmentDate = Value
        End Set
    End Property

    Public Property ShipmentText() As String
        Get
            ' ShipmentText Property Get
            ShipmentText = mstrShipmentText
        End Get
        Set(ByVal Value As String)
            ' ShipmentText Property Let
            mstrShipmentText = Value
        End Set
    End Property

    Public Property Origin() As Integer
        Get
            ' Origin Property Get
            Origin = mintOrigin
        End Get
        Set(ByVal Value As Integer)
            ' Origin Property Let
            mintOrigin = Value
        End Set
    End Property

    Public Property Destination() As Integer
        Get
            ' Destination Property Get
            Destination = mintDestination
        End Get
        Set(ByVal Value As Integer)
            ' Destination Property Let
            mintDestination = Value
        End Set
    End Property

    Public Property Via() As Integer
        Get
            ' Via Property Get
            Via = mintVia
        End Get
        Set(ByVal Value As Integer)
            ' Via Property Let
            mintVia = Value
        End Set
    End Property

    ''' <summary>
    ''' Byte flag stored as given. SetContractShippingStatus writes the same column directly without
    ''' loading this object.
    ''' </summary>
    Public Property ShippingComplete() As Byte
        Get
            ' ShippingComplete Property Get
            ShippingComplete = mbytShippingComplete
        End Get
        Set(ByVal Value As Byte)
            ' ShippingComplete Property Let
            mbytShippingComplete = Value
        End Set
    End Property

    Public Property ClaimsComplete() As Byte
        Get
            ' ClaimsComplete Property Get
            ClaimsComplete = mbytClaimsComplete
        End Get
        Set(ByVal Value As Byte)
            ' ClaimsComplete Property Let
            mbytClaimsComplete = Value
        End Set
    End Property

    ''' <summary>
    ''' Status code. GetNewContractStatus computes candidate values, and CloseContract and
    ''' CancelContract set "CL" and "ZZ" through this property before saving.
    ''' </summary>
    Public Property Progress() As String
        Get
            ' Progress Property Get
            Progress = mstrProgress
        End Get
        Set(ByVal Value As String)
            ' Progress Property Let
            mstrProgress = Value
        End Set
    End Property

    Public Property Creator() As String
        Get
            ' Creator Property Get
            Creator = mstrCreator
        End Get
        Set(ByVal Value As String)
            ' Creator Property Let
            mstrCreator = Value
        End Set
    End Property

    ''' <summary>
    ''' CloseContract and CancelContract set this to today; Nothing saves NULL.
    ''' </summary>
    Public Property Closed() As Date
        Get
            ' Closed Property Get
            Closed = mdtClosed
        End Get
        Set(ByVal Value As Date)
            ' Closed Property Let
            mdtClosed = Value
        End Set
    End Property

    ''' <summary>
    ''' CancelContract sets 1 here together with the "ZZ" status.
    ''' </summary>
    Public Property WasCancelled() As Byte
        Get
            ' WasCancelled Property Get
            WasCancelled = mbytWasCancelled
        End Get
        Set(ByVal Value As Byte)
            ' WasCancelled Property Let
            mbytWasCancelled = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            ' Notes Property Get
            Notes = mstrNotes
        End Get
        Set(ByVal Value As String)
            ' Notes Property Let
            mstrNotes = Value
        End Set
    End Property

    Public Property Etd() As Date
        Get
            ' Etd Property Get
            Etd = mdtEtd
        End Get
        Set(ByVal Value As Date)
            ' Etd Property Let
            mdtEtd = Value
        End Set
    End Property

    Public Property Eta() As Date
        Get
            ' Eta Property Get
            Eta = mdtEta
        End Get
        Set(ByVal Value As Date)
            ' Eta Property Let
            mdtEta = Value
        End Set
    End Property

    Public Property AdminNotes() As String
        Get
            ' AdminNotes Property Get
            AdminNotes = mstrAdminNotes
        End Get
        Set(ByVal Value As String)
            ' AdminNotes Property Let
            mstrAdminNotes = Value
        End Set
    End Property

    Public Property TraderNotes() As String
        Get
            ' TraderNotes Property Get
            TraderNotes = mstrTraderNotes
        End Get
        Set(ByVal Value As String)
            ' TraderNotes Property Let
            mstrTraderNotes = Value
        End Set
    End Property

    Public Property EstimateNotes() As String
        Get
            ' EstimateNotes Property Get
            EstimateNotes = mstrEstimateNotes
        End Get
        Set(ByVal Value As String)
            ' EstimateNotes Property Let
            mstrEstimateNotes = Value
        End Set
    End Property

    ''' <summary>
    ''' AssignDocumentNo sets the backing field directly. CancelContract reads this to name the
    ''' "SFSO" and "SFPO" documents it cancels.
    ''' </summary>
    Public Property DocumentNo() As Integer
        Get
            ' DocumentNo Property Get
            DocumentNo = mintDocumentNo
        End Get
        Set(ByVal Value As Integer)
            ' DocumentNo Property Let
            mintDocumentNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Declared without As, so its type is Object. It returns the status text from Retrieve's join
    ''' and has no setter.
    ''' </summary>
    Public ReadOnly Property ProgressName()
        Get
            ProgressName = mstrProgressName
        End Get
    End Property

    ''' <summary>
    ''' Retrieve gives this 0 when the column is NULL or no row is found.
    ''' </summary>
    Public Property DPsQtySales() As Integer
        Get
            ' DPsQtySales Property Get
            DPsQtySales = mintDPsQtySales
        End Get
        Set(ByVal Value As Integer)
            ' DPsQtySales Property Let
            mintDPsQtySales = Value
        End Set
    End Property

    ''' <summary>
    ''' Retrieve gives this 3 when the column is NULL or no row is found.
    ''' </summary>
    Public Property DPsPriceSales() As Integer
        Get
            ' DPsPriceSales Property Get
            DPsPriceSales = mintDPsPriceSales
        End Get
        Set(ByVal Value As Integer)
            ' DPsPriceSales Property Let
            mintDPsPriceSales = Value
        End Set
    End Property

    Public Property DPsQtyPurch() As Integer
        Get
            ' DPsQtyPurch Property Get
            DPsQtyPurch = mintDPsQtyPurch
        End Get
        Set(ByVal Value As Integer)
            ' DPsQtyPurch Property Let
            mintDPsQtyPurch = Value
        End Set
    End Property

    Public Property DPsPricePurch() As Integer
        Get
            ' DPsPricePurch Property Get
            DPsPricePurch = mintDPsPricePurch
        End Get
        Set(ByVal Value As Integer)
            ' DPsPricePurch Property Let
            mintDPsPricePurch = Value
        End Set
    End Property

    Public Property SalesSector() As String
        Get
            ' SalesSector Property Get
            SalesSector = mstrSalesSector
        End Get
        Set(ByVal Value As String)
            ' SalesSector Property Let
            mstrSalesSector = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, including 0.
    ''' </summary>
    Public Property CashContract() As Integer
        Get
            ' CashContract Property Get
            CashContract = mintCashContract
        End Get
        Set(ByVal Value As Integer)
            ' CashContract Property Let
            mintCashContract = Value
        End Set
    End Property

    ''' <summary>
    ''' ContractIsPrinted treats a stored value above 0 as printed, alongside the SO and PO print
    ''' counts.
    ''' </summary>
    Public Property Viewed() As Integer
        Get
            ' Viewed Property Get
            Viewed = mintViewed
        End Get
        Set(ByVal Value As Integer)
            ' Viewed Property Let
            mintViewed = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills ContractStatus, CustomerName, SupplierName and the two address fields for
    ''' ContractNumber, and returns True when exactly one row comes back. Every join is INNER, so a
    ''' contract whose Progress has no status code, or whose customer or supplier ID has no company
    ''' row, returns no row and False; Retrieve's status join, by contrast, is LEFT. The addresses
    ''' come from the database function PCSDBA.ConcatenateAddress and are taken as it returns them.
    ''' </summary>
    Public Function RetrieveDetails() As Boolean

        ' Purpose : Retrieve details of a specified record from the database
        Dim strSearch As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim blnResult As Boolean = False

        Try
            ' Open Database Connection
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            objConnection.Open()

            ' Define SQL Statement to retrieve the specified record
            strSearch = "SELECT CH.CONTRACTNUMBER," & vbCrLf
            ' The aliases give the column names read below. CH.CONTRACTNUMBER is read as
            ' "ContractNumber", which the case-insensitive DataRow lookup allows.
            strSearch = strSearch & " CS.CONTRACTSTATUS AS CONTRACT_STATUS," & vbCrLf
            strSearch = strSearch & " C1.COMPANYNAME AS CUSTOMER_NAME," & vbCrLf
            strSearch = strSearch & " C2.COMPANYNAME AS SUPPLIER_NAME," & vbCrLf
            strSearch = strSearch & " PCSDBA.ConcatenateAddress(CH.CUSTOMERID) AS CUSTOMER_ADDRESS," & vbCrLf
            strSearch = strSearch & " PCSDBA.ConcatenateAddress(CH.SUPPLIERID) AS SUPPLIER_ADDRESS" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
            strSearch = strSearch & " INNER JOIN PCSDBA.STA_CONTRACTSTATUSES CS" & vbCrLf
            strSearch = strSearch & " ON CS.CONTRACTSTATUSCODE = CH.PROGRESS" & vbCrLf
            strSearch = strSearch & " INNER JOIN PCSDBA.STA_COMPANIES C1" & vbCrLf
            strSearch = strSearch & " ON C1.CompanyID = CH.CUSTOMERID" & vbCrLf
            strSearch = strSearch & " INNER JOIN PCSDBA.STA_COMPANIES C2" & vbCrLf
            strSearch = strSearch & " ON C2.CompanyID = CH.SUPPLIERID" & vbCrLf
            strSearch = strSearch & " WHERE CH.CONTRACTNUMBER = @ContractNumber" & vbCrLf

            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")

            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                ' Only a single row is used; errors go to ErrorMessage and give False, and Finally
                ' closes the connection either way.
                drRecord = dsLookup.Tables(0).Rows(0)
                ' Populate object with data received
                mstrContractNumber = CType(drRecord.Item("ContractNumber"), String)
                ' Only non-NULL columns are copied, so a NULL leaves the public field's previous
                ' value in place.
                If drRecord.IsNull("CONTRACT_STATUS") = False Then ContractStatus = CType(drRecord.Item("CONTRACT_STATUS"), String)
                If drRecord.IsNull("SUPPLIER_NAME") = False Then SupplierName = CType(drRecord.Item("SUPPLIER_NAME"), String)
                If drRecord.IsNull("CUSTOMER_NAME") = False Then CustomerName = CType(drRecord.Item("CUSTOMER_NAME"), String)
                If drRecord.IsNull("SUPPLIER_ADDRESS") = False Then SupplierAddress = CType(drRecord.Item("SUPPLIER_ADDRESS"), String)
                If drRecord.IsNull("CUSTOMER_ADDRESS") = False Then CustomerAddress = CType(drRecord.Item("CUSTOMER_ADDRESS"), String)
                blnResult = True
            End If
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing
            ' Close connection
            objConnection.Close()

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        Finally
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try

        ' Return value
        Return blnResult

    End Function

    ''' <summary>
    ''' Returns the customer ("SO") or supplier ("PO") name followed by its address parts, all
    ''' separated by Chr(13), with "|" instead of the first separator when blnSplit is True. Missing
    ''' or empty parts are skipped without leaving a blank line. Query errors are caught into
    ''' ErrorMessage and give an empty string, but a failure to open the connection reaches the
    ''' caller, because Open runs before the Try.
    ''' </summary>
    Public Function GetNameAndAddress(ByVal strSOPO As String, ByVal blnSplit As Boolean) As String

        Dim strSearch As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim strResult As String = ""
        Dim strName As String = ""
        Dim strAddress As String = ""

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()
        Try
            ' Define SQL Statement to retrieve the specified record
            strSearch = "SELECT CO.CompanyName," & vbCrLf
            strSearch = strSearch & " CO.Address," & vbCrLf
            strSearch = strSearch & " CO.City," & vbCrLf
            strSearch = strSearch & " CO.Region," & vbCrLf
            strSearch = strSearch & " CO.PostCode," & vbCrLf
            strSearch = strSearch & " CT.CountryName" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_COMPANIES CO" & vbCrLf
            ' The countries join is LEFT, so a company with no matching country still returns,
            ' with a NULL CountryName that is skipped below.
            strSearch = strSearch & " LEFT JOIN PCSDBA.STA_COUNTRIES CT" & vbCrLf
            strSearch = strSearch & " ON CO.Country = CT.CountryID" & vbCrLf
            ' Any other strSOPO adds no WHERE clause, so every company is returned. The single-row
            ' test below then fails unless exactly one company exists, and the result is only the
            ' separator.
            Select Case strSOPO
                Case "SO"
                    ' The ID is an Integer field, so its digits are appended directly. An ID of 0
                    ' matches no company and yields only the separator.
                    strSearch = strSearch & " WHERE Co.CompanyID = " & mintCustomerID & vbCrLf
                Case "PO"
                    strSearch = strSearch & " WHERE Co.CompanyID = " & mintSupplierID & vbCrLf
            End Select

            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")

            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                ' The CompanyName cast that follows runs before its NULL check, so a NULL name
                ' throws there and the Catch leaves the result empty.
                drRecord = dsLookup.Tables(0).Rows(0)
                ' Populate object with data received
                Dim strWork As String = CType(drRecord.Item("CompanyName"), String)
                If drRecord.IsNull("CompanyName") = False Then strName = CType(drRecord.Item("CompanyName"), String)
                If drRecord.IsNull("Address") = False Then
                    ' Address may hold several lines joined by "|". They become CRLF here and
                    ' single Chr(13) characters after all parts are added.
                    If drRecord.Item("Address") <> "" Then
                        strAddress = CType(drRecord.Item("Address"), String)
                        strAddress = Replace(strAddress, "|", vbCrLf)
                    End If
                End If
                If drRecord.IsNull("City") = False Then
                    If drRecord.Item("City") <> "" Then
                        ' A separator is added only when something precedes it, so a company with
                        ' only a City gives just that city without a leading break.
                        If strAddress <> "" Then strAddress = strAddress & Chr(13)
                        strAddress = strAddress + drRecord.Item("City")
                    End If
                End If
                If drRecord.IsNull("Region") = False Then
                    If drRecord.Item("Region") <> "" Then
                        If strAddress <> "" Then strAddress = strAddress & Chr(13)
                        strAddress = strAddress + drRecord.Item("Region")
                    End If
                End If
                If drRecord.IsNull("PostCode") = False Then
                    If drRecord.Item("PostCode") <> "" Then
                        If strAddress <> "" Then strAddress = strAddress & Chr(13)
                        strAddress = strAddress + drRecord.Item("PostCode")
                    End If
                End If
                ' "Countryname" finds the CountryName column because DataRow lookups ignore case.
                If drRecord.IsNull("Countryname") = False Then
                    If drRecord.Item("Countryname") <> "" Then
                        If strAddress <> "" Then strAddress = strAddress & Chr(13)
                        strAddress = strAddress + drRecord.Item("Countryname")
                    End If
                End If
            End If
            ' Turns the CRLFs from Address into the bare Chr(13) used between the other parts.
            ' Example: Address "1 High St|Unit 2", City "Leeds", no Region and PostCode "LS1" give
            ' "1 High St", "Unit 2", "Leeds" and "LS1" joined by Chr(13).
            strAddress = Replace(strAddress, vbCrLf, Chr(13))
            ' With blnSplit the caller can split on "|" to separate the name from the address
            ' block. With no matching row this still returns "|" or Chr(13) on its own.
            If blnSplit = True Then
                strResult = strName & "|" & strAddress
            Else
                strResult = strName & Chr(13) & strAddress
            End If
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        ' Close runs outside the Try so it follows both paths; the result is "" if the Catch ran
        ' before strResult was set.
        objConnection.Close()
        GetNameAndAddress = strResult

    End Function

    ''' <summary>
    ''' Takes the next number from the 'SFSO' counter in DSDBA.DOCUMENT_RANGES, writes it to both
    ''' the 'SFSO' and 'SFPO' counters and stores it in DocumentNo, so the two linked documents
    ''' share one number. Returns True only when each UPDATE changed exactly one row. DocumentNo is
    ''' assigned even when the result is False. A failure to open the connection reaches the caller,
    ''' because Open runs before the Try.
    ''' </summary>
    Public Function AssignDocumentNo() As Boolean

        Dim intNext As Integer = 0
        Dim strSearch As String
        Dim strUpdate As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim blnResult As Boolean = False
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim intUpdated As Integer = 0

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        ' Open runs before the Try, so a connection failure throws to the caller without setting
        ' ErrorMessage or DocumentNo.
        objConnection.Open()
        Try
            ' Only the 'SFSO' counter is read; the 'SFPO' counter is overwritten with the same
            ' value, whatever it held before.
            strSearch = "SELECT DOCUMENT_NO_SEQ" & vbCrLf
            strSearch = strSearch & " FROM DSDBA.DOCUMENT_RANGES" & vbCrLf
            strSearch = strSearch & " WHERE DOCUMENT_LABEL = 'SFSO'" & vbCrLf

            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")

            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                ' Example: a counter of 41 gives 42 for both labels and DocumentNo 42. A NULL
                ' counter makes the addition throw, ending in the Catch with intNext still 0, so
                ' DocumentNo becomes 0.
                drRecord = dsLookup.Tables(0).Rows(0)
                ' Populate object with data received
                intNext = CType(drRecord.Item(0) + 1, Integer)
            Else
                ' No 'SFSO' row gives 1. The UPDATE then changes no row, so the method returns
                ' False while DocumentNo still becomes 1.
                intNext = 1
            End If
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing

            ' Update Document_Ranges (SFSO) with new DOCUMENTNO
            strUpdate = "UPDATE DSDBA.DOCUMENT_RANGES" & vbCrLf
            ' intNext is an Integer, so it is appended as plain digits.
            strUpdate = strUpdate & " SET DOCUMENT_NO_SEQ = " & intNext & vbCrLf
            strUpdate = strUpdate & " WHERE DOCUMENT_LABEL = 'SFSO'" & vbCrLf
            objCommand = New SqlCommand(strUpdate, objConnection)
            ' Execute the update
            intUpdated = objCommand.ExecuteNonQuery
            ' The 'SFPO' counter is touched only after the 'SFSO' update changed exactly one row.
            If intUpdated = 1 Then
                ' Update Document_Ranges (SFPO) with new DOCUMENTNO 
                strUpdate = "UPDATE DSDBA.DOCUMENT_RANGES" & vbCrLf
                strUpdate = strUpdate & " SET DOCUMENT_NO_SEQ = " & intNext & vbCrLf
                strUpdate = strUpdate & " WHERE DOCUMENT_LABEL = 'SFPO'" & vbCrLf
                objCommand = New SqlCommand(strUpdate, objConnection)
                ' Execute the update
                intUpdated = objCommand.ExecuteNonQuery
                If intUpdated = 1 Then blnResult = True
            End If

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        objConnection.Close()

        mintDocumentNo = intNext
        AssignDocumentNo = blnResult

    End Function


    ''' <summary>
    ''' Copies strNewRef into REFERENCE of the contract's sales-side documents (REFERENCE_1 equal to
    ''' ContractNumber), leaving out the document type named in strFromType. Nothing is returned, so
    ''' a failed update shows only in ErrorMessage; a failure to open the connection reaches the
    ''' caller, because Open runs before the Try.
    ''' </summary>
    Public Sub UpdateCustomerRef(ByVal strNewRef As String, ByVal strFromType As String)

        Dim strUpdate As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()
        Try
            strUpdate = "UPDATE DSDBA.DOCUMENTS" & vbCrLf
            strUpdate = strUpdate & " SET REFERENCE = @Reference" & vbCrLf
            strUpdate = strUpdate & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
            ' Example: "DS" updates the SO and SI documents; any value other than "SO", "DS" or
            ' "SI" updates all three types.
            Select Case strFromType
                Case "SO"
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('DS','SI')"
                Case "DS"
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('SO','SI')"
                Case "SI"
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('SO','DS')"
                Case Else
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('SO','DS','SI')"
            End Select
            ' Instantiate command object
            objCommand = New SqlCommand(strUpdate, objConnection)
            ' A Nothing reference is written as an empty string, not NULL.
            objCommand.Parameters.AddWithValue("@Reference", If(strNewRef, ""))
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            ' Execute the update
            objCommand.ExecuteNonQuery()

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try

        objConnection.Close()

    End Sub

    ''' <summary>
    ''' Same as UpdateCustomerRef for the purchase-side types PO, GR and PI. Example: "GR" updates
    ''' the PO and PI documents, and an unlisted value updates all three.
    ''' </summary>
    Public Sub UpdateSupplierRef(ByVal strNewRef As String, ByVal strFromType As String)

        Dim strUpdate As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()
        Try
            strUpdate = "UPDATE DSDBA.DOCUMENTS" & vbCrLf
            strUpdate = strUpdate & " SET REFERENCE = @Reference" & vbCrLf
            strUpdate = strUpdate & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
            Select Case strFromType
                Case "PO"
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('GR','PI')"
                Case "GR"
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('PO','PI')"
                Case "PI"
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('PO','GR')"
                Case Else
                    strUpdate = strUpdate & " AND DOCUMENT_TYPE IN ('PO','GR','PI')"
            End Select
            ' Instantiate command object
            objCommand = New SqlCommand(strUpdate, objConnection)
            objCommand.Parameters.AddWithValue("@Reference", If(strNewRef, ""))
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            ' Execute the update
            objCommand.ExecuteNonQuery()

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try

        objConnection.Close()

    End Sub

    ''' <summary>
    ''' Counts STA_CONTRACT_ITEMS rows for ContractNumber. It returns 0 both for no items and for a
    ''' query error, so only ErrorMessage tells them apart. GetNewContractStatus uses it to choose
    ''' between "NC" and the later states.
    ''' </summary>
    Public Function GetItemCount() As Integer

        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim strSearch As String
        Dim intCount As Integer = 0

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            ' Retrieve Item Count 
            strSearch = "SELECT count(*)" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
            strSearch = strSearch & " WHERE CONTRACTNUMBER = @ContractNumber"
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            ' COUNT(*) always returns one value, so ExecuteScalar gives a number whenever the
            ' query runs.
            intCount = CType(objCommand.ExecuteScalar(), Integer)

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try

        ' Close connection
        objConnection.Close()

        Return intCount

    End Function

    ''' <summary>
    ''' Deletes every STA_CONTRACT_ITEMS row of the contract and returns how many were removed.
    ''' </summary>
    Public Function DeleteContractItems(ByRef blnTest As Boolean) As Integer

        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim strSearch As String
        Dim intCount As Integer = 0

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()
        ' blnTest goes False before the delete and True only after it completes, so a caller can
        ' tell a successful delete of no rows (0 and True) from a failure (0 and False).
        blnTest = False
        Try
            ' Delete the contract items
            strSearch = "DELETE" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
            strSearch = strSearch & " WHERE CONTRACTNUMBER = @ContractNumber"
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            intCount = objCommand.ExecuteNonQuery()
            ' Reached only when ExecuteNonQuery did not throw.
            blnTest = True

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try

        ' Close connection
        objConnection.Close()

        Return intCount

    End Function

    ''' <summary>
    ''' Returns True when the contract's SO or PO document has been printed at least once, or the
    ''' header's Viewed value is above 0. Each non-cancelled ('ZZ') SO is paired with each
    ''' non-cancelled PO of the same company and REFERENCE_1, so one row comes back only when there
    ''' is exactly one of each. With none, or with two SOs and one PO (two rows), the method returns
    ''' False without looking at the counts or Viewed.
    ''' </summary>
    Public Function ContractIsPrinted() As Boolean

        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim strSearch As String
        Dim blnPrinted As Boolean = False

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            ' Retrieve print counts and viewed flag
            strSearch = "SELECT ISNULL(D1.COPIES_PRINTED,0)," & vbCrLf
            strSearch = strSearch & " ISNULL(D2.COPIES_PRINTED,0)," & vbCrLf
            ' The Viewed subquery is repeated on every pair row; ISNULL makes a NULL Viewed count
            ' as 0.
            strSearch = strSearch & " (SELECT ISNULL(VIEWED,0) FROM PCSDBA.STA_CONTRACT_HEADERS WHERE CONTRACTNUMBER = @ContractNumber)" & vbCrLf
            strSearch = strSearch & " FROM DSDBA.DOCUMENTS D1" & vbCrLf
            strSearch = strSearch & " INNER JOIN DSDBA.DOCUMENTS D2" & vbCrLf
            strSearch = strSearch & " ON D1.COMPANY = D2.COMPANY" & vbCrLf
            strSearch = strSearch & " AND D1.REFERENCE_1 = D2.REFERENCE_1" & vbCrLf
            strSearch = strSearch & " WHERE D1.DOCUMENT_TYPE = 'SO'" & vbCrLf
            strSearch = strSearch & " AND D2.DOCUMENT_TYPE = 'PO'" & vbCrLf
            strSearch = strSearch & " AND D1.STATUS <> 'ZZ'" & vbCrLf
            strSearch = strSearch & " AND D2.STATUS <> 'ZZ'" & vbCrLf
            strSearch = strSearch & " AND D1.REFERENCE_1 = @ContractNumber"

            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")

            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                ' Any one of the three values above 0 is enough. Example: print counts 0 and 0
                ' with Viewed 1 give True.
                drRecord = dsLookup.Tables(0).Rows(0)
                ' Populate object with data received
                If drRecord.Item(0) > 0 Then
                    blnPrinted = True
                End If
                If drRecord.Item(1) > 0 Then
                    blnPrinted = True
                End If
                If drRecord.Item(2) > 0 Then
                    blnPrinted = True
                End If
            End If
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        ' Close connection
        objConnection.Close()

        Return blnPrinted

    End Function

    ''' <summary>
    ''' True when at least one STA_CONTAINERS row carries the contract number; False for none and
    ''' for a query error.
    ''' </summary>
    Public Function ContractHasShipment() As Boolean

        Dim strSearch As String
        Dim intResult As Integer
        Dim blnResult As Boolean = False
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand

        ' Open Database Connection
        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            ' define Select statement to seek out a shipped container
            strSearch = "SELECT COUNT(*)" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
            strSearch = strSearch & " WHERE ContractNumber = @ContractNumber"
            ' Instantiate the command object
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            ' Execute the statement
            intResult = CType(objCommand.ExecuteScalar, Integer)
            'If one (or more) rows has been returned, then the contract must have been shipped
            If intResult > 0 Then blnResult = True

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        ' Close connection
        objConnection.Close()

        Return blnResult

    End Function

    ''' <summary>
    ''' Sorts the contract's non-cancelled SI documents by INVOICE_STATUS into the one-letter code
    ''' built at the end, or "E" when the query fails; GetNewContractStatus reads that code.
    ''' Statuses other than AV and IV are not counted, so a contract whose SIs all have another
    ''' status gives "X", the same as one with no SIs.
    ''' </summary>
    Public Function ContractHasInvoices() As String

        Dim strSearch As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim intCount As Short
        Dim strStatus As String
        ' Element 0 counts AV invoices and element 1 counts IV invoices.
        Dim intInvoiceCounts(1) As Short
        Dim strResult As String = ""

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            ' Retrieve all SI records matching the sales order
            strSearch = "SELECT INVOICE_STATUS" & vbCrLf
            strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
            ' Cancelled documents are excluded on STATUS here, while the invoice checks below
            ' exclude them on INVOICE_STATUS.
            strSearch = strSearch & " WHERE DOCUMENT_TYPE = 'SI'" & vbCrLf
            strSearch = strSearch & " AND REFERENCE_1 = @ContractNumber" & vbCrLf
            strSearch = strSearch & " AND STATUS <> 'ZZ'"
            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")
            intInvoiceCounts(0) = 0
            intInvoiceCounts(1) = 0
            ' Count the different types of invoice returned
            For intCount = 0 To dsLookup.Tables(0).Rows.Count - 1
                drRecord = dsLookup.Tables(0).Rows(intCount)
                ' A NULL INVOICE_STATUS cannot be assigned to a String, so it throws and the whole
                ' result becomes "E".
                strStatus = drRecord.Item(0)
                Select Case strStatus
                    Case "AV" 'Awaiting Value
                        intInvoiceCounts(0) += 1
                    Case "IV" 'Invoiced
                        intInvoiceCounts(1) += 1
                End Select
            Next
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing

            If intInvoiceCounts(0) > 0 Then ' SI found that is  not yet invoiced
                If intInvoiceCounts(1) > 0 Then ' SI found that is  invoiced 
                    strResult = "M"     ' Mixed awaiting value and invoiced
                Else
                    strResult = "A"     ' SI found that is  not yet invoiced - final SI not yet done
                End If
            Else
                If intInvoiceCounts(1) > 0 Then ' SI found that is  invoiced 
                    strResult = "N"     ' no SI found that is  not yet invoiced - final SI possibly done
                Else
                    strResult = "X"     ' no SI's found at all
                End If
            End If
        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
            strResult = "E"
        End Try
        ' Close connection
        objConnection.Close()

        Return strResult

    End Function

    ''' <summary>
    ''' True when any non-cancelled SI of the contract is worth more than the payments recorded
    ''' against it. Each row's value is the net value plus the 'IVALP' surcharge taken as a
    ''' percentage of net, plus the 'IVALV' surcharge taken as an amount. A surcharge row belongs to
    ''' the document when its DOCUMENT_LABEL followed by its DOCUMENT_NO as text equals the
    ''' document's DOCUMENT_NO.
    ''' </summary>
    Public Function ContractHasUnpaidInvoices() As Boolean

        Dim strSearch As String
        Dim blnResult As Boolean = False
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim intCount As Int16

        ' Open Database Connection
        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            ' define Select statement to seek out unpaid invoices
            strSearch = "SELECT D.DOCUMENT_NO, " & vbCrLf
            strSearch = strSearch & " D.INVOICE_STATUS," & vbCrLf
            strSearch = strSearch & " ISNULL(D.DOCUMENT_NET_VALUE,0)" & vbCrLf
            strSearch = strSearch & " + (SELECT ISNULL(D.DOCUMENT_NET_VALUE,0) * ISNULL((SELECT SURCHARGE_PERCENTAGE" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSearch = strSearch & " WHERE SURCHARGE_CODE = 'IVALP'" & vbCrLf
            strSearch = strSearch & " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0) / 100)" & vbCrLf
            strSearch = strSearch & " + (SELECT ISNULL((SELECT SURCHARGE_VALUE" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSearch = strSearch & " WHERE SURCHARGE_CODE = 'IVALV'" & vbCrLf
            strSearch = strSearch & " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0)) AS INVOICE_VALUE," & vbCrLf
            strSearch = strSearch & " (SELECT ISNULL((SELECT SUM(ISNULL(PAYMENTVALUE,0)) AS PAYMENT_VALUE" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_PAYMENTS" & vbCrLf
            ' Payments are matched by invoice number and contract; an invoice with none gets 0
            ' through ISNULL.
            strSearch = strSearch & " WHERE INVOICENUMBER = D.DOCUMENT_NO" & vbCrLf
            strSearch = strSearch & " AND CONTRACTNUMBER = @ContractNumber),0))" & vbCrLf
            strSearch = strSearch & " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSearch = strSearch & " WHERE D.DOCUMENT_TYPE = 'SI'" & vbCrLf
            strSearch = strSearch & " AND D.REFERENCE_1 = @ContractNumber" & vbCrLf
            ' Cancelled invoices are left out on INVOICE_STATUS.
            strSearch = strSearch & " AND D.INVOICE_STATUS <> 'ZZ'"
            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")
            ' Check that record was retrieved                
            For intCount = 0 To dsLookup.Tables(0).Rows.Count - 1
                ' Both sides are rounded to two places before comparing. Example: net 1000,
                ' percentage 2 and amount 15 give 1035; payments of 1035.004 round to 1035.00 and
                ' that invoice counts as paid, while payments of 1000 make the result True. Later
                ' rows can only set True, never clear it.
                drRecord = dsLookup.Tables(0).Rows(intCount)
                ' Round numbers to two D.P.s to avoid odd difference values
                If Convert.ToDouble(Math.Round(drRecord.Item(2), 2)) > Convert.ToDouble(Math.Round(drRecord.Item(3), 2)) Then
                    blnResult = True
                End If
            Next
            ' Clean up
            objDataAdapter = Nothing
            dsLookup = Nothing

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        ' Close connection
        objConnection.Close()

        Return blnResult

    End Function

    ''' <summary>
    ''' True when any STA_INVOICES row of the contract has no DateSupplierPaid and its joined
    ''' document is not cancelled on INVOICE_STATUS; CloseContract refuses to close in that case.
    ''' Invoice rows with no matching DSDBA.DOCUMENTS row drop out of the inner join and are not
    ''' counted.
    ''' </summary>
    Public Function ContractHasBlankSupplierPaidDates() As Boolean

        Dim strSearch As String
        Dim intResult As Integer
        Dim blnResult As Boolean = False
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand

        ' Open Database Connection
        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            ' Define Select statement to count up any invoices for below-the-line suppliers without Paid Dates
            strSearch = "SELECT COUNT(*)" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_INVOICES I" & vbCrLf
            strSearch = strSearch & " INNER JOIN DSDBA.DOCUMENTS D" & vbCrLf
            strSearch = strSearch & " ON D.DOCUMENT_NO = I.INVOICENUMBER" & vbCrLf
            strSearch = strSearch & " WHERE I.ContractNumber = @ContractNumber" & vbCrLf
            strSearch = strSearch & " AND I.DateSupplierPaid IS NULL" & vbCrLf
            ' False is returned for no such rows and for a query error alike.
            strSearch = strSearch & " AND D.INVOICE_STATUS <> 'ZZ'" & vbCrLf
            ' Instantiate the command object
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            ' Execute the statement
            intResult = CType(objCommand.ExecuteScalar, Integer)
            'If one (or more invoices) has been returned with no Paid Date, then the contract must not be closeable
            If intResult > 0 Then blnResult = True

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        ' Close connection
        objConnection.Close()

        Return blnResult

    End Function

    ''' <summary>
    ''' Decides whether the contract can be marked fully paid. The total value of its non-cancelled
    ''' SI documents, computed as in ContractHasUnpaidInvoices, must be above 0 and no more than
    ''' payments plus adjustments, both rounded to two places. When that holds, blnSilent or an old
    ''' status of "FP" or "CL" gives True at once; otherwise the user is asked, and only Yes gives
    ''' True. A failure to open the connection reaches the caller, because Open runs before the Try.
    ''' </summary>
    Public Function AreAllInvoicesPaid(ByVal strOldStatus As String, ByVal blnSilent As Boolean) As Boolean

        Dim strSQL As String
        Dim blnResult As Boolean = False
        Dim objConnection As New SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim intCount As Short
        Dim dblValue As Double = 0
        Dim dblPaid As Double = 0

        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            strSQL = " SELECT ISNULL(D.DOCUMENT_NET_VALUE,0)" & vbCrLf
            strSQL = strSQL & " + (SELECT ISNULL(D.DOCUMENT_NET_VALUE,0) * ISNULL((SELECT SURCHARGE_PERCENTAGE" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL = strSQL & " WHERE SURCHARGE_CODE = 'IVALP'" & vbCrLf
            strSQL = strSQL & " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0) / 100)" & vbCrLf
            strSQL = strSQL & " + (SELECT ISNULL((SELECT SURCHARGE_VALUE" & vbCrLf
            strSQL = strSQL & " FROM PCSDBA.D_DOCUMENT_SURCHARGES" & vbCrLf
            strSQL = strSQL & " WHERE SURCHARGE_CODE = 'IVALV'" & vbCrLf
            strSQL = strSQL & " AND DOCUMENT_LABEL + CAST(DOCUMENT_NO AS VARCHAR) = D.DOCUMENT_NO),0))" & vbCrLf
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS D" & vbCrLf
            strSQL = strSQL & " INNER JOIN PCSDBA.STA_INVOICES I" & vbCrLf
            strSQL = strSQL & " ON I.INVOICENUMBER = D.DOCUMENT_NO" & vbCrLf
            strSQL = strSQL & " WHERE D.DOCUMENT_TYPE = 'SI'" & vbCrLf
            strSQL = strSQL & " AND D.REFERENCE_1 = @ContractNumber" & vbCrLf
            strSQL = strSQL & " AND D.INVOICE_STATUS <> 'ZZ'" & vbCrLf
            ' The inner join to STA_INVOICES can repeat a document. Grouping by DOCUMENT_NO and
            ' DOCUMENT_NET_VALUE keeps one value per document, and an SI with no STA_INVOICES row
            ' is left out of the total.
            strSQL = strSQL & " GROUP BY D.DOCUMENT_NO," & vbCrLf
            strSQL = strSQL & " D.DOCUMENT_NET_VALUE" & vbCrLf
            objCommand = New SqlCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            objDataAdapter.SelectCommand = objCommand
            ' Total up the (non-cancelled) invoice values-inc VAT & surcharges
            objDataAdapter.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count > 0 Then
                For intCount = 0 To dsLookup.Tables(0).Rows.Count - 1
                    drRecord = dsLookup.Tables(0).Rows(intCount)
                    ' Values are summed over all invoices, so the test is on the contract total,
                    ' whereas ContractHasUnpaidInvoices tests each invoice on its own.
                    dblValue += drRecord(0)
                Next intCount
            End If
            ' With a total of 0 or less the payment query is skipped, dblPaid stays 0 and the
            ' result is False.
            If dblValue > 0 Then ' Our net invoiced value must always be > zero
                strSQL = "SELECT ISNULL((SELECT SUM(PAYMENTVALUE)" & vbCrLf
                strSQL = strSQL & " FROM PCSDBA.STA_PAYMENTS" & vbCrLf
                strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNumber), 0)"
                ' Adjustments of type 'SC' add to the paid total and every other type subtracts.
                ' Example: payments 1000 and an 'SC' adjustment of 35 give 1035, enough for an
                ' invoiced total of 1035; another adjustment of 10 of a different type lowers it
                ' to 1025 and the result becomes False.
                strSQL = strSQL & " + ISNULL((SELECT SUM(ADJUSTMENTVALUE * CASE ADJUSTMENTTYPE WHEN 'SC' THEN 1 ELSE -1 END)" & vbCrLf
                strSQL = strSQL & " FROM PCSDBA.STA_PAYMENT_ADJUSTMENTS" & vbCrLf
                strSQL = strSQL & " WHERE CONTRACTNUMBER = @ContractNumber),0)"
                objCommand = New SqlCommand(strSQL, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                objDataAdapter = New SqlDataAdapter
                dsLookup = New DataSet("dsLookup")

                objDataAdapter.SelectCommand = objCommand
                ' Total up the payments and adjustments that have been entered
                objDataAdapter.Fill(dsLookup, "Lookup")
                ' The ISNULL-wrapped sums always give one row, so dblPaid is set whenever this
                ' query runs.
                If dsLookup.Tables(0).Rows.Count = 1 Then
                    drRecord = dsLookup.Tables(0).Rows(0)
                    dblPaid = drRecord(0)
                End If
            End If
            ' Clean up
            objDataAdapter = Nothing
            dsLookup = Nothing

            ' Check that our latest invoiced total is greater than zero and fully paid
            '   Round figures to 2 DPs if necessary
            If dblPaid > 0 And dblValue > 0 Then
                ' Both totals must be positive, so no payments at all never gives True. Rounding
                ' both to two places keeps a tiny floating remainder from deciding the outcome,
                ' and paying more than the total also passes.
                If Math.Round(dblPaid, 2) >= Math.Round(dblValue, 2) Then
                    If blnSilent Then
                        blnResult = True
                    Else
                        If strOldStatus = "FP" Then
                            blnResult = True
                        Else
                            If strOldStatus = "CL" Then
                                blnResult = True
                            Else
                                ' Callers with no user present should pass blnSilent True, which
                                ' skips this dialog. The caption comes from
                                ' clsGlobals.LocalAppAndVersion().
                                If MessageBox.Show("You can set contract " & mstrContractNumber & " as 'Fully Paid'." & vbCrLf & "Do you want to?", clsGlobals.LocalAppAndVersion(), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                    blnResult = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try
        ' Tidy up
        objConnection.Close()
        AreAllInvoicesPaid = blnResult

    End Function

    ''' <summary>
    ''' Checks run in this order: item count, printed, shipment, invoices, payment. A query error
    ''' inside most helpers is caught there and reads as no items, not printed, not shipped, "E" or
    ''' not paid, instead of stopping this method. Example: old status "AD", three items, printed, a
    ''' container present and ContractHasInvoices "N" give "IV", which becomes "FP" when
    ''' AreAllInvoicesPaid agrees.
    ''' </summary>
    Public Function GetNewContractStatus(ByVal dl As clsDatabaseLogon, ByVal strEmailFrom As String, ByVal strSource As String, _
                                         ByVal strOldStatus As String, ByVal blnSilent As Boolean, _
                                         ByVal blnEnoughPrintsDone As Boolean, Optional ByVal blnBypass As Boolean = False, _
                                         Optional ByVal blnShipped As Boolean = False) As String
        ' This function determines the progress code that should theoretically be set on a contract according to its current state
        ' The old status is passed in, so that it can be used to determine whether further changes to the status are either logical or necessary
        ' The fact that the contract has BTL suppliers or not will be based on the value in the ClaimsComplete field so is not used as a parameter here
        Dim strResult As String = ""
        ' GetItemCount returns an Integer; storing a count above 32767 in this Short raises an
        ' overflow.
        Dim intItemCount As Short
        ' With blnBypass True, both the old-status rules and the blnShipped jump are skipped, and
        ' the full checks run even for an empty, closed or cancelled status.
        If Not blnBypass Then ' Bypass skips the checks on the old status
            ' blnShipped jumps straight into the shipped branch, skipping the item, print and
            ' shipment queries and also the old-status test, so even a "CL" or "ZZ" contract can
            ' get "SR", "AV", "IV" or "FP".
            If blnShipped Then GoTo ContractShipped
            ' An empty status returns "" at once and the listed codes come back unchanged, so none
            ' of the queries run for them.
            Select Case strOldStatus
                Case "" ' No status yet - don't set one
                    Return strResult
                Case "NI", "NU", "CL", "ZZ", "DI", "DO" ' Cancelled / closed etc. - don't change status
                    Return strOldStatus ' Return unchanged
            End Select
        End If
        intItemCount = GetItemCount()
        If intItemCount > 0 Then ' Items entered?
            If ContractIsPrinted() Then ' Has it been printed?
                If ContractHasShipment() Then ' Has anything been shipped?
' Reached through the nested checks or the GoTo. "SR" stays when ContractHasInvoices returns "X"
' or "E".
ContractShipped:
                    ' Yes
                    strResult = "SR"
                    Select Case ContractHasInvoices()
                        Case "A", "M"
                            strResult = "AV" ' Invoices not yet entered for some/all
                        Case "N"
                            strResult = "IV" ' Invoices entered
                    End Select
                Else
                    strResult = "AD" ' Awaiting delivery / attendance
                End If
            Else
                If blnEnoughPrintsDone Then ' Not printed - but have enough prints been done?
                    strResult = "AD" ' Yes - Awaiting delivery / attendance
                Else
                    strResult = "IE" ' No - Items entered - Not enough printouts done
                End If
            End If
        Else
            ' No items at all gives "NC" whatever the print, shipment or invoice state.
            strResult = "NC" ' New contract
        End If
        If strResult = "IV" Then ' If contract has invoices, with no unpaid ones left ...
            ' strOldStatus and blnSilent are passed on, so AreAllInvoicesPaid prompts only when
            ' neither is enough on its own.
            If AreAllInvoicesPaid(strOldStatus, blnSilent) Then ' ... check whether contract is fully invoiced + paid-for ...
                strResult = "FP"
            End If
        End If
        Return strResult ' ... and return "Fully Paid" (FP) if so
    End Function

    ''' <summary>
    ''' Removes the 'Estimate' lines from the contract's SO and PO documents once every contract
    ''' item has a product. intCount returns how many items still lack one; the deletes run only
    ''' when it is 0, subitems before items and SO before PO. True means no error occurred, whether
    ''' or not anything was deleted. A failure to open the connection reaches the caller, because
    ''' Open runs before the Try.
    ''' </summary>
    Public Function DeleteRedundantEstimateItems(ByRef intCount As Integer) As Boolean

        ' Purpose : Delete any SO or PO document items that are redundant because the contract-items have products associated with them
        Dim strSearch As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim blnResult As Boolean = False

        ' Open Database Connection
        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            '1. Check for any contract items without products against this contract
            strSearch = "SELECT COUNT(*)" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
            strSearch = strSearch & " WHERE CONTRACTNUMBER = @ContractNumber" & vbCrLf
            ' ISNULL makes a NULL ProductID count as missing, the same as 0.
            strSearch = strSearch & " AND ISNULL(ProductID,0) = 0"
            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")
            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                drRecord = dsLookup.Tables(0).Rows(0)
                ' COUNT(*) always returns one row, so intCount is set whenever the query succeeds;
                ' if it fails, the caller's value is left as it was.
                intCount = CType(drRecord.Item(0), Integer)
            End If
            ' Clean up
            objDataAdapter = Nothing
            dsLookup = Nothing

            '2. Check that the products of all contract-items have been entered
            If intCount = 0 Then
                ' all have products matching so delete any SO or PO estimate Lines
                '2a. Delete from PCSDBA.D_DOCUMENT_SUBITEMS
                strSearch = "DELETE FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbCrLf
                ' DOCUMENT_NO = (subquery) needs the subquery to return at most one document. Two
                ' non-cancelled SO documents on the contract raise an error here, the Catch
                ' returns False, and deletes already run stay in place, since no transaction wraps
                ' them. With no SO document the comparison is NULL and nothing is deleted.
                strSearch = strSearch & " WHERE DOCUMENT_NO = " & vbCrLf
                strSearch = strSearch & " (SELECT DOCUMENT_NO " & vbCrLf
                strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
                strSearch = strSearch & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
                strSearch = strSearch & " AND STATUS <> 'ZZ'" & vbCrLf
                strSearch = strSearch & " AND DOCUMENT_TYPE = 'SO')" & vbCrLf
                strSearch = strSearch & " AND ITEM_ID = 'Estimate'"
                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                Dim intDeleted As Integer = objCommand.ExecuteNonQuery

                strSearch = "DELETE FROM PCSDBA.D_DOCUMENT_SUBITEMS" & vbCrLf
                strSearch = strSearch & " WHERE DOCUMENT_NO = " & vbCrLf
                strSearch = strSearch & " (SELECT DOCUMENT_NO " & vbCrLf
                strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
                strSearch = strSearch & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
                strSearch = strSearch & " AND STATUS <> 'ZZ'" & vbCrLf
                strSearch = strSearch & " AND DOCUMENT_TYPE = 'PO')" & vbCrLf
                strSearch = strSearch & " AND ITEM_ID = 'Estimate'"
                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                intDeleted = objCommand.ExecuteNonQuery
                '2b. Delete from DSDBA.DOCUMENT_ITEMS
                strSearch = "DELETE FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
                strSearch = strSearch & " WHERE DOCUMENT_NO = " & vbCrLf
                strSearch = strSearch & " (SELECT DOCUMENT_NO " & vbCrLf
                strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
                strSearch = strSearch & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
                strSearch = strSearch & " AND STATUS <> 'ZZ'" & vbCrLf
                strSearch = strSearch & " AND DOCUMENT_TYPE = 'SO')" & vbCrLf
                strSearch = strSearch & " AND ITEM_ID = 'Estimate'"
                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                intDeleted = objCommand.ExecuteNonQuery

                strSearch = "DELETE FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
                strSearch = strSearch & " WHERE DOCUMENT_NO = " & vbCrLf
                strSearch = strSearch & " (SELECT DOCUMENT_NO " & vbCrLf
                strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
                strSearch = strSearch & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
                strSearch = strSearch & " AND STATUS <> 'ZZ'" & vbCrLf
                strSearch = strSearch & " AND DOCUMENT_TYPE = 'PO')" & vbCrLf
                strSearch = strSearch & " AND ITEM_ID = 'Estimate'"
                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                intDeleted = objCommand.ExecuteNonQuery
            End If

            ' Reached only when every statement succeeded.
            blnResult = True

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try

        ' Close Connection
        objConnection.Close()

        Return blnResult

    End Function

    ''' <summary>
    ''' Runs the same product check as DeleteRedundantEstimateItems, but when every item has a
    ''' product it deletes the 'Estimate' rows from DSDBA.DOCUMENT_ITEMS only;
    ''' PCSDBA.D_DOCUMENT_SUBITEMS is not touched. intCount, the single-document rule of the
    ''' subqueries and the result behave as in DeleteRedundantEstimateItems.
    ''' </summary>
    Public Function DeleteRedundantEstimateSubItems(ByRef intCount As Integer) As Boolean

        ' Purpose : Delete any SO or PO document items that are redundant because the contract-items have products associated with them
        Dim strSearch As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim blnResult As Boolean = False

        ' Open Database Connection
        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            '1. Check for any contract items without products against this contract
            strSearch = "SELECT COUNT(*)" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_ITEMS" & vbCrLf
            strSearch = strSearch & " WHERE CONTRACTNUMBER = @ContractNumber" & vbCrLf
            strSearch = strSearch & " AND ISNULL(ProductID,0) = 0"
            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")
            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")
            ' Check that record was retrieved                
            If dsLookup.Tables(0).Rows.Count = 1 Then
                drRecord = dsLookup.Tables(0).Rows(0)
                intCount = CType(drRecord.Item(0), Integer)
            End If
            ' Clean up
            objDataAdapter = Nothing
            dsLookup = Nothing

            '2. Check that the products of all contract-items have been entered
            If intCount = 0 Then
                ' all have products matching so delete any SO or PO estimate Lines
                strSearch = "DELETE FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
                ' The SO line is deleted before the PO line; an error in either ends in the Catch
                ' with False.
                strSearch = strSearch & " WHERE DOCUMENT_NO = " & vbCrLf
                strSearch = strSearch & " (SELECT DOCUMENT_NO " & vbCrLf
                strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
                strSearch = strSearch & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
                strSearch = strSearch & " AND STATUS <> 'ZZ'" & vbCrLf
                strSearch = strSearch & " AND DOCUMENT_TYPE = 'SO')" & vbCrLf
                strSearch = strSearch & " AND ITEM_ID = 'Estimate'"
                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                Dim intDeleted As Integer = objCommand.ExecuteNonQuery

                strSearch = "DELETE FROM DSDBA.DOCUMENT_ITEMS" & vbCrLf
                strSearch = strSearch & " WHERE DOCUMENT_NO = " & vbCrLf
                strSearch = strSearch & " (SELECT DOCUMENT_NO " & vbCrLf
                strSearch = strSearch & " FROM DSDBA.DOCUMENTS" & vbCrLf
                strSearch = strSearch & " WHERE REFERENCE_1 = @ContractNumber" & vbCrLf
                strSearch = strSearch & " AND STATUS <> 'ZZ'" & vbCrLf
                strSearch = strSearch & " AND DOCUMENT_TYPE = 'PO')" & vbCrLf
                strSearch = strSearch & " AND ITEM_ID = 'Estimate'"
                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                objCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
                intDeleted = objCommand.ExecuteNonQuery
            End If

            blnResult = True

        Catch objException As Exception
            ' Set error condition
            mstrErrorMessage = objException.Message
        End Try

        ' Close Connection
        objConnection.Close()

        Return blnResult

    End Function

    ''' <summary>
    ''' Builds a contract number from two letters for dtIn followed by a three-digit suffix. The
    ''' suffix is one more than the suffix of the first contract in the descending order below. That
    ''' query is not limited to dtIn's prefix, so the highest existing contract across all prefixes
    ''' sets the next suffix, unless dtIn's prefix already has a higher one, which then does. Example:
    ''' dtIn in March 2023 with "CB017" first in order gives "CC018".
    ''' Connection and conversion errors reach the caller.
    ''' </summary>
    Public Shared Function GetNewContractNumber(ByVal dl As clsDatabaseLogon, ByVal dtIn As Date) As String
        ' Purpose : Allocate the next available unique contract number for a given contract date
        '
        '           NO VIABLE NUMBER FILLING BEYOND 999 IMPLEMENTED
        '
        ' Returns : The next available unique contract number

        Dim strResult As String = ""

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        ' The Try has only a Finally, which closes the connection on every path.
        objConnection.Open()
        Try

        ' Get all contract numbers, highest first
        Dim strSearch As String = "SELECT ContractNumber"
        strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS"
        ' Both sort keys are text, so the first row has the highest two-letter prefix and, within
        ' it, the highest three-character suffix; "CB017" sorts before "CA950".
        strSearch = strSearch & " ORDER BY LEFT(ContractNumber,2) DESC,"
        strSearch = strSearch & " RIGHT(ContractNumber,3) DESC"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        Dim lngCount As Integer = dsLookup.Tables(0).Rows.Count
        Dim intFirstNumber As Integer
        Dim intSecondNumber As Integer
        Dim strLastAvailable As String
        Dim intThisNumber As Integer
        Dim intAutoIncrementer As Integer

        intAutoIncrementer = 0
        ' An empty table gives no last number, so the suffix starts from 0 and the result ends in
        ' "001".
        If lngCount = 0 Then
            ' The first contract for a period - use next available number 
            strLastAvailable = ""
        Else
            ' Find first and second highest contract numbers
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(intAutoIncrementer)
            intFirstNumber = 0
            intSecondNumber = 1
            ' intAutoIncrementer is raised to read the second row and lowered again, so it is 0
            ' whenever the loop test runs and after the loop.
            Do While intSecondNumber - intFirstNumber = 1
                intFirstNumber = Convert.ToInt16(Microsoft.VisualBasic.Right(CType(drRecord("ContractNumber"), String), 3))
                If dsLookup.Tables(0).Rows.Count > 1 Then
                    intAutoIncrementer += 1
                    drRecord = dsLookup.Tables(0).Rows(intAutoIncrementer)
                    intSecondNumber = Convert.ToInt16(Microsoft.VisualBasic.Right(CType(drRecord("ContractNumber"), String), 3))
                    intAutoIncrementer -= 1
                Else
                    intSecondNumber = 1
                End If

            Loop
            ' strLastAvailable is therefore the first row's number, the highest by the sort above.
            drRecord = dsLookup.Tables(0).Rows(intAutoIncrementer)
            strLastAvailable = CType(drRecord("ContractNumber"), String)
        End If

        Dim intNext As Integer
        ' First letter from the year, one letter per year: 2021 gives "A", 2022 "B", 2023 "C".
        Dim strContractNumber As String = Chr(Asc("A") + Year(dtIn) - 2021)
        Select Case Year(dtIn)
            Case 2021
                ' For 2021 the month letter is shifted by nine, so October 2021 gives "AA" and
                ' December 2021 "AC"; later years use January "A" through December "L".
                strContractNumber &= Chr(Asc("A") - 1 + Month(dtIn) - 9)
            Case Else
                strContractNumber &= Chr(Asc("A") - 1 + Month(dtIn))
        End Select

        If strLastAvailable <> "" Then
            ' Val reads the last three characters as a number, e.g. "CB017" gives 17.
            intThisNumber = Val(Microsoft.VisualBasic.Right(strLastAvailable, 3)) 'Highest in series; just increment series number ...
        Else
            intThisNumber = 0 'Start of series; use '001' ...
        End If
        ' A backdated contract can leave higher suffixes under dtIn's prefix than in the first
        ' row, so the suffix also goes above those, or the number would exist already.
        For Each drPrefix As DataRow In dsLookup.Tables(0).Rows
            If Microsoft.VisualBasic.Left(CStr(drPrefix("ContractNumber")), 2) = strContractNumber Then intThisNumber = Math.Max(intThisNumber, CInt(Val(Microsoft.VisualBasic.Right(CStr(drPrefix("ContractNumber")), 3))))
        Next
        ' Suffixes wrap: 998 gives "999" and 999 gives "001".
        If intThisNumber < 999 Then
            intNext = intThisNumber + 1
        Else
            intNext = 1
        End If

        ' Format pads to three digits, so 18 becomes "018".
        strResult = strContractNumber & Format(intNext, "000")

        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Proposes a contract number for dtContractDate, or today when it is Nothing, and shows it to
    ''' the user; True only when OK is clicked. strNewContractNo receives the proposal whichever
    ''' button is pressed. Starting from GetNewContractNumber's result, it steps back through
    ''' earlier suffixes while the preceding number has status "NU", so the proposal becomes the
    ''' earliest number of a trailing run of "NU" contracts.
    ''' </summary>
    Public Shared Function NextContractNumberValid(ByVal dl As clsDatabaseLogon, ByRef strNewContractNo As String, _
                                                    Optional ByVal dtContractDate As Date = Nothing) As Boolean

        ' Purpose : Suggest the next available contract number for a given date
        '           Allow the user to use it or manually enter the one they want
        '           If they query a duplicated reference - maybe they subsequently want to then use back-filling
        Dim strNextNumber As String
        Dim strPrecedingNo As String
        Dim strContractNo As String = ""
        Dim strContractStart As String
        Dim intFirstNo As Integer
        Dim strProgress As String
        Dim blnFound As Boolean = True
        Dim blnResult As Boolean = False

        ' A Date compares equal to Nothing at the Date default, so an omitted argument selects
        ' today.
        If dtContractDate <> Nothing Then
            strNextNumber = GetNewContractNumber(dl, dtContractDate)
        Else
            strNextNumber = GetNewContractNumber(dl, Date.Today)
        End If
        ' First two letters of contract number
        strContractStart = Microsoft.VisualBasic.Left(strNextNumber, 2)
        ' First three-digit number in series
        intFirstNo = Convert.ToInt16(Microsoft.VisualBasic.Right(strNextNumber, 3))

        ' Trace: proposal "CC018", "CC017" at "NU" and "CC016" at another status. The first pass
        ' checks "CC017" and continues; the second makes "CC017" the candidate, finds "CC016" is
        ' not "NU" and stops, giving "CC017". Suffix 1 steps back to 999.
        Do While blnFound
            ' Last number in series
            strContractNo = strContractStart & Microsoft.VisualBasic.Format(intFirstNo, "000")
            If intFirstNo = 1 Then
                intFirstNo = 999
            Else
                intFirstNo = intFirstNo - 1
            End If
            ' Preceding number in series
            strPrecedingNo = strContractStart & Microsoft.VisualBasic.Format(intFirstNo, "000")
            ' Check existence of current number ...
            If ContractExists(dl, strPrecedingNo) Then
                ' clsLookups.GetContractStatus supplies the status compared with "NU" below.
                strProgress = clsLookups.GetContractStatus(dl, strPrecedingNo)
                ' contract number will be adjacent series character if already used ...
            Else
                ' When the preceding number does not exist, the second letter becomes the month of
                ' ssDatesAndTimes.ssEndOfLastMonth(Now), and that number's status is used instead.
                ' The changed prefix also applies to the candidates of later passes.
                strContractStart = Microsoft.VisualBasic.Left(strContractStart, 1) & Chr(Asc("A") - 1 + Month(ssDatesAndTimes.ssEndOfLastMonth(Now)))
                strPrecedingNo = strContractStart & Microsoft.VisualBasic.Format(intFirstNo, "000")
                strProgress = clsLookups.GetContractStatus(dl, strPrecedingNo)
            End If
            If strProgress <> "NU" Then blnFound = False
        Loop

        If strContractNo <> strNextNumber Then
            strNewContractNo = strContractNo
        Else
            strNewContractNo = strNextNumber
        End If
        ' dl.AppAndVersion(2) is the dialog caption; Cancel leaves the result False.
        If MessageBox.Show("The next contract number is " & strNewContractNo & ". Click 'OK' to use this, or 'Cancel' to abort.", dl.AppAndVersion(2), MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then
            blnResult = True
        End If
        Return blnResult

    End Function

    ''' <summary>
    ''' True when at least one header row has exactly strTest as its number. The Try has no Catch,
    ''' so query errors reach the caller after Finally closes the connection.
    ''' </summary>
    Public Shared Function ContractExists(ByVal dl As clsDatabaseLogon, ByVal strTest As String) As Boolean

        Dim blnResult As Boolean = False

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Count the records matching the contract number
        Dim strSearch As String = "SELECT COUNT(*)" & vbCrLf
        strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
        strSearch = strSearch & " WHERE CONTRACTNUMBER = @ContractNumber"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        objCommand.Parameters.AddWithValue("@ContractNumber", If(strTest, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        ' Check that record was retrieved    
        If dsLookup.Tables(0).Rows.Count > 0 Then
            ' OK - at least one found
            If CInt(dsLookup.Tables(0).Rows(0).Item(0)) > 0 Then blnResult = True
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        ' Return value
        Return blnResult

    End Function


    Public Shared Function IsValidContract(ByVal dl As clsDatabaseLogon, ByVal strTest As String) As String

        Dim strResult As String = ""

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Define SQL Statement to check the specified record
        Dim strSearch As String = "SELECT ContractNumber" & vbCrLf
        strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
        strSearch = strSearch & " WHERE ContractNumber LIKE '%' + @Test" & vbCrLf
        strSearch = strSearch & " ORDER BY ContractNumber DESC"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        ' A Nothing or empty argument becomes "", so the pattern is '%' alone and every contract
        ' matches, giving the highest number.
        objCommand.Parameters.AddWithValue("@Test", If(strTest, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")

        ' Populate Data Set
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        ' Check that record was retrieved                
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(0)
            strResult = CType(drRecord.Item(0), String)
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        ' Return contract number; or '' if not found
        Return strResult

    End Function

    ''' <summary>
    ''' Returns 1 unless the contract is at "IE" and has a document line whose sub-item quantities do
    ''' not add up to its outer quantity. For the first such line the result is ((outer - sub total) /
    ''' sub total) * line quantity. Example: outer 100, sub total 80 and line quantity 1000 give
    ''' (20 / 80) * 1000 = 250.
    ''' </summary>
    Public Shared Function GetValueItemsNotEntered(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String) As Double

        Dim dblResult As Double = 1

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Define SQL Statement to check the grand total no of Estimate Items quantity = on an unreceipted contract
        Dim strSearch As String = "SELECT D.REFERENCE_1," & vbCrLf
        strSearch = strSearch & " DI.OUTER_QTY," & vbCrLf
        strSearch = strSearch & " SUM(DSI.QUANTITY)," & vbCrLf
        strSearch = strSearch & " MAX(DI.QUANTITY)" & vbCrLf
        strSearch = strSearch & " FROM DSDBA.DOCUMENTS D" & vbCrLf
        strSearch = strSearch & " INNER JOIN DSDBA.DOCUMENT_ITEMS DI" & vbCrLf
        strSearch = strSearch & " ON D.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
        strSearch = strSearch & " INNER JOIN PCSDBA.D_DOCUMENT_SUBITEMS DSI" & vbCrLf
        strSearch = strSearch & " ON DSI.DOCUMENT_NO = DI.DOCUMENT_NO" & vbCrLf
        strSearch = strSearch & " AND DSI.ITEM_ID = DI.ITEM_ID" & vbCrLf
        strSearch = strSearch & " AND DSI.REPLICA_ITEM_SEQ = DI.REPLICA_ITEM_SEQ" & vbCrLf
        strSearch = strSearch & " INNER JOIN PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
        strSearch = strSearch & " ON D.REFERENCE_1 = CH.CONTRACTNUMBER" & vbCrLf
        strSearch = strSearch & " GROUP BY D.REFERENCE_1," & vbCrLf
        strSearch = strSearch & " DI.OUTER_QTY," & vbCrLf
        ' Grouping by document number, item ID and replica sequence gives one row per document
        ' line, with SUM over its subitems; Progress is grouped so HAVING can test it.
        strSearch = strSearch & " D.DOCUMENT_NO, DI.ITEM_ID, DI.REPLICA_ITEM_SEQ," & vbCrLf
        strSearch = strSearch & " CH.Progress" & vbCrLf
        ' The contract filter sits in HAVING, so grouping runs over all contracts before other
        ' contracts' rows are dropped.
        strSearch = strSearch & " HAVING D.REFERENCE_1 = @ContractNumber" & vbCrLf
        strSearch = strSearch & " AND SUM(DSI.QUANTITY) <> DI.OUTER_QTY" & vbCrLf
        strSearch = strSearch & " AND CH.PROGRESS = 'IE'"
        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        objCommand.Parameters.AddWithValue("@ContractNumber", If(strContractNo, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")
        ' Populate Data Set
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")
        ' Check that records found                
        If dsLookup.Tables(0).Rows.Count > 0 Then
            'Return grand total from first row
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(0)
            ' A line quantity of 0 gives 1, the same value as no mismatching line. Only the first
            ' row is used, and with no ORDER BY which mismatching line comes first depends on the
            ' server.
            If drRecord(3) = 0 Then
                dblResult = 1
            Else
                dblResult = ((drRecord(1) - drRecord(2)) / drRecord(2)) * drRecord(3)
            End If
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        ' Return value
        Return dblResult

    End Function

    ''' <summary>
    ''' Same suffix match as IsValidContract but without ORDER BY, so when several numbers match,
    ''' which one is returned depends on the server's row order.
    ''' </summary>
    Public Shared Function GetValidContract(ByVal dl As clsDatabaseLogon, ByVal strTest As String) As String

        ' Purpose : Check passed reference against current valid references
        ' Returns : valid reference on a match; or '' = no matching record found
        Dim strResult As String = ""

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Define SQL Statement to check the specified record
        Dim strSearch As String = "SELECT ContractNumber" & vbCrLf
        strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
        strSearch = strSearch & " WHERE ContractNumber LIKE '%' + @Test"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        objCommand.Parameters.AddWithValue("@Test", If(strTest, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")

        ' Populate Data Set
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        ' Check that record was retrieved                
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(0)
            strResult = CType(drRecord.Item(0), String)
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        ' Return contract number; or '' if not found
        Return strResult

    End Function

    ''' <summary>
    ''' Errors reach the caller after Finally closes the connection, since the Try has no Catch.
    ''' </summary>
    Public Shared Function GetExchangeRate(ByVal dl As clsDatabaseLogon, ByVal strContract As String) As Double

        ' Purpose : Retrieves the latest BUY-SELL (labelled for now EXCHANGERATE) of the CurrencyDetail  of the contract                    
        ' Returns : exchange rate if currency Detail exist for the contract; 1 if the rate is missing or zero; else, zero 
        Dim dblResult As Double = 0
        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Define SQL Statement to check the specified record
        Dim strSearch As String = "SELECT cur.ExchangeRate" & vbCrLf
        strSearch = strSearch & " FROM PCSDBA.STA_CURRENCYDETAIL cd" & vbCrLf
        ' The table is joined to itself on contract number, so n detail rows give n times n rows,
        ' each carrying one of the n rates; with no ORDER BY, which rate lands in the first row is
        ' not fixed.
        strSearch = strSearch & " LEFT JOIN PCSDBA.STA_CURRENCYDETAIL cur" & vbCrLf
        strSearch = strSearch & " ON cd.ContractNumber =  cur.ContractNumber" & vbCrLf
        strSearch = strSearch & " WHERE cd.ContractNumber = @ContractNumber"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        objCommand.Parameters.AddWithValue("@ContractNumber", If(strContract, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")

        ' Populate Data Set
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        ' Check that record was retrieved                
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(0)
            If drRecord.IsNull(0) Then
                dblResult = 1
            Else
                If drRecord.Item(0) = 0 Then
                    dblResult = 1
                Else
                    dblResult = CType(drRecord.Item(0), Double)
                End If
            End If
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        ' Returns the latest rate                             
        Return dblResult

    End Function

    Public Shared Function GetContractExchangeRate(ByVal dl As clsDatabaseLogon, ByVal strContract As String, ByVal strInvoice As String) As Double

        ' Purpose : Get exchange rate from STA_INVOICE_PROFIT_DATA using contract no and invoice no
        Dim dblResult As Double = 1

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Define SQL Statement to check the specified record
        Dim strSearch As String = "SELECT ExchangeRate" & vbCrLf
        strSearch = strSearch & " FROM PCSDBA.STA_INVOICE_PROFIT_DATA" & vbCrLf
        strSearch = strSearch & " WHERE ContractNumber = @ContractNumber" & vbCrLf
        strSearch = strSearch & " AND InvoiceNumber = @InvoiceNumber"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        objCommand.Parameters.AddWithValue("@ContractNumber", If(strContract, ""))
        objCommand.Parameters.AddWithValue("@InvoiceNumber", If(strInvoice, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")

        ' Populate Data Set
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        ' Check that record was retrieved 
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(0)
            If drRecord.Item(0) > 0 Then
                dblResult = CType(drRecord.Item(0), Double)
            Else
                ' Get exchange rate from contract currency detail using contract or invoice no
                strSearch = "SELECT TOP 1 cd.ExchangeRate" & vbCrLf
                strSearch = strSearch & " FROM PCSDBA.STA_CURRENCYDETAIL cd" & vbCrLf
                strSearch = strSearch & " WHERE cd.ContractNumber =" & vbCrLf
                ' With a contract number the fallback reads that contract's details; with an empty
                ' one it finds the contract through STA_INVOICES by invoice number, and more than
                ' one row there raises an error that reaches the caller. Example: details with IDs
                ' 5 (rate 1.25) and 7 (rate 1.30) give 1.25, the lowest ID.
                If strContract <> "" Then
                    strSearch = strSearch & " @ContractNumber"
                Else
                    strSearch = strSearch & " (SELECT ContractNumber" & vbCrLf
                    strSearch = strSearch & " FROM PCSDBA.STA_INVOICES" & vbCrLf
                    strSearch = strSearch & " WHERE InvoiceNumber = @InvoiceNumber)" & vbCrLf
                End If
                strSearch = strSearch & " ORDER BY cd.CurrencyDetailID"

                ' Instantiate objects
                objCommand = New SqlCommand(strSearch, objConnection)
                ' Both parameters are always added; SQL Server ignores the one the command text
                ' does not use.
                objCommand.Parameters.AddWithValue("@ContractNumber", If(strContract, ""))
                objCommand.Parameters.AddWithValue("@InvoiceNumber", If(strInvoice, ""))
                objDataAdapter = New SqlDataAdapter
                dsLookup = New DataSet("dsLookup")

                ' Populate Data Set
                objDataAdapter.SelectCommand = objCommand
                objDataAdapter.Fill(dsLookup, "Lookup")

                ' Check that record was retrieved 
                If dsLookup.Tables(0).Rows.Count > 0 Then
                    drRecord = dsLookup.Tables(0).Rows(0)
                    ' A rate saved as 0 is stored as NULL, which is no positive rate either.
                    If Not drRecord.IsNull(0) AndAlso drRecord.Item(0) > 0 Then
                        dblResult = CType(drRecord.Item(0), Double)
                    End If
                End If
            End If
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        ' Returns the latest rate                             
        Return dblResult

    End Function

    ''' <summary>
    ''' "S" returns the customer ID and any other value returns the supplier ID. The result is 0
    ''' when the contract is not found or has no such company.
    ''' </summary>
    Public Shared Function GetCompanyID(ByVal dl As clsDatabaseLogon, ByVal strContract As String, ByVal strSP As String) As Integer

        Dim intResult As Integer = 0
        Dim strSearch As String

        ' Open Database Connection
        Dim objConnection As New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        Try

        ' Define SQL Statement to check the specified record
        If strSP = "S" Then
            strSearch = "SELECT CustomerID" & vbCrLf
        Else
            strSearch = "SELECT SupplierID" & vbCrLf
        End If
        strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS"
        strSearch = strSearch & " WHERE ContractNumber = @ContractNumber"

        ' Instantiate objects
        Dim objCommand As New SqlCommand(strSearch, objConnection)
        objCommand.Parameters.AddWithValue("@ContractNumber", If(strContract, ""))
        Dim objDataAdapter As New SqlDataAdapter
        Dim dsLookup As New DataSet("dsLookup")

        ' Populate Data Set
        objDataAdapter.SelectCommand = objCommand
        objDataAdapter.Fill(dsLookup, "Lookup")

        ' Check that record was retrieved                
        If dsLookup.Tables(0).Rows.Count > 0 Then
            Dim drRecord As DataRow = dsLookup.Tables(0).Rows(0)
            If drRecord.IsNull(0) = False Then intResult = CType(drRecord.Item(0), Integer)
        End If
        ' Tidy up
        objDataAdapter = Nothing
        dsLookup = Nothing

        Finally
        ' Close connection
        objConnection.Close()
        End Try

        Return intResult

    End Function

    ''' <summary>
    ''' Writes ShippingComplete directly as 1 or 0 for strContract, without loading the header.
    ''' Returns True when the UPDATE ran without an exception, even if no row matched, and False on
    ''' any error; the error text is discarded, since a shared method has no ErrorMessage to set.
    ''' </summary>
    Public Shared Function SetContractShippingStatus(ByVal dl As clsDatabaseLogon, ByVal strContract As String, ByVal blnComplete As Boolean) As Boolean

        Dim blnResult As Boolean = False

        Try
            ' Open database connection
            Dim strCommand As String
            Dim objConnection As New SqlConnection
            objConnection.ConnectionString = dl.ConnectString
            objConnection.Open()

            Using objConnection
                ' Instantiate command object
                Dim objCommand As New SqlCommand
                objCommand.Connection = objConnection

                ' Define UPDATE statement
                strCommand = " UPDATE PCSDBA.STA_CONTRACT_HEADERS" & vbCrLf
                If blnComplete Then
                    strCommand = strCommand & " set ShippingComplete = 1" & vbCrLf
                Else
                    strCommand = strCommand & " set ShippingComplete = 0" & vbCrLf
                End If
                strCommand = strCommand & " WHERE ContractNumber = @ContractNumber" & vbCrLf
                objCommand.CommandText = strCommand
                objCommand.Parameters.AddWithValue("@ContractNumber", If(strContract, ""))
                ' Execute the command to update the record
                objCommand.ExecuteNonQuery()
                blnResult = True
            End Using
            ' Close connection
            objConnection.Close()

        Catch objException As Exception
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Fills the four ByRef outputs with the contract's supplier name, the customer's two print
    ''' flags and the reference of the contract's SO document. They are reset to "", "N", "N" and ""
    ''' first, so those values are what the caller sees on every failure. Query errors are
    ''' discarded, but a failure to open the connection reaches the caller, because Open runs before
    ''' the Try.
    ''' </summary>
    Public Shared Function PopulateContractPrintVariables(ByVal dl As clsDatabaseLogon, ByVal strContractNo As String, _
                                                          ByRef strSupplierName As String, ByRef strPrintSupplierName As String, _
                                                          ByRef strPrintShippingMarks As String, ByRef strCustReference As String) As Boolean

        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objDataAdapter As SqlDataAdapter
        Dim dsLookup As DataSet
        Dim drRecord As DataRow
        Dim strSearch As String
        Dim blnResult As Boolean = False

        objConnection = New SqlConnection
        objConnection.ConnectionString = dl.ConnectString
        objConnection.Open()
        strSupplierName = ""
        strPrintSupplierName = "N"
        strPrintShippingMarks = "N"
        strCustReference = ""

        Try
            ' Retrieve supplier name, print settings and customer reference
            strSearch = "SELECT ISNULL(CS.COMPANYNAME,'') AS CONTRACT_SUPPLIER," & vbCrLf
            ' ISNULL gives the same defaults as the reset above when a company, flag or reference
            ' is missing.
            strSearch = strSearch & " ISNULL(CC.PRINTSUPPLIERNAME,'N') AS CUSTOMER_PRINTSUPPLIERNAME," & vbCrLf
            strSearch = strSearch & " ISNULL(CC.PRINTSHIPPINGMARKS,'N') AS CUSTOMER_PRINTSHIPPINGMARKS," & vbCrLf
            strSearch = strSearch & " ISNULL(D.REFERENCE,'') AS CONTRACT_REFERENCE" & vbCrLf
            strSearch = strSearch & " FROM PCSDBA.STA_CONTRACT_HEADERS CH" & vbCrLf
            strSearch = strSearch & " LEFT JOIN PCSDBA.STA_COMPANIES CS" & vbCrLf
            strSearch = strSearch & " ON CS.CompanyID = CH.SUPPLIERID" & vbCrLf
            strSearch = strSearch & " LEFT JOIN PCSDBA.STA_COMPANIES CC" & vbCrLf
            strSearch = strSearch & " ON CC.CompanyID = CH.CUSTOMERID" & vbCrLf
            strSearch = strSearch & " LEFT JOIN DSDBA.DOCUMENTS D" & vbCrLf
            strSearch = strSearch & " ON D.REFERENCE_1 = CH.CONTRACTNUMBER" & vbCrLf
            strSearch = strSearch & " WHERE CH.CONTRACTNUMBER = @ContractNumber"
            ' Testing D.DOCUMENT_TYPE in WHERE drops rows where the left join found no document,
            ' so a contract without an SO document gives no row and False; two SO documents give
            ' two rows and also False. The clause starts with a space, so it joins the parameter
            ' text without a line break.
            strSearch = strSearch & " AND D.DOCUMENT_TYPE = 'SO'" & vbCrLf
            ' Instantiate objects
            objCommand = New SqlCommand(strSearch, objConnection)
            objCommand.Parameters.AddWithValue("@ContractNumber", If(strContractNo, ""))
            objDataAdapter = New SqlDataAdapter
            dsLookup = New DataSet("dsLookup")

            ' Populate Data Set
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(dsLookup, "Lookup")

            ' Check that record was retrieved                
            If Not dsLookup Is Nothing Then
                If dsLookup.Tables(0).Rows.Count = 1 Then
                    drRecord = dsLookup.Tables(0).Rows(0)
                    strSupplierName = CType(drRecord.Item(0), String)
                    strPrintSupplierName = CType(drRecord.Item(1), String)
                    strPrintShippingMarks = CType(drRecord.Item(2), String)
                    strCustReference = CType(drRecord.Item(3), String)
                    blnResult = True
                End If
            End If
            ' Tidy up
            objDataAdapter = Nothing
            dsLookup = Nothing

        Catch objException As Exception
        End Try
        ' Close Connection
        objConnection.Close()

        Return blnResult

    End Function

    ''' <summary>
    ''' Closes a contract after checks, telling the user the outcome in a message box at every exit.
    ''' The header is loaded and saved through clsGlobals.gdl's connection and caption rather than
    ''' dl's. Order: Retrieve, refuse at "AV" or "IV", refuse with unpaid invoices, refuse with
    ''' blank supplier paid dates, then set Progress "CL" and Closed to today and save. True only
    ''' when SaveToDatabase returns the same contract number.
    ''' </summary>
    Public Shared Function CloseContract(ByVal dl As clsDatabaseLogon, ByRef strContractNo As String) As Boolean

        Dim blnResult As Boolean = False
        Dim objContractHeader As New clsSTAContractHeader

        ' Use the global database logon
        objContractHeader.ConnectString = clsGlobals.gdl.ConnectString

        ' Retrieve the details for the contract
        objContractHeader.ContractNumber = strContractNo
        ' Retrieve must come first: SaveToDatabase rewrites every column from the fields, so only
        ' a loaded header keeps its other values when saved.
        If objContractHeader.Retrieve = False Then
            MessageBox.Show("Could not retrieve details for contract " & strContractNo & "!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
            objContractHeader = Nothing
            Return blnResult
        End If

        ' Don't close if Awaiting Value or Invoiced but not Fully Paid
        Select Case objContractHeader.Progress
            Case "AV", "IV"
                MessageBox.Show("Can't close contract " & strContractNo & " as it has been invoiced but not fully paid!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                objContractHeader = Nothing
                Return blnResult
            Case Else
                ' Do nothing here; this is just an else substitute to remove compiler warning when Select Catches Else below
        End Select

        ' Both checks run on the loaded header's connection string and contract number.
        If objContractHeader.ContractHasUnpaidInvoices = True Then
            MessageBox.Show("Can't close contract " & strContractNo & " as it has unpaid invoices on it!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            objContractHeader = Nothing
            Return blnResult
        End If

        If objContractHeader.ContractHasBlankSupplierPaidDates = True Then
            MessageBox.Show("Can't close contract " & strContractNo & " as it has blank supplier paid dates on one or more invoices!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            objContractHeader = Nothing
            Return blnResult
        End If

        ' Update the progress code and closed date
        objContractHeader.Progress = "CL"
        ' Date.Today has no time part, so Closed is stored as midnight. SaveToDatabase returns ""
        ' on failure, so any result other than the number counts as an error below.
        objContractHeader.Closed = Date.Today()
        ' Save to database
        If objContractHeader.SaveToDatabase() <> strContractNo Then
            MessageBox.Show("Could not save details for contract " & strContractNo & "!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            blnResult = True
            MessageBox.Show("Contract " & strContractNo & " closed.", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        objContractHeader = Nothing
        Return blnResult

    End Function

    ''' <summary>
    ''' Cancels a contract after confirmation. It refuses at "AV", "IV" or "FP"; otherwise it asks
    ''' the user and, on Yes, sets Progress "ZZ", WasCancelled 1 and Closed to today and saves.
    ''' After a successful save it asks clsDocument to cancel the linked "SFSO" and "SFPO" documents
    ''' numbered with DocumentNo. Like CloseContract, it works through clsGlobals.gdl rather than
    ''' dl.
    ''' </summary>
    Public Shared Function CancelContract(ByVal dl As clsDatabaseLogon, ByRef strContractNo As String) As Boolean

        Dim blnResult As Boolean = False
        Dim objDoc As clsDocument
        Dim objContractHeader As New clsSTAContractHeader

        ' Use the global database logon
        objContractHeader.ConnectString = clsGlobals.gdl.ConnectString

        ' Retrieve the details for the contract
        objContractHeader.ContractNumber = strContractNo
        If objContractHeader.Retrieve = False Then
            MessageBox.Show("Could not retrieve details for contract " & strContractNo & "!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
            objContractHeader = Nothing
            Return blnResult
        End If

        ' Don't cancel if progress is Invoiced or Fully Paid, already; otherwise can cancel
        Select Case objContractHeader.Progress
            ' Unlike CloseContract, "FP" also blocks here, while any other status, including "CL"
            ' or "ZZ", can still be cancelled.
            Case "AV", "IV", "FP"
                MessageBox.Show("Can't cancel contract " & strContractNo & " as it has been invoiced!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                objContractHeader = Nothing
                Return blnResult
            Case Else
                ' Do nothing here; this is just an else substitute to remove compiler warning when Select Catches Else below
        End Select

        If MessageBox.Show("Are you sure you want to permanently cancel contract " & strContractNo & "?", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' Update the progress code, set a special cancel flag (in case we want to filter these for reporting), and update the closed date
            objContractHeader.Progress = "ZZ"
            objContractHeader.WasCancelled = 1
            objContractHeader.Closed = Date.Today()
            ' Save to database
            If objContractHeader.SaveToDatabase() <> strContractNo Then
                MessageBox.Show("Could not save details for contract " & strContractNo & "!", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' Main contract cancelled - try to cancel linked sales estimate... (if allowed)
                objDoc = New clsDocument(Nothing, "")
                objDoc.DatabaseLogon = clsGlobals.gdl
                objDoc.Company = clsGlobals.gdl.CompanyCode
                ' The document number is the label followed by DocumentNo, e.g. 42 gives "SFSO42"
                ' and "SFPO42", the pair AssignDocumentNo numbered together.
                objDoc.DocumentNumber = "SFSO" & objContractHeader.DocumentNo.ToString
                objDoc.SetAsCancelled(False)
                objDoc = Nothing
                ' ..and try to cancel linked purchase estimate
                objDoc = New clsDocument(Nothing, "")
                objDoc.DatabaseLogon = clsGlobals.gdl
                objDoc.Company = clsGlobals.gdl.CompanyCode
                objDoc.DocumentNumber = "SFPO" & objContractHeader.DocumentNo.ToString
                objDoc.SetAsCancelled(False)
                objDoc = Nothing

                MessageBox.Show("Contract " & strContractNo & " cancelled.", clsGlobals.gdl.AppAndVersion(2), MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The result reflects only the header save; the outcome of the two document
                ' cancellations is not examined.
                blnResult = True
            End If
        End If
        objContractHeader = Nothing
        Return blnResult

    End Function

End Class
