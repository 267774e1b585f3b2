' Loads and stores one row of PCSDBA.STA_CURRENCYDETAIL identified by CurrencyDetailID, keeping
' each column in a private field behind a property. Retrieve fills the fields from the stored row.
' Save writes them back, inserting a row when the key matches none, and returns the key, which it
' also keeps in CurrencyDetailID. The optional columns share a two-way mapping: an empty string, a
' zero number or Date.MinValue is saved as NULL, and a NULL reads back as Nothing, 0 or
' Date.MinValue. Failures are reported through ErrorMessage with a 0 or False result.
Imports System.Data.SqlClient

Public Class clsSTACurrencyDetail

    Private mstrConnection As String
    ''' <summary>
    ''' Save and Retrieve only write this field, never clear it: a failed check or a caught
    ''' exception leaves its text here for the caller to read.
    ''' </summary>
    Private mstrErrorMessage As String

    Private mintCurrencyDetailID As Integer
    Private mstrContractNumber As String
    Private mstrCurrency As String
    ''' <summary>
    ''' A rate of 0 is saved as NULL and a NULL rate loads as 0, so the two cannot be told apart
    ''' after a round trip.
    ''' </summary>
    Private mdblExchangeRate As Double
    ''' <summary>
    ''' Date.MinValue, the default of an unset Date, is saved as NULL; a NULL date loads back as
    ''' that same value.
    ''' </summary>
    Private mdtMaturityDate As Date
    Private mstrDealNumber As String
    Private mdblAmountBooked As Double
    Private mstrComments As String
    Private mbytClosed As Byte

    ''' <summary>
    ''' Selects the row for CurrencyDetailID, adds one if none comes back, copies every field into
    ''' it and calls Update. Returns the key after a successful write, and 0 when ContractNumber is
    ''' empty or an exception is caught.
    ''' </summary>
    Public Function Save() As Integer

        Dim cnDetail As SqlConnection
        Dim dadDetail As SqlDataAdapter
        Dim dtsDetail As DataSet
        Dim dbcDetail As SqlCommandBuilder
        Dim sdrDetail As DataRow
        Dim objCommand As SqlCommand
        Dim strSQL As String
        Dim intResult As Integer
        ' True only when the SELECT found nothing, which is the case where Update inserts and a
        ' generated key has to be read back.
        Dim blnNewRow As Boolean = False

        Save = 0

        Try
            cnDetail = New SqlConnection
            cnDetail.ConnectionString = mstrConnection
            cnDetail.Open()

            ' The Integer key is concatenated as digits, e.g. 12 gives WHERE CurrencyDetailID =
            ' 12; a key that matches no row leads to an insert.
            strSQL = "SELECT *" & vbCrLf & _
                       " FROM PCSDBA.STA_CURRENCYDETAIL" & vbCrLf & _
                       " WHERE CurrencyDetailID = " & mintCurrencyDetailID & vbCrLf

            Dim cmdInsert As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsInsert")

            dadDetail.SelectCommand = cmdInsert
            dadDetail.Fill(dtsDetail, "Insert")

            ' Update needs the INSERT and UPDATE commands this builder derives from the SELECT, so
            ' it must be attached before Update runs.
            dbcDetail = New SqlCommandBuilder(dadDetail)

            ' Exiting this block, normally or through Exit Function, disposes the connection.
            Using cnDetail
                If dtsDetail.Tables(0).Rows.Count = 0 Then
                    sdrDetail = dtsDetail.Tables(0).NewRow
                    dtsDetail.Tables(0).Rows.Add(sdrDetail)
                    blnNewRow = True
                Else
                    sdrDetail = dtsDetail.Tables(0).Rows(0)
                End If

                ' Do the field mapping here
                
				If mstrContractNumber <> "" Then
                    ' Nothing and "" compare equal in Visual Basic, so an unset or empty contract
                    ' number stops the save here, before any database write, returning 0.
                    sdrDetail("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Exit Function    ' Exit here
                End If

                If mstrCurrency <> "" Then
                    sdrDetail("Currency") = mstrCurrency
                Else
                    sdrDetail("Currency") = System.DBNull.Value
                End If

                If mdblExchangeRate <> 0 Then
                    sdrDetail("ExchangeRate") = mdblExchangeRate
                Else
                    sdrDetail("ExchangeRate") = System.DBNull.Value
                End If

                ' A new object that never sets MaturityDate still holds Date.MinValue, so it saves
                ' NULL here.
                If mdtMaturityDate <> Date.MinValue Then
                   sdrDetail("MaturityDate") = mdtMaturityDate
                Else
                    sdrDetail("MaturityDate") = System.DBNull.Value
                End If

                If mstrDealNumber <> "" Then
                    sdrDetail("DealNumber") = mstrDealNumber
                Else
                    sdrDetail("DealNumber") = System.DBNull.Value
                End If

                If mdblAmountBooked <> 0 Then
                    ' An AmountBooked of 0 is saved as NULL and reads back as 0 in Retrieve.
                    sdrDetail("AmountBooked") = mdblAmountBooked
                Else
                    sdrDetail("AmountBooked") = System.DBNull.Value
                End If

                If mstrComments <> "" Then
                    sdrDetail("Comments") = mstrComments
                Else
                    sdrDetail("Comments") = System.DBNull.Value
                End If

                ' Closed has no empty or zero check and is saved whatever its value.
                sdrDetail("Closed") = mbytClosed


                ' The single row in the table is inserted or updated, so a successful write
                ' returns 1.
                intResult = dadDetail.Update(dtsDetail, "Insert")

                If intResult = 1 Then
                    ' The key is read whenever a new record was inserted, including for a non-zero
                    ' ID that matched no row.
                    If blnNewRow Then
                        objCommand = New SqlCommand
                        objCommand.Connection = cnDetail
                        objCommand.CommandText = "SELECT @@IDENTITY"
                        ' Read on the connection that performed the insert, so it returns the last
                        ' identity value generated there, converted to Integer.
                        mintCurrencyDetailID = CType(objCommand.ExecuteScalar(), Integer)
                    End If
                End If
            End Using

            ' Either the key the caller supplied (update) or the one just read back (insert).
            Save = mintCurrencyDetailID

            dadDetail = Nothing
            dtsDetail = Nothing

            cnDetail.Close()
        Catch Exp As Exception
            mstrErrorMessage = Exp.Message
        Finally
            If Not cnDetail Is Nothing Then cnDetail.Close()
        End Try

    End Function


    ''' <summary>
    ''' Copies the matching row into the fields and returns True; with no single match it returns
    ''' False and the fields keep their values.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim cnDetail As SqlConnection
        Dim dadDetail As SqlDataAdapter
        Dim dtsDetail As DataSet
        Dim sdrDetail As DataRow
        Dim strSQL As String

        Retrieve = False

        Try
            cnDetail = New SqlConnection
            cnDetail.ConnectionString = mstrConnection
            cnDetail.Open()

            strSQL = "SELECT *" & vbCrLf & _
                       " FROM PCSDBA.STA_CURRENCYDETAIL" & vbCrLf & _
                       " WHERE CurrencyDetailID = " & mintCurrencyDetailID & vbCrLf

            Dim cmdSelect As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsLookup")

            'Fill the dataset.
            dadDetail.SelectCommand = cmdSelect
            dadDetail.Fill(dtsDetail, "Lookup")

            If dtsDetail.Tables(0).Rows.Count = 1 Then

                sdrDetail = dtsDetail.Tables(0).Rows(0)

                ' Do the field mapping here
                
				mintCurrencyDetailID = sdrDetail("CurrencyDetailID")
                ' ContractNumber and Closed are read without a NULL check. A NULL in either raises
                ' a conversion error, caught below, after the earlier fields were replaced.
                mstrContractNumber = sdrDetail("ContractNumber")
                ' Each NULL column clears its field.
                If Not sdrDetail.IsNull("Currency") Then
                    mstrCurrency = sdrDetail("Currency")
                Else
                    mstrCurrency = Nothing
                End If
                If Not sdrDetail.IsNull("ExchangeRate") Then
                    mdblExchangeRate = sdrDetail("ExchangeRate")
                Else
                    mdblExchangeRate = 0
                End If
                If Not sdrDetail.IsNull("MaturityDate") Then
                    mdtMaturityDate = sdrDetail("MaturityDate")
                Else
                    ' Nothing for a Date is Date.MinValue, the value Save turns back into NULL.
                    mdtMaturityDate = Nothing
                End If
                If Not sdrDetail.IsNull("DealNumber") Then
                    mstrDealNumber = sdrDetail("DealNumber")
                Else
                    mstrDealNumber = Nothing
                End If
                If Not sdrDetail.IsNull("AmountBooked") Then
                    mdblAmountBooked = sdrDetail("AmountBooked")
                Else
                    mdblAmountBooked = 0
                End If
                If Not sdrDetail.IsNull("Comments") Then
                    mstrComments = sdrDetail("Comments")
                Else
                    mstrComments = Nothing
                End If
                mbytClosed = sdrDetail("Closed")

                Retrieve = True
            End If

            dadDetail = Nothing
            dtsDetail = Nothing

            cnDetail.Close()
        Catch Exp As Exception
            mstrErrorMessage = Exp.Message
        Finally
            If Not cnDetail Is Nothing Then cnDetail.Close()
        End Try

    End Function

    Public Property ConnectString() As String
        Get
            Return mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property

    Public Property CurrencyDetailID() As Integer
        Get
            Return mintCurrencyDetailID
        End Get
        Set(ByVal Value As Integer)
            mintCurrencyDetailID = Value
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

    Public Property Currency() As String
        Get
            Return mstrCurrency
        End Get
        Set(ByVal Value As String)
            mstrCurrency = Value
        End Set
    End Property

    Public Property ExchangeRate() As Double
        Get
            Return mdblExchangeRate
        End Get
        Set(ByVal Value As Double)
            mdblExchangeRate = Value
        End Set
    End Property

    Public Property MaturityDate() As Date
        Get
            Return mdtMaturityDate
        End Get
        Set(ByVal Value As Date)
            mdtMaturityDate = Value
        End Set
    End Property

    Public Property DealNumber() As String
        Get
            Return mstrDealNumber
        End Get
        Set(ByVal Value As String)
            mstrDealNumber = Value
        End Set
    End Property

    Public Property AmountBooked() As Double
        Get
            Return mdblAmountBooked
        End Get
        Set(ByVal Value As Double)
            mdblAmountBooked = Value
        End Set
    End Property

    Public Property Comments() As String
        Get
            Return mstrComments
        End Get
        Set(ByVal Value As String)
            mstrComments = Value
        End Set
    End Property

    Public Property Closed() As Byte
        Get
            Return mbytClosed
        End Get
        Set(ByVal Value As Byte)
            mbytClosed = Value
        End Set
    End Property

End Class
