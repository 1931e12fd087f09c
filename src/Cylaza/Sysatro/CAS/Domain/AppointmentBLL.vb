Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class AppointmentBLL

        ''' <summary>
        ''' The doctor's appointments at the hospital from dFrom to dTo (blocked and cancelled ones
        ''' too; APBK_APPCANCEL tells them apart): APBK_SLNO, APBK_DOCTORCODE, APBK_SESSIONCODE,
        ''' APBK_APPTOKEN, APBK_APPCANCEL, ApBK_AppFrom, ApBK_AppTo, and apbk_appnfrom, apbk_appnto
        ''' (the times as HHmm numbers).
        ''' </summary>
        Public Function GetAppointmentAsDtForApi(ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT APBK_SLNO AS ""APBK_SLNO"", APBK_DOCTORCODE AS ""APBK_DOCTORCODE"", APBK_SESSIONCODE AS ""APBK_SESSIONCODE"", " &
                                           "APBK_APPTOKEN AS ""APBK_APPTOKEN"", APBK_APPCANCEL AS ""APBK_APPCANCEL"", APBK_APPFROM AS ""ApBK_AppFrom"", APBK_APPTO AS ""ApBK_AppTo"", " &
                                           "to_char(APBK_APPFROM, 'HH24MI')::int AS ""apbk_appnfrom"", to_char(APBK_APPTO, 'HH24MI')::int AS ""apbk_appnto"" FROM APPBOOKING " &
                                           "WHERE APBK_DOCTORCODE = @p0 AND APBK_LOCALHOSPITALCODE = @p3 AND APBK_APPDATE::date BETWEEN @p1::date AND @p2::date ORDER BY APBK_SLNO",
                                           sDoctorCode & "", dFrom.Date, dTo.Date, sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The doctor's leave at the hospital on the day: do_code, cs_code, and st_time, en_time
        ''' (the hours it covers as HHmm numbers: its session's, or the whole day).
        ''' </summary>
        Public Function GetDoctorsLeaveFortheDayForApi(ByVal sDoctorCode As String, ByVal dDate As Date, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT L.DO_CODE AS ""do_code"", L.CS_CODE AS ""cs_code"", COALESCE(to_char(C.CSN_STIME, 'HH24MI')::int, 0) AS ""st_time"", " &
                                           "COALESCE(to_char(C.CSN_ETIME, 'HH24MI')::int, 2359) AS ""en_time"" FROM DOCTORLEAVE L LEFT JOIN CONSULTSESSION C ON C.CS_CODE = L.CS_CODE " &
                                           "WHERE L.DO_CODE = @p0 AND L.MH_CODE = @p2 AND L.DLD_DATE::date = @p1::date",
                                           sDoctorCode & "", dDate.Date, sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The hospital's holidays: hod_date, hoc_desc.
        ''' </summary>
        Public Function GetHospitalHolidays(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT HOD_DATE AS ""hod_date"", HOC_DESC AS ""hoc_desc"" FROM HOLIDAY WHERE MH_CODE = @p0 ORDER BY HOD_DATE", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The consulting days of the doctor's session at the hospital (any of his sessions there
        ''' when sSessionCode is empty), or of his time schedule of that code: cs_code, doc_noncon
        ''' (the days he does not consult: "SUN,SAT"; for a schedule, the weekdays it is not on).
        ''' </summary>
        Public Function GetDocTokenSettings(ByVal sDoctorCode As String, ByVal sHospitalCode As String, ByVal sSessionCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT CS_CODE AS ""cs_code"", DOC_NONCON AS ""doc_noncon"" FROM DOCTORSESSION " &
                                           "WHERE DO_CODE = @p0 AND MH_CODE = @p1 AND (@p2 = '' OR CS_CODE = @p2) UNION ALL " &
                                           "SELECT S.SC_CODE, (SELECT string_agg(W.DAY, ',') FROM unnest(ARRAY['SUN','MON','TUE','WED','THU','FRI','SAT']) WITH ORDINALITY W(DAY, N) " &
                                           "WHERE W.N - 1 <> S.SCN_WEEKDAY) FROM DOCTORSCHEDULE S WHERE S.DO_CODE = @p0 AND S.MH_CODE = @p1 AND S.SC_CODE = @p2 ORDER BY 1",
                                           sDoctorCode & "", sHospitalCode & "", sSessionCode & "")
        End Function

        ''' <summary>
        ''' When the appointment was made: ADD_DATE.
        ''' </summary>
        Public Function GetSysDate(ByVal lBookingSlno As Long, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT ADD_DATE AS ""ADD_DATE"" FROM APPBOOKING WHERE APBK_SLNO = @p0 AND APBK_LOCALHOSPITALCODE = @p1",
                                           CInt(lBookingSlno), sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The appointment lBookingSlno at the hospital with its session's name, in the columns
        ''' its confirmation reads. TIMESLOT is its time in slot mode ("S"), its session's start in
        ''' token mode ("T"); RPC_SLNO its receipt once confirmed with payment; ApBk_CAppDate its
        ''' day as dd/MM/yyyy; PUN_SLNO the portal user it was booked for, DOC_NAME and SPC_DESC its
        ''' doctor and his speciality. sArg3 is not used by any caller (all pass "").
        ''' </summary>
        Public Function GetAppointmentInfo(ByVal lBookingSlno As Long, ByVal sHospitalCode As String, ByVal sArg3 As String, ByVal sMode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_SLNO AS ""ApBk_SLNO"", A.APBK_PTNO AS ""ApBk_PtNo"", A.APBK_PTNAME AS ""ApBk_PtName"", A.APBK_PTMOBILE AS ""ApBk_PtMobile"", " &
                                           "A.APBK_PTSALUTATIONCODE AS ""ApBk_PtSalutationCode"", A.APBK_APPDATE AS ""ApBk_AppDate"", to_char(A.APBK_APPDATE, 'DD/MM/YYYY') AS ""ApBk_CAppDate"", " &
                                           "A.APBK_DOCTORCODE AS ""ApBk_DoctorCode"", A.APBK_SESSIONCODE AS ""ApBk_SessionCode"", C.CSC_DESC AS ""CSC_DESC"", " &
                                           "A.APBK_APPTOKEN AS ""ApBk_AppToken"", A.APBK_APPFROM AS ""ApBk_AppFrom"", " &
                                           "CASE WHEN @p2 = 'T' THEN A.APBK_APPDATE::date + C.CSN_STIME ELSE A.APBK_APPFROM END AS ""TIMESLOT"", " &
                                           "A.RP_SLNO AS ""RPC_SLNO"", A.APBK_APPTELECONSULTATION AS ""ADC_TELECONSULT"", A.APBK_TELECONSULTID AS ""ADC_TELECONSULTID"", " &
                                           "A.PUN_SLNO AS ""PUN_SLNO"", D.DOC_NAME AS ""DOC_NAME"", S.SPC_DESC AS ""SPC_DESC"" " &
                                           "FROM APPBOOKING A LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE " &
                                           "LEFT JOIN DOCTOR D ON D.DO_CODE = A.APBK_DOCTORCODE LEFT JOIN SPECIALITY S ON S.SP_CODE = D.SP_CODE " &
                                           "WHERE A.APBK_SLNO = @p0 AND A.APBK_LOCALHOSPITALCODE = @p1", CInt(lBookingSlno), sHospitalCode & "", sMode & "")
        End Function

        ''' <summary>
        ''' The fees the patient pays for a consultation with oFee.Doctor on oFee.RequiredDate at
        ''' the patient's MultiHospitalCode, from the hospital's portal settings: RN the
        ''' registration fee (a new patient, or one whose registration ran out before that day;
        ''' when it is not due, fee 0 and no code), CN the consultation fee (the doctor's, else the
        ''' portal's), AD the advance; each a row TYP, PD_CODE, FEE, FeesColumn ("amount,discount %":
        ''' the patient's scheme discount on the consultation). Other fees of 0 give no row.
        ''' sCallFrom and sFeeType are not used.
        ''' </summary>
        Public Function GetFeesForPatient(ByVal oPatient As PatientDto, ByVal oFee As AppFeeCalcDTO, ByVal sCallFrom As String, ByVal sFeeType As String) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("TYP", GetType(String))
            dt.Columns.Add("PD_CODE", GetType(String))
            dt.Columns.Add("FEE", GetType(Decimal))
            dt.Columns.Add("FeesColumn", GetType(String))
            Dim dtSet As DataTable = DataAccess.GetDataTable("SELECT S.PSC_REGCODE, COALESCE(S.PSN_REGFEE, 0) AS PSN_REGFEE, S.PSC_CONCODE, " &
                                                             "COALESCE((SELECT D.DON_CONSULTFEE FROM DOCTOR D WHERE D.DO_CODE = @p1), S.PSN_CONFEE, 0) AS CONFEE, " &
                                                             "S.PSC_ADVCODE, COALESCE(S.PSN_ADVFEE, 0) AS PSN_ADVFEE, " &
                                                             "COALESCE((SELECT C.SCN_CONSDISCPER FROM SCHEME C WHERE C.SC_CODE = @p2), 0) AS DISCPER " &
                                                             "FROM PORTALSETTINGS S WHERE S.MH_CODE = @p0",
                                                             oPatient.MultiHospitalCode & "", oFee.Doctor & "", oPatient.SchemeCode & "")
            If dtSet.Rows.Count = 0 Then Return dt
            Dim r As DataRow = dtSet.Rows(0)
            If (oPatient.PtNo & "").Trim.Length = 0 OrElse oPatient.PtdRenewDate.Date < oFee.RequiredDate.Date Then
                If r("PSN_REGFEE") > 0 Then dt.Rows.Add("RN", r("PSC_REGCODE"), r("PSN_REGFEE"), r("PSN_REGFEE").ToString & ",0")
            Else
                dt.Rows.Add("RN", DBNull.Value, 0D, "0,0")
            End If
            If r("CONFEE") > 0 Then dt.Rows.Add("CN", r("PSC_CONCODE"), r("CONFEE"), r("CONFEE").ToString & "," & r("DISCPER").ToString)
            If r("PSN_ADVFEE") > 0 Then dt.Rows.Add("AD", r("PSC_ADVCODE"), r("PSN_ADVFEE"), r("PSN_ADVFEE").ToString & ",0")
            Return dt
        End Function

        ''' <summary>
        ''' The doctor's teleconsultation fee, less the scheme's discount: ConsultFee. No row when
        ''' he has none.
        ''' </summary>
        Public Function GetTeleconsultFeesForPatient(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSchemeCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DON_TELEFEE - D.DON_TELEFEE * COALESCE((SELECT C.SCN_CONSDISCPER FROM SCHEME C WHERE C.SC_CODE = @p1), 0) / 100 AS ""ConsultFee"" " &
                                           "FROM DOCTOR D WHERE D.DO_CODE = @p0 AND D.DON_TELEFEE IS NOT NULL", sDoctorCode & "", sSchemeCode & "")
        End Function

        ''' <summary>The appointments booked with the doctor between the dates (APPBOOKING), with the patient's details as booked.</summary>
        Public Function GetAppointmentDetails(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_SLNO AS ""APBK_SLNO"", A.APBK_PTNO AS ""APBK_PTNO"", A.APBK_PTNAME AS ""APBK_PTNAME"", A.APBK_PTMOBILE AS ""APBK_PTMOBILE"", " &
                                           "A.APBK_APPTOKEN AS ""APBK_APPTOKEN"", COALESCE(A.APBK_APPCANCEL, 'N') AS ""ApBk_AppCancel"", COALESCE(A.APBK_APPCONFIRM, 'N') AS ""ApBk_AppConfirm"", " &
                                           "COALESCE(P.PTN_YEARAGE, 0) AS ""YEARAGE"", COALESCE(P.PTN_MONTHAGE, 0) AS ""MONTHAGE"", COALESCE(P.PTN_DAYAGE, 0) AS ""DAYAGE"", P.PTC_SEX AS ""SEX"", P.PTC_NATIONALITY AS ""NATIONALITY"", " &
                                           "COALESCE(A.CSC_DESC, '') AS ""CSC_DESC"", COALESCE(A.APBK_STATUS, '') AS ""VSC_STATUS"" FROM APPBOOKING A LEFT JOIN PATIENT P ON P.PT_NO = A.APBK_PTNO " &
                                           "WHERE A.APBK_DOCTORCODE = @p0 AND (COALESCE(@p1, '') = '' OR A.APBK_APPHOSPITALCODE IS NULL OR A.APBK_APPHOSPITALCODE = @p1) AND A.APBK_APPDATE >= @p2 AND A.APBK_APPDATE < @p3 + INTERVAL '1 day' " &
                                           "ORDER BY A.APBK_APPTOKEN", sDoctorCode & "", sHospitalCode & "", dFrom.Date, dTo.Date)
        End Function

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
        ''' Saves the appointment as given (its PortalUserCode as PUN_SLNO) and returns it with its ApBk_SLNO; with
        ''' ApBk_SLNO 0, unsaved, when a booked appointment already holds its time or token (IsTaken). The other arguments
        ''' (messages, a transaction, the caller) are not used.
        ''' </summary>
        Public Function Create(ByVal oApp As AppointmentDto, ByVal bSendSms As Boolean, ByVal bSendMail As Boolean, ByVal oTransaction As Object,
                               ByVal sArg5 As String, ByVal sArg6 As String) As AppointmentDto
            If IsTaken(oApp) Then
                oApp.ApBk_SLNO = 0
                Return oApp
            End If
            Return Insert(oApp, oApp.PortalUserCode & "")
        End Function

        ''' <summary>
        ''' True when a booked appointment (APBK_APPCANCEL N) of the doctor at the hospital on the day already holds
        ''' the appointment's time, or, when it has none, its session's token.
        ''' </summary>
        Friend Shared Function IsTaken(ByVal oApp As AppointmentDto) As Boolean
            Dim oFrom As Object = If(oApp.ApBk_AppFrom = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppFrom)
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_DOCTORCODE = @p0 AND APBK_LOCALHOSPITALCODE = @p1 " &
                                                 "AND APBK_APPDATE::date = @p2::date AND APBK_APPCANCEL = 'N' AND " &
                                                 "(CASE WHEN @p3::timestamp IS NULL THEN APBK_SESSIONCODE = @p4 AND APBK_APPTOKEN = @p5 ELSE APBK_APPFROM = @p3::timestamp END)",
                                                 oApp.ApBk_DoctorCode & "", oApp.ApBk_LocalHospitalCode & "", oApp.ApBk_AppDate, oFrom,
                                                 oApp.ApBk_SessionCode & "", oApp.ApBk_AppToken)) > 0
        End Function

        ''' <summary>
        ''' Saves the appointment as given, with oPortalUser as PUN_SLNO (null when Nothing), and returns it with its ApBk_SLNO.
        ''' </summary>
        Friend Shared Function Insert(ByVal oApp As AppointmentDto, ByVal oPortalUser As Object) As AppointmentDto
            Dim oFrom As Object = If(oApp.ApBk_AppFrom = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppFrom)
            Dim oTo As Object = If(oApp.ApBk_AppTo = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppTo)
            Dim oDob As Object = If(oApp.AppBk_Dob = Date.MinValue, CObj(DBNull.Value), oApp.AppBk_Dob)
            oApp.ApBk_SLNO = CLng(DataAccess.ExecuteScalar("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_PTNO, APBK_PTNAME, APBK_PTMOBILE, APBK_PTEMAIL, " &
                "APBK_PTPHONE, APBK_PTADDRESS, APBK_PTSALUTATIONCODE, APBK_DOB, APBK_GENDER, APBK_APPMODE, APBK_SCHEDULESERIAL, APBK_SESSIONCODE, APBK_APPTOKEN, " &
                "APBK_APPFROM, APBK_APPTO, APBK_DOCTORCODE, APBK_APPHOSPITALCODE, APBK_LOCALHOSPITALCODE, APBK_APPARRIVALMARK, APBK_APPCANCEL, " &
                "APBK_APPCANCELREMARK, APBK_APPUSERCODE, APBK_APPSTANDBY, APBK_APPFROMMODULE, APBK_APPTELECONSULTATION, APBK_MEMBERSLNO, PUN_SLNO) VALUES " &
                "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8::timestamp, @p9, @p10, @p11, @p12, @p13, @p14::timestamp, @p15::timestamp, @p16, @p17, @p18, " &
                "@p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27) RETURNING APBK_SLNO",
                oApp.ApBk_AppDate, oApp.ApBk_PtNo & "", oApp.ApBk_PtName & "", oApp.ApBk_PtMobile & "", oApp.ApBk_PtEmail & "", oApp.ApBk_PtPhone & "",
                oApp.ApBk_PtAddress & "", oApp.ApBk_PtSalutationCode & "", oDob, oApp.AppBk_Gender & "", oApp.ApBk_AppMode, oApp.ApBk_ScheduleSerial & "",
                oApp.ApBk_SessionCode & "", oApp.ApBk_AppToken, oFrom, oTo, oApp.ApBk_DoctorCode & "", oApp.ApBk_AppHospitalCode & "", oApp.ApBk_LocalHospitalCode & "",
                oApp.ApBk_AppArrivalMark & "", oApp.ApBk_AppCancel & "", oApp.ApBk_AppCancelRemark & "", oApp.ApBk_AppUserCode & "", oApp.ApBk_AppStandBy & "",
                oApp.ApBk_AppFromModule & "", oApp.ApBk_Appteleconsultation & "", oApp.MemberSlno & "", oPortalUser))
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
        ''' letters of the API user's name) whose visit was saved (VISITMAST.APBK_SLNO), the
        ''' visits from dFrom to dTo: ApBk_PtNo, ApBk_PtName, VSD_DATE (dd/MM/yyyy),
        ''' ApBk_AppToken, CSC_ALIAS, DOC_NAME, ApBk_PtMobile, ptc_lophone, ApBk_AppRemarks.
        ''' </summary>
        Public Function GetVisitDetails(ByVal sHospitalCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sFromModule As String) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_PTNO AS ""ApBk_PtNo"", A.APBK_PTNAME AS ""ApBk_PtName"", to_char(M.VSD_DATE, 'DD/MM/YYYY') AS ""VSD_DATE"", " &
                "A.APBK_APPTOKEN AS ""ApBk_AppToken"", C.CSC_ALIAS AS ""CSC_ALIAS"", D.DOC_NAME AS ""DOC_NAME"", A.APBK_PTMOBILE AS ""ApBk_PtMobile"", " &
                "A.APBK_PTPHONE AS ""ptc_lophone"", A.APBK_APPREMARKS AS ""ApBk_AppRemarks"" FROM APPBOOKING A " &
                "JOIN VISITMAST M ON M.APBK_SLNO = A.APBK_SLNO AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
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
