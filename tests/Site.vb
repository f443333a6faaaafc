''' <summary>
''' The started site (test.sh starts it) and its database. Each test writes its own lab: a hospital, a lab
''' outlet and a user all coded with a new key, so tests never see each other's rows.
''' </summary>
Public Module Site
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://localhost:8080/")
    Public ReadOnly Db As String = If(Environment.GetEnvironmentVariable("LAB_DB"), "Host=localhost;Database=lab;Username=lab;Password=lab")
    Public ReadOnly SiteRoot As String = If(Environment.GetEnvironmentVariable("SITE_ROOT"), IO.Path.Combine(AppContext.BaseDirectory, "../../../../src"))
    Public Const NoDates As String = "&Module=LR&Fdate=&Tdate="

    ''' <summary>Runs SQL whose values are @p0, @p1, ...</summary>
    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Using con As New Npgsql.NpgsqlConnection(Db)
            con.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A new lab coded k: procedure groups kA (procedure kA, Haemoglobin) and kB (procedure kB, Glucose)
    ''' assigned to user k in module LR, doctor, clinic and referring hospital k.
    ''' </summary>
    Public Function NewLab() As String
        Dim k As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Exec("INSERT INTO doctor VALUES (@p0, 'dr ann grant'); INSERT INTO clinic VALUES (@p0, 'Main Hospital', 'MAIN');" &
             " INSERT INTO refhospital VALUES (@p0, 'City Clinic');" &
             " INSERT INTO procedures (pd_code, pdc_desc, ho_code, pg_code, pdc_reptype, pdn_duration) VALUES" &
             " (@p0 || 'A', 'Haemoglobin', @p0, @p0 || 'A', 'N', 60), (@p0 || 'B', 'Glucose', @p0, @p0 || 'B', 'L', 60);" &
             " INSERT INTO userprocgroup VALUES (@p0, 'LR', @p0 || 'A'), (@p0, 'LR', @p0 || 'B')", k)
        Return k
    End Function

    ''' <summary>Bill k+no of patient k+no, on the date, with one test of group k+group in lab outlet k.</summary>
    Public Sub AddBill(ByVal k As String, ByVal no As String, Optional ByVal group As String = "A", Optional ByVal entered As String = "N",
                       Optional ByVal verified As String = "N", Optional ByVal billDate As String = "2026-03-10 10:00", Optional ByVal ptType As String = "")
        Exec("INSERT INTO patient (pt_no, ptc_name, ptc_sex) VALUES (@p0 || @p1, 'ANN ' || @p1, 'F') ON CONFLICT DO NOTHING;" &
             " INSERT INTO billmast (bmc_slno, bm_no, bmd_date, ho_code, bmc_ipop, pt_no, ptc_name, ptn_yearage, do_code, mh_code, rh_code)" &
             " VALUES (@p0 || @p1, @p1, @p2::timestamp, @p0, 'O', @p0 || @p1, 'ANN ' || @p1, 30, @p0, @p0, @p0) ON CONFLICT DO NOTHING;" &
             " INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, ttc_pttype, tsc_entered, tsc_verified)" &
             " VALUES (@p0 || @p1, (SELECT COUNT(*) + 1 FROM testresult WHERE bmc_slno = @p0 || @p1), @p0 || @p3, @p0 || @p3, @p0, @p4, @p5, @p6)",
             k, no, billDate, group, ptType, entered, verified)
    End Sub

    ''' <summary>A client signed in through the sign-in stand-in as user k of hospital k and lab outlet k.</summary>
    Public Function SignIn(ByVal k As String, Optional ByVal pgCode As String = "ALL") As HttpClient
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer}) With {.BaseAddress = New Uri(Url)}
        client.GetStringAsync("SignIn.aspx?UserCode=" & k & "&HoCode=" & k & "&LbCode=" & k & "&PgCode=" & Uri.EscapeDataString(pgCode)).Wait()
        Return client
    End Function

    ''' <summary>What the page answers to the query (Type=... and its fields).</summary>
    Public Function Ask(ByVal client As HttpClient, ByVal query As String) As String
        Return client.GetStringAsync("LRAjaxRequest.aspx?" & query).Result
    End Function
End Module
