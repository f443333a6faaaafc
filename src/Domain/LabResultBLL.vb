Imports Cylaza.Sysatro.CAS.Core

Namespace Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Reads the lab's result lists and look-ups. A procedure-group list (quoted codes such as 'A','B')
    ''' and a condition (SQL that starts with " and ...") come from the page and are spliced as they are;
    ''' every other value is a parameter. The string parameters that every caller passes empty are not used.
    ''' </summary>
    Public Class LabResultBLL

        ' The columns every test list reads, one row a test of a bill.
        Private Const TestListSql As String =
            "SELECT billmast.bmc_slno, billmast.bm_no, billmast.bmd_date, billmast.bmc_ipop, billmast.pt_no, billmast.ptc_name," &
            " patient.ptc_sex, billmast.ptn_yearage, billmast.ptn_monthage, billmast.ptn_dayage, doctor.doc_name," &
            " billmast.do_code, billmast.ip_no, testresult.ttc_pttype, billmast.bmc_donor, billmast.bmc_mlc," &
            " CASE WHEN patinsurance.ins_slno IS NULL THEN 'N' ELSE 'Y' END AS insured, patient.ptc_infectstatus AS infectstatus," &
            " COALESCE(billdetail.bdc_remarks, '') AS bdc_remarks, COALESCE(billdetail.bdc_remarks, '') AS billremarks," &
            " COALESCE(billdetail.bdn_refundamt, 0) AS bdn_refundamt, billmast.bmc_nsbed AS nsbed, testresult.smc_slno," &
            " elapse.actelapsetime, elapse.actelapsetime / 60 || ':' || LPAD((elapse.actelapsetime % 60)::text, 2, '0') AS elapsetime," &
            " procedures.pdn_duration, testresult.tsc_worklistno, testresult.pd_code, testresult.tsc_pdcodesub, procedures.pdc_desc," &
            " procedures.pdc_reptype, procedures.pdc_normtype, procedures.pdc_doubleverification, testresult.tsc_result, testresult.tsn_result," &
            " testresult.tsc_machineresult, testresult.tsc_urgent, testresult.tsc_testoutside, testresult.tsc_testoutside AS testoutside," &
            " testresult.tsc_testoutsideremarks AS testoutsideremarks, clinic.mhc_desc, clinic.mhc_alias, refhospital.rhc_desc," &
            " testresult.bmc_cnt, procedures.pg_code" &
            " FROM billmast JOIN testresult ON testresult.bmc_slno = billmast.bmc_slno" &
            " JOIN procedures ON procedures.pd_code = testresult.tsc_pdcodesub" &
            " JOIN patient ON patient.pt_no = billmast.pt_no" &
            " LEFT JOIN doctor ON doctor.do_code = billmast.do_code" &
            " LEFT JOIN clinic ON clinic.mh_code = billmast.mh_code" &
            " LEFT JOIN refhospital ON refhospital.rh_code = billmast.rh_code" &
            " LEFT JOIN patinsurance ON patinsurance.ins_slno = billmast.ins_slno" &
            " LEFT JOIN billdetail ON billdetail.bmc_slno = testresult.bmc_slno AND billdetail.bmc_cnt = testresult.bmc_cnt" &
            " CROSS JOIN LATERAL (SELECT FLOOR(EXTRACT(EPOCH FROM LOCALTIMESTAMP - testresult.tsd_sampledate) / 60)::int AS actelapsetime) elapse" &
            " WHERE testresult.laboutlet = @lbcode AND procedures.pg_code IN ("

        Private Const TestListOrder As String = " ORDER BY billmast.bmd_date, billmast.bm_no, testresult.bmc_cnt"

        Private Const RhCodeSql As String = " AND (@rhcode = '' OR billmast.rh_code = @rhcode)"

        ''' <summary>The procedure groups assigned to the user in the module.</summary>
        Public Function GetProcedureGroups(ByVal ModuleCode As String, ByVal UserCode As String) As DataTable
            Return GetDataTable("SELECT pg_code FROM userprocgroup WHERE module = @module AND us_code = @uscode ORDER BY pg_code",
                                "module", ModuleCode, "uscode", UserCode)
        End Function

        ''' <summary>The lab outlet's parameters; all "N" where the outlet has none.</summary>
        Public Function GetLabParameter(ByVal HoCode As String, ByVal LbCode As String) As LABParameterSettingDTO
            Dim dto As New LABParameterSettingDTO
            Dim dt As DataTable = GetDataTable("SELECT lpc_worklistrequired, lpc_diagnosticcenter, lpc_allowmachineresult FROM labparameter" &
                                               " WHERE ho_code = @hocode AND lb_code = @lbcode", "hocode", HoCode, "lbcode", LbCode)
            If dt.Rows.Count > 0 Then
                dto.WorkListRequired = dt.Rows(0)("lpc_worklistrequired").ToString
                dto.DiagnosticCenter = dt.Rows(0)("lpc_diagnosticcenter").ToString
                dto.AllowMechineResltForEntryUser = dt.Rows(0)("lpc_allowmachineresult").ToString
            End If
            Return dto
        End Function

        ''' <summary>The tests of the groups in the lab outlet of the hospital that are not yet verified; RhCode, where given, keeps that referring hospital's bills.</summary>
        Public Function GetTestResult(ByVal PgCode As String, ByVal LbCode As String, ByVal HoCode As String, ByVal Unused1 As String, ByVal Unused2 As String, ByVal Unused3 As String, ByVal Condition As String, ByVal RhCode As String) As DataTable
            Return GetDataTable(TestListSql & PgCode & ") AND billmast.ho_code = @hocode AND testresult.tsc_verified = 'N'" & RhCodeSql & " " & Condition & TestListOrder,
                                "lbcode", LbCode, "hocode", HoCode, "rhcode", RhCode)
        End Function

        ''' <summary>
        ''' The entered tests of the groups in the lab outlet that are not yet verified. Each flag, when set, keeps only
        ''' procedures needing double verification, provisional results or results with an addendum.
        ''' </summary>
        Public Function GetResultVerification(ByVal PgCode As String, ByVal LbCode As String, ByVal Condition As String, ByVal Unused1 As String, ByVal Unused2 As String, ByVal Unused3 As String, ByVal DoubleVerification As Boolean, ByVal ProvisionalResult As Boolean, ByVal Addendum As Boolean, ByVal RhCode As String) As DataTable
            Return GetDataTable(TestListSql & PgCode & ") AND NVL(testresult.tsc_entered, 'N') <> 'N' AND testresult.tsc_verified = 'N'" &
                                " AND (NOT @dblver OR procedures.pdc_doubleverification = 'Y') AND (NOT @provisional OR testresult.tsc_provisional = 'Y')" &
                                " AND (NOT @addendum OR testresult.tsc_addendum = 'Y')" & RhCodeSql & " " & Condition & TestListOrder,
                                "lbcode", LbCode, "dblver", DoubleVerification, "provisional", ProvisionalResult, "addendum", Addendum, "rhcode", RhCode)
        End Function

        ''' <summary>The verified tests of the groups in the lab outlet of the hospital.</summary>
        Public Function GetAddendumEntryData(ByVal PgCode As String, ByVal LbCode As String, ByVal HoCode As String, ByVal Unused1 As String, ByVal Unused2 As String, ByVal Unused3 As String, ByVal Condition As String) As DataTable
            Return GetDataTable(TestListSql & PgCode & ") AND billmast.ho_code = @hocode AND testresult.tsc_verified = 'Y' " & Condition & TestListOrder,
                                "lbcode", LbCode, "hocode", HoCode)
        End Function

        ''' <summary>The hospital's procedures that meet the condition (SQL on the alias PD).</summary>
        Public Function GetProcedure(ByVal HoCode As String, ByVal Condition As String) As DataTable
            Return GetDataTable("SELECT PD.pd_code, PD.pdc_desc FROM procedures PD WHERE PD.ho_code = @hocode AND " & Condition, "hocode", HoCode)
        End Function

        ''' <summary>Cultures whose description contains the text, ignoring case.</summary>
        Public Function GetCulture(ByVal SearchText As String) As DataTable
            Return GetGrowth("C", SearchText)
        End Function

        ''' <summary>Isolations whose description contains the text, ignoring case.</summary>
        Public Function GetIsolation(ByVal SearchText As String) As DataTable
            Return GetGrowth("I", SearchText)
        End Function

        Private Function GetGrowth(ByVal GrowthType As String, ByVal SearchText As String) As DataTable
            Return GetDataTable("SELECT gr_code, grc_desc FROM growth WHERE grc_type = @grtype AND STRPOS(UPPER(grc_desc), UPPER(@text)) > 0 ORDER BY grc_desc",
                                "grtype", GrowthType, "text", SearchText)
        End Function

        ''' <summary>The hospital's specimen types whose description contains the text, ignoring case; SmCode, where given, keeps that sample's types.</summary>
        Public Function GetSpecimenTypes(ByVal SearchText As String, ByVal HoCode As String, ByVal SmCode As String) As DataTable
            Return GetDataTable("SELECT st_code, stc_desc FROM specimentype WHERE ho_code = @hocode AND (COALESCE(@smcode, '') = '' OR sm_code = @smcode)" &
                                " AND STRPOS(UPPER(stc_desc), UPPER(@text)) > 0 ORDER BY stc_desc", "hocode", HoCode, "smcode", SmCode, "text", SearchText)
        End Function

        ''' <summary>Micro agents of the type (such as "AS", anatomical sites) whose description contains the text, ignoring case.</summary>
        Public Function GetMicroAgents(ByVal AgentType As String, ByVal SearchText As String) As DataTable
            Return GetDataTable("SELECT ma_code, mac_desc FROM microagent WHERE mac_type = @matype AND STRPOS(UPPER(mac_desc), UPPER(@text)) > 0 ORDER BY mac_desc",
                                "matype", AgentType, "text", SearchText)
        End Function

    End Class

End Namespace
