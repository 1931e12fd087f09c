Namespace Global.Cylaza.Sysatro.CAS.Core

    ' MediwareAPI only makes an OpConsultDto (in HospitalInformationIncReport) and reads none of
    ' its members.
    Partial Public Class OpConsultDto
    End Class

End Namespace
