' Walks up to seven consecutive days from the requested date and collects a doctor's free internet
' tokens, with their times, across the doctor's sessions at one hospital. Each day is skipped or
' checked in turn: grace period, hospital holiday, then each session for consultation, leave,
' today's end time, remaining general and internet quota and non-consulting weekday, before its
' token numbers are walked and unbooked ones added. All days share one DoctorTokenTime. If the
' first day yields tokens, the scan stops there with bookingAvailable True. Otherwise each later
' day with tokens adds its date to availableDateList, and the result is returned without a token
' list.
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Scans up to seven days for free internet tokens of the doctor's sessions at one hospital,
        ''' as ChatbotAPI's does for one session, each token with its time (the session's start and
        ''' the token's place at SSN_DURATION minutes a token). userid is not used.
        ''' The scan starts at bookingdate (yyyy/MM/dd), or at today when that is empty or does not
        ''' parse. Grace-period days, hospital holidays, leave, non-consulting days and today's
        ''' ended sessions are skipped. Exceptions are logged and returned as an unsuccessful result
        ''' carrying the exception message.
        ''' </summary>
        Private Shared Function apptokentime_nextavailabledayview(ByVal bookingdate As String, ByVal hospitalcode As String, ByVal doctorcode As String, ByVal userid As String) As DoctorTokenTime

            Dim _genfun As New GenFunction()
            Dim _scheduleBll As New ScheduleBLL()
            Dim _appointment As New AppointmentBLL()
            Dim ddate As DateTime
            Dim dt, doctors, dthosholidays As New DataTable()
            Dim doctorList As New List(Of DoctorDto)()
            Dim _doctorBll As New DoctorBLL()
            Dim _appBlockBll As New AppBlockBLL()
            Dim appAvailable As Boolean = False
            Dim tablerec As DataTable
            Dim statuscheck As Boolean = True
            Dim sqlerr As New Text.StringBuilder
            Dim apptoken As Integer = 0

            Dim tokenstep As Integer
            Dim tokenstart As Integer = 1
            Dim tokenoffset As Integer = 0
            Dim tokenTotal As Integer = 27
            Dim tokenAvailable As Boolean = True
            Dim tokenaddLimit As Boolean = False
            Dim desctext As String = ""
            Dim toktime As DateTime
            ' Set once any token is found and never cleared, so it carries over from the day it
            ' was set into every later day's outcome check.
            Dim available As Boolean = False
            Dim session_inact As String
            Dim strsession As String = ""
            Dim tokenCount As Integer = 0
            Dim apptdetails As String = ""
            Dim sessdate As String = ""
            Dim nontokendate As String = ""
            Dim nonconsulting As String = ""
            ' The single result for the whole scan; tokens and available dates from every examined
            ' day are appended to its data lists, which this method uses without creating.
            Dim apptTimeToken As New DoctorTokenTime

            Dim pre_booking_days As Integer
            Dim maxdate As Date
            Dim bReturn As Boolean = False
            Dim nextavailable_token As String = ""
            Dim bSuccess As Boolean = False
            Dim strnextdate As String = ""
            Dim i As Integer = 0
            Dim avaldays As Boolean = False
            Dim avaltoken As Boolean = False
            Dim avaldate As Boolean = False
            Dim dceObjRecPermanentNon As DataRow
            Dim datePermanentNon As DateTime
            Dim datenum As Integer
            Try
                ' bookingdate is read as yyyy/MM/dd here; an empty or unparsable value starts the
                ' scan at today.
                If bookingdate = "" Then
                    ddate = DateTime.Today
                Else
                    If Not _genfun.ConvertToDate(bookingdate, ddate, "yyyy/MM/dd") Then
                        ddate = DateTime.Today
                    End If
                End If

                Dim dtmobparam As DataTable
                dtmobparam = New PortalUserBLL().GetMobPortalParameterforAPI()
                ' When no portal parameters come back, maxdate keeps its default minimum value, so
                ' the grace-day test below skips no day.
                If Not IsNothing(dtmobparam) Then
                    If dtmobparam.Rows.Count > 0 Then
                        pre_booking_days = CInt(dtmobparam.Rows(0)("PSN_APPGRACEDAY"))
                        ' The earliest bookable day. For example, with PSN_APPGRACEDAY 2, a
                        ' request for today starts checking two days later, and the skipped days
                        ' still count toward the seven.
                        maxdate = DateTime.Now.AddDays(pre_booking_days).Date

                    End If
                End If
                ' datenum is declared outside the loop so its value is still readable afterwards:
                ' 1 after the first-day exit, 8 after a full pass.
                For datenum = 1 To 7
                    avaldate = False
                    ' Every skip path advances ddate itself before Continue For, since the loop
                    ' counter alone does not move the date.
                    If ddate < maxdate Then
                        apptTimeToken.success = False
                        apptTimeToken.message = "Token not available "
                        ddate = ddate.AddDays(1)
                        Continue For
                    End If
                    Dim dtDoctorLeave As DataTable
                    dtDoctorLeave = New AppointmentBLL().GetDoctorsLeaveFortheDayForApi(doctorcode, ddate, hospitalcode.Trim())


                    tablerec = _appointment.GetAppointmentAsDtForApi(doctorcode, ddate, ddate, hospitalcode)
                    ' The holiday list is reloaded for each day even though it depends only on the
                    ' hospital.
                    Dim dthokholiday As DataTable = New AppointmentBLL().GetHospitalHolidays(hospitalcode.Trim())
                    Dim hol As Boolean = False
                    Dim holdes As String = ""
                    If (Not IsNothing(dthokholiday)) Then
                        If dthokholiday.Rows.Count > 0 Then
                            Dim dceObjHospitalHoliday As DataRow
                            For Each dceObjHospitalHoliday In dthokholiday.Rows
                                ' The holiday date goes through a dd/MM/yyyy string and back to
                                ' drop any time part, so it compares equal to the date-only ddate.
                                Dim datehol As String = _genfun.GetDateString(dceObjHospitalHoliday("hod_date"), "dd/MM/yyyy")
                                Dim datehostholiday As DateTime
                                _genfun.ConvertToDate(datehol, datehostholiday, "dd/MM/yyyy")
                                If ddate = datehostholiday Then
                                    hol = True
                                    holdes = If(Not (IsDBNull(dceObjHospitalHoliday("hoc_desc"))), dceObjHospitalHoliday("hoc_desc"), "")
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If hol = True Then
                        apptTimeToken.success = False
                        apptTimeToken.message = "hospital holiday-" & holdes.Trim
                        ddate = ddate.AddDays(1)
                        ' The holiday text is cleared before moving on, so a skipped holiday
                        ' leaves no message behind.
                        apptTimeToken.message = ""
                        Continue For
                    End If


                    doctors = New PortalUserBLL().GetDoctorSessions(doctorcode, hospitalcode)



                    Dim dceObjRec As DataRow

                    Dim sesrows() As DataRow

                    ' Only sessions whose ssc_mhcode matches the trimmed hospital code are
                    ' considered; none at all ends the day with "Appointment booking not
                    ' available".
                    sesrows = doctors.Select("[ssc_mhcode]='" & hospitalcode.Trim() & "'")
                    If Not (IsNothing(sesrows)) Then
                        If sesrows.Count > 0 Then

                            For Each dceObjRec In sesrows
                                Dim toksessavail As String
                                ' avaltoken works as a per-session skip flag: set by no
                                ' consultation, leave on this session, or today's session having
                                ' ended, and cleared again at the skip.
                                If Not doctorhaveconsultation(doctorcode, ddate, hospitalcode, dceObjRec("cs_code")) Then
                                    avaltoken = True
                                End If
                                ' Leave rows count only when both the doctor code and this
                                ' session's cs_code match.
                                If dtDoctorLeave.Rows.Count > 0 And avaltoken = False Then
                                    Dim topicrowsleave() As DataRow = dtDoctorLeave.Select("[do_code]='" & doctorcode & "' and [cs_code]='" & dceObjRec("cs_code") & "'")
                                    If topicrowsleave.Count > 0 Then
                                        avaltoken = True
                                    End If
                                End If
                                Dim timecheck As DateTime
                                If Not IsDBNull(dceObjRec("csn_etime")) And ddate.Date = DateTime.Today And avaltoken = False Then
                                    ' Today's date and csn_etime are joined into one string and
                                    ' parsed as dd/MM/yyyy hh:mm:ss tt, so csn_etime must render
                                    ' in that time form; if parsing fails, the session is not
                                    ' skipped for having ended.
                                    If _genfun.ConvertToDate(_genfun.GetDateString(DateTime.Today, "dd/MM/yyyy") + " " & dceObjRec("csn_etime"), timecheck, "dd/MM/yyyy hh:mm:ss tt") Then

                                        If timecheck < DateTime.Now Then
                                            avaltoken = True
                                        End If
                                    End If

                                End If
                                If avaltoken = True Then
                                    avaltoken = False
                                    Continue For
                                Else
                                    tokenCount = New PortalUserBLL().GetAppointmentCountForToken(dceObjRec("cs_code"), ddate, doctorcode)


                                    Dim datetoken As String = (ddate).ToString("ddd", System.Globalization.CultureInfo.InvariantCulture).ToUpper()

                                    ' These are Object values with DBNull turned into 0, so the
                                    ' comparisons and arithmetic below resolve at run time.
                                    Dim ssn_gentok As Object = IIf(IsDBNull(dceObjRec("total")), 0, dceObjRec("total"))
                                    Dim ssn_toklimit As Object = IIf(IsDBNull(dceObjRec("ssn_inettoken")), 0, dceObjRec("ssn_inettoken"))
                                    Dim ssn_tokstep As Object = IIf(IsDBNull(dceObjRec("ssn_advstep")), 0, dceObjRec("ssn_advstep"))
                                    Dim ssn_tokstart As Object = IIf(IsDBNull(dceObjRec("ssn_inetstart")), 0, dceObjRec("ssn_inetstart"))
                                    ' Keeps the unadjusted internet token limit for the quota
                                    ' check, because ssn_toklimit is reworked below into the last
                                    ' token number.
                                    Dim ssn_tok As Object = ssn_toklimit
                                    Dim total As Integer = New PortalUserBLL().GetPortalAppointmentCount_Token(ddate, dceObjRec("cs_code"), hospitalcode, doctorcode, "DM")
                                    ' ssn_toklimit becomes the highest token number the walk may
                                    ' reach. With start 1, step 2 and limit 5, it is 1 + (5*2 - 1)
                                    ' = 10, so tokens 1, 3, 5, 7 and 9 are tried. With start 3,
                                    ' the same offset (3*2 - 1 = 5) is also added to tokenCount.
                                    If ssn_tokstart > 1 Then
                                        tokenCount = tokenCount + (ssn_tokstart * ssn_tokstep - 1)

                                        ssn_toklimit = ssn_toklimit + (ssn_tokstart * ssn_tokstep - 1)

                                    Else
                                        ssn_toklimit = ssn_tokstart + (ssn_toklimit * ssn_tokstep - 1)
                                    End If
                                    ' A session counts only while its booked count stays below the
                                    ' general token total from the "total" column.
                                    If tokenCount < ssn_gentok Then
                                        nonconsulting = If(IsDBNull(dceObjRec("DOC_NONCON")), "", dceObjRec("DOC_NONCON"))
                                        nonconsulting = StrConv(nonconsulting, vbUpperCase)

                                        ' DOC_NONCON is matched as text against the day's
                                        ' invariant three-letter name in upper case, for example
                                        ' "MON", so any listed day excludes the session.
                                        If nonconsulting.IndexOf(datetoken) >= 0 Then
                                            Continue For

                                        End If
                                        ' Internet tokens are offered only while portal bookings
                                        ' of type "DM" for this session and day are fewer than the
                                        ' internet limit.
                                        If ssn_tok > total Then

                                            Dim tokenfound As Boolean = False
                                            tokenstart = ssn_tokstart
                                            While tokenstart <= ssn_toklimit
                                                apptdetails = ""
                                                ' A token counts as taken when a non-cancelled
                                                ' appointment of this doctor and session carries
                                                ' that token number.
                                                apptdetails = "[apbk_doctorcode]='" & doctorcode & "' and  [apbk_appcancel]='N' and "
                                                apptdetails = apptdetails + " [APBK_SESSIONCODE]='" & dceObjRec("cs_code") & "' and [APBK_APPTOKEN]=" & tokenstart

                                                Dim apptTokenArray As DataRow() = tablerec.Select(apptdetails)
                                                Dim cnt As Integer = apptTokenArray.Count
                                                ' A taken token adds nothing; the walk just steps on
                                                ' to the next number.
                                                If cnt > 0 Then
                                                Else
                                                    Dim tokentime As New TokenTimeList()
                                                    tokentime.sessionCode = dceObjRec("cs_code")
                                                    tokentime.sessionName = dceObjRec("csc_desc")
                                                    tokentime.tokenNo = tokenstart
                                                    Dim duration As Integer = 0
                                                    Dim appStartTime As String = ""
                                                    If Not IsDBNull(dceObjRec("SSN_DURATION")) Then
                                                        duration = dceObjRec("SSN_DURATION")
                                                    Else
                                                        duration = 0
                                                    End If
                                                    If Not (IsDBNull(dceObjRec("CSN_STIME"))) Then
                                                        ' The start time is formatted and reparsed with
                                                        ' minutes precision, dropping any seconds before
                                                        ' token times are added.
                                                        appStartTime = _genfun.GetDateString(dceObjRec("CSN_STIME"), "dd/MM/yyyy hh:mm tt")
                                                    End If
                                                    Dim datestart As DateTime
                                                    _genfun.ConvertToDate(appStartTime, datestart, "dd/MM/yyyy hh:mm tt")
                                                    ' Token time = session start + (token - 1) *
                                                    ' SSN_DURATION. For example, 09:00 with 10 minutes
                                                    ' gives 09:30 for token 4; a missing duration gives
                                                    ' every token the start time.
                                                    tokentime.timeSlot = _genfun.GetDateString(datestart.AddMinutes((tokenstart - 1) * duration), "hh:mm tt")
                                                    tokentime.sessionStartTime = _genfun.GetDateString(datestart, "hh:mm tt")
                                                    If Not (IsDBNull(dceObjRec("CSN_ETIME"))) Then tokentime.sessionEndTime = _genfun.GetDateString(dceObjRec("CSN_ETIME"), "hh:mm tt")

                                                    If dceObjRec("DOC_TELECONSULT").ToString = "Y" Then
                                                        tokentime.teleConsultEnabled = True
                                                    Else
                                                        tokentime.teleConsultEnabled = False
                                                    End If


                                                    apptTimeToken.data.tokenList.Add(tokentime)
                                                    available = True
                                                    tokenfound = True
                                                End If
                                                tokenstart = tokenstart + ssn_tokstep

                                            End While
                                            ' Only days after the first are marked for the
                                            ' available-date list; first-day tokens are reported
                                            ' through tokenList instead.
                                            If datenum >= 2 And tokenfound = True Then
                                                avaldays = True
                                                avaldate = True
                                            End If

                                        End If
                                    End If

                                End If

                            Next
                            ' The date is recorded as dd-MM-yyyy, unlike the dd/MM/yyyy used in
                            ' requestedDate.
                            If datenum >= 2 And avaldate = True Then
                                Dim dateavail As New DateAvailability()
                                apptTimeToken.data.availableDateList.Add(ddate.ToString("dd-MM-yyyy"))
                                avaldate = False
                            End If

                            ' On the first day, a found token makes the result a direct booking:
                            ' bookingAvailable is True and the date list is dropped.
                            If available = True And datenum = 1 Then
                                apptTimeToken.success = True
                                apptTimeToken.data.bookingAvailable = True
                                apptTimeToken.data.doctorCode = doctorcode
                                apptTimeToken.data.hospitalCode = hospitalcode
                                apptTimeToken.data.requestedDate = _genfun.GetDateString(ddate, "dd/MM/yyyy")
                                apptTimeToken.data.currentTimestamp = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                apptTimeToken.errorinfo = Nothing
                                apptTimeToken.data.availableDateList = Nothing
                            ElseIf available = True And datenum >= 2 Then
                                apptTimeToken.success = True
                                apptTimeToken.data.bookingAvailable = False
                                apptTimeToken.data.requestedDate = bookingdate
                                apptTimeToken.data.currentTimestamp = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                apptTimeToken.errorinfo = Nothing
                                apptTimeToken.data.doctorCode = doctorcode
                                apptTimeToken.data.hospitalCode = hospitalcode

                            Else
                                apptTimeToken.success = False
                            End If
                        Else
                            apptTimeToken.success = False
                            apptTimeToken.message = "Appointment booking not available"
                        End If
                    End If
                    ' Days without success reset the message and move on to the next date.
                    If apptTimeToken.success = False Then
                        ddate = ddate.AddDays(1)
                        apptTimeToken.message = ""
                        Continue For
                    Else
                        ' The first day's success ends the scan at once, keeping its tokenList.
                        If apptTimeToken.success = True And datenum = 1 Then
                            Exit For
                        End If
                        ' Because datenum never exceeds 7 here, a later day's success keeps
                        ' scanning, so every remaining day with tokens can join availableDateList.
                        If apptTimeToken.success = True And (datenum <= 7) Then
                            ddate = ddate.AddDays(1)
                            apptTimeToken.message = ""
                            Continue For
                        Else
                            Exit For
                        End If

                    End If

                Next
                ' Code 107 is reported when no pass ended in success and no later day had free tokens.
                If apptTimeToken.success = False And avaldays = False Then
                    apptTimeToken.success = False
                    apptTimeToken.errorinfo.code = 107
                    apptTimeToken.errorinfo.message = "Appointment booking not available"
                End If
                ' Reached with datenum 8 after a full pass. When any later day had tokens, the
                ' answer lists dates only: tokenList is set to Nothing and requestedDate is the
                ' date after the last one scanned.
                If datenum >= 2 And avaldays = True Then
                    apptTimeToken.success = True
                    apptTimeToken.data.bookingAvailable = False
                    apptTimeToken.data.doctorCode = doctorcode
                    apptTimeToken.data.hospitalCode = hospitalcode
                    apptTimeToken.data.requestedDate = _genfun.GetDateString(ddate, "dd/MM/yyyy")
                    apptTimeToken.data.currentTimestamp = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                    apptTimeToken.errorinfo = Nothing
                    apptTimeToken.data.tokenList = Nothing
                    Return apptTimeToken

                End If
                Return apptTimeToken
            Catch ex As Exception
                ' The log line reads RawUrl from HttpContext.Current, so it relies on a context
                ' being set for the call.
                _genfun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                apptTimeToken.success = False
                apptTimeToken.message = "Internal server error."
                ' The caller gets a fixed message plus the raw exception text in errormessage.
                apptTimeToken.errormessage = ex.Message
                Return apptTimeToken
            End Try
        End Function

    End Class
End Namespace
