Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' An OP visit to save (VisitBLL.SaveVisit): the patient, doctor and hospital, when, the
    ''' appointment it comes from, the patient's scheme and insurance, and rpc_Cacr, whether he
    ''' pays cash (C) or on credit (R).
    ''' </summary>
    Partial Public Class VisitDto
        Inherits DTO

        Public Property VisitDate As Date
        Public Property PatientNo As String = ""
        Public Property DoctorCode As String = ""
        Public Property HospitalCode As String = ""
        Public Property App_BkSlno As Long
        Public Property rpc_Cacr As String = ""
        Public Property InsuranceNo As String = ""
        Public Property SchemeCode As String = ""
    End Class

End Namespace
