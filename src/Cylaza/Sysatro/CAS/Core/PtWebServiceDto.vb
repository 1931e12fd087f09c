Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' An OP visit (consultation) of a patient as another hospital of the group reads it.
    ''' </summary>
    Partial Public Class PtWebServiceDto
        Public Property PatinetId As String
        Public Property OpnKey As String
        Public Property VisitKey As String
        Public Property VisitDate As String
        Public Property JSVisitDate As String
        Public Property PrevVisitDate As String
        Public Property MhCode As String
        Public Property HosDesc As String
        Public Property DoCode As String
        Public Property DocName As String
        Public Property HospIp As String
    End Class

End Namespace
