Namespace Cylaza.Sysatro.CAS.Domain

    Public Class PatientBLL
        ''' <summary>The stored patient number for what was typed (trimmed, upper case); what was typed where none is stored.</summary>
        Public Function PatientNumberConvert(ByVal PatientNo As String) As String
            Dim typed As String = UCase(Trim(PatientNo))
            Dim dt As DataTable = GetDataTable("SELECT pt_no FROM patient WHERE UPPER(pt_no) = @ptno", "ptno", typed)
            Return If(dt.Rows.Count > 0, dt.Rows(0)("pt_no").ToString, typed)
        End Function
    End Class

End Namespace
