Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>Allergies of patients (PATIENTALLERGY): PAC_TYPE D to a drug, X other, empty as the user typed it.</summary>
    Partial Public Class AllergiesBLL

        ''' <summary>
        ''' Nothing for sPatientId or sType becomes "" through &amp; "", and sType "" matches rows
        ''' whose PAC_TYPE is null or empty because of the COALESCE.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal sPatientId As String, ByVal iMaxRows As Integer, ByVal sType As String) As DataTable
            ' The LEFT JOINs keep allergies with no generic or item, giving null names; rows come
            ' in PA_SLNO order, at most iMaxRows of them, and none when it is 0.
            Return DataAccess.GetDataTable("SELECT G.GNC_DESC AS ""GenericName"", I.ITC_DESC AS ""MedicineItem"", A.PAC_ALGYTYPE AS ""ALGYTYPE"", A.PAC_OTHER AS ""OTHERALLERGY"" " &
                                           "FROM PATIENTALLERGY A LEFT JOIN GENERIC G ON G.GN_CODE = A.GN_CODE LEFT JOIN ITEM I ON I.IT_CODE = A.IT_CODE " &
                                           "WHERE A.PT_NO = @p0 AND COALESCE(A.PAC_TYPE, '') = @p1 ORDER BY A.PA_SLNO LIMIT @p2", sPatientId & "", sType & "", iMaxRows)
        End Function

    End Class

End Namespace
