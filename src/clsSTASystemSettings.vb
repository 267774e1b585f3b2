' Keeps one row of the system settings table in fields and moves it to and from the database by
' SettingsID. Set ConnectString and SettingsID, then call Retrieve to fill the properties, Save to
' update that row or insert a new one, or Delete to remove it. Each method opens its own
' connection and catches any exception instead of rethrowing it. The message goes into
' ErrorMessage, and to the console when Testing is set, so callers must check ErrorMessage or the
' return value. Option Strict Off lets untyped DataRow values be assigned straight to the typed
' fields.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Public Class clsSTASystemSettings
	
	Private mstrConnection As String
	Private mintMaintainerID As Integer
	Private mblnTesting As Boolean
	''' <summary>
	''' None of the methods clears this at the start, so a message from an earlier call stays until
	''' the caller resets it.
	''' </summary>
	Private mstrErrorMessage As String
	
	''' <summary>
	''' Returns the settings ID after a successful write: the existing ID for an update, the new
	''' identity for an insert. Returns 0 when a required field is empty or any error is caught.
	''' </summary>
	Public Function Save() As Integer
		
		Dim intRowsAffected As Integer
		Dim sqlInsert As SqlClient.SqlCommand
		Dim strInsert As String
		Dim strInsertFields As String
		Dim strInsertValues As String
		Dim sqlConn As SqlClient.SqlConnection
		Dim sqlCommand As SqlClient.SqlCommand
		Dim sqlRead As SqlClient.SqlDataReader
		Dim sqlInsReader As SqlClient.SqlDataAdapter
		Dim dsInsert As DataSet
		Dim drInsert As DataRow
		Dim cmdInsBuild As SqlClient.SqlCommandBuilder
		Dim blnNewRow As Boolean
		
		sqlConn = New SqlClient.SqlConnection
		sqlConn.ConnectionString = mstrConnection
		sqlConn.Open()
		
		Try
			
			strInsert = "SELECT *" & vbNewLine
			strInsert = strInsert & " FROM PCSDBA.STA_SYSTEM_SETTINGS" & vbNewLine
			strInsert = strInsert & " WHERE SettingsID = @SettingsID" & vbNewLine
			sqlInsert = New SqlClient.SqlCommand(strInsert, sqlConn)
			' SettingsID selects the row to edit. An ID with no row, such as 0 on a fresh object,
			' leads to an insert instead.
			sqlInsert.Parameters.AddWithValue("@SettingsID", mintSettingsID)
			sqlInsReader = New SqlClient.SqlDataAdapter
			dsInsert = New DataSet("dsInsert")
			sqlInsReader.SelectCommand = sqlInsert
			sqlInsReader.Fill(dsInsert, "Insert")
			
			'UPGRADE_NOTE: Object cmdInsBuild may not be destroyed until it is garbage collected.
			
			cmdInsBuild = New SqlClient.SqlCommandBuilder(sqlInsReader)
			' Using disposes the connection when the block ends, including when one of the Exit
			' Function lines below leaves early.
			Using sqlConn
				
				' An empty result adds a new row and flags it for the identity lookup. Otherwise
				' the first row returned is edited in place.
				If dsInsert.Tables(0).Rows.Count = 0 Then
					drInsert = dsInsert.Tables(0).NewRow
					dsInsert.Tables(0).Rows.Add(drInsert)
					blnNewRow = True
				Else
					drInsert = dsInsert.Tables(0).Rows(0)
				End If
				' The templates folder and both terms texts are required. VB's <> "" treats
				' Nothing as empty, so either empty or Nothing records an error and exits before
				' anything is written, and Save returns 0.
				If mstrSystemTemplatesFolder <> "" Then
					drInsert.Item("SYSTEM_TEMPLATES_FOLDER") = mstrSystemTemplatesFolder
				Else
					mstrErrorMessage = "The property for string field SystemTemplatesFolder cannot be null."
					Exit Function
				End If
				' Empty optional strings are written as NULL, which Retrieve turns back into
				' Nothing.
				If mstrBankChargeIsPercent <> "" Then
					drInsert.Item("BANK_CHARGE_IS_PERCENT") = mstrBankChargeIsPercent
				Else
					drInsert.Item("BANK_CHARGE_IS_PERCENT") = System.DBNull.Value
				End If
				If mdblPoundsPerKilo <> 0 Then
					drInsert.Item("POUNDS_PER_KILO") = mdblPoundsPerKilo
				Else
					drInsert.Item("POUNDS_PER_KILO") = System.DBNull.Value
				End If
				If mstrPoundsUom <> "" Then
					drInsert.Item("POUNDS_UOM") = mstrPoundsUom
				Else
					drInsert.Item("POUNDS_UOM") = System.DBNull.Value
				End If
				If mstrUnknownColdStoreSubloc <> "" Then
					drInsert.Item("UNKNOWN_COLD_STORE_SUBLOC") = mstrUnknownColdStoreSubloc
				Else
					drInsert.Item("UNKNOWN_COLD_STORE_SUBLOC") = System.DBNull.Value
				End If
				If mstrGoodsInTransitLocation <> "" Then
					drInsert.Item("GOODS_IN_TRANSIT_LOCATION") = mstrGoodsInTransitLocation
				Else
					drInsert.Item("GOODS_IN_TRANSIT_LOCATION") = System.DBNull.Value
				End If
				If mstrGoodsInTransitSublocation <> "" Then
					drInsert.Item("GOODS_IN_TRANSIT_SUBLOCATION") = mstrGoodsInTransitSublocation
				Else
					drInsert.Item("GOODS_IN_TRANSIT_SUBLOCATION") = System.DBNull.Value
				End If
				' Unlike the other optional values, shipping alert days is always written, so 0 is
				' stored as 0 rather than NULL.
				drInsert.Item("SHIPPING_ALERT_DAYS") = mintShippingAlertDays
				If mstrTermsTextSa <> "" Then
					drInsert.Item("TERMS_TEXT_SA") = mstrTermsTextSa
				Else
					mstrErrorMessage = "The property for string field TermsTextSa cannot be null."
					Exit Function
				End If
				If mstrTermsTextPu <> "" Then
					drInsert.Item("TERMS_TEXT_PU") = mstrTermsTextPu
				Else
					mstrErrorMessage = "The property for string field TermsTextPu cannot be null."
					Exit Function
				End If
				' Update runs the generated INSERT for an added row or UPDATE for an edited one.
				' Any count other than 1 skips the identity lookup.
				intRowsAffected = sqlInsReader.Update(dsInsert, "Insert")
				If intRowsAffected = 1 Then
					If blnNewRow Then
						sqlCommand = New SqlClient.SqlCommand
						sqlCommand.Connection = sqlConn
						' Run on the same still-open connection right after the insert, so it
						' returns the identity value that insert produced, and that value becomes
						' the object's SettingsID.
						sqlCommand.CommandText = "SELECT @@IDENTITY"
						mintSettingsID = Convert.ToInt32(sqlCommand.ExecuteScalar())
					End If
				End If
			End Using
			
			' Reached only when no early exit and no exception occurred.
			Save = mintSettingsID
			
			'UPGRADE_NOTE: Object sqlInsReader may not be destroyed until it is garbage collected.
			sqlInsReader = Nothing
			'UPGRADE_NOTE: Object dsInsert may not be destroyed until it is garbage collected.
			dsInsert = Nothing
			
		Catch e As Exception
			' Swallowing the exception here leaves Save's return value at its default of 0.
			mstrErrorMessage = e.Message
			If mblnTesting = True Then
				Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		
		sqlConn.Close()
		
	End Function
	
	''' <summary>
	''' Returns True only when exactly one row matches. Zero rows, or an error raised before any
	''' assignment, leaves every property unchanged and returns False.
	''' </summary>
	Public Function Retrieve() As Boolean
		
		Dim strLookup As String
		Dim sqlConn As SqlClient.SqlConnection
		Dim sqlLookup As SqlClient.SqlCommand
		Dim sqlReader As SqlClient.SqlDataAdapter
		Dim dsLookup As DataSet
		Dim drLookup As DataRow
		
		sqlConn = New SqlClient.SqlConnection
		sqlConn.ConnectionString = mstrConnection
		sqlConn.Open()
		
		Try
			
			strLookup = "SELECT *" & vbNewLine
			strLookup = strLookup & " FROM PCSDBA.STA_SYSTEM_SETTINGS" & vbNewLine
			strLookup = strLookup & " WHERE SettingsID = @SettingsID" & vbNewLine
			sqlLookup = New SqlClient.SqlCommand(strLookup, sqlConn)
			sqlLookup.Parameters.AddWithValue("@SettingsID", mintSettingsID)
			sqlReader = New SqlClient.SqlDataAdapter
			dsLookup = New DataSet("dsLookup")
			sqlReader.SelectCommand = sqlLookup
			sqlReader.Fill(dsLookup, "Lookup")
			' A NULL optional column clears its property.
			If dsLookup.Tables(0).Rows.Count = 1 Then
				drLookup = dsLookup.Tables(0).Rows(0)
				mintSettingsID = drLookup.Item("SettingsID")
				' This required column, like the shipping days and terms columns below, is
				' assigned without a NULL check. A NULL fails the run-time conversion, and the
				' Catch records it after some properties may already have been overwritten.
				mstrSystemTemplatesFolder = drLookup.Item("SYSTEM_TEMPLATES_FOLDER")
				If drLookup.IsNull("BANK_CHARGE_IS_PERCENT") = False Then
					mstrBankChargeIsPercent = drLookup.Item("BANK_CHARGE_IS_PERCENT")
				Else
					mstrBankChargeIsPercent = Nothing
				End If
				If drLookup.IsNull("POUNDS_PER_KILO") = False Then
					mdblPoundsPerKilo = drLookup.Item("POUNDS_PER_KILO")
				Else
					mdblPoundsPerKilo = 0
				End If
				If drLookup.IsNull("POUNDS_UOM") = False Then
					mstrPoundsUom = drLookup.Item("POUNDS_UOM")
				Else
					mstrPoundsUom = Nothing
				End If
				If drLookup.IsNull("UNKNOWN_COLD_STORE_SUBLOC") = False Then
					mstrUnknownColdStoreSubloc = drLookup.Item("UNKNOWN_COLD_STORE_SUBLOC")
				Else
					mstrUnknownColdStoreSubloc = Nothing
				End If
				If drLookup.IsNull("GOODS_IN_TRANSIT_LOCATION") = False Then
					mstrGoodsInTransitLocation = drLookup.Item("GOODS_IN_TRANSIT_LOCATION")
				Else
					mstrGoodsInTransitLocation = Nothing
				End If
				If drLookup.IsNull("GOODS_IN_TRANSIT_SUBLOCATION") = False Then
					mstrGoodsInTransitSublocation = drLookup.Item("GOODS_IN_TRANSIT_SUBLOCATION")
				Else
					mstrGoodsInTransitSublocation = Nothing
				End If
				mintShippingAlertDays = drLookup.Item("SHIPPING_ALERT_DAYS")
				mstrTermsTextSa = drLookup.Item("TERMS_TEXT_SA")
				mstrTermsTextPu = drLookup.Item("TERMS_TEXT_PU")
				
				Retrieve = True
			End If
			'UPGRADE_NOTE: Object sqlReader may not be destroyed until it is garbage collected.
			sqlReader = Nothing
			'UPGRADE_NOTE: Object dsLookup may not be destroyed until it is garbage collected.
			dsLookup = Nothing
			
		Catch e As Exception
			mstrErrorMessage = e.Message
			If mblnTesting = True Then
				Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		
		' This close runs after the Catch as well, because the Catch swallows the exception.
		sqlConn.Close()
		
	End Function
	
	''' <summary>
	''' Deletes the row for the current SettingsID and returns the number of rows removed. That is 0
	''' when nothing matched or an error was caught, and the properties keep their values either
	''' way.
	''' </summary>
	Public Function Delete() As Integer
		
		Dim strDelete As String
		Dim sqlConn As SqlClient.SqlConnection
		Dim sqlCommand As SqlClient.SqlCommand
		
		sqlConn = New SqlClient.SqlConnection
		sqlConn.ConnectionString = mstrConnection
		sqlConn.Open()
		
		Try
			
			strDelete = "DELETE" & vbNewLine
			strDelete = strDelete & " FROM PCSDBA.STA_SYSTEM_SETTINGS" & vbNewLine
			strDelete = strDelete & " WHERE SettingsID = @SettingsID" & vbNewLine
			sqlCommand = New SqlClient.SqlCommand(strDelete, sqlConn)
			sqlCommand.Parameters.AddWithValue("@SettingsID", mintSettingsID)
			Delete = sqlCommand.ExecuteNonQuery()
			
		Catch e As Exception
			mstrErrorMessage = e.Message
			If mblnTesting = True Then
				Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		
		sqlConn.Close()
		
	End Function
	
	Public Property ConnectString() As String
		Get
			ConnectString = mstrConnection
		End Get
		Set(ByVal Value As String)
			mstrConnection = Value
		End Set
	End Property
	
	Public Property MaintainerID() As Integer
		Get
			MaintainerID = mintMaintainerID
		End Get
		Set(ByVal Value As Integer)
			mintMaintainerID = Value
		End Set
	End Property
	
	''' <summary>
	''' When True, each caught error message is also written to the console.
	''' </summary>
	Public Property Testing() As Boolean
		Get
			Testing = mblnTesting
		End Get
		Set(ByVal Value As Boolean)
			mblnTesting = Value
		End Set
	End Property
	
	Public Property ErrorMessage() As String
		Get
			ErrorMessage = mstrErrorMessage
		End Get
		Set(ByVal Value As String)
			mstrErrorMessage = Value
		End Set
	End Property
	
	Private mintSettingsID As Integer
	
	''' <summary>
	''' Key used by Save, Retrieve and Delete. Save overwrites it with the new identity after
	''' inserting a row.
	''' </summary>
	Public Property SettingsID() As Integer
		Get
			SettingsID = mintSettingsID
		End Get
		Set(ByVal Value As Integer)
			mintSettingsID = Value
		End Set
	End Property
	
	Private mstrSystemTemplatesFolder As String

	Public Property SystemTemplatesFolder() As String
		Get
			SystemTemplatesFolder = mstrSystemTemplatesFolder
		End Get
		Set(ByVal Value As String)
			mstrSystemTemplatesFolder = Value
		End Set
	End Property

	Private mstrBankChargeIsPercent As String
	
	Public Property BankChargeIsPercent() As String
		Get
			BankChargeIsPercent = mstrBankChargeIsPercent
		End Get
		Set(ByVal Value As String)
			mstrBankChargeIsPercent = Value
		End Set
	End Property
	
	''' <summary>
	''' Zero means "not set": Save writes NULL for 0, and Retrieve reads NULL back as 0. For
	''' example, 2.2046 round-trips unchanged.
	''' </summary>
	Private mdblPoundsPerKilo As Double
	
	Public Property PoundsPerKilo() As Double
		Get
			PoundsPerKilo = mdblPoundsPerKilo
		End Get
		Set(ByVal Value As Double)
			mdblPoundsPerKilo = Value
		End Set
	End Property
	
	Private mstrPoundsUom As String
	
	Public Property PoundsUom() As String
		Get
			PoundsUom = mstrPoundsUom
		End Get
		Set(ByVal Value As String)
			mstrPoundsUom = Value
		End Set
	End Property
	
	Private mstrUnknownColdStoreSubloc As String
	
	Public Property UnknownColdStoreSubloc() As String
		Get
			UnknownColdStoreSubloc = mstrUnknownColdStoreSubloc
		End Get
		Set(ByVal Value As String)
			mstrUnknownColdStoreSubloc = Value
		End Set
	End Property
	
	Private mstrGoodsInTransitLocation As String
	
	Public Property GoodsInTransitLocation() As String
		Get
			GoodsInTransitLocation = mstrGoodsInTransitLocation
		End Get
		Set(ByVal Value As String)
			mstrGoodsInTransitLocation = Value
		End Set
	End Property
	
	Private mstrGoodsInTransitSublocation As String
	
	Public Property GoodsInTransitSublocation() As String
		Get
			GoodsInTransitSublocation = mstrGoodsInTransitSublocation
		End Get
		Set(ByVal Value As String)
			mstrGoodsInTransitSublocation = Value
		End Set
	End Property
	
	Private mintShippingAlertDays As Integer
	
	Public Property ShippingAlertDays() As Integer
		Get
			ShippingAlertDays = mintShippingAlertDays
		End Get
		Set(ByVal Value As Integer)
			mintShippingAlertDays = Value
		End Set
	End Property
	
	''' <summary>
	''' Required by Save, along with TermsTextPu and SystemTemplatesFolder. An empty value stops the
	''' save with an error message.
	''' </summary>
	Private mstrTermsTextSa As String
	
	Public Property TermsTextSa() As String
		Get
			TermsTextSa = mstrTermsTextSa
		End Get
		Set(ByVal Value As String)
			mstrTermsTextSa = Value
		End Set
	End Property
	
	Private mstrTermsTextPu As String
	
	Public Property TermsTextPu() As String
		Get
			TermsTextPu = mstrTermsTextPu
		End Get
		Set(ByVal Value As String)
			mstrTermsTextPu = Value
		End Set
	End Property
End Class
