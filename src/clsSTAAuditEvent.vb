' Reads, writes and deletes one row of PCSDBA.STA_AUDIT_TRAIL, chosen by the AuditTrailID field,
' through ADO.NET. The caller sets ConnectString and the value properties, then calls Save,
' Retrieve or Delete. Each of these opens its own connection, and Retrieve copies a row back into
' the same fields that Save writes out. Save inserts when no row has the current ID and updates
' otherwise, so the ID picks both the row and the operation. Errors raised after the connection
' opens are caught: the methods report them through their return value and leave the message in
' ErrorMessage.
Imports System.Data.SqlClient

Public Class clsSTAAuditEvent

    ''' <summary>
    ''' Every method opens a new connection from this string, so it must be set before the first
    ''' call.
    ''' </summary>
    Private mstrConnection As String
    ''' <summary>
    ''' When True, each caught exception message is also written to the console.
    ''' </summary>
    Private mblnTesting As Boolean
    ''' <summary>
    ''' Only written on failure and never reset by Save, Retrieve or Delete, so after a success it
    ''' can still hold an earlier failure's message.
    ''' </summary>
    Private mstrErrorMessage As String

    ''' <summary>
    ''' Selects the row in all three methods. Save replaces it with the identity value after
    ''' inserting a new row.
    ''' </summary>
    Private mintAuditTrailID As Integer
    Private mstrContractNumber As String
    Private mstrEventType As String
    Private mdtEventDate As DateTime
    Private mstrEventUserName As String
    Private mstrEventWinUserName As String
    Private mstrEventSource As String
    Private mstrOldValue As String
    Private mstrNewValue As String


    ''' <summary>
    ''' Returns the row's AuditTrailID on success, and 0 when a required field is empty or an
    ''' exception is caught. Example: with AuditTrailID 0 and no row 0, a new row is inserted and
    ''' its identity, say 57, is stored and returned. With AuditTrailID 42 and row 42 present, that
    ''' row is updated and 42 is returned.
    ''' </summary>
    Public Function Save() As Integer

        Dim intReturnValue As Integer = 0
        Dim strSql As String
        Dim objConn As New SqlConnection
        objConn.ConnectionString = mstrConnection
        ' The connection opens before the Try, here as in Retrieve and Delete, so a failure to
        ' open propagates to the caller instead of landing in ErrorMessage.
        objConn.Open()

        Try

            strSql = "SELECT *" & vbNewLine
            strSql = strSql & " FROM PCSDBA.STA_AUDIT_TRAIL" & vbNewLine
            strSql = strSql & " WHERE AuditTrailID = " & mintAuditTrailID & vbNewLine

            Dim objCommand As New SqlCommand(strSql, objConn)
            Dim objDA As New SqlDataAdapter
            Dim objDS As New DataSet("dsInsert")
            objDA.SelectCommand = objCommand
            objDA.Fill(objDS, "Insert")
            Dim objDR As DataRow
            ' The builder attaches to the adapter and generates the INSERT and UPDATE commands
            ' that Update uses at the end. Generating UPDATE requires the SELECT * to return the
            ' table's key column.
            Dim objCB As New SqlCommandBuilder(objDA)
            Dim cmdIdentity As SqlCommand
            Dim blnNewRow As Boolean = False

            ' Leaving this block, including through the early Returns below, disposes the
            ' connection.
            Using objConn
                ' No match means insert: an empty row is added and flagged so that the identity is
                ' read back after Update.
                If objDS.Tables(0).Rows.Count = 0 Then
                    objDR = objDS.Tables(0).NewRow
                    objDS.Tables(0).Rows.Add(objDR)
                    blnNewRow = True
                Else
                    objDR = objDS.Tables(0).Rows(0)
                End If

                ' The required text fields are checked in order. The first one that is empty or
                ' Nothing (VB compares Nothing as equal to "") stops the save with a message
                ' naming it and a return of 0, before anything is written to the database.
                If mstrContractNumber <> "" Then
                    objDR("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Return intReturnValue
                End If
                If mstrEventType <> "" Then
                    objDR("EventType") = mstrEventType
                Else
                    mstrErrorMessage = "The property for string field EventType cannot be null."
                    Return intReturnValue
                End If
                ' Nothing for a DateTime is its default value, so an EventDate that was never set
                ' is stored as NULL rather than as that minimum date.
                If mdtEventDate <> Nothing Then
                    objDR("EventDate") = mdtEventDate
                Else
                    objDR("EventDate") = DBNull.Value
                End If
                If mstrEventUserName <> "" Then
                    objDR("EventUserName") = mstrEventUserName
                Else
                    mstrErrorMessage = "The property for string field EventUserName cannot be null."
                    Return intReturnValue
                End If
                If mstrEventWinUserName <> "" Then
                    objDR("EventWinUserName") = mstrEventWinUserName
                Else
                    mstrErrorMessage = "The property for string field EventWinUserName cannot be null."
                    Return intReturnValue
                End If
                If mstrEventSource <> "" Then
                    objDR("EventSource") = mstrEventSource
                Else
                    mstrErrorMessage = "The property for string field EventSource cannot be null."
                    Return intReturnValue
                End If
                If mstrOldValue <> "" Then
                    objDR("OldValue") = mstrOldValue
                Else
                    mstrErrorMessage = "The property for string field OldValue cannot be null."
                    Return intReturnValue
                End If
                If mstrNewValue <> "" Then
                    objDR("NewValue") = mstrNewValue
                Else
                    mstrErrorMessage = "The property for string field NewValue cannot be null."
                    Return intReturnValue
                End If
                ' Update sends the one added or modified row through the generated command. The ID
                ' is refreshed only when exactly one row was written and it was an insert.
                Dim intCount As Integer = objDA.Update(objDS, "Insert")
                If intCount = 1 Then
                    If blnNewRow Then
                        cmdIdentity = New SqlCommand
                        cmdIdentity.Connection = objConn
                        ' @@IDENTITY is read on the same open connection, so it returns the last
                        ' identity generated in this session, which belongs to the row just
                        ' inserted.
                        cmdIdentity.CommandText = "SELECT @@IDENTITY"
                        mintAuditTrailID = CInt(cmdIdentity.ExecuteScalar())
                    End If
                End If
            End Using

            intReturnValue = mintAuditTrailID
            objDA = Nothing
            objDS = Nothing

        Catch objException As Exception
            mstrErrorMessage = objException.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try
        objConn.Close()
        Return intReturnValue

    End Function


    ''' <summary>
    ''' Loads the row for AuditTrailID and returns True only when exactly one row matches. On no
    ''' match, the fields keep their previous values. A NULL EventDate clears the date.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim blnFound As Boolean = False
        Dim strSql As String
        Dim objConn As New SqlConnection
        objConn.ConnectionString = mstrConnection
        objConn.Open()

        Try

            strSql = "SELECT *" & vbNewLine
            strSql = strSql & " FROM PCSDBA.STA_AUDIT_TRAIL" & vbNewLine
            strSql = strSql & " WHERE AuditTrailID = " & mintAuditTrailID & vbNewLine

            Dim objCommand As New SqlCommand(strSql, objConn)
            Dim objDA As New SqlDataAdapter
            Dim objDS As New DataSet("dsLookup")
            objDA.SelectCommand = objCommand
            objDA.Fill(objDS, "Lookup")
            If objDS.Tables(0).Rows.Count = 1 Then
                Dim objDR As DataRow = objDS.Tables(0).Rows(0)
                ' Each column is converted implicitly to its field's type. A NULL in any column
                ' other than EventDate cannot become a String, so it raises an exception that is
                ' caught below. Fields copied before it stay overwritten and the method returns
                ' False.
                mintAuditTrailID = objDR("AuditTrailID")
                mstrContractNumber = objDR("ContractNumber")
                mstrEventType = objDR("EventType")
                If Not objDR.IsNull("EventDate") Then
                    mdtEventDate = objDR("EventDate")
                Else
                    mdtEventDate = Nothing
                End If
                mstrEventUserName = objDR("EventUserName")
                mstrEventWinUserName = objDR("EventWinUserName")
                mstrEventSource = objDR("EventSource")
                mstrOldValue = objDR("OldValue")
                mstrNewValue = objDR("NewValue")
                blnFound = True
            End If
            objDA = Nothing
            objDS = Nothing

        Catch objException As Exception
            mstrErrorMessage = objException.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try
        objConn.Close()
        Return blnFound

    End Function


    ''' <summary>
    ''' Returns the number of rows removed, which is 0 both when no row matches and when an
    ''' exception is caught. The fields keep their values.
    ''' </summary>
    Public Function Delete() As Integer

        Dim intReturnValue As Integer = 0
        Dim strSql As String
        Dim objConn As New SqlConnection
        objConn.ConnectionString = mstrConnection
        objConn.Open()

        Try

            strSql = "DELETE" & vbNewLine
            strSql = strSql & " FROM PCSDBA.STA_AUDIT_TRAIL" & vbNewLine
            strSql = strSql & " WHERE AuditTrailID = " & mintAuditTrailID & vbNewLine

            Dim objCommand As New SqlCommand(strSql, objConn)
            intReturnValue = objCommand.ExecuteNonQuery()

        Catch objException As Exception
            mstrErrorMessage = objException.Message
            If mblnTesting Then Console.WriteLine(mstrErrorMessage)
        End Try
        objConn.Close()
        Return intReturnValue

    End Function

    Public Property ConnectString() As String
        Get
            Return mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
        End Set
    End Property

    Public Property Testing() As Boolean
        Get
            Return mblnTesting
        End Get
        Set(ByVal Value As Boolean)
            mblnTesting = Value
        End Set
    End Property

    ''' <summary>
    ''' None of the methods clear the message, so setting it to empty before a call ties any later
    ''' message to that call.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property

    Public Property AuditTrailID() As Integer
        Get
            Return mintAuditTrailID
        End Get
        Set(ByVal Value As Integer)
            mintAuditTrailID = Value
        End Set
    End Property

    Public Property ContractNumber() As String
        Get
            Return mstrContractNumber
        End Get
        Set(ByVal Value As String)
            mstrContractNumber = Value
        End Set
    End Property

    Public Property EventType() As String
        Get
            Return mstrEventType
        End Get
        Set(ByVal Value As String)
            mstrEventType = Value
        End Set
    End Property

    Public Property EventDate() As DateTime
        Get
            Return mdtEventDate
        End Get
        Set(ByVal Value As DateTime)
            mdtEventDate = Value
        End Set
    End Property

    Public Property EventUserName() As String
        Get
            Return mstrEventUserName
        End Get
        Set(ByVal Value As String)
            mstrEventUserName = Value
        End Set
    End Property

    Public Property EventWinUserName() As String
        Get
            Return mstrEventWinUserName
        End Get
        Set(ByVal Value As String)
            mstrEventWinUserName = Value
        End Set
    End Property

    Public Property EventSource() As String
        Get
            Return mstrEventSource
        End Get
        Set(ByVal Value As String)
            mstrEventSource = Value
        End Set
    End Property

    Public Property OldValue() As String
        Get
            Return mstrOldValue
        End Get
        Set(ByVal Value As String)
            mstrOldValue = Value
        End Set
    End Property

    Public Property NewValue() As String
        Get
            Return mstrNewValue
        End Get
        Set(ByVal Value As String)
            mstrNewValue = Value
        End Set
    End Property

End Class
