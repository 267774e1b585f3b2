' Keeps groups of linked documents in DSDBA.DOCUMENT_XREF, where all rows sharing a MATCH_NO form
' one group. SetDocumentXRef puts a new document into the source document's group. When the source
' has no group yet, it first takes a fresh number from GetNextDocumentXRef. GetDocumentXRef goes
' from a source document to the members of its groups that have a target type, and asks the user
' through ShowChooseStringForm when several match. ClearContractXrefs and IsThisFirstDocumentXRef
' delete rows tied to a contract's CT row. Each method opens its own connection from the logon's
' connect string. Most of them show a message box for errors inside their Try blocks instead of
' throwing.
#Region " Imports  "

Imports System.Data.SqlClient
Imports PEx.Common

#End Region

Public Class clsXREF
#Region " Public Shared Subs "

    ''' <summary>
    ''' Steps run in a fixed order: skip if already linked, read the source's MATCH_NO, get a new
    ''' number if needed, then insert rows through a command builder. The date arguments only fill
    ''' new rows, and existing rows are never changed.
    ''' </summary>
    Public Shared Sub SetDocumentXRef(ByVal dl As clsDatabaseLogon, ByVal strDocTypeSrc As String, ByVal strDocNoSrc As String, ByVal dtDocDateSrc As DateTime, _
        ByVal strDocTypeNew As String, ByVal strDocNoNew As String, ByVal dtDocDateNew As DateTime)

        Dim strSQL As String
        Dim cnSecurityProfiles As New SqlClient.SqlConnection()
        Dim cmSecurityProfiles As SqlClient.SqlCommand
        Dim adSecurityProfiles As SqlClient.SqlDataAdapter
        Dim dsSecurityProfiles As DataSet
        Dim drSecurityProfiles As DataRow
        Dim intMatchNo As Integer = 0
        Dim intNewMatchNo As Integer = 0

        cnSecurityProfiles.ConnectionString = dl.ConnectString
        cnSecurityProfiles.Open()

        Try
            ' Check to see if new document already has an XRef
            strSQL = "SELECT COUNT(*)" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            ' The "=" against a subquery expects the source to sit in at most one group; if the
            ' source has more than one row, SQL Server raises an error that lands in the Catch.
            strSQL = strSQL & " WHERE MATCH_NO =" & ControlChars.NewLine
            strSQL = strSQL & " (SELECT MATCH_NO" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocNoSrc)" & ControlChars.NewLine
            strSQL = strSQL & " AND DOCUMENT_NO = @DocNoNew"

            cmSecurityProfiles = New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            cmSecurityProfiles.Parameters.AddWithValue("@DocNoSrc", If(strDocNoSrc, ""))
            cmSecurityProfiles.Parameters.AddWithValue("@DocNoNew", If(strDocNoNew, ""))
            adSecurityProfiles = New SqlClient.SqlDataAdapter()
            dsSecurityProfiles = New DataSet("dsLookup")

            adSecurityProfiles.SelectCommand = cmSecurityProfiles
            adSecurityProfiles.Fill(dsSecurityProfiles, "Lookup")
            If dsSecurityProfiles.Tables(0).Rows.Count > 0 Then
                drSecurityProfiles = dsSecurityProfiles.Tables(0).Rows(0)
                If drSecurityProfiles.Item(0) > 0 Then
                    adSecurityProfiles = Nothing
                    dsSecurityProfiles = Nothing
                    cnSecurityProfiles.Close()
                    Exit Sub
                End If
            End If

            ' Get source document XRef, if it exists
            strSQL = "SELECT MATCH_NO" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocNoSrc"

            cmSecurityProfiles = New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            cmSecurityProfiles.Parameters.AddWithValue("@DocNoSrc", If(strDocNoSrc, ""))
            adSecurityProfiles = New SqlClient.SqlDataAdapter()
            dsSecurityProfiles = New DataSet("dsLookup")

            adSecurityProfiles.SelectCommand = cmSecurityProfiles
            adSecurityProfiles.Fill(dsSecurityProfiles, "Lookup")
            If dsSecurityProfiles.Tables(0).Rows.Count > 0 Then
                drSecurityProfiles = dsSecurityProfiles.Tables(0).Rows(0)
                ' Only the first returned row is used, and with no ORDER BY which row that is is
                ' not fixed; a MATCH_NO of 0 is treated the same as no group.
                intMatchNo = drSecurityProfiles.Item(0)
            End If

            If intMatchNo = 0 Then
                ' Still no XRef, need to get next one
                intNewMatchNo = clsXREF.GetNextDocumentXRef(dl)
            End If

            ' Reloading the source rows with SELECT * gives the adapter the table schema, so the
            ' command builder can generate the INSERT used by Update.
            strSQL = "SELECT *"
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocNoSrc"

            cmSecurityProfiles = New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            cmSecurityProfiles.Parameters.AddWithValue("@DocNoSrc", If(strDocNoSrc, ""))
            adSecurityProfiles = New SqlClient.SqlDataAdapter()
            dsSecurityProfiles = New DataSet("dsLookup")

            adSecurityProfiles.SelectCommand = cmSecurityProfiles
            adSecurityProfiles.Fill(dsSecurityProfiles, "Lookup")

            Dim cb As New SqlCommandBuilder(adSecurityProfiles)
            Using cnSecurityProfiles
                ' When the source had no group, it gets a row too, so with next number 42 the
                ' inserted rows are (source, 42) and (new, 42), forming a fresh two-member group.
                If intMatchNo = 0 Then
                    drSecurityProfiles = dsSecurityProfiles.Tables(0).NewRow()
                    dsSecurityProfiles.Tables(0).Rows.Add(drSecurityProfiles)
                    drSecurityProfiles.Item("DOCUMENT_NO") = strDocNoSrc
                    drSecurityProfiles.Item("MATCH_NO") = intNewMatchNo
                    drSecurityProfiles.Item("DOCUMENT_TYPE") = strDocTypeSrc
                    drSecurityProfiles.Item("DOCUMENT_DATE") = dtDocDateSrc
                    intMatchNo = intNewMatchNo
                End If

                drSecurityProfiles = dsSecurityProfiles.Tables(0).NewRow()
                dsSecurityProfiles.Tables(0).Rows.Add(drSecurityProfiles)
                drSecurityProfiles.Item("DOCUMENT_NO") = strDocNoNew
                drSecurityProfiles.Item("MATCH_NO") = intMatchNo
                drSecurityProfiles.Item("DOCUMENT_TYPE") = strDocTypeNew
                drSecurityProfiles.Item("DOCUMENT_DATE") = dtDocDateNew

                ' Only rows in the Added state are sent, so the one or two new rows are inserted
                ' and the reloaded source rows are left as they are.
                adSecurityProfiles.Update(dsSecurityProfiles, "Lookup")
            End Using
            adSecurityProfiles = Nothing
            dsSecurityProfiles = Nothing
        Catch ex As Exception
            ' The error is shown but not rethrown, so the caller cannot tell whether the link was
            ' written.
            MessageBox.Show("Error in SetDocumentXRef!" & ControlChars.NewLine & _
                ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation)
        End Try

        cnSecurityProfiles.Close()

    End Sub
    ''' <summary>
    ''' Returns "" when no match is found or an error occurs, one value when exactly one row
    ''' matches, or the user's pick when several match.
    ''' </summary>
    Public Shared Function GetDocumentXRef(ByVal dl As clsDatabaseLogon, ByVal strDocTypeTgt As String, ByVal strDocTypeSrc As String, ByVal strDocNoSrc As String, ByVal blnStripTypeFromLabel As Boolean, _
        ByVal blnDotInResult As Boolean, ByVal blnReturnRef1 As Boolean) As String

        Dim strResult As String = ""

        Dim cnSecurityProfiles As New SqlClient.SqlConnection()
        Dim cmSecurityProfiles As SqlClient.SqlCommand
        Dim adSecurityProfiles As SqlClient.SqlDataAdapter
        Dim dsSecurityProfiles As DataSet
        Dim drSecurityProfiles As DataRow
        Dim intRows As Int32
        Dim i As Int16
        Dim strSQL As String
        Dim strReturnDoc(0) As String
        Dim dtSelectFromData As DataTable
        Dim strChosenText As String

        cnSecurityProfiles.ConnectionString = dl.ConnectString
        cnSecurityProfiles.Open()

        Try
            If blnReturnRef1 Then
                ' With blnReturnRef1, the target lookup is wrapped so that the REFERENCE_1 of the
                ' matched document is returned. ISNULL turns "no match" into '', so this form
                ' always yields exactly one row and never reaches the chooser. More than one
                ' target document makes the "=" subquery fail into the Catch.
                strSQL = "SELECT ISNULL((SELECT REFERENCE_1 FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO =" & ControlChars.NewLine
                strSQL = strSQL & " (SELECT DOCUMENT_NO" & ControlChars.NewLine
            Else
                strSQL = "SELECT DOCUMENT_NO" & ControlChars.NewLine
            End If
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " WHERE DOCUMENT_TYPE = @DocTypeTgt" & ControlChars.NewLine
            strSQL = strSQL & " AND MATCH_NO IN " & ControlChars.NewLine
            strSQL = strSQL & " (SELECT MATCH_NO" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " WHERE DOCUMENT_NO = @DocNoSrc" & ControlChars.NewLine
            strSQL = strSQL & " AND DOCUMENT_TYPE = @DocTypeSrc)"
            ' Closes the two subqueries opened at the start of the query and supplies ISNULL's
            ' fallback value.
            If blnReturnRef1 Then strSQL = strSQL & " )),'')"

            cmSecurityProfiles = New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            cmSecurityProfiles.Parameters.AddWithValue("@DocTypeTgt", If(strDocTypeTgt, ""))
            cmSecurityProfiles.Parameters.AddWithValue("@DocNoSrc", If(strDocNoSrc, ""))
            cmSecurityProfiles.Parameters.AddWithValue("@DocTypeSrc", If(strDocTypeSrc, ""))
            adSecurityProfiles = New SqlClient.SqlDataAdapter()
            dsSecurityProfiles = New DataSet("dsLookup")

            adSecurityProfiles.SelectCommand = cmSecurityProfiles
            adSecurityProfiles.Fill(dsSecurityProfiles, "Lookup")
            intRows = dsSecurityProfiles.Tables(0).Rows.Count
            If intRows > 0 Then
                If intRows = 1 Then
                    drSecurityProfiles = dsSecurityProfiles.Tables(0).Rows(0)
                    If blnDotInResult Then
                        ' Keeps the first two and last three characters around a dot, so "12345"
                        ' becomes "12.345" and "1234567" becomes "12.567", dropping the middle.
                        strResult = Left(drSecurityProfiles.Item(0), 2) & "." & Right(drSecurityProfiles.Item(0), 3)
                    Else
                        strResult = drSecurityProfiles.Item(0)
                    End If
                Else
                    ' Code to handle > 1 row of corresponding estimate(s)
                    dtSelectFromData = New DataTable()
                    dtSelectFromData.Columns.Add("ListItem")
                    ' Each matching document number becomes one row of a one-column table for the
                    ' chooser. The dot formatting is not applied on this path, so the user's pick
                    ' is returned exactly as listed.
                    For i = 0 To dsSecurityProfiles.Tables(0).Rows.Count - 1
                        drSecurityProfiles = dsSecurityProfiles.Tables(0).Rows(i)
                        strReturnDoc(0) = drSecurityProfiles.Item(0)
                        dtSelectFromData.Rows.Add(strReturnDoc(0))
                    Next
                    ' Whatever the chooser returns becomes the result, including its Nothing case
                    ' when the dialog closes without a pick.
                    strChosenText = clsShowSeafoodForms.ShowChooseStringForm(dl, "Select Document", _
                        "More than one document is cross-referenced to " & strDocNoSrc & "." & ControlChars.NewLine & _
                        "Please select the one you want to use from this list:", _
                        "Melnoro", dtSelectFromData)
                    strResult = strChosenText
                End If
            End If

            adSecurityProfiles = Nothing
            dsSecurityProfiles = Nothing
        Catch ex As Exception
            MessageBox.Show("Error in GetDocumentXRef!" & ControlChars.NewLine & _
                ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation)
        End Try

        cnSecurityProfiles.Close()

        Return strResult

    End Function
    ''' <summary>
    ''' Computes the highest MATCH_NO plus one, so a top value of 57 gives 58. An empty table, or
    ''' any error inside the Try, leaves the starting value of 1.
    ''' </summary>
    Public Shared Function GetNextDocumentXRef(ByVal dl As clsDatabaseLogon) As Integer

        Dim intResult As Integer = 1

        Dim cnSecurityProfiles As New SqlClient.SqlConnection()
        Dim cmSecurityProfiles As SqlClient.SqlCommand
        Dim adSecurityProfiles As SqlClient.SqlDataAdapter
        Dim dsSecurityProfiles As DataSet
        Dim drSecurityProfiles As DataRow
        Dim sRows As Int16
        Dim strSQL As String

        cnSecurityProfiles.ConnectionString = dl.ConnectString
        cnSecurityProfiles.Open()

        Try
            ' TOP 1 with a descending ORDER BY returns the maximum MATCH_NO as a single row, or no
            ' row when the table is empty.
            strSQL = "SELECT TOP 1 MATCH_NO" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " ORDER BY MATCH_NO DESC" & ControlChars.NewLine

            cmSecurityProfiles = New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            adSecurityProfiles = New SqlClient.SqlDataAdapter()
            dsSecurityProfiles = New DataSet("dsLookup")

            adSecurityProfiles.SelectCommand = cmSecurityProfiles
            adSecurityProfiles.Fill(dsSecurityProfiles, "Lookup")
            sRows = dsSecurityProfiles.Tables(0).Rows.Count
            If sRows > 0 Then
                drSecurityProfiles = dsSecurityProfiles.Tables(0).Rows(0)
                intResult = drSecurityProfiles.Item(0)
                intResult = intResult + 1
            End If
            adSecurityProfiles = Nothing
            dsSecurityProfiles = Nothing
        Catch ex As Exception
            MessageBox.Show("Error in GetNextDocumentXRef!" & ControlChars.NewLine & _
                ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation)
        End Try

        cnSecurityProfiles.Close()

        Return intResult

    End Function
    ''' <summary>
    ''' After the user confirms, deletes every row in each group that holds the contract's CT
    ''' row, not just that row. The CT row is found by the document number of the SO document
    ''' whose REFERENCE_1 equals strContract. Returns True once the delete has run, even if no
    ''' rows matched, and False when the user cancels. Database errors are not caught and
    ''' reach the caller.
    ''' </summary>
    Public Shared Function ClearContractXrefs(ByVal dl As clsDatabaseLogon, ByVal strContract As String) As Boolean

        Dim blnResult As Boolean = False

        Dim cnSecurityProfiles As New SqlClient.SqlConnection()
        Dim strSQL As String

        If MessageBox.Show("This will clear all cross-references to contract number " & strContract & "." & ControlChars.NewLine & _
            "To remove all cross-references click 'OK'." & ControlChars.NewLine & _
            "To abort this save and seek help, click 'Cancel'.", dl.AppAndVersion(2), _
            MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then

            ' The connection is opened only after OK, so cancelling never touches the database.
            cnSecurityProfiles.ConnectionString = dl.ConnectString
            cnSecurityProfiles.Open()
            ' The Finally block only closes the connection; there is no Catch here, unlike the
            ' other methods.
            Try

            strSQL = "DELETE" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            strSQL = strSQL & " WHERE MATCH_NO IN" & ControlChars.NewLine
            strSQL = strSQL & " (SELECT MATCH_NO" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
            ' The "=" against the DOCUMENTS subquery means that more than one SO document with
            ' this REFERENCE_1 raises a SQL error instead of deleting anything.
            strSQL = strSQL & " WHERE DOCUMENT_NO =" & ControlChars.NewLine
            strSQL = strSQL & " (SELECT DOCUMENT_NO" & ControlChars.NewLine
            strSQL = strSQL & " FROM DSDBA.DOCUMENTS" & ControlChars.NewLine
            strSQL = strSQL & " WHERE DOCUMENT_TYPE = 'SO'" & ControlChars.NewLine
            strSQL = strSQL & " AND REFERENCE_1 = @Contract)" & ControlChars.NewLine
            strSQL = strSQL & " AND DOCUMENT_TYPE = 'CT')"

            Dim cmSecurityProfiles As New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            cmSecurityProfiles.Parameters.AddWithValue("@Contract", If(strContract, ""))
            cmSecurityProfiles.ExecuteNonQuery()
            blnResult = True

            Finally
            cnSecurityProfiles.Close()
            End Try

        End If

        Return blnResult

    End Function
    ''' <summary>
    ''' Returns True when the contract's CT row already sits in the group holding the estimate's CE
    ''' row, or after the user agrees to delete the contract's CT rows in other groups. Returns
    ''' False for blank or "[not saved]" input, on cancel, or on error.
    ''' </summary>
    Public Shared Function IsThisFirstDocumentXRef(ByVal dl As clsDatabaseLogon, _
        ByVal strEstimate As String, ByVal strContract As String) As Boolean

        Dim blnResult As Boolean = False

        Dim cnSecurityProfiles As New SqlClient.SqlConnection()
        Dim cmLookup As SqlClient.SqlCommand
        Dim adLookup As SqlClient.SqlDataAdapter
        Dim dsLookup As DataSet
        Dim sRows As Int16
        Dim strSQL As String
        Dim strWHERE As String

        ' Leave now if either estimate or contract are invalid
        If strEstimate = "" Or strEstimate = "[not saved]" Then
            Return blnResult
        ElseIf strContract = "" Or strContract = "[not saved]" Then
            Return blnResult
        End If

        ' No? Moving on...

        cnSecurityProfiles.ConnectionString = dl.ConnectString
        cnSecurityProfiles.Open()

        ' The SELECT finds the contract's CT rows in the estimate's group; the DELETE uses the same
        ' text with NOT IN, so it removes the contract's CT rows outside that group.
        strWHERE = " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
        strWHERE = strWHERE & " WHERE DOCUMENT_TYPE = 'CT'" & ControlChars.NewLine
        strWHERE = strWHERE & " AND DOCUMENT_NO = " & ControlChars.NewLine
        strWHERE = strWHERE & " (SELECT DOCUMENT_NO" & ControlChars.NewLine
        strWHERE = strWHERE & " FROM DSDBA.DOCUMENTS" & ControlChars.NewLine
        strWHERE = strWHERE & " WHERE DOCUMENT_TYPE = 'SO'" & ControlChars.NewLine
        strWHERE = strWHERE & " AND REFERENCE_1 = @Contract)" & ControlChars.NewLine
        strWHERE = strWHERE & " AND MATCH_NO IN " & ControlChars.NewLine
        strWHERE = strWHERE & " (SELECT MATCH_NO" & ControlChars.NewLine
        strWHERE = strWHERE & " FROM DSDBA.DOCUMENT_XREF" & ControlChars.NewLine
        strWHERE = strWHERE & " WHERE DOCUMENT_NO = @Estimate" & ControlChars.NewLine
        strWHERE = strWHERE & " AND DOCUMENT_TYPE = 'CE')" & ControlChars.NewLine

        Try
            strSQL = "SELECT *" & ControlChars.NewLine
            strSQL = strSQL & strWHERE

            cmLookup = New SqlClient.SqlCommand(strSQL, cnSecurityProfiles)
            ' The early checks have already rejected Nothing, so these parameters are added
            ' without the If(..., "") guard used in the other methods.
            cmLookup.Parameters.AddWithValue("@Contract", strContract)
            cmLookup.Parameters.AddWithValue("@Estimate", strEstimate)
            adLookup = New SqlClient.SqlDataAdapter()
            dsLookup = New DataSet("dsLookup")

            adLookup.SelectCommand = cmLookup
            adLookup.Fill(dsLookup, "Lookup")
            sRows = dsLookup.Tables(0).Rows.Count
            ' Any row means the contract's CT row is already linked into the estimate's group, so
            ' no prompt is needed.
            If sRows > 0 Then
                blnResult = True
            Else
                ' This branch is also reached when the contract has no CT row anywhere; the prompt
                ' still appears, and the DELETE then removes nothing.
                If MessageBox.Show("Other references to contract number " & strContract & " have been found for estimate " & strEstimate & "." & ControlChars.NewLine & _
                    "To remove all previous cross-references click 'OK'." & ControlChars.NewLine & _
                    "To abort this save and seek help, click 'Cancel'.", dl.AppAndVersion(2), _
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = DialogResult.OK Then

                    ' Delete previous cross-references
                    strSQL = "DELETE" & ControlChars.NewLine
                    ' The Replace depends on the exact text " AND MATCH_NO IN " in strWHERE. If
                    ' that text changed, the DELETE would keep IN and match the same zero rows the
                    ' SELECT found, deleting nothing while still returning True.
                    strSQL = strSQL & Replace(strWHERE, " AND MATCH_NO IN ", " AND MATCH_NO NOT IN ")
                    cmLookup = New SqlCommand(strSQL, cnSecurityProfiles)
                    cmLookup.Parameters.AddWithValue("@Contract", strContract)
                    cmLookup.Parameters.AddWithValue("@Estimate", strEstimate)
                    cmLookup.ExecuteNonQuery()

                    blnResult = True
                Else
                    ' Do nothing - let save fail if they don't delete cross-references
                End If
            End If

            adLookup = Nothing
            dsLookup = Nothing
        Catch ex As Exception
            ' After an error the result is whatever blnResult held; it is set True only after the
            ' DELETE has run, so an error before that returns False.
            MessageBox.Show("Error in IsThisFirstDocumentXRef!" & ControlChars.NewLine & _
                ex.Message, dl.AppAndVersion(2), MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation)
        End Try

        cnSecurityProfiles.Close()

        Return blnResult

    End Function

#End Region
End Class
