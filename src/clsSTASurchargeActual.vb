' Reads, writes and deletes one row of PCSDBA.STA_SURCHARGES_actual, keyed by contract number,
' invoice number and surcharge code. A caller sets ConnectString and the three key properties,
' then calls Save, Retrieve or Delete. Each method opens its own connection, builds the same WHERE
' clause from the key fields and closes the connection before returning. Save and Retrieve copy
' column values between the row and the private fields, so the properties hold the in-memory copy
' of the record. Errors are caught and stored in ErrorMessage rather than thrown, except a failure
' to open the connection, which happens before each Try.
Imports System.Data.SqlClient

Public Class clsSTASurchargeActual

    Private mstrConnection As String
    Private mintMaintainerID As Integer
    Private mblnTesting As Boolean
    ''' <summary>
    ''' Holds the text of the last caught error. No method clears it on success, so a value left
    ''' here may come from an earlier call.
    ''' </summary>
    Private mstrErrorMessage As String

    ''' <summary>
    ''' These three fields form the row key used by every WHERE clause in the class.
    ''' </summary>
    Private mstrContractNumber As String
    Private mstrInvoiceNumber As String
    Private mstrSurchargeCode As String
    Private mdblActualValue As Double
    Private mblnSurchargeLocked As Boolean

    ''' <summary>
    ''' Inserts a row when none matches the key, otherwise updates the matching row. Returns 1 when
    ''' the adapter reports exactly one row written. Returns 0 when a key field is empty, when a
    ''' different count is written, or on any caught error.
    ''' </summary>
    Public Function Save() As Integer

        Dim iRowsAffected As Integer
        Dim sSQL As String
        Dim oSTASurchargeActualConn As New SqlConnection
        Dim oSTASurchargeActualDataDR As DataRow

        ' Set oSTASurchargeActualConn to the incoming connection
        oSTASurchargeActualConn.ConnectionString = mstrConnection

        ' Opening happens outside the Try, so a bad connection string or an unreachable server
        ' raises to the caller instead of setting ErrorMessage.
        oSTASurchargeActualConn.Open()

        Try

            sSQL = "SELECT *" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_SURCHARGES_actual" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND InvoiceNumber = @InvoiceNumber" & vbNewLine
            sSQL = sSQL & " AND SURCHARGE_CODE = @SurchargeCode" & vbNewLine

            Dim oCommand As New SqlCommand(sSQL, oSTASurchargeActualConn)
            ' A Nothing key is sent as an empty string so the parameter has a value; Save later
            ' rejects such keys before writing.
            oCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))
            oCommand.Parameters.AddWithValue("@SurchargeCode", If(mstrSurchargeCode, ""))
            Dim oAdaptor As New SqlDataAdapter
            Dim ds As New DataSet("dsInsert")
            oAdaptor.SelectCommand = oCommand

            ' Filling first gives the table its column schema, so NewRow below has every column
            ' even when no row exists.
            oAdaptor.Fill(ds, "Insert")

            'This builder will generate the insert statement
            Dim cb As New SqlCommandBuilder(oAdaptor)

            ' The Using block disposes the connection when it ends, including on the early Returns
            ' below.
            Using oSTASurchargeActualConn

                ' if there is no existing row then we need to add a new one
                If ds.Tables(0).Rows.Count = 0 Then
                    ' A new row is added in the Added state, so Update issues an INSERT. An
                    ' existing row becomes Modified once its items are set, so Update issues the
                    ' UPDATE built by the command builder.
                    oSTASurchargeActualDataDR = ds.Tables(0).NewRow
                    ds.Tables(0).Rows.Add(oSTASurchargeActualDataDR)
                Else
                    oSTASurchargeActualDataDR = ds.Tables(0).Rows(0)
                End If
                ' VB compares Nothing and an empty string as equal, so both an unset key and an
                ' empty key fail this check.
                If mstrContractNumber <> vbNullString Then
                    oSTASurchargeActualDataDR.Item("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    ' Return Nothing in an Integer function yields 0, the same result as a failed
                    ' save; the reason is left in ErrorMessage.
                    Return Nothing
                End If
                If mstrInvoiceNumber <> vbNullString Then
                    oSTASurchargeActualDataDR.Item("InvoiceNumber") = mstrInvoiceNumber
                Else
                    mstrErrorMessage = "The property for string field InvoiceNumber cannot be null."
                    Return Nothing
                End If
                If mstrSurchargeCode <> vbNullString Then
                    oSTASurchargeActualDataDR.Item("SURCHARGE_CODE") = mstrSurchargeCode
                Else
                    mstrErrorMessage = "The property for string field SurchargeCode cannot be null."
                    Return Nothing
                End If
                ' These two columns are always written, so unset properties save as 0 and False.
                oSTASurchargeActualDataDR.Item("ACTUAL_VALUE") = mdblActualValue
                oSTASurchargeActualDataDR.Item("SURCHARGE_LOCKED") = mblnSurchargeLocked
                iRowsAffected = oAdaptor.Update(ds, "Insert")
                ' return value
                If iRowsAffected = 1 Then
                    ' Save is not assigned anywhere else, so any count other than 1 leaves the
                    ' default 0.
                    Save = 1
                End If

            End Using

            oAdaptor = Nothing
            ds = Nothing

        Catch ex As Exception
            ' The exception text replaces ErrorMessage and, when Testing is on, is also printed to
            ' the console.
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        oSTASurchargeActualConn.Close()

    End Function

    ''' <summary>
    ''' Loads the fields from the row that matches the current key and returns True only when
    ''' exactly one row is found. With zero or several matches the fields keep their values and
    ''' False is returned.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim sSQL As String
        Dim oSTASurchargeActualConn As New SqlConnection
        Dim oSTASurchargeActualDataDR As DataRow
        Retrieve = False
        ' Set oSTASurchargeActualConnection to the incoming connection
        oSTASurchargeActualConn.ConnectionString = mstrConnection

        oSTASurchargeActualConn.Open()

        Try

            sSQL = "SELECT *" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_SURCHARGES_actual" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND InvoiceNumber = @InvoiceNumber" & vbNewLine
            sSQL = sSQL & " AND SURCHARGE_CODE = @SurchargeCode" & vbNewLine

            Dim oCommand As New SqlCommand(sSQL, oSTASurchargeActualConn)
            oCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))
            oCommand.Parameters.AddWithValue("@SurchargeCode", If(mstrSurchargeCode, ""))

            Dim oAdaptor As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            oAdaptor.SelectCommand = oCommand


            oAdaptor.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count = 1 Then

                oSTASurchargeActualDataDR = ds.Tables(0).Rows(0)

                ' All five columns are read without a null check. A NULL here raises a conversion
                ' error, which the Catch records. Retrieve then returns False, and any fields
                ' assigned before that column have already changed.
                mstrContractNumber = oSTASurchargeActualDataDR.Item("ContractNumber")
                mstrInvoiceNumber = oSTASurchargeActualDataDR.Item("InvoiceNumber")
                mstrSurchargeCode = oSTASurchargeActualDataDR.Item("SURCHARGE_CODE")
                mdblActualValue = oSTASurchargeActualDataDR.Item("ACTUAL_VALUE")
                mblnSurchargeLocked = oSTASurchargeActualDataDR.Item("SURCHARGE_LOCKED")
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

        oSTASurchargeActualConn.Close()

    End Function

    ''' <summary>
    ''' Deletes the rows that match the key and returns the count that ExecuteNonQuery reports. The
    ''' count is 0 when nothing matched or when an error was caught.
    ''' </summary>
    Public Function Delete() As Integer

        Dim sSQL As String
        Dim oSTASurchargeActualConn As New SqlConnection
        Delete = 0
        ' Set oSTASurchargeActualConnection to the incoming connection
        oSTASurchargeActualConn.ConnectionString = mstrConnection

        oSTASurchargeActualConn.Open()

        Try

            sSQL = "DELETE" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_SURCHARGES_actual" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND InvoiceNumber = @InvoiceNumber" & vbNewLine
            sSQL = sSQL & " AND SURCHARGE_CODE = @SurchargeCode" & vbNewLine

            ' Create the command object
            Dim oUpdateCommand As New SqlCommand(sSQL, oSTASurchargeActualConn)
            ' An unset key is sent as an empty string, so the delete then matches only rows whose
            ' key column holds an empty string.
            oUpdateCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oUpdateCommand.Parameters.AddWithValue("@InvoiceNumber", If(mstrInvoiceNumber, ""))
            oUpdateCommand.Parameters.AddWithValue("@SurchargeCode", If(mstrSurchargeCode, ""))

            Delete = oUpdateCommand.ExecuteNonQuery()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        oSTASurchargeActualConn.Close()

    End Function

    ''' <summary>
    ''' Set this before calling any of the data methods, since each builds a fresh connection from
    ''' it.
    ''' </summary>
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
    Public Property SurchargeCode() As String
        Get
            ' Return the value for the field 
            Return mstrSurchargeCode
        End Get
        Set(ByVal Value As String)
            ' Set the value for the field 
            mstrSurchargeCode = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the contract surcharge class, this value is stored as given, so 0 is saved as 0
    ''' rather than NULL.
    ''' </summary>
    Public Property ActualValue() As Double
        Get
            ' Return the value for the field 
            Return mdblActualValue
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblActualValue = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved to and read from SURCHARGE_LOCKED like the other data fields; Save and Delete run
    ''' whatever its value is.
    ''' </summary>
    Public Property SurchargeLocked() As Boolean
        Get
            ' Return the value for the field 
            Return mblnSurchargeLocked
        End Get
        Set(ByVal Value As Boolean)
            ' Set the value for the field 
            mblnSurchargeLocked = Value
        End Set
    End Property
End Class
