Imports System.Data.SqlClient

''' <summary>
''' Loads, saves and deletes one row of PCSDBA.STA_INVOICE_PROFIT_DATA, keyed by ContractNumber
''' and InvoiceNumber. Each method opens its own connection from ConnectString. Errors caught
''' inside the Try blocks are not thrown; they go to ErrorMessage, which no method clears, so
''' callers must check the return value before reading it.
''' </summary>
Public Class clsSTAInvoiceProfitData

    Private mstrConnection As String
    Private mintMaintainerID As Integer
    Private mblnTesting As Boolean
    Private mstrErrorMessage As String

    Private mstrContractNumber As String
    Private mstrInvoiceNumber As String
    Private mdblInvoiceValueGoods As Double
    Private mdblInvoiceValueTotal As Double
    Private mdblExchangeRate As Double
    Private mdblSupplierPaidValue As Double
    Private mbytInAspic As Byte
    Private mstrNotes As String
    Private mdtSupplierPaidDate As Date
    Private mdtPaymentDue As Date
    Private mdtPaymentMade As Date
    Private mstrSupplierCurrency As String
    Private mdblCustomerCreditTotal As Double
    Private mdblSupplierDebitTotal As Double
    Private mbytEstimateApplied As Byte
    Private mstrProfitCurrency As String

    ''' <summary>
    ''' Inserts the row when the key is not found and otherwise updates it. Returns 1 only when
    ''' the adapter reports exactly one row written. A missing key, a database error or any
    ''' other row count returns 0.
    ''' </summary>
    Public Function Save() As Integer

        Dim iRowsAffected As Integer
        Dim sSQL As String
        Dim oInvoiceProfitConn As New SqlConnection
        Dim oInvoiceProfitDataDR As DataRow

        ' Set oInvoiceProfitConn to the incoming connection
        oInvoiceProfitConn.ConnectionString = mstrConnection

        ' Open sits outside the Try, so a bad connection string or an unreachable server
        ' throws to the caller instead of setting ErrorMessage.
        oInvoiceProfitConn.Open()

        Try

            sSQL = "SELECT *" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_INVOICE_PROFIT_DATA" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND InvoiceNumber = @InvoiceNumber" & vbNewLine

            Dim oCommand As New SqlCommand(sSQL, oInvoiceProfitConn)
            ' Unset keys are sent as empty strings so every parameter carries a value. A
            ' parameter whose value is Nothing would be reported by SQL Server as not
            ' supplied.
            oCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))
            Dim oAdaptor As New SqlDataAdapter
            Dim ds As New DataSet("dsInsert")
            oAdaptor.SelectCommand = oCommand

            ' This SELECT runs before the key checks below, so an unset key still costs one
            ' round trip, which matches only rows with an empty key. The command builder that
            ' follows derives its INSERT and UPDATE from this SELECT, so the query must stay a
            ' single-table SELECT *. Updating an existing row needs a primary key or unique
            ' column on the table. The generated UPDATE compares every original value, so a
            ' row changed elsewhere since the Fill raises a concurrency error, which ends up
            ' in ErrorMessage.
            oAdaptor.Fill(ds, "Insert")

            'This builder will generate the insert statement
            Dim cb As New SqlCommandBuilder(oAdaptor)

            ' The connection is disposed when this block ends, including on the early returns
            ' below. The Close at the end of the method only matters when an error occurs
            ' before this block is reached.
            Using oInvoiceProfitConn

                ' if there is no existing row then we need to add a new one
                If ds.Tables(0).Rows.Count = 0 Then
                    oInvoiceProfitDataDR = ds.Tables(0).NewRow
                    ds.Tables(0).Rows.Add(oInvoiceProfitDataDR)
                Else
                    ' If duplicate keys return several rows, only the first one is changed.
                    oInvoiceProfitDataDR = ds.Tables(0).Rows(0)
                End If
                ' In Visual Basic, Nothing and an empty string compare equal here, so both are
                ' refused. Return Nothing yields 0 for this Integer function, and the row
                ' added above is discarded without being written.
                If mstrContractNumber <> vbNullString Then
                    oInvoiceProfitDataDR.Item("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Return Nothing
                End If
                If mstrInvoiceNumber <> vbNullString Then
                    oInvoiceProfitDataDR.Item("InvoiceNumber") = mstrInvoiceNumber
                Else
                    mstrErrorMessage = "The property for string field InvoiceNumber cannot be null."
                    Return Nothing
                End If
                oInvoiceProfitDataDR.Item("InvoiceValueGoods") = mdblInvoiceValueGoods
                oInvoiceProfitDataDR.Item("InvoiceValueTotal") = mdblInvoiceValueTotal
                oInvoiceProfitDataDR.Item("ExchangeRate") = mdblExchangeRate
                oInvoiceProfitDataDR.Item("SupplierPaidValue") = mdblSupplierPaidValue
                oInvoiceProfitDataDR.Item("InAspic") = mbytInAspic
                ' Empty or unset text is stored as NULL rather than as an empty string.
                If mstrNotes <> vbNullString Then
                    oInvoiceProfitDataDR.Item("Notes") = mstrNotes
                Else
                    oInvoiceProfitDataDR.Item("Notes") = System.DBNull.Value
                End If
                ' #12:00:00 AM# is the default Date value, so it means the property was never
                ' set. It is stored as NULL, since a SQL Server datetime cannot hold year 1.
                ' Retrieve reads a NULL date back as the default.
                If mdtSupplierPaidDate <> #12:00:00 AM# Then
                    oInvoiceProfitDataDR.Item("SupplierPaidDate") = mdtSupplierPaidDate
                Else
                    oInvoiceProfitDataDR.Item("SupplierPaidDate") = System.DBNull.Value
                End If
                If mdtPaymentDue <> #12:00:00 AM# Then
                    oInvoiceProfitDataDR.Item("PaymentDue") = mdtPaymentDue
                Else
                    oInvoiceProfitDataDR.Item("PaymentDue") = System.DBNull.Value
                End If
                If mdtPaymentMade <> #12:00:00 AM# Then
                    oInvoiceProfitDataDR.Item("PaymentMade") = mdtPaymentMade
                Else
                    oInvoiceProfitDataDR.Item("PaymentMade") = System.DBNull.Value
                End If
                If mstrSupplierCurrency <> vbNullString Then
                    oInvoiceProfitDataDR.Item("SupplierCurrency") = mstrSupplierCurrency
                Else
                    oInvoiceProfitDataDR.Item("SupplierCurrency") = System.DBNull.Value
                End If
                oInvoiceProfitDataDR.Item("CustomerCreditTotal") = mdblCustomerCreditTotal
                oInvoiceProfitDataDR.Item("SupplierDebitTotal") = mdblSupplierDebitTotal
                oInvoiceProfitDataDR.Item("EstimateApplied") = mbytEstimateApplied
                If mstrProfitCurrency <> vbNullString Then
                    oInvoiceProfitDataDR.Item("ProfitCurrency") = mstrProfitCurrency
                Else
                    oInvoiceProfitDataDR.Item("ProfitCurrency") = System.DBNull.Value
                End If
                ' Runs the generated INSERT for a new row or UPDATE for an existing one. The
                ' table name must match the one used in Fill.
                iRowsAffected = oAdaptor.Update(ds, "Insert")

                ' return value
                If iRowsAffected = 1 Then
                    Save = 1
                End If

            End Using

            oAdaptor = Nothing
            ds = Nothing

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        oInvoiceProfitConn.Close()

    End Function

    ''' <summary>
    ''' Fills the fields from the row matching ContractNumber and InvoiceNumber. Returns True
    ''' only when exactly one row matches. With no match, with duplicates or on an error, the
    ''' result is False and no field changes, except when an error occurs part-way through the
    ''' copy below.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim sSQL As String
        Dim oInvoiceProfitConn As New SqlConnection
        Dim oInvoiceProfitDataDR As DataRow
        Retrieve = False
        ' Set oInvoiceProfitConnection to the incoming connection
        oInvoiceProfitConn.ConnectionString = mstrConnection

        oInvoiceProfitConn.Open()

        Try

            sSQL = "SELECT *" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_INVOICE_PROFIT_DATA" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND InvoiceNumber = @InvoiceNumber" & vbNewLine

            Dim oCommand As New SqlCommand(sSQL, oInvoiceProfitConn)
            oCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))

            Dim oAdaptor As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            oAdaptor.SelectCommand = oCommand


            oAdaptor.Fill(ds, "Lookup")

            ' Zero rows and duplicate rows both leave the object unchanged.
            If ds.Tables(0).Rows.Count = 1 Then

                oInvoiceProfitDataDR = ds.Tables(0).Rows(0)

                ' Columns read without an IsNull check must not be NULL. A NULL there fails
                ' the conversion and is caught, and the fields copied before it stay
                ' overwritten.
                mstrContractNumber = oInvoiceProfitDataDR.Item("ContractNumber")
                mstrInvoiceNumber = oInvoiceProfitDataDR.Item("InvoiceNumber")
                mdblInvoiceValueGoods = oInvoiceProfitDataDR.Item("InvoiceValueGoods")
                mdblInvoiceValueTotal = oInvoiceProfitDataDR.Item("InvoiceValueTotal")
                mdblExchangeRate = oInvoiceProfitDataDR.Item("ExchangeRate")
                mdblSupplierPaidValue = oInvoiceProfitDataDR.Item("SupplierPaidValue")
                mbytInAspic = oInvoiceProfitDataDR.Item("InAspic")
                ' A NULL column clears the field.
                If Not oInvoiceProfitDataDR.IsNull("Notes") Then
                    mstrNotes = oInvoiceProfitDataDR.Item("Notes")
                Else
                    mstrNotes = Nothing
                End If
                If Not oInvoiceProfitDataDR.IsNull("SupplierPaidDate") Then
                    mdtSupplierPaidDate = oInvoiceProfitDataDR.Item("SupplierPaidDate")
                Else
                    mdtSupplierPaidDate = Nothing
                End If
                If Not oInvoiceProfitDataDR.IsNull("PaymentDue") Then
                    mdtPaymentDue = oInvoiceProfitDataDR.Item("PaymentDue")
                Else
                    mdtPaymentDue = Nothing
                End If
                If Not oInvoiceProfitDataDR.IsNull("PaymentMade") Then
                    mdtPaymentMade = oInvoiceProfitDataDR.Item("PaymentMade")
                Else
                    mdtPaymentMade = Nothing
                End If
                If Not oInvoiceProfitDataDR.IsNull("SupplierCurrency") Then
                    mstrSupplierCurrency = oInvoiceProfitDataDR.Item("SupplierCurrency")
                Else
                    mstrSupplierCurrency = Nothing
                End If
                mdblCustomerCreditTotal = oInvoiceProfitDataDR.Item("CustomerCreditTotal")
                mdblSupplierDebitTotal = oInvoiceProfitDataDR.Item("SupplierDebitTotal")
                mbytEstimateApplied = oInvoiceProfitDataDR.Item("EstimateApplied")

                If Not oInvoiceProfitDataDR.IsNull("ProfitCurrency") Then
                    mstrProfitCurrency = oInvoiceProfitDataDR.Item("ProfitCurrency")
                Else
                    mstrProfitCurrency = Nothing
                End If

                Retrieve = True

            End If

            oAdaptor = Nothing
            ds = Nothing

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        oInvoiceProfitConn.Close()

    End Function

    ''' <summary>
    ''' Deletes the row for ContractNumber and InvoiceNumber and returns the number of rows
    ''' removed. That is 0 when none match or on a database error, and more than 1 if the key
    ''' has duplicates. Unset keys are sent as empty strings and are not refused.
    ''' </summary>
    Public Function Delete() As Integer

        Dim sSQL As String
        Dim oInvoiceProfitConn As New SqlConnection
        Delete = 0
        ' Set oInvoiceProfitConnection to the incoming connection
        oInvoiceProfitConn.ConnectionString = mstrConnection

        oInvoiceProfitConn.Open()

        Try

            sSQL = "DELETE" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_INVOICE_PROFIT_DATA" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND InvoiceNumber = @InvoiceNumber" & vbNewLine

            ' Create the command object
            Dim oUpdateCommand As New SqlCommand(sSQL, oInvoiceProfitConn)
            oUpdateCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oUpdateCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))

            Delete = oUpdateCommand.ExecuteNonQuery()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        oInvoiceProfitConn.Close()

    End Function

    Public Property ConnectString() As String
        Get
            ' Return the connection string 
            Return mstrConnection
        End Get
        Set(ByVal Value As String)
            ' Set the connection string 
            mstrConnection = Value
        End Set
    End Property
    Public Property MaintainerID() As Integer
        Get
            ' Return the maintainer login id 
            Return mintMaintainerID
        End Get
        Set(ByVal Value As Integer)
            ' Set the maintainer login id 
            mintMaintainerID = Value
        End Set
    End Property
    ''' <summary>
    ''' When True, caught error messages are also written to the console.
    ''' </summary>
    Public Property Testing() As Boolean
        Get
            ' Return whether we are testing 
            Return mblnTesting
        End Get
        Set(ByVal Value As Boolean)
            ' Set whether we are testing 
            mblnTesting = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the last caught error or key-validation message. A successful call leaves an
    ''' earlier message in place.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            ' Return the last error message 
            Return mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            ' Set the last error message 
            mstrErrorMessage = Value
        End Set
    End Property
    Public Property ContractNumber() As String
        Get
            ' Return the value for the field 
            Return mstrContractNumber
        End Get
        Set(ByVal Value As String)
            ' Set the value for the field 
            mstrContractNumber = Value
        End Set
    End Property

    Public Property InvoiceNumber() As String
        Get
            ' Return the value for the field 
            Return mstrInvoiceNumber
        End Get
        Set(ByVal Value As String)
            ' Set the value for the field 
            mstrInvoiceNumber = Value
        End Set
    End Property

    Public Property InvoiceValueGoods() As Double
        Get
            ' Return the value for the field 
            Return mdblInvoiceValueGoods
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblInvoiceValueGoods = Value
        End Set
    End Property

    Public Property InvoiceValueTotal() As Double
        Get
            ' Return the value for the field 
            Return mdblInvoiceValueTotal
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblInvoiceValueTotal = Value
        End Set
    End Property

    Public Property ExchangeRate() As Double
        Get
            ' Return the value for the field 
            Return mdblExchangeRate
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblExchangeRate = Value
        End Set
    End Property

    Public Property SupplierPaidValue() As Double
        Get
            ' Return the value for the field 
            Return mdblSupplierPaidValue
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblSupplierPaidValue = Value
        End Set
    End Property
    Public Property InAspic() As Byte
        Get
            ' Return the value for the field 
            Return mbytInAspic
        End Get
        Set(ByVal Value As Byte)
            ' Set the value for the field 
            mbytInAspic = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            ' Return the value for the field 
            Return mstrNotes
        End Get
        Set(ByVal Value As String)
            ' Set the value for the field 
            mstrNotes = Value
        End Set
    End Property

    Public Property SupplierPaid() As Date
        Get
            ' Return the value for the field 
            Return mdtSupplierPaidDate
        End Get
        Set(ByVal Value As Date)
            ' Set the value for the field 
            mdtSupplierPaidDate = Value
        End Set
    End Property

    Public Property PaymentDue() As Date
        Get
            ' Return the value for the field 
            Return mdtPaymentDue
        End Get
        Set(ByVal Value As Date)
            ' Set the value for the field 
            mdtPaymentDue = Value
        End Set
    End Property

    Public Property PaymentMade() As Date
        Get
            ' Return the value for the field 
            Return mdtPaymentMade
        End Get
        Set(ByVal Value As Date)
            ' Set the value for the field 
            mdtPaymentMade = Value
        End Set
    End Property

    Public Property SupplierCurrency() As String
        Get
            ' Return the value for the field 
            Return mstrSupplierCurrency
        End Get
        Set(ByVal Value As String)
            ' Set the value for the field 
            mstrSupplierCurrency = Value
        End Set
    End Property

    Public Property CustomerCreditTotal() As Double
        Get
            ' Return the value for the field 
            Return mdblCustomerCreditTotal
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblCustomerCreditTotal = Value
        End Set
    End Property

    Public Property SupplierDebitTotal() As Double
        Get
            ' Return the value for the field 
            Return mdblSupplierDebitTotal
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblSupplierDebitTotal = Value
        End Set
    End Property

    Public Property EstimateApplied() As Byte
        Get
            ' Return the value for the field 
            Return mbytEstimateApplied
        End Get
        Set(ByVal Value As Byte)
            ' Set the value for the field 
            mbytEstimateApplied = Value
        End Set
    End Property

    Public Property ProfitCurrency() As String
        Get
            ' Return the value for the field 
            Return mstrProfitCurrency
        End Get
        Set(ByVal Value As String)
            ' Set the value for the field 
            mstrProfitCurrency = Value
        End Set
    End Property

End Class
