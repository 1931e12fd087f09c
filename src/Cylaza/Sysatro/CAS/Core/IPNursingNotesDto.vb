Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IPNursingNotesDto

        ''' <summary>
        ''' EntryDate has no initial value and reads as Date.MinValue until set; the strings start
        ''' as Nothing.
        ''' </summary>
        Public Property EntryDate As Date
        ''' <summary>
        ''' IPNO and PatNumber are separate strings; filling one does not fill the other.
        ''' </summary>
        Public Property IPNO As String
        Public Property MultiHospitalCode As String
        Public Property NursingNote As String
        Public Property OuCode As String
        Public Property PatNumber As String
        Public Property PlanOfAction As String
        Public Property PrecAlert As String
        Public Property UserCode As String

    End Class

End Namespace
