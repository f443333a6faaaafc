Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.WebService
Imports System.Web.Services.WebMethodAttribute
Imports Cylaza.Sysatro.CAS.Core

Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Data
Imports System.Text


Partial Public Class LRAjaxRequest
    Inherits System.Web.UI.Page

#Region "Labresult Addendum Entry"
    ''' <summary>
    ''' Builds the addendum-entry list as one HTML fragment and writes it to the response. It reads
    ''' the procedure groups and filters from the session and the request, fetches the verified
    ''' tests through GetAddendumEntryData, and renders one table row per test. It then adds a
    ''' hidden summary panel and a legend bar, whose counts come from the same loop over the rows.
    ''' </summary>
    Private Sub LR_AddendumEntryHome()
        Dim ObjGenFn As New GenFunction()
        Dim _LabResultBLL As New LabResultBLL()
        Dim _SampleDT As New DataTable()
        Dim _SettingsBLL As New SettingsBLL()
        Dim _HosDto As HospitalSettingsDto
        Dim PrName As String = ""
        Dim _procDt As New DataTable()
        Dim Str As New System.Text.StringBuilder()
        Try
            ' When no user is signed in, the request ends here. The Catch below then sees a
            ' ThreadAbortException, which AddToLogFile skips, and the failure text is not
            ' delivered because content is already suppressed.
            ObjGenFn.CheckSession()
            _HosDto = _SettingsBLL.GetHospitalSettings()
            ''ProcGroups
            Dim PgCode As String = Convert.ToString(Session("PgCode"))
            ' Both dates stay at DateTime's default unless the date filter below is reached. They
            ' are only read inside that branch.
            Dim _FromDate As DateTime, _ToDate As DateTime

            ' "ALL" expands to every group assigned to the user in the module named by the
            ' request. For example, rows A and B give "'A','B'," and then "'A','B'" once the
            ' trailing comma is trimmed. A user with no groups ends with an empty list.
            If PgCode.Trim = "ALL" Then
                _procDt = _LabResultBLL.GetProcedureGroups(Request("Module"), Session("UserCode"))
                PgCode = ""
                For Each DR As DataRow In _procDt.Rows
                    PgCode = PgCode & "'" & DR("Pg_Code") & "',"
                Next
                PgCode = PgCode.Trim.TrimEnd(",")
            ElseIf PgCode <> Nothing AndAlso PgCode <> "ALL" Then
                ' A leading "~" is dropped before quoting, so "~A,B" is handled the same as "A,B".
                If (PgCode.StartsWith("~")) Then
                    PgCode = PgCode.Remove(0, 1)
                End If
                ' The list is turned into quoted codes for the IN clause. "A,B" becomes "A','B"
                ' after the replace, then gets an opening and a closing quote to give "'A','B'".
                PgCode = PgCode.Replace(",", "','").TrimStart()
                PgCode = PgCode.Insert(0, "'")
                PgCode = PgCode.Insert(PgCode.Length, "'")
            End If
            ' With no group codes there is nothing to put in the IN clause. The method writes a
            ' message table instead, and Exit Try leaves without a query and without the summary
            ' or legend.
            If PgCode.Trim = "" Then
                Str.Append("<table width='100%' style='   width: 81%;  margin-top: 15px;'  border='0' cellspacing='0' cellpadding='4' class='CommonTable ' id='tblIpList' >")
                Str.AppendLine("<tr><td colspan='12'>")
                Str.AppendLine(" <div style='width:100%;color: rgb(161, 11, 11);margin-left: 49%;'>Procedure Group Not Found  !</div>")
                Str.AppendLine("</td></tr>")
                Str.AppendLine("</table>")
                Response.Write(Str)
                Exit Try
            End If


            ' Each filter piece starts with " And", because GetAddendumEntryData appends the
            ' condition right after its own "tsc_verified = 'Y' " clause.
            Dim _strCondition As String = ""
            If (Not IsNothing(Request("NumType"))) Then
                ' NumType picks the meaning of NumWise. BW is a bill number, PW a patient number,
                ' SW a sample number, WW a worklist number, SR a service-number substring and PN a
                ' name substring. NumWise must be present whenever NumType is, since Trim is
                ' called on it.
                Select Case Request("NumType").Trim
                    Case "BW"
                        If (Request("NumWise").Trim.Length > 0) Then
                            ' Single quotes are doubled so that the typed text stays inside one
                            ' SQL string literal; for example, O'Neil becomes O''Neil.
                            Dim pyType = Request("PayType").Trim.Replace("'", "''")
                            ' BW keeps bills that have this bill number, at least one entered test
                            ' in the session's lab outlet and, when PayType is given, that
                            ' Bmc_Cacr value.
                            _strCondition += " And Billmast.Bmc_Slno In (Select (Billmast.Bmc_Slno) From Billmast,Testresult "
                            _strCondition = _strCondition & " Where Billmast.Bmc_Slno = Testresult.Bmc_Slno " & IIf(pyType.Trim.Length > 0, " And Billmast.Bmc_Cacr = '" & pyType & "'", "")
                            _strCondition += " And Testresult.Laboutlet = '" & Session("LbCode").ToString.Trim & "' "
                            _strCondition += " And Billmast.Bm_No = '" & Request("NumWise").Trim.Replace("'", "''") & "' And Nvl(Testresult.Tsc_Entered,'N') = 'Y') "
                        End If
                    Case "PW"
                        If (Request("NumWise").Trim.Length > 0) Then
                            ' The typed patient number is trimmed, upper-cased and replaced by the
                            ' stored spelling when a case-insensitive match exists. Otherwise the
                            ' upper-cased text itself is used.
                            Dim PatientNo As String = New PatientBLL().PatientNumberConvert(Request("NumWise").Trim)
                            _strCondition += " And Billmast.Pt_No = '" & PatientNo.Trim.Replace("'", "''") & "' "
                        End If
                    Case "SW"
                        If (Request("NumWise").Trim.Length > 0) Then
                            _strCondition += " And Testresult.Smc_Slno = '" & Request("NumWise").Replace("'", "''") & "' "
                        End If
                    Case "WW"
                        If (Request("NumWise").Trim.Length > 0) Then
                            _strCondition += " And Testresult.Tsc_Worklistno = '" & Request("NumWise").Replace("'", "''") & "' "
                        End If
                    Case "SR"
                        If (Request("NumWise").Trim.Length > 0) Then
                            ' Both the service number and the typed text are upper-cased, so this
                            ' works as a case-insensitive contains match on the patient's service
                            ' number.
                            _strCondition += " And (Select Upper(Patient.Ptc_Servno) From Patient Where Patient.Pt_No = Billmast.Pt_No ) Like '%" + Request("NumWise").ToUpper.Trim.Replace("'", "''") + "%' "
                        End If
                    Case "PN"
                        If (Request("NumWise").Trim.Length > 0) Then
                            _strCondition += "And Upper(Billmast.Ptc_Name) Like '%" + Request("NumWise").ToUpper.Trim.Replace("'", "''") + "%' "
                        End If
                End Select
            End If
            ' IP keeps every bill whose Bmc_Ipop is anything other than 'O', and OP keeps only
            ' 'O'. Any other value adds nothing.
            If (Not IsNothing(Request("OPIP"))) AndAlso Request("OPIP").Trim.Length > 0 Then
                Dim OPIP = Request("OPIP").Trim
                Select Case OPIP
                    Case "IP"
                        _strCondition += " And Billmast.Bmc_Ipop <> 'O' "
                    Case "OP"
                        _strCondition += " And Billmast.Bmc_Ipop = 'O' "
                End Select
            End If
            ' The remaining filters each add one equality or LIKE clause, and only when their
            ' request value is present and not blank after trimming.
            If (Not IsNothing(Request("PtType"))) AndAlso Request("PtType").Trim.Length > 0 Then
                _strCondition += " And Billmast.Bmc_Ptcode = '" & Request("PtType").Trim.Replace("'", "''") & "' "
            End If

            If (Not IsNothing(Request("PtName"))) AndAlso Request("PtName").Trim.Length > 0 Then
                _strCondition += " And Upper(Billmast.Ptc_Name) Like '%" + Request("PtName").ToUpper.Trim.Replace("'", "''") + "%' "
            End If

            If (Not IsNothing(Request("Doctor"))) AndAlso Request("Doctor").Trim.Length > 0 Then
                _strCondition += " And Billmast.Do_Code = '" & Request("Doctor").Trim.Replace("'", "''") & "' "
            End If

            If (Not IsNothing(Request("Cust"))) AndAlso Request("Cust").Trim.Length > 0 Then
                _strCondition += " And Billmast.Cu_Code = '" & Request("Cust").Trim.Replace("'", "''") & "' "
            End If

            If (Not IsNothing(Request("Insur"))) AndAlso Request("Insur").Trim.Length > 0 Then
                _strCondition += " And Patinsurance.In_Code = '" & Request("Insur").Trim.Replace("'", "''") & "' "
            End If

            If (Not IsNothing(Request("Test"))) AndAlso Request("Test").Trim.Length > 0 Then
                _strCondition += " And Testresult.Pd_Code = '" & Request("Test").Trim.Replace("'", "''") & "' "
            End If

            ' Only the value "P" adds this clause. Any other Pending value leaves the list
            ' unchanged.
            If (Not IsNothing(Request("Pending"))) AndAlso Request("Pending").Trim = "P" Then
                _strCondition += " And Nvl(Testresult.Tsc_Entered,'N') = 'N' "
            End If

            If (Not IsNothing(Request("Policy"))) AndAlso Request("Policy").Trim.Length > 0 Then
                _strCondition += " And Patinsurance.Ins_Policyno = '" & Request("Policy").Trim.Replace("'", "''") & "' "
            End If

            ' VV and VI match the patient-type code on the test exactly. IP and OP repeat the OPIP
            ' rule, and any other value adds nothing.
            If (Not IsNothing(Request("PatCat"))) AndAlso Request("PatCat").Trim.Length > 0 Then
                If Request("PatCat").Trim = "VV" Then
                    _strCondition += " And Testresult.Ttc_Pttype = 'VV' "
                ElseIf Request("PatCat").Trim = "VI" Then
                    _strCondition += " And Testresult.Ttc_Pttype = 'VI' "
                ElseIf Request("PatCat").Trim = "IP" Then
                    _strCondition += " And Billmast.Bmc_Ipop <> 'O' "
                ElseIf Request("PatCat").Trim = "OP" Then
                    _strCondition += " And Billmast.Bmc_Ipop ='O' "
                End If
            End If

            ' Only "Y" adds the high-priority clause; the stored code for high priority is 'H'.
            If (Not IsNothing(Request("Emergency"))) AndAlso Request("Emergency").Trim.Length > 0 Then
                If Request("Emergency").Trim = "Y" Then
                    _strCondition += " And Testresult.Tsc_Urgent = 'H' "
                End If
            End If

            ' Any non-blank Mech value, not just "Y", limits the list to machine results.
            If (Not IsNothing(Request("Mech"))) AndAlso Request("Mech").Trim.Length > 0 Then
                _strCondition += " And Testresult.Tsc_Machineresult = 'Y' "
            End If

            If (Not IsNothing(Request("Clinic"))) AndAlso Request("Clinic").Trim.Length > 0 Then
                _strCondition += " And Billmast.Mh_Code = '" & Request("Clinic").Replace("'", "''") & "' "
            End If
            ' The session's lab outlet is always added here, on top of the @lbcode parameter in
            ' the query. Because of this, the condition is never empty, and a missing LbCode
            ' throws into the Catch.
            _strCondition += " And Testresult.Laboutlet = '" & Session("LbCode").ToString.Trim & "' "
            ' The date filter applies only when both Fdate and Tdate are non-blank. Trim turns a
            ' missing value into "", so a missing value fails the length test instead of throwing.
            If Trim(Request("Fdate")).Length > 0 And Trim(Request("Tdate")).Length > 0 Then
                If (Not IsNothing(Request("Fdate"))) And (Not IsNothing(Request("Tdate"))) Then
                    ' A from-date that is not in dd/MM/yyyy, or names a day that does not exist,
                    ' falls back to fifteen days before now. An unparsable to-date falls back to
                    ' now.
                    If (ObjGenFn.ConvertToDate(Request("Fdate").Trim, _FromDate, "dd/MM/yyyy")) = False Then
                        _FromDate = DateTime.Now.AddDays(-15)
                    End If
                    If (ObjGenFn.ConvertToDate(Request("Tdate").Trim, _ToDate, "dd/MM/yyyy")) = False Then
                        _ToDate = DateTime.Now
                    End If
                End If
                ' The range runs from 00:00:00 on the from-date to 23:59:59 on the to-date, so
                ' both whole days are included. Invariant culture keeps the text in the form
                ' To_Date expects, whatever the server's culture.
                _strCondition += " And Billmast.Bmd_Date >= To_Date('" & _FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00' ,'dd/MM/yyyy hh24:mi:ss') "
                _strCondition += "And Billmast.Bmd_Date <= To_Date('" & _ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss ') "
            End If
            '''''Param
            Dim _LabParam As LABParameterSettingDTO = _LabResultBLL.GetLabParameter(Session("HoCode"), Session("LbCode"))
            ' This fetches the outlet's verified tests of the quoted groups for the session's
            ' hospital. The condition is trimmed, so it starts with "And".
            _SampleDT = _LabResultBLL.GetAddendumEntryData(PgCode, Session("LbCode"), Session("HoCode").ToString.Trim, "", "", "", _strCondition.Trim)
            ' This header defines thirteen columns; every data row below must emit the same
            ' thirteen cells in the same order.
            Str.AppendLine("<div id='DivDashBoardIP' class='LGShadow Heightclass' >")
            Str.AppendLine("<div id='DivInPatListPending' class='InnerHeight' style='max-height: 450px;overflow: auto;'>")
            Str.AppendLine("<table width='100%'  border='0' cellspacing='0' cellpadding='4' class='CommonTable' id='tblIpList' >")
            Str.AppendLine("<thead>")
            Str.AppendLine("<tr>")
            Str.AppendLine("<th align='center'>Sl#</th>")
            Str.AppendLine("<th>OP/IP</th>")
            Str.AppendLine("<th>Bill#</th>")
            Str.AppendLine("<th>Bill Date</th>")
            Str.AppendLine("<th>Patient ID</th>")
            Str.AppendLine("<th >Patient Name</th>")
            Str.AppendLine("<th >Sample #</th>")
            Str.AppendLine("<th>Main Procedure</th>")
            Str.AppendLine("<th>Test</th>")
            Str.AppendLine("<th>Result Type</th>")
            Str.AppendLine("<th>Clinic</th>")
            Str.AppendLine("<th>&nbsp;</th>")
            Str.AppendLine("<th>&nbsp;</th>")
            Str.AppendLine("</tr>")
            Str.AppendLine("</thead>")

            Str.AppendLine("<tbody>")
            ' These counters are filled while rows are rendered and are shown later in both the
            ' summary panel and the legend bar.
            Dim slno As Integer = 0
            Dim Vip As Integer = 0
            Dim VVip As Integer = 0
            Dim EmrgencyCount As Integer = 0
            Dim IPCount As Integer = 0
            Dim OPCount As Integer = 0
            Dim MechinecolCount As Integer = 0
            If _SampleDT.Rows.Count > 0 Then
                ' The active procedures are loaded once, and only when there are rows, so that
                ' each row's main-procedure name is looked up in memory.
                Dim dtProname As DataTable = _LabResultBLL.GetProcedure(Session("HoCode").ToString.Trim, " Pd.Pdc_Status = 'Y' ")
                For Each DR As DataRow In _SampleDT.Rows
                    slno = slno + 1
                    Dim proname As DataRow()
                    ' The list's own Pdc_Desc is that of the sub-test code, so the main
                    ' procedure's name comes from this lookup on Pd_Code instead. A blank Pd_Code
                    ' gives no match and leaves the cell empty.
                    If (DR("Pd_Code").ToString.Trim.Length > 0) Then
                        proname = dtProname.Select("[Pd_Code]='" & DR("Pd_Code").ToString.Trim & "'")
                    Else
                        proname = Nothing
                    End If
                    ' The outside-test remarks ride on the row as an encoded attribute so the page
                    ' script can show them.
                    Str.AppendLine("<tr class='btnresultEntry' data-remark='" & Server.HtmlEncode(DR("TESTOUTSIDEREMARKS").ToString) & "'>")
                    Str.AppendLine("<td>" & slno & "</td>")
                    ' Each row is counted as OP when Bmc_Ipop is "O" and as IP for any other
                    ' value, matching the OPIP filter above.
                    If DR("Bmc_Ipop") = "O" Then
                        OPCount = OPCount + 1
                        Str.AppendLine("<td><div  class='OP Legend '>OP</div></td>")
                    Else
                        IPCount = IPCount + 1
                        Str.AppendLine("<td><div  class='IP Legend '>IP</div></td>")
                    End If
                    Str.AppendLine("<td class='EnableSelection'>" & Server.HtmlEncode(DR("Bm_No").ToString) & "</td>")

                    Str.AppendLine("<td>" & CDate(DR("Bmd_Date")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                    Str.AppendLine("<td class='EnableSelection'>" & Server.HtmlEncode(DR("Pt_No").ToString) & "</td>")
                    '''Ptname-vip
                    Dim vvipType As String = ""
                    Dim PName1 As String = DR("Ptc_Name").ToString
                    Dim PName As String = DR("Ptc_Name").ToString
                    ' Names longer than 15 characters are cut to 15, trimmed and given "...". For
                    ' example, a 20-character name shows its first 15 characters plus "...", and
                    ' the full name stays in the title.
                    If (Len(PName.Trim) > 15) Then
                        PName = Microsoft.VisualBasic.Left(PName, 15).Trim + "..."
                    End If
                    Str.AppendLine("<td  class='EnableSelection'  title='" & Server.HtmlEncode(PName1) & "'>" & Server.HtmlEncode(PName.Trim) & "")
                    ' The VIP or VVIP icon is added, counted, and recorded in vvipType, which the
                    ' Result button later carries as data-ptType.
                    If (DR("Ttc_Pttype") = "VIP") Then
                        Vip = Vip + 1
                        Str.AppendLine("<img style='padding: 2px 4px;' src='../img/vip.png' alt='VIP' />")
                        vvipType = "VIP"
                    ElseIf (DR("Ttc_Pttype") = "VVIP") Then
                        VVip = VVip + 1
                        Str.AppendLine("<img style='padding: 2px 4px;' src='../img/vvip.png' alt='VVIP' />")
                        vvipType = "VVIP"
                    End If
                    If (Not IsDBNull(DR("Smc_Slno"))) Then
                        Str.AppendLine("<td  class='EnableSelection'>" & Server.HtmlEncode(DR("smc_slno").ToString) & "</td>")
                    Else
                        Str.AppendLine("<td></td>")
                    End If
                    ' PrName is declared outside the loop and also feeds the button's
                    ' data-namemainproc. It is reset to "" when there is no match, so a previous
                    ' row's name cannot carry over.
                    If (Not IsNothing(proname) AndAlso proname.Length > 0) Then
                        PrName = proname(0)("Pdc_Desc").ToString.Trim
                        If (Len(PrName.Trim) > 15) Then
                            PrName = Microsoft.VisualBasic.Left(PrName, 15).Trim + "..."
                        End If
                        Str.AppendLine("<td  title='" & Server.HtmlEncode(proname(0)("Pdc_Desc").ToString.Trim) & "'>" & Server.HtmlEncode(PrName) & "</td>")
                    Else
                        PrName = ""
                        Str.AppendLine("<td ></td>")
                    End If
                    Dim TestTrim As String = ""
                    ' The test name uses the same 15-character cut as the patient name, with the
                    ' full name kept in the title.
                    TestTrim = DR("Pdc_Desc").ToString.Trim
                    If (Len(TestTrim.Trim) > 15) Then
                        TestTrim = Microsoft.VisualBasic.Left(TestTrim, 15).Trim + "..."
                    End If
                    Str.AppendLine("<td  class='EnableSelection' title='" & Server.HtmlEncode(DR("PDC_DESC").ToString) & "'>" & Server.HtmlEncode(TestTrim) & "")

                    ' The MLC, insured and outside-test icons sit inside the test cell, which
                    ' closes only after them.
                    If (DR("Bmc_Mlc") = "Y") Then
                        Str.AppendLine("<img src='../Img/Mlc.png' style='float:right;padding: 2px 4px;'  title='MLC' />")
                    End If
                    If DR("Insured") = "Y" Then
                        Str.AppendLine("<img src='../Img/umbrella.png' style='float:right;'  title='Insured' />")
                    End If
                    If DR("Tsc_Testoutside") = "Y" Then
                        Str.AppendLine("<img src='../LabResult/Img/OutSideTest.png' style='float:right;' id='outSideTest'   /> <div id='Dialogdiv'  style='position: absolute; z-index: 1; padding: 0.3em; left: 851px; float: right; height: 86px; width: 11%; border: 2px solid rgb(255, 170, 127); display: none; background: rgb(255, 255, 255);'><label id='lblRemarkText'></label></div>")
                    End If
                    Str.AppendLine("</td>")

                    Dim ReportType As String = ""
                    Dim ResType As String = ""
                    ' A null report type stays "", which matches no case and leaves the label
                    ' blank. Any unlisted code does the same, while the raw code still goes into
                    ' the button's data-Type.
                    If Not IsDBNull(DR("Pdc_Reptype")) Then
                        ReportType = DR("Pdc_Reptype").ToString.Trim.ToUpper
                    End If
                    Select Case ReportType.Trim.ToUpper
                        Case "X"
                            ResType = "Fixed Head"
                        Case "I"
                            ResType = "Immunology"
                        Case "N"
                            ResType = "Normal Value"
                        Case "A"
                            ResType = "ABO Grouping"
                        Case "B"
                            ResType = "Blood Group"
                        Case "C"
                            ResType = "Serology"
                        Case "D"
                            ResType = "DC"
                        Case "F"
                            ResType = "Free Form"
                        Case "G"
                            ResType = "GTT"
                        Case "H"
                            ResType = "Histopathology"
                        Case "R"
                            ResType = "Formated Form"
                        Case "L"
                            ResType = "Culture"
                        Case "M"
                            ResType = "Microbiology"
                        Case "O"
                            ResType = "None"
                        Case "P"
                            ResType = "Microscopy"
                        Case "S"
                            ResType = "Stool"
                        Case "U"
                            ResType = "Urine Micro"
                        Case "Y"
                            ResType = "Type RH"
                        Case "E"
                            ResType = "Semen Analysis"
                        Case "T"
                            ResType = "Cytology"
                        Case "J"
                            ResType = "Cytology(Gynic)"
                        Case "K"
                            ResType = "Cytology(Non Gynic)"
                    End Select

                    Dim MechineResultCol As String = ""
                    ' Machine-result rows get a badge next to the result type and are counted for
                    ' the summary.
                    If (DR("Tsc_Machineresult") = "Y") Then
                        MechinecolCount = MechinecolCount + 1
                        MechineResultCol = "<div  title='Machine Result indication' style='background-color: rgb(92, 185, 242);    width: 25px;    padding-right: 0px;    border-radius: 3px;    border: 1px solid gray;height: 21px;float: right;margin-top: 1px;'><img src='Img/Mechine.png' style='float:right; width:88%;'  title='Machine Result indication' /></div>"
                    End If

                    Dim Infect As String = ""
                    ' VL marks a vulnerable patient and CN a contagious one; CN carries both
                    ' classes. The remarks icon is appended after either flag, or on its own when
                    ' there is no flag.
                    If (DR("InfectStatus") = "VL") Then
                        Infect = "<div class='InfectionFlag' ><img id='imgalert' class='Vulnerable'  src='../img/Diseases.png' alt='alert img' width='16px' >"
                    End If
                    If (DR("InfectStatus") = "CN") Then
                        Infect = "<div class='InfectionFlag'><img id='imgalert' class='Vulnerable Contagious' src='../img/Diseases.png' alt='alert img' width='16px'>"
                    End If
                    ' Bdc_Remarks and BillRemarks come from the same column, so the icon appears
                    ' exactly when there is a remark to carry in data-value.
                    If (DR("Bdc_Remarks").ToString <> "") Then
                        Infect &= "<img src='../img/remarks.png' id='imgRemarks' data-value='" + Server.HtmlEncode(DR("BillRemarks").ToString) + "' class='RemarksFlag' runat='server' style='float:right;' />"
                    End If
                    Str.AppendLine("<td>" & ResType & "" & MechineResultCol & "" & Infect & "</td>")
                    ' The clinic's alias is shown in the cell and its full description in the
                    ' title.
                    Str.AppendLine("<td title='" & Server.HtmlEncode(DR("Mhc_Desc").ToString.Trim) & "'>" & Server.HtmlEncode(DR("Mhc_Alias").ToString) & "</td>")
                    ' Urgent code 'H' adds the HP badge and is counted as High Priority.
                    If (DR("Tsc_Urgent") = "H") Then
                        EmrgencyCount = EmrgencyCount + 1
                        Str.AppendLine("   <td>       <div  class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
                        Str.AppendLine("     <b>HP</b></div></td>")
                    Else
                        Str.AppendLine("<td></td>")
                    End If

                    ' The button's id joins the bill serial and the sub-test code. Its data
                    ' attributes hand the bill, count, sample, procedure, group and report-type
                    ' keys to the page script that opens the result.
                    Str.AppendLine("<td><input type='Button' id='btnresultEntry_" & Server.HtmlEncode(DR("Bmc_Slno").ToString & DR("Tsc_Pdcodesub").ToString) & "' data-ptType='" & vvipType & "' data-PdCode='" & Server.HtmlEncode(DR("Pd_Code").ToString.Trim) & "' data-BmcSlno='" & Server.HtmlEncode(DR("Bmc_Slno").ToString.Trim) & "' data-SmcSlno='" & Server.HtmlEncode(DR("Smc_Slno").ToString) & "' data-nametest='" & Server.HtmlEncode(DR("Pdc_Desc").ToString.Trim) & "' data-namemainproc='" & Server.HtmlEncode(PrName) & "'  data-test='" & Server.HtmlEncode(DR("Tsc_Pdcodesub").ToString.Trim) & "' data-BmcCnt='" & Server.HtmlEncode(DR("Bmc_Cnt").ToString.Trim) & "' data-Type='" & Server.HtmlEncode(ReportType.Trim) & "' data-pgcode='" & Server.HtmlEncode(DR("Pg_Code").ToString.Trim) & "' class='NewButton' value='Result' style='margin-top: -1px;' /></td>")
                    Str.AppendLine("</tr>")
                Next
            End If
            ' A slno of 0 means the loop rendered no rows, so a single message row replaces the
            ' body.
            If slno = 0 Then
                Str.AppendLine("<tr>")
                Str.AppendLine("<td colspan='19' style='text-align:center'>No Results !</td>")
                Str.AppendLine("</tr>")
            End If
            Str.AppendLine("</tbody></table>")
            Str.AppendLine("    </div>")
            Str.AppendLine(" </div>")

            '' =============================Right Side
            Str.AppendLine(" <div id='DivRightSummary' class='LGShadow Heightclass' style='display:none;' >  ")
            ' The summary panel starts hidden, and its expand image toggles it. Each count block
            ' repeats one counter gathered in the row loop.
            Str.AppendLine("<div id='DivSummaryCap' style='width: 15px;'><img id='imgSummExpand' src='../img/Expand.png' alt='' style='top: 312px; position: absolute; left: -3px;' title='Show Summary [Alt + X]' accesskey='X'></div>")
            Str.AppendLine("  <img class='NewButton' id='btnRefresh' title='Refresh' src='../img/Refresh.png' style='vertical-align: middle;position: absolute; margin-left: 2%;margin-top: 1px;right:2px;'  /> " & vbTab & "<h1 style='margin-top: 0px;'>Summary Information</h1>     ")
            Str.AppendLine("      <!-- Summary Values and Notes -->       ")
            Str.AppendLine("  <div style='overflow:auto;' class='divSummaryInner'>")
            Str.AppendLine("     <div class='SummaryMain'>")
            Str.AppendLine("     <div id='DivOP1'  style='cursor: pointer;' class='SummaryMain'>")
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount OPS'>" & OPCount & "</div>")
            Str.AppendLine(" <div class='SummaryNote OPS'>OP Pending</div>  ")
            Str.AppendLine("     </div>")

            Str.AppendLine("     <div id='DivIP1'  style='cursor: pointer;' class='SummaryMain'>")
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount IPS'>" & IPCount & "</div>")
            Str.AppendLine(" <div class='SummaryNote IPS'>IP Pending</div>")
            Str.AppendLine("     </div>")

            'vvip
            Str.AppendLine("      <div id='DivVvip1'  style='cursor: pointer;' class='SummaryMain'>       ")
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount VVIPS'>" & VVip & "</div> ")
            Str.AppendLine(" <div class='SummaryNote VVIPS'>VVIP Result</div>")
            Str.AppendLine("     </div>  ")
            'vip
            Str.AppendLine("     <div id='DivVip1'  style='cursor: pointer;' class='SummaryMain'>")
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount VIPS'>" & Vip & "</div>")
            Str.AppendLine(" <div class='SummaryNote VIPS'>VIP Result</div>   ")
            Str.AppendLine("     </div> ")

            Str.AppendLine("     <div id='DivEmrgency1'  style='cursor: pointer;' class='SummaryMain'>")
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount EMRS'>" & EmrgencyCount & "</div>")
            Str.AppendLine(" <div class='SummaryNote EMRS'>High Priority</div>   ")
            Str.AppendLine("     </div> ")
            Str.AppendLine("     <div id='DivMechineResultCount'  style='cursor: pointer;' class='SummaryMain'>")
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount Mech Mechine'>" & MechinecolCount & "</div>")
            Str.AppendLine(" <div class='SummaryNote Mech Mechine'>Machine Result</div>   ")
            Str.AppendLine("     </div> ")

            Str.AppendLine("     <div class='SummaryMain'>")
            ' This total equals slno, because every fetched row is rendered and counted once.
            Str.AppendLine("     " & vbTab & "<div class='SummaryCount'>" & _SampleDT.Rows.Count & "</div>")
            Str.AppendLine(" <div class='SummaryNote'><b class='DocName'>Total Pending</b></div>  ")

            Str.AppendLine("     </div>")
            Str.AppendLine("     </div>")
            Str.AppendLine(" </div> ")

            '--------------------------End
            'Legend

            Str.AppendLine("<div id='DivLegendBar'>")
            ' The legend bar repeats the same counters next to each icon so they can be read
            ' without opening the summary.
            Str.AppendLine(" <div><img src='../Img/vip.png'  alt='VIP' title='VIP' /><span style='cursor: pointer;margin-top: -8px;margin-left: -3px;font-weight: bold;' class='Datacount'>" & Vip & "</span></div>")
            Str.AppendLine("  <div><img src='../Img/vvip.png' style='float: right;' alt='VVIP' title='VVIP' /><span style='cursor: pointer; pointer;margin-top: -8px;margin-left: 17px;font-weight: bold;' class='Datacount'>" & VVip & "</span></div>")
            Str.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>OP</span>    <div id='DivOP' class='OP Legend '>")
            Str.AppendLine("OP<span  ")
            Str.AppendLine("style='cursor: pointer;margin-top: -20px;margin-left: 5px;' class='Datacount'>" & OPCount & "</span></div></div>")
            Str.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>IP</span>     <div id='DivIP' style='    margin-left: 27px;    ' class='IP Legend '>")
            Str.AppendLine("IP<span  ")
            Str.AppendLine("style='cursor: pointer;margin-top: -11px;margin-left: 4px;' class='Datacount'>" & IPCount & "</span></div></div>")
            Str.AppendLine(" <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>High Priority</span>      <div id='DivEmrgency' class='Priority Legend ' title='High Priority Request' style='cursor: pointer;margin-top: 1px;margin-left: 17px;' >")
            Str.AppendLine("     <b>HP</b><span  ")
            Str.AppendLine("style='cursor: pointer;margin-top: -10px;margin-left: 1px;' class='Datacount'>" & EmrgencyCount & "</span></div></div>")
            Str.AppendLine("  <div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Machine</span>       <div id='DivMechineResult' class='Mech'  title='Machine Result indication' style=' cursor: pointer;margin-top: -2px;margin-left: 17px;width: 24px;padding-right: 4px;border-radius: 3px;border: 1px solid gray;' >")
            Str.AppendLine("     <img src='Img/Mechine.png' style='float:right;padding: 2px;width: 88%;'   /><span  ")
            Str.AppendLine("style='cursor: pointer;margin-top: -7px;margin-left: 21px;' class='Datacount'>" & MechinecolCount & "</span></div></div>")
            Str.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;'>MLC</span><img src='../Img/Mlc.png' style='float: right; margin-top: 2px;'  title='MLC' /></div><div>")
            Str.AppendLine("<div style='float: left;'><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -19px;'>Insured</span><img src='../Img/umbrella.png' style='float: left;MARGIN-LEFT: 17px;'  title='Insured indication' /></div>")
            Str.AppendLine("<div id='Div5'><div class='Status'>  Contagious</div>      <div style='float: right;margin-left: -3px;'>  <img id='img2' src='../img/Diseases.png' alt='alert img' class='Vulnerable Contagious'></div>  </div>")
            Str.AppendLine("  <div id='Div6'><div class='Status'>Vulnerable</div><div style='float: right;margin-left: -3px;'><img id='img3' src='../img/Diseases.png' alt='alert img' class='Vulnerable'></div> </div>")
            Str.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -4px;'>Donor</span><img style='float:right;background-color: rgba(4, 0, 25, 0.57);border-radius: 13px;height: 20px;width: 20px;' src='../LabResult/Img/DonorIndication.png'  title='Donor indication' /></div>")
            Str.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Outside Test</span><img src='../LabResult/Img/OutSideTest.png' style='float:right;' title='Outside Test Indication' /></div>")
            Str.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Partial Refund</span><img src='../LabResult/Img/PartialRefund.png' style='float:right;' title='Partial Refund Indication' /></div>")
            Str.AppendLine("<div><span style='padding: 6px;vertical-align: -webkit-baseline-middle;float: left;margin-right: -2px;'>Billing Remarks</span><img src='../Img/remarks.png' style='float:right;' title='Billing Remarks' /></div>")
            Str.AppendLine("</div>")
            ' All HTML is built first and written once. An exception anywhere above therefore
            ' sends only the failure message, never a partial list.
            Response.Write(Str.ToString())
        Catch Ex As Exception
            Dim objTextFile As New GenFunction()
            ' The log line names this method and the raw request URL. A ThreadAbortException
            ' raised by the session check is ignored by AddToLogFile and is not written.
            objTextFile.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, Ex, "", "")
            Response.Write("Failed To Load Addendum Entry Home! Please Check Error Log !")

        End Try
    End Sub
#End Region

End Class
