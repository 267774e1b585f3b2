Imports System.Data.SqlClient

''' <summary>
''' Loads, saves and deletes one row of PCSDBA.STA_SURCHARGES_CONTRACT, keyed by ContractNumber
''' and SURCHARGE_CODE, holding the agreed percentage and value. Errors caught inside the Try
''' blocks go to ErrorMessage, which is never cleared, instead of being thrown.
''' </summary>
Public Class clsSTASurchargeContract

    Private mstrConnection As String
    Private mintMaintainerID As Integer
    Private mblnTesting As Boolean
    Private mstrErrorMessage As String

    Private mstrContractNumber As String
    Private mstrSurchargeCode As String
    Private mdblSurchargePercentage As Double
    Private mdblSurchargeValue As Double

    ''' <summary>
    ''' Unlike the other Save methods, returns a String. It is the contract number when exactly
    ''' one row is written, and an empty string on a missing key, a database error or any other
    ''' row count.
    ''' </summary>
    Public Function Save() As String

        Dim iRowsAffected As Integer
        Dim sSQL As String
        Dim oSTASurchargeContractConn As New SqlConnection
        Dim oSTASurchargeContractDataDR As DataRow
        Save = ""

        ' Set oSTASurchargeContractConn to the incoming connection
        oSTASurchargeContractConn.ConnectionString = mstrConnection

        ' Open is outside the Try, so connection failures throw to the caller.
        oSTASurchargeContractConn.Open()

        Try

            sSQL = "SELECT *" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_SURCHARGES_CONTRACT" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND SURCHARGE_CODE = @SurchargeCode" & vbNewLine


            Dim oCommand As New SqlCommand(sSQL, oSTASurchargeContractConn)
            ' Unset keys are sent as empty strings so every parameter carries a value.
            oCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oCommand.Parameters.AddWithValue("@SurchargeCode", If(mstrSurchargeCode, ""))
            Dim oAdaptor As New SqlDataAdapter
            Dim ds As New DataSet("dsInsert")
            oAdaptor.SelectCommand = oCommand

            ' The command builder takes its INSERT and UPDATE from this SELECT, so it must
            ' stay a single-table SELECT *. An UPDATE needs a primary key or unique column and
            ' fails with a concurrency error if the row changed since the Fill.
            oAdaptor.Fill(ds, "Insert")

            'This builder will generate the insert statement
            Dim cb As New SqlCommandBuilder(oAdaptor)

            Using oSTASurchargeContractConn

                ' if there is no existing row then we need to add a new one
                If ds.Tables(0).Rows.Count = 0 Then


                    oSTASurchargeContractDataDR = ds.Tables(0).NewRow
                    ds.Tables(0).Rows.Add(oSTASurchargeContractDataDR)
                Else
                    ' With duplicate keys only the first returned row is changed.
                    oSTASurchargeContractDataDR = ds.Tables(0).Rows(0)
                End If
                ' Nothing and an empty string compare equal here, so both are refused. Exit
                ' Function keeps the empty string set at the start, so the caller sees a
                ' failure, and the added row is never written.
                If mstrContractNumber <> vbNullString Then
                    oSTASurchargeContractDataDR.Item("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Exit Function
                End If

                If mstrSurchargeCode <> vbNullString Then
                    oSTASurchargeContractDataDR.Item("SURCHARGE_CODE") = mstrSurchargeCode
                Else
                    mstrErrorMessage = "The property for string field SurchargeCode cannot be null."
                    Exit Function
                End If

                ' Zero is stored as NULL, so an entered 0 and a stored NULL mean the same
                ' thing. Retrieve reads NULL back as 0. For
                ' example, saving a percentage of 0 and a value of 12.5 stores NULL and 12.5,
                ' which read back as 0 and 12.5.
                If mdblSurchargePercentage <> 0 Then
                    oSTASurchargeContractDataDR.Item("SURCHARGE_PERCENTAGE") = mdblSurchargePercentage
                Else
                    oSTASurchargeContractDataDR.Item("SURCHARGE_PERCENTAGE") = System.DBNull.Value
                End If

                If mdblSurchargeValue <> 0 Then
                    oSTASurchargeContractDataDR.Item("SURCHARGE_VALUE") = mdblSurchargeValue
                Else
                    oSTASurchargeContractDataDR.Item("SURCHARGE_VALUE") = System.DBNull.Value
                End If

                iRowsAffected = oAdaptor.Update(ds, "Insert")

                ' return value
                If iRowsAffected = 1 Then
                    ' This returns the contract number as held on the object, which the key
                    ' check above has already made non-empty.
                    Save = mstrContractNumber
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

        oSTASurchargeContractConn.Close()

    End Function

    ''' <summary>
    ''' Returns True only when exactly one row matches; otherwise the fields keep their values.
    ''' A NULL percentage or value is read as 0.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim sSQL As String
        Dim oSTASurchargeContractConn As New SqlConnection
        Dim oSTASurchargeContractDataDR As DataRow
        Retrieve = False
        ' Set oSTASurchargeContractConnection to the incoming connection
        oSTASurchargeContractConn.ConnectionString = mstrConnection

        oSTASurchargeContractConn.Open()

        Try

            sSQL = "SELECT *" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_SURCHARGES_CONTRACT" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND SURCHARGE_CODE = @SurchargeCode" & vbNewLine


            Dim oCommand As New SqlCommand(sSQL, oSTASurchargeContractConn)
            oCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oCommand.Parameters.AddWithValue("@SurchargeCode", If(mstrSurchargeCode, ""))

            Dim oAdaptor As New SqlDataAdapter
            Dim ds As New DataSet("dsLookup")
            oAdaptor.SelectCommand = oCommand


            oAdaptor.Fill(ds, "Lookup")

            If ds.Tables(0).Rows.Count = 1 Then

                oSTASurchargeContractDataDR = ds.Tables(0).Rows(0)

                mstrContractNumber = oSTASurchargeContractDataDR.Item("ContractNumber")
                mstrSurchargeCode = oSTASurchargeContractDataDR.Item("SURCHARGE_CODE")
                If Not oSTASurchargeContractDataDR.IsNull("SURCHARGE_PERCENTAGE") Then
                    mdblSurchargePercentage = oSTASurchargeContractDataDR.Item("SURCHARGE_PERCENTAGE")
                Else
                    mdblSurchargePercentage = 0
                End If

                If Not oSTASurchargeContractDataDR.IsNull("SURCHARGE_VALUE") Then
                    mdblSurchargeValue = oSTASurchargeContractDataDR.Item("SURCHARGE_VALUE")
                Else
                    mdblSurchargeValue = 0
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

        oSTASurchargeContractConn.Close()

    End Function

    ''' <summary>
    ''' Returns the number of rows deleted for the two-part key: 0 when none match or on a
    ''' database error. Unset keys are sent as empty strings rather than refused.
    ''' </summary>
    Public Function Delete() As Integer

        Dim sSQL As String
        Dim oSTASurchargeContractConn As New SqlConnection
        Delete = 0
        ' Set oSTASurchargeContractConnection to the incoming connection
        oSTASurchargeContractConn.ConnectionString = mstrConnection

        oSTASurchargeContractConn.Open()

        Try

            sSQL = "DELETE" & vbNewLine
            sSQL = sSQL & " FROM PCSDBA.STA_SURCHARGES_CONTRACT" & vbNewLine
            sSQL = sSQL & " WHERE ContractNumber = @ContractNumber" & vbNewLine
            sSQL = sSQL & " AND SURCHARGE_CODE = @SurchargeCode" & vbNewLine

            ' Create the command object
            Dim oUpdateCommand As New SqlCommand(sSQL, oSTASurchargeContractConn)
            oUpdateCommand.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            oUpdateCommand.Parameters.AddWithValue("@SurchargeCode", If(mstrSurchargeCode, ""))

            Delete = oUpdateCommand.ExecuteNonQuery()

        Catch ex As Exception
            mstrErrorMessage = ex.Message
            If mblnTesting = True Then
                Console.WriteLine(mstrErrorMessage)
            End If

        End Try

        oSTASurchargeContractConn.Close()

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
    ''' Holds the last caught error or key-validation message. Successful calls do not clear it.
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
    Public Property SurchargePercentage() As Double
        Get
            ' Return the value for the field 
            Return mdblSurchargePercentage
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblSurchargePercentage = Value
        End Set
    End Property
    Public Property SurchargeValue() As Double
        Get
            ' Return the value for the field 
            Return mdblSurchargeValue
        End Get
        Set(ByVal Value As Double)
            ' Set the value for the field 
            mdblSurchargeValue = Value
        End Set
    End Property
End Class
