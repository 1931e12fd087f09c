Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IPPrescriptionDto

        ''' <summary>
        ''' The medicines of one prescription travel in MedicineList, which starts as an empty list
        ''' for each instance; the other strings start as Nothing and RequestToPharmacy as False.
        ''' </summary>
        Public Property Docode As String
        Public Property MedicineList As New List(Of IPPrescMedDto)
        Public Property MhCode As String
        Public Property PatientNo As String
        Public Property PharmacyCode As String
        Public Property RequestPriority As String
        Public Property RequestToPharmacy As Boolean
        Public Property UserCode As String
        Public Property VisitNo As String

    End Class

End Namespace
