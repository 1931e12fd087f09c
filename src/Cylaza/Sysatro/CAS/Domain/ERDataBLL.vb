Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Where requests from an outside EMR are booked: the clinical outlet (OUTLET of type CL) and
    ''' the pharmacy (OUTLET of type PH).
    ''' </summary>
    Partial Public Class ERDataBLL

        ''' <summary>
        ''' The clinical outlet; "" when there is none.
        ''' </summary>
        Public Function GetClinicalOutlet() As String
            Return DataAccess.ExecuteScalar("SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'CL' ORDER BY OU_CODE LIMIT 1") & ""
        End Function

        ''' <summary>
        ''' The doctor's own pharmacy (DOCTOR.OU_CODE) when it is one of the hospital's, else the
        ''' hospital's first pharmacy; "" when the hospital has none.
        ''' </summary>
        Public Function GetClinicalPharmacy(ByVal sDoCode As String, ByVal sMhCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT O.OU_CODE FROM OUTLET O LEFT JOIN DOCTOR C ON C.DO_CODE = @p0 AND C.OU_CODE = O.OU_CODE " &
                                            "WHERE O.MH_CODE = @p1 AND O.OUC_TYPE = 'PH' ORDER BY C.DO_CODE IS NULL, O.OU_CODE LIMIT 1", sDoCode, sMhCode) & ""
        End Function

    End Class

End Namespace
