' Mirrors one row of PCSDBA.STA_PROD_TYPE_SPECIE, matched on Code, through the Code, Description
' and Active fields. A caller sets ConnectString and Code, then calls Retrieve to load the row,
' Save to insert or update it, or Delete to remove it. Each call opens and closes its own
' connection. Exceptions are caught into ErrorMessage, which no call clears, so the return value
' is what signals success.
Option Strict Off
Option Explicit On
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Public Class clsSTAProdTypeSpecie


#Region " Class Data "

	Private mstrConnection As String
	Private mblnTesting As Boolean
	Private mstrErrorMessage As String
	Private mstrCode As String
	Private mstrDescription As String
	Private mbytActive As Byte

#End Region

#Region " Public Methods "

	''' <summary>
	''' Returns the saved Code, or an empty string when a required field is empty or an exception is
	''' caught. The connection opens before the Try, so a failed Open reaches the caller instead of
	''' ErrorMessage.
	''' </summary>
	Public Function Save() As String

		Dim strReturn As String = ""
		Dim strSQL As String
		Dim cnnDB As SqlConnection = New SqlConnection
		cnnDB.ConnectionString = mstrConnection
		cnnDB.Open()

		Try

			strSQL = "SELECT " & "*" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_PROD_TYPE_SPECIE" & vbNewLine
			strSQL &= " WHERE Code = @Code" & vbNewLine

			Dim cmdSelect As New SqlCommand(strSQL, cnnDB)
			cmdSelect.Parameters.AddWithValue("@Code", If(mstrCode, ""))
			Dim adpCommand As New SqlDataAdapter

			Dim dsData As New DataSet("dsInsert")
			adpCommand.SelectCommand = cmdSelect
			adpCommand.Fill(dsData, "Insert")
			Dim rowData As DataRow
			' The builder derives the INSERT and UPDATE that Update runs from this SELECT.
			Dim cmbCBuilder As New SqlCommandBuilder(adpCommand)
			Dim intResult As Integer

			' Ending this block, early Returns included, disposes the connection.
			Using cnnDB
				' No match means insert, else the fetched row is updated in place; Code is written
				' only on insert, where it is required.
				If dsData.Tables(0).Rows.Count = 0 Then
					rowData = dsData.Tables(0).NewRow
					dsData.Tables(0).Rows.Add(rowData)
					' Nothing compares equal to an empty string here, so both are rejected and the
					' added row is never sent to the database.
					If mstrCode <> "" Then
						rowData("Code") = mstrCode
					Else
						mstrErrorMessage = "The property for string field Code cannot be null."
						Return strReturn
					End If
				Else
					rowData = dsData.Tables(0).Rows(0)
				End If
				' Description is required on insert and update alike; an empty one returns before
				' Update, so nothing is written.
				If mstrDescription <> "" Then
					rowData("Description") = mstrDescription
				Else
					mstrErrorMessage = "The property for string field Description cannot be null."
					Return strReturn
				End If
				rowData("Active") = mbytActive
				intResult = adpCommand.Update(dsData, "Insert")
			End Using

			strReturn = mstrCode

			adpCommand = Nothing
			dsData = Nothing

		Catch ex As Exception

			mstrErrorMessage = ex.Message

			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If

		End Try

		cnnDB.Close()
		Return strReturn

    End Function

	''' <summary>
	''' True only when exactly one row matches Code; no match or several leave the fields as they
	''' were. A NULL column fails the late conversion, is caught into ErrorMessage and returns
	''' False, with the fields read before it already overwritten.
	''' </summary>
	Public Function Retrieve() As Boolean

		Dim strSQL As String
		Dim blnFound As Boolean = False
		Dim cnnDB As SqlConnection = New SqlConnection
		cnnDB.ConnectionString = mstrConnection
		cnnDB.Open()

		Try

			strSQL = "SELECT " & "*" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_PROD_TYPE_SPECIE" & vbNewLine
			strSQL &= " WHERE Code = @Code" & vbNewLine

			Dim cmdSelect As New SqlCommand(strSQL, cnnDB)
			cmdSelect.Parameters.AddWithValue("@Code", If(mstrCode, ""))
			Dim adpCommand As New SqlDataAdapter
			Dim dsData As New DataSet("dsLookup")
			adpCommand.SelectCommand = cmdSelect
			adpCommand.Fill(dsData, "Lookup")

			If dsData.Tables(0).Rows.Count = 1 Then

				With dsData.Tables(0).Rows(0)

					mstrCode = .Item("Code")
					mstrDescription = .Item("Description")
					mbytActive = .Item("Active")

					blnFound = True

				End With

			End If

			adpCommand = Nothing
			dsData = Nothing

		Catch ex As Exception

			mstrErrorMessage = ex.Message

			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If

		End Try

		cnnDB.Close()
		Return blnFound

    End Function

    ''' <summary>
    ''' Returns the rows deleted, which is 0 both when no row has this Code and when an exception is
    ''' caught into ErrorMessage.
    ''' </summary>
    Public Function Delete() As Integer

        Dim intResult As Integer
        Dim strSQL As String
        Dim cnnDB As SqlConnection = New SqlConnection
        cnnDB.ConnectionString = mstrConnection
        cnnDB.Open()

        Try

            strSQL = "DELETE" & vbNewLine
            strSQL &= " FROM PCSDBA.STA_PROD_TYPE_SPECIE" & vbNewLine
            strSQL &= " WHERE Code = @Code" & vbNewLine

            Dim cmdSelect As New SqlCommand(strSQL, cnnDB)
            cmdSelect.Parameters.AddWithValue("@Code", If(mstrCode, ""))
            intResult = cmdSelect.ExecuteNonQuery

        Catch ex As Exception

            mstrErrorMessage = ex.Message

            If mblnTesting Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        cnnDB.Close()
        Return intResult

    End Function

#End Region

#Region " Class Properties "

	''' <summary>
	''' Needed before any call, as each method builds a new connection from it.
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
	''' When True, caught exception messages are also written to the console.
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


	Public Property Code() As String
		Get
			Code = mstrCode
		End Get
		Set(ByVal Value As String)
			mstrCode = Value
		End Set
	End Property

	Public Property Description() As String
		Get
			Description = mstrDescription
		End Get
		Set(ByVal Value As String)
			mstrDescription = Value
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

#End Region

End Class
