Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A lab outlet's parameters, each "Y" or "N".
    ''' </summary>
    Public Class LABParameterSettingDTO
        Public Property WorkListRequired As String = "N"
        Public Property DiagnosticCenter As String = "N"
        Public Property AllowMechineResltForEntryUser As String = "N"
    End Class

End Namespace
