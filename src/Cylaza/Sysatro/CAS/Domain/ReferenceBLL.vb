Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' References: requests that another doctor see the patient (VISITREQUEST): by and to doctor,
    ''' the date asked for, the visit type (VREQ_VISITTYPE) and what it is asked as (VREQ_REQTYPE).
    ''' </summary>
    Partial Public Class ReferenceBLL

        ''' <summary>The references of the patient (not cancelled), by or to the doctor and to the department when given.</summary>
        Friend Shared Function ReferenceItems(ByVal sPatientId As String, ByVal sDoctorCode As String, ByVal sDepartmentCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.VREQ_SLNO AS ""VREQSLNO"", to_char(R.VREQ_TODATE, 'DD/MM/YYYY') AS ""vreqtodate"", T.DOC_NAME AS ""doctortoname"", B.DOC_NAME AS ""doctorbyname"", " &
                                           "R.VREQ_REMARKS AS ""visitremarks"", R.VREQ_REQTYPE AS ""reqtype"", R.VREQ_VISITTYPE AS ""visittype"", R.VREQ_VISITTYPE AS ""VISITTYPECODE"", " &
                                           "P.DPC_DESC AS ""docdeptdesc"", R.IP_NO AS ""IP_NO"" FROM VISITREQUEST R LEFT JOIN DOCTOR T ON T.DO_CODE = R.REQTO_DOCODE " &
                                           "LEFT JOIN DOCTOR B ON B.DO_CODE = R.REQBY_DOCODE LEFT JOIN DEPARTMENT P ON P.DP_CODE = T.DP_CODE " &
                                           "WHERE R.PT_NO = @p0 AND COALESCE(R.VREQ_CANCEL, 'N') = 'N' AND (COALESCE(@p1, '') = '' OR R.REQBY_DOCODE = @p1 OR R.REQTO_DOCODE = @p1) " &
                                           "AND (COALESCE(@p2, '') = '' OR T.DP_CODE = @p2) ORDER BY R.VREQ_TODATE DESC, R.VREQ_SLNO DESC", sPatientId & "", sDoctorCode & "", sDepartmentCode & "")
        End Function

        Public Function GetReferenceItems(ByVal sPatientId As String, ByVal sDoctorCode As String, ByVal oDate As Object, ByVal sDepartmentCode As String, ByVal s1 As String,
                                          ByVal s2 As String, ByVal s3 As String) As DataTable
            Return ReferenceItems(sPatientId, sDoctorCode, sDepartmentCode)
        End Function

        ''' <summary>Cancels the reference unless the patient was already seen on it; false when he was (or there is no such reference).</summary>
        Public Function ReferedPatientConsultedCancel(ByVal sPatientId As String, ByVal sRefSlNo As String, ByVal dToDate As Date, ByVal sVisitType As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE VISITREQUEST SET VREQ_CANCEL = 'Y' WHERE VREQ_SLNO::text = @p0 AND PT_NO = @p1 AND VREQ_VISITTYPE = @p2 " &
                                              "AND COALESCE(VREQ_CONSULTED, 'N') = 'N'", sRefSlNo & "", sPatientId & "", sVisitType & "") > 0
        End Function

        ''' <summary>Saves the references (changes the one sRefEditSlno names) of hospital s1 when they name none; sReferenceId gets the number of the last one.</summary>
        Public Function Save(ByVal lstReferences As List(Of ReferenceDto), ByRef sReferenceId As String, ByVal s1 As String, ByVal oConsult As OpConsultDto, ByVal sModule As String) As Boolean
            For Each o As ReferenceDto In lstReferences
                Dim values As Object() = {o.PtNo, o.VisitRequestIpNo, If(o.MultiHospitalCode & "" = "", s1, o.MultiHospitalCode), o.ReqByDoctorCode, o.ReqToDoctorCode, o.RemarksBy, o.VisiReqByDate, o.VisiReqToDate,
                                          o.VisitType, o.RequestType, o.ModuleCode, If(String.IsNullOrEmpty(o.VisitRequestCancel), "N", o.VisitRequestCancel), o.AutoVisitConversion,
                                          o.RequestToHospital, o.UserCode, o.VisitPresReqApprove, If(o.IsDonor, "Y", "N"), CInt(Val(o.sRefEditSlno & "")), o.VisitslNo, If(o.EmergencyPatient, "Y", "N")}
                If Val(o.sRefEditSlno & "") > 0 Then
                    DataAccess.ExecuteNonQuery("UPDATE VISITREQUEST SET REQTO_DOCODE = @p4, VREQ_REMARKS = @p5, VREQ_TODATE = @p7, VREQ_VISITTYPE = @p8, VREQ_REQTYPE = @p9, US_CODE = @p14 " &
                                               "WHERE VREQ_SLNO = @p17 AND PT_NO = @p0", values)
                    sReferenceId = o.sRefEditSlno
                Else
                    sReferenceId = DataAccess.ExecuteScalar("INSERT INTO VISITREQUEST (PT_NO, IP_NO, MH_CODE, REQBY_DOCODE, REQTO_DOCODE, VREQ_REMARKS, VREQ_BYDATE, VREQ_TODATE, VREQ_VISITTYPE, " &
                                                            "VREQ_REQTYPE, VREQ_MODULE, VREQ_CANCEL, VREQ_AUTOVISIT, VREQ_TOHOSPITAL, US_CODE, VREQ_APPROVE, VREQ_DONOR, VSC_SLNO, VREQ_EMERGENCY) VALUES (@p0, @p1, @p2, " &
                                                            "@p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p18, @p19) RETURNING VREQ_SLNO", values).ToString()
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' The requests of the type by one doctor to the other for the patient, the hospital and
        ''' the day that are not cancelled.
        ''' </summary>
        Public Function CheckDuplicateReference(ByVal sPtNo As String, ByVal sVisitType As String, ByVal sByDoCode As String, ByVal sToDoCode As String,
                                                ByVal sMhCode As String, ByVal dReqTo As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT VREQ_SLNO AS ""VREQ_SLNO"" FROM VISITREQUEST WHERE PT_NO = @p0 AND VREQ_VISITTYPE = @p1 AND REQBY_DOCODE = @p2 " &
                                           "AND REQTO_DOCODE = @p3 AND MH_CODE = @p4 AND VREQ_TODATE::date = @p5::date AND COALESCE(VREQ_CANCEL, 'N') <> 'Y'",
                                           sPtNo, sVisitType, sByDoCode, sToDoCode, sMhCode, dReqTo)
        End Function

    End Class

End Namespace
