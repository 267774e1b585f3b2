' Maps one row of PCSDBA.STA_CONTRACTSTATUSES, holding an ID, a code and a description, onto
' private fields behind plain properties. A row can be loaded by ContractStatusID through Retrieve
' or by ContractStatusCode through RetrieveFromCode, and Save inserts or updates it by ID. Each
' method opens and disposes its own connection. No method lets an exception escape: the message
' goes to ErrorMessage, which no method clears, and the method returns False or 0.
Imports System.Data.SqlClient

Public Class clsSTAContractStatus
    Private mstrConnection As String
    Private mstrErrorMessage As String
    Private mintContractStatusID As Integer
    Private mstrContractStatusCode As String
    Private mstrContractStatus As String

    ''' <summary>
    ''' Looks up the status by mstrContractStatusCode. When exactly one row matches, it fills in the
    ''' ID and description; with zero or several matches it returns False and leaves both fields
    ''' unchanged.
    ''' </summary>
    Public Function RetrieveFromCode() As Boolean
        Dim blnFound As Boolean = False
        Try
            Dim strSQL As String
            Using myConnection As New SqlConnection
            myConnection.ConnectionString = mstrConnection
            myConnection.Open()
            strSQL = "SELECT *" & vbNewLine

            strSQL += " FROM PCSDBA.STA_CONTRACTSTATUSES" & vbNewLine
            strSQL += " WHERE ContractStatusCode = @ContractStatusCode" & vbNewLine

            Dim SqlCommand1 As New SqlCommand(strSQL, myConnection)
            ' If() substitutes an empty string for an unset code, so the parameter always carries
            ' a value and the query simply matches no row.
            SqlCommand1.Parameters.AddWithValue("@ContractStatusCode", If(mstrContractStatusCode, ""))
            Dim SqlDataAdapter1 As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            SqlDataAdapter1.SelectCommand = SqlCommand1
            SqlDataAdapter1.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim myRow As DataRow
                myRow = dsLookup.Tables(0).Rows(0)
                mintContractStatusID = myRow("ContractStatusID")
                mstrContractStatus = myRow("ContractStatus")
                blnFound = True
            End If
            SqlDataAdapter1 = Nothing
            dsLookup = Nothing
            myConnection.Close()
            End Using

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        Return blnFound
    End Function

    ''' <summary>
    ''' Inserts or updates by mintContractStatusID and returns the row's ID, or 0 when a required
    ''' field is missing or any step throws. An ID with no matching row, such as 0, leads to an
    ''' insert.
    ''' </summary>
    Public Function Save() As Integer
        Dim intNewID As Integer = 0
        Try
            Dim strSQL As String
            Dim myConnection As New SqlConnection
            myConnection.ConnectionString = mstrConnection
            myConnection.Open()
            Using SqlConnection1 As SqlConnection = myConnection

            strSQL = "SELECT *" & vbNewLine

            strSQL += " FROM PCSDBA.STA_CONTRACTSTATUSES" & vbNewLine
            strSQL += " WHERE ContractStatusID = @ContractStatusID" & vbNewLine

            Dim SqlCommand1 As New SqlCommand(strSQL, myConnection)
            SqlCommand1.Parameters.AddWithValue("@ContractStatusID", mintContractStatusID)
            Dim SqlDataAdapter1 As New SqlDataAdapter
            Dim dsInsert As New DataSet("dsInsert")
            SqlDataAdapter1.SelectCommand = SqlCommand1
            SqlDataAdapter1.Fill(dsInsert, "Insert")
            Dim myRow As DataRow
            ' Creating the builder attaches generated INSERT and UPDATE commands to the adapter,
            ' which Update needs even though cb is not used again.
            Dim cb As New SqlCommandBuilder(SqlDataAdapter1)

            Dim blnNewRow As Boolean = False
                If dsInsert.Tables(0).Rows.Count = 0 Then
                    myRow = dsInsert.Tables(0).NewRow
                    dsInsert.Tables(0).Rows.Add(myRow)
                    blnNewRow = True
                Else
                    myRow = dsInsert.Tables(0).Rows(0)
                End If

                ' Both strings are required and checked in this order, so when both are missing
                ' the message names only ContractStatusCode. Either exit returns 0 before Update,
                ' so nothing is written.
                If mstrContractStatusCode <> "" Then
                    myRow("ContractStatusCode") = mstrContractStatusCode
                Else
                    mstrErrorMessage = "The property for string field ContractStatusCode cannot be null."
                    Exit Function
                End If

                If mstrContractStatus <> "" Then
                    myRow("ContractStatus") = mstrContractStatus
                Else
                    mstrErrorMessage = "The property for string field ContractStatus cannot be null."
                    Exit Function
                End If

                Dim intInsertCount As Integer = SqlDataAdapter1.Update(dsInsert, "Insert")
                If intInsertCount = 1 Then
                    If blnNewRow Then
                        Dim SqlCommand2 As New SqlCommand
                        SqlCommand2.Connection = myConnection
                        ' Runs on the same connection as the insert so that @@IDENTITY reports the
                        ' identity from this session.
                        SqlCommand2.CommandText = "SELECT @@IDENTITY"
                        mintContractStatusID = SqlCommand2.ExecuteScalar()
                    End If
                End If
            ' After an update this is the caller's ID unchanged.
            intNewID = mintContractStatusID
            SqlDataAdapter1 = Nothing
            dsInsert = Nothing
            myConnection.Close()
            End Using

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        Return intNewID
    End Function

    ''' <summary>
    ''' Loads all three columns for mintContractStatusID and returns True only for exactly one
    ''' matching row. The code and description are converted without NULL checks, so a NULL in
    ''' either throws and ends as a False result.
    ''' </summary>
    Public Function Retrieve() As Boolean
        Dim blnFound As Boolean = False
        Try
            Dim strSQL As String
            Using myConnection As New SqlConnection
            myConnection.ConnectionString = mstrConnection
            myConnection.Open()
            strSQL = "SELECT *" & vbNewLine

            strSQL += " FROM PCSDBA.STA_CONTRACTSTATUSES" & vbNewLine
            strSQL += " WHERE ContractStatusID = @ContractStatusID" & vbNewLine

            Dim SqlCommand1 As New SqlCommand(strSQL, myConnection)
            SqlCommand1.Parameters.AddWithValue("@ContractStatusID", mintContractStatusID)
            Dim SqlDataAdapter1 As New SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            SqlDataAdapter1.SelectCommand = SqlCommand1
            SqlDataAdapter1.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count = 1 Then
                Dim myRow As DataRow
                myRow = dsLookup.Tables(0).Rows(0)
                mintContractStatusID = myRow("ContractStatusID")
                mstrContractStatusCode = myRow("ContractStatusCode")
                mstrContractStatus = myRow("ContractStatus")
                blnFound = True
            End If
            SqlDataAdapter1 = Nothing
            dsLookup = Nothing
            myConnection.Close()
            End Using

        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
        Return blnFound
    End Function

    ''' <summary>
    ''' Must be set before any data method, each of which opens a new connection from it.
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
    ''' No data method clears this, so a stale message can remain after a later successful call.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ErrorMessage = mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property

    Public Property ContractStatusID() As Integer
        Get
            ContractStatusID = mintContractStatusID
        End Get
        Set(ByVal Value As Integer)
            mintContractStatusID = Value
        End Set
    End Property

    Public Property ContractStatusCode() As String
        Get
            ContractStatusCode = mstrContractStatusCode
        End Get
        Set(ByVal Value As String)
            mstrContractStatusCode = Value
        End Set
    End Property

    Public Property ContractStatus() As String
        Get
            ContractStatus = mstrContractStatus
        End Get
        Set(ByVal Value As String)
            mstrContractStatus = Value
        End Set
    End Property

End Class
