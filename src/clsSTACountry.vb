' Reads and writes one row of PCSDBA.STA_COUNTRIES selected by CountryID, holding each column in a
' private field behind a property. A caller sets ConnectString and CountryID first. It then either
' calls Retrieve to copy the stored row into the fields, or sets the fields and calls Save, which
' updates the matching row or inserts a new one. Save returns the row key and also stores it in
' CountryID, so a later call on the same object targets the row just written. Exceptions inside
' either method's Try block are caught and reported through ErrorMessage, with a 0 or False
' result.
Imports System.Data.SqlClient

Public Class clsSTACountry

    Private mstrConnection As String
    ''' <summary>
    ''' Save and Retrieve only ever assign this field, on a failed check or a caught exception;
    ''' neither clears it, so text from an earlier call can remain after a later call succeeds.
    ''' </summary>
    Private mstrErrorMessage As String

    Private mintCountryID As Integer
    Private mstrCountryName As String
    Private mstrCurrency As String
    ''' <summary>
    ''' This rate and the three below it are written to the row as they stand, so 0 is saved as 0
    ''' rather than NULL.
    ''' </summary>
    Private mdblLc As Double
    Private mdblDuty As Double
    Private mdblCommission As Double
    Private mdblCreditInsurance As Double
    Private mbytActive As Byte

    ''' <summary>
    ''' Loads the row whose key equals CountryID, edits it or adds a new one, and lets the adapter
    ''' write it back. Returns the row's key once Update completes without error, and 0 when
    ''' CountryName is empty or any step throws.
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
        Dim blnNewRow As Boolean

        ' 0 is the failure result; it is kept by the early exit below and whenever the Try block
        ' throws before the key is assigned at its end.
        Save = 0

        Try
            cnDetail = New SqlConnection
            cnDetail.ConnectionString = mstrConnection
            cnDetail.Open()

            strSQL = "SELECT *" & vbCrLf & _
                       " FROM PCSDBA.STA_COUNTRIES" & vbCrLf & _
                       " WHERE CountryID = " & mintCountryID & vbCrLf

            Dim cmdInsert As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsInsert")

            dadDetail.SelectCommand = cmdInsert
            dadDetail.Fill(dtsDetail, "Insert")

            ' The builder generates the INSERT and UPDATE commands that Update needs from this
            ' SELECT, so it has to exist before Update runs.
            dbcDetail = New SqlCommandBuilder(dadDetail)

            Using cnDetail
                ' No row back means an insert: a blank row is added and Update issues an INSERT. A
                ' found row is edited in place and Update issues an UPDATE.
                If dtsDetail.Tables(0).Rows.Count = 0 Then
                    sdrDetail = dtsDetail.Tables(0).NewRow
                    dtsDetail.Tables(0).Rows.Add(sdrDetail)
                    blnNewRow = True
                Else
                    sdrDetail = dtsDetail.Tables(0).Rows(0)
                End If

                ' Do the field mapping here
                
				If mstrCountryName <> "" Then
                    ' Visual Basic treats Nothing as equal to "", so both an unset and an empty
                    ' name end the save here, with Save still 0, nothing written, and the
                    ' connection disposed by the Using on the way out.
                    sdrDetail("CountryName") = mstrCountryName
                Else
                    mstrErrorMessage = "The property for string field CountryName cannot be null."
                    Exit Function    ' Exit here
                End If

                If mstrCurrency <> "" Then
                    sdrDetail("Currency") = mstrCurrency
                Else
                    ' An empty or unset currency is stored as NULL, so a NULL currency survives a
                    ' Retrieve followed by a Save.
                    sdrDetail("Currency") = System.DBNull.Value
                End If

                sdrDetail("LC") = mdblLc
                sdrDetail("Duty") = mdblDuty
                sdrDetail("Commission") = mdblCommission
                sdrDetail("CreditInsurance") = mdblCreditInsurance
                sdrDetail("Active") = mbytActive


                intResult = dadDetail.Update(dtsDetail, "Insert")

                If intResult = 1 Then
                    ' The key is read whenever a new record was inserted, including for a non-zero
                    ' CountryID that matched no row.
                    If blnNewRow Then
                        objCommand = New SqlCommand
                        objCommand.Connection = cnDetail
                        ' Runs on the connection that performed the insert, so it reads the last
                        ' identity value generated on it, converted to Integer for CountryID.
                        objCommand.CommandText = "SELECT @@IDENTITY"
                        mintCountryID = CType(objCommand.ExecuteScalar(), Integer)
                    End If
                End If
            End Using

            Save = mintCountryID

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
    ''' Copies the row whose key equals CountryID into the fields and returns True; when no single
    ''' row matches, it returns False and leaves every field unchanged.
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
                       " FROM PCSDBA.STA_COUNTRIES" & vbCrLf & _
                       " WHERE CountryID = " & mintCountryID & vbCrLf

            Dim cmdSelect As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsLookup")

            'Fill the dataset.
            dadDetail.SelectCommand = cmdSelect
            dadDetail.Fill(dtsDetail, "Lookup")

            If dtsDetail.Tables(0).Rows.Count = 1 Then

                sdrDetail = dtsDetail.Tables(0).Rows(0)

                ' Do the field mapping here
                
				mintCountryID = sdrDetail("CountryID")
                ' Only Currency is checked for NULL. A NULL in any other column raises a
                ' conversion error, caught below, after the fields above it have already been
                ' replaced.
                mstrCountryName = sdrDetail("CountryName")
                ' A NULL Currency clears the field.
                If Not sdrDetail.IsNull("Currency") Then
                    mstrCurrency = sdrDetail("Currency")
                Else
                    mstrCurrency = Nothing
                End If
                mdblLc = sdrDetail("LC")
                mdblDuty = sdrDetail("Duty")
                mdblCommission = sdrDetail("Commission")
                mdblCreditInsurance = sdrDetail("CreditInsurance")
                mbytActive = sdrDetail("Active")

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

    Public Property CountryID() As Integer
        Get
            Return mintCountryID
        End Get
        Set(ByVal Value As Integer)
            mintCountryID = Value
        End Set
    End Property

    Public Property CountryName() As String
        Get
            Return mstrCountryName
        End Get
        Set(ByVal Value As String)
            mstrCountryName = Value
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

    Public Property Lc() As Double
        Get
            Return mdblLc
        End Get
        Set(ByVal Value As Double)
            mdblLc = Value
        End Set
    End Property

    Public Property Duty() As Double
        Get
            Return mdblDuty
        End Get
        Set(ByVal Value As Double)
            mdblDuty = Value
        End Set
    End Property

    Public Property Commission() As Double
        Get
            Return mdblCommission
        End Get
        Set(ByVal Value As Double)
            mdblCommission = Value
        End Set
    End Property

    Public Property CreditInsurance() As Double
        Get
            Return mdblCreditInsurance
        End Get
        Set(ByVal Value As Double)
            mdblCreditInsurance = Value
        End Set
    End Property

    Public Property Active() As Byte
        Get
            Return mbytActive
        End Get
        Set(ByVal Value As Byte)
            mbytActive = Value
        End Set
    End Property

End Class
