Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class IPMedicineRequestBLL

        ''' <summary>
        ''' Saves a drug request from sFrom (e.g. "CA", an outside EMR) for the hospital. Items that
        ''' name an existing request (ReqNo) change it: removed ones are cancelled with their reason,
        ''' saved and edited ones take the new quantity and priority, the others are added. Without
        ''' one, a new request is made. Returns the request's number.
        ''' </summary>
        Public Function SaveMedicineRequest(ByVal oRequest As IPMedicineRequestDto, ByVal oItems As List(Of IPMedicineRequestDto), ByVal sFrom As String, ByVal sMhCode As String) As String
            Dim sGiven As String = oItems.Select(Function(i) i.ReqNo).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s))
            Dim sReqNo As String = DataAccess.ExecuteScalar("SELECT MRC_REQNO FROM MEDREQUEST WHERE MRC_REQNO = @p0", sGiven & "") & ""
            If sReqNo = "" Then
                sReqNo = "MR" & (DataAccess.ExecuteScalar("SELECT nextval('MEDREQUEST_SEQ')") & "").PadLeft(8, "0"c)
                DataAccess.ExecuteNonQuery("INSERT INTO MEDREQUEST (MRC_REQNO, PT_NO, DO_CODE, VSC_SLNO, MH_CODE, PH_CODE, OU_CODE, MRC_FROM) " &
                                           "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", sReqNo, oRequest.PatientNo, oRequest.DoCode, oRequest.VSC_SLNO,
                                           sMhCode, oRequest.PhCode, oRequest.OUCode, sFrom)
            End If
            For Each oItem As IPMedicineRequestDto In oItems
                If oItem.IsRemoved Then
                    DataAccess.ExecuteNonQuery("UPDATE MEDREQUESTDETL SET MRC_CANCEL = 'Y', MRC_CANCELREASON = @p2 WHERE MRC_REQNO = @p0 AND MD_CODE = @p1",
                                               sReqNo, oItem.MedicineCode, oItem.CancelReason)
                ElseIf oItem.IsSaved AndAlso DataAccess.ExecuteScalar("SELECT COUNT(*) FROM MEDREQUESTDETL WHERE MRC_REQNO = @p0 AND MD_CODE = @p1", sReqNo, oItem.MedicineCode) > 0 Then
                    If oItem.IsEdited Then
                        DataAccess.ExecuteNonQuery("UPDATE MEDREQUESTDETL SET MRN_QTY = @p2, MRC_PRIORITY = @p3 WHERE MRC_REQNO = @p0 AND MD_CODE = @p1",
                                                   sReqNo, oItem.MedicineCode, oItem.Qty, oItem.PriorityStat)
                    End If
                Else
                    DataAccess.ExecuteNonQuery("INSERT INTO MEDREQUESTDETL (MRC_REQNO, MRN_SLNO, MD_CODE, MRN_QTY, MRC_PRIORITY) " &
                                               "VALUES (@p0, (SELECT COALESCE(MAX(MRN_SLNO), 0) + 1 FROM MEDREQUESTDETL WHERE MRC_REQNO = @p0), @p1, @p2, @p3)",
                                               sReqNo, oItem.MedicineCode, oItem.Qty, oItem.PriorityStat)
                End If
            Next
            Return sReqNo
        End Function

    End Class

End Namespace
