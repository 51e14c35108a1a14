Imports Cylaza.Sysatro.CAS.Core

Namespace Cylaza.Sysatro.CAS.Domain

    Public Class SettingsBLL

        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Each call returns a new, empty HospitalSettingsDto, and no query is run.
            Return New HospitalSettingsDto
        End Function

    End Class

End Namespace
