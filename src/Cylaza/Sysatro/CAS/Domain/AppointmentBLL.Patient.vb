Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class AppointmentBLL

        ''' <summary>
        ''' The appointments that match the criteria (fields ApBk_SLNO, ApBk_LocalHospitalCode,
        ''' ApBk_PtNo, ApBk_DoctorCode, ApBk_AppDate). ApBk_AppCancel is "Y" for a cancelled (or
        ''' still blocked) one, "" for a live one.
        ''' </summary>
        Public Function Retrieve(ByVal oCriteria As Criteria) As List(Of AppointmentDto)
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"ApBk_SLNO", "APBK_SLNO::text"}, {"ApBk_LocalHospitalCode", "APBK_LOCALHOSPITALCODE"}, {"ApBk_PtNo", "APBK_PTNO"},
                {"ApBk_DoctorCode", "APBK_DOCTORCODE"}, {"ApBk_AppDate", "APBK_APPDATE"}}
            Dim values As New List(Of Object)
            Dim sSql As String = "SELECT * FROM APPBOOKING"
            If oCriteria IsNot Nothing AndAlso oCriteria.Conditions.Count > 0 Then
                For Each c As Criteria.Condition In oCriteria.Conditions
                    If c.Field.Equals("ApBk_SLNO", StringComparison.OrdinalIgnoreCase) Then c.Value = (c.Value & "").Trim
                Next
                sSql &= " WHERE " & HospitalBLL.CriteriaSql(oCriteria, columns, values)
            End If
            Dim lst As New List(Of AppointmentDto)
            For Each dr As DataRow In DataAccess.GetDataTable(sSql & " ORDER BY APBK_SLNO", values.ToArray).Rows
                Dim o As New AppointmentDto With {
                    .ApBk_SLNO = CLng(dr("APBK_SLNO")), .ApBk_AppDate = CDate(dr("APBK_APPDATE")), .ApBk_PtNo = dr("APBK_PTNO") & "",
                    .ApBk_PtName = dr("APBK_PTNAME") & "", .ApBk_PtMobile = dr("APBK_PTMOBILE") & "", .ApBk_PtEmail = dr("APBK_PTEMAIL") & "",
                    .ApBk_PtPhone = dr("APBK_PTPHONE") & "", .ApBk_PtAddress = dr("APBK_PTADDRESS") & "", .ApBk_PtSalutationCode = dr("APBK_PTSALUTATIONCODE") & "",
                    .AppBk_Gender = dr("APBK_GENDER") & "", .ApBk_DoctorCode = dr("APBK_DOCTORCODE") & "", .ApBk_SessionCode = dr("APBK_SESSIONCODE") & "",
                    .ApBk_ScheduleSerial = dr("APBK_SCHEDULESERIAL") & "", .ApBk_AppToken = If(IsDBNull(dr("APBK_APPTOKEN")), 0, CInt(dr("APBK_APPTOKEN"))),
                    .ApBk_AppMode = If(IsDBNull(dr("APBK_APPMODE")), 0, CInt(dr("APBK_APPMODE"))),
                    .ApBk_AppHospitalCode = dr("APBK_APPHOSPITALCODE") & "", .ApBk_LocalHospitalCode = dr("APBK_LOCALHOSPITALCODE") & "",
                    .ApBk_AppArrivalMark = dr("APBK_APPARRIVALMARK") & "", .ApBk_AppCancel = If((dr("APBK_APPCANCEL") & "") = "Y", "Y", ""),
                    .ApBk_AppCancelRemark = dr("APBK_APPCANCELREMARK") & "", .ApBk_AppUserCode = dr("APBK_APPUSERCODE") & "",
                    .ApBk_AppStandBy = dr("APBK_APPSTANDBY") & "", .ApBk_AppFromModule = dr("APBK_APPFROMMODULE") & "",
                    .ApBk_Appteleconsultation = dr("APBK_APPTELECONSULTATION") & "", .MemberSlno = dr("APBK_MEMBERSLNO") & "",
                    .MultiHospitalCode = dr("APBK_LOCALHOSPITALCODE") & ""}
                If Not IsDBNull(dr("APBK_DOB")) Then o.AppBk_Dob = CDate(dr("APBK_DOB"))
                If Not IsDBNull(dr("APBK_APPFROM")) Then o.ApBk_AppFrom = CDate(dr("APBK_APPFROM"))
                If Not IsDBNull(dr("APBK_APPTO")) Then o.ApBk_AppTo = CDate(dr("APBK_APPTO"))
                lst.Add(o)
            Next
            Return lst
        End Function

        ''' <summary>
        ''' Cancels the appointment oApp.ApBk_SLNO with its remark, by oApp.UserCode: True when it
        ''' was cancelled. sSendMessage is not used (no message is sent).
        ''' </summary>
        Public Function Cancel(ByVal oApp As AppointmentDto, ByVal sSendMessage As String) As Object
            Return DataAccess.ExecuteNonQuery("UPDATE APPBOOKING SET APBK_APPCANCEL = 'Y', APBK_APPCANCELREMARK = @p2, APBK_APPUSERCODE = COALESCE(NULLIF(@p3, ''), APBK_APPUSERCODE) " &
                                              "WHERE APBK_SLNO = @p0 AND APBK_LOCALHOSPITALCODE = @p1 AND APBK_APPCANCEL = 'N'",
                                              CInt(oApp.ApBk_SLNO), oApp.ApBk_LocalHospitalCode & "", oApp.ApBk_AppCancelRemark & "", oApp.UserCode & "") > 0
        End Function

    End Class

End Namespace
