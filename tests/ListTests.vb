''' <summary>The four lists, each asked through the started site as the lab's screens ask for it.</summary>
Public Class ListTests

    ''' <summary>
    ''' Bill B1 is a VIP patient's, B2's test is already verified and B3 carries an infection status
    ''' and a bill remark, so the list should show B1 and B3 with their marks and leave B2 out.
    ''' </summary>
    <Fact>
    Public Sub ResultEntryListShowsTheTestsNotYetVerified()
        Dim k = NewLab()
        AddBill(k, "B1", ptType:="VIP")
        AddBill(k, "B2", verified:="Y")
        AddBill(k, "B3")
        Exec("UPDATE patient SET ptc_infectstatus = 'CN' WHERE pt_no = @p0 || 'B3';" &
             " INSERT INTO billdetail (bmc_slno, bmc_cnt, bdc_remarks) VALUES (@p0 || 'B3', 1, 'Call the ward')", k)
        Dim html = Ask(SignIn(k), "Type=LR_ResultEntryHomeLoad" & NoDates)
        ' The button id joins the bill number and the procedure code, and AddBill's default group
        ' A gives procedure kA.
        Assert.Contains("id='btnresultEntry_" & k & "B1" & k & "A'", html)
        ' AddBill names each patient ANN plus the bill suffix, and the VIP type on B1's test adds
        ' the VIP image after the name.
        Assert.Matches("title='ANN B1'>ANN B1\s*<img style='padding: 2px 4px;' src='../img/vip.png' alt='VIP' />", html)
        Assert.Contains("<td>Normal Value</td>", html)
        Assert.Matches("<td>Normal Value<div class='InfectionFlag'><img [^>]*class='Vulnerable Contagious'[^>]*><img [^>]*id='imgRemarks' data-value='Call the ward'", html)
        Assert.DoesNotContain(k & "B2", html)
        ' Two tests remain, B1's and B3's, so the summary count is 2.
        Assert.Contains("<div class='SummaryCount'>2</div>", html)
    End Sub

    ''' <summary>
    ''' B1 and B4 are entered and unverified, B2 is not entered and B3 is already verified, so only
    ''' B1 and B4 should appear; B4 has no doctor, and the right is granted to user k.
    ''' </summary>
    <Fact>
    Public Sub VerificationListShowsEnteredResultsWithTheTreatmentSummaryButton()
        Dim k = NewLab()
        AddBill(k, "B1", entered:="Y")
        AddBill(k, "B2")
        AddBill(k, "B3", entered:="Y", verified:="Y")
        AddBill(k, "B4", entered:="Y")
        Exec("INSERT INTO userrights VALUES (@p0, 'TREATMENT_SUMMARY'); UPDATE billmast SET do_code = NULL WHERE bmc_slno = @p0 || 'B4'", k)
        Dim html = Ask(SignIn(k), "Type=LR_ResultVerificationHomeLoad&Module=LR")
        Assert.Contains("data-BmcSlno='" & k & "B1'", html)
        Assert.Contains("data-BmcSlno='" & k & "B4'", html)
        Assert.DoesNotContain(k & "B2", html)
        Assert.DoesNotContain(k & "B3", html)
        ' NewLab stores the doctor as dr ann grant, so the list is expected to show the name in
        ' title case.
        Assert.Contains("Doctor <span class='DispValue'>Dr Ann Grant</span>", html)
        ' The button carries B1's doctor code, which NewLab sets to k.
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

    ''' <summary>
    ''' B1 gets two tests, of groups A and B; the second AddBill call adds only a test row numbered
    ''' 2, because the patient and bill inserts skip existing keys.
    ''' </summary>
    <Fact>
    Public Sub BillWiseListShowsEachBillOnceWithItsVipMark()
        Dim k = NewLab()
        AddBill(k, "B1", ptType:="VIP")
        AddBill(k, "B1", group:="B", ptType:="VIP")
        AddBill(k, "B2")
        Exec("UPDATE billmast SET do_code = NULL WHERE bmc_slno = @p0 || 'B2'", k)
        Dim html = Ask(SignIn(k), "Type=LR_ResultEntryBillWiseHomeLoad&Module=LR")
        Assert.Single(Text.RegularExpressions.Regex.Matches(html, "data-BmcSlno='" & k & "B1'"))
        Assert.Contains("<img style=' float: right;padding: 2px 4px;' src='../img/vip.png' alt='VIP' />", html)
        Assert.Contains("data-BmcSlno='" & k & "B2'", html)
        ' The count is 3 though only two bills show: B1's two tests plus B2's one, and B2 stays
        ' listed without a doctor.
        Assert.Contains("<div class='SummaryCount'>3</div>", html)
    End Sub

    ''' <summary>
    ''' Only verified tests belong here: B1 and B3 are verified and B2 is only entered; B3's
    ''' procedure gets status N, and its button is expected to carry an empty data-namemainproc.
    ''' </summary>
    <Fact>
    Public Sub AddendumListShowsVerifiedTestsWithTheirBillRemark()
        Dim k = NewLab()
        AddBill(k, "B1", entered:="Y", verified:="Y")
        AddBill(k, "B2", entered:="Y")
        AddBill(k, "B3", group:="B", entered:="Y", verified:="Y")
        Exec("INSERT INTO billdetail (bmc_slno, bmc_cnt, bdc_remarks) VALUES (@p0 || 'B1', 1, 'Call the ward');" &
             " UPDATE patient SET ptc_infectstatus = 'CN' WHERE pt_no = @p0 || 'B1'; UPDATE procedures SET pdc_status = 'N' WHERE pd_code = @p0 || 'B'", k)
        Dim html = Ask(SignIn(k), "Type=LR_AddendumEntryHome" & NoDates)
        Assert.Contains("id='btnresultEntry_" & k & "B1" & k & "A'", html)
        Assert.Matches("<td>Normal Value<div class='InfectionFlag'><img [^>]*class='Vulnerable Contagious'[^>]*><img [^>]*id='imgRemarks' data-value='Call the ward'", html)
        Assert.Matches("id='btnresultEntry_" & k & "B3" & k & "B'[^>]*data-namemainproc=''", html)
        Assert.DoesNotContain(k & "B2", html)
    End Sub

End Class
