Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class DiagnosisBLL

        ''' <summary>Adds (Favourite true) or removes each ICD code from the doctor's favourites.</summary>
        Public Function SaveFavourite(ByVal lstDiagnosis As List(Of DiagnosisDto)) As Boolean
            ' Deleting before inserting leaves at most one favourite row per doctor, code and
            ' version from this method, so a code already marked stays single and a code with
            ' Favourite false is simply removed.
            For Each oDiag As DiagnosisDto In lstDiagnosis
                ' A Nothing version is sent as an empty string, matching the value the insert
                ' below stores.
                DataAccess.ExecuteNonQuery("DELETE FROM ICDFAVOURITE WHERE DO_CODE = @p0 AND IC_CODE = @p1 AND ICC_VERSION = @p2", oDiag.Do_Code, oDiag.ICD_Code, oDiag.ICD_Version & "")
                If oDiag.Favourite Then
                    DataAccess.ExecuteNonQuery("INSERT INTO ICDFAVOURITE (DO_CODE, IC_CODE, ICC_VERSION) VALUES (@p0, @p1, @p2)", oDiag.Do_Code, oDiag.ICD_Code, oDiag.ICD_Version & "")
                End If
            Next
            ' True comes back once every item has been handled.
            Return True
        End Function

    End Class

End Namespace
