' Uses the same save and retrieve pattern for one row of PCSDBA.STA_COMPANYTYPES keyed by
' CompanyTypeID, and adds Delete, which removes the row with the current ID. Each method opens its
' connection from ConnectString before its Try block, so a failed Open raises to the caller
' instead of landing in ErrorMessage. Other exceptions are stored in ErrorMessage and, when
' Testing is True, also written to the console. Only CompanyType is required. The three other text
' columns are stored as NULL when empty, Active is stored as NULL when False, and Retrieve maps
' those NULLs back to Nothing and False.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Public Class clsSTACompanyType

	Private mstrConnection As String
	Private mintMaintainerID As Integer
	Private mblnTesting As Boolean
	Private mstrErrorMessage As String

	Private mintCompanyTypeID As Integer
	Private mstrCompanyType As String
	Private mstrLedger As String
	Private mstrKeyname As String
	Private mstrKeyvalue As String
	Private mblnActive As Boolean

	Public Sub New()
		'
	End Sub

	''' <summary>
	''' Returns the row's ID, or 0 when CompanyType is empty or an exception is caught. An ID of 0
	''' matches no row, so the save inserts and stores the new identity in CompanyTypeID. The select
	''' supplies the column layout from which SqlCommandBuilder builds the insert or update that
	''' Update uses.
	''' </summary>
	Public Function Save() As Integer
		Dim strSQL As String
		Dim cmdSTACompanyType As SqlCommand
		Dim cndSTACompanyType As SqlConnection = New SqlConnection
		cndSTACompanyType.ConnectionString = mstrConnection
		cndSTACompanyType.Open()
		Try
			strSQL = "SELECT *" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_COMPANYTYPES" & vbNewLine
			strSQL &= " WHERE CompanyTypeID = " & mintCompanyTypeID & vbNewLine

			Dim cmdSelect As SqlCommand = New SqlCommand(strSQL, cndSTACompanyType)
			Dim adpInsert As SqlDataAdapter = New SqlDataAdapter

			Dim dstInsert As DataSet = New DataSet("dsInsert")
			adpInsert.SelectCommand = cmdSelect
			adpInsert.Fill(dstInsert, "Insert")

			Dim cmbInsert As SqlCommandBuilder = New SqlCommandBuilder(adpInsert)
			Dim drNew As DataRow
			Dim intResult As Integer
			Dim blnNewRow As Boolean = False

			' Leaving this block disposes the connection, and that also covers the early Return
			' below, which skips the Close after End Try.
			Using cndSTACompanyType
				If dstInsert.Tables(0).Rows.Count = 0 Then
					drNew = dstInsert.Tables(0).NewRow
					dstInsert.Tables(0).Rows.Add(drNew)
					blnNewRow = True
				Else
					drNew = dstInsert.Tables(0).Rows(0)
				End If

				If mstrCompanyType <> "" Then
					drNew.Item("CompanyType") = mstrCompanyType
				Else
					mstrErrorMessage = "The property for string field CompanyType cannot be null."
					Return 0
				End If
				' Empty and Nothing both compare equal to "" in VB, so any of these three columns
				' left unset is stored as NULL rather than as an empty string.
				If mstrLedger <> "" Then
					drNew.Item("LEDGER") = mstrLedger
				Else
					drNew.Item("LEDGER") = DBNull.Value
				End If
				If mstrKeyname <> "" Then
					drNew.Item("KEYNAME") = mstrKeyname
				Else
					drNew.Item("KEYNAME") = DBNull.Value
				End If
				If mstrKeyvalue <> "" Then
					drNew.Item("KEYVALUE") = mstrKeyvalue
				Else
					drNew.Item("KEYVALUE") = DBNull.Value
				End If
				' CShort(True) is -1 and CShort(False) is 0, so only an inactive type takes the
				' NULL branch.
				If CShort(mblnActive) <> 0 Then
					drNew.Item("Active") = mblnActive
				Else
					drNew.Item("Active") = DBNull.Value
				End If

				intResult = adpInsert.Update(dstInsert, "Insert")

				' Only a one-row insert reads @@IDENTITY, on the same connection, to learn the new
				' key; an update keeps the ID it was given.
				If intResult = 1 Then
					If blnNewRow Then
						Dim objCommand As SqlCommand = New SqlCommand
						objCommand.Connection = cndSTACompanyType
						objCommand.CommandText = "SELECT @@IDENTITY"
						mintCompanyTypeID = CInt(objCommand.ExecuteScalar)
					End If
				End If

			End Using

			Save = mintCompanyTypeID

			adpInsert = Nothing
			dstInsert = Nothing

		Catch ex As Exception
			mstrErrorMessage = ex.Message
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		cndSTACompanyType.Close()

	End Function

	''' <summary>
	''' Copies the matching row into the fields and returns True only when exactly one row has the
	''' current ID; with no row the fields keep their earlier values. CompanyType is read without a
	''' NULL check, since Save never writes it empty.
	''' </summary>
	Public Function Retrieve() As Boolean
		Dim strSQL As String
		Retrieve = False
		Dim cndSTACompanyType As SqlConnection = New SqlConnection
		cndSTACompanyType.ConnectionString = mstrConnection
		cndSTACompanyType.Open()
		Try
			strSQL = "SELECT *" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_COMPANYTYPES" & vbNewLine
			strSQL &= " WHERE CompanyTypeID = " & mintCompanyTypeID & vbNewLine

			Dim cmdSelect As SqlCommand = New SqlCommand(strSQL, cndSTACompanyType)
			Dim adpLookup As SqlDataAdapter = New SqlDataAdapter

			Dim dstLookup As DataSet = New DataSet("dsLookup")
			Dim drNew As DataRow

			adpLookup.SelectCommand = cmdSelect
			adpLookup.Fill(dstLookup, "Lookup")

			If dstLookup.Tables(0).Rows.Count = 1 Then
				drNew = dstLookup.Tables(0).Rows(0)
				mintCompanyTypeID = drNew.Item("CompanyTypeID")
				mstrCompanyType = drNew.Item("CompanyType")
				If Not drNew.IsNull("LEDGER") Then
					mstrLedger = drNew.Item("LEDGER")
				Else
					mstrLedger = Nothing
				End If
				If Not drNew.IsNull("KEYNAME") Then
					mstrKeyname = drNew.Item("KEYNAME")
				Else
					mstrKeyname = Nothing
				End If
				If Not drNew.IsNull("KEYVALUE") Then
					mstrKeyvalue = drNew.Item("KEYVALUE")
				Else
					mstrKeyvalue = Nothing
				End If
				' A NULL Active is read as False, since Save stores an inactive type as NULL.
				If Not drNew.IsNull("Active") Then
					mblnActive = drNew.Item("Active")
				Else
					mblnActive = False
				End If
				Retrieve = True

			End If

			adpLookup = Nothing
			dstLookup = Nothing

		Catch ex As Exception
			mstrErrorMessage = ex.Message
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		cndSTACompanyType.Close()

	End Function

	''' <summary>
	''' Returns the number of rows deleted. That is 0 when no row had the current ID or when an
	''' exception was caught, and in either case the fields of this object are left as they were.
	''' </summary>
	Public Function Delete() As Integer
		Dim strSQL As String
		Dim cmdSTACompanyType As SqlCommand
		Delete = 0
		Dim cndSTACompanyType As SqlConnection = New SqlConnection
		cndSTACompanyType.ConnectionString = mstrConnection
		cndSTACompanyType.Open()
		Try
			strSQL = "DELETE" & vbNewLine
			strSQL &= " FROM PCSDBA.STA_COMPANYTYPES" & vbNewLine
			strSQL &= " WHERE CompanyTypeID = " & mintCompanyTypeID & vbNewLine

			cmdSTACompanyType = New SqlCommand(strSQL, cndSTACompanyType)
			Delete = cmdSTACompanyType.ExecuteNonQuery

		Catch ex As Exception
			mstrErrorMessage = ex.Message
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		cndSTACompanyType.Close()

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
    Public Property CompanyTypeID() As Integer
        Get
            CompanyTypeID = mintCompanyTypeID
        End Get
        Set(ByVal Value As Integer)
            mintCompanyTypeID = Value
        End Set
    End Property
    Public Property CompanyType() As String
        Get
            CompanyType = mstrCompanyType
        End Get
        Set(ByVal Value As String)
            mstrCompanyType = Value
        End Set
    End Property
    Public Property Ledger() As String
        Get
            Ledger = mstrLedger
        End Get
        Set(ByVal Value As String)
            mstrLedger = Value
        End Set
    End Property
    Public Property Keyname() As String
        Get
            Keyname = mstrKeyname
        End Get
        Set(ByVal Value As String)
            mstrKeyname = Value
        End Set
    End Property
    Public Property Keyvalue() As String
        Get
            Keyvalue = mstrKeyvalue
        End Get
        Set(ByVal Value As String)
            mstrKeyvalue = Value
        End Set
    End Property
    Public Property Active() As Boolean
        Get
            Active = mblnActive
        End Get
        Set(ByVal Value As Boolean)
            mblnActive = Value
        End Set
    End Property

End Class
