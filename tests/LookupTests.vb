''' <summary>The four look-ups: descriptions that contain the typed text, ignoring case, the text marked red.</summary>
Public Class LookupTests

    <Fact>
    Public Sub CultureLookupListsCulturesOnly()
        Dim k = NewLab()
        Exec("INSERT INTO growth VALUES (@p0 || 'C', 'Blood ' || @p0, 'C'), (@p0 || 'I', 'Isolate ' || @p0, 'I')", k)
        ' k is T followed by lowercase hex digits, so the row is found with k.ToUpper only because
        ' matching ignores case; the red span keeps the stored spelling.
        Dim html = Ask(SignIn(k), "Type=LR_Culture&Searchval=" & k.ToUpper)
        Assert.Contains("onclick=""javascript:InsertCulture('Blood " & k & "','" & k & "C');"">Blood <span style='color:red'>" & k & "</span></a>", html)
        Assert.DoesNotContain(k & "I", html)
    End Sub

    <Fact>
    Public Sub IsolationLookupListsIsolationsOnly()
        Dim k = NewLab()
        Exec("INSERT INTO growth VALUES (@p0 || 'C', 'Blood ' || @p0, 'C'), (@p0 || 'I', 'E. coli ' || @p0, 'I')", k)
        Dim html = Ask(SignIn(k), "Type=LR_Isolation&Searchval=" & k)
        ' Assert.Contains compares literally, so the page is expected to write a backslash before
        ' the dot of the description.
        Assert.Contains("InsertIsolation('E\. coli " & k & "','" & k & "I');", html)
        Assert.DoesNotContain(k & "C", html)
    End Sub

    ''' <summary>
    ''' k1 and k2 carry hospital k in their third value and k3 another, while the fourth value puts
    ''' k1 and k3 in sample SM1 and k2 in SM2.
    ''' </summary>
    <Fact>
    Public Sub SpecimenTypeLookupKeepsTheHospitalsTypesOfTheSample()
        Dim k = NewLab()
        Exec("INSERT INTO specimentype VALUES (@p0 || '1', 'Serum ' || @p0, @p0, 'SM1'), (@p0 || '2', 'Blood ' || @p0, @p0, 'SM2')," &
             " (@p0 || '3', 'Plasma ' || @p0, 'other', 'SM1')", k)
        Dim client = SignIn(k)
        Dim html = Ask(client, "Type=LR_SpecimenTypes&SMCODE=SM1&sWord=" & k)
        Assert.Contains("javascript:InsertSpecimenTypes('" & k & "1','Serum " & k & "');", html)
        Assert.DoesNotContain(k & "2", html)
        Assert.DoesNotContain(k & "3", html)
        ' With SMCODE empty or absent no sample filter applies, so k2 of SM2 appears as well.
        Assert.Contains(k & "2", Ask(client, "Type=LR_SpecimenTypes&SMCODE=&sWord=" & k))
        Assert.Contains(k & "2", Ask(client, "Type=LR_SpecimenTypes&sWord=" & k))
    End Sub

    <Fact>
    Public Sub AnatomicalSiteLookupListsAnatomicalSitesOnly()
        Dim k = NewLab()
        ' Only the row typed AS should be listed.
        Exec("INSERT INTO microagent VALUES (@p0 || 'S', 'Forearm ' || @p0, 'AS'), (@p0 || 'X', 'Agent ' || @p0, 'AB')", k)
        Dim html = Ask(SignIn(k), "Type=LR_AnatomicalSite&sFilter=" & k)
        Assert.Contains("javascript:InsertAnatomicalSite('" & k & "S','Forearm " & k & "');", html)
        Assert.DoesNotContain(k & "X", html)
    End Sub

    <Fact>
    Public Sub LookupWithNoMatchSaysNoDataFound()
        ' A fresh GUID in hex matches no description.
        Dim html = Ask(SignIn(NewLab()), "Type=LR_Culture&Searchval=" & Guid.NewGuid().ToString("N"))
        Assert.Contains("<span style='color:red'>No Data Found</span>", html)
    End Sub

End Class
