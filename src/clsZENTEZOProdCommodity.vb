' Saves, loads and deletes one product commodity row identified by Code, which Save also returns.
' All three methods send Code as a SQL parameter. Each opens its connection before its Try block,
' so a failure to connect is raised to the caller, while later failures go to ErrorMessage and,
' when Testing is True, to the console. Save updates the row when Code matches and inserts one
' otherwise. Retrieve copies the matching row into the fields, turning a NULL LEDGER or ACCOUNT
' into an empty string.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Holds one row of PCSDBA.STA_PROD_COMMODITY, keyed by the string Code, which the caller
''' supplies. No identity value is read back.
''' </summary>
Public Class clsZENTEZOProdCommodity

    ' property variables
    Private mstrConnection As String
    ''' <summary>
    ''' When True, each Catch block also writes the error message to the console.
    ''' </summary>
    Private mblnTesting As Boolean
    Private mstrErrorMessage As String

    Private mstrCode As String
    Private mstrDescription As String
    Private mbytActive As Byte
    Private mstrLedger As String
    Private mstrAccount As String

    ''' <summary>
    ''' Returns Code on success, and "" when a required value is empty or any step inside the Try
    ''' throws. Code is checked and written only for a new row. An existing row keeps its key and
    ''' has Description, Active, LEDGER and ACCOUNT overwritten.
    ''' </summary>
    Public Function Save() As String

        Dim lstrSQL As String
        Dim lcnnConnection As SqlConnection
        Dim lcmdSQL As SqlCommand
        Dim ldaAdapter As SqlDataAdapter
        Dim lintRecordsAffected As Integer
        Dim ldsSave As DataSet
        Dim lcmdIdentity As SqlCommand
        Dim lcbrSQL As SqlCommandBuilder
        Dim lrowUpdate As DataRow
        Dim lcnnSQL As SqlConnection
        Dim lstrCode As String

        Save = ""
        lcnnConnection = New SqlConnection
        lcnnConnection.ConnectionString = mstrConnection
        lcnnConnection.Open()

        Try
            lstrSQL = "SELECT *" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            lstrSQL = lstrSQL & " WHERE Code = @Code" & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            ' An unset Code is sent as "", so the select still runs. If no row has that code, Save
            ' takes the insert path and then stops at the Code check below.
            lcmdSQL.Parameters.AddWithValue("@Code", If(mstrCode, ""))
            ldaAdapter = New SqlDataAdapter
            ldsSave = New DataSet("dsInsert")
            ldaAdapter.SelectCommand = lcmdSQL
            ldaAdapter.Fill(ldsSave, "Insert")
            ' The builder creates the INSERT and UPDATE commands from this SELECT for the Update
            ' call below.
            lcbrSQL = New SqlCommandBuilder(ldaAdapter)

            Using lcnnConnection

                ' Add a line to the updatable dataset
                If ldsSave.Tables(0).Rows.Count = 0 Then
                    ' The new row is already in the table when Code is checked. Returning here
                    ' leaves it unwritten because Update is never reached, and Save stays "".
                    lrowUpdate = ldsSave.Tables(0).NewRow
                    ldsSave.Tables(0).Rows.Add(lrowUpdate)
                    If mstrCode <> "" Then
                        lrowUpdate.Item("Code") = mstrCode
                    Else
                        mstrErrorMessage = "The property for string field Code cannot be null."
                        Return Save
                    End If
                Else
                    lrowUpdate = ldsSave.Tables(0).Rows(0)
                End If
                ' Description is required for inserts and updates alike; a Nothing string equals
                ' "" in VB and fails too.
                If mstrDescription <> "" Then
                    lrowUpdate.Item("Description") = mstrDescription
                Else
                    mstrErrorMessage = "The property for string field Description cannot be null."
                    Return Save
                End If
                lrowUpdate.Item("Active") = mbytActive
                ' An empty Ledger or Account is stored as NULL, which Retrieve turns back into "".
                If mstrLedger <> "" Then
                    lrowUpdate.Item("LEDGER") = mstrLedger
                Else
                    lrowUpdate.Item("LEDGER") = System.DBNull.Value
                End If
                If mstrAccount <> "" Then
                    lrowUpdate.Item("ACCOUNT") = mstrAccount
                Else
                    lrowUpdate.Item("ACCOUNT") = System.DBNull.Value
                End If

                ' Write the updated record
                lintRecordsAffected = ldaAdapter.Update(ldsSave, "Insert")

            End Using

            ' Return the value of the primary key and clean-up
            Save = mstrCode
            ldaAdapter = Nothing
            ldsSave = Nothing

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If
        End Try

        ' Close runs after the Try, whether or not Save failed.
        lcnnConnection.Close()

    End Function


    ''' <summary>
    ''' Returns True only when exactly one row matches Code. LEDGER and ACCOUNT are set to ""
    ''' when the column is NULL.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim lstrSQL As String
        Dim lcnnConnection As SqlConnection
        Dim lcmdSQL As SqlCommand
        Dim ldaAdapter As SqlDataAdapter
        Dim ldsLookup As DataSet
        Dim lrowLookup As DataRow

        ' Stays False unless a row is copied below; when no row matches, no field is changed.
        Retrieve = False

        lcnnConnection = New SqlConnection
        lcnnConnection.ConnectionString = mstrConnection
        lcnnConnection.Open()

        Try
            lstrSQL = "SELECT *" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            lstrSQL = lstrSQL & " WHERE Code = @Code" & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            lcmdSQL.Parameters.AddWithValue("@Code", If(mstrCode, ""))
            ldaAdapter = New SqlDataAdapter
            ldsLookup = New DataSet("dsLookup")
            ldaAdapter.SelectCommand = lcmdSQL
            ldaAdapter.Fill(ldsLookup, "Lookup")

            If ldsLookup.Tables(0).Rows.Count = 1 Then
                lrowLookup = ldsLookup.Tables(0).Rows(0)
                mstrCode = lrowLookup.Item("Code")
                mstrDescription = lrowLookup.Item("Description")
                mbytActive = lrowLookup.Item("Active")
                If Not lrowLookup.IsNull("LEDGER") Then
                    mstrLedger = lrowLookup.Item("LEDGER")
                Else
                    mstrLedger = ""
                End If
                If Not lrowLookup.IsNull("ACCOUNT") Then
                    mstrAccount = lrowLookup.Item("ACCOUNT")
                Else
                    mstrAccount = ""
                End If
                Retrieve = True
            End If

            ' Clean-up
            ldaAdapter = Nothing
            ldsLookup = Nothing

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If
        End Try

        lcnnConnection.Close()

    End Function


    ''' <summary>
    ''' Returns the count that ExecuteNonQuery reports, so 0 means either that no row had this Code
    ''' or that the command threw. Code itself stays set on the object.
    ''' </summary>
    Public Function Delete() As Integer

        Dim lstrSQL As String
        Dim lcnnConnection As SqlConnection
        Dim lcmdSQL As SqlCommand

        Delete = 0
        lcnnConnection = New SqlConnection
        lcnnConnection.ConnectionString = mstrConnection
        lcnnConnection.Open()

        Try
            lstrSQL = "DELETE" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PROD_COMMODITY" & vbNewLine
            lstrSQL = lstrSQL & " WHERE Code = @Code" & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            lcmdSQL.Parameters.AddWithValue("@Code", If(mstrCode, ""))
            Delete = lcmdSQL.ExecuteNonQuery()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If
        End Try

        lcnnConnection.Close()

    End Function


    Public Property ConnectString() As String
        Get
            ConnectString = mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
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


    ''' <summary>
    ''' Set only on failure and never cleared by the methods.
    ''' </summary>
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


    Public Property Ledger() As String
        Get
            Ledger = mstrLedger
        End Get
        Set(ByVal Value As String)
            mstrLedger = Value
        End Set
    End Property


    Public Property Account() As String
        Get
            Account = mstrAccount
        End Get
        Set(ByVal Value As String)
            mstrAccount = Value
        End Set
    End Property

End Class
