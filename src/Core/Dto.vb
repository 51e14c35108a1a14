Namespace Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' The hospital's settings. The pages fetch it but read no member of it.
    ''' </summary>
    Public Class HospitalSettingsDto
    End Class

    ''' <summary>
    ''' A lab's parameters: "Y" or "N" for each, "N" where the lab has none.
    ''' </summary>
    Public Class LABParameterSettingDTO
        Public Property WorkListRequired As String = "N"
        Public Property AllowMechineResltForEntryUser As String = "N"
    End Class

End Namespace
