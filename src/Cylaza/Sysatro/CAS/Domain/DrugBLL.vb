Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class DrugBLL

        ''' <summary>The dose times of a frequency, in order.</summary>
        Public Function GetDosageTimeSplit(ByVal sFrequencyCode As String) As DataTable
            ' The inner join on FREQUENCY means times whose code has no FREQUENCY row never come,
            ' so an unknown code gives an empty table. FMC_DESC repeats on every time row.
            Return DataAccess.GetDataTable("SELECT T.FM_CODE AS ""FM_CODE"", T.FMN_SLNO AS ""FMN_SLNO"", T.FMN_TIME AS ""FMN_TIME"", F.FMC_DESC AS ""FMC_DESC"" " &
                                           "FROM FREQUENCYTIME T JOIN FREQUENCY F ON F.FM_CODE = T.FM_CODE WHERE T.FM_CODE = @p0 ORDER BY T.FMN_SLNO", sFrequencyCode & "")
        End Function

    End Class

End Namespace
