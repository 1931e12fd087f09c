Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class FrequencyBLL

        ''' <summary>The dosages (frequencies of the app), only the doctor's favourites when bFavourites.</summary>
        Public Function GetFrequencies(ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sSearchTerm As String, ByVal sRequestType As String, ByVal sMode As String) As DataTable
            ' DOSAGECOUNT falls back to the frequency's FMN_QTY when the dosage has no DSN_COUNT,
            ' and FIRSTDOSETIME is the time of the frequency's lowest FMN_SLNO, NULL when it has
            ' none. A search term of Nothing or "" matches every dosage, any other term a
            ' case-insensitive part of the description or alias. The favourites filter is the same
            ' MEDFAVOURITE test as the FAVOURITE column, so with bFavourites every row shows 'Y';
            ' DRRANK, DURATION, DURTYPE and DSC_ONETIMEONLY are fixed values.
            Return DataAccess.GetDataTable("SELECT D.DS_CODE AS ""DS_CODE"", D.DSC_DESC AS ""DSC_DESC"", D.DSC_ALIAS AS ""DSC_ALIAS"", COALESCE(D.DSC_AUTOTIMECHANGE, 'N') AS ""AUTOTIMECHANGE"", " &
                                           "COALESCE(D.DSN_COUNT, F.FMN_QTY) AS ""DOSAGECOUNT"", 0 AS ""DRRANK"", '' AS ""DURATION"", '' AS ""DURTYPE"", " &
                                           "CASE WHEN EXISTS (SELECT 1 FROM MEDFAVOURITE M WHERE M.DO_CODE = @p2 AND M.DS_CODE = D.DS_CODE) THEN 'Y' ELSE 'N' END AS ""FAVOURITE"", " &
                                           "(SELECT T.FMN_TIME FROM FREQUENCYTIME T WHERE T.FM_CODE = D.FM_CODE ORDER BY T.FMN_SLNO LIMIT 1) AS ""FIRSTDOSETIME"", D.FM_CODE AS ""FM_CODE"", " &
                                           "'N' AS ""DSC_ONETIMEONLY"", F.FMN_QTY AS ""QTY"" FROM DOSAGE D LEFT JOIN FREQUENCY F ON F.FM_CODE = D.FM_CODE " &
                                           "WHERE (COALESCE(@p0, '') = '' OR D.DSC_DESC ILIKE '%' || @p0 || '%' OR D.DSC_ALIAS ILIKE '%' || @p0 || '%') " &
                                           "AND (NOT @p1 OR EXISTS (SELECT 1 FROM MEDFAVOURITE M WHERE M.DO_CODE = @p2 AND M.DS_CODE = D.DS_CODE)) ORDER BY D.DSC_DESC",
                                           sSearchTerm & "", bFavourites, sDoctorCode & "")
        End Function

        ''' <summary>The first dose time of a frequency.</summary>
        Public Function GetFrequencyFirstDosetime(ByVal sFrequencyCode As String) As DataTable
            ' At most one row, the time with the lowest FMN_SLNO and the frequency's description;
            ' the inner join gives an empty table for a frequency with no times.
            Return DataAccess.GetDataTable("SELECT T.FMN_TIME AS ""FMN_TIME"", F.FMC_DESC AS ""FMC_DESC"" FROM FREQUENCYTIME T JOIN FREQUENCY F ON F.FM_CODE = T.FM_CODE " &
                                           "WHERE T.FM_CODE = @p0 ORDER BY T.FMN_SLNO LIMIT 1", sFrequencyCode & "")
        End Function

    End Class

End Namespace
