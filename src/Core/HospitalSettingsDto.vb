Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' The hospital's settings. The lists fetch them but read none of them yet, so it has no members.
    ''' </summary>
    Public Class HospitalSettingsDto
    End Class

End Namespace
