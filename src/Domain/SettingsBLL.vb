Imports Cylaza.Sysatro.CAS.Core

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class SettingsBLL
        ''' <summary>The hospital's settings; the lists read none of them yet.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Return New HospitalSettingsDto
        End Function
    End Class

End Namespace
