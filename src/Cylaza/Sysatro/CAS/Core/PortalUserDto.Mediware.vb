Namespace Global.Cylaza.Sysatro.CAS.Core

    ' The members MediwareAPI sets: the user's own patient number (PORTALUSER.PT_NO) and the
    ' contact details UpdateUserProfile writes.
    Partial Public Class PortalUserDto
        Public Property PatientNo As String = ""
        Public Property FamilyName As String = ""
        Public Property civilcardno As String = ""
        Public Property Doctor As String = ""
    End Class

End Namespace
