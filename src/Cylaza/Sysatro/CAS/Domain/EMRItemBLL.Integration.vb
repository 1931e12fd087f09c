Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class EMRItemBLL

        ''' <summary>
        ''' Saves the items for the consultation's visit: those of each type given replace the
        ''' visit's earlier ones of that type. nMode is the caller's save mode.
        ''' </summary>
        Public Function Save(ByVal oItems As List(Of EMRItemDto), ByVal oConsult As OpConsultDto, ByVal nMode As Integer) As Boolean
            For Each sType As String In oItems.Select(Function(i) i.ItemType.ToString()).Distinct()
                DataAccess.ExecuteNonQuery("DELETE FROM EMRITEM WHERE VSC_SLNO = @p0 AND EMC_TYPE = @p1", oConsult.VisitSlNo, sType)
            Next
            Dim nSlno As Integer = 0
            For Each oItem As EMRItemDto In oItems
                nSlno += 1
                DataAccess.ExecuteNonQuery("INSERT INTO EMRITEM (VSC_SLNO, EMN_SLNO, PT_NO, DO_CODE, MH_CODE, EMD_VISITDATE, EMC_TYPE, EMC_DESC, EMC_REMARKS, EMC_FOLLOWUP) " &
                                           "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", oConsult.VisitSlNo, nSlno, oConsult.PatientNo, oConsult.DoctorCode,
                                           oConsult.MultiHospitalCode, oConsult.VisitDate, oItem.ItemType.ToString(), oItem.Description, oItem.Remarks, oConsult.FollowUpVisit)
            Next
            Return True
        End Function

    End Class

End Namespace
