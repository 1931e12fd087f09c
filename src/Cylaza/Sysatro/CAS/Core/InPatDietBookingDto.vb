Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class InPatDietBookingDto

        ''' <summary>
        ''' AddDietTodaymast belongs to the booking and is separate from each item's AddDietToday;
        ''' both start False.
        ''' </summary>
        Public Property AddDietTodaymast As Boolean
        Public Property Bedcode As String
        ''' <summary>
        ''' The four Date properties read as Date.MinValue until set.
        ''' </summary>
        Public Property BookedDate As Date
        Public Property BookedToDate As Date
        Public Property DietBookSlNo As String
        ''' <summary>
        ''' DietList starts as an empty list of DietItem for each instance, so items can be added
        ''' without creating the list first.
        ''' </summary>
        Public Property DietList As New List(Of DietItem)
        Public Property DietRemarks As String
        Public Property DietType As String
        Public Property HospitalCode As String
        Public Property InPatNo As String
        Public Property NSEDDATE As Date
        Public Property OutLetCode As String
        Public Property PatientNo As String
        Public Property UserCode As String
        Public Property USEREDDATE As Date

    End Class

End Namespace
