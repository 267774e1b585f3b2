''' <summary>
''' A contract's estimate documents and the document cross-references (DSDBA.DOCUMENT_XREF), through
''' clsEstimate and clsXREF against the SQL Server stand-in.
''' </summary>
<Collection("Database")>
Public Class EstimateXrefTests

    ''' <summary>
    ''' Logon built from the shared fixture; every helper and library call in this class uses it.
    ''' </summary>
    Private ReadOnly mdl As PEx.Common.clsDatabaseLogon
    ''' <summary>
    ''' Shared, so the counter keeps rising across test instances in one run and each Doc or
    ''' ContractWithEstimate call gets a number no earlier call in the run has used.
    ''' </summary>
    Private Shared mintNext As Integer = 1100000

    Public Sub New(fixture As SqlServerFixture)
        mdl = TestSetup.Logon(fixture)
    End Sub

    Private Function Scalar(strSql As String, ParamArray values() As Object) As Object
        Return TestSetup.Scalar(mdl, strSql, values)
    End Function

    ''' <summary>A document of the contract: label + a number of this file's own, returned as its number.</summary>
    Private Function Doc(strLabel As String, strType As String, strContract As String, Optional dblValue As Double = 0,
                         Optional strCurrency As String = "USD", Optional strRef2 As String = "R2", Optional intNo As Integer = 0) As String
        ' Zero takes the next counter value; a caller passes its own number when two documents
        ' must share one, as the SFES/SFEP estimate pair does.
        If intNo = 0 Then
            mintNext += 1
            intNo = mintNext
        End If
        Dim strDocNo As String = strLabel & intNo
        ' Each document gets company SEA, status UA, exchange rate 1.25 and one fixed date; the
        ' contract goes into REFERENCE_1, and EstimateLookUps expects GetDataForLoad to read back
        ' REFERENCE_2 and DOCUMENT_CURRENCY.
        Scalar("INSERT INTO DSDBA.DOCUMENTS (COMPANY, DOCUMENT_NO, DOCUMENT_TYPE, DOCUMENT_DATE, STATUS, REFERENCE_1, REFERENCE_2, DOCUMENT_CURRENCY," &
               " EXCHANGE_RATE, DOCUMENT_NET_VALUE) VALUES ('SEA', @p0, @p1, @p2, 'UA', @p3, @p4, @p5, 1.25, @p6)",
               strDocNo, strType, New Date(2026, 3, 14), strContract, strRef2, strCurrency, dblValue)
        Return strDocNo
    End Function

    ''' <summary>Puts the documents (number, type pairs) into one new cross-reference group; returns its MATCH_NO.</summary>
    Private Function Group(ParamArray docs() As String) As Integer
        ' The next group number is one past the table's maximum, or 1 when the table is empty, the
        ' same rule GetNextDocumentXRef is expected to follow.
        Dim intMatch As Integer = CInt(Scalar("SELECT ISNULL(MAX(MATCH_NO), 0) + 1 FROM DSDBA.DOCUMENT_XREF"))
        ' Arguments arrive as number, type pairs, hence the step of 2; every pair goes into the
        ' one group.
        For i As Integer = 0 To docs.Length - 1 Step 2
            Scalar("INSERT INTO DSDBA.DOCUMENT_XREF (DOCUMENT_NO, MATCH_NO, DOCUMENT_TYPE, DOCUMENT_DATE) VALUES (@p0, @p1, @p2, @p3)",
                   docs(i), intMatch, docs(i + 1), New Date(2026, 3, 14))
        Next
        Return intMatch
    End Function

    Private Function XrefCount(strWhere As String, ParamArray values() As Object) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM DSDBA.DOCUMENT_XREF WHERE " & strWhere, values))
    End Function

    ''' <summary>A contract with its SO and an estimate pair SFES/SFEP (same number) linked to the SO.</summary>
    Private Function ContractWithEstimate(ByRef strSO As String, ByRef strES As String) As String
        ' The contract takes a fresh counter value; the estimate pair then uses that value plus
        ' 50000, so SFES and SFEP carry the same number.
        mintNext += 1
        Dim strContract As String = "EX" & mintNext
        strSO = Doc("SFSO", "SO", strContract, 900)
        ' The sales half of the estimate has no contract reference, is in EUR, and has MY-REF as
        ' its second reference.
        strES = Doc("SFES", "SO", "", 1000, "EUR", "MY-REF", mintNext + 50000)
        Dim strEP As String = Doc("SFEP", "PO", "", 800, "NOK", "", mintNext + 50000)
        ' The SO (type CT) and both estimate halves (type CE) go into one group, which is the only
        ' link between the contract and its estimate.
        Group(strSO, "CT", strEP, "CE", strES, "CE")
        Return strContract
    End Function

    <Fact>
    Public Sub EstimateDocumentsOfAContract()
        Dim strSO As String = "", strES As String = ""
        Dim est As New clsEstimate With {.ContractNo = ContractWithEstimate(strSO, strES)}
        Assert.Equal(strES, est.GetSalesDocumentNo(mdl))
        Dim docSales = est.GetSalesDocument(mdl)
        Assert.Equal(strES, docSales.DocumentNo)
        Assert.Equal(1000.0, docSales.DocumentNetValue)
        ' The expected purchase number is the sales number with SFES replaced by SFEP, which holds
        ' only because both halves share a number.
        Assert.Equal(Replace(strES, "SFES", "SFEP"), est.GetPurchaseDocumentNo(mdl))
        Dim docPurchase = est.GetPurchaseDocument(mdl)
        Assert.Equal(800.0, docPurchase.DocumentNetValue)
        Assert.Equal("NOK", docPurchase.DocumentCurrency)

        ' No estimate linked, no contract number, a cancelled SO: nothing found.
        Dim strBare As String = "EX" & (mintNext + 1)
        ' This contract has an SO but no group; the loop then also tries an empty contract number,
        ' and both must give empty numbers and Nothing documents.
        Doc("SFSO", "SO", strBare)
        For Each strContract In New String() {strBare, ""}
            est = New clsEstimate With {.ContractNo = strContract}
            Assert.Equal("", est.GetSalesDocumentNo(mdl))
            Assert.Null(est.GetSalesDocument(mdl))
            Assert.Equal("", est.GetPurchaseDocumentNo(mdl))
            Assert.Null(est.GetPurchaseDocument(mdl))
        Next
        est = New clsEstimate With {.ContractNo = ContractWithEstimate(strSO, strES)}
        ' The group stays intact, yet the test expects no sales number once the SO's status is ZZ.
        Scalar("UPDATE DSDBA.DOCUMENTS SET STATUS = 'ZZ' WHERE DOCUMENT_NO = @p0", strSO)
        Assert.Equal("", est.GetSalesDocumentNo(mdl))
    End Sub

    <Fact>
    Public Sub EstimateLookUps()
        Dim strSO As String = "", strES As String = ""
        Dim strContract As String = ContractWithEstimate(strSO, strES)
        Dim strRef As String = "x", strSell As String = "x", strBuy As String = "x"
        ' Each ByRef output starts as "x", so the asserts show that the call overwrote all three.
        Assert.True(clsEstimate.GetDataForLoad(mdl, strES, strRef, strSell, strBuy))
        Assert.Equal({"MY-REF", "EUR", "NOK"}, {strRef, strSell, strBuy})
        Assert.Equal(New Date(2026, 3, 14), clsEstimate.GetEstimateDate(mdl, strES))

        ' A missing estimate loads nothing; a null reference stops the load.
        Assert.True(clsEstimate.GetDataForLoad(mdl, "SFESNONE", strRef, strSell, strBuy))
        Assert.Equal({"", "", ""}, {strRef, strSell, strBuy})
        ' Date.MinValue is the answer for an estimate that does not exist.
        Assert.Equal(Date.MinValue, clsEstimate.GetEstimateDate(mdl, "SFESNONE"))
        Scalar("UPDATE DSDBA.DOCUMENTS SET REFERENCE_2 = NULL WHERE DOCUMENT_NO = @p0", strES)
        Assert.False(clsEstimate.GetDataForLoad(mdl, strES, strRef, strSell, strBuy))

        ' The SQL fragments select the estimate pair inside a caller's query.
        Dim strInvoice As String = Doc("SFSI", "SI", strContract)
        ' Each fragment must fit after IN and match exactly the two estimate documents; the test
        ' adds the brackets itself only for the form built with both flags set.
        For Each strFragment In {clsEstimate.GetEstimateDocNoFromContract(strContract, "SO"), clsEstimate.GetEstimateDocNoFromInvoice(strInvoice),
                                 "(" & clsEstimate.GetEstimateDocNoFromInvoice(strInvoice, True, True) & ")"}
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM DSDBA.DOCUMENTS WHERE DOCUMENT_NO IN " & strFragment)))
        Next
    End Sub

    <Fact>
    Public Sub SetDocumentXRefLinksIntoOneGroup()
        Dim strSO As String = Doc("SFSO", "SO", "EXLINK")
        Dim strES As String = Doc("SFES", "SO", "")
        Dim strEP As String = Doc("SFEP", "PO", "")
        ' Expected to be the current maximum MATCH_NO plus one.
        Dim intNext As Integer = clsXREF.GetNextDocumentXRef(mdl)
        Assert.Equal(CInt(Scalar("SELECT MAX(MATCH_NO) FROM DSDBA.DOCUMENT_XREF")) + 1, intNext)

        ' The source is in no group yet, so a new group with that number gets two rows.
        clsXREF.SetDocumentXRef(mdl, "CT", strSO, Date.Today, "CE", strES, Date.Today)
        Assert.Equal(2, XrefCount("MATCH_NO = @p0", intNext))
        Assert.Equal("CT", CStr(Scalar("SELECT DOCUMENT_TYPE FROM DSDBA.DOCUMENT_XREF WHERE DOCUMENT_NO = @p0", strSO)))
        ' A second document joins the source's group; linking a pair again adds nothing.
        clsXREF.SetDocumentXRef(mdl, "CT", strSO, Date.Today, "CE", strEP, Date.Today)
        clsXREF.SetDocumentXRef(mdl, "CT", strSO, Date.Today, "CE", strES, Date.Today)
        Assert.Equal(3, XrefCount("MATCH_NO = @p0", intNext))
        Assert.Equal(intNext + 1, clsXREF.GetNextDocumentXRef(mdl))
    End Sub

    <Fact>
    Public Sub GetDocumentXRefFindsOrAsksForTheLinkedDocument()
        Dim strSO As String = "", strES As String = ""
        Dim strContract As String = ContractWithEstimate(strSO, strES)
        ' The booleans change the answer: the second one gives "SF." plus the last three
        ' characters of the SO number, and the third gives the SO's contract number.
        Assert.Equal(strSO, clsXREF.GetDocumentXRef(mdl, "CT", "CE", strES, False, False, False))
        Assert.Equal("SF." & Right(strSO, 3), clsXREF.GetDocumentXRef(mdl, "CT", "CE", strES, False, True, False))
        Assert.Equal(strContract, clsXREF.GetDocumentXRef(mdl, "CT", "CE", strES, False, False, True))
        ' Looking for a CT partner of the SO finds nothing, because the SO is the only CT document
        ' in its group.
        Assert.Equal("", clsXREF.GetDocumentXRef(mdl, "CT", "CE", strSO, False, False, False))

        ' Two estimates in the SO's group: the user picks one.
        Dim strPick As Action(Of Form) = Sub(frm)
                                              DialogAnswerer.AllControls(frm).OfType(Of ListBox).First().SelectedIndex = 1
                                              DialogAnswerer.Click("Select")(frm)
                                          End Sub
        Using da As New DialogAnswerer(strPick)
            ' From the SO, the group holds two CE documents (SFES and SFEP), so the choice dialog
            ' appears once; either pick starts with SFE.
            Dim strChosen As String = clsXREF.GetDocumentXRef(mdl, "CE", "CT", strSO, False, False, False)
            Assert.Single(da.Seen)
            Assert.Contains("More than one document is cross-referenced to " & strSO, da.Seen(0))
            Assert.StartsWith("SFE", strChosen)
        End Using
    End Sub

    <Fact>
    Public Sub ContractXrefsClearedOrChecked()
        Dim strSO As String = "", strES As String = ""
        Dim strContract As String = ContractWithEstimate(strSO, strES)
        Dim strOther As String = Doc("SFES", "SO", "")
        ' The SO now sits in two groups: the estimate's group and this one with another estimate.
        Dim intOld As Integer = Group(strSO, "CT", strOther, "CE")

        ' Blank or unsaved numbers: False at once. The SO already in the estimate's group: True, no question.
        Assert.False(clsXREF.IsThisFirstDocumentXRef(mdl, "", strContract))
        Assert.False(clsXREF.IsThisFirstDocumentXRef(mdl, strES, "[not saved]"))
        ' No answers are queued; an empty Seen shows that no dialog appeared.
        Using da As New DialogAnswerer()
            Assert.True(clsXREF.IsThisFirstDocumentXRef(mdl, strES, strContract))
            Assert.Empty(da.Seen)
        End Using
        ' Another estimate: the user cancels (nothing removed) or agrees (the SO's other links go).
        Dim strNew As String = Doc("SFES", "SO", "")
        ' The new estimate's group does not hold the SO, so linking it prompts the user.
        Group(strNew, "CE")
        Using da As New DialogAnswerer(DialogAnswerer.Click("Cancel"))
            Assert.False(clsXREF.IsThisFirstDocumentXRef(mdl, strNew, strContract))
            Assert.Contains("Other references to contract number " & strContract, da.Seen(0))
        End Using
        ' After Cancel, the SO keeps its rows in both groups.
        Assert.Equal(2, XrefCount("DOCUMENT_NO = @p0", strSO))
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.True(clsXREF.IsThisFirstDocumentXRef(mdl, strNew, strContract))
        End Using
        ' After OK, every row of the SO is gone, but the other estimate's row in the old group
        ' remains, so only the SO's rows are removed.
        Assert.Equal(0, XrefCount("DOCUMENT_NO = @p0", strSO))
        Assert.Equal(1, XrefCount("MATCH_NO = @p0", intOld))

        ' ClearContractXrefs removes every group holding the contract's SO, after the user agrees.
        Dim intGroup As Integer = Group(strSO, "CT", strNew, "CE")
        Using da As New DialogAnswerer(DialogAnswerer.Click("Cancel"))
            Assert.False(clsXREF.ClearContractXrefs(mdl, strContract))
        End Using
        Assert.Equal(2, XrefCount("MATCH_NO = @p0", intGroup))
        Using da As New DialogAnswerer(DialogAnswerer.Click("OK"))
            Assert.True(clsXREF.ClearContractXrefs(mdl, strContract))
            Assert.Contains("clear all cross-references to contract number " & strContract, da.Seen(0))
        End Using
        ' The whole group goes, including the estimate's row, while the old group, which no longer
        ' holds the SO, keeps its one row.
        Assert.Equal(0, XrefCount("MATCH_NO = @p0", intGroup))
        Assert.Equal(1, XrefCount("MATCH_NO = @p0", intOld))
    End Sub

End Class
