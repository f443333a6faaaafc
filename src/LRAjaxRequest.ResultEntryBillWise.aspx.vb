Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Configuration
Imports System.Reflection

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds the lab result-entry home view, grouped by bill. It reads filters from the request
    ''' and session, turns them into an SQL condition fragment, fetches test-result rows through
    ''' LabResultBLL.GetTestResult, and renders one clickable card per distinct bill row, followed
    ''' by a summary panel and a legend bar. Procedure groups come from Session("PgCode") and become
    ''' a quoted list; an empty list stops early with a "Procedure Group Not Found" table. OP, IP,
    ''' VIP, VVIP and high-priority counters are filled while cards are built and written into the
    ''' summary afterwards. The list and summary go out in one Response.Write at the end, so a
    ''' failure part way logs the error and writes only a short message.
    ''' </summary>
    Private Sub LR_ResultEntryBillWiseHomeLoad()

        Dim GenFun As New GenFunction
        Dim LRBLL As New LabResultBLL
        Dim TestResult As New DataTable
        Dim sbToDisplay As New Text.StringBuilder
        Dim settings As New SettingsBLL
        Dim hospitalDto As HospitalSettingsDto
        Dim sSql As String
        Dim scode As String
        ' Fdate and Tdate start as Nothing, which for DateTime is DateTime.MinValue; that value
        ' later means no date range is applied.
        Dim Fdate As DateTime = Nothing
        Dim Tdate As DateTime = Nothing

        Try
            GenFun.CheckSession()
            hospitalDto = settings.GetHospitalSettings

            Dim dt As New DataTable

            ' Dates are parsed only when both Fdate and Tdate are sent. If either is missing, both
            ' stay at MinValue and no date filter is added.
            If Not IsNothing(Request("Fdate")) And Not IsNothing(Request("Tdate")) Then
                ' When Fdate can't be read in dd/MM/yyyy form, it falls back to two months before
                ' now, so a bad value widens the range instead of failing.
                If Not GenFun.ConvertToDate(Request("Fdate").Trim, Fdate, "dd/MM/yyyy") Then
                    Fdate = Date.Now.AddMonths(-2)
                End If
                ' A bad Tdate falls back to the current moment, and the filter below still runs to
                ' 23:59:59 of that day.
                If Not GenFun.ConvertToDate(Request("Tdate").Trim, Tdate, "dd/MM/yyyy") Then
                    Tdate = Date.Now
                End If

            End If


            ' Convert.ToString turns a missing session value into an empty string, which then
            ' reaches the "Procedure Group Not Found" branch.
            scode = Convert.ToString(Session("PgCode"))

            ' "ALL" is expanded into every procedure group returned for the requested module and
            ' user. For example, rows HA and HB build "'HA','HB',", and the trailing comma is then
            ' trimmed to "'HA','HB'".
            If scode.Trim = "ALL" Then
                dt = LRBLL.GetProcedureGroups(Request("Module"), CStr(Session("UserCode")))
                scode = ""
                For Each drow As DataRow In dt.Rows
                    scode = scode & "'" & drow("PG_CODE") & "',"
                Next
                ' If no groups come back, scode ends as an empty string and the check below exits.
                scode = scode.Trim.TrimEnd(",")
            ElseIf scode <> Nothing AndAlso scode <> "ALL" Then
                If scode.StartsWith("~") Then
                    scode = scode.Remove(0, 1)
                End If
                ' Each comma becomes quote-comma-quote, and the two Inserts wrap the ends. Traced:
                ' "~A,B" loses its tilde to give "A,B", then "A','B", then "'A','B'".
                scode = scode.Replace(",", "','").TrimStart
                scode = scode.Insert(0, "'")
                scode = scode.Insert(scode.Length, "'")

            End If

            ' An empty group list writes a notice table and returns before any query, so neither
            ' the summary panel nor the legend is written in this case.
            If scode.Trim = "" Then
                sbToDisplay.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sbToDisplay.AppendLine("<tr><td colspan='12'>")
                sbToDisplay.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                sbToDisplay.AppendLine("        </td></tr>")
                sbToDisplay.AppendLine("        </table>")
                Response.Write(sbToDisplay)
                Exit Sub
            End If
            ' sSql collects extra conditions, each beginning with "and", that narrow the
            ' test-result query.
            sSql = ""


            ' NumType picks which column NumWise is matched against. When NumType is present,
            ' NumWise is read with Trim, so a missing NumWise throws and ends in the outer Catch.
            If Not IsNothing(Request("NumType")) Then
                Select Case Request("NumType").Trim
                    ' Bill-wise search selects bills with this bill number at the current lab
                    ' outlet. A non-empty PayType also restricts the payment type; an empty one
                    ' adds no payment condition.
                    Case "BW"
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim Paytype As String = Request("PayType").Trim
                            Dim LabResultInSinglePage As Int32 = 0
                            Dim strLabResultInSinglePage As String = ConfigurationManager.AppSettings("SinglePageLabeResult")
                            If Not IsNothing(strLabResultInSinglePage) Then
                                LabResultInSinglePage = strLabResultInSinglePage
                            End If
                            sSql = sSql & " and billmast.bmc_slno in (SELECT (billmast.bmc_slno)  FROM billmast, testresult WHERE "
                            sSql = sSql & "    billmast.bmc_slno = testresult.bmc_slno   "
                            sSql = sSql & " " & IIf(Paytype.Trim.Length > 0, " AND billmast.bmc_cacr = '" & Paytype.Replace("'", "''") & "'", "") & "     "
                            sSql = sSql & " AND testresult.laboutlet = '" & Session("LbCode").ToString.Trim & "' "
                            ' Doubling single quotes keeps a typed value such as a'b inside its
                            ' SQL string literal.
                            sSql = sSql & "   AND billmast.bm_no = '" & Request("NumWise").Trim.Replace("'", "''") & "')"
                        End If
                    ' Patient-wise search passes the typed number through PatientNumberConvert
                    ' before matching billmast.pt_no.
                    Case "PW"
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim PatientBLL As New PatientBLL
                            sSql = sSql & " and billmast.pt_no='" & Replace(PatientBLL.PatientNumberConvert(Request("NumWise").Trim), "'", "''") & "' "
                        End If
                    ' Sample-wise search matches the sample serial number exactly; the value is
                    ' checked trimmed but used untrimmed.
                    Case "SW"
                        If Request("NumWise").Trim.Length > 0 Then
                            sSql = sSql & " and testresult.smc_slno ='" & Request("NumWise").Replace("'", "''") & "' "
                        End If
                    ' Worklist-wise search matches the worklist number exactly, also untrimmed.
                    Case "WW"
                        If Request("NumWise").Trim.Length > 0 Then
                            sSql = sSql & " and testresult.TSC_WORKLISTNO  ='" & Request("NumWise").Replace("'", "''") & "' "
                        End If
                    ' Service-number search keeps bills whose patient's uppercased service number
                    ' contains the typed text, found through a correlated subquery on PATIENT.
                    Case "SR"
                        If Request("NumWise").Trim.Length > 0 Then
                            sSql = sSql & " AND (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) like '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If
                End Select
            End If

            If Fdate <> Nothing And Tdate <> Nothing Then
                ' The range covers whole days, from 00:00:00 of Fdate to 23:59:59 of Tdate. Dates
                ' are formatted with the invariant culture so the text always fits the dd/MM/yyyy
                ' pattern given to to_date. If Fdate is after Tdate, between matches no rows.
                sSql = sSql & " and billmast.BMD_DATE between to_date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Each optional filter below is added only when its parameter exists and is non-blank
            ' after trimming.
            If Not IsNothing(Request("Clinic")) Then
                If Request("Clinic").Trim.Length > 0 Then
                    sSql = sSql & " and billmast.mh_code  ='" & Request("Clinic").Trim.Replace("'", "''") & "' "
                End If
            End If

            If Not IsNothing(Request("PtName")) Then
                If Request("PtName").Trim.Length > 0 Then
                    ' The patient name is a case-insensitive substring match: both sides are
                    ' uppercased and the typed text is wrapped in %.
                    sSql = sSql & " and upper(billmast.PTC_NAME) like '%" & Request("PtName").ToUpper.Trim.Replace("'", "''") & "%' "
                End If

            End If

            If Not IsNothing(Request("Doctor")) Then
                If Request("Doctor").Trim.Length > 0 Then
                    sSql = sSql & " and billmast.DO_CODE  ='" & Request("Doctor").Trim.Replace("'", "''") & "' "
                End If

            End If

            If Not IsNothing(Request("Cust")) Then
                If Request("Cust").Trim.Length > 0 Then
                    sSql = sSql & " and billmast.CU_CODE  ='" & Request("Cust").Trim.Replace("'", "''") & "' "
                End If

            End If

            If Not IsNothing(Request("Insur")) Then
                If Request("Insur").Trim.Length > 0 Then
                    sSql = sSql & " and billmast.INS_SLNO  ='" & Request("Insur").Trim.Replace("'", "''") & "' "
                End If
            End If

            If Not IsNothing(Request("Insur")) Then
                If Request("Insur").Trim.Length > 0 Then
                    sSql = sSql & " and billmast.INS_SLNO  ='" & Request("Insur").Trim.Replace("'", "''") & "' "
                End If
            End If

            If Not IsNothing(Request("Test")) Then
                If Request("Test").Trim.Length > 0 Then
                    sSql = sSql & " and testresult.PD_CODE  ='" & Request("Test").Trim.Replace("'", "''") & "' "
                End If
            End If

            If Not IsNothing(Request("Policy")) Then
                If Request("Policy").Trim.Length > 0 Then
                    sSql = sSql & " and PATINSURANCE.INS_POLICYNO='" & Request("Policy").Trim.Replace("'", "''") & "' "
                End If
            End If

            ' VV and VI match testresult.ttc_pttype. IP means any BMC_IPOP other than "O", and OP
            ' means exactly "O". Any other category adds nothing.
            If Not IsNothing(Request("PatCat")) Then
                If Request("PatCat").Trim.Length > 0 Then
                    If Request("PatCat").Trim = "VV" Then
                        sSql = sSql & " and testresult.ttc_pttype='VV' "
                    ElseIf Request("PatCat").Trim = "VI" Then
                        sSql = sSql & " and testresult.ttc_pttype='VI' "
                    ElseIf Request("PatCat").Trim = "IP" Then
                        sSql = sSql & " and billmast.BMC_IPOP  <> 'O' "
                    ElseIf Request("PatCat").Trim = "OP" Then
                        sSql = sSql & " and billmast.BMC_IPOP ='O' "
                    End If
                End If
            End If

            If Not IsNothing(Request("Emergency")) Then
                If Request("Emergency").Trim.Length > 0 Then
                    ' Only "Y" adds the high-priority condition TSC_URGENT = 'H'; other values are
                    ' ignored.
                    If Request("Emergency").Trim = "Y" Then
                        sSql = sSql & " and testresult.TSC_URGENT='H' "
                    End If
                End If
            End If

            ' The outlet condition is always appended, so results stay within the session's lab
            ' outlet even when no filter is sent. Session("LbCode") and Session("HoCode") must be
            ' set, or ToString throws.
            sSql = sSql & " AND testresult.laboutlet = '" & Session("LbCode").ToString.Trim & "' "
            TestResult = LRBLL.GetTestResult(scode, Session("LbCode").ToString.Trim, Session("HoCode").ToString.Trim, "", "", "", sSql, "")
            Dim dt1 As DataTable
            Dim dView As System.Data.DataView
            dView = New DataView(TestResult)

            ' ToTable with True keeps one row per distinct combination of these columns, turning
            ' many test rows into one card per bill. For example, a bill with three pending tests
            ' and identical bill-level values gives one card, while the total at the end still
            ' counts three.
            dt1 = dView.ToTable(True, "BMC_SLNO", "pt_no", "ptc_name", "PTC_SEX", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "bmd_date", "DOC_NAME", "MHC_DESC", "BM_NO", "ttc_pttype", "TSC_URGENT", "BMC_IPOP", "InfectStatus", "insured", "BMC_MLC", "bmc_donor", "NsBed")
            Dim SpclReq As String
            Dim spcleimg As String
            Dim infect As String
            Dim VipImg As String

            sbToDisplay.AppendLine("<div id='DivDashBoardIP' class='LGShadow' >")
            sbToDisplay.AppendLine("   	<div id='DivInPatListPending' style='width: 100%;max-height: 450px;overflow: auto;'>")
            ' The counters are incremented per card, not per test, so they count distinct bill
            ' rows.
            Dim itemCount As Integer = 0
            Dim Vip As Integer = 0
            Dim vvip As Integer = 0
            Dim EMR As Integer = 0
            Dim IP As Integer = 0
            Dim Op As Integer = 0

            If dt1.Rows.Count > 0 Then
                ' Cards are listed in BM_NO order.
                For Each row As DataRow In dt1.Select("", "BM_NO asc")
                    ' itemCount gives each header a unique id: DivResultHead1, DivResultHead2 and
                    ' so on.
                    itemCount = itemCount + 1

                    sbToDisplay.AppendLine("<div style='width:100%;' class='LGShadow'>")
                    ' The data attributes carry the patient number, bill serial and bill number
                    ' for client-side code. Values are HTML-encoded so quotes can't break the
                    ' attribute.
                    sbToDisplay.AppendLine("<div  class='DivResultHead " & HttpUtility.HtmlEncode(Convert.ToString(row("BM_NO"))) & "' style='margin-top: 12px;' id='DivResultHead" & itemCount & "' data-ptno= '" & HttpUtility.HtmlEncode(Convert.ToString(row("pt_no"))) & "' data-BmcSlno='" & HttpUtility.HtmlEncode(Convert.ToString(row("BMC_SLNO"))) & "' data-BmNo='" & HttpUtility.HtmlEncode(Convert.ToString(row("BM_NO"))) & "' >")

                    sbToDisplay.Append("<table width='100%'  border='0' cellspacing='0' cellpadding='4' id='tblIpList' style='background-color: #DCEDC8;   margin-bottom: 0px;   border: 1px solid #43A047;   cursor: pointer;   Colour on Right Small box : #9CCC65cursor: pointer;'>")
                    sbToDisplay.AppendLine("<tr>")

                    infect = ""
                    ' InfectStatus "VL" adds the Vulnerable class and "CN" adds Vulnerable
                    ' Contagious. Both use the same image and differ only by class; other values
                    ' add nothing.
                    If IsDBNull(row("InfectStatus")) = False Then
                        Dim PatientNo As String = ""
                        If Not IsDBNull(row("PT_NO")) Then
                            PatientNo = row("PT_NO")
                        End If
                        If row("InfectStatus") = "VL" Then
                            infect = "<div class='InfectionFlag' data-infdisptno='" & HttpUtility.HtmlEncode(PatientNo) & "'><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' >"
                        End If
                        If row("InfectStatus") = "CN" Then
                            infect = "<div class='InfectionFlag' data-infdisptno='" & HttpUtility.HtmlEncode(PatientNo) & "'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'>"
                        End If
                    End If
                    VipImg = ""
                    ' VIP and VVIP rows each add an icon and raise their own counter; other types
                    ' get neither.
                    If row("ttc_pttype") = "VIP" Then
                        Vip = Vip + 1
                        VipImg = "<img style=' float: right;padding: 2px 4px;' src='../img/vip.png' alt='VIP' />"
                    ElseIf row("ttc_pttype") = "VVIP" Then
                        vvip = vvip + 1
                        VipImg = "<img style=' float: right;padding: 2px 4px;' src='../img/vvip.png' alt='VVIP' /> "
                    End If

                    SpclReq = ""
                    ' "H" marks a high-priority request and is counted in EMR. It is the same
                    ' value the Emergency filter selects.
                    If row("TSC_URGENT") = "H" Then
                        EMR = EMR + 1
                        SpclReq = "<div  class='Priority Legend ' title='High Priority Request' style='float:right;margin: -2px;' >"
                        SpclReq &= "<b>HP</b></div>"
                    End If

                    spcleimg = ""

                    ' Anything other than "O" counts as IP, matching the PatCat IP filter.
                    If row("BMC_IPOP") = "O" Then
                        Op = Op + 1
                        spcleimg = "<div  class='OP Legend '  style='float:right;height: 11px;padding: 4px;'>OP</div>"
                    Else
                        IP = IP + 1
                        spcleimg = "<div  class='IP Legend ' style='float:right;height: 11px;padding: 4px;'>IP</div>"
                    End If



                    sbToDisplay.AppendLine("<td style='width:15%'>Bill # <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(row("BM_NO"))) & "</span>" & spcleimg & "</td>")
                    sbToDisplay.AppendLine("<td class='EnableSelection' >Patient # <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(row("pt_no"))) & "</span>" & SpclReq.Trim & "" & VipImg & "" & infect & "")

                    sbToDisplay.AppendLine("  Age/Sex : <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(row("PTN_YEARAGE"))) & "/" & HttpUtility.HtmlEncode(Convert.ToString(row("PTC_SEX"))) & "</span>")

                    ' NS/Bed appears only when the row has a value.
                    If Not IsDBNull(row("NsBed")) Then
                        sbToDisplay.AppendLine("  NS/Bed : <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(row("NsBed"))) & "</span>")

                    End If

                    If row("BMC_MLC") = "Y" Then
                        sbToDisplay.AppendLine("<div style=' float: right;padding: 2px 4px;    BACKGROUND-COLOR: #4DA744;' class='Legend '>MLC</div>")


                    End If

                    If row("insured") = "Y" Then
                        sbToDisplay.AppendLine("<img src='../Img/umbrella.png' style='float:right;'  title='Insured indication' />")
                    End If

                    sbToDisplay.AppendLine("</td>")


                    sbToDisplay.AppendLine("<td  style='width:30%'>Hospital : <span class='DispValue'>" & HttpUtility.HtmlEncode(Convert.ToString(row("MHC_DESC"))) & "</span></td>")
                    sbToDisplay.AppendLine("<td rowspan='2' align='center' style='background-color: rgba(158, 132, 158, 0.68);width: 30px;'><div><img src='../Img/ArrowDown.png' title='View Result'></div></td>")

                    sbToDisplay.AppendLine("</tr>")
                    sbToDisplay.AppendLine("<tr>")
                    ' The bill date is shown as day, abbreviated English month and year,
                    ' regardless of the server culture.
                    sbToDisplay.AppendLine("<td>Bill Date <span class='DispValue'>" & CDate(row("bmd_date")).ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</span></td>")
                    ' Unknown sex codes leave sGender empty, and the age text then stands alone.
                    Dim sGender As String = ""
                    If Not IsDBNull(row("PTC_SEX")) Then
                        Select Case row("PTC_SEX")
                            Case "M"
                                sGender = "Male"
                            Case "F"
                                sGender = "Female"
                            Case "T"
                                sGender = "Transgender"
                            Case "O"
                                sGender = "Other"
                        End Select
                    End If

                    Dim Year, months, days As Integer

                    Year = 0
                    months = 0
                    days = 0


                    If Not IsDBNull(row("PTN_YEARAGE")) Then Year = row("PTN_YEARAGE")
                    If Not IsDBNull(row("PTN_MONTHAGE")) Then months = row("PTN_MONTHAGE")
                    If Not IsDBNull(row("PTN_DAYAGE")) Then days = row("PTN_DAYAGE")

                    ' Age is added when any part is positive. For example, sex "F" with 2 years, 3
                    ' months and 0 days gives "Female, 2 Ys,3 Ms,0 Ds"; with all parts zero, only
                    ' "Female" is shown.
                    If Year > 0 Or months > 0 Or days > 0 Then


                        If sGender.Length > 0 Then
                            sGender = sGender & ", " & Year & " Ys," & months & " Ms," & days & " Ds"
                        Else
                            sGender = Year & " Ys," & months & " Ms," & days & " Ds"
                        End If
                    End If

                    ' A null name displays as "--".
                    Dim strName As String = "--"
                    If Not IsDBNull(row("ptc_name")) Then strName = row("ptc_name")

                    Dim strRights As String = ""

                    ' LoadRights runs once for each card that has a patient number. A failure is
                    ' logged and a warning script is registered, but the card is still rendered.
                    If Not IsDBNull(row("PT_NO")) Then

                        Try
                            LoadRights()
                        Catch ex As Exception
                            GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                            GenFun.RunScript(Me, "ShowError('Warning','Unable to confirm rights');", False)
                        End Try
                    Else
                        strRights = ""
                    End If
                    Dim spcleimgdonor As String = ""
                    If row("bmc_donor") = "Y" Then
                        spcleimgdonor = "<img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' />"
                    End If
                    ' StrConv with vbProperCase capitalises the first letter of each word and
                    ' lowercases the rest before encoding. sGender is not encoded because it is
                    ' built only from fixed words and numbers.
                    sbToDisplay.AppendLine("<td>Name  <span class='DispValue'>" & HttpUtility.HtmlEncode(StrConv(strName, vbProperCase)) & "&nbsp;/" & sGender & "&nbsp;" & strRights & "</span>" & spcleimgdonor & "</td>")

                    sbToDisplay.AppendLine("<td>Doctor <span class='DispValue'>" & HttpUtility.HtmlEncode(StrConv(Convert.ToString(row("DOC_NAME")), vbProperCase)) & "</span></td>")

                    sbToDisplay.AppendLine("</tr>")
                    sbToDisplay.AppendLine("</table></div>")
                    ' Each card ends with an empty, hidden DivResult placed right after its header
                    ' table.
                    sbToDisplay.AppendLine("<div style='display:none;'  class='DivResult'>")
                    sbToDisplay.AppendLine("</div>")
                    sbToDisplay.AppendLine("</div>")

                Next
            Else
                sbToDisplay.Append("<table width='100%' style='    margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sbToDisplay.AppendLine("<tr><td colspan='12'>")
                sbToDisplay.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>No Result Found !</div>")
                sbToDisplay.AppendLine("        </td></tr>")
                sbToDisplay.AppendLine("        </table>")
            End If

            ' These close the list containers opened before the loop, for both the card list and
            ' the no-result table.
            sbToDisplay.AppendLine("    </div>")
            sbToDisplay.AppendLine(" </div>")

            ' The summary panel shows the counters gathered in the loop.
            sbToDisplay.AppendLine("         <div id='DivRightSummary' class='LGShadow' >                  ")
            sbToDisplay.AppendLine("  <img class='NewButton' id='btnRefreshVeri' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute; margin-left: 2%;margin-top: 1%;' onclick='ReloadPage();' /> 	<h1 style='margin-top: 0px;margin-left: 11%;'>Summary Information</h1>             ")
            sbToDisplay.AppendLine("      <!-- Summary Values and Notes -->                               ")
            sbToDisplay.AppendLine("     <div class='SummaryMain'>                                        ")
            sbToDisplay.AppendLine("     	<div class='SummaryCount OPS'>" & Op & "</div>")
            sbToDisplay.AppendLine("         <div class='SummaryNote OPS'>OP Pending</div>          ")
            sbToDisplay.AppendLine("     </div>")
            sbToDisplay.AppendLine("     <div class='SummaryMain'>                                        ")
            sbToDisplay.AppendLine("     	<div class='SummaryCount IPS'>" & IP & "</div>")
            sbToDisplay.AppendLine("         <div class='SummaryNote IPS'>IP Pending</div>        ")
            sbToDisplay.AppendLine("     </div>")
            sbToDisplay.AppendLine("      <div class='SummaryMain'>                                       ")
            sbToDisplay.AppendLine("     	<div class='SummaryCount VVIPS'>" & vvip & "</div> ")
            sbToDisplay.AppendLine("         <div class='SummaryNote VVIPS'>VVIP Result</div>        ")
            sbToDisplay.AppendLine("     </div>  ")
            sbToDisplay.AppendLine("     <div class='SummaryMain'>                                        ")
            sbToDisplay.AppendLine("     	<div class='SummaryCount VIPS'>" & Vip & "</div>")
            sbToDisplay.AppendLine("         <div class='SummaryNote VIPS'>VIP Result</div>           ")
            sbToDisplay.AppendLine("     </div> ")
            sbToDisplay.AppendLine("     <div class='SummaryMain'>                                        ")
            sbToDisplay.AppendLine("     	<div class='SummaryCount EMRS'>" & EMR & "</div>")
            sbToDisplay.AppendLine("         <div class='SummaryNote EMRS'>High Priority</div>           ")
            sbToDisplay.AppendLine("     </div> ")

            sbToDisplay.AppendLine("     <div class='SummaryMain'>                                        ")
            ' Total Pending uses the raw test-row count from before the distinct step, so it can
            ' exceed the number of cards.
            sbToDisplay.AppendLine("     	<div class='SummaryCount'>" & TestResult.Rows.Count & "</div>")
            sbToDisplay.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")
            sbToDisplay.AppendLine("     </div>")
            sbToDisplay.AppendLine(" </div> ")

            ' The legend bar repeats the VIP, VVIP, OP, IP and high-priority counts next to their
            ' icons.
            sbToDisplay.AppendLine("<div id='DivLegendBar'>")
            sbToDisplay.AppendLine("<div><img src='../img/vip.png' alt='VIP' />")
            sbToDisplay.AppendLine(" <span ")
            sbToDisplay.AppendLine("  style='cursor: pointer;' class='Datacount'>" & Vip & "</span></div></div>")
            sbToDisplay.AppendLine(" <div><img src='../img/vvip.png' alt='VVIP' />")
            sbToDisplay.AppendLine("        <span ")
            sbToDisplay.AppendLine("            style='cursor: pointer;' class='Datacount'>" & vvip & "</span></div></div>")
            sbToDisplay.AppendLine("<div> <div id='DivOP' title='OP Requests' class='OP Legend '>")
            sbToDisplay.AppendLine("        OP<span  ")
            sbToDisplay.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 9px;' class='Datacount'>" & Op & "</span></div></div>")
            sbToDisplay.AppendLine("<div> <div id='DivIP' title='IP Requests' style='    margin-left: 18px;            ' class='IP Legend '>")
            sbToDisplay.AppendLine("        IP<span  ")
            sbToDisplay.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IP & "</span></div></div>")

            sbToDisplay.AppendLine("<div> <div id='DivEmrgency'   class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            sbToDisplay.AppendLine("     <b>HP</b><span  ")
            sbToDisplay.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & EMR & "</span></div></div>")
            sbToDisplay.AppendLine("      <div id='Div5'>")
            sbToDisplay.AppendLine("      <div title='Contagious' style='float: right;margin-left: -3px;'>")
            sbToDisplay.AppendLine("          <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>")
            sbToDisplay.AppendLine("  </div>")
            sbToDisplay.AppendLine("      <div id='Div6'>")
            sbToDisplay.AppendLine("      <div title='Vulnerable' style='float: right;margin-left: -3px;'>")
            sbToDisplay.AppendLine("          <img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div>")
            sbToDisplay.AppendLine("  </div>")
            sbToDisplay.AppendLine("      <div id='Div7'>")
            sbToDisplay.AppendLine("  </div>")
            sbToDisplay.AppendLine("<div style='float: left;'> <div title='MLC Results'  style=' padding: 2px 4px;    BACKGROUND-COLOR: #4DA744;' class='Legend '>MLC</div><div>")
            sbToDisplay.AppendLine("<div style='float: left;'> <img  src='../Img/umbrella.png' style='float: left;MARGIN-LEFT: 17px;'  title='Insured indication' /></div>")
            sbToDisplay.AppendLine("<div><img style='float:right;background-color: rgba(0, 0, 0, 0.35);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' /></div>")
            sbToDisplay.AppendLine("    <div></div><img src='../LabResult/Img/OutSideTest.png' style='float:right;' title='Outside Test Indication'>")
            sbToDisplay.AppendLine("</div>")
            ' The whole page is written once, so none of the list reaches the response if an error
            ' happens earlier.
            Response.Write(sbToDisplay.ToString)


        Catch ex As Exception
            ' The log entry includes the method name and the raw request URL.
            GenFun = New GenFunction
            GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The client gets only this fixed message; the details are in the log.
            Response.Write("Failed To Load Verification Home! Please Check Error Log !")

        End Try

    End Sub
End Class
