Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A hospital of the group where a patient has OP visits, and the URL of its DataService.
    ''' </summary>
    Partial Public Class HospWebServiceDto
        Public Property MhCode As String
        Public Property HospName As String
        Public Property ServiceUrl As String
        Public Property PatinetId As String
    End Class

End Namespace
