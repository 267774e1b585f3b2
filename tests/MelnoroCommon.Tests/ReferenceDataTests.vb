''' <summary>
''' Products, companies, banks, countries, ports, settings and rates, through the library's record
''' classes and look-ups against the SQL Server stand-in.
''' </summary>
<Collection("Database")>
Public Class ReferenceDataTests

    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon

    Public Sub New(ByVal fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    <Fact>
    Public Sub ConditionRoundTrip()
        Dim c As New clsSTACondition
        c.ConnectString = mdl.ConnectString
        c.Condition = "Frozen"
        c.Active = 1
        Dim intID As Integer = c.Save()
        Assert.True(intID > 0, c.ErrorMessage)

        Dim c2 As New clsSTACondition
        c2.ConnectString = mdl.ConnectString
        c2.ConditionID = intID
        Assert.True(c2.Retrieve())
        Assert.Equal("Frozen", c2.Condition)
        c2.Condition = "Chilled"
        Assert.Equal(intID, c2.Save())

        Dim c3 As New clsSTACondition
        c3.ConnectString = mdl.ConnectString
        c3.ConditionID = intID
        Assert.True(c3.Retrieve())
        Assert.Equal("Chilled", c3.Condition)

        Dim cEmpty As New clsSTACondition
        cEmpty.ConnectString = mdl.ConnectString
        cEmpty.Condition = ""
        Assert.Equal(0, cEmpty.Save())
        Assert.NotEqual("", cEmpty.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ContractStatusCodeLooksUpTheSeededStatuses()
        Assert.Equal(2, clsLookups.GetContractStatusCode(mdl, "NC"))
        Assert.Equal(11, clsLookups.GetContractStatusCode(mdl, "cl"))
        Assert.Equal(0, clsLookups.GetContractStatusCode(mdl, "QQ"))
    End Sub

End Class
