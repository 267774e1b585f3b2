' Reads, writes and deletes one row of PCSDBA.STA_INVOICES through a class whose private fields
' mirror the table's columns and are exposed by plain properties. Instance methods load the row
' into those fields by InvoiceID or InvoiceNumber, write the fields back through a command-builder
' update that inserts when no row matches, delete by InvoiceID, or take the next SFSI number from
' DSDBA.DOCUMENT_RANGES. ConnectString must be set first, and InvoiceID or InvoiceNumber chooses
' the row. Caught failures leave their text in ErrorMessage. Shared helpers take a logon object's
' connection string and chain these steps to create, check or remove an invoice.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Each instance holds one invoice row's values between calls. Numbers use 0, strings Nothing or
''' empty, and dates the Date default to mean "no value". Save turns each of these into NULL, and
''' the loaders turn NULL back into them.
''' </summary>
Public Class clsSTAInvoice
    ''' <summary>
    ''' Used by every instance method. The shared helpers ignore it and use the logon object's
    ''' ConnectString instead.
    ''' </summary>
    Private mstrConnection As String
    Private mblnTesting As Boolean ' used to control whether console messages are displayed

    ''' <summary>
    ''' Receives ex.Message from caught exceptions and Save's validation text. No method clears it,
    ''' so after a later success it can still hold an older error.
    ''' </summary>
    Private mstrErrorMessage As String 'local copy
    ''' <summary>
    ''' Row key. Retrieve, Save, Delete and the by-ID lookup all filter on it, and Save replaces it
    ''' with the new identity after an insert.
    ''' </summary>
    Private mintInvoiceID As Int32 'local copy
    ''' <summary>
    ''' Set to "SFSI" plus a sequence number by AssignDocumentNo. It is the key for the by-number
    ''' lookup, and Save refuses to write while it is empty.
    ''' </summary>
    Private mstrInvoiceNumber As String 'local copy
    Private mstrContractNumber As String 'local copy
    Private mstrContainerNumber As String 'local copy
    Private mintContainerID As Integer 'local copy
    Private mstrOrigin As String 'local copy
    Private mstrDestination As String 'local copy
    Private mstrVesselName As String 'local copy
    Private mintPaymentID As Integer 'local copy
    ''' <summary>
    ''' Date fields treat the Date default value as unset. Save compares against #12:00:00 AM#,
    ''' which is that same value, and stores NULL. The loaders assign Nothing for a NULL column,
    ''' which gives that default back.
    ''' </summary>
    Private mdtDateSupplierPaid As Date 'local copy
    Private mdblAmountSupplierPaid As Double 'local copy
    Private mdblValAsPercentOfSale As Double 'local copy
    Private mdblValAdditionalCharges As Double 'local copy
    Private mstrTxtAdditionalCharges As String 'local copy
    Private mdtLastChangeOfStatus As Date 'local copy
    Private mdtDatePaid As Date 'local copy
    Private mintTotalItems As Integer 'local copy
    Private mstrNotes As String 'local copy
    Private mdblSumOfReceivedContents As Double 'local copy
    Private mstrSalePer As String 'local copy
    Private mstrPacker As String 'local copy
    Private mstrAdjComments As String 'local copy
    Private mstrFDARegNo As String 'local copy
    Private mstrBasedOnInvoice As String 'local copy
    ''' <summary>
    ''' Byte flags are written as they are on every Save, never as NULL. Retrieve reads them without
    ''' a NULL check, and the lookup method does not read them.
    ''' </summary>
    Private mbytManuallyRaised As Byte 'local copy
    Private mstrCreditControlNotes As String 'local copy
    Private mbytEstimateApplied As Byte 'local copy
    Private mintBankID As Int32 'local copy

    ' new properties added 31.1.11

    Private mintAllocationNo As Integer
    ''' <summary>
    ''' Only Retrieve loads the allocation pair. It resets both before reading, so a NULL column
    ''' leaves them at 0 and the Date default.
    ''' </summary>
    Private mdtAllocationDate As Date

    ''' <summary>
    ''' Loads the invoice into the fields either by mintInvoiceID (blnByID True) or by
    ''' mstrInvoiceNumber. The result is True only when exactly one row matches. With no match or
    ''' several matches it stays False and the fields are untouched. An exception records its
    ''' message in ErrorMessage and also returns False.
    ''' </summary>
    Public Function RetrieveByInvoiceNoOrID(ByVal blnByID As Boolean) As Boolean
        Dim objConnection As SqlConnection
        Dim strSQL As String
        Dim objCommand As SqlCommand
        Dim objAdapter As SqlDataAdapter
        Dim objDataSet As DataSet
        Dim objRow As DataRow

        Try
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            objConnection.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbNewLine

            If blnByID Then
                ' The ID is an Int32 field, so it is concatenated into the SQL text. The string
                ' key goes through a parameter instead.
                strSQL = strSQL & " WHERE InvoiceID = " & mintInvoiceID
            Else
                strSQL = strSQL & " WHERE InvoiceNumber = @InvoiceNumber"
            End If

            objCommand = New SqlCommand(strSQL, objConnection)
            If Not blnByID Then
                ' A Nothing invoice number is sent as an empty string rather than as a null
                ' parameter value, so it simply matches no row.
                objCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))
            End If
            objAdapter = New SqlDataAdapter
            objDataSet = New DataSet("dsLookup")

            objAdapter.SelectCommand = objCommand
            objAdapter.Fill(objDataSet, "Lookup")
            ' Unlike Retrieve, this does not load InvoiceNumber, TotalItems,
            ' SumOfReceivedContents, the byte flags or the allocation fields. NULL columns clear
            ' their fields.
            If objDataSet.Tables(0).Rows.Count = 1 Then
                objRow = objDataSet.Tables(0).Rows(0)

                ' With Option Strict Off, each Object value from the row is converted implicitly
                ' to the field's type. The same holds in Retrieve and in Save's identity read.
                mintInvoiceID = objRow.Item("InvoiceID")
                If (objRow.IsNull("ContractNumber") = False) Then mstrContractNumber = objRow.Item("ContractNumber") Else mstrContractNumber = Nothing
                If (objRow.IsNull("ContainerNumber") = False) Then mstrContainerNumber = objRow.Item("ContainerNumber") Else mstrContainerNumber = Nothing
                If (objRow.IsNull("ContainerID") = False) Then mintContainerID = objRow.Item("ContainerID") Else mintContainerID = 0
                If (objRow.IsNull("Origin") = False) Then mstrOrigin = objRow.Item("Origin") Else mstrOrigin = Nothing
                If (objRow.IsNull("Destination") = False) Then mstrDestination = objRow.Item("Destination") Else mstrDestination = Nothing
                If (objRow.IsNull("VesselName") = False) Then mstrVesselName = objRow.Item("VesselName") Else mstrVesselName = Nothing
                If (objRow.IsNull("PaymentID") = False) Then mintPaymentID = objRow.Item("PaymentID") Else mintPaymentID = 0
                If (objRow.IsNull("DateSupplierPaid") = False) Then mdtDateSupplierPaid = objRow.Item("DateSupplierPaid") Else mdtDateSupplierPaid = Nothing
                If (objRow.IsNull("AmountSupplierPaid") = False) Then mdblAmountSupplierPaid = objRow.Item("AmountSupplierPaid") Else mdblAmountSupplierPaid = 0
                If (objRow.IsNull("ValAsPercentOfSale") = False) Then mdblValAsPercentOfSale = objRow.Item("ValAsPercentOfSale") Else mdblValAsPercentOfSale = 0
                If (objRow.IsNull("ValAdditionalCharges") = False) Then mdblValAdditionalCharges = objRow.Item("ValAdditionalCharges") Else mdblValAdditionalCharges = 0
                If (objRow.IsNull("TxtAdditionalCharges") = False) Then mstrTxtAdditionalCharges = objRow.Item("TxtAdditionalCharges") Else mstrTxtAdditionalCharges = Nothing
                If (objRow.IsNull("LastChangeOfStatus") = False) Then mdtLastChangeOfStatus = objRow.Item("LastChangeOfStatus") Else mdtLastChangeOfStatus = Nothing
                If (objRow.IsNull("DatePaid") = False) Then mdtDatePaid = objRow.Item("DatePaid") Else mdtDatePaid = Nothing
                If (objRow.IsNull("Notes") = False) Then mstrNotes = objRow.Item("Notes") Else mstrNotes = Nothing
                If (objRow.IsNull("SalePer") = False) Then mstrSalePer = objRow.Item("SalePer") Else mstrSalePer = Nothing
                If (objRow.IsNull("Packer") = False) Then mstrPacker = objRow.Item("Packer") Else mstrPacker = Nothing
                If (objRow.IsNull("AdjComments") = False) Then mstrAdjComments = objRow.Item("AdjComments") Else mstrAdjComments = Nothing
                If (objRow.IsNull("FDARegNo") = False) Then mstrFDARegNo = objRow.Item("FDARegNo") Else mstrFDARegNo = Nothing
                If (objRow.IsNull("BasedOnInvoice") = False) Then mstrBasedOnInvoice = objRow.Item("BasedOnInvoice") Else mstrBasedOnInvoice = Nothing
                If (objRow.IsNull("CreditControlNotes") = False) Then mstrCreditControlNotes = objRow.Item("CreditControlNotes") Else mstrCreditControlNotes = Nothing
                If (objRow.IsNull("BankID") = False) Then mintBankID = objRow.Item("BankID") Else mintBankID = 0

                ' Assigning the function name sets the return value. Reaching End Function without
                ' this leaves the Boolean default, False.
                RetrieveByInvoiceNoOrID = True
            End If
            objAdapter = Nothing
            objDataSet = Nothing
            objConnection.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.message
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reserves the next SFSI number inside a transaction. It reads DOCUMENT_NO_SEQ for label
    ''' 'SFSI', writes back that value plus one, commits, and stores "SFSI" and the new number in
    ''' mstrInvoiceNumber. It returns True only when the UPDATE changed exactly one row. Example: a
    ''' stored sequence of 41 gives 42, the row is set to 42, and InvoiceNumber becomes "SFSI42".
    ''' </summary>
    Public Function AssignDocumentNo() As Boolean

        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objAdapter As SqlDataAdapter
        Dim objDataSet As DataSet
        Dim objRow As DataRow
        Dim strSQL As String

        Dim objTransaction As SqlTransaction
        Dim intInvoiceNumber As Integer = 0
        Dim intAffected As Integer = 0
        Dim blnResult As Boolean = False

        Try
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            objConnection.Open()
            objTransaction = objConnection.BeginTransaction()

            ' first get the next sequence number

            strSQL = "SELECT DOCUMENT_NO_SEQ" & vbNewLine
            ' UPDLOCK keeps the range row locked from this read until Commit. A second caller
            ' running the same code therefore waits instead of reading the same sequence value.
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_RANGES WITH (UPDLOCK)" & vbNewLine
            strSQL = strSQL & " WHERE DOCUMENT_LABEL = 'SFSI'" & vbNewLine

            objCommand = New SqlCommand(strSQL, objConnection, objTransaction)
            objAdapter = New SqlDataAdapter
            objDataSet = New DataSet("dsLookup")
            objAdapter.SelectCommand = objCommand
            objAdapter.Fill(objDataSet, "Lookup")

            If objDataSet.Tables(0).Rows.Count = 1 Then
                objRow = objDataSet.Tables(0).Rows(0)
                ' objRow(0) is DOCUMENT_NO_SEQ, the only selected column. Option Strict Off lets
                ' the Object value be added to 1 and stored in an Integer.
                intInvoiceNumber = objRow(0) + 1
            Else
                ' With no 'SFSI' row the number starts at 1. The UPDATE below then matches
                ' nothing, so intAffected is 0 and the method returns False.
                intInvoiceNumber = 1
            End If

            objAdapter = Nothing
            objDataSet = Nothing

            ' now update the sequence number
            strSQL = "UPDATE DSDBA.DOCUMENT_RANGES" & vbNewLine
            strSQL = strSQL & " SET DOCUMENT_NO_SEQ = " & intInvoiceNumber & vbNewLine
            strSQL = strSQL & " WHERE DOCUMENT_LABEL = 'SFSI'" & vbNewLine

            objCommand = New SqlCommand(strSQL, objConnection, objTransaction)

            intAffected = objCommand.ExecuteNonQuery
            ' The commit comes before the affected-row check. Once it succeeds, the sequence value
            ' stays consumed even if the caller's later Save fails.
            objTransaction.Commit()

            If intAffected = 1 Then
                blnResult = True
            End If

            objConnection.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.message
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try

        ' This runs after the Try block, so the number is set on failure too, from whatever
        ' intInvoiceNumber reached (0 if the read never finished). CreateNewInvoice reads
        ' InvoiceNumber only when the return value is True.
        mstrInvoiceNumber = "SFSI" & intInvoiceNumber.ToString

        Return blnResult

    End Function

    ''' <summary>
    ''' Creates a new invoice row for a container. It loads the container via clsSTAContainer,
    ''' copies its ContainerNumber onto a fresh invoice along with the given ID and contract number,
    ''' reserves an SFSI number and saves. It returns the new InvoiceID, or 0 if the container does
    ''' not load, no number is reserved, or Save returns 0. strInvoiceNumber is set as soon as a
    ''' number is reserved, so it can be filled even when the returned ID is 0.
    ''' </summary>
    Public Shared Function CreateNewInvoice(ByVal dl As PEx.Common.clsDatabaseLogon, _
    ByVal intContainerID As Int32, _
    ByVal strContractNumber As String, _
    ByRef strInvoiceNumber As String) As Integer

        Dim intNewID As Integer = 0

        Dim objSTALOT As New clsSTAInvoice
        Dim objSTACont As New clsSTAContainer

        objSTACont.ConnectString = dl.ConnectString
        objSTACont.ContainerID = intContainerID
        ' Every later step is skipped unless the container loads, so no document number is used up
        ' for a container that cannot be retrieved.
        If objSTACont.Retrieve Then

            objSTALOT.ConnectString = dl.ConnectString
            objSTALOT.ContainerID = intContainerID
            objSTALOT.ContractNumber = strContractNumber
            objSTALOT.ContainerNumber = objSTACont.ContainerNumber

            ' The number must be assigned before Save, because Save rejects an empty
            ' InvoiceNumber.
            If objSTALOT.AssignDocumentNo Then
                strInvoiceNumber = objSTALOT.InvoiceNumber
                ' Save returns the saved row's InvoiceID, which after an insert is the new
                ' identity. An empty strContractNumber or container number makes Save return 0
                ' here, after the number has already been reserved.
                If objSTALOT.Save <> 0 Then
                    intNewID = objSTALOT.InvoiceID
                End If
            End If
        End If

        objSTACont = Nothing
        objSTALOT = Nothing

        Return intNewID

    End Function

    ''' <summary>
    ''' Returns True only when the given invoice exists, has a NULL Origin, and no DSDBA.DOCUMENTS
    ''' row uses either of its document numbers. Any exception, including a failed connection, gives
    ''' False. Because the method is Shared, no ErrorMessage is recorded.
    ''' </summary>
    Public Shared Function InvoiceAppearsSpurious(ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal intInvoiceID As Integer) As Boolean
        Dim blnResult As Boolean = False
        Dim intReturnCode As Integer = 0
        Dim strSQL As String
        Dim objConnection As SqlConnection
        Dim objCommand As SqlCommand
        Dim objAdapter As SqlDataAdapter
        Dim objDataSet As DataSet
        Dim intResult As Integer = 0

        ' The purpose of this function is to confirm that an STA_INVOICE 
        ' missing from the DOCUMENTS table is not causing trouble
        ' The invoice must not appear in DOCUMENTS by index OR by DOCUMENT_NO pattern
        ' The invoice's ORIGIN must be null - ie the invoice has not been assigned a LoT

        Try

            objConnection = New SqlConnection
            objConnection.ConnectionString = dl.ConnectString
            objConnection.Open()

            strSQL = "SELECT 'X' FROM PCSDBA.STA_INVOICES" & vbNewLine
            strSQL = strSQL & " WHERE NOT EXISTS (SELECT 'X'" & vbNewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbNewLine
            ' 'SFDS' + CAST(INVOICEID AS VARCHAR) builds the ID-based number; for example,
            ' InvoiceID 57 gives 'SFDS57'. The next subquery checks the stored InvoiceNumber
            ' instead.
            strSQL = strSQL & " WHERE DOCUMENT_NO = 'SFDS' + CAST(INVOICEID AS VARCHAR))" & vbNewLine
            strSQL = strSQL & " AND NOT EXISTS (SELECT 'X'" & vbNewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & vbNewLine
            strSQL = strSQL & " WHERE DOCUMENT_NO = INVOICENUMBER)" & vbNewLine
            strSQL = strSQL & " AND Origin IS NULL" & vbNewLine
            ' The count is 1 only when this invoice meets all three conditions. A missing invoice
            ' returns no row and so gives False.
            strSQL = strSQL & " AND INVOICEID = " & intInvoiceID

            objCommand = New SqlCommand(strSQL, objConnection)
            objAdapter = New SqlDataAdapter
            objDataSet = New DataSet("dsLookup")

            objAdapter.SelectCommand = objCommand

            objAdapter.Fill(objDataSet, "Lookup")

            If objDataSet.Tables(0).Rows.Count = 1 Then
                blnResult = True
            End If

            objAdapter = Nothing
            objDataSet = Nothing

            objConnection.Close()

        Catch ex As Exception
            If objConnection IsNot Nothing Then objConnection.Close()

        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Deletes the STA_INVOICES row for intInvoiceID on the logon's connection. It returns True
    ''' once the DELETE has run, even when no row matched. Any exception, including a failed Open,
    ''' is discarded and gives False.
    ''' </summary>
    Public Shared Function DeleteInvoiceRecord(ByVal dl As PEx.Common.clsDatabaseLogon, _
        ByVal intInvoiceID As Integer) As Boolean
        Dim blnResult As Boolean = False

        Try

            Dim strSQL As String
            Dim objConnection As SqlConnection

            objConnection = New SqlConnection
            objConnection.ConnectionString = dl.ConnectString
            objConnection.Open()

            Dim objCommand As SqlCommand

            ' Using disposes the connection when the block ends, including when ExecuteNonQuery
            ' throws.
            Using objConnection
                objCommand = New SqlCommand()
                objCommand.Connection = objConnection

                strSQL = "DELETE" & vbNewLine
                strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbNewLine
                strSQL = strSQL & " WHERE INVOICEID = " & intInvoiceID

                objCommand.CommandText = strSQL
                objCommand.ExecuteNonQuery()

                blnResult = True

            End Using

            objConnection.Close()

        Catch ex As Exception

        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Writes the fields to STA_INVOICES. It selects the row for mintInvoiceID, edits it if found
    ''' or adds a new row if not, and lets SqlCommandBuilder generate the UPDATE or INSERT that
    ''' objAdapter.Update runs. It returns the saved InvoiceID, or 0 when validation fails or an
    ''' exception occurs, with the reason in ErrorMessage. InvoiceNumber, ContractNumber and
    ''' ContainerNumber must be non-empty; other empty values are stored as NULL.
    ''' </summary>
    Public Function Save() As Int32
        Dim success As Integer = 0
        Dim objConnection As SqlConnection
        Try
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            objConnection.Open()

            Dim strSQL As String
            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbNewLine
            strSQL = strSQL & " WHERE InvoiceID = " & mintInvoiceID & vbNewLine

            Dim objCommand As SqlCommand = New SqlCommand(strSQL, objConnection)
            Dim objAdapter As SqlDataAdapter = New SqlDataAdapter
            Dim objDataSet As DataSet = New DataSet("dsInsert")

            objAdapter.SelectCommand = objCommand
            objAdapter.Fill(objDataSet, "Insert")

            ' The builder derives its commands from the adapter's SELECT *, so it must be created
            ' before Update is called. The selected columns must include the table's key for an
            ' UPDATE to be generated.
            Dim objCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(objAdapter)
            Dim objRow As DataRow
            Dim intReturnCode As Integer
            Dim blnNewRow As Boolean = False

            Using objConnection

                ' No matching row means an insert. For example, a fresh object with InvoiceID 0
                ' that matches nothing gets a new row added, and blnNewRow later triggers the
                ' identity read.
                If objDataSet.Tables(0).Rows.Count = 0 Then
                    objRow = objDataSet.Tables(0).NewRow()
                    objDataSet.Tables(0).Rows.Add(objRow)
                    blnNewRow = True
                Else
                    objRow = objDataSet.Tables(0).Rows(0)
                End If

                ' In VB a Nothing string compares equal to "", so both unset and empty values fail
                ' this check. Returning here leaves the Using block, disposes the connection and
                ' writes nothing.
                If mstrInvoiceNumber <> "" Then
                    objRow("InvoiceNumber") = mstrInvoiceNumber
                Else
                    mstrErrorMessage = "The property for string field InvoiceNumber cannot be null."
                    Return success
                End If

                If mstrContractNumber <> "" Then
                    objRow("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Return success
                End If

                If mstrContainerNumber <> "" Then
                    objRow("ContainerNumber") = mstrContainerNumber
                Else
                    mstrErrorMessage = "The property for string field ContainerNumber cannot be null."
                    Return success
                End If

                ' From here on, each 0, empty string or Date default is written as DBNull,
                ' matching how both loaders read NULL columns back.
                If mintContainerID <> 0 Then
                    objRow("ContainerID") = mintContainerID
                Else
                    objRow("ContainerID") = System.DBNull.Value
                End If

                If mstrOrigin <> "" Then
                    objRow("Origin") = mstrOrigin
                Else
                    objRow("Origin") = System.DBNull.Value
                End If

                If mstrDestination <> "" Then
                    objRow("Destination") = mstrDestination
                Else
                    objRow("Destination") = System.DBNull.Value
                End If

                If mstrVesselName <> "" Then
                    objRow("VesselName") = mstrVesselName
                Else
                    objRow("VesselName") = System.DBNull.Value
                End If

                If mintPaymentID <> 0 Then
                    objRow("PaymentID") = mintPaymentID
                Else
                    objRow("PaymentID") = System.DBNull.Value
                End If

                ' #12:00:00 AM# is the Date default value, the same value held by a date field
                ' that was never set or was loaded from NULL.
                If mdtDateSupplierPaid <> #12:00:00 AM# Then
                    objRow("DateSupplierPaid") = mdtDateSupplierPaid
                Else
                    objRow("DateSupplierPaid") = System.DBNull.Value
                End If

                ' A zero amount is stored as NULL, and loading a NULL sets the field to 0, so
                ' zero and empty read back alike.
                If mdblAmountSupplierPaid <> 0 Then
                    objRow("AmountSupplierPaid") = mdblAmountSupplierPaid
                Else
                    objRow("AmountSupplierPaid") = System.DBNull.Value
                End If

                If mdblValAsPercentOfSale <> 0 Then
                    objRow("ValAsPercentOfSale") = mdblValAsPercentOfSale
                Else
                    objRow("ValAsPercentOfSale") = System.DBNull.Value
                End If

                If mdblValAdditionalCharges <> 0 Then
                    objRow("ValAdditionalCharges") = mdblValAdditionalCharges
                Else
                    objRow("ValAdditionalCharges") = System.DBNull.Value
                End If

                If mstrTxtAdditionalCharges <> "" Then
                    objRow("TxtAdditionalCharges") = mstrTxtAdditionalCharges
                Else
                    objRow("TxtAdditionalCharges") = System.DBNull.Value
                End If

                If mdtLastChangeOfStatus <> #12:00:00 AM# Then
                    objRow("LastChangeOfStatus") = mdtLastChangeOfStatus
                Else
                    objRow("LastChangeOfStatus") = System.DBNull.Value
                End If

                If mdtDatePaid <> #12:00:00 AM# Then
                    objRow("DatePaid") = mdtDatePaid
                Else
                    objRow("DatePaid") = System.DBNull.Value
                End If

                If mintTotalItems <> 0 Then
                    objRow("TotalItems") = mintTotalItems
                Else
                    objRow("TotalItems") = System.DBNull.Value
                End If

                If mstrNotes <> "" Then
                    objRow("Notes") = mstrNotes
                Else
                    objRow("Notes") = System.DBNull.Value
                End If

                If mdblSumOfReceivedContents <> 0 Then
                    objRow("SumOfReceivedContents") = mdblSumOfReceivedContents
                Else
                    objRow("SumOfReceivedContents") = System.DBNull.Value
                End If

                If mstrSalePer <> "" Then
                    objRow("SalePer") = mstrSalePer
                Else
                    objRow("SalePer") = System.DBNull.Value
                End If

                If mstrPacker <> "" Then
                    objRow("Packer") = mstrPacker
                Else
                    objRow("Packer") = System.DBNull.Value
                End If

                If mstrAdjComments <> "" Then
                    objRow("AdjComments") = mstrAdjComments
                Else
                    objRow("AdjComments") = System.DBNull.Value
                End If

                If mstrFDARegNo <> "" Then
                    objRow("FDARegNo") = mstrFDARegNo
                Else
                    objRow("FDARegNo") = System.DBNull.Value
                End If

                If mstrBasedOnInvoice <> "" Then
                    objRow("BasedOnInvoice") = mstrBasedOnInvoice
                Else
                    objRow("BasedOnInvoice") = System.DBNull.Value
                End If

                ' Written as is, so 0 is stored as 0 rather than NULL, unlike the other numeric
                ' fields.
                objRow("ManuallyRaised") = mbytManuallyRaised

                If mstrCreditControlNotes <> "" Then
                    objRow("CreditControlNotes") = mstrCreditControlNotes
                Else
                    objRow("CreditControlNotes") = System.DBNull.Value
                End If

                objRow("EstimateApplied") = mbytEstimateApplied

                If mintBankID <> 0 Then
                    objRow("BankID") = mintBankID
                Else
                    objRow("BankID") = System.DBNull.Value
                End If

                If mintAllocationNo <> 0 Then
                    objRow("AllocationNo") = mintAllocationNo
                Else
                    objRow("AllocationNo") = DBNull.Value
                End If

                If mdtAllocationDate <> #12:00:00 AM# Then
                    objRow("AllocationDate") = mdtAllocationDate
                Else
                    objRow("AllocationDate") = DBNull.Value
                End If

                ' Update returns the number of rows the generated command affected; 1 means the
                ' single row was inserted or updated.
                intReturnCode = objAdapter.Update(objDataSet, "Insert")

                If intReturnCode = 1 Then
                    If blnNewRow Then
                        Dim objIDCommand As SqlCommand = New SqlCommand()
                        objIDCommand.Connection = objConnection
                        ' @@IDENTITY gives the last identity value generated on this connection.
                        ' It is read right after the INSERT, on the same open connection.
                        objIDCommand.CommandText = "SELECT @@IDENTITY"
                        ' @@IDENTITY returns a decimal; Option Strict Off converts it implicitly
                        ' to the Int32 field.
                        mintInvoiceID = objIDCommand.ExecuteScalar()
                    End If
                End If

            End Using

            ' For an existing row this is the InvoiceID the row was selected by; for an insert it
            ' is the new identity.
            success = mintInvoiceID
            objAdapter = Nothing
            objDataSet = Nothing

            objConnection.Close()

        Catch ex As Exception
            mstrErrorMessage = ex.message
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Loads every column for mintInvoiceID. The allocation fields are cleared first; other
    ''' fields are cleared when the column is NULL.
    ''' </summary>
    Public Function Retrieve() As Boolean
        Dim objConnection As SqlConnection
        Dim strSQL As String
        Dim objCommand As SqlCommand
        Dim objAdapter As SqlDataAdapter
        Dim objDataSet As DataSet
        Dim objRow As DataRow

        ' Reset before the Try because the reads below assign these two only when their columns
        ' are non-NULL. Without the reset, values from an earlier invoice would survive.
        mintAllocationNo = 0
        mdtAllocationDate = Nothing

        Try
            objConnection = New SqlConnection
            objConnection.ConnectionString = mstrConnection
            objConnection.Open()

            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbNewLine
            strSQL = strSQL & " WHERE InvoiceID = " & mintInvoiceID & vbNewLine

            objCommand = New SqlCommand(strSQL, objConnection)
            objAdapter = New SqlDataAdapter
            objDataSet = New DataSet("dsLookup")

            objAdapter.SelectCommand = objCommand
            objAdapter.Fill(objDataSet, "Lookup")
            If objDataSet.Tables(0).Rows.Count = 1 Then
                objRow = objDataSet.Tables(0).Rows(0)

                mintInvoiceID = objRow.Item("InvoiceID")
                ' The three key strings are read without a NULL check, matching Save, which
                ' refuses to write them empty.
                mstrInvoiceNumber = objRow.Item("InvoiceNumber")
                mstrContractNumber = objRow.Item("ContractNumber")
                mstrContainerNumber = objRow.Item("ContainerNumber")
                If (objRow.IsNull("ContainerID") = False) Then mintContainerID = objRow.Item("ContainerID") Else mintContainerID = 0
                If (objRow.IsNull("Origin") = False) Then mstrOrigin = objRow.Item("Origin") Else mstrOrigin = Nothing
                If (objRow.IsNull("Destination") = False) Then mstrDestination = objRow.Item("Destination") Else mstrDestination = Nothing
                If (objRow.IsNull("VesselName") = False) Then mstrVesselName = objRow.Item("VesselName") Else mstrVesselName = Nothing
                If (objRow.IsNull("PaymentID") = False) Then mintPaymentID = objRow.Item("PaymentID") Else mintPaymentID = 0
                If (objRow.IsNull("DateSupplierPaid") = False) Then mdtDateSupplierPaid = objRow.Item("DateSupplierPaid") Else mdtDateSupplierPaid = Nothing
                If (objRow.IsNull("AmountSupplierPaid") = False) Then mdblAmountSupplierPaid = objRow.Item("AmountSupplierPaid") Else mdblAmountSupplierPaid = 0
                If (objRow.IsNull("ValAsPercentOfSale") = False) Then mdblValAsPercentOfSale = objRow.Item("ValAsPercentOfSale") Else mdblValAsPercentOfSale = 0
                If (objRow.IsNull("ValAdditionalCharges") = False) Then mdblValAdditionalCharges = objRow.Item("ValAdditionalCharges") Else mdblValAdditionalCharges = 0
                If (objRow.IsNull("TxtAdditionalCharges") = False) Then mstrTxtAdditionalCharges = objRow.Item("TxtAdditionalCharges") Else mstrTxtAdditionalCharges = Nothing
                If (objRow.IsNull("LastChangeOfStatus") = False) Then mdtLastChangeOfStatus = objRow.Item("LastChangeOfStatus") Else mdtLastChangeOfStatus = Nothing
                If (objRow.IsNull("DatePaid") = False) Then mdtDatePaid = objRow.Item("DatePaid") Else mdtDatePaid = Nothing
                If (objRow.IsNull("TotalItems") = False) Then mintTotalItems = objRow.Item("TotalItems") Else mintTotalItems = 0
                If (objRow.IsNull("Notes") = False) Then mstrNotes = objRow.Item("Notes") Else mstrNotes = Nothing
                If (objRow.IsNull("SumOfReceivedContents") = False) Then mdblSumOfReceivedContents = objRow.Item("SumOfReceivedContents") Else mdblSumOfReceivedContents = 0
                If (objRow.IsNull("SalePer") = False) Then mstrSalePer = objRow.Item("SalePer") Else mstrSalePer = Nothing
                If (objRow.IsNull("Packer") = False) Then mstrPacker = objRow.Item("Packer") Else mstrPacker = Nothing
                If (objRow.IsNull("AdjComments") = False) Then mstrAdjComments = objRow.Item("AdjComments") Else mstrAdjComments = Nothing
                If (objRow.IsNull("FDARegNo") = False) Then mstrFDARegNo = objRow.Item("FDARegNo") Else mstrFDARegNo = Nothing
                If (objRow.IsNull("BasedOnInvoice") = False) Then mstrBasedOnInvoice = objRow.Item("BasedOnInvoice") Else mstrBasedOnInvoice = Nothing
                ' Read directly like the keys; Save always writes these flags as values.
                mbytManuallyRaised = objRow.Item("ManuallyRaised")
                If (objRow.IsNull("CreditControlNotes") = False) Then mstrCreditControlNotes = objRow.Item("CreditControlNotes") Else mstrCreditControlNotes = Nothing
                mbytEstimateApplied = objRow.Item("EstimateApplied")
                If (objRow.IsNull("BankID") = False) Then mintBankID = objRow.Item("BankID") Else mintBankID = 0
                If (objRow.IsNull("AllocationNo") = False) Then mintAllocationNo = objRow.Item("AllocationNo")
                If (objRow.IsNull("AllocationDate") = False) Then mdtAllocationDate = objRow.Item("AllocationDate")

                ' Stays False unless exactly one row matches. An exception partway through leaves
                ' any fields already assigned changed and records the message.
                Retrieve = True
            End If
            objAdapter = Nothing
            objDataSet = Nothing
            objConnection.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.message
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row for mintInvoiceID and returns the affected-row count. A failed query is
    ''' caught, its message is stored and, when mblnTesting is True, written to the console, and 0
    ''' is returned. Open runs before the Try, so a connection failure is not caught here and
    ''' reaches the caller.
    ''' </summary>
    Public Function Delete() As Int32
        Dim objConnection As SqlConnection
        Dim strSQL As String
        Dim objCommand As SqlCommand

        objConnection = New SqlConnection
        objConnection.ConnectionString = mstrConnection
        objConnection.Open()

        Try
            strSQL = "DELETE" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_INVOICES" & vbNewLine
            strSQL = strSQL & " WHERE InvoiceID = " & mintInvoiceID & vbNewLine
            objCommand = New SqlCommand(strSQL, objConnection)
            Delete = objCommand.ExecuteNonQuery
        Catch ex As Exception
            mstrErrorMessage = ex.message
            If mblnTesting Then
                System.Console.WriteLine(mstrErrorMessage)
            End If
        End Try
        objConnection.Close()
    End Function

    ''' <summary>
    ''' Must be set before Retrieve, RetrieveByInvoiceNoOrID, Save, Delete or AssignDocumentNo,
    ''' since each opens its own connection with it.
    ''' </summary>
    Public Property ConnectString() As String
        Get
            Return Me.mstrConnection
        End Get
        Set(value As String)
            Me.mstrConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Successful calls do not reset it. Clear it before a call to tell a new error from an old
    ''' one.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return Me.mstrErrorMessage
        End Get
        Set(value As String)
            Me.mstrErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the row for Retrieve, Save, Delete and the by-ID lookup. Save overwrites it with the
    ''' new identity after an insert.
    ''' </summary>
    Public Property InvoiceID() As Int32
        Get
            Return Me.mintInvoiceID
        End Get
        Set(value As Int32)
            Me.mintInvoiceID = value
        End Set
    End Property

    ''' <summary>
    ''' Key for the by-number lookup and required by Save. AssignDocumentNo sets it, and only
    ''' Retrieve loads it from the row.
    ''' </summary>
    Public Property InvoiceNumber() As String
        Get
            Return Me.mstrInvoiceNumber
        End Get
        Set(value As String)
            Me.mstrInvoiceNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Required by Save, which returns 0 while it is empty.
    ''' </summary>
    Public Property ContractNumber() As String
        Get
            Return Me.mstrContractNumber
        End Get
        Set(value As String)
            Me.mstrContractNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Required by Save, which returns 0 while it is empty. CreateNewInvoice copies it from the
    ''' container.
    ''' </summary>
    Public Property ContainerNumber() As String
        Get
            Return Me.mstrContainerNumber
        End Get
        Set(value As String)
            Me.mstrContainerNumber = value
        End Set
    End Property

    ''' <summary>
    ''' 0 means no container, and Save then stores NULL.
    ''' </summary>
    Public Property ContainerID() As Integer
        Get
            Return Me.mintContainerID
        End Get
        Set(value As Integer)
            Me.mintContainerID = value
        End Set
    End Property

    Public Property Origin() As String
        Get
            Return Me.mstrOrigin
        End Get
        Set(value As String)
            Me.mstrOrigin = value
        End Set
    End Property

    Public Property Destination() As String
        Get
            Return Me.mstrDestination
        End Get
        Set(value As String)
            Me.mstrDestination = value
        End Set
    End Property

    Public Property VesselName() As String
        Get
            Return Me.mstrVesselName
        End Get
        Set(value As String)
            Me.mstrVesselName = value
        End Set
    End Property

    Public Property PaymentID() As Integer
        Get
            Return Me.mintPaymentID
        End Get
        Set(value As Integer)
            Me.mintPaymentID = value
        End Set
    End Property

    ''' <summary>
    ''' The Date default value means unset and is stored as NULL.
    ''' </summary>
    Public Property DateSupplierPaid() As Date
        Get
            Return Me.mdtDateSupplierPaid
        End Get
        Set(value As Date)
            Me.mdtDateSupplierPaid = value
        End Set
    End Property

    Public Property AmountSupplierPaid() As Double
        Get
            Return Me.mdblAmountSupplierPaid
        End Get
        Set(value As Double)
            Me.mdblAmountSupplierPaid = value
        End Set
    End Property

    Public Property ValAsPercentOfSale() As Double
        Get
            Return Me.mdblValAsPercentOfSale
        End Get
        Set(value As Double)
            Me.mdblValAsPercentOfSale = value
        End Set
    End Property

    Public Property ValAdditionalCharges() As Double
        Get
            Return Me.mdblValAdditionalCharges
        End Get
        Set(value As Double)
            Me.mdblValAdditionalCharges = value
        End Set
    End Property

    Public Property TxtAdditionalCharges() As String
        Get
            Return Me.mstrTxtAdditionalCharges
        End Get
        Set(value As String)
            Me.mstrTxtAdditionalCharges = value
        End Set
    End Property

    Public Property LastChangeOfStatus() As Date
        Get
            Return Me.mdtLastChangeOfStatus
        End Get
        Set(value As Date)
            Me.mdtLastChangeOfStatus = value
        End Set
    End Property

    Public Property DatePaid() As Date
        Get
            Return Me.mdtDatePaid
        End Get
        Set(value As Date)
            Me.mdtDatePaid = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded only by Retrieve; the lookup method leaves it unchanged.
    ''' </summary>
    Public Property TotalItems() As Integer
        Get
            Return Me.mintTotalItems
        End Get
        Set(value As Integer)
            Me.mintTotalItems = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return Me.mstrNotes
        End Get
        Set(value As String)
            Me.mstrNotes = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded only by Retrieve; 0 is saved as NULL.
    ''' </summary>
    Public Property SumOfReceivedContents() As Double
        Get
            Return Me.mdblSumOfReceivedContents
        End Get
        Set(value As Double)
            Me.mdblSumOfReceivedContents = value
        End Set
    End Property

    Public Property SalePer() As String
        Get
            Return Me.mstrSalePer
        End Get
        Set(value As String)
            Me.mstrSalePer = value
        End Set
    End Property

    Public Property Packer() As String
        Get
            Return Me.mstrPacker
        End Get
        Set(value As String)
            Me.mstrPacker = value
        End Set
    End Property

    Public Property AdjComments() As String
        Get
            Return Me.mstrAdjComments
        End Get
        Set(value As String)
            Me.mstrAdjComments = value
        End Set
    End Property

    Public Property FDARegNo() As String
        Get
            Return Me.mstrFDARegNo
        End Get
        Set(value As String)
            Me.mstrFDARegNo = value
        End Set
    End Property

    Public Property BasedOnInvoice() As String
        Get
            Return Me.mstrBasedOnInvoice
        End Get
        Set(value As String)
            Me.mstrBasedOnInvoice = value
        End Set
    End Property

    ''' <summary>
    ''' Always written by Save, including 0, and loaded only by Retrieve.
    ''' </summary>
    Public Property ManuallyRaised() As Byte
        Get
            Return Me.mbytManuallyRaised
        End Get
        Set(value As Byte)
            Me.mbytManuallyRaised = value
        End Set
    End Property

    Public Property CreditControlNotes() As String
        Get
            Return Me.mstrCreditControlNotes
        End Get
        Set(value As String)
            Me.mstrCreditControlNotes = value
        End Set
    End Property

    ''' <summary>
    ''' Always written by Save, including 0, and loaded only by Retrieve.
    ''' </summary>
    Public Property EstimateApplied() As Byte
        Get
            Return Me.mbytEstimateApplied
        End Get
        Set(value As Byte)
            Me.mbytEstimateApplied = value
        End Set
    End Property

    ''' <summary>
    ''' 0 means none and is saved as NULL. Both loaders read it.
    ''' </summary>
    Public Property BankID() As Int32
        Get
            Return Me.mintBankID
        End Get
        Set(value As Int32)
            Me.mintBankID = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded only by Retrieve, which resets it to 0 first; 0 is saved as NULL.
    ''' </summary>
    Public Property AllocationNo() As Integer
        Get
            Return Me.mintAllocationNo
        End Get
        Set(ByVal Value As Integer)
            Me.mintAllocationNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded only by Retrieve, which resets it to the Date default first. That default is saved as
    ''' NULL.
    ''' </summary>
    Public Property AllocationDate() As Date
        Get
            Return Me.mdtAllocationDate
        End Get
        Set(value As Date)
            Me.mdtAllocationDate = value
        End Set
    End Property

End Class
