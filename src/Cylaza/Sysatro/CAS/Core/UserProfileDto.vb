Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A row of USERS, as UserProfileBLL reads it.
    ''' </summary>
    Public Class UserProfileDto
        Public Property UserCode As String
        Public Property UserName As String
        Public Property UserRealName As String
        Public Property UserMobileNo As String
        Public Property UserEmail As String
        Public Property DoctorCode As String
        Public Property DefaultHospital As String
    End Class

End Namespace
