Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class LabResultBLL

        ''' <summary>
        ''' The lab results of the patient (TESTRESULT), collected within the dates when they are
        ''' set: each test with its sample (BMC_SLNO), result, normal range, flags and group.
        ''' </summary>
        Public Function GetLabResults(ByVal sPatientId As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String,
                                      ByVal s5 As String, ByVal sAll As String, ByVal i1 As Integer, ByVal s6 As String, ByVal i2 As Integer, ByVal s7 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT T.BMD_COLL AS ""BMD_COLL"", T.BMC_SLNO AS ""BMC_SLNO"", T.PD_CODE AS ""PD_CODE"", COALESCE(P.PDC_DESC, T.PD_CODE) AS ""PDC_DESC"", T.TSC_RESULT AS ""TSC_RESULT"", " &
                                           "T.TSC_NORMAL AS ""TSC_NORMAL"", T.TSC_REMARKS AS ""TESTREMARKS"", T.TSC_ADVICE AS ""TSC_ADVICE"", COALESCE(T.TSC_ABNORMAL, 'N') AS ""TSC_ABNORMAL"", " &
                                           "COALESCE(T.TSC_PANIC, 'N') AS ""TSC_PANIC"", COALESCE(T.TSC_CHECKED, 'N') AS ""TSC_CHECKED"", COALESCE(T.TSC_RESULTHIDE, 'N') AS ""TSC_RESULTHIDE"", " &
                                           "T.TSC_UNITS AS ""TSC_UNITS"", T.TSC_MAINGROUP AS ""TESTMAINGROUPDESC"", T.TSC_GROUP AS ""PGC_DESC"" FROM TESTRESULT T LEFT JOIN PROCEDUREMAST P ON P.PD_CODE = T.PD_CODE " &
                                           "WHERE T.PT_NO = @p0 AND (@p1 = '0001-01-01'::timestamp OR T.BMD_COLL >= @p1) AND (@p2 = '0001-01-01'::timestamp OR T.BMD_COLL < @p2 + INTERVAL '1 day') " &
                                           "ORDER BY T.BMD_COLL DESC, T.TS_SLNO", sPatientId & "", dFrom, dTo)
        End Function

    End Class

End Namespace
