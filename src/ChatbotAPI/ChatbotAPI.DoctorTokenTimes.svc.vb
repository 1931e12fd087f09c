' Answers a chatbot request for a doctor's token (queue number) availability and, when tokens can
' be booked, the fees for that booking. The private helper takes a start date, hospital code and
' doctor code. It walks forward one calendar day at a time for up to seven days, dropping days
' inside the grace window, hospital holidays and sessions the doctor can't serve. It returns
' either the first day's bookable sessions or a list of later dates that have tokens. The service
' method checks the app and user token headers and validates the request. It looks up availability
' through a four-argument lookup when the hospital runs in dynamic mode, then prices the booking
' from the patient's fee rows.
Imports System.Globalization
Imports System.Reflection

Imports System.Web

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Imports System.Web.UI.WebControls


Imports System.Security.Cryptography
Imports System.Globalization.CultureInfo
Imports System.Xml.Serialization

Imports System.IO
Imports System.Web.HttpContext
Imports System.ServiceModel

Namespace ChatbotAPI

    Partial Public Class ChatbotAPI
        Implements IChatbotAPI

        ''' <summary>
        ''' Returns a DoctorToken in one of three shapes. If the first day examined has tokens, it
        ''' comes back with success, bookingAvailable True and that day's sessions in tokenList. If
        ''' only later days have tokens, it comes back with success, bookingAvailable False and
        ''' those dates in availableDateList. If no day has tokens, it comes back with error code
        ''' 107. Each pass of the seven-pass loop consumes one calendar day, whether the day is
        ''' bookable or skipped.
        ''' </summary>
        Private Shared Function apptoken_nextavailabledayview(ByVal bookingdate As String, ByVal hospitalcode As String, ByVal doctorcode As String) As DoctorToken

            'to take the next available dates including current date
            'current date is based on block days criteria from appparameter setting

            Dim _BadBll As New AppBlockBLL
            Dim _appblockschedule As New ScheduleBLL
            Dim _appBLL As New AppointmentBLL
            Dim holidaystable As New DataTable
            Dim doctorLeaveTable As New DataTable
            Dim getblockforappDT As New DataTable
            Dim dynamicdoctorcriteria As String = ""
            Dim doctorsdtos As New List(Of DoctorDto)
            Dim _doctorBLL As New DoctorBLL
            Dim objGenFunc As New GenFunction
            Dim requestloop As Integer = 0
            Dim iblockdays As Integer = 27
            Dim bisdoctorong As Boolean = False
            Dim ibreq As Integer = 1
            ' The day under examination; every pass that does not exit moves it forward by exactly
            ' one day.
            Dim dreqdate As Date
            Dim bisloop As Boolean = True
            Dim bisisholiday As Boolean = False
            Dim smsg As String = ""
            Dim ireq As Integer = 0
            Dim shospitalholidaydesc As String = ""
            Dim sDysetbyuser As String = ""
            Dim dtHosholiday As New DateTime
            Dim DTtokentime As New DoctorToken
            Dim bisholidayset As Boolean = False
            Dim sHosholidaydesc As String = ""
            ' Boolean variables initialised with Nothing start as False in VB.
            Dim bisdoctorleave As Boolean = Nothing
            Dim bHaveAvailableTokens As Boolean = Nothing
            ' Set when any session on any day yields tokens and never cleared inside the loop, so
            ' once a day has tokens, every later day that reaches the session check takes a
            ' success branch.
            Dim bHaveAvailableTokensFromDoctor As Boolean = Nothing
            ' Filled from the grace-day parameter and used only to compute the earliest day that
            ' may be offered.
            Dim iMaxAdvancedStep As Integer = 0

            Try


                ' An empty date or one that does not parse in year-first slash form falls back to
                ' today rather than failing the request.
                If (bookingdate = "") Then
                    dreqdate = Today
                Else
                    Dim dttemp As Date
                    If objGenFunc.ConvertToDate(bookingdate, dttemp, "yyyy/MM/dd") = False Then
                        dreqdate = Today
                    Else
                        dreqdate = dttemp
                    End If
                End If
                ' Kept so the final later-days response reports the date the scan started from,
                ' not the day it stopped on.
                Dim dstartdate As Date = dreqdate
                Dim dt As DataTable = (New PortalUserBLL).GetMobPortalParameterforAPI()
                Dim _minDays As Date
                If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                    iMaxAdvancedStep = dt.Rows(0).Item("PSN_APPGRACEDAY") 'using the apt grace day as advance step 
                    ' Example: with a grace of 2 and a request for today, today and tomorrow are
                    ' both earlier than _minDays. They use passes 1 and 2, so the first offered
                    ' day is reached on pass 3 and can only appear in availableDateList, never as
                    ' a first-day booking.
                    _minDays = Date.Now.AddDays(iMaxAdvancedStep).Date
                End If

                'LOOPING THROUGH 7 DAY FROM SELECTED DATE
                For ibreq = 1 To 7 '(7 days from today)
                    ' Reset each day so a date is added to availableDateList only if a session on
                    ' that same day produced tokens.
                    bisloop = False

                    ' Days inside the grace window are skipped without any database lookups, but
                    ' they still use up one of the seven passes.
                    If (dreqdate < _minDays) Then
                        DTtokentime.success = False
                        DTtokentime.message = "Token not available "
                        dreqdate = dreqdate.AddDays(1)
                    Else
                        'DOCTOR LEAVE FOR THE DAY
                        doctorLeaveTable = (New AppointmentBLL).GetDoctorsLeaveFortheDayForApi(doctorcode, dreqdate, hospitalcode.Trim)

                        'Select all hospital holidays
                        holidaystable = (New AppointmentBLL).GetHospitalHolidays(hospitalcode.Trim)

                        'PICK DOCTOR BLOCKED DATE BY APPBLOCK
                        getblockforappDT = _BadBll.GetAppSlotBlockingForDoctor(hospitalcode, doctorcode, dreqdate, dreqdate)

                        ' Cleared per day, because the holiday table is searched again for each
                        ' date.
                        bisholidayset = False
                        'Checking for each holiday in hospital calendar
                        If Not IsNothing(holidaystable) AndAlso holidaystable.Rows.Count > 0 Then
                            For Each rowholiday As DataRow In holidaystable.Rows
                                Dim sholidaydate As String
                                ' The holiday date is round-tripped through a day-first string so
                                ' the comparison is date-only. dreqdate carries no time of day,
                                ' since it comes from Today or a date-only parse.
                                sholidaydate = objGenFunc.GetDateString(rowholiday("hod_date"), "dd/MM/yyyy")
                                objGenFunc.ConvertToDate(sholidaydate, dtHosholiday, "dd/MM/yyyy")
                                'see sholidaydate is equal as required date or not
                                If dreqdate = dtHosholiday Then
                                    bisholidayset = True
                                    ' The holiday description is blank when the column is DBNull;
                                    ' only the first matching holiday row is used.
                                    sDysetbyuser = If(Not IsDBNull(rowholiday("hoc_desc")), rowholiday("hoc_desc"), "")
                                    Exit For
                                End If
                            Next
                        End If

                        'If day is set as holiday in hospital calendar, than cannot take appointment
                        If bisholidayset = True Then
                            ' The holiday text is replaced by an empty message two lines down, so
                            ' a skipped holiday is never reported to the caller; the day simply
                            ' counts as one of the seven.
                            DTtokentime.success = False
                            DTtokentime.message = "hospital holiday-" & sDysetbyuser.Trim()
                            dreqdate = dreqdate.AddDays(1)
                            DTtokentime.message = ""
                        Else

                            'Getting Doctor's session
                            Dim doctorstable As DataTable
                            ' Sessions are fetched per day even though they don't depend on the
                            ' date, then narrowed to the requested hospital on the next line.
                            doctorstable = (New PortalUserBLL).GetDoctorSessions(doctorcode, hospitalcode)

                            Dim drcs() As DataRow = doctorstable.Select("[ssc_mhcode]='" & FilterLiteral(hospitalcode.Trim) & "'")

                            'Checking availability of sessions
                            If Not IsNothing(drcs) Then
                                ' When the doctor has no session at this hospital, the Else branch
                                ' marks the day as failed and the loop moves on.
                                If (drcs.Count > 0) Then

                                    ' bisdoctorong is shared across sessions and means "this
                                    ' session cannot be offered"; each of the three checks below
                                    ' can set it.
                                    For Each rowsel As DataRow In drcs
                                        'Check Doctor has any consultation in this session or not
                                        If (doctorhaveconsultation(doctorcode, dreqdate, hospitalcode, rowsel("cs_code")) = False) Then
                                            ' A False result from doctorhaveconsultation for this
                                            ' date and session code makes the session unavailable.
                                            bisdoctorong = True
                                        End If

                                        'Check doctor is on leave for this session
                                        If (doctorLeaveTable.Rows.Count > 0) And (bisdoctorong = False) Then

                                            ' A leave row matching both the doctor and this
                                            ' session's code blocks only this session, not the
                                            ' whole day.
                                            Dim drc() As DataRow = doctorLeaveTable.Select("[do_code]='" & FilterLiteral(doctorcode) & "' and [cs_code]='" & FilterLiteral(rowsel("cs_code").ToString()) & "'")

                                            If (drc.Count > 0) Then
                                                bisdoctorong = True
                                            End If
                                        End If

                                        'Check Schedule is over or not for today
                                        'Goal no booking/token can be done after schedule is over
                                        If Not IsDBNull(rowsel("csn_etime")) And dreqdate.Date() = Date.Today() And bisdoctorong = False Then
                                            ' calculate if current time < csn_End time
                                            Dim dtsessionend As DateTime
                                            ' For today only, the session end is rebuilt from
                                            ' today's day-first date and the stored end time,
                                            ' parsed on a 12-hour clock with AM/PM. If the parse
                                            ' fails, the session stays bookable.
                                            If (objGenFunc.ConvertToDate(objGenFunc.GetDateString(Date.Today(), "dd/MM/yyyy") & " " & rowsel("csn_etime"), dtsessionend, "dd/MM/yyyy hh:mm:ss tt") = True) Then

                                                ' Example: an end time of 05:00:00 PM checked at
                                                ' 17:30 marks the session as over, so no tokens are
                                                ' offered for it later the same day.
                                                If dtsessionend < Date.Now Then
                                                    bisdoctorong = True
                                                End If

                                            End If
                                        End If

                                        ' If doctor is not available in this session, than cannot take appointment
                                        If (bisdoctorong = True) Then
                                            ' Clearing the flag here is what lets the next session
                                            ' in the loop start as available; without it, one
                                            ' blocked session would block every session after it.
                                            bisdoctorong = False
                                        Else

                                            'getting count of appointments for this session, day and doctor
                                            Dim icount As Integer
                                            ' icount starts as the number of appointments already
                                            ' taken in this session on this day and is then
                                            ' shifted by the internet start token below.
                                            icount = (New PortalUserBLL).GetAppointmentCountForToken(rowsel("cs_code"), dreqdate, doctorcode)

                                            Dim sdsync As String = ""
                                            Dim DRsynctoken() As DataRow
                                            Dim iadvance_synctokencount As Integer = 0

                                            ' Block rows are narrowed to this doctor and session;
                                            ' the block table itself was loaded for this doctor
                                            ' and date only.
                                            sdsync = "[AB_DoctorCode]='" & FilterLiteral(doctorcode) & "' "
                                            sdsync = sdsync & "and [AB_SessionCode]='" & FilterLiteral(rowsel.Item("cs_code").ToString()) & "'"

                                            DRsynctoken = getblockforappDT.Select(sdsync)

                                            'maintaing token count for total blocking slot 
                                            If (DRsynctoken.Count > 0) Then

                                                For Each Drblock As DataRow In DRsynctoken
                                                    ' Each block covers an inclusive token range, so
                                                    ' from 5 to 8 removes 4 tokens. Val of a blank or
                                                    ' null value gives 0.
                                                    iadvance_synctokencount = iadvance_synctokencount + Val(Drblock("APN_TOTOKEN") & "") - Val(Drblock("APN_FROMTOKEN") & "") + 1
                                                Next
                                            End If

                                            ' A null Total is treated as zero capacity.
                                            ' Subtracting the blocked tokens gives the highest
                                            ' token count that can still be handed out.
                                            Dim ToCountBooked As Object = If(IsDBNull(rowsel("Total")), 0, rowsel("Total"))
                                            ToCountBooked = ToCountBooked - iadvance_synctokencount

                                            Dim iinternetToken As Object, iadvinternettoken As Object, iAdvStartToken As Object
                                            iinternetToken = IIf(IsDBNull(rowsel("ssn_inettoken")), 0, rowsel("ssn_inettoken"))
                                            iadvinternettoken = IIf(IsDBNull(rowsel("ssn_advstep")), 0, rowsel("ssn_advstep"))
                                            iAdvStartToken = IIf(IsDBNull(rowsel("ssn_inetstart")), 0, rowsel("ssn_inetstart"))

                                            '------------Portal Token Count Stat--------------------

                                            Dim i1stTokenCount As Integer = (New PortalUserBLL).GetPortalAppointmentCount_Token(dreqdate, rowsel("cs_code"), hospitalcode, doctorcode, "DM")
                                            ' A start token above 1 reserves the tokens before it.
                                            ' Example: a start of 11 adds 10 to icount, as if the
                                            ' first ten tokens were already taken.
                                            If (iAdvStartToken > 1) Then
                                                '  to start internet token from here : 
                                                icount = icount + (iAdvStartToken - 1)
                                            End If
                                            ' Both limits must leave room: the session capacity
                                            ' must exceed the shifted count, and the internet
                                            ' quota must exceed what the portal has already
                                            ' issued.
                                            If (icount < ToCountBooked) AndAlso (iinternetToken > i1stTokenCount) Then
                                                '------------Portal Token Count End ---------------------


                                                Dim iremainingTokens As Object
                                                iremainingTokens = ToCountBooked - icount

                                                Dim iavailableInternetToken As Object
                                                iavailableInternetToken = iinternetToken - i1stTokenCount

                                                'if remaining token is less than internet token left, than available token is remaining token
                                                If (iremainingTokens < iavailableInternetToken) Then
                                                    iavailableInternetToken = iremainingTokens
                                                End If

                                                Dim drtimeslotrow As TokenList

                                                drtimeslotrow = New TokenList
                                                Dim iavailabletoken As Object = iavailableInternetToken

                                                drtimeslotrow.sessionCode = rowsel("cs_code")
                                                drtimeslotrow.sessionName = rowsel("csc_desc")
                                                ' totalTokenCount reports the internet quota, not
                                                ' the session's Total.
                                                drtimeslotrow.totalTokenCount = iinternetToken
                                                ' Session start and end times must convert to
                                                ' DateTime; they are sent in 24-hour HH:mm form,
                                                ' independent of server culture.
                                                drtimeslotrow.sessionStartTime = CType(rowsel("csn_stime"), DateTime).ToString("HH:mm", CultureInfo.InvariantCulture)
                                                drtimeslotrow.sessionEndTime = CType(rowsel("csn_etime"), DateTime).ToString("HH:mm", CultureInfo.InvariantCulture)
                                                drtimeslotrow.availableTokenCount = iavailabletoken

                                                If rowsel("DOC_TELECONSULT").ToString() = "Y" Then
                                                    drtimeslotrow.teleConsultEnabled = True
                                                Else
                                                    drtimeslotrow.teleConsultEnabled = False
                                                End If

                                                ' Sessions from later days are added too; the block
                                                ' after the loop sets tokenList to Nothing whenever
                                                ' a later day had tokens.
                                                DTtokentime.data.tokenList.Add(drtimeslotrow)

                                                bHaveAvailableTokensFromDoctor = True

                                                'Date Availability data fetching
                                                If ibreq >= 2 Then
                                                    ' bisloop flags this day for the date list;
                                                    ' bisisholiday records, for the whole scan, that
                                                    ' some day after the first had tokens.
                                                    bisloop = True
                                                    bisisholiday = True
                                                End If

                                            End If

                                        End If

                                    Next

                                    ' Later dates are listed with hyphens in dd-MM-yyyy form,
                                    ' unlike the slash form used for requestedDate.
                                    If ibreq >= 2 And bisloop Then
                                        Dim datavailabilityDTO As New DateAvailability
                                        DTtokentime.data.availableDateList.Add(dreqdate.ToString("dd-MM-yyyy"))
                                        bisloop = False
                                    End If

                                    ' First-day success: the date list is dropped so the caller
                                    ' gets only the sessions and tokens for the requested day.
                                    If (bHaveAvailableTokensFromDoctor = True) And (ibreq = 1) Then
                                        DTtokentime.success = True
                                        DTtokentime.data.bookingAvailable = True
                                        DTtokentime.data.doctorCode = doctorcode
                                        DTtokentime.data.hospitalCode = hospitalcode
                                        DTtokentime.data.requestedDate = objGenFunc.GetDateString(dreqdate, "dd/MM/yyyy")
                                        DTtokentime.data.currentTimestamp = Date.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                        DTtokentime.errorinfo = Nothing
                                        DTtokentime.data.availableDateList = Nothing
                                    ElseIf (bHaveAvailableTokensFromDoctor = True) And (ibreq >= 2) Then
                                        DTtokentime.success = True
                                        DTtokentime.data.bookingAvailable = False
                                        ' In this branch requestedDate is the raw input string;
                                        ' the block after the loop replaces it with the formatted
                                        ' start date.
                                        DTtokentime.data.requestedDate = bookingdate
                                        DTtokentime.data.currentTimestamp = Date.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                        DTtokentime.errorinfo = Nothing
                                        DTtokentime.data.doctorCode = doctorcode
                                        DTtokentime.data.hospitalCode = hospitalcode
                                    Else
                                        DTtokentime.success = False
                                    End If

                                Else
                                    DTtokentime.success = False
                                    DTtokentime.message = " Doctor doesn't have a session to take appointment."

                                End If
                            End If

                            ' Failure moves to the next day; success on the first pass stops the
                            ' scan; success on a later pass keeps scanning to collect more dates.
                            If DTtokentime.success = False Then

                                dreqdate = dreqdate.AddDays(1)
                                DTtokentime.message = ""


                            Else
                                If (DTtokentime.success = True And ibreq = 1) Then
                                    ' Only the first pass exits early, which keeps a direct
                                    ' booking for the requested day from being mixed with later
                                    ' dates.
                                    Exit For
                                ElseIf (DTtokentime.success = True And ibreq <= 7) Then
                                    ' Later-day success keeps looping so every remaining day with
                                    ' tokens can be added to availableDateList.
                                    dreqdate = dreqdate.AddDays(1)
                                    DTtokentime.message = ""
                                Else
                                    Exit For
                                End If

                            End If


                        End If
                    End If
                Next

                ' Code 107 marks that the final pass ended in failure; the later-days block below
                ' can still replace it with a success response.
                If (DTtokentime.success = False) Then
                    DTtokentime.success = False
                    DTtokentime.errorinfo = New ErrorInfo
                    DTtokentime.errorinfo.code = 107
                    DTtokentime.errorinfo.message = "Doctor doesn't have consultation for this week "

                End If

                ' After a full seven-day run ibreq is 8, and after Exit For on the first day it
                ' stays 1, so this block never overrides a first-day result. When any later day
                ' had tokens, it forces success with bookingAvailable False and tokenList Nothing,
                ' and requestedDate is the date the scan started from.
                If (ibreq >= 2 And bisisholiday) Then
                    DTtokentime.success = True
                    DTtokentime.data.bookingAvailable = False
                    DTtokentime.data.doctorCode = doctorcode
                    DTtokentime.data.hospitalCode = hospitalcode
                    DTtokentime.data.requestedDate = objGenFunc.GetDateString(dstartdate, "dd/MM/yyyy")
                    DTtokentime.data.currentTimestamp = Date.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                    DTtokentime.errorinfo = Nothing
                    DTtokentime.data.tokenList = Nothing
                End If

                ' In the first-day case the response carries tokenList; in the later-days case it
                ' carries availableDateList.
                Return DTtokentime

            Catch ex As Exception
                ' Current resolves to HttpContext.Current through the imported namespace; the log
                ' line records the method name, exception message, raw request URL and exception
                ' source.
                objGenFunc.AddToLogFile("method name : " & MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' The partly filled result is returned with success False, so any fields set
                ' before the exception remain on it.
                DTtokentime.success = False
                DTtokentime.message = "Internal server error."
                Return DTtokentime
            End Try

        End Function

        ''' <summary>
        ''' Checks the request's tokens, then requires doctorCode, hospitalCode and appointmentDate.
        ''' It gets availability only in dynamic appointment mode and fills registration,
        ''' consultation and booking fees when the first requested day can be booked. Errors are
        ''' reported through errorinfo codes: 101 for authentication, 102 for validation and 500 for
        ''' exceptions.
        ''' </summary>
        Function GetDoctorTokenTimeslots(timeslotrequest As TimeSlotRequest) As DoctorTokenTime Implements IChatbotAPI.GetDoctorTokenTimeslots


            ' This one object is returned on every path; each error path sets errorinfo, stamps
            ' the API version and sets data to Nothing.
            Dim DTimeslot As New DoctorTokenTime


            Dim dataTableResult As New DepartmentData
            Dim paramcounter As Integer = 0
            Dim requestparamcounter As Integer = 0
            Dim asFeeDetails() As String
            Dim decTotaldisounts As Decimal

            Try

                'check the headers
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                ' Both values are read as HTTP headers of the WCF request, not from the request
                ' body.
                Dim userToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")

                ' A missing header is turned into an empty string, so absent and blank app tokens
                ' both fail with code 101.
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    'Return error
                    DTimeslot.errorinfo.code = 101
                    DTimeslot.errorinfo.message = "authentication failed"
                    DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber()
                    DTimeslot.success = False
                    DTimeslot.data = Nothing
                    Return DTimeslot
                End If
                If (appToken.Trim.Length >= 0) Then

                    'Now check user token with app token to validate
                    Dim iauthrec As Integer = (New LabResultBLL).AuthenticateUser(userToken, appToken)
                    If (iauthrec = 1) Then
                        'authorized token

                        'Validation
                        'check request

                        If (Not timeslotrequest.doctorCode Is Nothing) Then

                            ' Each field counts only when non-blank after trimming, so
                            ' whitespace-only values are treated as missing.
                            If (timeslotrequest.doctorCode.Trim.Length = 0) Then
                            Else
                                requestparamcounter = requestparamcounter + 1
                            End If

                        End If


                        If (Not timeslotrequest.hospitalCode Is Nothing) Then


                            If (timeslotrequest.hospitalCode.Trim.Length = 0) Then
                            Else
                                requestparamcounter = requestparamcounter + 1
                            End If

                        End If

                        If (Not timeslotrequest.appointmentDate Is Nothing) Then
                            If (timeslotrequest.appointmentDate.Trim.Length = 0) Then
                            Else
                                requestparamcounter = requestparamcounter + 1
                            End If


                        End If


                        ' Only three fields are counted, so this requires all three; session and
                        ' patientId are optional here.
                        If (requestparamcounter >= 3) Then
                            'request successfully received

                            Dim _appfee As New ApplicableFees
                            Dim _appBLL = New AppointmentBLL

                            'to check if any appoinment mode is enabled or not 
                            Dim hospitalsettingsdto As New HospitalSettingsDto
                            Dim sSettings As New Cylaza.Sysatro.CAS.Domain.SettingsBLL

                            ' The appointment mode comes from the hospital settings and decides
                            ' whether availability is looked up at all.
                            hospitalsettingsdto = sSettings.GetHospitalSettingsForApi()
                            ''checks appointment mode : tokenmode or dynamic mode or static mode
                            ''Static mode is not available in this API
                            If hospitalsettingsdto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Dynamic Then

                                ' Only dynamic mode fills DTimeslot with availability; in other
                                ' modes it keeps its freshly constructed state.
                                DTimeslot = apptokentime_nextavailabledayview(timeslotrequest.appointmentDate, timeslotrequest.hospitalCode, timeslotrequest.doctorCode, timeslotrequest.session)

                            End If

                            'If available token is existing and booking is available, than calculate the fees
                            If Not IsNothing(DTimeslot.data.tokenList) And DTimeslot.data.bookingAvailable = True Then

                                Dim _patientBLL As New PatientBLL
                                Dim patient As New PatientDto()

                                Dim appfeecalcdto As New AppFeeCalcDTO()
                                Dim criteria As New Criteria()
                                Dim dtrequireddate As Date
                                Dim sPatientNo As String

                                ' Appending an empty string turns a Nothing patient id into "".
                                sPatientNo = timeslotrequest.patientId & ""

                                'filter only 10 char no
                                If Not sPatientNo.Trim.Length = 10 And sPatientNo.Trim.Length > 0 Then
                                    ' A non-empty id whose trimmed length is not ten is passed
                                    ' through PatientNoConvert; a ten-character id is used as
                                    ' given.
                                    sPatientNo = (New PortalUserBLL).PatientNoConvert(sPatientNo) & ""

                                End If


                                If (timeslotrequest.appointmentDate = "") Then
                                    dtrequireddate = Today
                                Else
                                    ' convert from timestring to Date type
                                    If _genFun.ConvertToDate(timeslotrequest.appointmentDate, dtrequireddate, "yyyy/MM/dd") = False Then

                                        ' If the year-first parse fails, the date is read
                                        ' day-first in en-GB format; a value neither form accepts
                                        ' throws and ends in the 500 response.
                                        dtrequireddate = Convert.ToDateTime(timeslotrequest.appointmentDate, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat)

                                    End If
                                End If


                                If sPatientNo.Length > 0 Then


                                    criteria.Add("PtNo", "=", sPatientNo, "")
                                    ' The first patient with a matching number is used, or Nothing
                                    ' when there is none.
                                    patient = _patientBLL.Retrieve(criteria).ElementAtOrDefault(0)

                                Else
                                    patient = New PatientDto()
                                    patient.PtNo = ""
                                    patient.PtdRenewDate = Today
                                End If

                                'if patient is Empty than create a new PatientDTO
                                If IsNothing(patient) Then
                                    patient = New PatientDto()
                                    patient.PtNo = ""
                                    patient.PtdRenewDate = Today
                                End If

                                ' The requested hospital is set on the patient so the fee lookup
                                ' runs against that hospital.
                                patient.MultiHospitalCode = timeslotrequest.hospitalCode

                                appfeecalcdto.RequiredDate = dtrequireddate
                                appfeecalcdto.Doctor = timeslotrequest.doctorCode

                                ' The fee table is requested for the patient portal context; each
                                ' row's TYP column decides which fee it fills.
                                Dim dtFees As DataTable = (New AppointmentBLL).GetFeesForPatient(patient, appfeecalcdto, "PATIENTPORTAL", "D")

                                If Not IsNothing(dtFees) AndAlso dtFees.Rows.Count > 0 Then
                                    Dim a As Integer = 0
                                    Dim b As Integer = dtFees.Rows.Count - 1
                                    Dim i As Integer = 0

                                    For i = 0 To b
                                        ' Rows are read in order, and a later row of the same type
                                        ' overwrites an earlier one.
                                        If dtFees.Rows(i)("TYP").ToString = "RN" Then
                                            DTimeslot.data.regFee = dtFees.Rows(i)("FEE").ToString()
                                            'Calculating consultation fee and discount
                                        ElseIf dtFees.Rows(i)("TYP").ToString = "CN" Then

                                            ' FeesColumn must split into at least two
                                            ' comma-separated parts; blank parts are read as 0.
                                            asFeeDetails = dtFees.Rows(i)("FeesColumn").split(",")
                                            If asFeeDetails(0) = "" Then
                                                asFeeDetails(0) = "0"
                                            End If
                                            If asFeeDetails(1) = "" Then
                                                asFeeDetails(1) = "0"
                                            End If
                                            ' The consultation fee is FEE minus the product of the
                                            ' two parts divided by 100. Example: FEE 500 with
                                            ' parts 20 and 50 gives 500 − 10 = 490.
                                            decTotaldisounts = dtFees.Rows(i)("FEE") - (((Convert.ToDecimal(asFeeDetails(0)) * Convert.ToDecimal(asFeeDetails(1))) / 100))
                                            DTimeslot.data.consultFee = decTotaldisounts.ToString
                                        Else
                                            ' Any type other than RN or CN is taken as the booking
                                            ' fee.
                                            DTimeslot.data.bookingFee = dtFees.Rows(i)("FEE").ToString()
                                        End If
                                    Next

                                    ' The total is built from the three fee properties after all
                                    ' rows have been read.
                                    DTimeslot.data.sumFee = DTimeslot.data.regFee + DTimeslot.data.consultFee + DTimeslot.data.bookingFee

                                Else
                                    ' With no fee rows, the fee fields keep whatever the
                                    ' availability lookup left in them and only this message is
                                    ' added.
                                    DTimeslot.message = "Could not find any fee for the patient"
                                End If

                                ' requestedDate is replaced by the raw request string, and the
                                ' date list is cleared because a bookable first day needs no
                                ' alternative dates.
                                DTimeslot.data.requestedDate = timeslotrequest.appointmentDate
                                DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber
                                DTimeslot.data.availableDateList = Nothing

                            Else
                                ' When nothing can be booked, all fees are zeroed; any
                                ' availableDateList from the lookup is left in place for the
                                ' caller.
                                DTimeslot.data.sumFee = 0
                                DTimeslot.data.regFee = 0
                                DTimeslot.data.consultFee = 0
                                DTimeslot.data.bookingFee = 0
                                DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber
                                DTimeslot.data.requestedDate = timeslotrequest.appointmentDate

                            End If


                            Return DTimeslot


                        Else
                            'Validation failure response structure
                            DTimeslot.errorinfo.code = 102
                            ' Code 102 is used when any of the three required fields is missing or
                            ' blank.
                            DTimeslot.errorinfo.message = "invalid request"
                            DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber()
                            DTimeslot.success = False
                            DTimeslot.data = Nothing
                            Return DTimeslot
                        End If
                    Else                              'Invalid app token/user token
                        'Return error
                        DTimeslot.errorinfo.code = 101
                        DTimeslot.errorinfo.message = "authentication failed"
                        DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber()
                        DTimeslot.success = False
                        DTimeslot.data = Nothing
                        Return DTimeslot
                    End If

                Else
                    'Return error
                    DTimeslot.errorinfo.code = 101
                    DTimeslot.errorinfo.message = "authentication failed"
                    DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber()
                    DTimeslot.success = False
                    DTimeslot.data = Nothing
                    Return DTimeslot

                End If

                Return DTimeslot
            Catch ex As Exception
                ' Every exception ends here with code 500, and the exception text is returned to
                ' the caller in errormessage.
                DTimeslot.errorinfo.code = 500
                DTimeslot.errorinfo.message = "Internal server error"
                DTimeslot.apiVersion = AssemblyInfo.GetVersionNumber()
                DTimeslot.errormessage = ex.Message
                DTimeslot.success = False
                DTimeslot.data = Nothing
                Return DTimeslot
            End Try
        End Function

    End Class

End Namespace
