Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class SpecialCareInstructionsDto

        ''' <summary>
        ''' Cancel and IsSaved start False; the Strings, SccSlNo included, are Nothing until set, so
        ''' SccSlNo is Nothing on a new instance.
        ''' </summary>
        Public Property Cancel As Boolean
        Public Property DoCode As String
        Public Property IpNo As String
        Public Property IsSaved As Boolean
        Public Property MultiHospitalCode As String
        Public Property SccRemark As String
        Public Property SccSlNo As String
        Public Property ScnCode As String
        Public Property UserCode As String

    End Class

End Namespace
