Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class AppointmentBLL

        ''' <summary>
        ''' The doctors with sessions or a schedule at the hospital, only sDoctorCode when given,
        ''' only of the speciality sSpecialityCode when given: DO_CODE, DOC_NAME, DOC_ALIAS,
        ''' SP_CODE, SPC_DESC.
        ''' </summary>
        Public Function GetDoctorListForAPI(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSpecialityCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.SP_CODE AS ""SP_CODE"", " &
                                           "S.SPC_DESC AS ""SPC_DESC"" FROM DOCTOR D LEFT JOIN SPECIALITY S ON S.SP_CODE = D.SP_CODE " &
                                           "WHERE (EXISTS (SELECT 1 FROM DOCTORSESSION T WHERE T.DO_CODE = D.DO_CODE AND T.MH_CODE = @p0) " &
                                           "OR EXISTS (SELECT 1 FROM DOCTORSCHEDULE T WHERE T.DO_CODE = D.DO_CODE AND T.MH_CODE = @p0)) " &
                                           "AND (@p1 = '' OR D.DO_CODE = @p1) AND (@p2 = '' OR D.SP_CODE = @p2) ORDER BY D.DOC_NAME, D.DO_CODE",
                                           (sHospitalCode & "").Trim, (sDoctorCode & "").Trim, (sSpecialityCode & "").Trim)
        End Function

        ''' <summary>
        ''' The doctor's leave at the hospital on the day: DO_CODE, CS_CODE (null for the whole
        ''' day), and the hours it covers, as GetDoctorsLeaveFortheDayForApi.
        ''' </summary>
        Public Function GetDoctorsLeaveFortheDay(ByVal sDoctorCode As String, ByVal dDate As Date, ByVal sHospitalCode As String) As DataTable
            Return GetDoctorsLeaveFortheDayForApi(sDoctorCode, dDate, sHospitalCode)
        End Function

        ''' <summary>
        ''' Saves the appointment as given and returns it with its ApBk_SLNO. The other arguments
        ''' (messages, a transaction, the caller) are not used.
        ''' </summary>
        Public Function Create(ByVal oApp As AppointmentDto, ByVal bSendSms As Boolean, ByVal bSendMail As Boolean, ByVal oTransaction As Object,
                               ByVal sArg5 As String, ByVal sArg6 As String) As AppointmentDto
            Dim oFrom As Object = If(oApp.ApBk_AppFrom = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppFrom)
            Dim oTo As Object = If(oApp.ApBk_AppTo = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppTo)
            Dim oDob As Object = If(oApp.AppBk_Dob = Date.MinValue, CObj(DBNull.Value), oApp.AppBk_Dob)
            oApp.ApBk_SLNO = CLng(DataAccess.ExecuteScalar("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_PTNO, APBK_PTNAME, APBK_PTMOBILE, APBK_PTEMAIL, " &
                "APBK_PTPHONE, APBK_PTADDRESS, APBK_PTSALUTATIONCODE, APBK_DOB, APBK_GENDER, APBK_APPMODE, APBK_SCHEDULESERIAL, APBK_SESSIONCODE, APBK_APPTOKEN, " &
                "APBK_APPFROM, APBK_APPTO, APBK_DOCTORCODE, APBK_APPHOSPITALCODE, APBK_LOCALHOSPITALCODE, APBK_APPARRIVALMARK, APBK_APPCANCEL, " &
                "APBK_APPCANCELREMARK, APBK_APPUSERCODE, APBK_APPSTANDBY, APBK_APPFROMMODULE, APBK_APPTELECONSULTATION, APBK_MEMBERSLNO) VALUES " &
                "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8::timestamp, @p9, @p10, @p11, @p12, @p13, @p14::timestamp, @p15::timestamp, @p16, @p17, @p18, " &
                "@p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26) RETURNING APBK_SLNO",
                oApp.ApBk_AppDate, oApp.ApBk_PtNo & "", oApp.ApBk_PtName & "", oApp.ApBk_PtMobile & "", oApp.ApBk_PtEmail & "", oApp.ApBk_PtPhone & "",
                oApp.ApBk_PtAddress & "", oApp.ApBk_PtSalutationCode & "", oDob, oApp.AppBk_Gender & "", oApp.ApBk_AppMode, oApp.ApBk_ScheduleSerial & "",
                oApp.ApBk_SessionCode & "", oApp.ApBk_AppToken, oFrom, oTo, oApp.ApBk_DoctorCode & "", oApp.ApBk_AppHospitalCode & "", oApp.ApBk_LocalHospitalCode & "",
                oApp.ApBk_AppArrivalMark & "", oApp.ApBk_AppCancel & "", oApp.ApBk_AppCancelRemark & "", oApp.ApBk_AppUserCode & "", oApp.ApBk_AppStandBy & "",
                oApp.ApBk_AppFromModule & "", oApp.ApBk_Appteleconsultation & "", oApp.MemberSlno & ""))
            Return oApp
        End Function

        ''' <summary>
        ''' The cancelled appointments (blocked ones too) at the hospital from dFrom to dTo, of the
        ''' doctors sDoctors (codes joined by commas; all when empty): ApBk_SLNO, ApBk_PtNo,
        ''' ApBk_PtName, ApBk_AppDate, ApBk_AppToken, Session, ApBk_SessionCode, DOC_NAME,
        ''' ApBk_DoctorCode, ApBk_PtMobile, ptc_lophone, ApBk_AppRemarks, ApBk_AppCreatedOn,
        ''' EditedBy (the user who cancelled it), EditDate (not kept: null), ApBk_AppCancelRemark,
        ''' ApBk_AppFromModule, ApBk_AppCancel.
        ''' </summary>
        Public Function GetCancelledAppointments(ByVal sHospitalCode As String, ByVal sDoctors As String, ByVal dFrom As Date, ByVal dTo As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_SLNO AS ""ApBk_SLNO"", A.APBK_PTNO AS ""ApBk_PtNo"", A.APBK_PTNAME AS ""ApBk_PtName"", " &
                "A.APBK_APPDATE AS ""ApBk_AppDate"", A.APBK_APPTOKEN AS ""ApBk_AppToken"", C.CSC_DESC AS ""Session"", A.APBK_SESSIONCODE AS ""ApBk_SessionCode"", " &
                "D.DOC_NAME AS ""DOC_NAME"", A.APBK_DOCTORCODE AS ""ApBk_DoctorCode"", A.APBK_PTMOBILE AS ""ApBk_PtMobile"", A.APBK_PTPHONE AS ""ptc_lophone"", " &
                "A.APBK_APPREMARKS AS ""ApBk_AppRemarks"", A.ADD_DATE AS ""ApBk_AppCreatedOn"", A.APBK_APPUSERCODE AS ""EditedBy"", NULL::timestamp AS ""EditDate"", " &
                "A.APBK_APPCANCELREMARK AS ""ApBk_AppCancelRemark"", A.APBK_APPFROMMODULE AS ""ApBk_AppFromModule"", A.APBK_APPCANCEL AS ""ApBk_AppCancel"" " &
                "FROM APPBOOKING A LEFT JOIN DOCTOR D ON D.DO_CODE = A.APBK_DOCTORCODE LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE " &
                "WHERE A.APBK_LOCALHOSPITALCODE = @p0 AND A.APBK_APPCANCEL = 'Y' AND A.APBK_APPDATE::date BETWEEN @p2::date AND @p3::date " &
                "AND (@p1 = '' OR A.APBK_DOCTORCODE = ANY (string_to_array(@p1, ','))) ORDER BY A.APBK_APPDATE, A.APBK_SLNO",
                sHospitalCode & "", (sDoctors & "").Replace(" ", ""), dFrom.Date, dTo.Date)
        End Function

        ''' <summary>
        ''' The appointments at the hospital made from the module sFromModule (the first two
        ''' letters of the API user's name) whose patient came for a visit to that doctor on that
        ''' day, the visits from dFrom to dTo: ApBk_PtNo, ApBk_PtName, VSD_DATE (dd/MM/yyyy),
        ''' ApBk_AppToken, CSC_ALIAS, DOC_NAME, ApBk_PtMobile, ptc_lophone, ApBk_AppRemarks.
        ''' </summary>
        Public Function GetVisitDetails(ByVal sHospitalCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sFromModule As String) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_PTNO AS ""ApBk_PtNo"", A.APBK_PTNAME AS ""ApBk_PtName"", to_char(M.VSD_DATE, 'DD/MM/YYYY') AS ""VSD_DATE"", " &
                "A.APBK_APPTOKEN AS ""ApBk_AppToken"", C.CSC_ALIAS AS ""CSC_ALIAS"", D.DOC_NAME AS ""DOC_NAME"", A.APBK_PTMOBILE AS ""ApBk_PtMobile"", " &
                "A.APBK_PTPHONE AS ""ptc_lophone"", A.APBK_APPREMARKS AS ""ApBk_AppRemarks"" FROM APPBOOKING A " &
                "JOIN VISITDETL V ON V.PT_NO = A.APBK_PTNO AND V.DO_CODE = A.APBK_DOCTORCODE " &
                "JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO AND M.VSD_DATE::date = A.APBK_APPDATE::date AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                "LEFT JOIN DOCTOR D ON D.DO_CODE = A.APBK_DOCTORCODE LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE " &
                "WHERE A.APBK_LOCALHOSPITALCODE = @p0 AND A.APBK_APPCANCEL = 'N' AND A.APBK_APPFROMMODULE = @p3 " &
                "AND M.VSD_DATE::date BETWEEN @p1::date AND @p2::date ORDER BY M.VSD_DATE, A.APBK_SLNO",
                sHospitalCode & "", dFrom.Date, dTo.Date, sFromModule & "")
        End Function

        ''' <summary>
        ''' The patient's booked appointments from today on: PTD_DATE (dd/MM/yyyy),
        ''' APPOINTMENTTIME (HH:mm, its time or its session's start), TOKEN, DOC_NAME.
        ''' </summary>
        Public Function GetFutureAppointment(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(A.APBK_APPDATE, 'DD/MM/YYYY') AS ""PTD_DATE"", " &
                "to_char(COALESCE(A.APBK_APPFROM, A.APBK_APPDATE::date + C.CSN_STIME), 'HH24:MI') AS ""APPOINTMENTTIME"", A.APBK_APPTOKEN AS ""TOKEN"", " &
                "D.DOC_NAME AS ""DOC_NAME"" FROM APPBOOKING A LEFT JOIN DOCTOR D ON D.DO_CODE = A.APBK_DOCTORCODE " &
                "LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE " &
                "WHERE A.APBK_PTNO = @p0 AND A.APBK_APPCANCEL = 'N' AND A.APBK_APPDATE::date >= current_date ORDER BY A.APBK_APPDATE, A.APBK_SLNO", sPatientNo & "")
        End Function

    End Class

End Namespace
