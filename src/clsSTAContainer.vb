' Maps one row of PCSDBA.STA_CONTAINERS to private fields exposed as read/write properties, and
' loads, saves and deletes that row on SQL Server. A caller sets ConnectString and either
' ContainerID or ContainerNumber with ContractNumber. It then calls a retrieve method to fill the
' fields, changes properties, and calls Save, which updates the matching row or inserts a new one
' and stores the new identity in ContainerID. For most columns, 0, DateTime.MinValue and Nothing
' or empty strings in the fields stand for SQL NULL, both when reading and when writing. Each
' method opens and closes its own connection and reports failures through ErrorMessage and its
' return value instead of throwing, except a failed open in Delete.
Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient


''' <summary>
''' A new instance holds language defaults: ContainerID 0, strings Nothing, dates DateTime.MinValue
''' and numbers 0. Save writes those as NULL columns and, when no row has ContainerID 0, inserts the
''' instance as a new row.
''' </summary>
Public Class clsSTAContainer

#Region " Class Member Declarations "
    ''' <summary>
    ''' Every data method opens its own connection from this string. Failures write the error
    ''' message, and no method here clears it, so a message can remain from an earlier call; read it
    ''' only after a call returned False or 0.
    ''' </summary>
    Private mstrConnection, mstrErrorMessage As String
    ''' <summary>
    ''' Row key used by Retrieve, Save and Delete. RetrieveFromNumbersOrID overwrites it with the
    ''' found row's ID, and Save overwrites it with the new identity after an insert.
    ''' </summary>
    Private mintContainerID As Integer
    Private mstrContainerNumber As String
    Private mstrContractNumber As String
    Private mstrBol As String
    Private mstrVesselNames As String
    ''' <summary>
    ''' Date fields use DateTime.MinValue, the value of Nothing for Date, to stand for a NULL column
    ''' on both retrieve and save.
    ''' </summary>
    Private mdtEtd As Date
    Private mdtFinalETA As Date
    Private mdtDocsIN As Date
    Private mdtDocsOUT As Date
    ''' <summary>
    ''' Integer and Double fields use 0 to stand for NULL, so Save writes a 0 as NULL.
    ''' </summary>
    Private mintShippingLine As Integer
    Private mstrDocsTo As String
    Private mintColdStore As Integer
    Private mdtDelivered As Date
    Private mdtFinalInvoice As Date
    Private mbytSpecial As Byte
    Private mdtArriveColdStore As Date
    Private mstrSize As String
    Private mstrInvoiceNumber As String
    Private mintShippingID As Integer
    Private mstrColdStoreRef As String
    Private mstrInsCertNo As String
    Private mstrInsCertCurr As String
    Private mdblInsValue As Double
    Private mdtInsCertDate As Date
    Private mstrNotes As String
    Private mblnTesting As Boolean
#End Region

#Region " Class Property Declarations "
    Public Property ConnectString() As String
        Get
            ConnectString = mstrConnection
        End Get
        Set(ByVal Value As String)
            mstrConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the message of the last caught exception or failed Save validation.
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
    ''' Set this before Retrieve, Save or Delete, which all look the row up by it.
    ''' </summary>
    Public Property ContainerID() As Integer
        Get
            ContainerID = mintContainerID
        End Get
        Set(ByVal Value As Integer)
            mintContainerID = Value
        End Set
    End Property

    Public Property ContainerNumber() As String
        Get
            ContainerNumber = mstrContainerNumber
        End Get
        Set(ByVal Value As String)
            mstrContainerNumber = Value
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

    Public Property Bol() As String
        Get
            Bol = mstrBol
        End Get
        Set(ByVal Value As String)
            mstrBol = Value
        End Set
    End Property

    Public Property VesselNames() As String
        Get
            VesselNames = mstrVesselNames
        End Get
        Set(ByVal Value As String)
            mstrVesselNames = Value
        End Set
    End Property

    Public Property Etd() As Date
        Get
            Etd = mdtEtd
        End Get
        Set(ByVal Value As Date)
            mdtEtd = Value
        End Set
    End Property

    Public Property FinalETA() As Date
        Get
            FinalETA = mdtFinalETA
        End Get
        Set(ByVal Value As Date)
            mdtFinalETA = Value
        End Set
    End Property

    Public Property DocsIN() As Date
        Get
            DocsIN = mdtDocsIN
        End Get
        Set(ByVal Value As Date)
            mdtDocsIN = Value
        End Set
    End Property

    Public Property DocsOUT() As Date
        Get
            DocsOUT = mdtDocsOUT
        End Get
        Set(ByVal Value As Date)
            mdtDocsOUT = Value
        End Set
    End Property

    Public Property ShippingLine() As Integer
        Get
            ShippingLine = mintShippingLine
        End Get
        Set(ByVal Value As Integer)
            mintShippingLine = Value
        End Set
    End Property

    Public Property DocsTo() As String
        Get
            DocsTo = mstrDocsTo
        End Get
        Set(ByVal Value As String)
            mstrDocsTo = Value
        End Set
    End Property

    Public Property ColdStore() As Integer
        Get
            ColdStore = mintColdStore
        End Get
        Set(ByVal Value As Integer)
            mintColdStore = Value
        End Set
    End Property

    Public Property Delivered() As Date
        Get
            Delivered = mdtDelivered
        End Get
        Set(ByVal Value As Date)
            mdtDelivered = Value
        End Set
    End Property

    Public Property FinalInvoice() As Date
        Get
            FinalInvoice = mdtFinalInvoice
        End Get
        Set(ByVal Value As Date)
            mdtFinalInvoice = Value
        End Set
    End Property

    Public Property Special() As Byte
        Get
            Special = mbytSpecial
        End Get
        Set(ByVal Value As Byte)
            mbytSpecial = Value
        End Set
    End Property

    Public Property ArriveColdStore() As Date
        Get
            ArriveColdStore = mdtArriveColdStore
        End Get
        Set(ByVal Value As Date)
            mdtArriveColdStore = Value
        End Set
    End Property

    Public Property Size() As String
        Get
            Size = mstrSize
        End Get
        Set(ByVal Value As String)
            mstrSize = Value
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

    Public Property ShippingID() As Integer
        Get
            ShippingID = mintShippingID
        End Get
        Set(ByVal Value As Integer)
            mintShippingID = Value
        End Set
    End Property

    Public Property ColdStoreRef() As String
        Get
            ColdStoreRef = mstrColdStoreRef
        End Get
        Set(ByVal Value As String)
            mstrColdStoreRef = Value
        End Set
    End Property

    Public Property InsCertNo() As String
        Get
            InsCertNo = mstrInsCertNo
        End Get
        Set(ByVal Value As String)
            mstrInsCertNo = Value
        End Set
    End Property

    Public Property InsCertCurr() As String
        Get
            InsCertCurr = mstrInsCertCurr
        End Get
        Set(ByVal Value As String)
            mstrInsCertCurr = Value
        End Set
    End Property

    Public Property InsValue() As Double
        Get
            InsValue = mdblInsValue
        End Get
        Set(ByVal Value As Double)
            mdblInsValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the column CertDate, not InsCertDate, by both retrieve methods and Save.
    ''' </summary>
    Public Property InsCertDate() As Date
        Get
            InsCertDate = mdtInsCertDate
        End Get
        Set(ByVal Value As Date)
            mdtInsCertDate = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Notes = mstrNotes
        End Get
        Set(ByVal Value As String)
            mstrNotes = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Loads the row either by ContainerID (blnByID True) or by the ContainerNumber and
    ''' ContractNumber pair, and copies every column into the fields. It returns True only when
    ''' exactly one row matches. Zero or several matches return False with no field changed and
    ''' ErrorMessage untouched. Any exception, including a failed open, is caught, its message is
    ''' stored in ErrorMessage, and False is returned.
    ''' </summary>
    Public Function RetrieveFromNumbersOrID(ByVal blnByID As Boolean) As Boolean

        RetrieveFromNumbersOrID = False

        Dim cnCN As New SqlConnection
        Try
            Dim strSQL As String
            cnCN.ConnectionString = mstrConnection
            cnCN.Open()

            strSQL = "SELECT *" & vbCrLf
            strSQL &= " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
            ' The Integer ID is concatenated into the text, while the two string keys are passed
            ' below as parameters.
            If blnByID Then
                strSQL &= " WHERE ContainerID = " & mintContainerID
            Else
                strSQL &= " WHERE ContainerNumber = @ContainerNumber" & vbCrLf
                strSQL &= " AND ContractNumber = @ContractNumber"
            End If

            Dim cmdSelect As New SqlCommand(strSQL, cnCN)
            If Not blnByID Then
                ' If(x, "") turns a Nothing property into an empty string. AddWithValue with
                ' Nothing would leave the parameter without a value and the command would fail,
                ' whereas an empty key just matches rows whose column is empty.
                cmdSelect.Parameters.AddWithValue("@ContainerNumber", If(mstrContainerNumber, ""))
                cmdSelect.Parameters.AddWithValue("@ContractNumber", If(mstrContractNumber, ""))
            End If
            Dim daAdapt As New SqlDataAdapter
            Dim dsMyData As New DataSet("dsLookup")
            daAdapt.SelectCommand = cmdSelect
            ' Fill finds the connection already open and leaves it open, so the Finally below is
            ' what closes it.
            daAdapt.Fill(dsMyData, "Lookup")

            ' Example: the same container number entered twice under one contract yields two rows,
            ' so nothing is loaded and the result is False.
            If dsMyData.Tables(0).Rows.Count = 1 Then
                Dim MyRow As DataRow
                MyRow = dsMyData.Tables(0).Rows(0)
                ' These three columns and Special are read without an IsNull check. A NULL in any
                ' of them makes the conversion throw, and the Catch records the message and
                ' returns False, but fields assigned before that point keep their new values.
                mintContainerID = CInt(MyRow.Item("ContainerID"))
                mstrContainerNumber = CStr(MyRow.Item("ContainerNumber"))
                mstrContractNumber = CStr(MyRow.Item("ContractNumber"))
                ' A NULL column sets its field to 0, 1/1/0001 or Nothing, as on a fresh instance,
                ' and Save writes that back as NULL.
                If Not MyRow.IsNull("BOL") Then
                    mstrBol = CStr(MyRow.Item("BOL"))
                Else
                    mstrBol = Nothing
                End If
                If Not MyRow.IsNull("VesselNames") Then
                    mstrVesselNames = CStr(MyRow.Item("VesselNames"))
                Else
                    mstrVesselNames = Nothing
                End If
                If Not MyRow.IsNull("ETD") Then
                    mdtEtd = CDate(MyRow.Item("ETD"))
                Else
                    mdtEtd = Nothing
                End If
                If Not MyRow.IsNull("FinalETA") Then
                    mdtFinalETA = CDate(MyRow.Item("FinalETA"))
                Else
                    mdtFinalETA = Nothing
                End If
                If Not MyRow.IsNull("DocsIN") Then
                    mdtDocsIN = CDate(MyRow.Item("DocsIN"))
                Else
                    mdtDocsIN = Nothing
                End If
                If Not MyRow.IsNull("DocsOUT") Then
                    mdtDocsOUT = CDate(MyRow.Item("DocsOUT"))
                Else
                    mdtDocsOUT = Nothing
                End If
                If Not MyRow.IsNull("ShippingLine") Then
                    mintShippingLine = CInt(MyRow.Item("ShippingLine"))
                Else
                    mintShippingLine = 0
                End If
                If Not MyRow.IsNull("DocsTo") Then
                    mstrDocsTo = CStr(MyRow.Item("DocsTo"))
                Else
                    mstrDocsTo = Nothing
                End If
                If Not MyRow.IsNull("ColdStore") Then
                    mintColdStore = CInt(MyRow.Item("ColdStore"))
                Else
                    mintColdStore = 0
                End If
                If Not MyRow.IsNull("Delivered") Then
                    mdtDelivered = CDate(MyRow.Item("Delivered"))
                Else
                    mdtDelivered = Nothing
                End If
                If Not MyRow.IsNull("FinalInvoice") Then
                    mdtFinalInvoice = CDate(MyRow.Item("FinalInvoice"))
                Else
                    mdtFinalInvoice = Nothing
                End If
                ' Special is copied unconditionally, matching Save, which always writes it.
                mbytSpecial = CByte(MyRow.Item("Special"))
                If Not MyRow.IsNull("ArriveColdStore") Then
                    mdtArriveColdStore = CDate(MyRow.Item("ArriveColdStore"))
                Else
                    mdtArriveColdStore = Nothing
                End If
                If Not MyRow.IsNull("Size") Then
                    mstrSize = CStr(MyRow.Item("Size"))
                Else
                    mstrSize = Nothing
                End If
                If Not MyRow.IsNull("InvoiceNumber") Then
                    mstrInvoiceNumber = CStr(MyRow.Item("InvoiceNumber"))
                Else
                    mstrInvoiceNumber = Nothing
                End If
                If Not MyRow.IsNull("ShippingID") Then
                    mintShippingID = CInt(MyRow.Item("ShippingID"))
                Else
                    mintShippingID = 0
                End If
                If Not MyRow.IsNull("ColdStoreRef") Then
                    mstrColdStoreRef = CStr(MyRow.Item("ColdStoreRef"))
                Else
                    mstrColdStoreRef = Nothing
                End If
                If Not MyRow.IsNull("InsCertNo") Then
                    mstrInsCertNo = CStr(MyRow.Item("InsCertNo"))
                Else
                    mstrInsCertNo = Nothing
                End If
                If Not MyRow.IsNull("InsCertCurr") Then
                    mstrInsCertCurr = CStr(MyRow.Item("InsCertCurr"))
                Else
                    mstrInsCertCurr = Nothing
                End If
                If Not MyRow.IsNull("InsValue") Then
                    mdblInsValue = CDbl(MyRow.Item("InsValue"))
                Else
                    mdblInsValue = 0
                End If
                If Not MyRow.IsNull("CertDate") Then
                    mdtInsCertDate = CDate(MyRow.Item("CertDate"))
                Else
                    mdtInsCertDate = Nothing
                End If
                If Not MyRow.IsNull("Notes") Then
                    mstrNotes = CStr(MyRow.Item("Notes"))
                Else
                    mstrNotes = Nothing
                End If

                ' Set only after every field is assigned, so a conversion failure part way through
                ' leaves the result False.
                RetrieveFromNumbersOrID = True
            End If

            daAdapt = Nothing
            dsMyData = Nothing
        Catch excError As Exception
            mstrErrorMessage = excError.Message
        Finally
            ' Runs on success, no match and failure alike; Close on a connection that never opened
            ' does nothing.
            cnCN.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes the fields to the row with the current ContainerID, inserting a row when none
    ''' matches, and returns the ContainerID afterwards. That is the same ID after an update and the
    ''' new identity after an insert. It is 0 when validation fails or an exception is caught, and
    ''' ErrorMessage then holds the reason.
    ''' </summary>
    Public Function Save() As Integer
        Save = 0
        Dim cnCN As New SqlConnection
        Try
            Dim strSQL As String
            cnCN.ConnectionString = mstrConnection
            cnCN.Open()

            ' This SELECT both tells whether the row exists and supplies the schema from which the
            ' SqlCommandBuilder below derives its INSERT and UPDATE. The builder needs the key
            ' column in this result to build the UPDATE.
            strSQL = "SELECT *" & vbCrLf
            strSQL &= " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
            strSQL &= " WHERE ContainerID = " & mintContainerID & vbCrLf

            Dim cmdSelect As New SqlCommand(strSQL, cnCN)
            Dim daAdapt As New SqlDataAdapter
            Dim dsMyData As New DataSet("dsInsert")
            daAdapt.SelectCommand = cmdSelect
            daAdapt.Fill(dsMyData, "Insert")

            Dim MyRow As DataRow
            ' Constructing the builder with daAdapt attaches it, so daAdapt.Update uses the
            ' commands it generates from the SELECT.
            Dim MyBuilder As New SqlCommandBuilder(daAdapt)
            Dim MyCommand As SqlCommand
            ' MyConnection is only a second reference to cnCN, kept for the inner Finally to
            ' dispose.
            Dim MyConnection As SqlConnection = cnCN
            Dim intResults As Integer
            Dim blnNewRow As Boolean

            Try
                ' Example: a fresh instance has ContainerID 0. When no row has that key the table
                ' is empty, so a new row is added, marked as new, and Update turns it into an
                ' INSERT.
                If dsMyData.Tables(0).Rows.Count = 0 Then
                    MyRow = dsMyData.Tables(0).NewRow
                    dsMyData.Tables(0).Rows.Add(MyRow)
                    blnNewRow = True
                Else
                    MyRow = dsMyData.Tables(0).Rows(0)
                End If

                ' In VB a Nothing string compares equal to "", so both Nothing and an empty string
                ' count as missing. The two key columns are required: Exit Function returns 0 with
                ' ErrorMessage set, and the inner Finally still disposes the connection on the way
                ' out.
                If mstrContainerNumber <> "" Then
                    MyRow.Item("ContainerNumber") = mstrContainerNumber
                Else
                    mstrErrorMessage = "The property for string field ContainerNumber cannot be null."
                    Exit Function
                End If
                If mstrContractNumber <> "" Then
                    MyRow.Item("ContractNumber") = mstrContractNumber
                Else
                    mstrErrorMessage = "The property for string field ContractNumber cannot be null."
                    Exit Function
                End If
                ' Each optional string is written as NULL when Nothing or empty, so an empty
                ' column that is read and saved again becomes NULL.
                If mstrBol <> "" Then
                    MyRow.Item("BOL") = mstrBol
                Else
                    MyRow.Item("BOL") = System.DBNull.Value
                End If
                If mstrVesselNames <> "" Then
                    MyRow.Item("VesselNames") = mstrVesselNames
                Else
                    MyRow.Item("VesselNames") = System.DBNull.Value
                End If
                ' Only a date left at DateTime.MinValue, whether never set or set by a NULL on
                ' retrieve, is written as NULL; any other date is stored.
                If mdtEtd <> Nothing Then
                    MyRow.Item("ETD") = mdtEtd
                Else
                    MyRow.Item("ETD") = System.DBNull.Value
                End If
                If mdtFinalETA <> Nothing Then
                    MyRow.Item("FinalETA") = mdtFinalETA
                Else
                    MyRow.Item("FinalETA") = System.DBNull.Value
                End If
                If mdtDocsIN <> Nothing Then
                    MyRow.Item("DocsIN") = mdtDocsIN
                Else
                    MyRow.Item("DocsIN") = System.DBNull.Value
                End If
                If mdtDocsOUT <> Nothing Then
                    MyRow.Item("DocsOUT") = mdtDocsOUT
                Else
                    MyRow.Item("DocsOUT") = System.DBNull.Value
                End If
                ' For an Integer, Nothing is 0. A ShippingLine of 7 is stored as 7, and a
                ' ShippingLine of 0 is stored as NULL.
                If mintShippingLine <> Nothing Then
                    MyRow.Item("ShippingLine") = mintShippingLine
                Else
                    MyRow.Item("ShippingLine") = System.DBNull.Value
                End If
                If mstrDocsTo <> "" Then
                    MyRow.Item("DocsTo") = mstrDocsTo
                Else
                    MyRow.Item("DocsTo") = System.DBNull.Value
                End If
                If mintColdStore <> Nothing Then
                    MyRow.Item("ColdStore") = mintColdStore
                Else
                    MyRow.Item("ColdStore") = System.DBNull.Value
                End If
                If mdtDelivered <> Nothing Then
                    MyRow.Item("Delivered") = mdtDelivered
                Else
                    MyRow.Item("Delivered") = System.DBNull.Value
                End If
                If mdtFinalInvoice <> Nothing Then
                    MyRow.Item("FinalInvoice") = mdtFinalInvoice
                Else
                    MyRow.Item("FinalInvoice") = System.DBNull.Value
                End If
                ' Written without a NULL check, so an unset Special is saved as 0.
                MyRow.Item("Special") = mbytSpecial
                If mdtArriveColdStore <> Nothing Then
                    MyRow.Item("ArriveColdStore") = mdtArriveColdStore
                Else
                    MyRow.Item("ArriveColdStore") = System.DBNull.Value
                End If
                If mstrSize <> "" Then
                    MyRow.Item("Size") = mstrSize
                Else
                    MyRow.Item("Size") = System.DBNull.Value
                End If
                If mstrInvoiceNumber <> "" Then
                    MyRow.Item("InvoiceNumber") = mstrInvoiceNumber
                Else
                    MyRow.Item("InvoiceNumber") = System.DBNull.Value
                End If
                If mintShippingID <> Nothing Then
                    MyRow.Item("ShippingID") = mintShippingID
                Else
                    MyRow.Item("ShippingID") = System.DBNull.Value
                End If
                If mstrColdStoreRef <> "" Then
                    MyRow.Item("ColdStoreRef") = mstrColdStoreRef
                Else
                    MyRow.Item("ColdStoreRef") = System.DBNull.Value
                End If
                If mstrInsCertNo <> "" Then
                    MyRow.Item("InsCertNo") = mstrInsCertNo
                Else
                    MyRow.Item("InsCertNo") = System.DBNull.Value
                End If
                If mstrInsCertCurr <> "" Then
                    MyRow.Item("InsCertCurr") = mstrInsCertCurr
                Else
                    MyRow.Item("InsCertCurr") = System.DBNull.Value
                End If
                ' The Double check likewise treats 0.0 as NULL, so an insured value of exactly
                ' zero is stored as NULL.
                If mdblInsValue <> Nothing Then
                    MyRow.Item("InsValue") = mdblInsValue
                Else
                    MyRow.Item("InsValue") = System.DBNull.Value
                End If
                If mdtInsCertDate <> Nothing Then
                    MyRow.Item("CertDate") = mdtInsCertDate
                Else
                    MyRow.Item("CertDate") = System.DBNull.Value
                End If
                If mstrNotes <> "" Then
                    MyRow.Item("Notes") = mstrNotes
                Else
                    MyRow.Item("Notes") = System.DBNull.Value
                End If

                ' Update sends an INSERT for the added row or an UPDATE for the existing one and
                ' returns the number of rows it affected. A rejected statement throws, and the
                ' exception reaches the outer Catch after the inner Finally runs.
                intResults = daAdapt.Update(dsMyData, "Insert")
                'If Updated successfully
                If intResults = 1 Then
                    ' A row added above means the row was inserted, so the new key is read back with
                    ' SELECT @@IDENTITY on this same connection. It must run before the Finally
                    ' below disposes the connection, because @@IDENTITY only reports the last
                    ' identity value produced in that session.
                    If blnNewRow Then
                        MyCommand = New SqlCommand
                        MyCommand.Connection = cnCN
                        MyCommand.CommandText = "SELECT @@IDENTITY"
                        ' ExecuteScalar returns the identity as a numeric object, which CInt
                        ' converts. Storing it in mintContainerID makes the next Save, Retrieve or
                        ' Delete on this instance address the inserted row.
                        mintContainerID = CInt(MyCommand.ExecuteScalar())
                    End If
                End If

            Finally
                ' Runs on every way out of the inner block, including the Exit Function paths
                ' above and an exception from Update, so the connection is released in each case.
                If Not MyConnection Is Nothing Then
                    CType(MyConnection, IDisposable).Dispose()
                End If
            End Try

            ' Reached only when the inner block ends without an exception or validation exit.
            ' After an update this is the unchanged ContainerID.
            Save = mintContainerID

            daAdapt = Nothing
            dsMyData = Nothing
        Catch excError As Exception
            ' An exception from Open, Fill, Update or the identity query lands here, and Save
            ' keeps the 0 assigned at the start.
            mstrErrorMessage = excError.Message
        Finally
            cnCN.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads by ContainerID alone. It uses the same column-to-field mapping, NULL handling,
    ''' single-row rule and error handling as RetrieveFromNumbersOrID with blnByID True. A change to
    ''' one mapping must be made in both methods and matched in Save.
    ''' </summary>
    Public Function Retrieve() As Boolean

        Retrieve = False

        Dim cnCN As New SqlConnection
        Try
            Dim strSQL As String
            cnCN.ConnectionString = mstrConnection
            cnCN.Open()

            strSQL = "SELECT *" & vbCrLf
            strSQL &= " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
            strSQL &= " WHERE ContainerID = " & mintContainerID & vbCrLf

            Dim cmdSelect As New SqlCommand(strSQL, cnCN)
            Dim daAdapt As New SqlDataAdapter
            Dim dsMyData As New DataSet("dsLookup")
            daAdapt.SelectCommand = cmdSelect
            daAdapt.Fill(dsMyData, "Lookup")

            ' Zero rows, for example after Delete removed this ID, returns False with every field
            ' unchanged.
            If dsMyData.Tables(0).Rows.Count = 1 Then
                Dim MyRow As DataRow
                MyRow = dsMyData.Tables(0).Rows(0)
                mintContainerID = CInt(MyRow.Item("ContainerID"))
                mstrContainerNumber = CStr(MyRow.Item("ContainerNumber"))
                mstrContractNumber = CStr(MyRow.Item("ContractNumber"))
                If Not MyRow.IsNull("BOL") Then
                    mstrBol = CStr(MyRow.Item("BOL"))
                Else
                    mstrBol = Nothing
                End If
                If Not MyRow.IsNull("VesselNames") Then
                    mstrVesselNames = CStr(MyRow.Item("VesselNames"))
                Else
                    mstrVesselNames = Nothing
                End If
                If Not MyRow.IsNull("ETD") Then
                    mdtEtd = CDate(MyRow.Item("ETD"))
                Else
                    mdtEtd = Nothing
                End If
                If Not MyRow.IsNull("FinalETA") Then
                    mdtFinalETA = CDate(MyRow.Item("FinalETA"))
                Else
                    mdtFinalETA = Nothing
                End If
                If Not MyRow.IsNull("DocsIN") Then
                    mdtDocsIN = CDate(MyRow.Item("DocsIN"))
                Else
                    mdtDocsIN = Nothing
                End If
                If Not MyRow.IsNull("DocsOUT") Then
                    mdtDocsOUT = CDate(MyRow.Item("DocsOUT"))
                Else
                    mdtDocsOUT = Nothing
                End If
                If Not MyRow.IsNull("ShippingLine") Then
                    mintShippingLine = CInt(MyRow.Item("ShippingLine"))
                Else
                    mintShippingLine = 0
                End If
                If Not MyRow.IsNull("DocsTo") Then
                    mstrDocsTo = CStr(MyRow.Item("DocsTo"))
                Else
                    mstrDocsTo = Nothing
                End If
                If Not MyRow.IsNull("ColdStore") Then
                    mintColdStore = CInt(MyRow.Item("ColdStore"))
                Else
                    mintColdStore = 0
                End If
                If Not MyRow.IsNull("Delivered") Then
                    mdtDelivered = CDate(MyRow.Item("Delivered"))
                Else
                    mdtDelivered = Nothing
                End If
                If Not MyRow.IsNull("FinalInvoice") Then
                    mdtFinalInvoice = CDate(MyRow.Item("FinalInvoice"))
                Else
                    mdtFinalInvoice = Nothing
                End If
                ' As in RetrieveFromNumbersOrID, Special and the three columns above are read
                ' without an IsNull check, so a NULL there ends in the Catch with False.
                mbytSpecial = CByte(MyRow.Item("Special"))
                If Not MyRow.IsNull("ArriveColdStore") Then
                    mdtArriveColdStore = CDate(MyRow.Item("ArriveColdStore"))
                Else
                    mdtArriveColdStore = Nothing
                End If
                If Not MyRow.IsNull("Size") Then
                    mstrSize = CStr(MyRow.Item("Size"))
                Else
                    mstrSize = Nothing
                End If
                If Not MyRow.IsNull("InvoiceNumber") Then
                    mstrInvoiceNumber = CStr(MyRow.Item("InvoiceNumber"))
                Else
                    mstrInvoiceNumber = Nothing
                End If
                If Not MyRow.IsNull("ShippingID") Then
                    mintShippingID = CInt(MyRow.Item("ShippingID"))
                Else
                    mintShippingID = 0
                End If
                If Not MyRow.IsNull("ColdStoreRef") Then
                    mstrColdStoreRef = CStr(MyRow.Item("ColdStoreRef"))
                Else
                    mstrColdStoreRef = Nothing
                End If
                If Not MyRow.IsNull("InsCertNo") Then
                    mstrInsCertNo = CStr(MyRow.Item("InsCertNo"))
                Else
                    mstrInsCertNo = Nothing
                End If
                If Not MyRow.IsNull("InsCertCurr") Then
                    mstrInsCertCurr = CStr(MyRow.Item("InsCertCurr"))
                Else
                    mstrInsCertCurr = Nothing
                End If
                If Not MyRow.IsNull("InsValue") Then
                    mdblInsValue = CDbl(MyRow.Item("InsValue"))
                Else
                    mdblInsValue = 0
                End If
                If Not MyRow.IsNull("CertDate") Then
                    mdtInsCertDate = CDate(MyRow.Item("CertDate"))
                Else
                    mdtInsCertDate = Nothing
                End If
                If Not MyRow.IsNull("Notes") Then
                    mstrNotes = CStr(MyRow.Item("Notes"))
                Else
                    mstrNotes = Nothing
                End If

                Retrieve = True
            End If

            daAdapt = Nothing
            dsMyData = Nothing
        Catch excError As Exception
            mstrErrorMessage = excError.Message
        Finally
            cnCN.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the row with the current ContainerID and returns the number of rows removed. It
    ''' returns 0 when none matched or when the delete throws. The fields, ContainerID included, are
    ''' left as they were, so a following Save finds no row and inserts them again under a new
    ''' identity.
    ''' </summary>
    Public Function Delete() As Integer
        Delete = 0
        Dim strSQL As String
        Dim cnCN As New SqlConnection
        cnCN.ConnectionString = mstrConnection
        ' Open sits outside the Try, so a bad connection string or unreachable server throws to
        ' the caller instead of setting ErrorMessage.
        cnCN.Open()

        Try
            strSQL = "DELETE" & vbCrLf
            strSQL += " FROM PCSDBA.STA_CONTAINERS" & vbCrLf
            strSQL += " WHERE ContainerID = " & mintContainerID & vbCrLf

            Dim cmdDelete As New SqlCommand(strSQL, cnCN)
            ' ExecuteNonQuery returns the count of deleted rows, which becomes the result.
            Delete = cmdDelete.ExecuteNonQuery

        Catch excError As Exception
            mstrErrorMessage = excError.Message
            ' When mblnTesting is True the message is also echoed to the console.
            If mblnTesting Then System.Console.WriteLine(mstrErrorMessage)
        End Try
        ' The Catch handles every exception, so once Open has succeeded this Close is reached on
        ' both the success and the failure path.
        cnCN.Close()

    End Function
End Class
