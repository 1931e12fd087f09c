Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class ReferenceBLL

        ''' <summary>
        ''' The requests of the type by one doctor to the other for the patient, the hospital and
        ''' the day that are not cancelled.
        ''' </summary>
        Public Function CheckDuplicateReference(ByVal sPtNo As String, ByVal sVisitType As String, ByVal sByDoCode As String, ByVal sToDoCode As String,
                                                ByVal sMhCode As String, ByVal dReqTo As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT VRN_SLNO AS ""VRN_SLNO"" FROM VISITREQUEST WHERE PT_NO = @p0 AND VRC_VISITTYPE = @p1 AND VRC_BYDOCODE = @p2 " &
                                           "AND VRC_TODOCODE = @p3 AND MH_CODE = @p4 AND VRD_TODATE::date = @p5::date AND COALESCE(VRC_CANCEL, 'N') <> 'Y'",
                                           sPtNo, sVisitType, sByDoCode, sToDoCode, sMhCode, dReqTo)
        End Function

        ''' <summary>
        ''' Saves the requests of the hospital; sMessage tells what was saved.
        ''' </summary>
        Public Function Save(ByVal oList As List(Of ReferenceDto), ByRef sMessage As String, ByVal sMhCode As String, ByVal oExtra As Object, ByVal sUserCode As String) As Boolean
            For Each o As ReferenceDto In oList
                DataAccess.ExecuteNonQuery("INSERT INTO VISITREQUEST (PT_NO, VRC_BYDOCODE, VRC_TODOCODE, IP_NO, VSC_SLNO, VRC_REMARKS, VRD_BYDATE, VRD_TODATE, " &
                                           "VRC_VISITTYPE, VRC_REQTYPE, VRC_EMERGENCY, VRC_TOHOSPITAL, MH_CODE, US_CODE) " &
                                           "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                                           o.PtNo, o.ReqByDoctorCode, o.ReqToDoctorCode, o.VisitRequestIpNo, o.VisitslNo, o.RemarksBy, o.VisiReqByDate, o.VisiReqToDate,
                                           o.VisitType, o.RequestType, If(o.EmergencyPatient, "Y", "N"), o.RequestToHospital, sMhCode, sUserCode)
            Next
            sMessage = oList.Count & " request(s) saved"
            Return True
        End Function

    End Class

End Namespace
