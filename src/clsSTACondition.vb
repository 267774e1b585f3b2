' Uses the same insert-or-update and lookup pattern for one row of PCSDBA.STA_CONDITIONS keyed by
' ConditionID. Here the connection is created and opened inside the Try block, so a failed Open
' also ends up in ErrorMessage. The Finally disposes whatever connection was created. Active is a
' Byte that is written and read as is, 0 included, with no NULL mapping in either direction.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class clsSTACondition

	Private mstrConnection As String
	Private mstrErrorMessage As String

	Private mintConditionID As Integer
	Private mstrCondition As String
	Private mbytActive As Byte

	Public Sub New()
		'
	End Sub

	Public Function Save() As Integer
		Dim strSQL As String
		Dim cmdSTACondition As SqlCommand
		' Starts as Nothing so that the Finally can tell whether a connection was ever created.
		Dim cndSTACondition As SqlConnection = Nothing
		Try
			cndSTACondition = New SqlConnection
			cndSTACondition.ConnectionString = mstrConnection
			cndSTACondition.Open()

			strSQL = "SELECT *" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_CONDITIONS" & vbNewLine
			strSQL &= " WHERE ConditionID = " & mintConditionID & vbNewLine

			Dim cmdSelect As SqlCommand = New SqlCommand(strSQL, cndSTACondition)
			Dim adpInsert As SqlDataAdapter = New SqlDataAdapter

			Dim dstInsert As DataSet = New DataSet("dsInsert")
			adpInsert.SelectCommand = cmdSelect
			adpInsert.Fill(dstInsert, "Insert")

			Dim cmbInsert As SqlCommandBuilder = New SqlCommandBuilder(adpInsert)
			Dim drNew As DataRow
			Dim intResult As Integer
			Dim blnNewRow As Boolean = False

			Using cndSTACondition
				If dstInsert.Tables(0).Rows.Count = 0 Then
					drNew = dstInsert.Tables(0).NewRow
					dstInsert.Tables(0).Rows.Add(drNew)
					blnNewRow = True
				Else
					drNew = dstInsert.Tables(0).Rows(0)
				End If

				' Nothing compares equal to "" in VB, so an unset Condition also stops the save,
				' and the row already added to the dataset is never sent.
				If mstrCondition <> "" Then
					drNew.Item("Condition") = mstrCondition
				Else
					mstrErrorMessage = "The property for string field Condition cannot be null."
					Return 0
				End If
				drNew.Item("Active") = mbytActive

				intResult = adpInsert.Update(dstInsert, "Insert")

				If intResult = 1 Then
					If blnNewRow Then
						Dim objCommand As SqlCommand = New SqlCommand
						objCommand.Connection = cndSTACondition
						objCommand.CommandText = "SELECT @@IDENTITY"
						mintConditionID = CInt(objCommand.ExecuteScalar)
					End If
				End If

			End Using

			Save = mintConditionID

			adpInsert = Nothing
			dstInsert = Nothing

			cndSTACondition.Close()

		Catch ex As Exception
			mstrErrorMessage = ex.Message
		Finally
			If cndSTACondition IsNot Nothing Then cndSTACondition.Dispose()
		End Try
	End Function

	''' <summary>
	''' Returns True only when exactly one row matches the current ID; otherwise the fields keep
	''' their values. Condition and Active are read with no NULL check, so a NULL in either one
	''' raises an exception that lands in ErrorMessage, and the method returns False.
	''' </summary>
	Public Function Retrieve() As Boolean
		Dim strSQL As String
		Retrieve = False
		Dim cndSTACondition As SqlConnection = Nothing
		Try
			cndSTACondition = New SqlConnection
			cndSTACondition.ConnectionString = mstrConnection
			cndSTACondition.Open()

			strSQL = "SELECT *" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_CONDITIONS" & vbNewLine
			strSQL &= " WHERE ConditionID = " & mintConditionID & vbNewLine

			Dim cmdSelect As SqlCommand = New SqlCommand(strSQL, cndSTACondition)
			Dim adpLookup As SqlDataAdapter = New SqlDataAdapter

			Dim dstLookup As DataSet = New DataSet("dsLookup")
			Dim drNew As DataRow

			adpLookup.SelectCommand = cmdSelect
			adpLookup.Fill(dstLookup, "Lookup")

			If dstLookup.Tables(0).Rows.Count = 1 Then
				drNew = dstLookup.Tables(0).Rows(0)
				mintConditionID = drNew.Item("ConditionID")
				mstrCondition = drNew.Item("Condition")
				mbytActive = drNew.Item("Active")
				Retrieve = True

			End If

			adpLookup = Nothing
			dstLookup = Nothing

			cndSTACondition.Close()

		Catch ex As Exception
			mstrErrorMessage = ex.Message
		Finally
			If cndSTACondition IsNot Nothing Then cndSTACondition.Dispose()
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
	Public Property ConditionID() As Integer
		Get
			ConditionID = mintConditionID
		End Get
		Set(ByVal Value As Integer)
			mintConditionID = Value
		End Set
	End Property
	Public Property Condition() As String
		Get
			Condition = mstrCondition
		End Get
		Set(ByVal Value As String)
			mstrCondition = Value
		End Set
	End Property
	Public Property Active() As Byte
		Get
			Active = mbytActive
		End Get
		Set(ByVal Value As Byte)
			mbytActive = Value
		End Set
	End Property

End Class
