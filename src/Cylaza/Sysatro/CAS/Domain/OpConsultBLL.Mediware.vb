Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' MediwareAPI only makes an OpConsultBLL (in HospitalInformationIncReport) and calls none of
    ' its members.
    Partial Public Class OpConsultBLL
    End Class

End Namespace
