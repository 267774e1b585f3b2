' Maps one surcharge default row, keyed by a surcharge code, to its default value. Callers set
' ConnectString and SurchargeCode, then call Retrieve to load DefaultValue, Save to insert or
' update, or Delete to remove the row. Save returns the code on success and an empty string
' otherwise, Retrieve returns a flag, and Delete returns a row count. Each method opens its own
' connection and copies any exception text into ErrorMessage.
Imports System.Data.SqlClient


#Region " clsSTASurchargeDefault "
'************************************************************************************************
'*
'* Class:  clsSTASurchargeDefault
'*
'************************************************************************************************
''' <summary>
''' Loads, saves and deletes one row of PCSDBA.STA_SURCHARGES_DEFAULT, keyed by SurchargeCode.
''' Success is read from each method's return value; no method here clears ErrorMessage.
''' </summary>
Public Class clsSTASurchargeDefault

#Region " Class Member Declarations "
  Private mstrConnection As String ' The database to use.
  Private mintMaintainerID As Int32 ' The current maintainer ID.
  Private mblnTesting As Boolean ' Determines if we should display test info or not
  Private mstrErrorMessage As String ' Holds any errors we may encounter.
  Private mstrSurchargeCode As String
  ''' <summary>
  ''' Written on every Save without a check; 0 is stored as 0, not as NULL.
  ''' </summary>
  Private mdblDefaultValue As Double

#End Region


  ''' <summary>
  ''' Selects the row by code; no match adds a new row that Update inserts, and a match is updated.
  ''' Both statements come from SqlCommandBuilder. The returned code equals SurchargeCode only when
  ''' Update reports exactly one row. An empty code, a caught error or any other count returns an
  ''' empty string.
  ''' </summary>
  Public Function Save() As String

    Dim strRetKey As String = ""
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand
    Dim dbDataAdp As SqlDataAdapter
    Dim dbDataSet As DataSet
    Dim dbCmdBuilder As SqlCommandBuilder
    Dim dbRow As DataRow
    Dim intRowsAffected As Int32

    dbConn.ConnectionString = mstrConnection
    ' Open is outside the Try, so a connection failure throws to the caller rather than setting
    ' ErrorMessage.
    dbConn.Open()

    Try

      strSQL = "SELECT *" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_SURCHARGES_DEFAULT" & vbNewLine
      strSQL &= " WHERE SURCHARGE_CODE = @SURCHARGE_CODE" & vbNewLine
      dbCmd = New SqlCommand(strSQL, dbConn)
      ' An unset code is sent as an empty string, which the check below rejects before any write.
      dbCmd.Parameters.AddWithValue("@SURCHARGE_CODE", If(mstrSurchargeCode, ""))
      dbDataAdp = New SqlDataAdapter()
      dbDataSet = New DataSet("dsInsert")
      dbDataAdp.SelectCommand = dbCmd
      dbDataAdp.Fill(dbDataSet, "Insert")

      ' Let CommandBuilder build the Insert/Update/Delete logic
      dbCmdBuilder = New SqlCommandBuilder(dbDataAdp)

      Using dbConn

        ' If we have no rows yet then we add a new one.
        If dbDataSet.Tables(0).Rows.Count = 0 Then
          dbRow = dbDataSet.Tables(0).NewRow
          dbDataSet.Tables(0).Rows.Add(dbRow)
        Else
          dbRow = dbDataSet.Tables(0).Rows(0)
        End If

        ' SurchargeCode - string
        If mstrSurchargeCode <> "" Then
          dbRow("SURCHARGE_CODE") = mstrSurchargeCode
        Else
          mstrErrorMessage = "The property for string field SurchargeCode cannot be null."
          ' Returns the empty key; the row already added to the table goes nowhere, because Update
          ' is never reached.
          Return strRetKey
        End If

        ' DefaultValue - double
        dbRow("DEFAULT_VALUE") = mdblDefaultValue

        intRowsAffected = dbDataAdp.Update(dbDataSet, "Insert")

        ' Return string key as well.
        If intRowsAffected = 1 Then
          strRetKey = mstrSurchargeCode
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

    Return strRetKey

  End Function

  '------------------------------------------------------------------------------------------
  ' Name       : Retrieve
  ' Arguments  : None
  ' Returns    : Boolean
  '------------------------------------------------------------------------------------------
  Public Function Retrieve() As Boolean

    ' True only when exactly one row has the code; SurchargeCode is then re-read from that row. A
    ' NULL DEFAULT_VALUE fails the Double conversion, and the Catch turns that into False.
    Dim blnRetVal As Boolean = False ' Initial value.
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand
    Dim dbDataAdp As SqlDataAdapter
    Dim dbDataSet As DataSet
    Dim dbRow As DataRow

    dbConn.ConnectionString = mstrConnection
    dbConn.Open()

    Try

      strSQL = "SELECT *" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_SURCHARGES_DEFAULT" & vbNewLine
      strSQL &= " WHERE SURCHARGE_CODE = @SURCHARGE_CODE" & vbNewLine

      dbCmd = New SqlCommand(strSQL, dbConn)
      dbCmd.Parameters.AddWithValue("@SURCHARGE_CODE", If(mstrSurchargeCode, ""))
      dbDataAdp = New SqlDataAdapter
      dbDataSet = New DataSet("dsLookup")
      dbDataAdp.SelectCommand = dbCmd
      dbDataAdp.Fill(dbDataSet, "Lookup")

      ' Row must exist
      If dbDataSet.Tables(0).Rows.Count = 1 Then

        dbRow = dbDataSet.Tables(0).Rows(0)

        mstrSurchargeCode = dbRow("SURCHARGE_CODE")
        mdblDefaultValue = dbRow("DEFAULT_VALUE")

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

    ' Returns the number of rows removed for SurchargeCode: 0 when none matched or an error was
    ' caught. An unset code is sent as an empty string.
    Dim intRowsAffected As Integer = 0 ' Initial value.
    Dim strSQL As String
    Dim dbConn As New SqlConnection
    Dim dbCmd As SqlCommand

    dbConn.ConnectionString = mstrConnection
    dbConn.Open()

    Try

      strSQL = "DELETE" & vbNewLine
      strSQL &= " FROM PCSDBA.STA_SURCHARGES_DEFAULT" & vbNewLine
      strSQL &= " WHERE SURCHARGE_CODE = @SURCHARGE_CODE" & vbNewLine

      dbCmd = New SqlCommand(strSQL, dbConn)
      dbCmd.Parameters.AddWithValue("@SURCHARGE_CODE", If(mstrSurchargeCode, ""))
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

  Public Property Testing() As Boolean
    Get
      Return mblnTesting
    End Get
    Set(ByVal pblnTesting As Boolean)
      mblnTesting = pblnTesting
    End Set
  End Property

  Public Property ErrorMessage() As String
    Get
      Return mstrErrorMessage
    End Get
    Set(ByVal pstrError As String)
      ' Lets a caller clear a stale message before a call, since a failed call leaves its text
      ' here until replaced.
      mstrErrorMessage = pstrError
    End Set
  End Property

  Public Property SurchargeCode() As String
    Get
      Return mstrSurchargeCode
    End Get
    Set(ByVal Value As String)
      mstrSurchargeCode = Value
    End Set
  End Property

  Public Property DefaultValue() As Double
    Get
      Return mdblDefaultValue
    End Get
    Set(ByVal Value As Double)
      mdblDefaultValue = Value
    End Set
  End Property

#End Region

End Class
#End Region
