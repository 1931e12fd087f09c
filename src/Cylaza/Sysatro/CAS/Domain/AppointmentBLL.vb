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
        ''' day as dd/MM/yyyy. sArg3 is not used by any caller (all pass "").
        ''' </summary>
        Public Function GetAppointmentInfo(ByVal lBookingSlno As Long, ByVal sHospitalCode As String, ByVal sArg3 As String, ByVal sMode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_SLNO AS ""ApBk_SLNO"", A.APBK_PTNO AS ""ApBk_PtNo"", A.APBK_PTNAME AS ""ApBk_PtName"", A.APBK_PTMOBILE AS ""ApBk_PtMobile"", " &
                                           "A.APBK_PTSALUTATIONCODE AS ""ApBk_PtSalutationCode"", A.APBK_APPDATE AS ""ApBk_AppDate"", to_char(A.APBK_APPDATE, 'DD/MM/YYYY') AS ""ApBk_CAppDate"", " &
                                           "A.APBK_DOCTORCODE AS ""ApBk_DoctorCode"", A.APBK_SESSIONCODE AS ""ApBk_SessionCode"", C.CSC_DESC AS ""CSC_DESC"", " &
                                           "A.APBK_APPTOKEN AS ""ApBk_AppToken"", A.APBK_APPFROM AS ""ApBk_AppFrom"", " &
                                           "CASE WHEN @p2 = 'T' THEN A.APBK_APPDATE::date + C.CSN_STIME ELSE A.APBK_APPFROM END AS ""TIMESLOT"", " &
                                           "A.RP_SLNO AS ""RPC_SLNO"", A.APBK_APPTELECONSULTATION AS ""ADC_TELECONSULT"", A.APBK_TELECONSULTID AS ""ADC_TELECONSULTID"" " &
                                           "FROM APPBOOKING A LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE " &
                                           "WHERE A.APBK_SLNO = @p0 AND A.APBK_LOCALHOSPITALCODE = @p1", CInt(lBookingSlno), sHospitalCode & "", sMode & "")
        End Function

        ''' <summary>
        ''' The fees the patient pays for a consultation with oFee.Doctor on oFee.RequiredDate at
        ''' the patient's MultiHospitalCode, from the hospital's portal settings: RN the
        ''' registration fee (a new patient, or one whose registration ran out before that day),
        ''' CN the consultation fee (the doctor's, else the portal's), AD the advance; each a row
        ''' TYP, PD_CODE, FEE, FeesColumn ("amount,discount %": the patient's scheme discount on
        ''' the consultation). Fees of 0 give no row. sCallFrom and sFeeType are not used.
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

    End Class

End Namespace
