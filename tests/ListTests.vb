''' <summary>The four lists, each asked through the started site as the lab's screens ask for it.</summary>
Public Class ListTests

    <Fact>
    Public Sub ResultEntryListShowsTheTestsNotYetVerified()
        Dim k = NewLab()
        AddBill(k, "B1", ptType:="VIP")
        AddBill(k, "B2", verified:="Y")
        Dim html = Ask(SignIn(k), "Type=LR_ResultEntryHomeLoad" & NoDates)
        Assert.Contains("id='btnresultEntry_" & k & "B1" & k & "A'", html)
        Assert.Matches("title='ANN B1'>ANN B1\s*<img style='padding: 2px 4px;' src='../img/vip.png' alt='VIP' />", html)
        Assert.Contains("<td>Normal Value</td>", html)
        Assert.DoesNotContain(k & "B2", html)
        Assert.Contains("<div class='SummaryCount'>1</div>", html)
    End Sub

    <Fact>
    Public Sub VerificationListShowsEnteredResultsWithTheTreatmentSummaryButton()
        Dim k = NewLab()
        AddBill(k, "B1", entered:="Y")
        AddBill(k, "B2")
        AddBill(k, "B3", entered:="Y", verified:="Y")
        Exec("INSERT INTO userrights VALUES (@p0, 'TREATMENT_SUMMARY')", k)
        Dim html = Ask(SignIn(k), "Type=LR_ResultVerificationHomeLoad&Module=LR")
        Assert.Contains("data-BmcSlno='" & k & "B1'", html)
        Assert.DoesNotContain(k & "B2", html)
        Assert.DoesNotContain(k & "B3", html)
        Assert.Contains("Doctor <span class='DispValue'>Dr Ann Grant</span>", html)
        Assert.Matches("<img src='../img/TreatmentSum.png' [^<>]*data-docode='" & k & "' /></span>", html)
    End Sub

    <Fact>
    Public Sub VerificationListOffersNoTreatmentSummaryWithoutTheRight()
        Dim k = NewLab()
        AddBill(k, "B1", entered:="Y")
        Dim html = Ask(SignIn(k), "Type=LR_ResultVerificationHomeLoad&Module=LR")
        Assert.Contains("data-BmcSlno='" & k & "B1'", html)
        Assert.DoesNotContain("btnTrSummary", html)
    End Sub

    <Fact>
    Public Sub BillWiseListShowsEachBillOnceWithItsVipMark()
        Dim k = NewLab()
        AddBill(k, "B1", ptType:="VIP")
        AddBill(k, "B1", group:="B", ptType:="VIP")
        Dim html = Ask(SignIn(k), "Type=LR_ResultEntryBillWiseHomeLoad&Module=LR")
        Assert.Single(Text.RegularExpressions.Regex.Matches(html, "data-BmcSlno='" & k & "B1'"))
        Assert.Contains("<img style=' float: right;padding: 2px 4px;' src='../img/vip.png' alt='VIP' />", html)
        Assert.Contains("<div class='SummaryCount'>2</div>", html)
    End Sub

    <Fact>
    Public Sub AddendumListShowsVerifiedTestsWithTheirBillRemark()
        Dim k = NewLab()
        AddBill(k, "B1", entered:="Y", verified:="Y")
        AddBill(k, "B2", entered:="Y")
        Exec("INSERT INTO billdetail (bmc_slno, bmc_cnt, bdc_remarks) VALUES (@p0 || 'B1', 1, 'Call the ward')", k)
        Dim html = Ask(SignIn(k), "Type=LR_AddendumEntryHome" & NoDates)
        Assert.Contains("id='btnresultEntry_" & k & "B1" & k & "A'", html)
        Assert.Contains("id='imgRemarks' data-value='Call the ward'", html)
        Assert.DoesNotContain(k & "B2", html)
    End Sub

End Class
