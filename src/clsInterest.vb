''' <summary>
''' Looks up the latest interest rate for one currency by joining the currency table to the rate
''' history table. It opens its own connection from the logon's connect string, and the Finally
''' block closes that connection whether the query succeeds or throws.
''' </summary>
Public Class clsInterest

    ''' <summary>
    ''' Returns the latest rate dated before the server's current time, as a fraction. For example,
    ''' a stored 5.25 gives 0.0525. No row gives 0; any error is passed on to the caller.
    ''' </summary>
    Public Shared Function GetInterestRate(ByVal dl As PEx.Common.clsDatabaseLogon, ByVal strCurr As String) As Double

        Dim dblRate As Double = 0
        Dim sqlConn As New SqlClient.SqlConnection
        sqlConn.ConnectionString = dl.ConnectString
        sqlConn.Open()

        Try

            Dim strLookup As String = "SELECT TOP 1 IRH.NEWRATE" & vbNewLine
            strLookup &= " FROM SQSDBA.M_CURRENCY C" & vbNewLine
            strLookup &= " INNER JOIN PCSDBA.STA_INTERESTRATEHISTORY IRH" & vbNewLine
            strLookup &= " ON C.CURRENCY = IRH.CURRENCY" & vbNewLine
            ' The strict < leaves out a change stamped at exactly the server's current time. With
            ' DESC ordering and TOP 1, the most recent earlier change wins.
            strLookup &= " WHERE IRH.DATEOFCHANGE < GetDate()" & vbNewLine
            strLookup &= " AND C.CURRENCY = @Currency" & vbNewLine
            strLookup &= " ORDER BY IRH.DATEOFCHANGE DESC"
            Dim sqlLookup As New SqlClient.SqlCommand(strLookup, sqlConn)
            ' A Nothing currency is passed as an empty string, not as a null parameter value.
            sqlLookup.Parameters.AddWithValue("@Currency", If(strCurr, String.Empty))
            Dim sqlReader As New SqlClient.SqlDataAdapter
            Dim dsLookup As New DataSet("dsLookup")
            sqlReader.SelectCommand = sqlLookup
            sqlReader.Fill(dsLookup, "Lookup")
            If dsLookup.Tables(0).Rows.Count > 0 Then
                Dim drLookup As DataRow = dsLookup.Tables(0).Rows(0)
                ' The column value is divided by 100 before CDbl converts the result. Any
                ' conversion error here passes through the Finally block to the caller.
                dblRate = CDbl(drLookup(0) / 100)
            End If
            sqlReader = Nothing
            dsLookup = Nothing

        Finally
            sqlConn.Close()
        End Try

        Return dblRate

    End Function

End Class
