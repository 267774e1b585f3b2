' Keeps one usage row per object in dbo.Audit_ObjectUse, identified by the combination of
' ObjectType, ObjectName and ObjectUser. The caller sets those three properties as the key.
' Retrieve then loads Usage and LastUpdated, Save inserts the row or updates the one with that
' key, and Delete removes it. All queries pass the key as parameters, with a Nothing property sent
' as an empty string. Each method opens its own connection from ConnectString, and failures are
' reported through ErrorMessage and a False or 0 result rather than by throwing.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic
Public Class clsSTAObjectAuditUse
	Private mstrConnection As String
	Private mintMaintainerID As Integer
	Private mblnTesting As Boolean
	Private mstrErrorMessage As String
	Private mstrObjectType As String
	Private mstrObjectName As String
	Private mstrObjectUser As String
	Private mlngUsage As Long
	Private mdtLastUpdated As Date
	
	''' <summary>
	''' Returns True only when the adapter's update affects exactly one row. Because the key columns
	''' are both the lookup and the values written back, an existing row is updated in place and a
	''' missing one is inserted with that key. Usage is written as set, so a caller counting uses
	''' must Retrieve, add to Usage and then Save; for example, 4 read back becomes 5 saved.
	''' </summary>
	Function Save() As Boolean
		Dim strSQL As String
		Dim objConnection As SqlConnection
		Dim objDA As SqlDataAdapter
		Dim objCmd As SqlCommand
		Dim intRowCount As Integer
		Dim objDS As DataSet
		Dim objDR As DataRow
		Dim objCB As SqlCommandBuilder
		
		Save = False
		
		objConnection = New SqlConnection
		objConnection.ConnectionString = mstrConnection
		objConnection.Open()
		
		Try
			strSQL = "SELECT *" & vbNewLine
			strSQL = strSQL & " FROM dbo.Audit_ObjectUse" & vbNewLine
			strSQL = strSQL & " WHERE ObjectType = @ObjectType" & vbNewLine
			strSQL = strSQL & " AND ObjectName = @ObjectName" & vbNewLine
			strSQL = strSQL & " AND ObjectUser = @ObjectUser"
			
			objCmd = New SqlCommand(strSQL, objConnection)
			' Nothing key properties become empty strings here, so the lookup finds no row, and
			' the check further down then rejects the Save.
			objCmd.Parameters.AddWithValue("@ObjectType", If(mstrObjectType, ""))
			objCmd.Parameters.AddWithValue("@ObjectName", If(mstrObjectName, ""))
			objCmd.Parameters.AddWithValue("@ObjectUser", If(mstrObjectUser, ""))
			objDA = New SqlDataAdapter
			objDS = New DataSet("dsInsert")
			objDA.SelectCommand = objCmd
			objDA.Fill(objDS, "Insert")
			
			objCB = New SqlCommandBuilder(objDA)
			
			Using objConnection
				If objDS.Tables(0).Rows.Count = 0 Then
					objDR = objDS.Tables(0).NewRow
					objDS.Tables(0).Rows.Add(objDR)
				Else
					objDR = objDS.Tables(0).Rows(0)
				End If
				
				' All three key strings are required and checked in order; the first empty or
				' Nothing one ends the call with False before anything is written.
				If mstrObjectType <> "" Then
					objDR.Item("ObjectType") = mstrObjectType
				Else
					mstrErrorMessage = "The property for string field ObjectType cannot be null."
					Save = False
					Exit Function
				End If
				If mstrObjectName <> "" Then
					objDR.Item("ObjectName") = mstrObjectName
				Else
					mstrErrorMessage = "The property for string field ObjectName cannot be null."
					Save = False
					Exit Function
				End If
				If mstrObjectUser <> "" Then
					objDR.Item("ObjectUser") = mstrObjectUser
				Else
					mstrErrorMessage = "The property for string field ObjectUser cannot be null."
					Save = False
					Exit Function
				End If
				' Usage has no check, so 0 or a negative value is stored as given.
				objDR.Item("Usage") = mlngUsage
				' Unlike EventDate in the document audit class, an unset LastUpdated (the default
				' Date value) is rejected, so callers must set it before every Save.
				If mdtLastUpdated <> #12:00:00 AM# Then
					objDR.Item("LastUpdated") = mdtLastUpdated
				Else
					mstrErrorMessage = "The property for date field LastUpdated cannot be null."
					Save = False
					Exit Function
				End If
				
				intRowCount = objDA.Update(objDS, "Insert")
				If intRowCount = 1 Then
					Save = True
				End If
			End Using
			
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
	''' Returns True only when exactly one row has the current key. Every column is converted
	''' without a NULL check, so a NULL in any of them throws. That leaves the properties partly
	''' overwritten and returns False with the exception message in ErrorMessage.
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
			strSQL = strSQL & " FROM dbo.Audit_ObjectUse" & vbNewLine
			strSQL = strSQL & " WHERE ObjectType = @ObjectType" & vbNewLine
			strSQL = strSQL & " AND ObjectName = @ObjectName" & vbNewLine
			strSQL = strSQL & " AND ObjectUser = @ObjectUser"
			
			objCmd = New SqlCommand(strSQL, objConnection)
			objCmd.Parameters.AddWithValue("@ObjectType", If(mstrObjectType, ""))
			objCmd.Parameters.AddWithValue("@ObjectName", If(mstrObjectName, ""))
			objCmd.Parameters.AddWithValue("@ObjectUser", If(mstrObjectUser, ""))
			objDA = New SqlDataAdapter
			objDS = New DataSet("dsLookup")
			objDA.SelectCommand = objCmd
			objDA.Fill(objDS, "Lookup")
			If objDS.Tables(0).Rows.Count = 1 Then
				objDR = objDS.Tables(0).Rows(0)
				mstrObjectType = CStr(objDR.Item("ObjectType"))
				mstrObjectName = CStr(objDR.Item("ObjectName"))
				mstrObjectUser = CStr(objDR.Item("ObjectUser"))
				mlngUsage = CLng(objDR.Item("Usage"))
				mdtLastUpdated = CDate(objDR.Item("LastUpdated"))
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
	''' Returns the number of rows removed for the current key, or 0 when none matched or the
	''' command failed.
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
			strSQL = strSQL & " FROM dbo.Audit_ObjectUse" & vbNewLine
			strSQL = strSQL & " WHERE ObjectType = @ObjectType" & vbNewLine
			strSQL = strSQL & " AND ObjectName = @ObjectName" & vbNewLine
			strSQL = strSQL & " AND ObjectUser = @ObjectUser"
			
			objCmd = New SqlCommand(strSQL, objConnection)
			objCmd.Parameters.AddWithValue("@ObjectType", If(mstrObjectType, ""))
			objCmd.Parameters.AddWithValue("@ObjectName", If(mstrObjectName, ""))
			objCmd.Parameters.AddWithValue("@ObjectUser", If(mstrObjectUser, ""))
			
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
	
	Property MaintainerID() As Integer
		Get
			MaintainerID = mintMaintainerID
		End Get
		Set(ByVal Value As Integer)
			mintMaintainerID = Value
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
	''' Set on failure and not cleared on success.
	''' </summary>
	Property ErrorMessage() As String
		Get
			ErrorMessage = mstrErrorMessage
		End Get
		Set(ByVal Value As String)
			mstrErrorMessage = Value
		End Set
	End Property
	
	Property ObjectType() As String
		Get
			ObjectType = mstrObjectType
		End Get
		Set(ByVal Value As String)
			mstrObjectType = Value
		End Set
	End Property
	
	Property ObjectName() As String
		Get
			ObjectName = mstrObjectName
		End Get
		Set(ByVal Value As String)
			mstrObjectName = Value
		End Set
	End Property
	
	Property ObjectUser() As String
		Get
			ObjectUser = mstrObjectUser
		End Get
		Set(ByVal Value As String)
			mstrObjectUser = Value
		End Set
	End Property
	
	''' <summary>
	''' Stored as a 64-bit count; Save writes it unchanged.
	''' </summary>
	Property Usage() As Long
		Get
			Usage = mlngUsage
		End Get
		Set(ByVal Value As Long)
			mlngUsage = Value
		End Set
	End Property
	
	Property LastUpdated() As Date
		Get
			LastUpdated = mdtLastUpdated
		End Get
		Set(ByVal Value As Date)
			mdtLastUpdated = Value
		End Set
	End Property
	
End Class
