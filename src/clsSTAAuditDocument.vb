' Reads, writes and deletes one row of PCSDBA.STA_AUDIT_DOCS, keyed by the integer AuditDocsID
' that the caller sets before each call. Callers fill the properties, then call Save, which
' updates the row with that ID or inserts a new one and stores the new identity back into
' AuditDocsID. Retrieve copies a row into the properties, and Delete removes it. Every method
' opens its own connection from ConnectString, so ConnectString must be set first. Failures do not
' throw: they leave a message in ErrorMessage and show up as a 0 or False result, and Testing also
' echoes exception messages to the console.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic
Public Class clsSTAAuditDocument
	Private mstrConnection As String
	Private mblnTesting As Boolean
	Private mstrErrorMessage As String
	''' <summary>
	''' Key for all three operations; Save overwrites it with the new identity after an insert.
	''' </summary>
	Private mintAuditDocsID As Integer
	Private mstrContractNumber As String
	Private mstrDocumentNumber As String
	Private mstrEventType As String
	Private mdtEventDate As Date
	Private mstrEventUserName As String
	Private mstrEventWinUserName As String
	Private mstrEventSource As String
	Private mstrResult As String
	Private mstrError As String
	
	''' <summary>
	''' Returns the row's AuditDocsID on success and 0 when a required field is empty or an
	''' exception occurs. The row is found with the same key query as Retrieve, and the
	''' SqlCommandBuilder derives the insert or update command from that select, so whether Save
	''' inserts or updates depends only on whether the query found a row.
	''' </summary>
	Function Save() As Integer
		Dim strSQL As String
		Dim objConnection As SqlConnection
		Dim objDA As SqlDataAdapter
		Dim objCmd As SqlCommand
		Dim intRowCount As Integer
		Dim objDS As DataSet
		Dim objDR As DataRow
		Dim objCB As SqlCommandBuilder
		Dim blnNewRow As Boolean
		
		Save = 0
		
		objConnection = New SqlConnection
		objConnection.ConnectionString = mstrConnection
		objConnection.Open()
		
		Try
			strSQL = "SELECT *" & vbNewLine
			strSQL = strSQL & " FROM PCSDBA.STA_AUDIT_DOCS" & vbNewLine
			strSQL = strSQL & " WHERE AuditDocsID = " & mintAuditDocsID & vbNewLine
			
			objCmd = New SqlCommand(strSQL, objConnection)
			objDA = New SqlDataAdapter
			objDS = New DataSet("dsInsert")
			objDA.SelectCommand = objCmd
			objDA.Fill(objDS, "Insert")
			
			objCB = New SqlCommandBuilder(objDA)
			
			Using objConnection
				' No row for the current ID means an insert. For example, AuditDocsID 0 with no
				' such row adds a blank row and sets blnNewRow, and after the insert the identity
				' is read back, so a second Save of the same object updates that row instead of
				' adding another.
				If objDS.Tables(0).Rows.Count = 0 Then
					objDR = objDS.Tables(0).NewRow
					objDS.Tables(0).Rows.Add(objDR)
					blnNewRow = True
				Else
					objDR = objDS.Tables(0).Rows(0)
				End If
				
				' Required fields are checked in column order, and the first empty one ends the
				' call with 0 before anything is written. A Nothing string also fails, because VB
				' compares Nothing as equal to the empty string.
				If mstrContractNumber <> "" Then
					objDR.Item("ContractNumber") = mstrContractNumber
				Else
					mstrErrorMessage = "The property for string field ContractNumber cannot be null."
					Save = 0
					Exit Function
				End If
				If mstrDocumentNumber <> "" Then
					objDR.Item("DocumentNumber") = mstrDocumentNumber
				Else
					mstrErrorMessage = "The property for string field DocumentNumber cannot be null."
					Save = 0
					Exit Function
				End If
				If mstrEventType <> "" Then
					objDR.Item("EventType") = mstrEventType
				Else
					mstrErrorMessage = "The property for string field EventType cannot be null."
					Save = 0
					Exit Function
				End If
				' #12:00:00 AM# is the default Date value, so an unset EventDate is stored as NULL
				' rather than as that date. Retrieve turns a NULL back into the same default, so a
				' load followed by a save keeps the column NULL.
				If mdtEventDate <> #12:00:00 AM# Then
					objDR.Item("EventDate") = mdtEventDate
				Else
					objDR.Item("EventDate") = System.DBNull.Value
				End If
				If mstrEventUserName <> "" Then
					objDR.Item("EventUserName") = mstrEventUserName
				Else
					mstrErrorMessage = "The property for string field EventUserName cannot be null."
					Save = 0
					Exit Function
				End If
				If mstrEventWinUserName <> "" Then
					objDR.Item("EventWinUserName") = mstrEventWinUserName
				Else
					mstrErrorMessage = "The property for string field EventWinUserName cannot be null."
					Save = 0
					Exit Function
				End If
				If mstrEventSource <> "" Then
					objDR.Item("EventSource") = mstrEventSource
				Else
					mstrErrorMessage = "The property for string field EventSource cannot be null."
					Save = 0
					Exit Function
				End If
				If mstrResult <> "" Then
					objDR.Item("Result") = mstrResult
				Else
					mstrErrorMessage = "The property for string field Result cannot be null."
					Save = 0
					Exit Function
				End If
				' Error is optional: empty or Nothing becomes NULL.
				If mstrError <> "" Then
					objDR.Item("Error") = mstrError
				Else
					objDR.Item("Error") = System.DBNull.Value
				End If
				
				' Update sends the single added or changed row and returns how many rows it
				' affected.
				intRowCount = objDA.Update(objDS, "Insert")
				If intRowCount = 1 Then
					' Only a newly inserted record needs its new identity read back. An
					' existing ID is kept as is.
					If blnNewRow Then
						objCmd = New SqlCommand
						objCmd.Connection = objConnection
						objCmd.CommandText = "SELECT @@IDENTITY"
						mintAuditDocsID = CInt(objCmd.ExecuteScalar())
					End If
				End If
			End Using
			
			' For an existing row this is the ID the caller set; for an insert it is the identity
			' just read back.
			Save = mintAuditDocsID
			objDA = Nothing
			objDS = Nothing
		Catch objException As Exception
			mstrErrorMessage = objException.Message
			If mblnTesting = True Then
				System.Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		
		objConnection.Close()
		
	End Function
	
	''' <summary>
	''' Returns True only when exactly one row matches AuditDocsID. With no match it returns False
	''' and leaves every property and ErrorMessage as they were.
	''' </summary>
	Function Retrieve() As Boolean
		Dim strSQL As String
		Dim objConnection As SqlConnection
		Dim objDA As SqlDataAdapter
		Dim objCmd As SqlCommand
		Dim intRowCount As Integer
		Dim objDS As DataSet
		Dim objDR As DataRow
		
		Retrieve = False
		
		objConnection = New SqlConnection
		objConnection.ConnectionString = mstrConnection
		objConnection.Open()
		
		Try
			strSQL = "SELECT *" & vbNewLine
			strSQL = strSQL & " FROM PCSDBA.STA_AUDIT_DOCS" & vbNewLine
			strSQL = strSQL & " WHERE AuditDocsID = " & mintAuditDocsID & vbNewLine
			
			objCmd = New SqlCommand(strSQL, objConnection)
			objDA = New SqlDataAdapter
			objDS = New DataSet("dsLookup")
			objDA.SelectCommand = objCmd
			objDA.Fill(objDS, "Lookup")
			If objDS.Tables(0).Rows.Count = 1 Then
				objDR = objDS.Tables(0).Rows(0)
				mintAuditDocsID = CInt(objDR.Item("AuditDocsID"))
				mstrContractNumber = CStr(objDR.Item("ContractNumber"))
				mstrDocumentNumber = CStr(objDR.Item("DocumentNumber"))
				mstrEventType = CStr(objDR.Item("EventType"))
				' A NULL EventDate or Error clears the field. A NULL in any other column makes CStr
				' throw and the load fail.
				If Not objDR.IsNull("EventDate") Then
					mdtEventDate = CDate(objDR.Item("EventDate"))
				Else
					mdtEventDate = Nothing
				End If
				mstrEventUserName = CStr(objDR.Item("EventUserName"))
				mstrEventWinUserName = CStr(objDR.Item("EventWinUserName"))
				mstrEventSource = CStr(objDR.Item("EventSource"))
				mstrResult = CStr(objDR.Item("Result"))
				If Not objDR.IsNull("Error") Then
					mstrError = CStr(objDR.Item("Error"))
				Else
					mstrError = Nothing
				End If
				Retrieve = True
			End If
			objDA = Nothing
			objDS = Nothing
		Catch objException As Exception
			mstrErrorMessage = objException.Message
			If mblnTesting = True Then
				System.Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		
		objConnection.Close()
		
	End Function
	
	''' <summary>
	''' Returns the number of rows removed, so 0 means either that no row had that ID or that the
	''' command failed. ErrorMessage tells these apart only if it was cleared before the call.
	''' </summary>
	Function Delete() As Integer
		Dim strSQL As String
		Dim objConnection As SqlConnection
		Dim objCmd As SqlCommand
		
		Delete = 0
		
		objConnection = New SqlConnection
		objConnection.ConnectionString = mstrConnection
		objConnection.Open()
		
		Try
			strSQL = "DELETE" & vbNewLine
			strSQL = strSQL & " FROM PCSDBA.STA_AUDIT_DOCS" & vbNewLine
			strSQL = strSQL & " WHERE AuditDocsID = " & mintAuditDocsID & vbNewLine
			
			objCmd = New SqlCommand(strSQL, objConnection)
			
			Delete = objCmd.ExecuteNonQuery()
			
		Catch objException As Exception
			mstrErrorMessage = objException.Message
			If mblnTesting = True Then
				System.Console.WriteLine(mstrErrorMessage)
			End If
		End Try
		
		objConnection.Close()
		
	End Function
	
	Property ConnectString() As String
		Get
			ConnectString = mstrConnection
		End Get
		Set(ByVal Value As String)
			mstrConnection = Value
		End Set
	End Property
	
	Property Testing() As Boolean
		Get
			Testing = mblnTesting
		End Get
		Set(ByVal Value As Boolean)
			mblnTesting = Value
		End Set
	End Property
	
	''' <summary>
	''' Holds the last failure message; no method clears it on success, so check the return value
	''' first.
	''' </summary>
	Property ErrorMessage() As String
		Get
			ErrorMessage = mstrErrorMessage
		End Get
		Set(ByVal Value As String)
			mstrErrorMessage = Value
		End Set
	End Property
	
	Property AuditDocsID() As Integer
		Get
			AuditDocsID = mintAuditDocsID
		End Get
		Set(ByVal Value As Integer)
			mintAuditDocsID = Value
		End Set
	End Property
	
	Property ContractNumber() As String
		Get
			ContractNumber = mstrContractNumber
		End Get
		Set(ByVal Value As String)
			mstrContractNumber = Value
		End Set
	End Property
	
	Property DocumentNumber() As String
		Get
			DocumentNumber = mstrDocumentNumber
		End Get
		Set(ByVal Value As String)
			mstrDocumentNumber = Value
		End Set
	End Property
	
	Property EventType() As String
		Get
			EventType = mstrEventType
		End Get
		Set(ByVal Value As String)
			mstrEventType = Value
		End Set
	End Property
	
	Property EventDate() As Date
		Get
			EventDate = mdtEventDate
		End Get
		Set(ByVal Value As Date)
			mdtEventDate = Value
		End Set
	End Property
	
	Property EventUserName() As String
		Get
			EventUserName = mstrEventUserName
		End Get
		Set(ByVal Value As String)
			mstrEventUserName = Value
		End Set
	End Property
	
	Property EventWinUserName() As String
		Get
			EventWinUserName = mstrEventWinUserName
		End Get
		Set(ByVal Value As String)
			mstrEventWinUserName = Value
		End Set
	End Property
	
	Property EventSource() As String
		Get
			EventSource = mstrEventSource
		End Get
		Set(ByVal Value As String)
			mstrEventSource = Value
		End Set
	End Property
	
	Property Result() As String
		Get
			Result = mstrResult
		End Get
		Set(ByVal Value As String)
			mstrResult = Value
		End Set
	End Property
	
	''' <summary>
	''' Maps to the Error column, which Save writes as NULL when this is empty.
	''' </summary>
	Property ErrorText() As String
		Get
			ErrorText = mstrError
		End Get
		Set(ByVal Value As String)
			mstrError = Value
		End Set
	End Property
	
End Class
