Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IPConsultDto

        ''' <summary>
        ''' The strings start as Nothing, CurrentDateTime and VisitDate start at Date.MinValue, and
        ''' OpnKey starts at 0 until a caller sets them.
        ''' </summary>
        Public Property BedCode As String
        Public Property CurrentDateTime As Date
        Public Property CVSlno As String
        Public Property DoctorCode As String
        Public Property InsuranceNo As String
        Public Property IPOthrAdvice As String
        Public Property IPOthrDiagnosis As String
        Public Property IPOthrInvestigation As String
        ''' <summary>
        ''' OpnKey is a Long here, whereas IPPrescMedDto keeps its opnkey as a Double.
        ''' </summary>
        Public Property OpnKey As Long
        Public Property PatientNo As String
        Public Property TRSlno As String
        Public Property UserCode As String
        Public Property VisitDate As Date
        Public Property VisitSlNo As String

    End Class

End Namespace
