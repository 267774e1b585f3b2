' Maps one row of PCSDBA.STA_PAYMENT_ADJUSTMENTS, keyed by AdjustmentID, onto private fields
' exposed as properties. Save looks the key up, adds or edits a single row, lets a command builder
' write it and reads back a new identity. Retrieve copies the matching row into the fields, and
' Delete removes it. Each method opens its own connection from ConnectString. Unset numbers and
' dates are recognised by their default values, 0 and the Date default, and are either written as
' NULL or rejected, depending on the column.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient

Public Class clsSTAPaymentAdjustment

	' Private variables to hold property values
	Private mstrConnection As String
	Private mintMaintainerID As Integer
	''' <summary>
	''' When True, Save and Retrieve write caught exception messages to the console; Delete does
	''' not.
	''' </summary>
	Private mblnTesting As Boolean
	Private mstrErrorMessage As String

  ''' <summary>
  ''' This is the key for all three methods. Save replaces it with the identity of a newly inserted
  ''' row.
  ''' </summary>
  Private mintAdjustmentID As Integer
  Private mstrContractNumber As String
  Private mstrInvoiceNumber As String
  ''' <summary>
  ''' 0 means no company: Save writes NULL, and Retrieve maps NULL back to 0.
  ''' </summary>
  Private mintCompanyID As Integer
  Private mstrCurrency As String
  Private mstrAdjustmentType As String
  Private mstrAdjustmentNo As String
  Private mdblAdjustmentValue As Double
  ''' <summary>
  ''' An unset date holds the Date default, midnight on 1 January 0001. The literal #12:00:00 AM#
  ''' that Save compares against is that same value.
  ''' </summary>
  Private mdtAdjustmentDate As Date
  Private mdtEntryDate As Date
  Private mstrAdjustmentNotes As String
  ''' <summary>
  ''' 0 stands for no allocation and is stored as NULL.
  ''' </summary>
  Private mintAllocationNo As Integer
  Private mdtAllocationDate As Date

	''' <summary>
	''' Returns AdjustmentID after Update. It returns 0 when ContractNumber, Currency,
	''' AdjustmentType, AdjustmentNo, AdjustmentDate, EntryDate or AdjustmentNotes is empty or
	''' unset, or when an exception is caught.
	''' </summary>
	Public Function Save() As Integer

		Dim ocmd As SqlCommand
    Dim strSQL As String

		' Open Connection
    Dim oconPCS As SqlConnection
		oconPCS = New SqlConnection
    oconPCS.ConnectionString = mstrConnection
		oconPCS.Open()

    ' Default the return value to zero.
    Save = 0

		Try

      ' First, does this record exist?
      strSQL = "SELECT *" & vbNewLine
      strSQL = strSQL & " FROM PCSDBA.STA_PAYMENT_ADJUSTMENTS" & vbNewLine
      strSQL = strSQL & " WHERE AdjustmentID = " & CStr(mintAdjustmentID) & vbNewLine

      Dim oCmdPCSSelect As New SqlCommand(strSQL, oconPCS)
      Dim oDaPCSSelect As New SqlDataAdapter
      Dim oDs As New DataSet("dsInsert")
      oDaPCSSelect.SelectCommand = oCmdPCSSelect
      ' An empty result means no row has this AdjustmentID, so a new row is added below and
      ' inserted by Update.
      oDaPCSSelect.Fill(oDs, "Insert")
      Dim odrPCS As DataRow
      ' The builder lets Update produce the INSERT or UPDATE statement from the SELECT above.
      Dim oPCSSCB As New SqlCommandBuilder(oDaPCSSelect)
      Dim rowsAffected As Integer
      Dim blnNewRow As Boolean = False

      ' Leaving this block, including through any Exit Function below, disposes the connection.
      Using oconPCS
        If oDs.Tables(0).Rows.Count = 0 Then
          ' No existing record, add a blank row.
          odrPCS = oDs.Tables(0).NewRow
          oDs.Tables(0).Rows.Add(odrPCS)
          blnNewRow = True
        Else
          ' Existing record, update the contents.
          odrPCS = oDs.Tables(0).Rows(0)
        End If

        ' Nothing and "" both fail this test. The first failing required field ends Save before
        ' Update, so nothing is written and 0 is returned.
        If mstrContractNumber <> "" Then
          odrPCS("ContractNumber") = mstrContractNumber
        Else
          mstrErrorMessage = "The property for string field ContractNumber cannot be null."
          Exit Function
        End If
        If mstrInvoiceNumber <> "" Then
          odrPCS("InvoiceNumber") = mstrInvoiceNumber
        Else
          odrPCS("InvoiceNumber") = DBNull.Value
        End If
        If mintCompanyID <> 0 Then
          odrPCS("CompanyID") = mintCompanyID
        Else
          odrPCS("CompanyID") = DBNull.Value
        End If
        If mstrCurrency <> "" Then
          odrPCS("Currency") = mstrCurrency
        Else
          mstrErrorMessage = "The property for string field Currency cannot be null."
          Exit Function
        End If
        If mstrAdjustmentType <> "" Then
          odrPCS("AdjustmentType") = mstrAdjustmentType
        Else
          mstrErrorMessage = "The property for string field AdjustmentType cannot be null."
          Exit Function
        End If
        If mstrAdjustmentNo <> "" Then
          odrPCS("AdjustmentNo") = mstrAdjustmentNo
        Else
          mstrErrorMessage = "The property for string field AdjustmentNo cannot be null."
          Exit Function
        End If
        ' AdjustmentValue has no check, so 0 and negative amounts are written as given.
        odrPCS("AdjustmentValue") = mdblAdjustmentValue
        ' An AdjustmentDate that was never assigned still equals the Date default, so it stops
        ' Save with an error instead of being stored.
        If mdtAdjustmentDate <> #12:00:00 AM# Then
          odrPCS("AdjustmentDate") = mdtAdjustmentDate
        Else
          mstrErrorMessage = "The property for date field AdjustmentDate cannot be null."
          Exit Function
        End If
        If mdtEntryDate <> #12:00:00 AM# Then
          odrPCS("EntryDate") = mdtEntryDate
        Else
          mstrErrorMessage = "The property for date field EntryDate cannot be null."
          Exit Function
        End If
        If mstrAdjustmentNotes <> "" Then
          odrPCS("AdjustmentNotes") = mstrAdjustmentNotes
        Else
          mstrErrorMessage = "The property for string field AdjustmentNotes cannot be null."
          Exit Function
        End If
        If mintAllocationNo <> 0 Then
          odrPCS("AllocationNo") = mintAllocationNo
        Else
          odrPCS("AllocationNo") = DBNull.Value
        End If
        ' AllocationDate is optional: its default value is written as NULL instead of failing.
        If mdtAllocationDate <> #12:00:00 AM# Then
          odrPCS("AllocationDate") = mdtAllocationDate
        Else
          odrPCS("AllocationDate") = DBNull.Value
        End If

        ' Update sends the one pending INSERT or UPDATE and returns the reported row count.
        rowsAffected = oDaPCSSelect.Update(oDs, "Insert")

        If rowsAffected = 1 Then
          ' Row inserted. Get new identity.
          If blnNewRow Then
            ocmd = New SqlCommand
            ocmd.Connection = oconPCS
            ocmd.CommandText = "SELECT @@IDENTITY"
            ' @@IDENTITY is read on the insert's own connection because its value belongs to that
            ' session. Keeping the new key lets a later Save update this row instead of adding
            ' another.
            mintAdjustmentID = CInt(ocmd.ExecuteScalar)
          End If
        Else
          ' No row inserted.

        End If

      End Using

      ' Return the record ID.
			Save = mintAdjustmentID

      oDaPCSSelect = Nothing
      oDs = Nothing
			
		Catch ex As Exception

			' Load error message.
      mstrErrorMessage = ex.Message

			' Without testing mode, the message reaches the caller only through ErrorMessage, and
			' the result stays 0.
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If

		End Try

		' Close connection.
    oconPCS.Close()

	End Function

	''' <summary>
	''' Returns True only when exactly one row matches AdjustmentID. Otherwise it returns False,
	''' leaving the fields as before apart from the two allocation fields reset below.
	''' </summary>
	Public Function Retrieve() As Boolean

    Dim strSQL As String

		' Open Connection
    Dim oconPCS As SqlConnection
		oconPCS = New SqlConnection
    oconPCS.ConnectionString = mstrConnection
		oconPCS.Open()
		
		' Default return value to False.
    Retrieve = False
    ' The two allocation fields are reset before the query because the reads below assign them
    ' only when the column is non-NULL. Without the reset, values from a previously loaded row
    ' would survive a NULL. The reset happens even when no row is found or the query fails.
    mintAllocationNo = 0
    ' CDate(Nothing) yields the Date default, the same value Save treats as an unset
    ' AllocationDate.
    mdtAllocationDate = CDate(Nothing)
		
		Try

      ' Build SQL.
      strSQL = "SELECT *" & vbNewLine
      strSQL = strSQL & " FROM PCSDBA.STA_PAYMENT_ADJUSTMENTS" & vbNewLine
      strSQL = strSQL & " WHERE AdjustmentID = " & CStr(mintAdjustmentID) & vbNewLine

      Dim oCmdPCSLookup As New SqlCommand(strSQL, oconPCS)
      Dim oDaPCSLookup As New SqlDataAdapter
      Dim oDs As New DataSet("dsLookup")
      oDaPCSLookup.SelectCommand = oCmdPCSLookup
      oDaPCSLookup.Fill(oDs, "Lookup")

      ' load data into this class's private variables.
      If oDs.Tables(0).Rows.Count = 1 Then
        With oDs.Tables(0).Rows(0)
          mintAdjustmentID = CInt(.Item("AdjustmentID"))
          mstrContractNumber = CStr(.Item("ContractNumber"))
          ' A NULL in InvoiceNumber or CompanyID clears the field, which Save writes back as
          ' NULL.
          If Not .IsNull("InvoiceNumber") Then mstrInvoiceNumber = CStr(.Item("InvoiceNumber")) Else mstrInvoiceNumber = ""
          If Not .IsNull("CompanyID") Then mintCompanyID = CInt(.Item("CompanyID")) Else mintCompanyID = 0
          mstrCurrency = CStr(.Item("Currency"))
          mstrAdjustmentType = CStr(.Item("AdjustmentType"))
          mstrAdjustmentNo = CStr(.Item("AdjustmentNo"))
          ' These columns are converted without NULL checks. A NULL makes the conversion throw,
          ' the Catch records the message and the method returns False.
          mdblAdjustmentValue = CDbl(.Item("AdjustmentValue"))
          mdtAdjustmentDate = CDate(.Item("AdjustmentDate"))
          mdtEntryDate = CDate(.Item("EntryDate"))
          mstrAdjustmentNotes = CStr(.Item("AdjustmentNotes"))
          If Not .IsNull("AllocationNo") Then mintAllocationNo = CInt(.Item("AllocationNo"))
          If Not .IsNull("AllocationDate") Then mdtAllocationDate = CDate(.Item("AllocationDate"))
        End With

        ' Function return value
        Retrieve = True
		
      End If

      oDaPCSLookup = Nothing
      oDs = Nothing

		Catch ex As Exception

			' Load error message.
			mstrErrorMessage = ex.Message
			
			If mblnTesting Then
				Console.WriteLine(mstrErrorMessage)
			End If
			
		End Try

		
		' Close connection.
		oconPCS.Close()
		
	End Function

	''' <summary>
	''' Returns -1 once the DELETE completes, because the Boolean True converts to -1 in the Integer
	''' result, and 0 if an exception is caught. The affected row count is not read, so a key with
	''' no matching row still gives -1.
	''' </summary>
	Public Function Delete() As Integer

    Dim deleted As Boolean = False

    Try
      Dim strSQL As String

      ' Open Connection
      Dim oconPCS As New SqlConnection
      oconPCS.ConnectionString = mstrConnection
      ' Here the Open is inside the Try, so a connection failure is caught and reported through
      ' ErrorMessage rather than raised to the caller.
      oconPCS.Open()

      Using oconPCS
        Dim ocmd As New SqlCommand
        ocmd.Connection = oconPCS

        ' Build Delete statement.
        strSQL = "DELETE" & vbNewLine
        strSQL = strSQL & " FROM PCSDBA.STA_PAYMENT_ADJUSTMENTS" & vbNewLine
        strSQL = strSQL & " WHERE AdjustmentID = " & CStr(mintAdjustmentID) & vbNewLine

        ocmd.CommandText = strSQL
        ocmd.ExecuteNonQuery()
        deleted = True
      End Using

      ' Close connection.
      oconPCS.Close()

    Catch ex As Exception

      ' Load error message.
      mstrErrorMessage = ex.Message

    End Try

    Return deleted

  End Function


	
	''' <summary>
    ''' Set and get the SQL connection string.
	''' </summary>
	''' <value>SQL connection string (String)</value>
	''' <returns>SQL connection string (String)</returns>
    Public Property ConnectString() As String

        Get

            ' Return the SQL connection string.
            ConnectString = mstrConnection

        End Get
        Set(ByVal Value As String)

            ' Set the SQL connection string.
            mstrConnection = value

        End Set

    End Property
	
	''' <summary>
    ''' Set and get the Maintainer ID.
	''' </summary>
	''' <value>Maintainer ID (Integer)</value>
	''' <returns>Maintainer ID (Integer)</returns>
    Public Property MaintainerID() As Integer

        Get

            ' Return the Maintainer ID.
            MaintainerID = mintMaintainerID

        End Get
        Set(ByVal Value As Integer)

            ' Set the Maintainer ID.
            mintMaintainerID = value

        End Set

    End Property

    ''' <summary>
    ''' Set and get the Testing Mode (True or False).
    ''' </summary>
    ''' <value>Testing Mode (Boolean)</value>
    ''' <returns>Testing Mode (Boolean)</returns>
    Public Property Testing() As Boolean

        Get

            ' Return the Testing Mode flag.
            Testing = mblnTesting

        End Get
        Set(ByVal Value As Boolean)

            ' Set the Testing Mode flag.
            mblnTesting = value

        End Set

    End Property

    ''' <summary>
    ''' Get the error message from the last method called (if failure occured).
    ''' </summary>
    Public Property ErrorMessage() As String

        Get

            ' Return the error message.
            ErrorMessage = mstrErrorMessage

        End Get
        Set(ByVal Value As String)

            ' Set the error message (Usually Empty String).
            mstrErrorMessage = value

        End Set

    End Property

  Public Property AdjustmentID() As Integer
    Get
      AdjustmentID = mintAdjustmentID
    End Get
    Set(ByVal Value As Integer)
      mintAdjustmentID = Value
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
  Public Property InvoiceNumber() As String
    Get
      InvoiceNumber = mstrInvoiceNumber
    End Get
    Set(ByVal Value As String)
      mstrInvoiceNumber = Value
    End Set
  End Property
  Public Property CompanyID() As Integer
    Get
      CompanyID = mintCompanyID
    End Get
    Set(ByVal Value As Integer)
      mintCompanyID = Value
    End Set
  End Property
  Public Property Currency() As String
    Get
      Currency = mstrCurrency
    End Get
    Set(ByVal Value As String)
      mstrCurrency = Value
    End Set
  End Property
  Public Property AdjustmentType() As String
    Get
      AdjustmentType = mstrAdjustmentType
    End Get
    Set(ByVal Value As String)
      mstrAdjustmentType = Value
    End Set
  End Property
  Public Property AdjustmentNo() As String
    Get
      AdjustmentNo = mstrAdjustmentNo
    End Get
    Set(ByVal Value As String)
      mstrAdjustmentNo = Value
    End Set
  End Property
  Public Property AdjustmentValue() As Double
    Get
      AdjustmentValue = mdblAdjustmentValue
    End Get
    Set(ByVal Value As Double)
      mdblAdjustmentValue = Value
    End Set
  End Property
  Public Property AdjustmentDate() As Date
    Get
      AdjustmentDate = mdtAdjustmentDate
    End Get
    Set(ByVal Value As Date)
      mdtAdjustmentDate = Value
    End Set
  End Property
  Public Property EntryDate() As Date
    Get
      EntryDate = mdtEntryDate
    End Get
    Set(ByVal Value As Date)
      mdtEntryDate = Value
    End Set
  End Property
  Public Property AdjustmentNotes() As String
    Get
      AdjustmentNotes = mstrAdjustmentNotes
    End Get
    Set(ByVal Value As String)
      mstrAdjustmentNotes = Value
    End Set
  End Property
  Public Property AllocationNo() As Integer
    Get
      AllocationNo = mintAllocationNo
    End Get
    Set(ByVal Value As Integer)
      mintAllocationNo = Value
    End Set
  End Property
  Public Property AllocationDate() As Date
    Get
      AllocationDate = mdtAllocationDate
    End Get
    Set(ByVal Value As Date)
      mdtAllocationDate = Value
    End Set
  End Property
End Class
