Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class IPProcRequestBLL

        ''' <summary>
        ''' Saves a service request from sFrom (e.g. "CA", an outside EMR). Items that name an
        ''' existing request (ProcedureNo) change it: removed ones are cancelled with their reason,
        ''' saved and edited ones take the new quantity and priority, the others are added. Without
        ''' one, a new request is made. sServiceNo gets the request's number.
        ''' </summary>
        Public Function SaveProcedureRequest(ByVal oRequest As ProcedureRequestDto, ByVal oItems As List(Of ProcedureRequestDto), ByVal sFrom As String,
                                             ByRef sServiceNo As String, ByVal sUserCode As String) As Boolean
            Dim sGiven As String = oItems.Select(Function(i) i.ProcedureNo).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s))
            sServiceNo = DataAccess.ExecuteScalar("SELECT PRC_REQNO FROM PROCREQUEST WHERE PRC_REQNO = @p0", sGiven & "") & ""
            If sServiceNo = "" Then
                sServiceNo = "SR" & (DataAccess.ExecuteScalar("SELECT nextval('PROCREQUEST_SEQ')") & "").PadLeft(8, "0"c)
                DataAccess.ExecuteNonQuery("INSERT INTO PROCREQUEST (PRC_REQNO, PT_NO, IP_NO, DO_CODE, LAB_CODE, MH_CODE, VSC_SLNO, OU_CODE, PRC_FROM, US_CODE) " &
                                           "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", sServiceNo, oRequest.PatientNo, oRequest.IpNo,
                                           oRequest.DoctorCode, oRequest.LabCode, oRequest.MultiHospitalCode, oRequest.VISIT_SLNO, oRequest.OuCode, sFrom, sUserCode)
            End If
            For Each oItem As ProcedureRequestDto In oItems
                If oItem.IsRemoved Then
                    DataAccess.ExecuteNonQuery("UPDATE PROCREQUESTDETL SET PRC_CANCEL = 'Y', PRC_CANCELREASON = @p2 WHERE PRC_REQNO = @p0 AND PD_CODE = @p1",
                                               sServiceNo, oItem.ProcCode, oItem.CancelReason)
                ElseIf oItem.IsSaved AndAlso DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PROCREQUESTDETL WHERE PRC_REQNO = @p0 AND PD_CODE = @p1", sServiceNo, oItem.ProcCode) > 0 Then
                    If oItem.IsEdited Then
                        DataAccess.ExecuteNonQuery("UPDATE PROCREQUESTDETL SET PRN_QTY = @p2, PRC_PRIORITY = @p3 WHERE PRC_REQNO = @p0 AND PD_CODE = @p1",
                                                   sServiceNo, oItem.ProcCode, oItem.Qty, oItem.Priority)
                    End If
                Else
                    DataAccess.ExecuteNonQuery("INSERT INTO PROCREQUESTDETL (PRC_REQNO, PRN_SLNO, PD_CODE, PRN_QTY, PRC_PRIORITY) " &
                                               "VALUES (@p0, (SELECT COALESCE(MAX(PRN_SLNO), 0) + 1 FROM PROCREQUESTDETL WHERE PRC_REQNO = @p0), @p1, @p2, @p3)",
                                               sServiceNo, oItem.ProcCode, oItem.Qty, oItem.Priority)
                End If
            Next
            Return True
        End Function

    End Class

End Namespace
