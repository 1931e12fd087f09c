Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class FrequencyBLL

        ''' <summary>The dosages (frequencies of the app), only the doctor's favourites when bFavourites.</summary>
        Public Function GetFrequencies(ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sSearchTerm As String, ByVal sRequestType As String, ByVal sMode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DS_CODE AS ""DS_CODE"", D.DSC_DESC AS ""DSC_DESC"", D.DSC_ALIAS AS ""DSC_ALIAS"", COALESCE(D.DSC_AUTOTIMECHANGE, 'N') AS ""AUTOTIMECHANGE"" " &
                                           "FROM DOSAGE D WHERE (COALESCE(@p0, '') = '' OR D.DSC_DESC ILIKE '%' || @p0 || '%' OR D.DSC_ALIAS ILIKE '%' || @p0 || '%') " &
                                           "AND (NOT @p1 OR EXISTS (SELECT 1 FROM MEDFAVOURITE F WHERE F.DO_CODE = @p2 AND F.DS_CODE = D.DS_CODE)) ORDER BY D.DSC_DESC",
                                           sSearchTerm & "", bFavourites, sDoctorCode & "")
        End Function

        ''' <summary>The first dose time of a frequency.</summary>
        Public Function GetFrequencyFirstDosetime(ByVal sFrequencyCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT T.FMN_TIME AS ""FMN_TIME"", F.FMC_DESC AS ""FMC_DESC"" FROM FREQUENCYTIME T JOIN FREQUENCY F ON F.FM_CODE = T.FM_CODE " &
                                           "WHERE T.FM_CODE = @p0 ORDER BY T.FMN_SLNO LIMIT 1", sFrequencyCode & "")
        End Function

    End Class

End Namespace
