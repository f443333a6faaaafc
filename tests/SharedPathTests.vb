''' <summary>The paths the lists share: the session check, procedure groups, dates, request filters and the error log.</summary>
Public Class SharedPathTests

    ''' <summary>
    ''' The four list types; the loops below send each with the same query tail.
    ''' </summary>
    Private ReadOnly Lists() As String = {"LR_ResultEntryHomeLoad", "LR_ResultVerificationHomeLoad", "LR_ResultEntryBillWiseHomeLoad", "LR_AddendumEntryHome"}

    <Fact>
    Public Sub EveryListStopsAtTheSessionCheckWithoutASignedInUser()
        ' This client never called SignIn, so its session has no user and each list should answer
        ' only the expiry message.
        Dim client As New HttpClient With {.BaseAddress = New Uri(Url)}
        For Each list In Lists
            Assert.Equal("Session Expired ! Please Login Again.", Ask(client, "Type=" & list & NoDates))
        Next
    End Sub

    <Fact>
    Public Sub EveryListReportsAUserWithoutProcedureGroups()
        Dim k = NewLab()
        ' Removing k's group rows leaves the user without procedure groups, even though SignIn
        ' still passes ALL.
        Exec("DELETE FROM userprocgroup WHERE us_code = @p0", k)
        Dim client = SignIn(k)
        For Each list In Lists
            Assert.Contains(">Procedure Group Not Found  !</div>", Ask(client, "Type=" & list & NoDates))
        Next
    End Sub

    <Fact>
    Public Sub GroupsGivenAtSignInKeepTheirTestsOnly()
        Dim k = NewLab()
        AddBill(k, "B1")
        AddBill(k, "B2", group:="B")
        ' The group list kA,kC, sent with its leading tilde, keeps B1's kA test and drops B2 of
        ' group kB; kC matches nothing.
        Dim html = Ask(SignIn(k, "~" & k & "A," & k & "C"), "Type=LR_ResultEntryHomeLoad" & NoDates)
        Assert.Contains(k & "B1", html)
        Assert.DoesNotContain(k & "B2", html)
    End Sub

    <Fact>
    Public Sub ResultEntryListRefusesAnInvalidFromDate()
        Dim k = NewLab()
        ' Dates are day/month/year, and 31 February does not exist, so the answer is the date
        ' message alone.
        Assert.Equal("Invalid From Date", Ask(SignIn(k), "Type=LR_ResultEntryHomeLoad&Module=LR&Fdate=31/02/2026&Tdate=12/03/2026"))
    End Sub

    ''' <summary>
    ''' Bills at 23:59 on 9 March and 00:01 on 13 March fall outside 10 to 12 March, while 00:00 on
    ''' the 10th and 23:30 on the 12th fall inside, so the To date covers its whole day.
    ''' </summary>
    <Fact>
    Public Sub DateRangeKeepsTheBillsOfItsDaysToTheirLastSecond()
        Dim k = NewLab()
        AddBill(k, "B1", billDate:="2026-03-09 23:59")
        AddBill(k, "B2", billDate:="2026-03-10 00:00")
        AddBill(k, "B3", billDate:="2026-03-12 23:30")
        AddBill(k, "B4", billDate:="2026-03-13 00:01")
        Dim html = Ask(SignIn(k), "Type=LR_ResultEntryHomeLoad&Module=LR&Fdate=10/03/2026&Tdate=12/03/2026")
        Assert.DoesNotContain(k & "B1", html)
        Assert.Contains(k & "B2", html)
        Assert.Contains(k & "B3", html)
        Assert.DoesNotContain(k & "B4", html)
    End Sub

    <Fact>
    Public Sub PatientAndReferringHospitalFiltersKeepMatchingBills()
        Dim k = NewLab()
        AddBill(k, "B1")
        AddBill(k, "B2")
        Exec("UPDATE billmast SET rh_code = NULL WHERE bmc_slno = @p0 || 'B2'", k)
        Dim client = SignIn(k)
        ' The patient number is sent lowercase and padded with encoded spaces, and it should still
        ' match B2's patient kB2.
        Dim html = Ask(client, "Type=LR_ResultEntryHomeLoad&NumType=PW&NumWise=%20" & k.ToLower & "b2%20" & NoDates)
        Assert.Contains(k & "B2", html)
        Assert.DoesNotContain(k & "B1", html)
        ' B2's referring hospital was cleared, so filtering on k keeps only B1.
        html = Ask(client, "Type=LR_ResultEntryHomeLoad&RhCode=" & k & NoDates)
        Assert.Contains(k & "B1", html)
        Assert.DoesNotContain(k & "B2", html)
    End Sub

    ''' <summary>
    ''' B2's procedure needs double verification, B3's result is provisional and B4's is an
    ''' addendum, while B1 has none of these.
    ''' </summary>
    <Fact>
    Public Sub VerificationFlagsKeepWhatTheirNamesSay()
        Dim k = NewLab()
        AddBill(k, "B1", entered:="Y")
        AddBill(k, "B2", entered:="Y", group:="B")
        AddBill(k, "B3", entered:="Y")
        AddBill(k, "B4", entered:="Y")
        Exec("UPDATE procedures SET pdc_doubleverification = 'Y' WHERE pd_code = @p0 || 'B';" &
             " UPDATE testresult SET tsc_provisional = 'Y' WHERE bmc_slno = @p0 || 'B3';" &
             " UPDATE testresult SET tsc_addendum = 'Y' WHERE bmc_slno = @p0 || 'B4'", k)
        Dim client = SignIn(k)
        For Each flag In {"DblVerification", "ProResult", "Addendum"}
            Dim html = Ask(client, "Type=LR_ResultVerificationHomeLoad&Module=LR&" & flag & "=Y")
            Dim kept = If(flag = "DblVerification", "B2", If(flag = "ProResult", "B3", "B4"))
            For Each no In {"B1", "B2", "B3", "B4"}
                ' Each flag should keep exactly its own bill and drop the other three.
                Assert.Equal(no = kept, html.Contains("data-BmcSlno='" & k & no & "'"))
            Next
        Next
    End Sub

    <Fact>
    Public Sub AFailingListIsReportedAndLogged()
        Dim k = NewLab()
        ' The quote in the group code is expected to make the database query fail.
        Dim html = Ask(SignIn(k, "x'" & k), "Type=LR_ResultEntryBillWiseHomeLoad&Module=LR")
        Assert.Equal("Failed To Load Verification Home! Please Check Error Log !", html)
        ' The log under the site root is read whole, so entries from earlier runs do not disturb
        ' these checks.
        Dim log = IO.File.ReadAllText(IO.Path.Combine(SiteRoot, "App_Data", "ErrorLog.txt"))
        Assert.Contains("Method : LR_ResultEntryBillWiseHomeLoad , Exception: ", log)
        ' The request path is logged with its query, and the exception type follows on the next
        ' line.
        Assert.Contains("Exception Path : /LRAjaxRequest.aspx?Type=LR_ResultEntryBillWiseHomeLoad&Module=LR" & vbCrLf & "Npgsql.PostgresException", log)
    End Sub

End Class
