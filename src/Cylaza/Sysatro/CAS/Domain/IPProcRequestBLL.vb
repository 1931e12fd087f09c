Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The procedure (lab) requests of in-patients (PROCREQUEST, PR_NO) and their items (PROCREQUESTDETL).</summary>
    Partial Public Class IPProcRequestBLL

        ''' <summary>The requests of the patient on the IP number, latest first.</summary>
        Public Function GetMasterDataByPatientNoandId(ByVal sPatientId As String, ByVal sIpNo As String, ByVal sMode As String) As DataTable
            ' ROW_NUMBER uses the same ordering as the outer query, so Slno 1 is the newest
            ' request. Requests on the same date are ordered by higher PR_NO first. Cancelled
            ' requests are included, with PRC_CANCEL defaulting to 'N'.
            Return DataAccess.GetDataTable("SELECT ROW_NUMBER() OVER (ORDER BY R.PRD_DATE DESC, R.PR_NO DESC) AS ""Slno"", R.PR_NO AS ""ReqNo"", R.DO_CODE AS ""DoctorCode"", " &
                                           "D.DOC_NAME AS ""DoctorName"", to_char(R.PRD_DATE, 'DD/MM/YYYY HH12:MI AM') AS ""ProcedureDate"", R.LB_CODE AS ""OutletCode"", O.OUC_DESC AS ""OutletName"", " &
                                           "COALESCE(R.PRC_CANCEL, 'N') AS ""PRC_CANCEL"" FROM PROCREQUEST R LEFT JOIN DOCTOR D ON D.DO_CODE = R.DO_CODE LEFT JOIN OUTLET O ON O.OU_CODE = R.LB_CODE " &
                                           "WHERE R.PT_NO = @p0 AND R.IP_NO = @p1 ORDER BY R.PRD_DATE DESC, R.PR_NO DESC", sPatientId & "", sIpNo & "")
        End Function

        ''' <summary>The items of a request.</summary>
        Public Function GetAllDataByPatientNo(ByVal sReqNo As String) As DataTable
            ' PR_NO is compared as text so the string request number matches. Amount treats nulls
            ' as 0: Qty 2 at 150 gives 300, and a null quantity gives 0. Removed items are kept,
            ' with Removed = 1. Edited and Saved are fixed starting values for the client.
            Return DataAccess.GetDataTable("SELECT D.PRD_SLNO AS ""Slno"", D.PR_NO AS ""PR_SLNO"", D.PR_NO AS ""BMC_SLNO"", D.PD_CODE AS ""ProcedureCode"", P.PDC_DESC AS ""ProcedureName"", " &
                                           "P.PD_TYPE AS ""Proced"", P.PDC_REPORTTYPE AS ""ReportType"", D.PRN_QTY AS ""Qty"", COALESCE(D.PRN_UNITAMOUNT, 0) AS ""UnitAmount"", " &
                                           "COALESCE(D.PRN_QTY, 0) * COALESCE(D.PRN_UNITAMOUNT, 0) AS ""Amount"", D.PRC_REMARKS AS ""Remarks"", D.PRC_PRIORITY AS ""Priority"", D.PRC_PICKBY AS ""PickBy"", " &
                                           "C.PPC_CONTAINER AS ""PickContainer"", D.PPC_CODE AS ""PickContainerCode"", C.PPC_COLOR AS ""PickContainerColor"", to_char(D.PRD_PICKDATE, 'YYYY-MM-DD') AS ""PickDate"", " &
                                           "D.PRC_PICKTIME AS ""PickTime"", D.PRC_PICKTIME AS ""PickTimeCode"", COALESCE(D.PAC_MARK, 'N') AS ""PAC_MARK"", 0 AS ""Edited"", " &
                                           "CASE WHEN COALESCE(D.PRC_REMOVED, 'N') = 'Y' THEN 1 ELSE 0 END AS ""Removed"", 1 AS ""Saved"" FROM PROCREQUESTDETL D " &
                                           "LEFT JOIN PROCEDUREMAST P ON P.PD_CODE = D.PD_CODE LEFT JOIN PICKCONTAINER C ON C.PPC_CODE = D.PPC_CODE WHERE D.PR_NO::text = @p0 ORDER BY D.PRD_SLNO", sReqNo & "")
        End Function

        ''' <summary>
        ''' Saves a request: a new one when ProcedureNo (of the master, else of the first item that
        ''' names one, as an outside EMR (sFrom "CA") sends it) is empty, else the items of that request
        ''' change (removed ones cancelled, edited ones updated, new ones added); an item is the row
        ''' ItemSlno names, else the one of its procedure. sServiceNo gets the request's number.
        ''' </summary>
        Public Function SaveProcedureRequest(ByVal oMaster As ProcedureRequestDto, ByVal lstItems As List(Of ProcedureRequestDto), ByVal sFrom As String,
                                             ByRef sServiceNo As String, ByVal sUserCode As String) As Boolean
            ' The master's number wins; appending "" turns a null into "".
            Dim sGiven As String = oMaster.ProcedureNo & ""
            ' Otherwise the first non-empty item number is taken; with none, sGiven stays "".
            If sGiven = "" Then sGiven = lstItems.Select(Function(i) i.ProcedureNo).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s)) & ""
            ' Val reads leading digits only, so "" or non-numeric text gives 0, which means a new
            ' request, and "12A" gives 12.
            Dim iReqNo As Integer = CInt(Val(sGiven))
            If iReqNo = 0 Then
                ' No request header is created without items; sServiceNo is then left unchanged.
                If lstItems.Count = 0 Then Return False
                ' PRD_DATE comes from the database clock. The user falls back to sUserCode when
                ' the master's is empty, and sFrom is recorded in PRC_FROM.
                iReqNo = DataAccess.ExecuteScalar("INSERT INTO PROCREQUEST (IP_NO, PT_NO, DO_CODE, LB_CODE, BD_CODE, OU_CODE, US_CODE, MH_CODE, PRD_DATE, VSC_SLNO, PRC_FROM) " &
                                                  "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, now(), @p8, @p9) RETURNING PR_NO", oMaster.IpNo, oMaster.PatientNo, oMaster.DoctorCode,
                                                  oMaster.LabCode, oMaster.BedCode, oMaster.OuCode, If(oMaster.UserCode & "" = "", sUserCode, oMaster.UserCode), oMaster.MultiHospitalCode,
                                                  oMaster.VISIT_SLNO, sFrom)
            ElseIf DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PROCREQUEST WHERE PR_NO = @p0 AND COALESCE(IP_NO, '') = @p1", iReqNo, oMaster.IpNo & "") = 0 Then
                ' An existing number must belong to this IP number, with a null IP_NO compared as
                ' "". Otherwise nothing is changed and False is returned.
                Return False
            End If
            ' Set once the request exists or was created, before any item is written.
            sServiceNo = iReqNo.ToString()
            For Each o As ProcedureRequestDto In lstItems
                Dim values As Object() = {iReqNo, o.ProcCode, Val(o.Qty & ""), CDbl(o.UnitAmount), o.Remarks, o.Priority, o.PickUpBy, o.PPCCode,
                                          DateOrNull(o.PicupDate), o.PicupTimeCode, o.LabType, o.ItemSlno,
                                          If(o.CancelReason & "" <> "", o.CancelReason, oMaster.CancelReason)}
                ' COALESCE tries the exact PRD_SLNO first, then the lowest row of the same
                ' procedure on this request, and gives null when neither exists. For example,
                ' ItemSlno 0 with the procedure already on rows 4 and 7 picks row 4.
                Dim oRow As Object = DataAccess.ExecuteScalar("SELECT COALESCE((SELECT PRD_SLNO FROM PROCREQUESTDETL WHERE PR_NO = @p0 AND PRD_SLNO = @p11), " &
                                                              "(SELECT MIN(PRD_SLNO) FROM PROCREQUESTDETL WHERE PR_NO = @p0 AND PD_CODE = @p1))", values)
                ' Only items flagged saved that also matched a row are changed in place. An
                ' unsaved item goes to the insert branch even if its procedure is already on the
                ' request.
                If o.IsSaved AndAlso oRow IsNot Nothing AndAlso Not IsDBNull(oRow) Then
                    values(11) = oRow
                    If o.IsRemoved Then
                        DataAccess.ExecuteNonQuery("UPDATE PROCREQUESTDETL SET PRC_REMOVED = 'Y', PRC_CANCELREASON = @p12 WHERE PR_NO = @p0 AND PRD_SLNO = @p11", values)
                    ElseIf o.IsEdited Then
                        ' A saved item that is neither removed nor edited causes no write.
                        DataAccess.ExecuteNonQuery("UPDATE PROCREQUESTDETL SET PRN_QTY = @p2, PRN_UNITAMOUNT = @p3, PRC_REMARKS = @p4, PRC_PRIORITY = @p5, PRC_PICKBY = @p6, PPC_CODE = @p7, " &
                                                   "PRD_PICKDATE = @p8, PRC_PICKTIME = @p9 WHERE PR_NO = @p0 AND PRD_SLNO = @p11", values)
                    End If
                ElseIf Not o.IsRemoved Then
                    ' A new item flagged removed is never written. PRD_SLNO is not supplied, so
                    ' the database assigns it.
                    DataAccess.ExecuteNonQuery("INSERT INTO PROCREQUESTDETL (PR_NO, PD_CODE, PRN_QTY, PRN_UNITAMOUNT, PRC_REMARKS, PRC_PRIORITY, PRC_PICKBY, PPC_CODE, PRD_PICKDATE, PRC_PICKTIME, " &
                                               "PRC_LABTYPE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)", values)
                End If
            Next
            ' When no unremoved item is left, for new and existing requests alike, the whole
            ' request is flagged cancelled with the master's reason.
            If DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PROCREQUESTDETL WHERE PR_NO = @p0 AND COALESCE(PRC_REMOVED, 'N') = 'N'", iReqNo) = 0 Then
                DataAccess.ExecuteNonQuery("UPDATE PROCREQUEST SET PRC_CANCEL = 'Y', PRC_CANCELREASON = @p1 WHERE PR_NO = @p0", iReqNo, oMaster.CancelReason)
            End If
            Return True
        End Function

    End Class

End Namespace
