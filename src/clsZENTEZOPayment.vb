' Loads, saves and deletes one payment row through properties that mirror its columns, with
' ConnectString naming the database. Save reads the row matching PaymentID into a DataSet and
' copies the properties onto it, or onto a new row if none matched. A SqlCommandBuilder then
' writes that row back, and after an insert the new identity is read back into PaymentID. Retrieve
' copies a matching row into the fields and Delete removes it, both selecting by the current
' PaymentID, so ConnectString and PaymentID must be set before any of the three is called. Each
' method opens its own connection, and failures land in ErrorMessage instead of propagating.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Holds one row of PCSDBA.STA_PAYMENTS, keyed by PaymentID. Failures are not raised: they are
''' written to ErrorMessage and shown through the return value.
''' </summary>
Public Class clsZENTEZOPayment

    ' property variables
    Private mstrConnection As String
    Private mstrErrorMessage As String

    ''' <summary>
    ''' A PaymentID of 0 marks a record not yet saved. Save reads the new identity back whenever it
    ''' inserts a row.
    ''' </summary>
    Private mintPaymentID As Integer
    ''' <summary>
    ''' Zero, an empty string and an unset Date stand in for NULL. Save writes DBNull for the
    ''' optional columns when they hold these values, and Retrieve restores these values when the
    ''' column is NULL.
    ''' </summary>
    Private mstrContractNumber As String
    Private mstrInvoiceNumber As String
    Private mintCompanyID As Integer
    Private mstrCurrency As String
    Private mdblPaymentValue As Double
    Private mstrPaymentType As String
    Private mdtPaymentDate As Date
    Private mdtEntryDate As Date
    Private mstrCreditControlNotes As String
    Private mintAllocationNo As Integer
    Private mdtAllocationDate As Date


    ''' <summary>
    ''' Returns the saved PaymentID, or 0 when a required property is empty or any step throws;
    ''' ErrorMessage then says why. A PaymentID that matches no row takes the insert path. For
    ''' example, with PaymentID 57 and no row 57 in the table, a new row is inserted and the
    ''' returned value is its new identity rather than 57.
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
        Dim lintPaymentID As Integer
        Dim blnNewRow As Boolean = False

        Try
            lcnnConnection = New SqlConnection
            lcnnConnection.ConnectionString = mstrConnection
            lcnnConnection.Open()

            lstrSQL = "SELECT *" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PAYMENTS" & vbNewLine
            ' PaymentID is concatenated as a number. For a record not yet saved it is 0, so the
            ' row count below decides between insert and update.
            lstrSQL = lstrSQL & " WHERE PaymentID = " & mintPaymentID & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            ldaAdapter = New SqlDataAdapter
            ldsSave = New DataSet("dsInsert")
            ldaAdapter.SelectCommand = lcmdSQL
            ldaAdapter.Fill(ldsSave, "Insert")
            ' The builder derives the INSERT and UPDATE commands from this SELECT, so it must be
            ' created after the adapter has its SelectCommand. The Update call below uses the
            ' commands it generates.
            lcbrSQL = New SqlCommandBuilder(ldaAdapter)

            ' The connection is disposed when this block ends, including on the early returns for
            ' missing required values.
            Using lcnnConnection

                ' Add a line to the updatable dataset
                If ldsSave.Tables(0).Rows.Count = 0 Then
                    ' An empty result means insert: the new row is added in the Added state, so
                    ' Update issues an INSERT. An existing row is modified in place, so Update
                    ' issues an UPDATE.
                    lrowUpdate = ldsSave.Tables(0).NewRow
                    ldsSave.Tables(0).Rows.Add(lrowUpdate)
                    blnNewRow = True
                Else
                    lrowUpdate = ldsSave.Tables(0).Rows(0)
                End If
                ' VB treats Nothing as equal to "", so an unset string fails this check as well as
                ' an empty one. Each required field that fails ends Save here with the result
                ' still at its default of 0. The row has been changed in memory, but Update is
                ' never reached, so the table is untouched.
                If mstrContractNumber <> "" Then
                    lrowUpdate.Item("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Return Save
                End If
                If mstrInvoiceNumber <> "" Then
                    lrowUpdate.Item("InvoiceNumber") = mstrInvoiceNumber
                Else
                    lrowUpdate.Item("InvoiceNumber") = System.DBNull.Value
                End If
                ' CompanyID 0 is stored as NULL, and Retrieve turns NULL back into 0, so 0 cannot
                ' round-trip as a real value.
                If mintCompanyID <> 0 Then
                    lrowUpdate.Item("CompanyID") = mintCompanyID
                Else
                    lrowUpdate.Item("CompanyID") = System.DBNull.Value
                End If
                If mstrCurrency <> "" Then
                    lrowUpdate.Item("Currency") = mstrCurrency
                Else
                    mstrErrorMessage = "The property for string field Currency cannot be null."
                    Return Save
                End If
                ' PaymentValue has no check, so 0 is written as 0, not as NULL.
                lrowUpdate.Item("PaymentValue") = mdblPaymentValue
                If mstrPaymentType <> "" Then
                    lrowUpdate.Item("PaymentType") = mstrPaymentType
                Else
                    mstrErrorMessage = "The property for string field PaymentType cannot be null."
                    Return Save
                End If
                ' A Date that was never assigned equals Nothing, which is Date.MinValue, so an
                ' unset payment date is rejected here.
                If mdtPaymentDate <> Nothing Then
                    lrowUpdate.Item("PaymentDate") = mdtPaymentDate
                Else
                    mstrErrorMessage = "The property for date field PaymentDate cannot be null."
                    Return Save
                End If
                If mdtEntryDate <> Nothing Then
                    lrowUpdate.Item("EntryDate") = mdtEntryDate
                Else
                    mstrErrorMessage = "The property for date field EntryDate cannot be null."
                    Return Save
                End If
                If mstrCreditControlNotes <> "" Then
                    lrowUpdate.Item("CreditControlNotes") = mstrCreditControlNotes
                Else
                    lrowUpdate.Item("CreditControlNotes") = System.DBNull.Value
                End If
                If mintAllocationNo <> 0 Then
                    lrowUpdate.Item("AllocationNo") = mintAllocationNo
                Else
                    lrowUpdate.Item("AllocationNo") = System.DBNull.Value
                End If
                If mdtAllocationDate <> Nothing Then
                    lrowUpdate.Item("AllocationDate") = mdtAllocationDate
                Else
                    lrowUpdate.Item("AllocationDate") = System.DBNull.Value
                End If

                ' Write the updated record
                lintRecordsAffected = ldaAdapter.Update(ldsSave, "Insert")

                ' Get the new ID (if a new record was added)
                If lintRecordsAffected = 1 Then
                    ' Only an inserted row needs its key read back. @@IDENTITY is session-scoped,
                    ' so it runs on the same still-open connection that issued the INSERT.
                    If blnNewRow Then
                        lcmdIdentity = New SqlCommand
                        lcmdIdentity.Connection = lcnnConnection
                        lcmdIdentity.CommandText = "SELECT @@IDENTITY"
                        ' ExecuteScalar returns the identity as a decimal, and CInt converts it to
                        ' the Integer key.
                        mintPaymentID = CInt(lcmdIdentity.ExecuteScalar())
                    End If
                End If
            End Using

            ' Return the value of the primary key and clean-up
            Save = mintPaymentID
            ldaAdapter = Nothing
            ldsSave = Nothing
            lcnnConnection.Close()

        Catch ex As Exception
            ' Any exception, such as a failed Open or a constraint error from Update, leaves Save
            ' at 0 and stores only the exception's message.
            mstrErrorMessage = ex.Message
            If lcnnConnection IsNot Nothing Then lcnnConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns True only when exactly one row matches PaymentID and its values were copied. With no
    ''' match it returns False; the required fields keep their earlier values, while the nullable
    ''' ones were already cleared above.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim lstrSQL As String
        Dim lcnnConnection As SqlConnection
        Dim lcmdSQL As SqlCommand
        Dim ldaAdapter As SqlDataAdapter
        Dim ldsLookup As DataSet
        Dim lrowLookup As DataRow

        ' The nullable fields are reset so that a NULL in the row leaves them empty.
        mstrInvoiceNumber = Nothing
        mintCompanyID = 0
        mstrCreditControlNotes = Nothing
        mintAllocationNo = 0
        mdtAllocationDate = Nothing
        Try
            Retrieve = False
            lcnnConnection = New SqlConnection
            lcnnConnection.ConnectionString = mstrConnection
            lcnnConnection.Open()

            lstrSQL = "SELECT *" & vbNewLine
            lstrSQL = lstrSQL & " FROM PCSDBA.STA_PAYMENTS" & vbNewLine
            lstrSQL = lstrSQL & " WHERE PaymentID = " & mintPaymentID & vbNewLine

            lcmdSQL = New SqlCommand(lstrSQL, lcnnConnection)
            ldaAdapter = New SqlDataAdapter
            ldsLookup = New DataSet("dsLookup")
            ldaAdapter.SelectCommand = lcmdSQL
            ldaAdapter.Fill(ldsLookup, "Lookup")

            If ldsLookup.Tables(0).Rows.Count = 1 Then
                lrowLookup = ldsLookup.Tables(0).Rows(0)
                ' With Option Strict Off, each Item value is converted implicitly to the field's
                ' type.
                mintPaymentID = lrowLookup.Item("PaymentID")
                mstrContractNumber = lrowLookup.Item("ContractNumber")
                If Not lrowLookup.IsNull("InvoiceNumber") Then
                    mstrInvoiceNumber = lrowLookup.Item("InvoiceNumber")
                End If
                If Not lrowLookup.IsNull("CompanyID") Then
                    mintCompanyID = lrowLookup.Item("CompanyID")
                End If
                mstrCurrency = lrowLookup.Item("Currency")
                mdblPaymentValue = lrowLookup.Item("PaymentValue")
                mstrPaymentType = lrowLookup.Item("PaymentType")
                mdtPaymentDate = lrowLookup.Item("PaymentDate")
                mdtEntryDate = lrowLookup.Item("EntryDate")
                If Not lrowLookup.IsNull("CreditControlNotes") Then
                    mstrCreditControlNotes = lrowLookup.Item("CreditControlNotes")
                End If
                If Not lrowLookup.IsNull("AllocationNo") Then
                    mintAllocationNo = lrowLookup.Item("AllocationNo")
                End If
                If Not lrowLookup.IsNull("AllocationDate") Then
                    mdtAllocationDate = lrowLookup.Item("AllocationDate")
                End If
                Retrieve = True
            End If

            ' Clean-up
            ldaAdapter = Nothing
            ldsLookup = Nothing
            lcnnConnection.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If lcnnConnection IsNot Nothing Then lcnnConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns True once the DELETE has run, whether it removed one row or none, and False only
    ''' when opening or executing throws. PaymentID is left unchanged, so a later Save on this
    ''' object finds no row and inserts a new one.
    ''' </summary>
    Public Function Delete() As Boolean

        Dim lstrSQL As String
        Dim lcnnConnection As SqlConnection
        Dim lcmdSQL As SqlCommand
        Dim lcnnSQL As SqlConnection
        Dim ldsDelete As DataSet
        Dim lintRecordsAffected As Integer

        Try
            Delete = False
            lcnnConnection = New SqlConnection
            lcnnConnection.ConnectionString = mstrConnection
            lcnnConnection.Open()

            Using lcnnConnection
                lcmdSQL = New SqlCommand
                lcmdSQL.Connection = lcnnConnection

                lstrSQL = "DELETE " & vbNewLine
                lstrSQL = lstrSQL & " FROM PCSDBA.STA_PAYMENTS" & vbNewLine
                lstrSQL = lstrSQL & " WHERE PaymentID = " & mintPaymentID & vbNewLine

                ' Run the command
                lcmdSQL.CommandText = lstrSQL
                lcmdSQL.ExecuteNonQuery()
                Delete = True
            End Using

            ' Clean-up
            lcnnConnection.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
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
    ''' None of the methods clears this, so a message from an earlier failed call remains after a
    ''' later success until the caller resets it.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ErrorMessage = mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property


    ''' <summary>
    ''' Chooses the row that Save, Retrieve and Delete act on. Save replaces it with the new
    ''' identity after an insert.
    ''' </summary>
    Public Property PaymentID() As Integer
        Get
            PaymentID = mintPaymentID
        End Get
        Set(ByVal Value As Integer)
            mintPaymentID = Value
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


    Public Property CompanyID() As Integer
        Get
            CompanyID = mintCompanyID
        End Get
        Set(ByVal Value As Integer)
            mintCompanyID = Value
        End Set
    End Property


    Public Property Currency() As String
        Get
            Currency = mstrCurrency
        End Get
        Set(ByVal Value As String)
            mstrCurrency = Value
        End Set
    End Property


    Public Property PaymentValue() As Double
        Get
            PaymentValue = mdblPaymentValue
        End Get
        Set(ByVal Value As Double)
            mdblPaymentValue = Value
        End Set
    End Property


    Public Property PaymentType() As String
        Get
            PaymentType = mstrPaymentType
        End Get
        Set(ByVal Value As String)
            mstrPaymentType = Value
        End Set
    End Property


    Public Property PaymentDate() As Date
        Get
            PaymentDate = mdtPaymentDate
        End Get
        Set(ByVal Value As Date)
            mdtPaymentDate = Value
        End Set
    End Property


    Public Property EntryDate() As Date
        Get
            EntryDate = mdtEntryDate
        End Get
        Set(ByVal Value As Date)
            mdtEntryDate = Value
        End Set
    End Property


    Public Property CreditControlNotes() As String
        Get
            CreditControlNotes = mstrCreditControlNotes
        End Get
        Set(ByVal Value As String)
            mstrCreditControlNotes = Value
        End Set
    End Property


    Public Property AllocationNo() As Integer
        Get
            AllocationNo = mintAllocationNo
        End Get
        Set(ByVal Value As Integer)
            mintAllocationNo = Value
        End Set
    End Property


    Public Property AllocationDate() As Date
        Get
            AllocationDate = mdtAllocationDate
        End Get
        Set(ByVal Value As Date)
            mdtAllocationDate = Value
        End Set
    End Property

End Class
