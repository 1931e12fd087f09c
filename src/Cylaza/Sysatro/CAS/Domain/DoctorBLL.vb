Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class DoctorBLL

        ''' <summary>
        ''' The doctor with his department: DO_CODE, DOC_NAME, DOC_ALIAS, DOC_QUAL, SP_CODE, DP_CODE,
        ''' DPC_DESC; no row for an unknown code.
        ''' </summary>
        Public Function GetDoctorInfo(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", " &
                                           "D.SP_CODE AS ""SP_CODE"", D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""DPC_DESC"" FROM DOCTOR D LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE " &
                                           "WHERE D.DO_CODE = @p0", sDoctorCode & "")
        End Function

    End Class

End Namespace
