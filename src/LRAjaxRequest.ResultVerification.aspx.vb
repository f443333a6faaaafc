Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Configuration
Imports System.Web.Services
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

#Region "Lab Result Verification - 18/12/2018 - Cloned from main"

    ''' <summary>
    ''' Builds the whole verification home view as one HTML string and writes it straight to the
    ''' response. It reads the filters from the request and the user's scope from session, asks
    ''' LabResultBLL for the pending rows, and collapses them to one block per bill. It then adds a
    ''' hidden summary panel and a legend bar whose counts come from the same loop. It returns
    ''' nothing; any exception is logged and replaced by a plain failure message.
    ''' </summary>
    Private Sub LR_ResultVerificationHomeLoad()
        Dim GenFun As New GenFunction
        Dim oResultBLL As New LabResultBLL


        Dim dt As New DataTable

        Dim PgCode As String
        Dim ssearch As String = ""
        ' Date variables set to Nothing hold Date.MinValue, and the date filter further down
        ' checks for that value to decide whether to filter at all.
        Dim dteToDate As Date = Nothing
        Dim dteFromDate As Date = Nothing
        Dim sbHTML As New System.Text.StringBuilder
        Dim nCount As Integer = 0
        Dim nResult As Integer = 0
        Dim oSettingsBLL As New SettingsBLL
        Dim DtoHospitalSetting As HospitalSettingsDto
        Dim oLabParameter As LABParameterSettingDTO
        Try
            GenFun.CheckSession()

            DtoHospitalSetting = oSettingsBLL.GetHospitalSettings()
            Dim dtpgroup As New DataTable

            Dim DateType As String = Request("DateType")
            ' Fdate and Tdate must both be present for either to be read. If one is missing, both
            ' stay at MinValue and no date filter is added.
            If Not IsNothing(Request("Fdate")) And Not IsNothing(Request("Tdate")) Then
                ' An Fdate that will not parse as dd/MM/yyyy falls back to two months before now.
                ' A bad Tdate falls back to now, so a malformed request still gets a bounded
                ' range.
                If Not GenFun.ConvertToDate(Request("Fdate").Trim, dteFromDate, "dd/MM/yyyy") Then
                    dteFromDate = DateTime.Now.AddMonths(-2)
                End If

                If Not GenFun.ConvertToDate(Request("Tdate").Trim, dteToDate, "dd/MM/yyyy") Then
                    dteToDate = DateTime.Now
                End If
            End If


            'Added Lab Parameter for Entered By User to see only Machine Value as Normal/Abnormal - 10/16/2019
            oLabParameter = oResultBLL.GetLabParameter(Session("HoCode"), Session("LbCode"))

            ' Convert.ToString turns a missing session value into an empty string. That empty
            ' value skips both branches below, because in VB an empty string compares equal to
            ' Nothing, and it ends at the not-found message.
            PgCode = Convert.ToString(Session("PgCode"))
            ' With ALL, the group list is rebuilt from the groups returned for the module and
            ' user. For example, groups A and B become 'A','B',, then the trailing comma is
            ' trimmed to give 'A','B'.
            If PgCode.Trim = "ALL" Then
                ' If GetProcedureGroups returns no rows, the loop adds nothing, so PgCode stays
                ' empty and the not-found table is written.
                dtpgroup = oResultBLL.GetProcedureGroups(Request("Module"), Session("UserCode"))
                PgCode = ""
                For Each row As DataRow In dtpgroup.Rows
                    PgCode = PgCode & "'" & row("PG_CODE") & "',"
                Next
                PgCode = PgCode.Trim.TrimEnd(",")
            ElseIf PgCode <> Nothing AndAlso PgCode <> "ALL" Then
                ' A leading tilde is dropped before quoting. For example, ~A,B becomes A,B, then
                ' A','B after the replace, then 'A','B' after the quotes are inserted at both
                ' ends.
                If PgCode.StartsWith("~") = True Then
                    PgCode = PgCode.Remove(0, 1)
                End If
                PgCode = PgCode.Replace(",", "','").TrimStart()
                PgCode = PgCode.Insert(0, "'")
                PgCode = PgCode.Insert(PgCode.Length, "'")
            End If

            ' Without any procedure group there is nothing to query, so a single message row is
            ' written and the method returns before any data access.
            If PgCode.Trim = "" Then

                sbHTML.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sbHTML.AppendLine("<tr><td colspan='12'>")
                sbHTML.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                sbHTML.AppendLine("        </td></tr>")
                sbHTML.AppendLine("        </table>")
                Response.Write(sbHTML)
                Exit Sub
            End If

            nCount = 0
            ssearch = ""

            ' NumType picks which column the NumWise text is matched against. Each case adds a
            ' condition only when NumWise is not blank, and an unrecognised NumType adds nothing.
            If Not IsNothing(Request("NumType")) Then
                Select Case Request("NumType").Trim

                    Case "BW"
                        ' With BW, the bill is matched through a subquery on billmast joined to
                        ' testresult. The subquery is limited to the session lab outlet and, when
                        ' PayType is given, to that bmc_cacr value.
                        If Request("NumWise").Trim.Length > 0 Then

                            Dim PayType As String = Request("PayType").Trim

                            'This logic is added for display Results in Single Page - 11/01/2019
                            Dim LabResultInSinglePage As Integer = 0
                            ' SinglePageLabeResult is optional. When it is absent the flag stays
                            ' 0. Its string value is converted to Integer on assignment, so a
                            ' non-numeric value raises an error that the outer Catch turns into
                            ' the failure message.
                            Dim strLabResultInSinglePage As String = ConfigurationManager.AppSettings("SinglePageLabeResult")
                            If Not IsNothing(strLabResultInSinglePage) Then
                                LabResultInSinglePage = strLabResultInSinglePage
                            End If

                            ssearch = ssearch + " and billmast.bmc_slno in (SELECT (billmast.bmc_slno) " & " FROM billmast, testresult WHERE "
                            ssearch += "    billmast.bmc_slno = testresult.bmc_slno   "
                            ' Single quotes in request values are doubled before being placed
                            ' inside SQL literals. The same is done for every request-derived
                            ' value appended below.
                            ssearch = ssearch & " " & IIf(PayType.Trim.Length > 0, " AND billmast.bmc_cacr = '" & PayType.Replace("'", "''") & "'", "") & "     "
                            ssearch += " AND testresult.laboutlet = '" & Session("LbCode").ToString.Trim & "' "
                            ssearch += "   AND billmast.bm_no = '" & Request("NumWise").Trim.Replace("'", "''") & "'"

                            'Following Condition is added to get VV-Verified in Entered - 10/16/2019
                            If oLabParameter.AllowMechineResltForEntryUser = "Y" Then
                                ' When the lab parameter allows machine results for the entry
                                ' user, only rows with tsc_entered Y qualify. Otherwise both Y and
                                ' J qualify. A null tsc_entered is read as N and so is excluded in
                                ' both cases.
                                ssearch += "  " + If(LabResultInSinglePage = 1, "", " AND NVL (testresult.tsc_entered, 'N') = 'Y'") + " ) "
                            Else
                                ssearch += "  " + If(LabResultInSinglePage = 1, "", " AND NVL (testresult.tsc_entered, 'N') in ('Y','J')") + " ) "
                            End If
                        End If

                    Case "PW"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The typed patient number goes through PatientNumberConvert before
                            ' the exact match on billmast.pt_no, so the user's input format does
                            ' not have to match the stored one.
                            ssearch += " and billmast.pt_no='" & New PatientBLL().PatientNumberConvert(Request("NumWise").Trim).Replace("'", "''") & "' "
                        End If

                    Case "SW"
                        If Request("NumWise").Trim.Length > 0 Then
                            ssearch += " and testresult.smc_slno ='" & Request("NumWise").Replace("'", "''") & "' "
                        End If

                    Case "SR"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The service number is looked up in PATIENT through a correlated
                            ' subquery. Both sides are upper-cased and wrapped in wildcards, so
                            ' this is a case-insensitive contains-match, not an equality.
                            ssearch += " AND (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) like '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If


                    Case "PN"
                        If Request("NumWise").Trim.Length > 0 Then
                            ' This is the same contains-match as PtName further down, but on
                            ' BILLMAST.PTC_NAME.
                            ssearch += " AND UPPER(BILLMAST.PTC_NAME) LIKE '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If
                End Select
            End If

            ' Both dates must differ from MinValue, so a request without both Fdate and Tdate gets
            ' no date filter. A DateType other than BW or EW also adds none.
            If dteFromDate <> Nothing And dteToDate <> Nothing Then
                If DateType = "BW" Then
                    ' The invariant culture keeps the dd/MM/yyyy text in line with the to_date
                    ' mask whatever the server culture is. The range runs from 00:00:00 on the
                    ' first day to 23:59:59 on the last. For example, 01/03/2019 to 05/03/2019
                    ' includes every entry made on the 5th.
                    ssearch += " and billmast.BMD_DATE between to_date('" & dteFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & dteToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                ElseIf DateType = "EW" Then
                    ' EW applies the same whole-day range to testresult.TSD_ENTDATE instead of the
                    ' bill date.
                    ssearch += " and testresult.TSD_ENTDATE between to_date('" & dteFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & dteToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            ' Each optional filter below is added only when its request value is present and
            ' non-blank, and each appends an AND condition to the same ssearch string.
            If Not IsNothing(Request("Clinic")) AndAlso Request("Clinic").Trim.Length > 0 Then
                ssearch += " and billmast.mh_code  ='" & Request("Clinic").Trim.Replace("'", "''") & "' "
            End If

            If Not IsNothing(Request("PtName")) AndAlso Request("PtName").Trim.Length > 0 Then
                ssearch += " and upper(billmast.PTC_NAME) like '%" & Request("PtName").ToUpper.Trim.Replace("'", "''") & "%' "
            End If

            If Not IsNothing(Request("Doctor")) AndAlso Request("Doctor").Trim.Length > 0 Then
                ssearch += " and billmast.DO_CODE  ='" & Request("Doctor").Trim.Replace("'", "''") & "' "
            End If

            If Not IsNothing(Request("Cust")) AndAlso Request("Cust").Trim.Length > 0 Then
                ssearch += " and billmast.CU_CODE  ='" & Request("Cust").Trim.Replace("'", "''") & "' "
            End If

            'Get Insurance Conditon - 04-02-2016
            If Not IsNothing(Request("Insur")) AndAlso Request("Insur").Trim.Length > 0 Then
                ssearch += " and patinsurance.in_code  ='" & Request("Insur").Trim.Replace("'", "''") & "' "
            End If

            If Not IsNothing(Request("Test")) AndAlso Request("Test").Trim.Length > 0 Then
                ssearch += " and testresult.PD_CODE  ='" & Request("Test").Trim.Replace("'", "''") & "' "
            End If

            ' Pending is honoured only for the exact value P. It keeps rows whose TSC_ENTERED is
            ' null or N.
            If Not IsNothing(Request("Pending")) AndAlso Request("Pending").Trim = "P" Then
                ssearch += " and nvl(testresult.TSC_ENTERED,'N')='N'  "
            End If

            If Not IsNothing(Request("Policy")) AndAlso Request("Policy").Trim.Length > 0 Then
                ssearch += " and PATINSURANCE.INS_POLICYNO='" & Request("Policy").Trim.Replace("'", "''") & "' "
            End If

            ' An empty value or Both means no filter. Any other value is compared with
            ' TSC_MACHINERESULT, with null read as N.
            If Not IsNothing(Request("InterfaceRslt")) AndAlso Request("InterfaceRslt").Trim.Length > 0 AndAlso Request("InterfaceRslt").Trim <> "Both" Then
                ssearch += " and NVL (TSC_MACHINERESULT, 'N')='" & Request("InterfaceRslt").Trim.Replace("'", "''") & "' "
            End If

            ' VV and VI match ttc_pttype exactly. IP keeps every bill whose BMC_IPOP is not O, and
            ' OP keeps those equal to O. Any other PatCat value adds no condition.
            If Not IsNothing(Request("PatCat")) AndAlso Request("PatCat").Trim.Length > 0 Then
                If Request("PatCat").Trim = "VV" Then
                    ssearch += " and testresult.ttc_pttype='VV' "
                ElseIf Request("PatCat").Trim = "VI" Then
                    ssearch += " and testresult.ttc_pttype='VI' "
                ElseIf Request("PatCat").Trim = "IP" Then
                    ssearch += " and billmast.BMC_IPOP  <> 'O' "
                ElseIf Request("PatCat").Trim = "OP" Then
                    ssearch += " and billmast.BMC_IPOP ='O' "
                End If
            End If

            If Not IsNothing(Request("Emergency")) AndAlso Request("Emergency").Trim.Length > 0 AndAlso Request("Emergency").Trim = "Y" Then
                ssearch += " and testresult.TSC_URGENT='H' "
            End If

            Dim ProvisionalResult As Boolean = False
            ' The three verification switches are turned on only by the exact value Y. They go to
            ' GetResultVerification as Booleans, not as SQL text.
            If Not IsNothing(Request("ProResult")) AndAlso Request("ProResult") = "Y" Then
                ProvisionalResult = True
            End If

            Dim DoubleVer As Boolean = False
            If Not IsNothing(Request("DblVerification")) AndAlso Request("DblVerification") = "Y" Then
                DoubleVer = True
            End If

            Dim AddendumVer As Boolean = False
            If Not IsNothing(Request("Addendum")) AndAlso Request("Addendum") = "Y" Then
                AddendumVer = True
            End If

            Dim RhCode As String = ""
            ' Len of a missing request value is 0, so an absent RhCode leaves the empty default.
            If Len(Request("RhCode")) > 0 Then
                RhCode = Request("RhCode")
            End If
            ' All filtering happens in this single call. It gets the quoted group list, the
            ' trimmed session outlet, the accumulated ssearch fragment, three empty strings and
            ' the Boolean switches. The returned table has one row per result line, not per bill.
            dt = oResultBLL.GetResultVerification(PgCode, Session("LbCode").ToString.Trim, ssearch, "", "", "", DoubleVer, ProvisionalResult, AddendumVer, RhCode)

            Dim dv As DataView = New DataView(dt)

            'This Condition is added for List User with Requested User - 03/01/2019

            Dim dist As DataTable = dv.ToTable(True, "BMC_SLNO", "pt_no", "ptc_name", "PTC_SEX", "PTN_YEARAGE", "PTN_MONTHAGE",
                                               "PTN_DAYAGE", "bmd_date", "DOC_NAME", "MHC_DESC", "BM_NO", "ttc_pttype", "TSC_URGENT",
                                               "BMC_IPOP", "InfectStatus", "insured", "BMC_MLC", "bmc_donor", "NsBed", "ip_no",
                                               "do_code", "RHC_DESC")

            sbHTML.AppendLine("<div id='DivDashBoardIP' class='LGShadow Heightclass' >")

            'Grew List Started
            Dim Dblverification As Integer = 0
            ' The double verification count is taken over the undeduplicated table, so it counts
            ' result lines, not bills, and can exceed the number of blocks shown.
            Dblverification = dt.Select("PDC_DOUBLEVERIFICATION='Y'").Count
            sbHTML.AppendLine("   " & vbTab & "<div id='DivInPatListPending' class='InnerHeight' style='max-height: 450px;overflow: auto;'>")
            nCount = 0
            Dim VipCount As Integer = 0
            Dim VVipCount As Integer = 0
            Dim EmergencyCount As Integer = 0
            Dim IPCount As Integer = 0
            Dim OPCount As Integer = 0

            If dist.Rows.Count > 0 Then
                ' Rows are rendered in ascending BM_NO order. nCount numbers them from 1, which
                ' makes each DivResultHead id unique within the response.
                For Each row As DataRow In dist.Select("", "BM_NO asc")

                    nCount = nCount + 1

                    sbHTML.AppendLine("<div style='width:100%;' class='LGShadow'>")
                    ' The bill number is written both as a class name and as data-BmNo, next to
                    ' the patient number and BMC_SLNO. Every value is HTML-encoded because it sits
                    ' inside an attribute.
                    sbHTML.AppendLine("<div  class='DivResultHead " & HttpUtility.HtmlEncode(row("BM_NO").ToString()) & "' style='margin-top: 5px;' id='DivResultHead" & nCount & "' data-ptno= '" & HttpUtility.HtmlEncode(row("pt_no").ToString()) & "' data-BmcSlno='" & HttpUtility.HtmlEncode(row("BMC_SLNO").ToString()) & "' data-BmNo='" & HttpUtility.HtmlEncode(row("BM_NO").ToString()) & "' >")

                    sbHTML.Append("<table width='100%'  border='0' cellspacing='0' cellpadding='4' id='tblIpList' style='background-color: #f5f5f5;margin-bottom: 0px;border: 1px solid rgb(72, 166, 202);cursor: pointer;'>")
                    sbHTML.AppendLine("<tr>")

                    Dim InfectionStatus As String = ""
                    ' A flag is shown only for InfectStatus VL or CN, and they differ only in the
                    ' extra Contagious class. A null or any other status gives no flag.
                    If Not IsDBNull(row("InfectStatus")) Then
                        Dim PatientNo As String = ""
                        If Not IsDBNull(row("PT_NO")) Then
                            PatientNo = row("PT_NO")
                        End If
                        If row("InfectStatus") = "VL" Then
                            InfectionStatus = "<div class='InfectionFlag' data-infdisptno='" & HttpUtility.HtmlEncode(PatientNo) & "'><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' ></div>"
                        End If
                        If row("InfectStatus") = "CN" Then
                            InfectionStatus = "<div class='InfectionFlag' data-infdisptno='" & HttpUtility.HtmlEncode(PatientNo) & "'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'></div>"
                        End If
                    End If

                    Dim VipImg As String = ""
                    ' The VIP and VVIP counters are raised once per rendered bill block. If a bill
                    ' is split over several distinct rows, it is counted once for each.
                    If row("ttc_pttype") = "VIP" Then
                        VipCount = VipCount + 1
                        VipImg = "<img src='../Img/vip.png' style='float: right;' alt='VIP' title='VIP' /> "
                    ElseIf row("ttc_pttype") = "VVIP" Then
                        VVipCount = VVipCount + 1
                        VipImg = "<img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' />"
                    End If
                    'Knowing that tool Tips are not working in HTML 5
                    Dim srposition As String = ""
                    ' Only urgency H counts as high priority, which matches the H value used by
                    ' the Emergency filter.
                    If row("TSC_URGENT") = "H" Then
                        EmergencyCount = EmergencyCount + 1
                        srposition = "<div  class='Priority Legend ' title='High Priority Request' style='float:right;margin: -2px;' >"
                        srposition = srposition & "<b>HP</b></div>"
                    End If
                    Dim OPIPClass As String = ""
                    ' Every block falls into exactly one of these branches, since anything other
                    ' than O counts as IP. OPCount plus IPCount therefore always equals the number
                    ' of blocks, which is the Total Pending figure.
                    If row("BMC_IPOP") = "O" Then
                        OPCount = OPCount + 1
                        OPIPClass = "<div  class='OP Legend '  style='float:right;'>OP</div>"
                    Else
                        IPCount = IPCount + 1
                        OPIPClass = "<div  class='IP Legend ' style='float:right;'>IP</div>"
                    End If
                    sbHTML.AppendLine("<td class='EnableSelection' style='width:15%'>Bill # <span class='DispValue'>" & HttpUtility.HtmlEncode(row("BM_NO").ToString()) & "</span>" & OPIPClass & "</td>")

                    sbHTML.AppendLine("<td class='EnableSelection' >Patient ID <span class='DispValue'>" & HttpUtility.HtmlEncode(row("pt_no").ToString()) & "" & srposition.Trim & "" & VipImg & "" & InfectionStatus & "</span>")
                    Dim gender As String = ""
                    If Not IsDBNull(row("PTC_SEX")) Then
                        Select Case row("PTC_SEX")
                            Case "M"
                                gender = "Male"
                            Case "F"
                                gender = "Female"
                            Case "T"
                                gender = "Transgender"
                            Case "O"
                                gender = "Other"
                        End Select
                    End If
                    ' The age text is built only when at least one part is positive. For example,
                    ' M with 5 years, 3 months and 0 days gives Male, 5 Ys,3 Ms,. Years are always
                    ' printed once this branch is entered, and months and days only when positive.
                    If row("PTN_YEARAGE") > 0 Or row("PTN_MONTHAGE") > 0 Or row("PTN_DAYAGE") > 0 Then
                        If gender.Length > 0 Then
                            gender = gender & ", " & row("PTN_YEARAGE") & " Ys" & If(row("PTN_MONTHAGE") > 0, "," & row("PTN_MONTHAGE") & " Ms,", "") & If(row("PTN_DAYAGE") > 0, row("PTN_DAYAGE") & " Ds", "")
                        Else
                            gender = row("PTN_YEARAGE") & " Ys" & If(row("PTN_MONTHAGE") > 0, "," & row("PTN_MONTHAGE") & " Ms,", "") & If(row("PTN_DAYAGE") > 0, row("PTN_DAYAGE") & " Ds", "")
                        End If
                    End If

                    ' gender is not encoded because it is built only from the fixed words above
                    ' and numeric age values.
                    sbHTML.AppendLine("  Gender/Age : <span class='DispValue'>" & gender & "</span>")
                    If Not IsDBNull(row("NsBed")) Then

                        sbHTML.AppendLine("  NS/Bed : <span class='DispValue'>" & HttpUtility.HtmlEncode(row("NsBed").ToString()) & "</span>")
                    End If


                    If row("BMC_MLC") = "Y" Then
                        sbHTML.AppendLine("<img src='../Img/Mlc.png' style='float:right;margin-right:5px'  title='MLC' />")
                    End If

                    If row("insured") = "Y" Then
                        sbHTML.AppendLine("<img src='../Img/umbrella.png' style='float:right;margin-right:5px'  title='Insured' />")
                    End If


                    sbHTML.AppendLine("</td>")
                    ' When the lab parameter marks a diagnostic centre, the third cell shows the
                    ' referring clinic (RHC_DESC) instead of the hospital (MHC_DESC).
                    If oLabParameter.DiagnosticCenter = "Y" Then
                        sbHTML.AppendLine("<td  style='width:30%'>External Clinic/Hospital : <span class='DispValue'>" & HttpUtility.HtmlEncode(row("RHC_DESC").ToString) & "</span></td>")
                    Else
                        sbHTML.AppendLine("<td  style='width:30%'>Hospital : <span class='DispValue'>" & HttpUtility.HtmlEncode(row("MHC_DESC").ToString()) & "</span></td>")
                    End If


                    ' The arrow cell spans both header rows, so it stays beside the whole block.
                    sbHTML.AppendLine("<td rowspan='2' align='center' style='background-color: rgb(192, 232, 247);width: 30px;'><div><img src='../Img/ArrowDown.png' title='View Result'></div></td>")
                    sbHTML.AppendLine("</tr>")
                    sbHTML.AppendLine("<tr>")
                    ' The bill date is formatted with the invariant culture, so months always
                    ' appear in English. For example, 5 March 2019 prints as 05 Mar 2019.
                    sbHTML.AppendLine("<td>Bill Date <span class='DispValue'>" & CDate(row("bmd_date")).ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</span></td>")
                    Dim ptName As String
                    ptName = "--"
                    ' A null name shows as --. Otherwise the name is converted to proper case and
                    ' encoded when the cell is written.
                    If Not IsDBNull(row("ptc_name")) Then
                        ptName = row("ptc_name")
                    End If


                    Dim TrSummary As String = ""
                    If Not IsDBNull(row("PT_NO")) Then


                        Try
                            Dim dtRights As DataTable
                            ' The rights table is read from ViewState for each bill. If it is
                            ' missing or the lookup fails, the inner Catch logs the error and
                            ' queues a warning script. The block is then rendered without the
                            ' summary button, and the loop carries on with the next bill.
                            dtRights = ViewState("Rights")

                            ' The button appears only when the rights table has the
                            ' TREATMENT_SUMMARY menu entry. Its title depends on the visit type:
                            ' Treatment Summary for O, otherwise Progress Note Summary.
                            If dtRights.Select("CMENU_UNIQUEID='TREATMENT_SUMMARY'").Count > 0 Then
                                TrSummary = "<img src='../img/TreatmentSum.png' id='btnTrSummary' alt='Treatment Summary' class='NewButton PToolClick' title='" & IIf(row("BMC_IPOP") = "O", "Treatment Summary", "Progress Note Summary") & "'"
                                TrSummary += "style='margin-top: -5px;margin-left: 10px;display: inline;float: right;height: 13px;' data-ptno='" & HttpUtility.HtmlEncode(row("PT_NO").ToString()) & "' data-ipop='" & HttpUtility.HtmlEncode(row("BMC_IPOP").ToString()) & "' "
                                TrSummary += "data-IPNo='" & HttpUtility.HtmlEncode(row("ip_no").ToString()) & "' "
                                TrSummary += "data-docode='" & HttpUtility.HtmlEncode(row("do_code").ToString()) & "' />"
                            Else
                                TrSummary = ""
                            End If
                        Catch ex As Exception
                            GenFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                            GenFun.RunScript(Me, "ShowError('Warning','Unable to confirm rights');", False)
                        End Try
                    Else
                        TrSummary = ""
                    End If
                    Dim Dnr As String = ""
                    If row("bmc_donor") = "Y" Then
                        Dnr = "<img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor' />"
                    End If

                    sbHTML.AppendLine("<td>Name  <span class='DispValue'>" & HttpUtility.HtmlEncode(StrConv(ptName, VbStrConv.ProperCase)) & "&nbsp;" & TrSummary & "</span>" & Dnr & "</td>")
                    sbHTML.AppendLine("<td>Doctor <span class='DispValue'>" & HttpUtility.HtmlEncode(StrConv(Convert.ToString(row("DOC_NAME")), VbStrConv.ProperCase)) & "</span>")
                    sbHTML.AppendLine("</td>")

                    sbHTML.AppendLine("</tr>")

                    sbHTML.AppendLine("</table></div>")
                    ' This hidden container is written empty. It is the slot that follows each
                    ' clickable header inside the same outer block.
                    sbHTML.AppendLine("<div style='display:none;position:relative:float:left;'  class='DivResult'>")
                    sbHTML.AppendLine("</div>")
                    sbHTML.AppendLine("</div>")
                Next

            Else
                sbHTML.Append("<table width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                sbHTML.AppendLine("<tr><td colspan='12' style='text-align:center;'>")
                sbHTML.AppendLine(" No Result Found !")
                sbHTML.AppendLine("        </td></tr>")
                sbHTML.AppendLine("        </table>")
            End If

            ' These closing tags end DivInPatListPending and DivDashBoardIP, which were opened
            ' before the loop, in both the result and the no-result paths.
            sbHTML.AppendLine("<div style='height:15px;'></div>")
            sbHTML.AppendLine("    </div>")
            sbHTML.AppendLine(" </div>")
            'Grid List End

            'Summary Divesion 


            sbHTML.AppendLine("         <div id='DivRightSummary' class='LGShadow Heightclass' style='display:none;' >                  ")
            ' The summary panel starts hidden (display:none above). The expand image carries the
            ' Alt+X access key that reveals it.
            sbHTML.AppendLine("<div id='DivSummaryCap' style='width: 15px;'><img id='imgSummExpand' src='../img/Expand.png' alt='' style='top: 312px; position: absolute; left: -3px;' title='Show Summary [Alt + X]' accesskey='X'></div>")
            sbHTML.AppendLine("  <img class='NewButton' id='btnRefreshVeri' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute;margin-top: 1px;right:2px'  /> " & vbTab & "<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            sbHTML.AppendLine("      <!-- Summary Values and Notes -->                               ")
            sbHTML.AppendLine("  <div style='overflow:auto;' class='divSummaryInner'>")
            sbHTML.AppendLine("     <div class='SummaryMain'>                                        ")
            ' The figures in this panel are the counters gathered during the bill loop, so they
            ' reflect only the bills returned by the current filters.
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount OPS'>" & OPCount & "</div>")
            sbHTML.AppendLine("         <div class='SummaryNote OPS'>OP Pending</div>          ")
            sbHTML.AppendLine("     </div>")
            sbHTML.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount IPS'>" & IPCount & "</div>")
            sbHTML.AppendLine("         <div class='SummaryNote IPS'>IP Pending</div>        ")
            sbHTML.AppendLine("     </div>")
            sbHTML.AppendLine("      <div class='SummaryMain'>                                       ")
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount VVIPS'>" & VVipCount & "</div> ")
            sbHTML.AppendLine("         <div class='SummaryNote VVIPS'>VVIP Result</div>        ")
            sbHTML.AppendLine("     </div>  ")
            sbHTML.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount VIPS'>" & VipCount & "</div>")
            sbHTML.AppendLine("         <div class='SummaryNote VIPS'>VIP Result</div>           ")
            sbHTML.AppendLine("     </div> ")


            sbHTML.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount '>" & Dblverification & "</div>")
            sbHTML.AppendLine("         <div class='SummaryNote '>Double Verification</div>           ")
            sbHTML.AppendLine("     </div> ")


            sbHTML.AppendLine("     <div class='SummaryMain'>                                        ")
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount EMRS'>" & EmergencyCount & "</div>")
            sbHTML.AppendLine("         <div class='SummaryNote EMRS'>High Priority</div>           ")
            sbHTML.AppendLine("     </div> ")


            nCount = nResult
            sbHTML.AppendLine("     <div class='SummaryMain'>                                        ")
            ' Total Pending is the number of distinct header rows, so it always matches the number
            ' of bill blocks rendered above and the sum of the OP and IP counts.
            sbHTML.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & dist.Rows.Count & "</div>")
            sbHTML.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")
            sbHTML.AppendLine("     </div>")
            sbHTML.AppendLine("     </div>")
            sbHTML.AppendLine(" </div> ")

            'Legends 

            sbHTML.AppendLine("<div id='DivLegendBar'>")
            ' The legend bar is fixed markup except for the VIP, VVIP, OP, IP and high-priority
            ' figures, which repeat the loop counters shown in the summary panel.
            sbHTML.AppendLine(" <div > <div id='Divdblver' title='Double Verification' class='DblVeri Legend' style='float: right;margin-left: -5px;'>D</div></div>")
            sbHTML.AppendLine("<div><div id='DivPanic'  title='Panic' class='Panic Legend' title='Panic' style='float: right;margin-left: -5px;' >P</div></div>")
            sbHTML.AppendLine("<div><div id='DivAbnormal'  title='Abnormal' class='Abnormal Legend' style='float: right;margin-left: -5px;' >A</div></div>")
            sbHTML.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>VIP</span><img src='../Img/vip.png'  alt='VIP' title='VIP' /><span style='cursor: pointer;margin-top: -8px;margin-left: -3px;font-weight: bold;' class='Datacount'>" & VipCount & "</span></div>")
            sbHTML.AppendLine(" <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>VVIP</span><img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' /><span style='cursor: pointer; pointer;margin-top: -8px;margin-left: 17px;font-weight: bold;' class='Datacount'>" & VVipCount & "</span></div>")
            'default values op row
            sbHTML.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>OP</span> <div id='DivOP' title='OP Requests' class='OP Legend'>")
            sbHTML.AppendLine("        OP<span  ")
            sbHTML.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 9px;' class='Datacount'>" & OPCount & "</span></div></div>")


            'default values ip row
            sbHTML.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>IP</span> <div id='DivIP' title='IP Requests' style='    margin-left: 18px;            ' class='IP Legend'>")
            sbHTML.AppendLine("        IP<span  ")
            sbHTML.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IPCount & "</span></div></div>")

            sbHTML.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>High Priority</span> <div id='DivEmrgency'   class='Priority Legend' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            sbHTML.AppendLine("     <b>HP</b><span  ")
            sbHTML.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & EmergencyCount & "</span></div></div>")


            sbHTML.AppendLine("      <div id='Div5'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Contagious</span>")
            sbHTML.AppendLine("      <div title='Contagious' style='float: right;margin-left: -3px;'>")
            sbHTML.AppendLine("          <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>")
            sbHTML.AppendLine("  </div>")
            sbHTML.AppendLine("      <div id='Div6'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Vulnerable</span>")
            sbHTML.AppendLine("      <div title='Vulnerable' style='float: right;margin-left: -3px;'>")
            sbHTML.AppendLine("          <img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div>")
            sbHTML.AppendLine("  </div>")


            sbHTML.AppendLine("      <div id='Div7'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -14px;'>Machine</span>")
            sbHTML.AppendLine("    <div id='DivMechineResult'  title='Machine Result' style=' cursor: pointer;  margin-top: 1px;width: 24px;  padding-right: 7px;' >")
            sbHTML.AppendLine("     <img src='Img/Mechine.png' style='float:right;margin-top: 4px;margin-left: 1px;width: 88%;'   /></div>")
            sbHTML.AppendLine("  </div>")

            sbHTML.AppendLine("<div id='Divproc'> <span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -14px;'>Procedure Remarks</span>")
            sbHTML.AppendLine("      <div title='Procedure Remarks' style='float: right;margin-top: 3px;'>")
            sbHTML.AppendLine("          <img id='imgproc' src='../img/Procedure.png' alt='Procedure Remark' ></div>")
            sbHTML.AppendLine("  </div>")


            sbHTML.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>MLC</span><img src='../Img/Mlc.png' style='float:left;padding: 2px 4px;' alt=''  title='MLC' /> <span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Insured</span><img  src='../Img/umbrella.png' style='float: left;margin-top: 3px;'  title='Insured' /></div>")
            sbHTML.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Donor</span><img style='float:right;background-color: rgba(0, 0, 0, 0.35);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor' /></div>")

            sbHTML.AppendLine("    <div  style='height: 10px;background-color: rgba(136, 63, 181, 0.30);padding: 4px;border: solid 1px;'>Not entered result</div>")
            sbHTML.AppendLine("    <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right:0px;'>Outside Test</span></div><img src='../LabResult/Img/OutSideTest.png' style='margin-top:3px;' title='Outside Test'>")

            sbHTML.AppendLine("</div>")

            ' The page is written in one Response.Write at the end. An exception anywhere in the
            ' Try block therefore sends only the failure text, never a partial grid.
            Response.Write(sbHTML.ToString())
        Catch ex As Exception
            ' A new GenFunction is created here instead of reusing GenFun, which may not have been
            ' assigned if the failure happened very early.
            Dim GeneralFunction As New GenFunction
            GeneralFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Response.Write("Failed To Load Verification Home! Please Check Error Log !")
        End Try
    End Sub

#End Region


End Class
