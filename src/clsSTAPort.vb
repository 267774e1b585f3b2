' Loads, saves and looks up one port record in PCSDBA.STA_PORTS on SQL Server, keeping the row's
' columns in private fields that are exposed through properties. Set ConnectString first, because
' each database method opens its own connection from it, and set PortID to choose the row.
' Retrieve fills the fields from that row. Save writes them back as an update or an insert and
' returns the resulting ID. GetCountryName follows the port's CountryID into PCSDBA.STA_COUNTRIES,
' and failures leave text in ErrorMessage, which no method clears on success.
Imports System.Data.SqlClient


''' <summary>
''' Data object for one row of PCSDBA.STA_PORTS. Its methods do not throw; they store the exception
''' text in ErrorMessage and return a default value.
''' </summary>
Public Class clsSTAPort


#Region "Variables"
    Private mstrConnection As String
    Private mstrErrorMessage As String
    ''' <summary>
    ''' Selects the row for all three queries, and Save replaces it with the new identity value
    ''' after an insert.
    ''' </summary>
    Private mintPortID As Integer
    Private mstrPort As String
    ''' <summary>
    ''' A value of 0 stands for no country and is stored as NULL.
    ''' </summary>
    Private mintCountryID As Integer
    Private mbytActive As Byte
#End Region
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Uses a nested query on the current PortID and returns an empty string when the port does not
    ''' exist or its CountryID is NULL, because the outer WHERE then matches nothing.
    ''' </summary>
    Public Function GetCountryName() As String
        GetCountryName = ""
        Try
            Dim cnSTAPort As SqlConnection
            Dim strSQL As String
            Dim cmdGetCountry As SqlCommand
            Dim adpGetCountry As SqlDataAdapter
            Dim rowGetCOuntry As DataRow
            Dim dsTemp As DataSet

            cnSTAPort = New SqlConnection
            Using cnSTAPort
            cnSTAPort.ConnectionString = mstrConnection
            cnSTAPort.Open()
            strSQL = "SELECT COUNTRYNAME" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_COUNTRIES" & vbNewLine
            strSQL = strSQL & " WHERE CountryID = " & vbNewLine
            strSQL = strSQL & " (SELECT CountryID" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PORTS" & vbNewLine
            strSQL = strSQL & " WHERE PORTID = " & mintPortID & vbNewLine & ")"

            cmdGetCountry = New SqlCommand(strSQL, cnSTAPort)
            adpGetCountry = New SqlDataAdapter
            dsTemp = New DataSet("dsLookup")
            adpGetCountry.SelectCommand = cmdGetCountry
            adpGetCountry.Fill(dsTemp, "Lookup")

            ' Any row count other than exactly one leaves the result as the empty string set at
            ' the start.
            If dsTemp.Tables(0).Rows.Count = 1 Then
                rowGetCOuntry = dsTemp.Tables(0).Rows(0)
                GetCountryName = rowGetCOuntry(0)
            End If

            adpGetCountry = Nothing
            dsTemp = Nothing
            cnSTAPort.Close()
            End Using
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Updates the row with the current PortID if one exists and inserts a new row otherwise, then
    ''' returns the PortID. For example, with PortID 0 and no matching row, a row is inserted and
    ''' its new identity is returned. It returns 0 when Port is empty or an exception occurs.
    ''' </summary>
    Public Function Save() As Integer
        
        Dim cnSTAPort As SqlConnection
        Dim strSQL As String
        Dim cmdLastID As SqlCommand
        Dim cmdInsert As SqlCommand
        Dim adpInsert As SqlDataAdapter
        Dim builder As SqlCommandBuilder
        Dim rowInsert As DataRow
        Dim dsTemp As DataSet
        Dim intNumRows As Integer
        Try
            Save = 0
            cnSTAPort = New SqlConnection
            Using cnSTAPort
            cnSTAPort.ConnectionString = mstrConnection
            cnSTAPort.Open()
            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PORTS" & vbNewLine
            strSQL = strSQL & " WHERE PortID = " & mintPortID & vbNewLine

            cmdInsert = New SqlCommand(strSQL, cnSTAPort)
            adpInsert = New SqlDataAdapter
            dsTemp = New DataSet("dsInsert")
            adpInsert.SelectCommand = cmdInsert
            adpInsert.Fill(dsTemp, "Insert")

            ' The builder generates the INSERT and UPDATE commands from the SELECT above, so it
            ' must exist before Update is called, and the SELECT has to return the key column.
            builder = New SqlCommandBuilder(adpInsert)

                If dsTemp.Tables(0).Rows.Count = 0 Then
                    rowInsert = dsTemp.Tables(0).NewRow()
                    dsTemp.Tables(0).Rows.Add(rowInsert)
                Else
                    rowInsert = dsTemp.Tables(0).Rows(0)
                End If
                ' Port is checked here, after a new row may already be in the DataSet but before
                ' Update, so nothing is written. Port set to Nothing also fails this test, Exit
                ' Function returns 0, and the Using block still disposes the connection.
                If mstrPort <> "" Then
                    rowInsert("Port") = mstrPort
                Else
                    mstrErrorMessage = "The property for string field Port cannot be null."
                    Exit Function
                End If

                ' Writes 0 as NULL, which mirrors how Retrieve reads NULL back as 0.
                If mintCountryID = 0 Then
                    rowInsert("CountryID") = DBNull.Value
                Else
                    rowInsert("CountryID") = mintCountryID
                End If

                rowInsert("Active") = mbytActive

                ' A row added above is sent as an INSERT, and a row that already existed is sent
                ' as an UPDATE. The return value is the number of rows affected.
                intNumRows = adpInsert.Update(dsTemp, "Insert")
                If intNumRows = 1 Then
                    ' A null PortID in the row means an insert took place, so the generated
                    ' identity has to be fetched. After an update, the existing PortID is kept.
                    If rowInsert.IsNull("PortID") Then
                        cmdLastID = New SqlCommand()
                        cmdLastID.Connection = cnSTAPort
                        ' @@IDENTITY is scoped to the session, so it must run on this same open
                        ' connection.
                        cmdLastID.CommandText = "SELECT @@IDENTITY"
                        mintPortID = cmdLastID.ExecuteScalar
                    End If
                End If
            End Using
            ' After an update, or when Update affected some other number of rows, this returns the
            ' PortID the object already held.
            Save = mintPortID

            adpInsert = Nothing
            dsTemp = Nothing

            cnSTAPort.Close()
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when exactly one row matches. Otherwise every field keeps its previous
    ''' value and the result is False.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Dim cnSTAPort As SqlConnection
        Dim strSQL As String
        Dim cmdRetrieve As SqlCommand
        Dim adpRetrieve As SqlDataAdapter
        Dim rowRetrieve As DataRow
        Dim dsTemp As DataSet
        Try
            Retrieve = False
            cnSTAPort = New SqlConnection
            Using cnSTAPort
            cnSTAPort.ConnectionString = mstrConnection
            cnSTAPort.Open()
            strSQL = "SELECT *" & vbNewLine
            strSQL = strSQL & " FROM PCSDBA.STA_PORTS" & vbNewLine
            strSQL = strSQL & " WHERE PortID = " & mintPortID & vbNewLine

            cmdRetrieve = New SqlCommand(strSQL, cnSTAPort)
            adpRetrieve = New SqlDataAdapter
            dsTemp = New DataSet("dsLookup")
            adpRetrieve.SelectCommand = cmdRetrieve
            adpRetrieve.Fill(dsTemp, "Lookup")

            If dsTemp.Tables(0).Rows.Count = 1 Then
                rowRetrieve = dsTemp.Tables(0).Rows(0)
                mintPortID = rowRetrieve("PortID")
                mstrPort = rowRetrieve("Port")
                ' A NULL CountryID means no country and is read as 0.
                If Not rowRetrieve.IsNull("CountryID") Then
                    mintCountryID = rowRetrieve("CountryID")
                Else
                    mintCountryID = 0
                End If
                mbytActive = rowRetrieve("Active")
                Retrieve = True
            End If

            adpRetrieve = Nothing
            dsTemp = Nothing
            cnSTAPort.Close()
            End Using
        Catch ex As Exception
            mstrErrorMessage = ex.Message
        End Try
    End Function
#Region "Properties"
    Public Property ConnectString() As String
        Get
            Return mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Keeps the text of the most recent failure until a caller overwrites it. For example, setting
    ''' it to an empty string before a call lets the caller tell whether that call failed.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return mstrErrorMessage
        End Get
        Set(ByVal Value As String)
            mstrErrorMessage = Value
        End Set
    End Property
    Public Property PortID() As Integer
        Get
            Return mintPortID
        End Get
        Set(ByVal Value As Integer)
            mintPortID = Value
        End Set
    End Property
    Public Property Port() As String
        Get
            Return mstrPort
        End Get
        Set(ByVal Value As String)
            mstrPort = Value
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
    Public Property Active() As Byte
        Get
            Return mbytActive
        End Get
        Set(ByVal Value As Byte)
            mbytActive = Value
        End Set
    End Property
#End Region
End Class
