Imports Cylaza.Sysatro.API.Domain
Imports Cylaza.Sysatro.API.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.Hosting
Imports System.ServiceModel.Activation
Imports System.Globalization
Imports System.IO


Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI


        ''' <summary>
        ''' Searches forward from the requested date for up to seven passes, one calendar day per
        ''' pass, and fills a DoctorToken for the doctor at the hospital. If the first pass finds
        ''' open tokens, the result carries that day's token list for each session. If the first
        ''' pass fails, later passes that find tokens record their dates in availableDateList, and
        ''' the final result reports bookingAvailable False with no token list. Each pass skips days
        ''' before the grace cut-off, hospital holidays, non-consultation days, leave, and sessions
        ''' that have already ended today.
        ''' </summary>
        Private Shared Function apptoken_nextavailabledayview(ByVal bookingdate As String, ByVal hospitalcode As String, ByVal doctorcode As String) As DoctorToken

            Dim lsNextAvailableBookingDateString As String = ""
            Dim llsize As Integer = 0
            Dim arrLstNextAvailableBookingDates As New List(Of DoctorDto)
            Dim dtslot As New DataTable()
            Dim ldtAppcount As New DataTable()
            Dim lbldoc__Con As New DoctorBLL
            Dim lbAppBll As New AppointmentBLL
            Dim lbschBll As New ScheduleBLL
            Dim lbAppblokbll As New AppBlockBLL()
            Dim dtAppBlocking As New DataTable()
            Dim gen As New GenFunction()
            Dim sb As New System.Text.StringBuilder()
            Dim drAppBlock As DataRow()
            Dim dtSchedule As DataTable
            Dim drSchedule As DataRow()

            Dim drDoctorLeaveSchedule As DataRow()

            Dim drapcount As DataRow()

            Dim lscslott As TokenList

            Dim sbAppBlock As String
            Dim appblok As String = ""


            Dim bCont As Boolean = False

            Dim nextavilableday As String = ""
            Dim lbllord As String = ""
            Dim datestr As String
            Dim ldmxdate As Date
            Dim ldBookingDate As Date
            Dim ldRequestedDate As Date

            Dim dcvelue As New DoctorToken

            Dim marr As Boolean
            Dim ssds As String
            Dim gotsesionappblck As Boolean = False

            Dim lliweek As Boolean
            Dim lliweekstop As Boolean
            Dim Lsartstartfrom As Integer = 0
            Dim lxAvialableTimeSlot As DateAvailability
            Dim ldAvaliable As Object


            Dim graceday As Integer = 0

            Try

                ' An empty or unparsable yyyy/MM/dd booking date falls back to today's date.
                If bookingdate = "" Then
                    ldBookingDate = System.DateTime.Today
                ElseIf Not gen.ConvertToDate(bookingdate, ldBookingDate, "yyyy/MM/dd") Then
                    ldBookingDate = System.DateTime.Today
                End If
                ' The starting date is kept because ldBookingDate moves forward on each pass, and
                ' the multi-day result reports the date that was first requested.
                ldRequestedDate = ldBookingDate

                Dim dtOnLineBooking As DataTable = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetMobPortalParameterforAPI()
                ' The grace cut-off is today plus PSN_APPGRACEDAY days. For example, 2 days from
                ' the 10th gives the 12th, so the passes for the 10th and 11th are skipped, and
                ' each skipped day still uses up one of the seven passes. Without a parameter row,
                ' ldmxdate keeps the default Date value, which is the earliest possible, so no day
                ' is skipped.
                If Not IsNothing(dtOnLineBooking) AndAlso dtOnLineBooking.Rows.Count > 0 Then
                    graceday = dtOnLineBooking.Rows(0)("PSN_APPGRACEDAY")
                    ldmxdate = System.DateTime.Now.AddDays(graceday).Date
                End If

                ' version counts passes from 1 to 7. Pass 1 decides whether the result is a single
                ' day's tokens or a list of available dates collected on later passes.
                Dim version As Integer = 1
                Do
                    ' lliweek marks that the current day, on a pass after the first, produced at
                    ' least one session with open tokens.
                    lliweek = False


                    ' Days before the grace cut-off are skipped without any lookups. This branch
                    ' bypasses the success checks further down, so only the date and the pass
                    ' counter move.
                    If ldBookingDate < ldmxdate Then
                        dcvelue.success = False
                        dcvelue.message = "Token not available "
                        ldBookingDate = ldBookingDate.AddDays(1)
                    Else

                        Dim dtLeaveSchedule As DataTable = (New AppointmentBLL).GetDoctorsLeaveFortheDayForApi(doctorcode, ldBookingDate, hospitalcode.Trim())

                        Dim dtHospHoliday As DataTable

                        dtHospHoliday = (New AppointmentBLL).GetHospitalHolidays(hospitalcode.Trim())

                        ' Slot blocks are fetched for this single day and then filtered per
                        ' session inside the session loop.
                        dtAppBlocking = lbAppblokbll.GetAppSlotBlockingForDoctor(hospitalcode, doctorcode, ldBookingDate, ldBookingDate)

                        'Check hospital holiday
                        Dim IsHospHoliday As Boolean = False
                        Dim hohocdesc As String
                        ' Each holiday date is turned into a dd/MM/yyyy string and back, so only
                        ' its date part is compared with the booking date. The first match ends
                        ' the scan.
                        If Not IsNothing(dtHospHoliday) AndAlso dtHospHoliday.Rows.Count > 0 Then
                            For Each drhosp As DataRow In dtHospHoliday.Rows
                                datestr = gen.GetDateString(drhosp("hod_date"), "dd/MM/yyyy")
                                Dim dateBreak As Date
                                gen.ConvertToDate(datestr, dateBreak, "dd/MM/yyyy")
                                If ldBookingDate = dateBreak Then
                                    IsHospHoliday = True
                                    hohocdesc = If(Not IsDBNull(drhosp("hoc_desc")), drhosp("hoc_desc"), "")
                                    Exit For
                                End If
                            Next
                        End If

                        ' A holiday moves the search to the next date with success left False. The
                        ' message is cleared right after it is set, so the result never carries
                        ' it.
                        If IsHospHoliday Then
                            dcvelue.success = False
                            dcvelue.message = "hospital holiday-" & hohocdesc.Trim()
                            ldBookingDate = ldBookingDate.AddDays(1)
                            dcvelue.message = ""
                        Else

                            dtSchedule = (New PortalUserBLL).GetDoctorSessions(doctorcode, hospitalcode)

                            ' Only session rows whose ssc_mhcode equals the trimmed hospital code
                            ' are considered.
                            drSchedule = dtSchedule.Select("[ssc_mhcode]='" & hospitalcode.Trim() & "'")
                            If Not IsNothing(drSchedule) Then
                                If drSchedule.Count > 0 Then

                                    '     Whether Doctor availabel in perticular Date with active Sessions
                                    For Each drsch As DataRow In drSchedule

                                        ' bCont flags that the session must be skipped. The checks
                                        ' run in order, and each later check runs only while bCont
                                        ' is still False: first, no consultation on this weekday
                                        ' according to the session's token settings; second, a
                                        ' leave row for this doctor and session; third, for today
                                        ' only, a session end time that has already passed.
                                        If Not doctorhaveconsultation(doctorcode, ldBookingDate, hospitalcode, drsch("cs_code")) Then
                                            bCont = True
                                        End If
                                        If dtLeaveSchedule.Rows.Count > 0 And bCont = False Then
                                            drDoctorLeaveSchedule = dtLeaveSchedule.[Select]("[do_code]='" & doctorcode & "' and [cs_code]='" & drsch("cs_code") & "'")
                                            If drDoctorLeaveSchedule.Count > 0 Then bCont = True

                                        End If
                                        If Not IsDBNull(drsch("csn_etime")) And ldBookingDate.Date = System.DateTime.Today And bCont = False Then
                                            Dim sesdoctim As Date
                                            ' The end time is appended to today's date and parsed
                                            ' with a 12-hour pattern that includes AM/PM. If
                                            ' parsing fails, the session is kept.
                                            If gen.ConvertToDate(gen.GetDateString(System.DateTime.Today, "dd/MM/yyyy") & " " & drsch("csn_etime"), sesdoctim, "dd/MM/yyyy hh:mm:ss tt") Then
                                                If sesdoctim < System.DateTime.Now Then bCont = True
                                            End If

                                        End If
                                        ' bCont is reset before moving on, so the next session
                                        ' starts unflagged.
                                        If bCont Then bCont = False : Continue For


                                        ' llsize is the number of appointments already in this
                                        ' session for the day. It is compared below against the
                                        ' session's capacity after blocked tokens are removed.
                                        llsize = (New PortalUserBLL).GetAppointmentCountForToken(drsch("cs_code"), ldBookingDate, doctorcode)


                                        'sslots between Sessions
                                        sbAppBlock = ""
                                        sbAppBlock = "[AB_DoctorCode]='" & doctorcode & "' "

                                        sbAppBlock = sbAppBlock & "and [AB_SessionCode]='" & drsch("cs_code") & "'"

                                        drAppBlock = dtAppBlocking.[Select](sbAppBlock)
                                        Dim lssessionblok As Integer = 0
                                        If drAppBlock.Count > 0 Then

                                            For Each drapbl As DataRow In drAppBlock
                                                ' Each block row covers an inclusive token range, so
                                                ' it removes to minus from plus one tokens. For
                                                ' example, tokens 5 to 8 block 4. Blank values read
                                                ' as 0 through Val.
                                                lssessionblok += Val(drapbl("APN_TOTOKEN") & "") - Val(drapbl("APN_FROMTOKEN") & "") + 1
                                            Next

                                        End If

                                        ' A null Total counts as zero capacity, which makes the
                                        ' session fail the capacity test below.
                                        Dim tottokensession = If(IsDBNull(drsch("Total")), 0, drsch("Total"))

                                        ' removing block tokens from avail cnt
                                        tottokensession = tottokensession - lssessionblok
                                        ' Null online-token settings also fall back to zero. With
                                        ' ssn_inettoken at zero, the session is never offered.
                                        Dim totnetToken = IIf(IsDBNull(drsch("ssn_inettoken")), 0, drsch("ssn_inettoken"))
                                        Dim tontadvstep = IIf(IsDBNull(drsch("ssn_advstep")), 0, drsch("ssn_advstep"))
                                        Dim tontinetstart = IIf(IsDBNull(drsch("ssn_inetstart")), 0, drsch("ssn_inetstart"))
                                        ' lstoken counts the portal bookings already made for this
                                        ' session. Online tokens remain only while this count is
                                        ' below ssn_inettoken.
                                        Dim lstoken As Integer = (New PortalUserBLL).GetPortalAppointmentCount_Token(ldBookingDate, drsch("cs_code"), hospitalcode, doctorcode, "DM")

                                        ' A session is listed only when it still has room after
                                        ' blocked tokens are removed and its online quota is not
                                        ' used up.
                                        If llsize < tottokensession AndAlso totnetToken > lstoken Then
                                            Dim tottokensession_without_block = tottokensession - llsize
                                            ldAvaliable = totnetToken - lstoken

                                            'Existing appointment for doctor
                                            dtslot = lbAppBll.GetAppointmentAsDtForApi(doctorcode, ldBookingDate, ldBookingDate, hospitalcode.Trim())
                                            Dim iJ As Integer = 0
                                            ' Starting one step below ssn_inetstart lets the loop
                                            ' add the step before each check, so the first token
                                            ' tested is ssn_inetstart itself.
                                            Lsartstartfrom = tontinetstart - tontadvstep

                                            Dim llsesion As Integer = 0

                                            Dim ssapbooking As String

                                            ' Walks exactly ssn_inettoken token numbers spaced
                                            ' ssn_advstep apart and counts those with no
                                            ' uncancelled booking in this session. For example,
                                            ' start 3, step 2 and quota 4 test tokens 3, 5, 7 and
                                            ' 9; if only 5 is booked, the session shows 3
                                            ' available.
                                            While iJ < totnetToken

                                                Lsartstartfrom = Lsartstartfrom + tontadvstep
                                                iJ += 1
                                                ssapbooking = ""
                                                ssapbooking = "[apbk_doctorcode]='" & doctorcode & "' and  [apbk_appcancel]='N' and "
                                                ssapbooking = ssapbooking & " [APBK_SESSIONCODE]='" & drsch("cs_code") & "' and [APBK_APPTOKEN]=" & Lsartstartfrom
                                                drapcount = dtslot.[Select](ssapbooking)
                                                ssds = ""

                                                If drapcount.Count = 0 Then
                                                    llsesion += 1
                                                End If

                                            End While

                                            ' The free-token count from the walk is what the
                                            ' session reports as available.
                                            ldAvaliable = llsesion

                                            lscslott = New TokenList
                                            Dim lsavailabletoken As Object = ldAvaliable

                                            lscslott.sessionCode = drsch("cs_code")
                                            lscslott.sessionName = drsch("csc_desc")
                                            lscslott.totalTokenCount = CInt(totnetToken)

                                            ' Session times are written in 24-hour HH:mm form
                                            ' using the invariant culture, so the server culture
                                            ' does not change them.
                                            lscslott.sessionStartTime = CDate(drsch("csn_stime")).ToString("HH:mm", CultureInfo.InvariantCulture)
                                            lscslott.sessionEndTime = CDate(drsch("csn_etime")).ToString("HH:mm", CultureInfo.InvariantCulture)
                                            lscslott.availableTokenCount = lsavailabletoken

                                            If drsch("DOC_TELECONSULT").ToString = "Y" Then
                                                lscslott.teleConsultEnabled = True
                                            Else
                                                lscslott.teleConsultEnabled = False
                                            End If

                                            dcvelue.data.tokenList.Add(lscslott)

                                            ' marr records that some session had open tokens. On
                                            ' passes after the first, lliweekstop also records
                                            ' this for the result built after the loop.
                                            marr = True
                                            If version >= 2 Then
                                                lliweekstop = True
                                                lliweek = True
                                            End If

                                        End If

                                    Next
                                    ' On later passes, a day with any open session is added to
                                    ' availableDateList in yyyy-MM-dd form.
                                    If version >= 2 And lliweek Then

                                        lxAvialableTimeSlot = New DateAvailability

                                        dcvelue.data.availableDateList.Add(ldBookingDate.ToString("yyyy-MM-dd"))
                                        lliweek = False

                                    End If
                                    ' On the first pass, the found day's tokens form the result
                                    ' and the date list is dropped.
                                    If marr And version = 1 Then

                                        dcvelue.success = True
                                        dcvelue.data.bookingAvailable = True
                                        dcvelue.data.doctorCode = doctorcode
                                        dcvelue.data.hospitalCode = hospitalcode
                                        dcvelue.data.requestedDate = gen.GetDateString(ldBookingDate, "dd/MM/yyyy")
                                        dcvelue.data.currentTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                        dcvelue.errorinfo = Nothing
                                        dcvelue.data.availableDateList = Nothing

                                    ElseIf marr And version >= 2 Then
                                        ' On later passes, success only lets the loop keep
                                        ' collecting dates; the token list is discarded after the
                                        ' loop.
                                        dcvelue.success = True

                                        dcvelue.data.bookingAvailable = False
                                        dcvelue.data.requestedDate = bookingdate
                                        dcvelue.data.currentTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                        dcvelue.errorinfo = Nothing
                                        dcvelue.data.doctorCode = doctorcode
                                        dcvelue.data.hospitalCode = hospitalcode

                                    Else
                                        dcvelue.success = False
                                    End If
                                Else

                                    dcvelue.success = False
                                    dcvelue.message = " Doctor doesn't have a session to take appointment."

                                End If

                            End If

                            ' A failed day moves the search to the next date. Success on the first
                            ' pass ends the loop at once, while success on a later pass keeps
                            ' scanning through the seventh pass.
                            If Not dcvelue.success Then
                                ldBookingDate = ldBookingDate.AddDays(1)
                                dcvelue.message = ""
                            ElseIf dcvelue.success And version = 1 Then
                                ' Leaving here skips the increment below, so version stays 1 and
                                ' the multi-day block after the loop does not run.
                                Exit Do
                            ElseIf dcvelue.success And version <= 7 Then
                                ldBookingDate = ldBookingDate.AddDays(1)
                                dcvelue.message = ""
                            Else
                                Exit Do
                            End If

                        End If

                    End If

                    version += 1

                Loop While (version <= 7)

                ' If no pass ended in success, the result carries error code 107.
                If Not dcvelue.success Then
                    dcvelue.success = False
                    dcvelue.errorinfo = New ErrorInfo()
                    dcvelue.errorinfo.code = 107
                    dcvelue.errorinfo.message = "Doctor doesn't have consultation for this week "
                End If

                ' When any later pass found open tokens, the result becomes a date list:
                ' bookingAvailable is False, the token list is removed, and requestedDate is set
                ' back to the original request.
                If version >= 2 And lliweekstop Then
                    dcvelue.success = True
                    dcvelue.data.bookingAvailable = False

                    dcvelue.data.doctorCode = doctorcode
                    dcvelue.data.hospitalCode = hospitalcode
                    dcvelue.data.requestedDate = gen.GetDateString(ldRequestedDate, "dd/MM/yyyy")
                    dcvelue.data.currentTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                    dcvelue.errorinfo = Nothing
                    dcvelue.data.tokenList = Nothing

                End If


                Return dcvelue
            Catch ex As Exception
                ' Any exception is logged with the method name and request URL, and the caller
                ' receives a failed result instead of the exception.
                gen.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + Web.HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")

                dcvelue.success = False
                dcvelue.message = "Internal server error."
                Return dcvelue
            End Try
        End Function

        ''' <summary>
        ''' Returns True only when token settings exist for the doctor, hospital and session, and
        ''' the day's three-letter English abbreviation does not appear in doc_noncon. For example,
        ''' doc_noncon SUN,SAT with a Saturday gives False. No settings rows, or an exception, also
        ''' give False.
        ''' </summary>
        Private Shared Function doctorhaveconsultation(ByVal sdocode As String, ByVal ddate As Date, ByVal shospital As String, Optional ByVal cs_code As String = "") As Boolean


            Dim sNonCons As String = ""
            Dim s_onduty As String = ""
            Dim dAppTokenSetting As New DataTable
            Dim lbAppBll As New AppointmentBLL
            Dim gen As New GenFunction()
            Try

                dAppTokenSetting = lbAppBll.GetDocTokenSettings(sdocode, shospital, cs_code)
                If dAppTokenSetting.Rows.Count > 0 Then
                    ' The invariant culture fixes the abbreviation to English, such as MON,
                    ' whatever the server culture. Upper-casing makes it match the upper-cased
                    ' doc_noncon.
                    s_onduty = ddate.ToString("ddd", CultureInfo.InvariantCulture).ToUpper()
                    If Not IsNothing(dAppTokenSetting) Then
                        If Not IsDBNull(dAppTokenSetting.Rows(0)("doc_noncon")) Then
                            sNonCons = dAppTokenSetting.Rows(0)("doc_noncon").ToString().ToUpper()

                        Else : sNonCons = ""
                        End If
                    End If
                    'Removed non availability check from doc_noncon since it is used for both holiday  and no consultation.
                    'Otherwise doctor holiday will be added only as NA in holiday doctor
                    If sNonCons.IndexOf(s_onduty) >= 0 Then
                        Return False
                    Else
                        Return True
                    End If

                Else
                    Return False
                End If
            Catch ex As Exception
                gen.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + Web.HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                Return False
            End Try

        End Function


    End Class
End Namespace
