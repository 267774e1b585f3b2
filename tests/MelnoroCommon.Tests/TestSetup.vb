''' <summary>
''' Test helper: the logon and clsGlobals a caller sets up at start-up, against the stand-in.
''' </summary>
Public Module TestSetup

    Public Const Company As String = "SEA"

    Public Function Logon(ByVal fixture As SqlServerFixture) As PEx.Common.clsDatabaseLogon
        Dim dl As New PEx.Common.clsDatabaseLogon
        dl.ConnectString = fixture.ConnectString
        dl.CompanyCode = Company
        dl.UserName = "TESTER"
        dl.AppAndVersion(2) = "Melnoro Tests"
        dl.AppAndVersion(4) = "1.0"
        clsGlobals.gdl = dl
        clsGlobals.gstrAppTitle = "Melnoro Tests"
        clsGlobals.gcUOP = New PEx.Common.clsUserOptions
        If clsGlobals.gcSTASS Is Nothing Then
            clsGlobals.gcSTASS = New clsSTASystemSettings
            clsGlobals.gcSTASS.ConnectString = dl.ConnectString
            clsGlobals.gcSTASS.SettingsID = 1
            clsGlobals.gcSTASS.Retrieve()
        End If
        Return dl
    End Function

    ''' <summary>Runs SQL on the stand-in with @p0, @p1 ... bound to the values (Nothing as NULL); the rows it selects.</summary>
    Public Function Query(ByVal dl As PEx.Common.clsDatabaseLogon, ByVal strSQL As String, ParamArray values() As Object) As DataTable
        Using cn As New SqlConnection(dl.ConnectString), cmd As New SqlCommand(strSQL, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Dim dt As New DataTable
            Call New SqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>The first value Query selects; Nothing when it selects no row.</summary>
    Public Function Scalar(ByVal dl As PEx.Common.clsDatabaseLogon, ByVal strSQL As String, ParamArray values() As Object) As Object
        Dim dt As DataTable = Query(dl, strSQL, values)
        Return If(dt.Rows.Count = 0 OrElse dt.Columns.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

End Module
