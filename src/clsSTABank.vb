' Maps one row of the PCSDBA.STA_BANKS table, keyed by BankID, onto private fields exposed as
' properties. Callers set ConnectString and, for an existing row, BankID. Retrieve then copies the
' matching row into the fields, Save writes the fields back as an insert or an update and returns
' the key, and Delete removes the row. Each of the three methods opens its own connection from the
' stored connection string, so no connection is kept between calls. Failures inside each method's
' Try block are reported through the return value and the ErrorMessage property rather than raised
' to the caller.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient

Public Class clsSTABank

	' Private variables to hold property values
	Private mstrConnection As String
	Private mintMaintainerID As Integer
	''' <summary>
	''' When True, Save, Retrieve and Delete also write any caught exception message to the console.
	''' </summary>
	Private mblnTesting As Boolean
	''' <summary>
	''' Save sets this for an empty required field, and every method sets it for a caught exception.
	''' No method here clears it, so a successful call leaves an earlier message in place.
	''' </summary>
	Private mstrErrorMessage As String

  ''' <summary>
  ''' This is the key used in the WHERE clause of all three methods. Save overwrites it with the new
  ''' identity after inserting a row.
  ''' </summary>
  Private mintBankID As Integer
  Private mstrCompany As String
  Private mstrNominal As String
  Private mstrAccount As String
  Private mstrBankName As String
  Private mstrAddress1 As String
  Private mstrAddress2 As String
  Private mstrAddress3 As String
  Private mstrCounty As String
  Private mstrPostTown As String
  Private mstrPostcode As String
  Private mstrCountry As String
  Private mstrCurrencyCode As String
  Private mstrSortCode As String
  Private mstrAccountName As String
  Private mstrAccountNo As String
  Private mstrBic As String
  Private mstrIban As String
  Private mdblBalance As Double
  ''' <summary>
  ''' As with Balance, 0 means no value here: Save stores NULL for it and Retrieve reads NULL back
  ''' as 0.
  ''' </summary>
  Private mintLastSheet As Integer
  Private mstrInputAllowed As String

	''' <summary>
	''' Returns the value of BankID once the adapter Update has run. It returns 0 when a required
	''' field is empty or unset, or when an exception is caught. A row that already has this BankID
	''' is edited in place; otherwise a new row is added and its identity is read back.
	''' </summary>
	Public Function Save() As Integer

		Dim ocmd As SqlCommand
    Dim strSQL As String

		' Open Connection
    Dim oconPCS As SqlConnection
		' The connection is opened before the Try, so a bad connection string or an unreachable
		' server raises to the caller instead of being caught below.
		oconPCS = New SqlConnection
    oconPCS.ConnectionString = mstrConnection
		oconPCS.Open()

    ' Default the return value to zero.
    Save = 0

		Try

      ' First, does this record exist?
      strSQL = "SELECT *" & vbNewLine
      strSQL = strSQL & " FROM PCSDBA.STA_BANKS" & vbNewLine
      ' SELECT * gives the DataTable every column of the table, so the row built below matches the
      ' table and the command builder can derive its INSERT and UPDATE statements from this query.
      strSQL = strSQL & " WHERE BankID = " & CStr(mintBankID) & vbNewLine

      Dim oCmdPCSSelect As New SqlCommand(strSQL, oconPCS)
      Dim oDaPCSSelect As New SqlDataAdapter
      Dim oDs As New DataSet("dsInsert")
      oDaPCSSelect.SelectCommand = oCmdPCSSelect
      ' Fill leaves zero rows when no row has this BankID, and that sends Save down the insert
      ' path. For example, a fresh object with BankID 0 inserts unless a row with key 0 exists.
      oDaPCSSelect.Fill(oDs, "Insert")
      Dim odrPCS As DataRow
      ' Attaching the builder to the adapter lets Update generate the INSERT or UPDATE statement
      ' for the changed row from the SELECT above.
      Dim oPCSSCB As New SqlCommandBuilder(oDaPCSSelect)
      Dim rowsAffected As Integer
      Dim blnNewRow As Boolean = False

      ' Leaving this block, including through any Exit Function below, disposes the connection.
      Using oconPCS
        If oDs.Tables(0).Rows.Count = 0 Then
          ' No existing record, add a blank row.
          odrPCS = oDs.Tables(0).NewRow
          ' The flag records that the row was added here, so only an insert reads back an identity
          ' after Update.
          blnNewRow = True
          oDs.Tables(0).Rows.Add(odrPCS)
        Else
          ' Existing record, update the contents.
          odrPCS = oDs.Tables(0).Rows(0)
        End If

        ' In Visual Basic an unset (Nothing) string compares equal to "", so both empty and unset
        ' values fail this test. A required column that fails stops Save before Update, so the
        ' table is unchanged and the result is 0 with ErrorMessage set.
        If mstrCompany <> "" Then
          odrPCS("Company") = mstrCompany
        Else
          mstrErrorMessage = "The property for string field Company cannot be null."
          Exit Function
        End If
        ' Optional columns get DBNull instead of an empty string, so a blank property is stored as
        ' NULL and Retrieve later returns it as Nothing.
        If mstrNominal <> "" Then
          odrPCS("Nominal") = mstrNominal
        Else
          odrPCS("Nominal") = DBNull.Value
        End If
        If mstrAccount <> "" Then
          odrPCS("Account") = mstrAccount
        Else
          odrPCS("Account") = DBNull.Value
        End If
        If mstrBankName <> "" Then
          odrPCS("BankName") = mstrBankName
        Else
          mstrErrorMessage = "The property for string field BankName cannot be null."
          Exit Function
        End If
        If mstrAddress1 <> "" Then
          odrPCS("Address1") = mstrAddress1
        Else
          mstrErrorMessage = "The property for string field Address1 cannot be null."
          Exit Function
        End If
        If mstrAddress2 <> "" Then
          odrPCS("Address2") = mstrAddress2
        Else
          odrPCS("Address2") = DBNull.Value
        End If
        If mstrAddress3 <> "" Then
          odrPCS("Address3") = mstrAddress3
        Else
          odrPCS("Address3") = DBNull.Value
        End If
        If mstrCounty <> "" Then
          odrPCS("County") = mstrCounty
        Else
          odrPCS("County") = DBNull.Value
        End If
        If mstrPostTown <> "" Then
          odrPCS("PostTown") = mstrPostTown
        Else
          odrPCS("PostTown") = DBNull.Value
        End If
        If mstrPostcode <> "" Then
          odrPCS("Postcode") = mstrPostcode
        Else
          odrPCS("Postcode") = DBNull.Value
        End If
        If mstrCountry <> "" Then
          odrPCS("Country") = mstrCountry
        Else
          odrPCS("Country") = DBNull.Value
        End If
        If mstrCurrencyCode <> "" Then
          odrPCS("CurrencyCode") = mstrCurrencyCode
        Else
          odrPCS("CurrencyCode") = DBNull.Value
        End If
        ' Each required check exits at once, so ErrorMessage names only the first empty required
        ' field in column order. For example, with both SortCode and AccountNo empty, only
        ' SortCode is reported.
        If mstrSortCode <> "" Then
          odrPCS("SortCode") = mstrSortCode
        Else
          mstrErrorMessage = "The property for string field SortCode cannot be null."
          Exit Function
        End If
        If mstrAccountName <> "" Then
          odrPCS("AccountName") = mstrAccountName
        Else
          mstrErrorMessage = "The property for string field AccountName cannot be null."
          Exit Function
        End If
        If mstrAccountNo <> "" Then
          odrPCS("AccountNo") = mstrAccountNo
        Else
          mstrErrorMessage = "The property for string field AccountNo cannot be null."
          Exit Function
        End If
        If mstrBic <> "" Then
          odrPCS("BIC") = mstrBic
        Else
          odrPCS("BIC") = DBNull.Value
        End If
        If mstrIban <> "" Then
          odrPCS("IBAN") = mstrIban
        Else
          odrPCS("IBAN") = DBNull.Value
        End If
        ' Zero is stored as NULL, so a zero balance and an unset one look alike in the table.
        ' Example: a Balance of 0.0 saves as NULL, and Retrieve then reads it back as 0.
        If mdblBalance <> 0 Then
          odrPCS("Balance") = mdblBalance
        Else
          odrPCS("Balance") = DBNull.Value
        End If
        If mintLastSheet <> 0 Then
          odrPCS("LastSheet") = mintLastSheet
        Else
          odrPCS("LastSheet") = DBNull.Value
        End If
        If mstrInputAllowed <> "" Then
          odrPCS("InputAllowed") = mstrInputAllowed
        Else
          odrPCS("InputAllowed") = DBNull.Value
        End If

        ' Update sends the single pending change, an INSERT for the added row or an UPDATE for the
        ' edited one, and returns the row count the database reports.
        rowsAffected = oDaPCSSelect.Update(oDs, "Insert")

        If rowsAffected = 1 Then
          ' Row inserted. Get new identity.
          If blnNewRow Then
            ' @@IDENTITY is read on the same open connection because its value belongs to the
            ' session that did the insert.
            ocmd = New SqlCommand
            ocmd.Connection = oconPCS
            ocmd.CommandText = "SELECT @@IDENTITY"
            ' Storing the new key means the object now points at the stored row, so a second Save
            ' on the same object updates that row instead of inserting again.
            mintBankID = CInt(ocmd.ExecuteScalar)
          End If
        Else
          ' No row inserted.

        End If

      End Using

      ' Return the record ID.
			Save = mintBankID

      oDaPCSSelect = Nothing
      oDs = Nothing
			
		Catch ex As Exception

			' Load error message.
      mstrErrorMessage = ex.Message

			' Console output happens only in testing mode. Otherwise the message is available only
			' through ErrorMessage, and the return value stays at 0.
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If

		End Try

		' Close connection.
    oconPCS.Close()

	End Function

	''' <summary>
	''' Returns True only when exactly one row has the current BankID. No match returns False and
	''' leaves both the fields and ErrorMessage untouched.
	''' </summary>
	Public Function Retrieve() As Boolean

    Dim strSQL As String

		' Open Connection
    Dim oconPCS As SqlConnection
		oconPCS = New SqlConnection
    oconPCS.ConnectionString = mstrConnection
		oconPCS.Open()
		
		' Default return value to False.
		Retrieve = False
		
		Try

      ' Build SQL.
      strSQL = "SELECT *" & vbNewLine
      strSQL = strSQL & " FROM PCSDBA.STA_BANKS" & vbNewLine
      ' This is the same lookup Save uses. CStr formats the key, so a BankID of 42 gives WHERE
      ' BankID = 42.
      strSQL = strSQL & " WHERE BankID = " & CStr(mintBankID) & vbNewLine

      Dim oCmdPCSLookup As New SqlCommand(strSQL, oconPCS)
      Dim oDaPCSLookup As New SqlDataAdapter
      Dim oDs As New DataSet("dsLookup")
      oDaPCSLookup.SelectCommand = oCmdPCSLookup
      oDaPCSLookup.Fill(oDs, "Lookup")

      ' load data into this class's private variables.
      If oDs.Tables(0).Rows.Count = 1 Then
        With oDs.Tables(0).Rows(0)
          mintBankID = CInt(.Item("BankID"))
          ' Required columns are converted without NULL checks. A NULL there makes CStr throw,
          ' which lands in the Catch, sets ErrorMessage and returns False, with any fields read
          ' before it already overwritten.
          mstrCompany = CStr(.Item("Company"))
          ' A NULL in a nullable column clears its field.
          If Not .IsNull("Nominal") Then mstrNominal = CStr(.Item("Nominal")) Else mstrNominal = Nothing
          If Not .IsNull("Account") Then mstrAccount = CStr(.Item("Account")) Else mstrAccount = Nothing
          mstrBankName = CStr(.Item("BankName"))
          mstrAddress1 = CStr(.Item("Address1"))
          If Not .IsNull("Address2") Then mstrAddress2 = CStr(.Item("Address2")) Else mstrAddress2 = Nothing
          If Not .IsNull("Address3") Then mstrAddress3 = CStr(.Item("Address3")) Else mstrAddress3 = Nothing
          If Not .IsNull("County") Then mstrCounty = CStr(.Item("County")) Else mstrCounty = Nothing
          If Not .IsNull("PostTown") Then mstrPostTown = CStr(.Item("PostTown")) Else mstrPostTown = Nothing
          If Not .IsNull("Postcode") Then mstrPostcode = CStr(.Item("Postcode")) Else mstrPostcode = Nothing
          If Not .IsNull("Country") Then mstrCountry = CStr(.Item("Country")) Else mstrCountry = Nothing
          If Not .IsNull("CurrencyCode") Then mstrCurrencyCode = CStr(.Item("CurrencyCode")) Else mstrCurrencyCode = Nothing
          mstrSortCode = CStr(.Item("SortCode"))
          mstrAccountName = CStr(.Item("AccountName"))
          mstrAccountNo = CStr(.Item("AccountNo"))
          If Not .IsNull("BIC") Then mstrBic = CStr(.Item("BIC")) Else mstrBic = Nothing
          If Not .IsNull("IBAN") Then mstrIban = CStr(.Item("IBAN")) Else mstrIban = Nothing
          If Not .IsNull("Balance") Then mdblBalance = CDbl(.Item("Balance")) Else mdblBalance = 0
          If Not .IsNull("LastSheet") Then mintLastSheet = CInt(.Item("LastSheet")) Else mintLastSheet = 0
          If Not .IsNull("InputAllowed") Then mstrInputAllowed = CStr(.Item("InputAllowed")) Else mstrInputAllowed = Nothing
        End With

        ' Function return value
        Retrieve = True
		
      End If

      oDaPCSLookup = Nothing
      oDs = Nothing

		Catch ex As Exception

			' Load error message.
			mstrErrorMessage = ex.Message
			
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If
			
		End Try

		
		' Close connection.
		oconPCS.Close()
		
	End Function

	''' <summary>
	''' Returns the number of rows the DELETE removed: 1 for an existing BankID, and 0 when no row
	''' matched or an exception was caught. The object's fields, including BankID, keep their
	''' values.
	''' </summary>
	Public Function Delete() As Integer

		Dim ocmd As SqlCommand
		Dim strSQL As String

		' Open Connection
    Dim oconPCS As SqlConnection
		oconPCS = New SqlConnection
    oconPCS.ConnectionString = mstrConnection
		oconPCS.Open()
		
		' Default the return value to zero.
		Delete = 0
		
		Try

      ' Build Delete statement.
      strSQL = "DELETE" & vbNewLine
      strSQL = strSQL & " FROM PCSDBA.STA_BANKS" & vbNewLine
      strSQL = strSQL & " WHERE BankID = " & CStr(mintBankID) & vbNewLine

      ocmd = New SqlCommand(strSQL, oconPCS)
      ' The affected row count from ExecuteNonQuery becomes the return value directly.
      Delete = ocmd.ExecuteNonQuery

		Catch ex As Exception

			' Load error message.
			mstrErrorMessage = ex.Message
			
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If
			
		End Try
		
		' Close connection.
    oconPCS.Close()
		
	End Function

  ''' <summary>
  ''' Set and get the SQL connection string.
  ''' </summary>
  ''' <value>SQL connection string (String)</value>
  ''' <returns>SQL connection string (String)</returns>
  Public Property ConnectString() As String

    Get

      ' Return the SQL connection string.
      ConnectString = mstrConnection

    End Get
    Set(ByVal Value As String)

      ' Set the SQL connection string.
      mstrConnection = Value

    End Set

  End Property

  ''' <summary>
  ''' Set and get the Maintainer ID.
  ''' </summary>
  ''' <value>Maintainer ID (Integer)</value>
  ''' <returns>Maintainer ID (Integer)</returns>
  Public Property MaintainerID() As Integer

    Get

      ' Return the Maintainer ID.
      MaintainerID = mintMaintainerID

    End Get
    Set(ByVal Value As Integer)

      ' Set the Maintainer ID.
      mintMaintainerID = Value

    End Set

  End Property

  ''' <summary>
  ''' Set and get the Testing Mode (True or False).
  ''' </summary>
  ''' <value>Testing Mode (Boolean)</value>
  ''' <returns>Testing Mode (Boolean)</returns>
  Public Property Testing() As Boolean

    Get

      ' Return the Testing Mode flag.
      Testing = mblnTesting

    End Get
    Set(ByVal Value As Boolean)

      ' Set the Testing Mode flag.
      mblnTesting = Value

    End Set

  End Property

  ''' <summary>
  ''' Get the error message from the last method called (if failure occured).
  ''' </summary>
  Public Property ErrorMessage() As String

    Get

      ' Return the error message.
      ErrorMessage = mstrErrorMessage

    End Get
    Set(ByVal Value As String)

      ' Set the error message (Usually Empty String).
      mstrErrorMessage = Value

    End Set

  End Property

  Public Property BankID() As Integer
    Get
      BankID = mintBankID
    End Get
    Set(ByVal Value As Integer)
      mintBankID = Value
    End Set
  End Property
  ''' <summary>
  ''' Company, BankName, Address1, SortCode, AccountName and AccountNo must all be non-empty for
  ''' Save to write anything. An empty or unset value makes Save return 0 with ErrorMessage naming
  ''' the field.
  ''' </summary>
  Public Property Company() As String
    Get
      Company = mstrCompany
    End Get
    Set(ByVal Value As String)
      mstrCompany = Value
    End Set
  End Property
  Public Property Nominal() As String
    Get
      Nominal = mstrNominal
    End Get
    Set(ByVal Value As String)
      mstrNominal = Value
    End Set
  End Property
  Public Property Account() As String
    Get
      Account = mstrAccount
    End Get
    Set(ByVal Value As String)
      mstrAccount = Value
    End Set
  End Property
  Public Property BankName() As String
    Get
      BankName = mstrBankName
    End Get
    Set(ByVal Value As String)
      mstrBankName = Value
    End Set
  End Property
  Public Property Address1() As String
    Get
      Address1 = mstrAddress1
    End Get
    Set(ByVal Value As String)
      mstrAddress1 = Value
    End Set
  End Property
  Public Property Address2() As String
    Get
      Address2 = mstrAddress2
    End Get
    Set(ByVal Value As String)
      mstrAddress2 = Value
    End Set
  End Property
  Public Property Address3() As String
    Get
      Address3 = mstrAddress3
    End Get
    Set(ByVal Value As String)
      mstrAddress3 = Value
    End Set
  End Property
  Public Property County() As String
    Get
      County = mstrCounty
    End Get
    Set(ByVal Value As String)
      mstrCounty = Value
    End Set
  End Property
  Public Property PostTown() As String
    Get
      PostTown = mstrPostTown
    End Get
    Set(ByVal Value As String)
      mstrPostTown = Value
    End Set
  End Property
  Public Property Postcode() As String
    Get
      Postcode = mstrPostcode
    End Get
    Set(ByVal Value As String)
      mstrPostcode = Value
    End Set
  End Property
  Public Property Country() As String
    Get
      Country = mstrCountry
    End Get
    Set(ByVal Value As String)
      mstrCountry = Value
    End Set
  End Property
  Public Property CurrencyCode() As String
    Get
      CurrencyCode = mstrCurrencyCode
    End Get
    Set(ByVal Value As String)
      mstrCurrencyCode = Value
    End Set
  End Property
  Public Property SortCode() As String
    Get
      SortCode = mstrSortCode
    End Get
    Set(ByVal Value As String)
      mstrSortCode = Value
    End Set
  End Property
  Public Property AccountName() As String
    Get
      AccountName = mstrAccountName
    End Get
    Set(ByVal Value As String)
      mstrAccountName = Value
    End Set
  End Property
  Public Property AccountNo() As String
    Get
      AccountNo = mstrAccountNo
    End Get
    Set(ByVal Value As String)
      mstrAccountNo = Value
    End Set
  End Property
  Public Property Bic() As String
    Get
      Bic = mstrBic
    End Get
    Set(ByVal Value As String)
      mstrBic = Value
    End Set
  End Property
  Public Property Iban() As String
    Get
      Iban = mstrIban
    End Get
    Set(ByVal Value As String)
      mstrIban = Value
    End Set
  End Property
  Public Property Balance() As Double
    Get
      Balance = mdblBalance
    End Get
    Set(ByVal Value As Double)
      mdblBalance = Value
    End Set
  End Property
  Public Property LastSheet() As Integer
    Get
      LastSheet = mintLastSheet
    End Get
    Set(ByVal Value As Integer)
      mintLastSheet = Value
    End Set
  End Property
  Public Property InputAllowed() As String
    Get
      InputAllowed = mstrInputAllowed
    End Get
    Set(ByVal Value As String)
      mstrInputAllowed = Value
    End Set
  End Property
End Class
