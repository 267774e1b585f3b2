' Mirrors one row of PCSDBA.STA_SHIPPINGTERMS, matched on ShippingTermID, through the object's
' fields. Retrieve loads the row for the current ShippingTermID; Save updates that row, or inserts
' a new one when none matches and then stores the generated ID back in ShippingTermID. Each call
' opens its connection inside the Try and disposes it in Finally, so a failed Open also ends up in
' ErrorMessage, which no call clears.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Public Class clsSTAShippingTerm


#Region " Class Data "

	Private mstrConnection as String
	Private mstrErrorMessage as String
	Private mintShippingTermID as Integer
	Private mstrShippingTermCode as String
	Private mstrShippingTerm as String
	Private mstrNamedPlace as String
	Private mbytStandardCode as Byte
	Private mbytActive as Byte

#End Region

#Region " Public Methods "

	''' <summary>
	''' Returns ShippingTermID after a write, or 0 when a required field is empty or an exception is
	''' caught. When ShippingTermID matches no row, as the default 0 does if no row has ID 0, the
	''' row is inserted and its new ID replaces ShippingTermID.
	''' </summary>
	Public Function Save() as Integer

		dim intReturn as integer = 0
		dim cnnDB as SqlConnection = new SqlConnection

		try

			dim strSQL as string
			cnnDB.ConnectionString = mstrConnection
			cnnDB.Open()

			strSQL = "SELECT " & "*" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_SHIPPINGTERMS" & vbNewLine
			strSQL &= " WHERE ShippingTermID = @ShippingTermID" & vbNewLine

			dim cmdSelect as New SqlCommand(strSQL, cnnDB)
			cmdSelect.Parameters.AddWithValue("@ShippingTermID", mintShippingTermID)
			dim adpCommand as New SqlDataAdapter

			dim dsData as New DataSet("dsInsert")
			adpCommand.SelectCommand = cmdSelect
			adpCommand.Fill(dsData, "Insert")
			dim rowData as DataRow
			dim cmbCBuilder as New SqlCommandBuilder(adpCommand)
			dim intResult as integer
			' Marks the insert path, the only case where the new ID has to be read back
			' afterwards.
			dim blnNewRow as Boolean = False

			Using cnnDB
				if dsData.Tables(0).Rows.Count = 0 then
					rowData = dsData.Tables(0).NewRow
					dsData.Tables(0).Rows.Add(rowData)
					blnNewRow = true
				Else
					rowData = dsData.Tables(0).Rows(0)
				end if
				' ShippingTermCode and ShippingTerm are both required; an empty one returns 0
				' before Update, so nothing is written and, on insert, the added row is never
				' sent.
				If mstrShippingTermCode <> "" Then
					rowData("ShippingTermCode") = mstrShippingTermCode
				Else
					mstrErrorMessage = "The property for string field ShippingTermCode cannot be null."
					return intReturn
				End If
				If mstrShippingTerm <> "" Then
					rowData("ShippingTerm") = mstrShippingTerm
				Else
					mstrErrorMessage = "The property for string field ShippingTerm cannot be null."
					return intReturn
				End If
				' NamedPlace is optional: Nothing or empty stores NULL, which Retrieve turns back
				' into Nothing.
				If mstrNamedPlace <> "" Then
					rowData("NamedPlace") = mstrNamedPlace
				Else
					rowData("NamedPlace") = DBNull.Value
				End If
				rowData("StandardCode") = mbytStandardCode
				rowData("Active") = mbytActive
				intResult = adpCommand.Update(dsData, "Insert")
				' Update returns 1 when the single row was written. An inserted row has its new
				' identity read back.
				if intResult = 1 then
					if blnNewRow then
						dim cmdIdentity as New SqlCommand
						cmdIdentity.Connection = cnnDB
						cmdIdentity.CommandText = "SELECT @@IDENTITY"
						' Under Option Strict Off the numeric scalar is converted to Integer on
						' assignment.
						mintShippingTermID = cmdIdentity.ExecuteScalar
					End If
				End If

			End Using

			' For an update this is the ID the caller set; for an insert it is the one just read
			' back.
			intReturn = mintShippingTermID

			adpCommand = Nothing
			dsData = Nothing
			cnnDB.Close()

		Catch ex as Exception

			mstrErrorMessage = ex.Message

		Finally

			cnnDB.Dispose()

		End Try

		return intReturn

    End Function

	''' <summary>
	''' Found only when exactly one row matches; otherwise the properties keep their values. A NULL
	''' NamedPlace sets that property to Nothing, while any other NULL column fails the conversion
	''' and ends up in ErrorMessage.
	''' </summary>
	Public Function Retrieve() as Boolean

		dim blnFound as boolean = false
		dim cnnDB as SqlConnection = new SqlConnection

		try

			dim strSQL as string
			cnnDB.ConnectionString = mstrConnection
			cnnDB.Open()

			strSQL = "SELECT " & "*" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_SHIPPINGTERMS" & vbNewLine
			strSQL &= " WHERE ShippingTermID = @ShippingTermID" & vbNewLine

			dim cmdSelect as New SqlCommand(strSQL, cnnDB)
			' The lookup key is the current ShippingTermID, so it must be set, or returned by
			' Save, before Retrieve.
			cmdSelect.Parameters.AddWithValue("@ShippingTermID", mintShippingTermID)
			dim adpCommand as New SqlDataAdapter
			dim dsData as New DataSet("dsLookup")
			adpCommand.SelectCommand = cmdSelect
			adpCommand.Fill(dsData, "Lookup")

			if dsData.Tables(0).Rows.Count = 1 then

				with dsData.Tables(0).Rows(0)

					mintShippingTermID = .Item("ShippingTermID")
					mstrShippingTermCode = .Item("ShippingTermCode")
					mstrShippingTerm = .Item("ShippingTerm")
					if not .IsNull("NamedPlace") then mstrNamedPlace = .Item("NamedPlace") else mstrNamedPlace = Nothing
					mbytStandardCode = .Item("StandardCode")
					mbytActive = .Item("Active")

					blnFound = true

				End With

			End If

			adpCommand = Nothing
			dsData = Nothing
			cnnDB.Close()

		Catch ex as Exception

			mstrErrorMessage = ex.Message

		Finally

			cnnDB.Dispose()

		End Try

		return blnFound

    End Function


#End Region

#Region " Class Properties "

	''' <summary>
	''' Read when each method opens its connection, so set it before any call.
	''' </summary>
	Public Property ConnectString as String
		Get
			ConnectString = mstrConnection
		End Get
		Set(Byval Value as string)
			mstrConnection = value
		End Set
	End Property

	Public Property ErrorMessage as String
		Get
			ErrorMessage = mstrErrorMessage
		End Get
		Set(Byval Value as string)
			mstrErrorMessage = value
		End Set
	End Property


	Public Property ShippingTermID as Integer
		Get
			ShippingTermID = mintShippingTermID
		End Get
		Set(Byval Value as Integer)
			mintShippingTermID = value
		End Set
	End Property

	Public Property ShippingTermCode as String
		Get
			ShippingTermCode = mstrShippingTermCode
		End Get
		Set(Byval Value as string)
			mstrShippingTermCode = value
		End Set
	End Property

	Public Property ShippingTerm as String
		Get
			ShippingTerm = mstrShippingTerm
		End Get
		Set(Byval Value as string)
			mstrShippingTerm = value
		End Set
	End Property

	Public Property NamedPlace as String
		Get
			NamedPlace = mstrNamedPlace
		End Get
		Set(Byval Value as string)
			mstrNamedPlace = value
		End Set
	End Property

	Public Property StandardCode as Byte
		Get
			StandardCode = mbytStandardCode
		End Get
		Set(Byval Value as Byte)
			mbytStandardCode = value
		End Set
	End Property

	Public Property Active as Byte
		Get
			Active = mbytActive
		End Get
		Set(Byval Value as Byte)
			mbytActive = value
		End Set
	End Property

#End Region

End Class
