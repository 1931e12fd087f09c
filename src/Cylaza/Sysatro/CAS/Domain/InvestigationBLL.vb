Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class InvestigationBLL

        ''' <summary>
        ''' sAction "0" adds the investigation (or, with sTemplate set, the template) to the
        ''' doctor's favourites, "1" removes it.
        ''' </summary>
        Public Function AddRemoveFavourites(ByVal sCode As String, ByVal sDoctorCode As String, ByVal sAction As String, ByVal sClientType As String, ByVal sTemplate As String) As Boolean
            ' "T" marks a template favourite whenever sTemplate is non-empty; its text is not
            ' stored, only the type.
            Dim sType As String = If(String.IsNullOrEmpty(sTemplate), "P", "T")
            ' The delete runs for every action first, so adding an existing favourite leaves a
            ' single row. Any sAction other than "0" acts as a removal.
            DataAccess.ExecuteNonQuery("DELETE FROM PROCFAVOURITE WHERE DO_CODE = @p0 AND PD_CODE = @p1 AND PFC_TYPE = @p2", sDoctorCode, sCode, sType)
            If sAction = "0" Then
                DataAccess.ExecuteNonQuery("INSERT INTO PROCFAVOURITE (DO_CODE, PD_CODE, PFC_TYPE) VALUES (@p0, @p1, @p2)", sDoctorCode, sCode, sType)
            End If
            ' True is returned whether or not any row was deleted or inserted.
            Return True
        End Function

        ''' <summary>The procedure with its own rate (PDN_RATE).</summary>
        Public Function CheckNNullPdCode(ByVal sProcedureCode As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PD_CODE AS ""PD_CODE"", PDN_RATE AS ""PDN_RATE"" FROM PROCEDUREMAST WHERE PD_CODE = @p0 AND PDN_RATE IS NOT NULL", sProcedureCode & "")
        End Function

    End Class

End Namespace
