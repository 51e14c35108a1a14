Namespace Cylaza.Sysatro.CAS.Domain

    ' The work list constructs these business classes and calls no member of them.

    Public Class PatientFeedBackBLL
    End Class

    Public Class OutPatientBLL
    End Class

    Public Class AppointmentBLL
    End Class

    Public Class ReferenceBLL
    End Class

    Public Class InvestigationBLL
    End Class

    Public Class DoctorBLL
    End Class

End Namespace
