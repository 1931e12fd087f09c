Namespace Global.Cylaza.Sysatro.CAS.Core

    ' PatientAPI only declares one (PatientAPI.22.svc.vb, HospitalInformationIncReport) and uses
    ' none of its members; the class is the EmrAPI branch's.
    Partial Public Class OpConsultDto
    End Class

End Namespace
