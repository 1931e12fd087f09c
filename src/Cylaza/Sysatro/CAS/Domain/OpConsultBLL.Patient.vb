Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' PatientAPI only declares one (PatientAPI.22.svc.vb, HospitalInformationIncReport) and calls
    ' none of its members; the class is the EmrAPI branch's.
    Partial Public Class OpConsultBLL
    End Class

End Namespace
