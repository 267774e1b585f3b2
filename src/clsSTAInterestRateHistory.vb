' Keeps one row of PCSDBA.STA_INTERESTRATEHISTORY, holding a date of change, a currency and a new
' rate, keyed by ChangeID. Retrieve loads the row for the current ChangeID into the properties.
' Save writes the properties back, updating that row or inserting a new one, and returns the key,
' which it also stores in ChangeID. Save refuses to write without both a date and a currency.
' Failures surface through ErrorMessage with a 0 or False result.
Imports System.Data.SqlClient

Public Class clsSTAInterestRateHistory

    Private mstrConnection As String
    Private mstrErrorMessage As String

    Private mintChangeID As Integer
    Private mdtDateOfChange As Date
    Private mstrCurrency As String
    Private mdblNewRate As Double

    ''' <summary>
    ''' Looks up the row for ChangeID, adds a new row when none exists, maps the fields and calls
    ''' Update. Returns the key, or 0 after a failed check or a caught exception.
    ''' </summary>
    Public Function Save() As Integer

        ' Starting at Nothing lets the Finally block test it even if the connection was never
        ' created.
        Dim cnDetail As SqlConnection = Nothing
        Dim dadDetail As SqlDataAdapter
        Dim dtsDetail As DataSet
        Dim dbcDetail As SqlCommandBuilder
        Dim sdrDetail As DataRow
        Dim objCommand As SqlCommand
        Dim strSQL As String
        Dim intResult As Integer
        Dim blnNewRow As Boolean = False

        Save = 0

        Try
            cnDetail = New SqlConnection
            cnDetail.ConnectionString = mstrConnection
            cnDetail.Open()

            strSQL = "SELECT *" & vbCrLf & _
                       " FROM PCSDBA.STA_INTERESTRATEHISTORY" & vbCrLf & _
                       " WHERE ChangeID = " & mintChangeID & vbCrLf

            Dim cmdInsert As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsInsert")

            dadDetail.SelectCommand = cmdInsert
            dadDetail.Fill(dtsDetail, "Insert")

            ' Update depends on the INSERT and UPDATE commands this builder derives from the
            ' SELECT.
            dbcDetail = New SqlCommandBuilder(dadDetail)

            Using cnDetail
                ' An empty result, from a key that matches no row, means the new row is inserted;
                ' otherwise the fetched row is updated.
                If dtsDetail.Tables(0).Rows.Count = 0 Then
                    sdrDetail = dtsDetail.Tables(0).NewRow
                    dtsDetail.Tables(0).Rows.Add(sdrDetail)
                    blnNewRow = True
                Else
                    sdrDetail = dtsDetail.Tables(0).Rows(0)
                End If

                ' Do the field mapping here
                
				If mdtDateOfChange <> Date.MinValue Then
                   ' Date.MinValue is the default of an unset Date, so a DateOfChange that was
                   ' never assigned ends the save here.
                   sdrDetail("DateOfChange") = mdtDateOfChange
                Else
                    mstrErrorMessage = "The property for date field DateOfChange cannot be null."
                    ' Leaving through the Using disposes the connection, and Save keeps its 0.
                    Exit Function    ' Exit here
                End If

                If mstrCurrency <> "" Then
                    ' Nothing and "" compare equal in Visual Basic, so both an unset and an empty
                    ' currency are refused.
                    sdrDetail("Currency") = mstrCurrency
                Else
                    mstrErrorMessage = "The property for string field Currency cannot be null."
                    Exit Function    ' Exit here
                End If

                ' Saved as given, so a rate of 0 is stored as 0 rather than rejected.
                sdrDetail("NewRate") = mdblNewRate


                intResult = dadDetail.Update(dtsDetail, "Insert")

                If intResult = 1 Then
                    If blnNewRow Then
                        objCommand = New SqlCommand
                        objCommand.Connection = cnDetail
                        objCommand.CommandText = "SELECT @@IDENTITY"
                        ' Uses the same connection as the insert, so this reads the last identity
                        ' value that connection produced.
                        mintChangeID = CType(objCommand.ExecuteScalar(), Integer)
                    End If
                End If
            End Using

            Save = mintChangeID

            dadDetail = Nothing
            dtsDetail = Nothing

            cnDetail.Close()
        Catch Exp As Exception
            mstrErrorMessage = Exp.Message
        Finally
            ' Disposing closes the connection when an exception struck before the Using took it
            ' over.
            If cnDetail IsNot Nothing Then cnDetail.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns True only when exactly one row matches ChangeID; otherwise the fields are left
    ''' untouched.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim cnDetail As SqlConnection = Nothing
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
                       " FROM PCSDBA.STA_INTERESTRATEHISTORY" & vbCrLf & _
                       " WHERE ChangeID = " & mintChangeID & vbCrLf

            Dim cmdSelect As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsLookup")

            'Fill the dataset.
            dadDetail.SelectCommand = cmdSelect
            dadDetail.Fill(dtsDetail, "Lookup")

            If dtsDetail.Tables(0).Rows.Count = 1 Then

                sdrDetail = dtsDetail.Tables(0).Rows(0)

                ' Do the field mapping here
                
				mintChangeID = sdrDetail("ChangeID")
                ' No column is checked for NULL. A NULL raises a conversion error that is caught
                ' below, leaving Retrieve False.
                mdtDateOfChange = sdrDetail("DateOfChange")
                mstrCurrency = sdrDetail("Currency")
                mdblNewRate = sdrDetail("NewRate")

                Retrieve = True
            End If

            dadDetail = Nothing
            dtsDetail = Nothing

            cnDetail.Close()
        Catch Exp As Exception
            mstrErrorMessage = Exp.Message
        Finally
            If cnDetail IsNot Nothing Then cnDetail.Dispose()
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

    Public Property ChangeID() As Integer
        Get
            Return mintChangeID
        End Get
        Set(ByVal Value As Integer)
            mintChangeID = Value
        End Set
    End Property

    Public Property DateOfChange() As Date
        Get
            Return mdtDateOfChange
        End Get
        Set(ByVal Value As Date)
            mdtDateOfChange = Value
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

    Public Property NewRate() As Double
        Get
            Return mdblNewRate
        End Get
        Set(ByVal Value As Double)
            mdblNewRate = Value
        End Set
    End Property

End Class
