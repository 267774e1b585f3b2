' Stores and loads one row of PCSDBA.STA_PACKINGS, holding PackingCode, Packing and Active values,
' keyed by PackingID. Retrieve copies the row for the current PackingID into the properties. Save
' writes the properties back, updating the row it finds or inserting a new one. It then returns
' the key and keeps it in PackingID, so later calls reach the same row. Both text columns must be
' non-empty before Save writes anything. Caught exceptions and failed checks are reported through
' ErrorMessage with a 0 or False result.
Imports System.Data.SqlClient

Public Class clsSTAPacking

    Private mstrConnection As String
    Private mstrErrorMessage As String

    Private mintPackingID As Integer
    Private mstrPackingCode As String
    Private mstrPacking As String
    ''' <summary>
    ''' Saved and loaded unchanged; Save applies no check to it.
    ''' </summary>
    Private mbytActive As Byte

    ''' <summary>
    ''' Finds the row for PackingID, adds one if none comes back, maps the fields and calls Update.
    ''' Returns the key, or 0 after a failed check or a caught exception.
    ''' </summary>
    Public Function Save() As Integer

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
                       " FROM PCSDBA.STA_PACKINGS" & vbCrLf & _
                       " WHERE PackingID = " & mintPackingID & vbCrLf

            Dim cmdInsert As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsInsert")

            dadDetail.SelectCommand = cmdInsert
            dadDetail.Fill(dtsDetail, "Insert")

            ' Supplies the INSERT and UPDATE commands Update uses, derived from the SELECT above.
            dbcDetail = New SqlCommandBuilder(dadDetail)

            Using cnDetail
                ' A key with no matching row gives an empty table, so a new row is added and
                ' inserted; otherwise the fetched row is updated in place.
                If dtsDetail.Tables(0).Rows.Count = 0 Then
                    sdrDetail = dtsDetail.Tables(0).NewRow
                    dtsDetail.Tables(0).Rows.Add(sdrDetail)
                    blnNewRow = True
                Else
                    sdrDetail = dtsDetail.Tables(0).Rows(0)
                End If

                ' Do the field mapping here
                
				If mstrPackingCode <> "" Then
                    ' Visual Basic compares Nothing as equal to "", so an unset or empty code ends
                    ' the save with 0 and no database write.
                    sdrDetail("PackingCode") = mstrPackingCode
                Else
                    mstrErrorMessage = "The property for string field PackingCode cannot be null."
                    ' The Using disposes the connection on this exit.
                    Exit Function    ' Exit here
                End If

                If mstrPacking <> "" Then
                    ' The same rule applies to Packing, checked only after PackingCode passes.
                    sdrDetail("Packing") = mstrPacking
                Else
                    mstrErrorMessage = "The property for string field Packing cannot be null."
                    Exit Function    ' Exit here
                End If

                sdrDetail("Active") = mbytActive


                intResult = dadDetail.Update(dtsDetail, "Insert")

                If intResult = 1 Then
                    ' Only an inserted row needs its key read back; an updated row keeps the
                    ' PackingID the caller set.
                    If blnNewRow Then
                        objCommand = New SqlCommand
                        objCommand.Connection = cnDetail
                        objCommand.CommandText = "SELECT @@IDENTITY"
                        ' Reads the last identity value generated on the connection that did the
                        ' insert and converts it to Integer.
                        mintPackingID = CType(objCommand.ExecuteScalar(), Integer)
                    End If
                End If
            End Using

            Save = mintPackingID

            dadDetail = Nothing
            dtsDetail = Nothing

            cnDetail.Close()
        Catch Exp As Exception
            mstrErrorMessage = Exp.Message
        Finally
            ' Disposing closes the connection if an exception occurred before the Using block took
            ' it over.
            If cnDetail IsNot Nothing Then cnDetail.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns True and fills the fields only when exactly one row matches PackingID; otherwise the
    ''' fields stay as they were.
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
                       " FROM PCSDBA.STA_PACKINGS" & vbCrLf & _
                       " WHERE PackingID = " & mintPackingID & vbCrLf

            Dim cmdSelect As New SqlCommand(strSQL, cnDetail)

            dadDetail = New SqlDataAdapter
            dtsDetail = New DataSet("dsLookup")

            'Fill the dataset.
            dadDetail.SelectCommand = cmdSelect
            dadDetail.Fill(dtsDetail, "Lookup")

            If dtsDetail.Tables(0).Rows.Count = 1 Then

                sdrDetail = dtsDetail.Tables(0).Rows(0)

                ' Do the field mapping here
                
				mintPackingID = sdrDetail("PackingID")
                ' No column is checked for NULL. A NULL raises a conversion error that is caught
                ' below, after PackingID has already been reassigned.
                mstrPackingCode = sdrDetail("PackingCode")
                mstrPacking = sdrDetail("Packing")
                mbytActive = sdrDetail("Active")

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

    Public Property PackingID() As Integer
        Get
            Return mintPackingID
        End Get
        Set(ByVal Value As Integer)
            mintPackingID = Value
        End Set
    End Property

    Public Property PackingCode() As String
        Get
            Return mstrPackingCode
        End Get
        Set(ByVal Value As String)
            mstrPackingCode = Value
        End Set
    End Property

    Public Property Packing() As String
        Get
            Return mstrPacking
        End Get
        Set(ByVal Value As String)
            mstrPacking = Value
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
