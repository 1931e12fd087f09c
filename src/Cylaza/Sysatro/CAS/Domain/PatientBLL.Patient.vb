Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientBLL

        ''' <summary>
        ''' A patient number as the hospital keeps it (PortalUserBLL.PatientNoConvert).
        ''' </summary>
        Public Function PatientNumberConvert(ByVal sPatientNo As String) As String
            Return New PortalUserBLL().PatientNoConvert(sPatientNo)
        End Function

    End Class

End Namespace
