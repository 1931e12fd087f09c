Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class OpConsultBLL

        ''' <summary>
        ''' The patient's OP visits to the doctor on the day, not cancelled: VSC_SLNO, VSD_DATE.
        ''' </summary>
        Public Function GetVisitByDate(ByVal sPtNo As String, ByVal sDoCode As String, ByVal dVisit As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT M.VSC_SLNO AS ""VSC_SLNO"", M.VSD_DATE AS ""VSD_DATE"" FROM VISITMAST M JOIN VISITDETL D ON D.VSC_SLNO = M.VSC_SLNO " &
                                           "WHERE D.PT_NO = @p0 AND D.DO_CODE = @p1 AND M.VSD_DATE::date = @p2::date AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                                           "ORDER BY M.VSD_DATE DESC", sPtNo, sDoCode, dVisit)
        End Function

    End Class

End Namespace
