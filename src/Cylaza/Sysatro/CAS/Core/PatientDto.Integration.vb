Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class PatientDto
        Public Property PtNo As String = ""
        Public Property PtFullName As String = ""
        Public Property PtFirstName As String = ""
        Public Property SalutationCode As String = ""
        Public Property PtDOB As Date
        Public Property YearAge As Integer
        Public Property PtGender As String = ""
        Public Property PtNationality As String = ""
        Public Property mhcode As String = ""
        Public Property RefClinicMRNNo As String = ""
    End Class

End Namespace
