' Saves and loads one payment term row keyed by PaymentTermID, following the same steps as the
' payment record. Save selects by PaymentTermID and fills either the matching row or a new one
' from the properties. It writes the row through a SqlCommandBuilder, and after an insert it reads
' the new identity into PaymentTermID. Retrieve copies the matching row into the fields.
' ConnectString and PaymentTermID must be set before either call.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Holds one row of PCSDBA.STA_PAYMENTTERMS, keyed by the identity column PaymentTermID. Errors
''' go to ErrorMessage instead of being raised.
''' </summary>
Public Class clsZENTEZOPaymentTerm

    ' property variables
    Private mstrConnection As String
    Private mstrErrorMessage As String

    Private mintPaymentTermID As Integer
    Private mstrPaymentTermCode As String
    Private mstrPaymentTerm As String
    ''' <summary>
    ''' Save writes Active every time it gets past the required checks, so a term saved without
    ''' setting it is stored with 0.
    ''' </summary>
    Private mbytActive As Byte


    ''' <summary>
    ''' Returns the PaymentTermID of the saved row, or 0 when PaymentTermCode or PaymentTerm is
    ''' empty or unset, or when any step throws, with the reason in ErrorMessage. A PaymentTermID of
    ''' 0, or one that matches no row, is inserted as a new row and then replaced by that row's
    ''' identity.
    ''' </summary>
    Public Function Save() As Integer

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
        Dim lintPaymentTermID As Integer
        Dim blnNewRow As Boolean = False

        Try
            lcnnConnection = New SqlConnection
            lcnnConnection.ConnectionString = mstrConnection
            lcnnConnection.Open()

            lstrSQL = "SELECT *" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PAYMENTTERMS" & vbNewLine
            lstrSQL = lstrSQL & " WHERE PaymentTermID = " & mintPaymentTermID & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            ldaAdapter = New SqlDataAdapter
            ldsSave = New DataSet("dsInsert")
            ldaAdapter.SelectCommand = lcmdSQL
            ldaAdapter.Fill(ldsSave, "Insert")
            ' The builder generates the INSERT and UPDATE that Update uses from this SELECT, so it
            ' must follow the assignment of SelectCommand.
            lcbrSQL = New SqlCommandBuilder(ldaAdapter)

            Using lcnnConnection

                ' Add a line to the updatable dataset
                If ldsSave.Tables(0).Rows.Count = 0 Then
                    ' With no matching row, the new row is added in the Added state and Update
                    ' inserts it. Otherwise the fetched row is changed and Update issues an
                    ' UPDATE.
                    lrowUpdate = ldsSave.Tables(0).NewRow
                    ldsSave.Tables(0).Rows.Add(lrowUpdate)
                    blnNewRow = True
                Else
                    lrowUpdate = ldsSave.Tables(0).Rows(0)
                End If
                ' An unset string equals "" in VB, so both fail here. Returning leaves Save at 0,
                ' and the Using block disposes the connection without calling Update.
                If mstrPaymentTermCode <> "" Then
                    lrowUpdate.Item("PaymentTermCode") = mstrPaymentTermCode
                Else
                    mstrErrorMessage = "The property for string field PaymentTermCode cannot be null."
                    Return Save
                End If
                If mstrPaymentTerm <> "" Then
                    lrowUpdate.Item("PaymentTerm") = mstrPaymentTerm
                Else
                    mstrErrorMessage = "The property for string field PaymentTerm cannot be null."
                    Return Save
                End If
                lrowUpdate.Item("Active") = mbytActive

                ' Write the updated record
                lintRecordsAffected = ldaAdapter.Update(ldsSave, "Insert")

                ' Get the new ID (if a new record was added)
                If lintRecordsAffected = 1 Then
                    ' Only an insert needs its key fetched. @@IDENTITY is read on the same open
                    ' connection that ran the INSERT, and CInt converts its decimal result.
                    If blnNewRow Then
                        lcmdIdentity = New SqlCommand
                        lcmdIdentity.Connection = lcnnConnection
                        lcmdIdentity.CommandText = "SELECT @@IDENTITY"
                        mintPaymentTermID = CInt(lcmdIdentity.ExecuteScalar())
                    End If
                End If
            End Using

            ' Return the value of the primary key and clean-up
            Save = mintPaymentTermID
            ldaAdapter = Nothing
            ldsSave = Nothing
            lcnnConnection.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If lcnnConnection IsNot Nothing Then lcnnConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns True only when exactly one row matches PaymentTermID. No field is reset first, so
    ''' when nothing matches every field keeps whatever it held before.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim lstrSQL As String
        Dim lcnnConnection As SqlConnection
        Dim lcmdSQL As SqlCommand
        Dim ldaAdapter As SqlDataAdapter
        Dim ldsLookup As DataSet
        Dim lrowLookup As DataRow

        Try
            Retrieve = False
            lcnnConnection = New SqlConnection
            lcnnConnection.ConnectionString = mstrConnection
            lcnnConnection.Open()

            lstrSQL = "SELECT *" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PAYMENTTERMS" & vbNewLine
            lstrSQL = lstrSQL & " WHERE PaymentTermID = " & mintPaymentTermID & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            ldaAdapter = New SqlDataAdapter
            ldsLookup = New DataSet("dsLookup")
            ldaAdapter.SelectCommand = lcmdSQL
            ldaAdapter.Fill(ldsLookup, "Lookup")

            If ldsLookup.Tables(0).Rows.Count = 1 Then
                lrowLookup = ldsLookup.Tables(0).Rows(0)
                mintPaymentTermID = lrowLookup.Item("PaymentTermID")
                mstrPaymentTermCode = lrowLookup.Item("PaymentTermCode")
                mstrPaymentTerm = lrowLookup.Item("PaymentTerm")
                mbytActive = lrowLookup.Item("Active")
                Retrieve = True
            End If

            ' Clean-up
            ldaAdapter = Nothing
            ldsLookup = Nothing
            lcnnConnection.Close()

        Catch ex As Exception
            ' The exception is not rethrown, so the caller sees only False and this message.
            mstrErrorMessage = ex.Message
            If lcnnConnection IsNot Nothing Then lcnnConnection.Dispose()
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


    ''' <summary>
    ''' Save and Retrieve set this only on failure and never clear it.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ErrorMessage = mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property


    Public Property PaymentTermID() As Integer
        Get
            PaymentTermID = mintPaymentTermID
        End Get
        Set(ByVal Value As Integer)
            mintPaymentTermID = Value
        End Set
    End Property


    Public Property PaymentTermCode() As String
        Get
            PaymentTermCode = mstrPaymentTermCode
        End Get
        Set(ByVal Value As String)
            mstrPaymentTermCode = Value
        End Set
    End Property


    Public Property PaymentTerm() As String
        Get
            PaymentTerm = mstrPaymentTerm
        End Get
        Set(ByVal Value As String)
            mstrPaymentTerm = Value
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
