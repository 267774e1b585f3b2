' Maps one stock transaction row, identified by a numeric Id, to its document, item, location,
' quantity, price and period fields. Callers set ConnectString and Id for Retrieve or Delete, and
' set every required field before Save. When the Id matches no row, Save inserts a new row and
' replaces Id with the value the database assigned. Each method opens its own connection and
' reports failure as 0 or False, with any exception text in ErrorMessage. Unlike the string keys
' in the sibling records, the Id goes into the SQL text as digits rather than as a parameter.
Imports System.Data.SqlClient


#Region " clsSTAStockTransaction "
'************************************************************************************************
'*
'* Class:  clsSTAStockTransaction
'*
'************************************************************************************************
''' <summary>
''' Loads, saves and deletes one row of PCSDBA.STA_STOCK_TRANSACTIONS by its numeric Id. Price,
''' BatchNo and WarehouseReference are optional and stored as NULL when zero or empty; every other
''' string and the date must be set before Save. No method here clears ErrorMessage.
''' </summary>
Public Class clsSTAStockTransaction

#Region " Class Member Declarations "
  Private mstrConnection As String ' The database to use.
  Private mintMaintainerID As Int32 ' The current maintainer ID.
  Private mblnTesting As Boolean ' Determines if we should display test info or not
  Private mstrErrorMessage As String ' Holds any errors we may encounter.
  ''' <summary>
  ''' Int64 key, written into the SELECT and DELETE text as digits; Save overwrites it with the new
  ''' identity after an insert.
  ''' </summary>
  Private mlngId As Int64
  Private mstrCompany As String
  Private mstrContractNo As String
  Private mstrDocumentNo As String
  Private mstrDocumentType As String
  Private mstrItemId As String
  Private mstrItemCount As String
  ''' <summary>
  ''' Saved as given with no check, so a value never set is stored as 0.
  ''' </summary>
  Private mintSequenceNo As Int32
  Private mstrStockLocation As String
  Private mdblQuantity As Double
  Private mdblPrice As Double
  Private mstrBatchNo As String
  Private mstrWarehouseReference As String
  ''' <summary>
  ''' Date's default value, DateTime.MinValue, is what an unset date holds, and Save's comparison
  ''' with Nothing rejects exactly that value.
  ''' </summary>
  Private mdtTransactionDate As Date
  Private mstrTransactionType As String
  Private mstrYearcode As String
  Private mstrPeriod As String
  Private mstrReverseTransaction As String
  Private mstrColdstoreTransaction As String

#End Region


  ''' <summary>
  ''' Reads the row for Id, fills in every column, and lets the command builder issue an INSERT for
  ''' a new row or an UPDATE for an existing one. Whenever the body runs to the end, the return is
  ''' mlngId, even if Update reported a count other than 1. Validation exits and caught exceptions
  ''' return 0.
  ''' </summary>
  Public Function Save() As Int32

    Dim intRetKey As Int32 = 0
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand
    Dim dbDataAdp As SqlDataAdapter
    Dim dbDataSet As DataSet
    Dim dbCmdBuilder As SqlCommandBuilder
    Dim dbRow As DataRow
    Dim intRowsAffected As Int32
    ' Set only when the select found nothing; it gates the identity fetch after Update so an
    ' updated row keeps the Id the caller gave.
    Dim blnNewRow As Boolean = False

    dbConn.ConnectionString = mstrConnection
    dbConn.Open()

    Try

      strSQL = "SELECT *" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_STOCK_TRANSACTIONS" & vbNewLine
      ' The Id is an Int64 turned into text, so the clause holds a plain integer: Id 42 gives
      ' WHERE ID = 42. An Id matching no row leads to an insert and the identity fetch.
      strSQL &= " WHERE ID = " & CStr(mlngId) & vbNewLine
      dbCmd = New SqlCommand(strSQL, dbConn)
      dbDataAdp = New SqlDataAdapter()
      dbDataSet = New DataSet("dsInsert")
      dbDataAdp.SelectCommand = dbCmd
      ' Fill also supplies the table's columns, which NewRow and the command builder both rely on.
      dbDataAdp.Fill(dbDataSet, "Insert")

      ' Let CommandBuilder build the Insert/Update/Delete logic
      dbCmdBuilder = New SqlCommandBuilder(dbDataAdp)

      Using dbConn

        ' If we have no rows yet then we add a new one.
        If dbDataSet.Tables(0).Rows.Count = 0 Then
          dbRow = dbDataSet.Tables(0).NewRow
          dbDataSet.Tables(0).Rows.Add(dbRow)
          blnNewRow = True
        Else
          dbRow = dbDataSet.Tables(0).Rows(0)
        End If

        ' Company - string
        If mstrCompany <> "" Then
          ' Nothing compares equal to "" in Visual Basic, so unset strings fail these checks too.
          ' Every exit comes before Update, so nothing is written.
          dbRow("COMPANY") = mstrCompany
        Else
          mstrErrorMessage = "The property for string field Company cannot be null."
          Exit Function
        End If

        ' ContractNo - string
        If mstrContractNo <> "" Then
          dbRow("CONTRACT_NO") = mstrContractNo
        Else
          mstrErrorMessage = "The property for string field ContractNo cannot be null."
          Exit Function
        End If

        ' DocumentNo - string
        If mstrDocumentNo <> "" Then
          dbRow("DOCUMENT_NO") = mstrDocumentNo
        Else
          mstrErrorMessage = "The property for string field DocumentNo cannot be null."
          Exit Function
        End If

        ' DocumentType - string
        If mstrDocumentType <> "" Then
          dbRow("DOCUMENT_TYPE") = mstrDocumentType
        Else
          mstrErrorMessage = "The property for string field DocumentType cannot be null."
          Exit Function
        End If

        ' ItemId - string
        If mstrItemId <> "" Then
          dbRow("ITEM_ID") = mstrItemId
        Else
          mstrErrorMessage = "The property for string field ItemId cannot be null."
          Exit Function
        End If

        ' ItemCount - string
        If mstrItemCount <> "" Then
          dbRow("ITEM_COUNT") = mstrItemCount
        Else
          mstrErrorMessage = "The property for string field ItemCount cannot be null."
          Exit Function
        End If

        ' SequenceNo - Int32
        dbRow("SEQUENCE_NO") = mintSequenceNo

        ' StockLocation - string
        If mstrStockLocation <> "" Then
          dbRow("STOCK_LOCATION") = mstrStockLocation
        Else
          mstrErrorMessage = "The property for string field StockLocation cannot be null."
          Exit Function
        End If

        ' Quantity - double
        dbRow("QUANTITY") = mdblQuantity

        ' Price - double (optional)
        If mdblPrice <> 0 Then
          dbRow("PRICE") = mdblPrice
        Else
          ' A price of 0 cannot be stored: it is saved as NULL, and Retrieve then sets Price
          ' to 0.
          dbRow("PRICE") = DBNull.Value
        End If

        ' BatchNo - string (optional)
        If mstrBatchNo <> "" Then
          ' Empty or Nothing stores NULL, and Retrieve turns that NULL back into Nothing rather
          ' than an empty string.
          dbRow("BATCH_NO") = mstrBatchNo
        Else
          dbRow("BATCH_NO") = DBNull.Value
        End If

        ' WarehouseReference - string (optional)
        If mstrWarehouseReference <> "" Then
          dbRow("WAREHOUSE_REFERENCE") = mstrWarehouseReference
        Else
          dbRow("WAREHOUSE_REFERENCE") = DBNull.Value
        End If

        ' TransactionDate - datetime
        If mdtTransactionDate <> Nothing Then
          dbRow("TRANSACTION_DATE") = mdtTransactionDate
        Else
          mstrErrorMessage = "The property for date field TransactionDate cannot be null."
          Exit Function
        End If

        ' TransactionType - string
        If mstrTransactionType <> "" Then
          dbRow("TRANSACTION_TYPE") = mstrTransactionType
        Else
          mstrErrorMessage = "The property for string field TransactionType cannot be null."
          Exit Function
        End If

        ' Yearcode - string
        If mstrYearcode <> "" Then
          dbRow("YEARCODE") = mstrYearcode
        Else
          mstrErrorMessage = "The property for string field Yearcode cannot be null."
          Exit Function
        End If

        ' Period - string
        If mstrPeriod <> "" Then
          dbRow("PERIOD") = mstrPeriod
        Else
          mstrErrorMessage = "The property for string field Period cannot be null."
          Exit Function
        End If

        ' ReverseTransaction - string
        If mstrReverseTransaction <> "" Then
          dbRow("REVERSE_TRANSACTION") = mstrReverseTransaction
        Else
          mstrErrorMessage = "The property for string field ReverseTransaction cannot be null."
          Exit Function
        End If

        ' ColdstoreTransaction - string
        If mstrColdstoreTransaction <> "" Then
          dbRow("COLDSTORE_TRANSACTION") = mstrColdstoreTransaction
        Else
          mstrErrorMessage = "The property for string field ColdstoreTransaction cannot be null."
          Exit Function
        End If

        ' Runs the builder's INSERT for an added row or UPDATE for an existing one; 1 means the
        ' single row was written.
        intRowsAffected = dbDataAdp.Update(dbDataSet, "Insert")

        ' Return ID as well.
        If intRowsAffected = 1 Then
          If blnNewRow Then
            dbCmd = New SqlCommand
            dbCmd.Connection = dbConn
            ' @@IDENTITY is per session, so it must run on this same connection before the Using
            ' block disposes it. Every inserted row fetches it, whatever Id was set before.
            dbCmd.CommandText = "SELECT @@IDENTITY"
            ' @@IDENTITY returns a decimal that CInt rounds to Int32, so an identity beyond the
            ' Int32 range throws here and is caught below.
            mlngId = CInt(dbCmd.ExecuteScalar)
          End If
        End If

      End Using

      ' intRetKey is Int32 while mlngId is Int64, so an Id above the Int32 range throws on this
      ' assignment and the Catch leaves 0. On the update path this is simply the Id the caller
      ' set.
      intRetKey = mlngId

      dbDataAdp = Nothing
      dbDataSet = Nothing


    Catch ex As Exception
      mstrErrorMessage = ex.Message
      If mblnTesting Then
        Console.WriteLine(mstrErrorMessage)
      End If
    End Try

    dbConn.Close()

    Return intRetKey

  End Function

  '------------------------------------------------------------------------------------------
  ' Name       : Retrieve
  ' Arguments  : None
  ' Returns    : Boolean
  '------------------------------------------------------------------------------------------
  Public Function Retrieve() As Boolean

    ' Loads every field from the row whose ID equals Id. Returns True only when exactly one row
    ' comes back; otherwise the fields are untouched and the result is False.
    Dim blnRetVal As Boolean = False ' Initial value.
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand
    Dim dbDataAdp As SqlDataAdapter
    Dim dbDataSet As DataSet
    Dim dbRow As DataRow

    dbConn.ConnectionString = mstrConnection
    ' Open is outside the Try, so a connection failure throws to the caller instead of setting
    ' ErrorMessage.
    dbConn.Open()

    Try

      strSQL = "SELECT *" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_STOCK_TRANSACTIONS" & vbNewLine
      strSQL &= " WHERE ID = " & CStr(mlngId) & vbNewLine

      dbCmd = New SqlCommand(strSQL, dbConn)
      dbDataAdp = New SqlDataAdapter
      dbDataSet = New DataSet("dsLookup")
      dbDataAdp.SelectCommand = dbCmd
      dbDataAdp.Fill(dbDataSet, "Lookup")

      ' Row must exist
      If dbDataSet.Tables(0).Rows.Count = 1 Then

        dbRow = dbDataSet.Tables(0).Rows(0)

        ' Required columns convert directly, so a NULL in any of them throws. The Catch then
        ' returns False, leaving the fields assigned before it already overwritten.
        mlngId = dbRow("ID")
        mstrCompany = dbRow("COMPANY")
        mstrContractNo = dbRow("CONTRACT_NO")
        mstrDocumentNo = dbRow("DOCUMENT_NO")
        mstrDocumentType = dbRow("DOCUMENT_TYPE")
        mstrItemId = dbRow("ITEM_ID")
        mstrItemCount = dbRow("ITEM_COUNT")
        mintSequenceNo = dbRow("SEQUENCE_NO")
        mstrStockLocation = dbRow("STOCK_LOCATION")
        mdblQuantity = dbRow("QUANTITY")
        ' NULL optional columns set those properties to zero or Nothing.
        If Not dbRow.IsNull("PRICE") Then
          mdblPrice = dbRow("PRICE")
        Else
          mdblPrice = 0
        End If
        If Not dbRow.IsNull("BATCH_NO") Then
          mstrBatchNo = dbRow("BATCH_NO")
        Else
          mstrBatchNo = Nothing
        End If
        If Not dbRow.IsNull("WAREHOUSE_REFERENCE") Then
          mstrWarehouseReference = dbRow("WAREHOUSE_REFERENCE")
        Else
          mstrWarehouseReference = Nothing
        End If
        mdtTransactionDate = dbRow("TRANSACTION_DATE")
        mstrTransactionType = dbRow("TRANSACTION_TYPE")
        mstrYearcode = dbRow("YEARCODE")
        mstrPeriod = dbRow("PERIOD")
        mstrReverseTransaction = dbRow("REVERSE_TRANSACTION")
        mstrColdstoreTransaction = dbRow("COLDSTORE_TRANSACTION")

        blnRetVal = True

      End If

      dbDataAdp = Nothing
      dbDataSet = Nothing

    Catch ex As Exception
      mstrErrorMessage = ex.Message
      If mblnTesting Then
        Console.WriteLine(mstrErrorMessage)
      End If
    End Try

    dbConn.Close()

    Return blnRetVal

  End Function

  '------------------------------------------------------------------------------------------
  ' Name       : Delete
  ' Arguments  : None
  ' Returns    : Integer
  '------------------------------------------------------------------------------------------
  Public Function Delete() As Integer

    ' Deletes the row whose ID equals Id. Returns ExecuteNonQuery's count: 1 when the row existed,
    ' 0 when it did not or when an error was caught. An Id of 0 is sent as it stands.
    Dim intRowsAffected As Integer = 0 ' Initial value.
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand

    dbConn.ConnectionString = mstrConnection
    dbConn.Open()

    Try

      strSQL = "DELETE" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_STOCK_TRANSACTIONS" & vbNewLine
      strSQL &= " WHERE ID = " & CStr(mlngId) & vbNewLine

      dbCmd = New SqlCommand(strSQL, dbConn)
      intRowsAffected = dbCmd.ExecuteNonQuery()

    Catch ex As Exception
      mstrErrorMessage = ex.Message
      If mblnTesting Then
        Console.WriteLine(mstrErrorMessage)
      End If
    End Try

    dbConn.Close()

    Return intRowsAffected

  End Function

#Region " Property Definitions "

  Public Property ConnectString() As String
    Get
      Return mstrConnection
    End Get
    Set(ByVal pstrConnectionString As String)
      mstrConnection = pstrConnectionString
    End Set
  End Property

  Public Property MaintainerID() As Int32
    Get
      Return mintMaintainerID
    End Get
    Set(ByVal pintID As Int32)
      mintMaintainerID = pintID
    End Set
  End Property

  ''' <summary>
  ''' When True, each caught exception message is also written to the console.
  ''' </summary>
  Public Property Testing() As Boolean
    Get
      Return mblnTesting
    End Get
    Set(ByVal pblnTesting As Boolean)
      mblnTesting = pblnTesting
    End Set
  End Property

  ''' <summary>
  ''' Keeps the last exception or validation text until overwritten, so a caller can clear it before
  ''' a call to read only that call's error.
  ''' </summary>
  Public Property ErrorMessage() As String
    Get
      Return mstrErrorMessage
    End Get
    Set(ByVal pstrError As String)
      mstrErrorMessage = pstrError
    End Set
  End Property

  ''' <summary>
  ''' Long, matching the Int64 field; Save's return is Int32, so this property is where the full Id
  ''' is read.
  ''' </summary>
  Public Property Id() As Long
    Get
      Return mlngId
    End Get
    Set(ByVal Value As Long)
      mlngId = Value
    End Set
  End Property

  Public Property Company() As String
    Get
      Return mstrCompany
    End Get
    Set(ByVal Value As String)
      mstrCompany = Value
    End Set
  End Property

  Public Property ContractNo() As String
    Get
      Return mstrContractNo
    End Get
    Set(ByVal Value As String)
      mstrContractNo = Value
    End Set
  End Property

  Public Property DocumentNo() As String
    Get
      Return mstrDocumentNo
    End Get
    Set(ByVal Value As String)
      mstrDocumentNo = Value
    End Set
  End Property

  Public Property DocumentType() As String
    Get
      Return mstrDocumentType
    End Get
    Set(ByVal Value As String)
      mstrDocumentType = Value
    End Set
  End Property

  Public Property ItemId() As String
    Get
      Return mstrItemId
    End Get
    Set(ByVal Value As String)
      mstrItemId = Value
    End Set
  End Property

  Public Property ItemCount() As String
    Get
      Return mstrItemCount
    End Get
    Set(ByVal Value As String)
      mstrItemCount = Value
    End Set
  End Property

  Public Property SequenceNo() As Integer
    Get
      Return mintSequenceNo
    End Get
    Set(ByVal Value As Integer)
      mintSequenceNo = Value
    End Set
  End Property

  Public Property StockLocation() As String
    Get
      Return mstrStockLocation
    End Get
    Set(ByVal Value As String)
      mstrStockLocation = Value
    End Set
  End Property

  Public Property Quantity() As Double
    Get
      Return mdblQuantity
    End Get
    Set(ByVal Value As Double)
      mdblQuantity = Value
    End Set
  End Property

  ''' <summary>
  ''' Save stores 0 as NULL, and Retrieve reads NULL back as 0, so 0 here means no price.
  ''' </summary>
  Public Property Price() As Double
    Get
      Return mdblPrice
    End Get
    Set(ByVal Value As Double)
      mdblPrice = Value
    End Set
  End Property

  Public Property BatchNo() As String
    Get
      Return mstrBatchNo
    End Get
    Set(ByVal Value As String)
      mstrBatchNo = Value
    End Set
  End Property

  Public Property WarehouseReference() As String
    Get
      Return mstrWarehouseReference
    End Get
    Set(ByVal Value As String)
      mstrWarehouseReference = Value
    End Set
  End Property

  Public Property TransactionDate() As Date
    Get
      Return mdtTransactionDate
    End Get
    Set(ByVal Value As Date)
      mdtTransactionDate = Value
    End Set
  End Property

  Public Property TransactionType() As String
    Get
      Return mstrTransactionType
    End Get
    Set(ByVal Value As String)
      mstrTransactionType = Value
    End Set
  End Property

  Public Property Yearcode() As String
    Get
      Return mstrYearcode
    End Get
    Set(ByVal Value As String)
      mstrYearcode = Value
    End Set
  End Property

  Public Property Period() As String
    Get
      Return mstrPeriod
    End Get
    Set(ByVal Value As String)
      mstrPeriod = Value
    End Set
  End Property

  Public Property ReverseTransaction() As String
    Get
      Return mstrReverseTransaction
    End Get
    Set(ByVal Value As String)
      mstrReverseTransaction = Value
    End Set
  End Property

  Public Property ColdstoreTransaction() As String
    Get
      Return mstrColdstoreTransaction
    End Get
    Set(ByVal Value As String)
      mstrColdstoreTransaction = Value
    End Set
  End Property


#End Region

End Class
#End Region
