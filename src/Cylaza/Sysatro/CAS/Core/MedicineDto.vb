Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class MedicineDto

        ''' <summary>
        ''' Strings start as Nothing and Favourites as False; FrequencyCode is a Double that starts
        ''' at 0, whereas Dosage and Period are kept as text.
        ''' </summary>
        Public Property ConsultType As String
        Public Property DoctorCode As String
        Public Property Dosage As String
        Public Property Favourites As Boolean
        Public Property FrequencyCode As Double
        Public Property MedicineCode As String
        Public Property Period As String
        Public Property PeriodType As String
        Public Property Remarks As String
        Public Property RemarksCode As String
        Public Property UserCode As String

    End Class

End Namespace
