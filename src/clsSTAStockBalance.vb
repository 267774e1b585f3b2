' Maps one stock balance row to five key fields and a quantity. The row is matched on company,
' contract number, item id, item count and stock location together. Callers set ConnectString and
' the five key properties, then call Retrieve to load Quantity, Save to insert or update the row,
' or Delete to remove it. Each method opens its own SqlConnection from ConnectString and sends the
' five keys as parameters. Failure shows in the return value, with any exception text copied into
' ErrorMessage.
Imports System.Data.SqlClient


#Region " clsSTAStockBalance "
'************************************************************************************************
'*
'* Class:  clsSTAStockBalance
'*
'************************************************************************************************
''' <summary>
''' Loads, saves and deletes one row of PCSDBA.STA_STOCK_BALANCE, identified by Company,
''' ContractNo, ItemId, ItemCount and StockLocation together. No method here clears ErrorMessage,
''' so the return value is what tells success from failure.
''' </summary>
Public Class clsSTAStockBalance

#Region " Class Member Declarations "
  Private mstrConnection As String ' The database to use.
  Private mintMaintainerID As Int32 ' The current maintainer ID.
  Private mblnTesting As Boolean ' Determines if we should display test info or not
  Private mstrErrorMessage As String ' Holds any errors we may encounter.
  ''' <summary>
  ''' These five key fields fill the same WHERE clause in Retrieve, Save and Delete, and Save
  ''' refuses to write unless all five are non-empty.
  ''' </summary>
  Private mstrCompany As String
  Private mstrContractNo As String
  Private mstrItemId As String
  Private mstrItemCount As String
  Private mstrStockLocation As String
  ''' <summary>
  ''' Save writes this on every call without a check, so zero or a negative amount is stored as
  ''' given.
  ''' </summary>
  Private mdblQuantity As Double

#End Region


  ''' <summary>
  ''' Selects the row by its five keys and edits it inside a DataSet. SqlCommandBuilder then
  ''' supplies the INSERT or UPDATE that DataAdapter.Update runs. Returns True only when Update
  ''' reports exactly one row written. An empty key leaves through Exit Function, which returns the
  ''' function's default of False. A caught exception or any other row count also gives False.
  ''' </summary>
  Public Function Save() As Boolean

    Dim blnRetVal As Boolean = False
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand
    Dim dbDataAdp As SqlDataAdapter
    Dim dbDataSet As DataSet
    Dim dbCmdBuilder As SqlCommandBuilder
    Dim dbRow As DataRow
    Dim intRowsAffected As Int32

    dbConn.ConnectionString = mstrConnection
    ' Open sits outside the Try, so a bad connection string or unreachable server throws to the
    ' caller instead of setting ErrorMessage.
    dbConn.Open()

    Try

      strSQL = "SELECT *" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_STOCK_BALANCE" & vbNewLine
      strSQL &= " WHERE COMPANY = @COMPANY" & vbNewLine
      strSQL &= " AND CONTRACT_NO = @CONTRACT_NO" & vbNewLine
      strSQL &= " AND ITEM_ID = @ITEM_ID" & vbNewLine
      strSQL &= " AND ITEM_COUNT = @ITEM_COUNT" & vbNewLine
      strSQL &= " AND STOCK_LOCATION = @STOCK_LOCATION" & vbNewLine
      dbCmd = New SqlCommand(strSQL, dbConn)
      ' If(x, "") sends an unset key as an empty string so AddWithValue always has a value; the
      ' emptiness checks below reject such a key before anything is written.
      dbCmd.Parameters.AddWithValue("@COMPANY", If(mstrCompany, ""))
      dbCmd.Parameters.AddWithValue("@CONTRACT_NO", If(mstrContractNo, ""))
      dbCmd.Parameters.AddWithValue("@ITEM_ID", If(mstrItemId, ""))
      dbCmd.Parameters.AddWithValue("@ITEM_COUNT", If(mstrItemCount, ""))
      dbCmd.Parameters.AddWithValue("@STOCK_LOCATION", If(mstrStockLocation, ""))
      dbDataAdp = New SqlDataAdapter()
      dbDataSet = New DataSet("dsInsert")
      dbDataAdp.SelectCommand = dbCmd
      ' Fill also creates the table's columns; without it NewRow below would have no COMPANY or
      ' QUANTITY column to set.
      dbDataAdp.Fill(dbDataSet, "Insert")

      ' Let CommandBuilder build the Insert/Update/Delete logic
      dbCmdBuilder = New SqlCommandBuilder(dbDataAdp)

      Using dbConn

        ' If we have no rows yet then we add a new one.
        If dbDataSet.Tables(0).Rows.Count = 0 Then
          ' No match means the new row enters the table as Added, so Update issues an INSERT; a
          ' matched row turns Modified once its columns are set and gets an UPDATE.
          dbRow = dbDataSet.Tables(0).NewRow
          dbDataSet.Tables(0).Rows.Add(dbRow)
        Else
          dbRow = dbDataSet.Tables(0).Rows(0)
        End If

        ' Company - string
        If mstrCompany <> "" Then
          ' In Visual Basic, Nothing compares equal to "", so an unset key fails these checks just
          ' as an empty one does. Leaving before Update means the row added above is never sent to
          ' the database.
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

        ' StockLocation - string
        If mstrStockLocation <> "" Then
          dbRow("STOCK_LOCATION") = mstrStockLocation
        Else
          mstrErrorMessage = "The property for string field StockLocation cannot be null."
          Exit Function
        End If

        ' Quantity - double
        dbRow("QUANTITY") = mdblQuantity

        ' With a single row in the table, a successful INSERT or UPDATE reports 1, which is the
        ' only count that sets the result to True.
        intRowsAffected = dbDataAdp.Update(dbDataSet, "Insert")

        ' Return True as well.
        If intRowsAffected = 1 Then
          blnRetVal = True
        End If

      End Using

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
  ' Name       : Retrieve
  ' Arguments  : None
  ' Returns    : Boolean
  '------------------------------------------------------------------------------------------
  Public Function Retrieve() As Boolean

    ' Loads Quantity and re-reads the key fields from the row matching the current keys. Returns
    ' True only when exactly one row matches; with no match the fields keep their values and the
    ' result is False.
    Dim blnRetVal As Boolean = False ' Initial value.
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand
    Dim dbDataAdp As SqlDataAdapter
    Dim dbDataSet As DataSet
    Dim dbRow As DataRow

    dbConn.ConnectionString = mstrConnection
    ' As in Save, an open failure propagates to the caller.
    dbConn.Open()

    Try

      strSQL = "SELECT *" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_STOCK_BALANCE" & vbNewLine
      strSQL &= " WHERE COMPANY = @COMPANY" & vbNewLine
      strSQL &= " AND CONTRACT_NO = @CONTRACT_NO" & vbNewLine
      strSQL &= " AND ITEM_ID = @ITEM_ID" & vbNewLine
      strSQL &= " AND ITEM_COUNT = @ITEM_COUNT" & vbNewLine
      strSQL &= " AND STOCK_LOCATION = @STOCK_LOCATION" & vbNewLine

      dbCmd = New SqlCommand(strSQL, dbConn)
      dbCmd.Parameters.AddWithValue("@COMPANY", If(mstrCompany, ""))
      dbCmd.Parameters.AddWithValue("@CONTRACT_NO", If(mstrContractNo, ""))
      dbCmd.Parameters.AddWithValue("@ITEM_ID", If(mstrItemId, ""))
      dbCmd.Parameters.AddWithValue("@ITEM_COUNT", If(mstrItemCount, ""))
      dbCmd.Parameters.AddWithValue("@STOCK_LOCATION", If(mstrStockLocation, ""))
      dbDataAdp = New SqlDataAdapter
      dbDataSet = New DataSet("dsLookup")
      dbDataAdp.SelectCommand = dbCmd
      dbDataAdp.Fill(dbDataSet, "Lookup")

      ' Row must exist
      If dbDataSet.Tables(0).Rows.Count = 1 Then

        dbRow = dbDataSet.Tables(0).Rows(0)

        ' Each assignment converts the column's Object to the field's type. A NULL in any column
        ' throws, and the Catch turns that into False. Fields assigned before the failing one keep
        ' their new values.
        mstrCompany = dbRow("COMPANY")
        mstrContractNo = dbRow("CONTRACT_NO")
        mstrItemId = dbRow("ITEM_ID")
        mstrItemCount = dbRow("ITEM_COUNT")
        mstrStockLocation = dbRow("STOCK_LOCATION")
        mdblQuantity = dbRow("QUANTITY")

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

    ' Removes rows matching all five keys and returns ExecuteNonQuery's count: 1 when the row
    ' existed, 0 when none matched or an error was caught. Unset keys are sent as empty strings,
    ' with no emptiness check here.
    Dim intRowsAffected As Integer = 0 ' Initial value.
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand

    dbConn.ConnectionString = mstrConnection
    dbConn.Open()

    Try

      strSQL = "DELETE" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_STOCK_BALANCE" & vbNewLine
      strSQL &= " WHERE COMPANY = @COMPANY" & vbNewLine
      strSQL &= " AND CONTRACT_NO = @CONTRACT_NO" & vbNewLine
      strSQL &= " AND ITEM_ID = @ITEM_ID" & vbNewLine
      strSQL &= " AND ITEM_COUNT = @ITEM_COUNT" & vbNewLine
      strSQL &= " AND STOCK_LOCATION = @STOCK_LOCATION" & vbNewLine

      dbCmd = New SqlCommand(strSQL, dbConn)
      dbCmd.Parameters.AddWithValue("@COMPANY", If(mstrCompany, ""))
      dbCmd.Parameters.AddWithValue("@CONTRACT_NO", If(mstrContractNo, ""))
      dbCmd.Parameters.AddWithValue("@ITEM_ID", If(mstrItemId, ""))
      dbCmd.Parameters.AddWithValue("@ITEM_COUNT", If(mstrItemCount, ""))
      dbCmd.Parameters.AddWithValue("@STOCK_LOCATION", If(mstrStockLocation, ""))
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
  ''' Holds the last exception or validation text until overwritten, so a caller can set it to
  ''' Nothing before a call to see only that call's error.
  ''' </summary>
  Public Property ErrorMessage() As String
    Get
      Return mstrErrorMessage
    End Get
    Set(ByVal pstrError As String)
      mstrErrorMessage = pstrError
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

#End Region

End Class
#End Region
