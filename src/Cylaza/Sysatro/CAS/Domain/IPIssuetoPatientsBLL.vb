Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class IPIssuetoPatientsBLL

        ''' <summary>The insurance and scheme of the admission with how its co-pay is counted (INSURANCE.INC_COPERBASEDON).</summary>
        Public Function GetIsuranceDataDetails(ByVal sIpNo As String, ByVal sMode As String) As DataTable
            ' A missing insurance, scheme or co-pay basis is read as "" rather than null. The left
            ' join keeps an admission that has no INSURANCE row. An unknown IP number gives no
            ' row.
            Return DataAccess.GetDataTable("SELECT COALESCE(I.INS_SLNO, '') AS ""INS_SLNO"", COALESCE(I.SC_CODE, '') AS ""SC_CODE"", COALESCE(N.INC_COPERBASEDON, '') AS ""IP_COPERBASEDON"" " &
                                           "FROM IPADMISSION I LEFT JOIN INSURANCE N ON N.INS_SLNO = I.INS_SLNO WHERE I.IP_NO = @p0", sIpNo & "")
        End Function

    End Class

End Namespace
