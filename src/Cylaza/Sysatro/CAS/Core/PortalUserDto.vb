Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A portal user (PORTALUSER): PunCode his serial (PUN_SLNO), SubPatientNo the patient number
    ''' of a member being linked to him, IsNewPatient whether he has no patient number yet.
    ''' </summary>
    Partial Public Class PortalUserDto
        Inherits DTO

        Public Property PunCode As Long
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property DisplayName As String = ""
        Public Property EMail As String = ""
        Public Property Mobile As String = ""
        Public Property IsNewPatient As Boolean
        Public Property SubPatientNo As String = ""

        Public Property PatientNo As String = ""
        Public Property FamilyName As String = ""
        Public Property civilcardno As String = ""
        Public Property Doctor As String = ""

    End Class

End Namespace
