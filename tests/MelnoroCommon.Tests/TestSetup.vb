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

End Module
