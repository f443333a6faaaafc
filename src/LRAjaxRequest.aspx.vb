Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Collections.Generic
Imports System.Data
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.XPath
Imports System.IO
Imports System.Drawing.Bitmap
Imports System.Drawing
Imports System.Web.UI.WebControls.WebControl
Imports c1.C1Excel
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>Answers the request with the list that its field Type names.</summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The exact value of the Type field picks a single list builder. A Type that matches no
        ' case writes nothing, so the caller gets an empty response. Each builder writes its own
        ' output straight to Response.
        Select Case Request("Type")
            Case "LR_ResultEntryHomeLoad"
                LR_ResultEntryHomeLoad()
            Case "LR_ResultVerificationHomeLoad"
                ' The rights table is loaded into ViewState before the verification list is built.
                ' That way it is already in place when that list runs.
                LoadRights()
                LR_ResultVerificationHomeLoad()
            Case "LR_ResultEntryBillWiseHomeLoad"
                LR_ResultEntryBillWiseHomeLoad()
            Case "LR_AddendumEntryHome"
                LR_AddendumEntryHome()
            Case "LR_Culture"
                ' Searchval is passed through exactly as received. If the field is absent, the
                ' value passed on is Nothing.
                LR_Culture(Request("Searchval"))
            Case "LR_SpecimenTypes"
                ' Both sWord and SMCODE are read from the same request and passed on unchanged.
                LR_SpecimenTypes(Request("sWord"), Request("SMCODE"))
            Case "LR_AnatomicalSite"
                LR_AnatomicalSite(Request("sFilter"))
            Case "LR_Isolation"
                LR_Isolation(Request("Searchval"))
        End Select
    End Sub

    ' Page_Load is wired by Handles alone, as AutoEventWireup="false" in a page directive would say:
    ' Web.config maps the class itself, with no .aspx, and the host would otherwise wire it by its name too.
    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>Loads the signed-in user's menu rights (rows with CMENU_UNIQUEID) into ViewState("Rights").</summary>
    Private Sub LoadRights()
        ' The session's user code is bound as the value of @uscode instead of being pasted into
        ' the SQL text. The whole result table, one row per menu entry, is what gets stored.
        ViewState("Rights") = DBHelper.GetDataTable("SELECT cmenu_uniqueid FROM userrights WHERE us_code = @uscode", "uscode", Session("UserCode"))
    End Sub

#Region "LR Result Entry"
    ''' <summary>
    ''' Builds the result-entry worklist as an HTML fragment and writes it to the response. First it
    ''' turns the session procedure groups into a quoted IN-style list. It then gathers an AND-chain
    ''' of filter clauses from the request fields and fetches the matching test rows. After that it
    ''' renders one table row per test while counting OP, IP, VIP, VVIP, high-priority and machine
    ''' results. Those counts feed the summary panel and legend bar that follow the table. Any
    ''' exception is logged, and a fixed failure message is written instead.
    ''' </summary>
    Private Sub LR_ResultEntryHomeLoad()
        Try

            Dim GenFun As New GenFunction
            ' The session check runs before any Session value below is read.
            GenFun.CheckSession()
            Dim Lrbll As New LabResultBLL
            Dim TestResult As New DataTable
            Dim StrSql As String
            Dim DtFrom As DateTime
            Dim DtTo As DateTime
            Dim htmlStr As New StringBuilder
            Dim Setbll As New SettingsBLL
            Dim CrSno As Integer = 0
            Dim hospitalDto As HospitalSettingsDto = Setbll.GetHospitalSettings
            Dim dtpgroup As New DataTable
            Dim ProcName As String = ""
            ' Convert.ToString turns a missing session value into an empty string. That leads to
            ' the "Procedure Group Not Found" path further down.
            Dim PgCode As String = Convert.ToString(Session("PgCode"))
            ' "ALL" is replaced by every procedure group returned for the requested Module and
            ' this user.
            If PgCode.Trim = "ALL" Then
                dtpgroup = Lrbll.GetProcedureGroups(Request("Module"), Session("UserCode"))
                PgCode = ""
                For Each dr As DataRow In dtpgroup.Rows
                    ' Each group code is wrapped in quotes and followed by a comma. For example,
                    ' rows G1 and G2 give 'G1','G2', and the trailing comma is removed next. If no
                    ' rows come back, PgCode stays empty.
                    PgCode = PgCode & "'" & dr("PG_CODE") & "',"
                Next
                PgCode = PgCode.Trim.TrimEnd(",")
            Else
                ' Comparing a string with Nothing in VB treats Nothing as "". So this branch runs
                ' only for a non-empty list that is not "ALL".
                If PgCode <> Nothing AndAlso PgCode <> "ALL" Then
                    If PgCode.StartsWith("~") Then

                        ' A leading "~" is dropped before quoting.
                        PgCode = PgCode.Remove(0, 1)
                    End If
                    ' Turns a plain list into a quoted list. For example, "~G1,G2" becomes
                    ' "G1,G2", then G1','G2, and after the two inserts 'G1','G2'. TrimStart only
                    ' strips spaces at the very start, so "G1, G2" becomes 'G1',' G2'.
                    PgCode = PgCode.Replace(",", "','").TrimStart()
                    PgCode = PgCode.Insert(0, "'")
                    PgCode = PgCode.Insert(PgCode.Length, "'")
                End If

            End If

            ' With no group codes, the method writes a single message row and returns before any
            ' query is run.
            If PgCode.Trim = "" Then
                htmlStr.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                htmlStr.AppendLine("<tr><td colspan='14'>")
                htmlStr.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                htmlStr.AppendLine("        </td></tr>")
                htmlStr.AppendLine("        </table>")
                Response.Write(htmlStr)
                Exit Sub
            End If
            StrSql = ""
            ' NumType chooses which column NumWise is matched against. Each case adds nothing when
            ' NumWise is blank. NumWise must be present whenever NumType is one of these codes.
            ' Otherwise .Trim on Nothing throws, and the outer Catch writes the failure message.
            If IsNothing(Request("NumType")) = False Then

                Select Case Request("NumType").Trim
                    Case "BW" 'Bill Wise

                        ' Bill-wise search keeps only bills with this bill number at the session's
                        ' lab outlet that still have a result not entered. The bill's payment type
                        ' must also match when PayType is given. Single quotes in request values
                        ' are doubled before they are placed in the SQL text.
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim PayType As String
                            PayType = Request("PayType").Trim

                            StrSql = StrSql & " and billmast.bmc_slno in (SELECT  (billmast.bmc_slno)  FROM billmast, testresult WHERE     billmast.bmc_slno = testresult.bmc_slno     " & _
                                            IIf(PayType.Trim.Length > 0, " AND billmast.bmc_cacr = '" & PayType.Replace("'", "''") & "'", "") & _
                                            "     AND testresult.laboutlet = '" & Session("LbCode").ToString.Trim & "'   AND billmast.bm_no = '" & Request("NumWise").Trim.Replace("'", "''") & "'       AND NVL (testresult.tsc_entered, 'N') = 'N') "

                        End If

                    Case "PW" 'Patient Wise
                        If Request("NumWise").Trim.Length > 0 Then
                            Dim dbclass As New Cylaza.Sysatro.CAS.Domain.PatientBLL
                            ' The typed number goes through PatientNumberConvert, and its result
                            ' is what is compared with billmast.pt_no.
                            Dim PT_No As String = dbclass.PatientNumberConvert(Request("NumWise").Trim)
                            StrSql = StrSql & " and billmast.pt_no='" & PT_No.Trim.Replace("'", "''") & "' "
                        End If

                    Case "SW" 'Sample Wise
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The sample number must match exactly.
                            StrSql = StrSql & " and testresult.smc_slno ='" & Request("NumWise").Replace("'", "''") & "' "
                        End If


                    Case "WW" 'WorkList Wise
                        If Request("NumWise").Trim.Length > 0 Then
                            ' The worklist number must match exactly. Like the sample case, it is
                            ' not trimmed before use.
                            StrSql = StrSql & " and testresult.TSC_WORKLISTNO  ='" & Request("NumWise").Replace("'", "''") & "' "
                        End If

                    Case "SR" 'Service No
                        If Request("NumWise").Trim.Length > 0 Then
                            ' Service-number search is a case-insensitive substring match. It
                            ' upper-cases both sides and wraps the value in % wildcards. The
                            ' service number comes from a subquery on PATIENT for the bill's
                            ' patient.
                            StrSql = StrSql & " AND (SELECT UPPER(PATIENT.PTC_SERVNO) FROM PATIENT WHERE PATIENT.PT_NO    =billmast.pt_no ) like '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If

                    Case "PN" 'Patient Name
                        If Request("NumWise").Trim.Length > 0 Then
                            ' Name search upper-cases both sides and matches the value anywhere
                            ' inside the bill's patient name.
                            StrSql = StrSql & " AND UPPER(BILLMAST.PTC_NAME) LIKE '%" & Request("NumWise").ToUpper.Trim.Replace("'", "''") & "%' "
                        End If
                End Select


            End If

            ' "IP" means any bill type other than 'O', so every non-'O' value counts as inpatient.
            ' Any value other than IP or OP adds no clause.
            If IsNothing(Request("OPIP")) = False AndAlso Request("OPIP").Trim.Length > 0 Then
                Select Case Request("OPIP").Trim

                    Case "IP"

                        StrSql = StrSql & " and billmast.BMC_IPOP <> 'O' "
                    Case "OP"

                        StrSql = StrSql & " and billmast.BMC_IPOP = 'O' "
                End Select
            End If

            ' Each of the following exact-code filters is added only when its field is present and
            ' not blank.
            If IsNothing(Request("PtType")) = False AndAlso Request("PtType").Trim.Length > 0 Then
                StrSql = StrSql & " and billmast.bmc_ptcode=  '" & Request("PtType").Trim.Replace("'", "''") & "' "
            End If

            If IsNothing(Request("PtName")) = False AndAlso Request("PtName").Trim.Length > 0 Then
                StrSql = StrSql & " and upper(billmast.PTC_NAME) like '%" & Request("PtName").ToUpper.Trim.Replace("'", "''") & "%' "
            End If

            If IsNothing(Request("Doctor")) = False AndAlso Request("Doctor").Trim.Length > 0 Then
                StrSql = StrSql & " and billmast.DO_CODE  ='" & Request("Doctor").Trim.Replace("'", "''") & "' "
            End If

            If IsNothing(Request("Cust")) = False AndAlso Request("Cust").Trim.Length > 0 Then
                StrSql = StrSql & " and billmast.CU_CODE  ='" & Request("Cust").Trim.Replace("'", "''") & "' "
            End If

            If IsNothing(Request("Insur")) = False AndAlso Request("Insur").Trim.Length > 0 Then
                ' This clause and the Policy clause name the patinsurance table. The query they
                ' are appended to therefore has to include that table.
                StrSql = StrSql & " and patinsurance.IN_CODE  ='" & Request("Insur").Trim.Replace("'", "''") & "' "
            End If

            If IsNothing(Request("Test")) = False AndAlso Request("Test").Trim.Length > 0 Then
                StrSql = StrSql & " and testresult.PD_CODE  ='" & Request("Test").Trim.Replace("'", "''") & "' "
            End If

            ' Only the value "P" restricts the list to results not yet entered. Any other value,
            ' or no value, leaves entered results in.
            If IsNothing(Request("Pending")) = False Then
                If Request("Pending").Trim = "P" Then
                    StrSql = StrSql & " and nvl(testresult.TSC_ENTERED,'N')='N'  "
                End If
            End If

            If IsNothing(Request("Policy")) = False AndAlso Request("Policy").Trim.Length > 0 Then
                StrSql = StrSql & " and PATINSURANCE.INS_POLICYNO='" & Request("Policy").Trim.Replace("'", "''") & "' "
            End If


            ' PatCat can add the same IP/OP condition that OPIP already added. A repeat changes
            ' nothing, but OPIP=IP together with PatCat=OP contradict each other and return no
            ' rows. VV and VI filter on the patient type stored on the test row.
            If IsNothing(Request("PatCat")) = False AndAlso Request("PatCat").Trim.Length > 0 Then
                Select Case Request("PatCat").Trim
                    Case "VV"
                        StrSql = StrSql & " and testresult.ttc_pttype='VV' "
                    Case "VI"
                        StrSql = StrSql & " and testresult.ttc_pttype='VI' "
                    Case "IP"
                        StrSql = StrSql & " and billmast.BMC_IPOP <> 'O' "
                    Case "OP"
                        StrSql = StrSql & " and billmast.BMC_IPOP ='O' "
                End Select

            End If


            ' Only "Y" adds the high-priority filter. The urgent flag value 'H' is the same one
            ' the row loop counts as priority.
            If IsNothing(Request("Emergency")) = False AndAlso Request("Emergency").Trim.Length > 0 Then
                If Request("Emergency").Trim = "Y" Then
                    StrSql = StrSql & " and testresult.TSC_URGENT='H' "
                End If
            End If

            ' Any non-blank Mech value, not only "Y", limits the list to machine results.
            If IsNothing(Request("Mech")) = False AndAlso Request("Mech").Trim.Length > 0 Then
                StrSql = StrSql & " and testresult.tsc_machineresult='Y' "
            End If

            If IsNothing(Request("Clinic")) = False AndAlso Request("Clinic").Trim.Length > 0 Then
                StrSql = StrSql & " and billmast.mh_code='" & Request("Clinic").Replace("'", "''") & "' "
            End If

            ' The lab outlet clause is always added. A missing LbCode session value makes ToString
            ' throw, which ends in the Catch block.
            StrSql = StrSql & " and testresult.LABOUTLET='" & Session("LbCode").ToString.Trim & "' "

            Dim Fdate As String = Request("Fdate")
            Dim Tdate As String = Request("Tdate")
            ' VB's Trim returns "" for Nothing. So the date range is applied only when both dates
            ' are sent, and a single date is ignored.
            If Trim(Fdate).Length > 0 And Trim(Tdate).Length > 0 Then
                ' A date that does not parse as dd/MM/yyyy writes a plain error text and stops. No
                ' table is written in that case.
                If GenFun.ConvertToDate(Fdate, DtFrom, "dd/MM/yyyy") = False Then
                    Response.Write("Invalid From Date")
                    Exit Sub
                End If
                If GenFun.ConvertToDate(Tdate, DtTo, "dd/MM/yyyy") = False Then
                    Response.Write("Invalid To Date")
                    Exit Sub
                End If

                ' The range runs from 00:00:00 on the from day to 23:59:59 on the to day, so both
                ' end days are included whole. InvariantCulture keeps the date text in dd/MM/yyyy
                ' form whatever the server's culture is.
                StrSql = StrSql & " and billmast.BMD_DATE >=    to_date('" + DtFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00' ,'dd/MM/yyyy hh24:mi:ss')  and billmast.BMD_DATE <=    to_date('" + DtTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59','dd/MM/yyyy hh24:mi:ss ') "


            End If

            ' Two flags from the lab parameters shape the table. WorkListRequired adds a Work #
            ' column, and DiagnosticCenter switches the clinic column. Header and row cells must
            ' follow the same flags so the columns line up.
            Dim LrCon As LABParameterSettingDTO = Lrbll.GetLabParameter(Session("HoCode"), Session("LbCode"))
            Dim RhCode As String = ""
            ' Len of Nothing is 0, so a missing RhCode is passed as "".
            If Len(Request("RhCode")) > 0 Then
                RhCode = Request("RhCode")
            End If
            ' Every clause in StrSql begins with "and". This makes the string a chain of extra
            ' conditions, and it is passed with the quoted group list, lab, hospital and RhCode.
            TestResult = Lrbll.GetTestResult(PgCode, Session("LbCode"), Session("HoCode").ToString.Trim, "", "", "", StrSql.Trim, RhCode)
            htmlStr.AppendLine("<div id='DivDashBoardIP' class='LGShadow Heightclass' >")
            htmlStr.AppendLine("   	<div id='DivInPatListPending' class='InnerHeight' style='max-height: 450px;overflow: auto;'>")
            htmlStr.AppendLine("    <table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
            htmlStr.AppendLine("    <thead>")
            htmlStr.AppendLine("      <tr>")
            htmlStr.AppendLine("        <th align='center'>Sl#</th>")
            htmlStr.AppendLine("        <th>OP/IP</th>")
            htmlStr.AppendLine("        <th>Bill#</th>")
            htmlStr.AppendLine("        <th>Bill Date</th>")
            htmlStr.AppendLine("        <th>Patient ID</th>")
            htmlStr.AppendLine("        <th >Patient Name</th>")
            htmlStr.AppendLine("        <th >NS/Bed</th>")

            htmlStr.AppendLine("        <th >Sample #</th>")
            htmlStr.AppendLine("        <th >Elapsed Time</th>")
            ' This optional header has a matching row cell further down, under the same flag.
            If LrCon.WorkListRequired = "Y" Then
                htmlStr.AppendLine("        <th >Work #</th>")
            End If
            htmlStr.AppendLine("        <th>Main Procedure</th>")
            htmlStr.AppendLine("        <th>Test</th>")
            htmlStr.AppendLine("        <th>Result Type</th>")
            If LrCon.DiagnosticCenter = "Y" Then
                htmlStr.AppendLine("        <th>External Clinic/Hospital</th>")
            Else
                htmlStr.AppendLine("        <th>Clinic</th>")
            End If
            htmlStr.AppendLine("        <th>&nbsp;</th>")
            htmlStr.AppendLine("        <th>&nbsp;</th>")
            htmlStr.AppendLine("      </tr>")
            htmlStr.AppendLine("     </thead>")
            htmlStr.AppendLine("     <tbody >")

            ' The counters below are filled while the rows are rendered and are used only in the
            ' summary and legend.
            CrSno = 0
            Dim vipcount As Integer = 0
            Dim vvipcount As Integer = 0
            Dim IPCount As Integer = 0
            Dim OPCount As Integer = 0
            Dim drTest As DataRow()
            Dim Priority As Integer = 0
            Dim Mechvalue As Integer = 0
            If TestResult.Rows.Count > 0 Then

                ' Active procedures are loaded once and then looked up for each row by PD_CODE.
                ' This gives the main procedure name without a query per row.
                Dim dtTest As DataTable = Lrbll.GetProcedure(Session("HoCode").ToString.Trim, " PD.PDC_STATUS='Y' ")
                For Each dr As DataRow In TestResult.Rows
                    CrSno = CrSno + 1
                    If dr("PD_CODE").ToString.Trim.Length > 0 Then
                        ' A row with an empty PD_CODE gets no lookup. Its Main Procedure cell is
                        ' left empty.
                        drTest = dtTest.Select("[PD_CODE]='" & dr("PD_CODE").ToString.Trim & "'")
                    Else
                        drTest = Nothing
                    End If

                    ' The outside-test remark is stored HTML-encoded in a data attribute, so
                    ' client script can read it from the row.
                    htmlStr.AppendLine("<tr class='btnresultEntry' data-remark='" & HttpUtility.HtmlEncode(dr("TESTOUTSIDEREMARKS").ToString) & "'>")

                    htmlStr.AppendLine("<td>" & CrSno & "</td>")

                    ' Every row that is not 'O' is counted as IP. This matches the "IP" filter
                    ' rule above.
                    If dr("BMC_IPOP") = "O" Then
                        OPCount = OPCount + 1
                        htmlStr.AppendLine("<td><div  class='OP Legend '>OP</div></td>")
                    Else
                        IPCount = IPCount + 1
                        htmlStr.AppendLine("<td><div  class='IP Legend '>IP</div></td>")
                    End If


                    htmlStr.AppendLine("<td class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("BM_NO").ToString) & "</td>")

                    htmlStr.AppendLine("<td>" & CDate(dr("bmd_date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")

                    htmlStr.AppendLine("<td class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("PT_NO").ToString) & "</td>")

                    Dim PtTypeIcon As String = ""
                    Dim OrignPatname As String = dr("ptc_name").ToString
                    Dim trimPatName As String = dr("ptc_name").ToString
                    ' Long text is shortened for display while the full text goes into the title
                    ' tooltip. For example, a 20-character name shows its first 15 characters,
                    ' trimmed, plus "...".
                    If Len(trimPatName.Trim) > 15 Then trimPatName = Left(trimPatName, 15).Trim & "..."

                    htmlStr.AppendLine("<td  class='EnableSelection'  title='" & HttpUtility.HtmlEncode(OrignPatname) & "'>" & HttpUtility.HtmlEncode(trimPatName.Trim) & "")
                    ' VIP and VVIP rows are counted for the summary. PtTypeIcon carries the type
                    ' into the button's data-ptType, and it stays "" for other patients.
                    If dr("ttc_pttype") = "VIP" Then

                        vipcount = vipcount + 1
                        htmlStr.AppendLine("<img style='padding: 2px 4px;' src='../img/vip.png' alt='VIP' />")
                        PtTypeIcon = "VIP"

                    ElseIf dr("ttc_pttype") = "VVIP" Then
                        vvipcount = vvipcount + 1
                        htmlStr.AppendLine("<img style='padding: 2px 4px;' src='../img/vvip.png' alt='VVIP' />")
                        PtTypeIcon = "VVIP"
                    End If

                    If dr("bmc_donor") = "Y" Then
                        htmlStr.AppendLine("<img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' />")
                    End If


                    Dim OrigNsBed As String = dr("NsBed").ToString
                    Dim trimNsBed As String = dr("NsBed").ToString
                    If Len(trimNsBed.Trim) > 15 Then trimNsBed = Left(trimNsBed, 15).Trim & "..."

                    htmlStr.AppendLine("<td   title='" & HttpUtility.HtmlEncode(OrigNsBed) & "'>" & HttpUtility.HtmlEncode(trimNsBed.Trim) & "")
                    htmlStr.AppendLine("</td>")
                    ' When there is no sample number, two empty cells are written in place of the
                    ' Sample # and Elapsed Time cells. This keeps the columns aligned.
                    If Not IsDBNull(dr("smc_slno")) Then
                        htmlStr.AppendLine("<td  class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("smc_slno").ToString) & "</td>")

                        ' A DBNull elapsed time or duration counts as 0.
                        Dim ActElapsetime As Integer = IIf(Not IsDBNull(dr("ActElapsetime")), dr("ActElapsetime"), 0)
                        Dim Pdn_Duration As Integer = IIf(Not IsDBNull(dr("Pdn_Duration")), dr("Pdn_Duration"), 0)
                        ' The colour reflects elapsed time against the procedure's duration. With
                        ' a duration of 60, an elapsed time of 70 is red. An elapsed time of 30 or
                        ' 60 is yellow, since twice the elapsed time is at least 60. An elapsed
                        ' time of 20 is plain. A duration of 0 always gives a plain cell.
                        If Pdn_Duration > 0 Then
                            If Pdn_Duration < ActElapsetime Then
                                htmlStr.AppendLine("<td style='background-color:red' class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("Elapsetime").ToString) & "</td>")
                            ElseIf ActElapsetime * 2 >= Pdn_Duration Then
                                htmlStr.AppendLine("<td style='background-color:yellow'   class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("Elapsetime").ToString) & "</td>")
                            Else
                                htmlStr.AppendLine("<td  class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("Elapsetime").ToString) & "</td>")
                            End If
                        Else
                            htmlStr.AppendLine("<td  class='EnableSelection'>" & HttpUtility.HtmlEncode(dr("Elapsetime").ToString) & "</td>")
                        End If
                    Else
                        htmlStr.AppendLine("<td></td>")
                        htmlStr.AppendLine("<td></td>")
                    End If
                    If LrCon.WorkListRequired = "Y" Then
                        If IsDBNull(dr("TSC_WORKLISTNO")) = False Then
                            htmlStr.AppendLine("<td>" & HttpUtility.HtmlEncode(dr("TSC_WORKLISTNO").ToString) & "</td>")
                        Else
                            htmlStr.AppendLine("<td></td>")
                        End If
                    End If

                    Dim Refund As String = ""
                    ' Any positive refund amount adds the partial-refund icon inside the Main
                    ' Procedure cell. If the procedure lookup found nothing, that cell is empty
                    ' and the icon is not shown.
                    If CDbl(dr("BDN_REFUNDAMT")) > 0 Then
                        Refund = "<img src='../LabResult/img/PartialRefund.png' style='float:right;'  title='Partial Refund Indication' />"
                    End If

                    If IsNothing(drTest) = False AndAlso drTest.Length > 0 Then
                        ' ProcName keeps the shortened form with "..." and is also what goes into
                        ' the button's data-namemainproc.
                        ProcName = drTest(0)("PDC_DESC").ToString.Trim
                        If Len(ProcName.Trim) > 15 Then ProcName = Left(ProcName, 15).Trim & "..."
                        htmlStr.AppendLine("<td  title='" & HttpUtility.HtmlEncode(drTest(0)("PDC_DESC").ToString.Trim) & "'>" & HttpUtility.HtmlEncode(ProcName) & Refund & "</td>")

                    Else
                        ' ProcName is reset for rows without a lookup match. This stops the
                        ' previous row's name from reaching this row's button.
                        ProcName = ""
                        htmlStr.AppendLine("<td ></td>")
                    End If
                    Dim TestTrim As String = ""
                    TestTrim = dr("PDC_DESC").ToString.Trim
                    If Len(TestTrim.Trim) > 15 Then TestTrim = Left(TestTrim, 15).Trim & "..."

                    htmlStr.AppendLine("<td  class='EnableSelection' title='" & HttpUtility.HtmlEncode(dr("PDC_DESC").ToString) & "'>" & HttpUtility.HtmlEncode(TestTrim) & "")

                    ' The MLC, insured and outside-test icons are appended inside the Test cell
                    ' before it is closed below.
                    If dr("BMC_MLC") = "Y" Then
                        htmlStr.AppendLine("<img src='../Img/Mlc.png' style='float:right;padding: 2px 4px;'  title='MLC' />")
                    End If

                    If dr("insured") = "Y" Then
                        htmlStr.AppendLine("<img src='../Img/umbrella.png' style='float:right;'  title='Insured' />")
                    End If


                    If dr("TESTOUTSIDE") = "Y" Then
                        htmlStr.AppendLine("<img src='../LabResult/Img/OutSideTest.png' style='float:right;' id='outSideTest'   /> <div id='Dialogdiv'  style='position: absolute; z-index: 1; padding: 0.3em; left: 851px; float: right; height: 86px; width: 11%; border: 2px solid rgb(255, 170, 127); display: none; background: rgb(255, 255, 255);'><label id='lblRemarkText'></label></div>")

                    End If

                    htmlStr.AppendLine("</td>")
                    Dim ReportType As String = ""
                    Dim Rtype As String = ""
                    ' The report-type code is trimmed and upper-cased once. The same code is sent
                    ' to the button as data-Type.
                    If IsDBNull(dr("PDC_REPTYPE")) = False Then
                        ReportType = dr("PDC_REPTYPE").ToString.Trim.ToUpper
                    End If

                    ' The single-letter code is turned into its display label. A code not listed
                    ' leaves the label empty, and the code still goes to the button.
                    Select Case ReportType.Trim.ToUpper
                        Case "X"
                            Rtype = "Fixed Head"
                        Case "I"
                            Rtype = "Immunology"
                        Case "N"
                            Rtype = "Normal Value"
                        Case "A"
                            Rtype = "ABO Grouping"
                        Case "B"
                            Rtype = "Blood Group"
                        Case "C"
                            Rtype = "Serology"
                        Case "D"
                            Rtype = "DC"
                        Case "F"
                            Rtype = "Free Form"
                        Case "G"
                            Rtype = "GTT"
                        Case "H"
                            Rtype = "Histopathology"
                        Case "R"
                            Rtype = "Formated Form"
                        Case "L"
                            Rtype = "Culture"
                        Case "M"
                            Rtype = "Microbiology"
                        Case "O"
                            Rtype = "None"
                        Case "P"
                            Rtype = "Microscopy"
                        Case "S"
                            Rtype = "Stool"
                        Case "U"
                            Rtype = "Urine Micro"
                        Case "Y"
                            Rtype = "Type RH"
                        Case "E"
                            Rtype = "Semen Analysis"
                        Case "T"
                            Rtype = "Cytology"
                        Case "J"
                            Rtype = "Cytology(Gynic)"
                        Case "K"
                            Rtype = "Cytology(Non Gynic)"

                    End Select

                    Dim MechineResult As String = ""
                    ' Machine results are counted for the summary, and an icon is added beside the
                    ' result type.
                    If dr("tsc_machineresult") = "Y" Then
                        Mechvalue = Mechvalue + 1
                        MechineResult = "<div  title='Machine Result indication' style='background-color: rgb(92, 185, 242);    width: 25px;    padding-right: 0px;    border-radius: 3px;    border: 1px solid gray;height: 21px;float: right;margin-top: 1px;'><img src='Img/Mechine.png' style='float:right; width:88%;'  title='Machine Result indication' /></div>"
                    End If
                    Dim HtmlAlert As String = ""
                    ' InfectStatus holds one value, so at most one of the VL and CN icons is
                    ' chosen. CN adds the extra Contagious class.
                    If dr("InfectStatus") = "VL" Then
                        HtmlAlert = "<div class='InfectionFlag' ><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' >"
                    End If
                    If dr("InfectStatus") = "CN" Then
                        HtmlAlert = "<div class='InfectionFlag'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'>"
                    End If

                    ' Billing remarks add their own icon, HTML-encoded into data-value, next to
                    ' any infection icon.
                    If dr("BillRemarks").ToString() <> "" Then
                        HtmlAlert &= "<img src='../img/remarks.png' id='imgRemarks' data-value='" & HttpUtility.HtmlEncode(dr("BillRemarks").ToString()) & "' class='RemarksFlag' runat='server' style='float:right;' />"
                    End If

                    htmlStr.AppendLine("<td>" & Rtype & "" & MechineResult & "" & HtmlAlert & "</td>")
                    Dim CntrlQry As String = ""

                    If IsDBNull(dr("pdc_normtype")) = False Then
                        If dr("pdc_normtype") = "C" Then
                            If dr("TSC_RESULT").ToString.Trim.Length > 0 Then
                                CntrlQry = "checked"
                            Else
                                CntrlQry = ""
                            End If
                        Else
                            If CInt(Val(dr("TSN_RESULT").ToString.Trim)) > 0 Then
                                CntrlQry = "checked"
                            Else
                                CntrlQry = ""
                            End If
                        End If

                    End If

                    ' The clinic column follows the same DiagnosticCenter flag as its header.
                    ' Diagnostic centres show the referral description, and other labs show the
                    ' clinic alias with the full description as the tooltip.
                    If LrCon.DiagnosticCenter = "Y" Then
                        htmlStr.AppendLine("<td title='" & HttpUtility.HtmlEncode(dr("RHC_DESC").ToString.Trim) & "'>" & HttpUtility.HtmlEncode(dr("RHC_DESC").ToString) & "</td>")
                    Else
                        htmlStr.AppendLine("<td title='" & HttpUtility.HtmlEncode(dr("MHC_DESC").ToString.Trim) & "'>" & HttpUtility.HtmlEncode(dr("MHC_ALIAS").ToString) & "</td>")
                    End If
                    ' Only TSC_URGENT = 'H' is shown and counted as high priority.
                    If dr("TSC_URGENT") = "H" Then ' Priority
                        Priority = Priority + 1
                        htmlStr.AppendLine("   <td>       <div  class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
                        htmlStr.AppendLine("     <b>HP</b></div></td>")
                    Else
                        htmlStr.AppendLine("<td></td>")
                    End If


                    ' The button id joins BMC_SLNO and TSC_PDCODESUB. For example, bill serial 123
                    ' with sub-code AB gives btnresultEntry_123AB. The data attributes carry the
                    ' bill, sample, procedure, group and report-type keys that client script reads
                    ' from the clicked button.
                    htmlStr.AppendLine("<td><input type='Button' id='btnresultEntry_" & HttpUtility.HtmlEncode(dr("BMC_SLNO").ToString & dr("TSC_PDCODESUB").ToString) & "' data-ptType='" & PtTypeIcon & "' data-PdCode='" & HttpUtility.HtmlEncode(dr("PD_CODE").ToString.Trim) & "' data-BmcSlno='" & HttpUtility.HtmlEncode(dr("BMC_SLNO").ToString.Trim) & "' data-SmcSlno='" & HttpUtility.HtmlEncode(dr("smc_slno").ToString) & "' data-nametest='" & HttpUtility.HtmlEncode(dr("PDC_DESC").ToString.Trim) & "' data-namemainproc='" & HttpUtility.HtmlEncode(ProcName) & "'  data-test='" & HttpUtility.HtmlEncode(dr("TSC_PDCODESUB").ToString.Trim) & "' data-BmcCnt='" & HttpUtility.HtmlEncode(dr("BMC_CNT").ToString.Trim) & "' data-Type='" & HttpUtility.HtmlEncode(ReportType.Trim) & "' data-pgcode='" & HttpUtility.HtmlEncode(dr("PG_CODE").ToString.Trim) & "' class='NewButton' value='Result' style='margin-top: -1px;' /></td>")
                    htmlStr.AppendLine("</tr>")
                Next
            End If
            ' CrSno is still 0 only when no rows came back. In that case one message row spans the
            ' table.
            If CrSno = 0 Then
                htmlStr.AppendLine("<tr>")
                htmlStr.AppendLine("<td colspan='19' style='text-align:center'>No Results !</td>")
                htmlStr.AppendLine("</tr>")
            End If

            htmlStr.AppendLine("        </tbody></table>")

            htmlStr.AppendLine("    </div>")

            htmlStr.AppendLine(" </div>")

            ' The summary panel is sent hidden and shows the counters gathered in the row loop.
            htmlStr.AppendLine("         <div id='DivRightSummary' class='LGShadow Heightclass' style='display:none;' >                  ")
            htmlStr.AppendLine("<div id='DivSummaryCap' style='width: 15px;'><img id='imgSummExpand' src='../img/Expand.png' alt='' style='top: 312px; position: absolute; left: -3px;' title='Show Summary [Alt + X]' accesskey='X'></div>")
            htmlStr.AppendLine("  <img class='NewButton' id='btnRefresh' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute; margin-left: 2%;margin-top: 1px;right:2px;'  /> 	<h1 style='margin-top: 0px;'>Summary Information</h1>             ")
            htmlStr.AppendLine("      <!-- Summary Values and Notes -->                               ")

            htmlStr.AppendLine("  <div style='overflow:auto;' class='divSummaryInner'>")
            htmlStr.AppendLine("     <div class='SummaryMain'>                                        ")
            htmlStr.AppendLine("     <div id='DivOP1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            htmlStr.AppendLine("     	<div class='SummaryCount OPS'>" & OPCount & "</div>")
            htmlStr.AppendLine("         <div class='SummaryNote OPS'>OP Pending</div>          ")
            htmlStr.AppendLine("     </div>")
            htmlStr.AppendLine("     <div id='DivIP1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            htmlStr.AppendLine("     	<div class='SummaryCount IPS'>" & IPCount & "</div>")
            htmlStr.AppendLine("         <div class='SummaryNote IPS'>IP Pending</div>        ")
            htmlStr.AppendLine("     </div>")

            htmlStr.AppendLine("      <div id='DivVvip1'  style='cursor: pointer;' class='SummaryMain'>                                       ")
            htmlStr.AppendLine("     	<div class='SummaryCount VVIPS'>" & vvipcount & "</div> ")
            htmlStr.AppendLine("         <div class='SummaryNote VVIPS'>VVIP Result</div>        ")
            htmlStr.AppendLine("     </div>  ")

            htmlStr.AppendLine("     <div id='DivVip1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            htmlStr.AppendLine("     	<div class='SummaryCount VIPS'>" & vipcount & "</div>")
            htmlStr.AppendLine("         <div class='SummaryNote VIPS'>VIP Result</div>           ")
            htmlStr.AppendLine("     </div> ")

            htmlStr.AppendLine("     <div id='DivEmrgency1'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            htmlStr.AppendLine("     	<div class='SummaryCount EMRS'>" & Priority & "</div>")
            htmlStr.AppendLine("         <div class='SummaryNote EMRS'>High Priority</div>           ")
            htmlStr.AppendLine("     </div> ")

            htmlStr.AppendLine("     <div id='DivMechineResultCount'  style='cursor: pointer;' class='SummaryMain'>                                        ")
            htmlStr.AppendLine("     	<div class='SummaryCount Mech Mechine'>" & Mechvalue & "</div>")
            htmlStr.AppendLine("         <div class='SummaryNote Mech Mechine'>Machine Result</div>           ")
            htmlStr.AppendLine("     </div> ")

            htmlStr.AppendLine("     <div class='SummaryMain'>                                        ")
            ' Total pending is the full row count, which equals the number of rows rendered above.
            htmlStr.AppendLine("     	<div class='SummaryCount'>" & TestResult.Rows.Count & "</div>")
            htmlStr.AppendLine("         <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")
            htmlStr.AppendLine("     </div>")

            htmlStr.AppendLine("     </div>")
            htmlStr.AppendLine(" </div> ")

            ' The legend bar repeats the VIP, VVIP, OP, IP, priority and machine counts beside
            ' their icons.
            htmlStr.AppendLine("<div id='DivLegendBar'>")
            htmlStr.AppendLine(" <div><img src='../Img/vip.png'  alt='VIP' title='VIP' /><span style='cursor: pointer;margin-top: -8px;margin-left: -3px;font-weight: bold;' class='Datacount'>" & vipcount & "</span></div>")
            htmlStr.AppendLine("  <div><img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' /><span style='cursor: pointer; pointer;margin-top: -8px;margin-left: 17px;font-weight: bold;' class='Datacount'>" & vvipcount & "</span></div>")
            htmlStr.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>OP</span>    <div id='DivOP' class='OP Legend '>")
            htmlStr.AppendLine("        OP<span  ")
            htmlStr.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 5px;' class='Datacount'>" & OPCount & "</span></div></div>")
            htmlStr.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>IP</span>     <div id='DivIP' style='    margin-left: 27px;            ' class='IP Legend '>")
            htmlStr.AppendLine("        IP<span  ")
            htmlStr.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IPCount & "</span></div></div>")

            htmlStr.AppendLine(" <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>High Priority</span>      <div id='DivEmrgency' class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            htmlStr.AppendLine("     <b>HP</b><span  ")
            htmlStr.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & Priority & "</span></div></div>")

            htmlStr.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Machine</span>       <div id='DivMechineResult' class='Mech'  title='Machine Result indication' style=' cursor: pointer;margin-top: -2px;margin-left: 17px;width: 24px;padding-right: 4px;border-radius: 3px;border: 1px solid gray;' >")
            htmlStr.AppendLine("     <img src='Img/Mechine.png' style='float:right;padding: 2px;width: 88%;'   /><span  ")
            htmlStr.AppendLine("style='cursor: pointer;margin-top: -7px;margin-left: 21px;' class='Datacount'>" & Mechvalue & "</span></div></div>")
            htmlStr.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;'>MLC</span><img src='../Img/Mlc.png' style='float: right; margin-top: 2px;'  title='MLC' /></div><div>")


            htmlStr.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Insured</span><img src='../Img/umbrella.png' style='float: left;MARGIN-LEFT: 17px;'  title='Insured indication' /></div>")
            htmlStr.AppendLine("<div id='Div5'><div class='Status'>          Contagious</div>      <div style='float: right;margin-left: -3px;'>          <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>  </div>")
            htmlStr.AppendLine("  <div id='Div6'><div class='Status'>Vulnerable</div><div style='float: right;margin-left: -3px;'><img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div> </div>")

            htmlStr.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -4px;'>Donor</span><img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' /></div>")
            htmlStr.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Outside Test</span><img src='../LabResult/Img/OutSideTest.png' style='float:right;' title='Outside Test Indication' /></div>")
            htmlStr.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Partial Refund</span><img src='../LabResult/Img/PartialRefund.png' style='float:right;' title='Partial Refund Indication' /></div>")
            htmlStr.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Billing Remarks</span><img src='../Img/remarks.png' style='float:right;' title='Billing Remarks' /></div>")
            htmlStr.AppendLine("</div>")
            ' The whole fragment is written only here. If an error happens while rows are being
            ' built, no partial table is sent and only the Catch message reaches the client.
            Response.Write(htmlStr.ToString)
        Catch ex As Exception
            Dim GeneralFunction As New GenFunction
            ' The log entry records the method name, the exception message and the raw request
            ' URL. It is passed the exception as well.
            GeneralFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The caller receives this fixed text instead of HTML, so client code must tell the
            ' two apart.
            Response.Write("Failed To Load Result Entry Home! Please Check Error Log !")
        End Try
    End Sub


#End Region
End Class
