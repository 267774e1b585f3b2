' Keeps one row of PCSDBA.STA_COLDSTORECHARGES in private fields, which callers fill through the
' properties and then write with Save or read with Retrieve, both keyed by ColdStoreChargeID. Set
' ConnectString first, because each call opens its own connection from it and disposes that
' connection before returning. Save inserts when no row has the current ID and updates otherwise,
' and after an insert it stores the new identity back in the ID. A default date or a zero value is
' written as NULL, and Retrieve turns NULL back into those defaults. Exceptions are caught and
' their text is left in ErrorMessage rather than passed to the caller.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class clsSTAColdStoreCharge

	Private mstrConnection As String
	Private mstrErrorMessage As String

	Private mintColdStoreChargeID As Integer
	Private mstrContractNumber As String
	Private mstrInvoiceNumber As String
	Private mdtChargeDate As Date
	Private mdblChargeValue As Double

	Public Sub New()
		'
	End Sub

	''' <summary>
	''' Returns the row's ID on success, or 0 when validation fails or an exception is caught,
	''' because the result is never assigned on those paths. The select fetches the current row, if
	''' there is one, and gives SqlCommandBuilder the columns it needs to derive the insert and
	''' update commands. An ID of 0 finds no row, so it means insert.
	''' </summary>
	Public Function Save() As Integer
		Dim strSQL As String
		Dim cmdSTAColdStoreCharge As SqlCommand
		Dim cndSTAColdStoreCharge As SqlConnection = New SqlConnection
		Try
			cndSTAColdStoreCharge.ConnectionString = mstrConnection
			cndSTAColdStoreCharge.Open()

			strSQL = "SELECT *" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_COLDSTORECHARGES" & vbNewLine
			strSQL &= " WHERE ColdStoreChargeID = " & mintColdStoreChargeID & vbNewLine

			Dim cmdSelect As SqlCommand = New SqlCommand(strSQL, cndSTAColdStoreCharge)
			Dim adpInsert As SqlDataAdapter = New SqlDataAdapter

			Dim dstInsert As DataSet = New DataSet("dsInsert")
			adpInsert.SelectCommand = cmdSelect
			adpInsert.Fill(dstInsert, "Insert")

			' The builder must be attached before Update runs, since Update asks it for the
			' command that matches the row's state.
			Dim cmbInsert As SqlCommandBuilder = New SqlCommandBuilder(adpInsert)
			Dim drNew As DataRow
			Dim intResult As Integer
			Dim blnNewRow As Boolean = False

			Using cndSTAColdStoreCharge
				If dstInsert.Tables(0).Rows.Count = 0 Then
					blnNewRow = True
					drNew = dstInsert.Tables(0).NewRow
					dstInsert.Tables(0).Rows.Add(drNew)
				Else
					drNew = dstInsert.Tables(0).Rows(0)
				End If

				' VB treats Nothing as equal to "", so an unset number also fails here. The new
				' row is already in the dataset at this point but is never sent.
				If mstrContractNumber <> "" Then
					drNew.Item("ContractNumber") = mstrContractNumber
				Else
					mstrErrorMessage = "The property for string field ContractNumber cannot be null."
					Return 0
				End If
				If mstrInvoiceNumber <> "" Then
					drNew.Item("InvoiceNumber") = mstrInvoiceNumber
				Else
					mstrErrorMessage = "The property for string field InvoiceNumber cannot be null."
					Return 0
				End If
				' This literal is the Date default, midnight of 1/1/0001, so a ChargeDate that was
				' never set is stored as NULL.
				If mdtChargeDate <> #12:00:00 AM# Then
					drNew.Item("ChargeDate") = mdtChargeDate
				Else
					drNew.Item("ChargeDate") = DBNull.Value
				End If
				If mdblChargeValue <> 0 Then
					drNew.Item("ChargeValue") = mdblChargeValue
				Else
					drNew.Item("ChargeValue") = DBNull.Value
				End If

				intResult = adpInsert.Update(dstInsert, "Insert")

				' Update returns the number of rows affected. Only a one-row insert reads
				' @@IDENTITY, on the same connection, to learn the new key; an update keeps the ID
				' it was given.
				If intResult = 1 Then
					If blnNewRow Then
						Dim objCommand As SqlCommand = New SqlCommand
						objCommand.Connection = cndSTAColdStoreCharge
						objCommand.CommandText = "SELECT @@IDENTITY"
						mintColdStoreChargeID = CInt(objCommand.ExecuteScalar)
					End If
				End If

			End Using

			Save = mintColdStoreChargeID

			adpInsert = Nothing
			dstInsert = Nothing

			cndSTAColdStoreCharge.Close()

		Catch ex As Exception
			mstrErrorMessage = ex.Message
		Finally
			cndSTAColdStoreCharge.Dispose()
		End Try
	End Function

	''' <summary>
	''' Copies the row for the current ID into the fields and returns True only when exactly one row
	''' comes back. With no row it returns False and leaves every field unchanged.
	''' </summary>
	Public Function Retrieve() As Boolean
		Dim strSQL As String
		Retrieve = False
		Dim cndSTAColdStoreCharge As SqlConnection = New SqlConnection
		Try
			cndSTAColdStoreCharge.ConnectionString = mstrConnection
			cndSTAColdStoreCharge.Open()

			strSQL = "SELECT *" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_COLDSTORECHARGES" & vbNewLine
			strSQL &= " WHERE ColdStoreChargeID = " & mintColdStoreChargeID & vbNewLine

			Dim cmdSelect As SqlCommand = New SqlCommand(strSQL, cndSTAColdStoreCharge)
			Dim adpLookup As SqlDataAdapter = New SqlDataAdapter

			Dim dstLookup As DataSet = New DataSet("dsLookup")
			Dim drNew As DataRow

			adpLookup.SelectCommand = cmdSelect
			adpLookup.Fill(dstLookup, "Lookup")

			If dstLookup.Tables(0).Rows.Count = 1 Then
				drNew = dstLookup.Tables(0).Rows(0)
				mintColdStoreChargeID = drNew.Item("ColdStoreChargeID")
				' These two are read without a NULL check; Save never writes them empty.
				mstrContractNumber = drNew.Item("ContractNumber")
				mstrInvoiceNumber = drNew.Item("InvoiceNumber")
				' A NULL column clears the field.
				If Not drNew.IsNull("ChargeDate") Then
					mdtChargeDate = drNew.Item("ChargeDate")
				Else
					mdtChargeDate = Nothing
				End If
				If Not drNew.IsNull("ChargeValue") Then
					mdblChargeValue = drNew.Item("ChargeValue")
				Else
					mdblChargeValue = 0
				End If
				Retrieve = True

			End If

			adpLookup = Nothing
			dstLookup = Nothing

			cndSTAColdStoreCharge.Close()

		Catch ex As Exception
			mstrErrorMessage = ex.Message
		Finally
			cndSTAColdStoreCharge.Dispose()
		End Try

	End Function


	Public Property ConnectString() As String
		Get
			ConnectString = mstrConnection
		End Get
		Set(ByVal Value As String)
			mstrConnection = Value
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
	Public Property ColdStoreChargeID() As Integer
		Get
			ColdStoreChargeID = mintColdStoreChargeID
		End Get
		Set(ByVal Value As Integer)
			mintColdStoreChargeID = Value
		End Set
	End Property
	Public Property ContractNumber() As String
		Get
			ContractNumber = mstrContractNumber
		End Get
		Set(ByVal Value As String)
			mstrContractNumber = Value
		End Set
	End Property
	Public Property InvoiceNumber() As String
		Get
			InvoiceNumber = mstrInvoiceNumber
		End Get
		Set(ByVal Value As String)
			mstrInvoiceNumber = Value
		End Set
	End Property
	Public Property ChargeDate() As Date
		Get
			ChargeDate = mdtChargeDate
		End Get
		Set(ByVal Value As Date)
			mdtChargeDate = Value
		End Set
	End Property
	Public Property ChargeValue() As Double
		Get
			ChargeValue = mdblChargeValue
		End Get
		Set(ByVal Value As Double)
			mdblChargeValue = Value
		End Set
	End Property

End Class
