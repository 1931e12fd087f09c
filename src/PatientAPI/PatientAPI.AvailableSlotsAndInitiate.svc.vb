' Finds free appointment slots for a doctor and accepts blocked appointment requests for the
' patient API. appdayview starts at a requested day and moves forward one day at a time, for at
' most seven days. It skips days inside the grace period and hospital holidays. On each remaining
' day it steps through the doctor's schedule rows, passing over time covered by leave, blocks,
' breaks or existing bookings. It returns either the requested day's free slots or the later dates
' that have schedules. createblockedappointment checks the header tokens and request fields,
' applies the patient, teleconsultation and repeat-booking rules, then passes the booking to
' saveblockedappointment_token.
Imports Newtonsoft.Json
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Collections.Generic
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System
Imports System.IO
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS
Imports System.Net.Mail
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Text

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Doubles each single quote so that a code can sit inside a quoted DataTable.Select
        ''' literal, so AB'C becomes AB''C. Nothing comes back as an empty string, so the filters
        ''' built below never concatenate a null.
        ''' </summary>
        Private Shared Function FilterLiteral(value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("'", "''")
        End Function

        ''' <summary>
        ''' One DoctorTimeSlot, _docAppday, is shared by the whole day loop. Slots added on one day
        ''' stay in data.timeSlotList on later days. success, message and errorinfo are overwritten
        ''' on each day, so the outcome is whatever the last day or the closing block wrote.
        ''' </summary>
        Private Shared Function appdayview(bookingdate As String, hospitalcode As String, doctorcode As String, advfrom As String, hos As String) As DoctorTimeSlot
            Dim _genFun As New GenFunction
            Dim _schbll As New Cylaza.Sysatro.CAS.Domain.ScheduleBLL
            Dim _appbll As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
            Dim dtsdschedulecontrol As New DataTable
            Dim dtsdappointmentcontrol As New DataTable
            Dim datefrom As Date
            Dim dateto As Date
            Dim success As Boolean = True
            Dim counter As Integer
            Dim isfound As Boolean = False
            Dim datefound As Boolean
            Dim docSch As List(Of DoctorDto) = New List(Of DoctorDto)()
            Dim _docbll As New Cylaza.Sysatro.CAS.Domain.DoctorBLL()
            Dim _appblockbll As New Cylaza.Sysatro.CAS.Domain.AppBlockBLL()
            Dim dtsdAppBlocks As New DataTable
            Dim nextValidDate As New Date
            Dim nextValidDatetemp As New Date
            Dim SchSuccess As Boolean = True
            Dim docAppSuccess As Boolean = True
            Dim dayname As String = ""
            Dim str_where As New StringBuilder
            Dim Slot As Integer = 0
            ' Running slot number. It starts at 1 and is raised before each step of the time walk.
            ' It is never reset between schedule rows or between days, so numbering carries on
            ' across the whole scan.
            Dim curslot As Integer = 1
            Dim maxval As Integer = 0
            Dim counter_cur As Integer = 0
            Dim current_time As Integer = 27
            Dim current_slot As String = ""
            Dim start_time As String = ""
            Dim validappday As Integer = 0
            Dim apptimeSlot As String = ""
            Dim validday As String = ""
            Dim dtsdSpecAvailAppDays As New DataTable
            Dim MobPortdefaultsettings As New DataTable
            Dim fromtime As New Date
            Dim totime As New Date
            Dim validhospitalclosed As Boolean = False
            Dim hospitalclosedStartdate As String = ""
            Dim hospital_close_from As String = ""
            Dim hospital_close_desc As String = ""
            Dim commonsettings As New DataTable
            Dim hospitaldto As New Cylaza.Sysatro.CAS.Core.HospitalDto()
            Dim _hospitalbll As New Cylaza.Sysatro.CAS.Domain.HospitalBLL
            Dim Criteria As New Cylaza.Sysatro.CAS.Core.Criteria
            Dim _docAppday As New DoctorTimeSlot()
            Dim bl_successtimeslotfound As Boolean = True
            Dim bl_successtimeslotnotfound As Boolean = False
            Dim appointmentdateunavailable As String = ""
            ' Holds yyyy-MM-dd strings for days reached on the second loop pass or later. It
            ' becomes data.availableDateList when the requested day itself gives no result.
            Dim resultDates As New List(Of String)()

            Dim validtimeslot As Integer = 0
            Try
                Dim temp_dt As New Date
                ' An empty or unparsable bookingdate falls back to today, so the scan always has a
                ' start day. The expected input format is dd/MM/yyyy.
                If bookingdate = "" Then
                    temp_dt = System.DateTime.Today
                Else
                    If _genFun.ConvertToDate(bookingdate, temp_dt, "dd/MM/yyyy") = False Then
                        temp_dt = System.DateTime.Today
                    End If
                End If
                ' Keeps the original start day so that requestedDate can report it after temp_dt
                ' has moved forward.
                Dim searchStart As Date = temp_dt

                Dim dtPortdefaultsetting As New DataTable
                Dim _undobll As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
                ' The grace period comes from the portal parameters. If that table is missing or
                ' empty, nextValidDate stays at the default Date value and no day is skipped for
                ' grace.
                dtPortdefaultsetting = _undobll.GetMobPortalParameterforAPI
                If Not IsNothing(dtPortdefaultsetting) Then
                    If dtPortdefaultsetting.Rows.Count > 0 Then
                        validtimeslot = dtPortdefaultsetting.Rows(0)("PSN_APPGRACEDAY")
                        Dim currentdate As Date = Date.Now
                        ' For example, with PSN_APPGRACEDAY = 2, nextValidDate is the date two
                        ' days from now with the time dropped. A search starting today then skips
                        ' today and tomorrow.
                        Dim valid_grace_day As Date = currentdate.AddDays(validtimeslot)
                        nextValidDate = valid_grace_day.Date
                    End If
                End If

                ' Each pass handles one day, temp_dt. Every branch that goes on to the next pass
                ' first adds one day, so seven passes cover seven consecutive days.
                For counter = 1 To 7
                    ' Days before the grace date are skipped without any lookups. They count as
                    ' passes, which is why counter can be 2 or more even when the first real check
                    ' is on the start day.
                    If temp_dt < nextValidDate Then
                        _docAppday.success = False
                        _docAppday.message = "Time slot not available "
                        temp_dt = temp_dt.AddDays(1)
                        Continue For

                    End If

                    '/* Check for the appointment date is not in hospital holiday*/
                    Dim dthospHolidays As New DataTable
                    ' The holiday list is fetched again on every pass, not once before the loop.
                    dthospHolidays = New Cylaza.Sysatro.CAS.Domain.AppointmentBLL().GetHospitalHolidays(hospitalcode.Trim())
                    Dim bl_hospitalholiday As Boolean = False
                    If Not IsNothing(dthospHolidays) AndAlso dthospHolidays.Rows.Count > 0 Then
                        Dim hospitalholiday As Date
                        Dim dayName2 As String = ""
                        For Each dr As DataRow In dthospHolidays.Rows
                            ' Formatting hod_date to dd/MM/yyyy and parsing it back drops any time
                            ' part, so the equality test with the date-only temp_dt compares days.
                            dayName2 = _genFun.GetDateString(CDate(dr("hod_date")), "dd/MM/yyyy")
                            _genFun.ConvertToDate(dayName2, hospitalholiday, "dd/MM/yyyy")
                            If temp_dt = hospitalholiday Then
                                bl_hospitalholiday = True
                                ' A null hoc_desc becomes an empty string, so the message stays
                                ' "hospital holiday-" followed by nothing.
                                appointmentdateunavailable = If(Not IsDBNull(dr("hoc_desc")), dr("hoc_desc"), "")
                                Exit For
                            End If
                        Next
                    End If
                    If bl_hospitalholiday = True Then
                        _docAppday.success = False
                        _docAppday.message = "hospital holiday-" + appointmentdateunavailable.Trim
                        temp_dt = temp_dt.AddDays(1)
                        Continue For

                    Else
                        ' All four lookups ask for a single day (temp_dt to temp_dt). The later
                        ' Select filters therefore only compare times of day, written as HHmm
                        ' numbers.
                        dtsdschedulecontrol = _schbll.GetScheduleForDoctor(doctorcode, temp_dt, temp_dt, hospitalcode)
                        dtsdappointmentcontrol = _appbll.GetAppointmentAsDtForApi(doctorcode, temp_dt, temp_dt, hospitalcode)

                        dtsdAppBlocks = _appblockbll.GetAppSlotBlockingForDoctor(hospitalcode, doctorcode, temp_dt, temp_dt)
                        dtsdSpecAvailAppDays = New Cylaza.Sysatro.CAS.Domain.AppointmentBLL().GetDoctorsLeaveFortheDayForApi(doctorcode, temp_dt, hospitalcode.Trim())
                        commonsettings = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetPortalGeneralSettings(hospitalcode)
                        Dim rowstemp() As DataRow
                        ' Only schedule rows for this doctor are walked. Each row has its own
                        ' fromtime, totime, breaks, slot length and schedule code.
                        rowstemp = dtsdschedulecontrol.Select("[doccode]='" & FilterLiteral(doctorcode) & "'")
                        For Each dr In rowstemp
                            success = True
                            fromtime = CDate(dr("fromtime"))
                            Dim appointmentcount As Integer = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetAppointmentCount(hos, doctorcode, hospitalcode)

                            ' The walk includes totime itself. fromtime moves forward by whole
                            ' slot lengths, so a row from 09:00 to 10:00 with 15-minute slots
                            ' tests 09:00, 09:15, 09:30, 09:45 and 10:00.
                            While fromtime <= dr("totime")
                                ' The time is turned into a number to compare with numeric
                                ' columns, for example 09:30 becomes 930. InvariantCulture keeps
                                ' the digits independent of the server locale.
                                Dim ftime As Double = Val((fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)))
                                Dim docAppcontrolleaveexpr As String = "[do_code]='" & FilterLiteral(doctorcode) & "' and " & ftime & " >= [st_time] and " & ftime & "<=[en_time] "
                                Dim rowsDocAppcontrolleave() As DataRow

                                ' A leave row whose st_time to en_time range covers the current
                                ' slot marks the doctor as on leave.
                                If dtsdSpecAvailAppDays.Rows.Count > 0 Then
                                    rowsDocAppcontrolleave = dtsdSpecAvailAppDays.Select(docAppcontrolleaveexpr)
                                    If rowsDocAppcontrolleave.Count > 0 Then
                                        isfound = True

                                    End If
                                End If

                                ' Leave ends the whole search at once with error 107 and no data,
                                ' even when other days in the week would have slots. isfound is
                                ' reset first because it is shared across iterations.
                                If isfound Then
                                    isfound = False
                                    _docAppday.success = False
                                    _docAppday.data = Nothing
                                    _docAppday.message = Nothing
                                    If _docAppday.errorinfo Is Nothing Then _docAppday.errorinfo = New DoctorTimeSlot().errorinfo
                                    _docAppday.errorinfo.code = 107
                                    _docAppday.errorinfo.message = "doctor on leave."
                                    Return _docAppday
                                End If

                                Dim expr As String = ""
                                ' The counter is raised for every step, so blocked, break and
                                ' booked steps still use up slot numbers.
                                curslot = curslot + 1
                                expr = "[ab_doctorcode]='" & FilterLiteral(doctorcode) & "' and "
                                expr = expr & (Val((fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)))) & " >= [ab_appnfrom] and "
                                expr = expr & (Val((fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)))) & " <= [ab_appnto] "
                                ' Only blocks of type P or A hide slots; blocks of other types are
                                ' ignored by this filter.
                                expr = expr + " and [APC_BLOCKTYPE] IN ('P','A') "
                                Dim rowstemp2() As DataRow
                                rowstemp2 = dtsdAppBlocks.Select(expr)

                                Dim slotReq As Integer
                                If rowstemp2.Count > 0 Then
                                    Dim minutes As Integer = DateDiff(DateInterval.Minute, CDate(rowstemp2(0)("ab_appfrom")), CDate(rowstemp2(0)("ab_appto")))
                                    ' The block's whole length is skipped in one jump. For
                                    ' example, a block from 10:00 to 10:30 with 15-minute slots
                                    ' gives 30/15+1 = 3, so curslot gains 2 and fromtime moves 45
                                    ' minutes on. The quotient is rounded when it is stored in the
                                    ' Integer.
                                    slotReq = (minutes / dr("slotduation")) + 1
                                    If slotReq > 1 Then
                                        curslot = curslot + slotReq - 1
                                    End If
                                Else
                                    ' The break test includes its start and excludes its end, so a
                                    ' slot starting exactly at breakendtime is offered.
                                    If (fromtime >= dr("breakstarttime") And fromtime < dr("breakendtime")) Then
                                        Dim minutes As Integer = DateDiff(DateInterval.Minute, CDate(dr("breakstarttime")), CDate(dr("breakendtime")))
                                        ' Without the +1 the jump lands on the break's end. For
                                        ' example, a break from 13:00 to 14:00 with 15-minute
                                        ' slots gives 4, which moves fromtime from 13:00 to 14:00.
                                        slotReq = (minutes / dr("slotduation"))
                                        If slotReq > 1 Then
                                            curslot = curslot + slotReq - 1
                                        End If

                                    Else
                                        ' Only bookings that are not cancelled (apbk_appcancel =
                                        ' 'N') and whose numeric from/to range covers this time
                                        ' remove the slot.
                                        expr = "[apbk_doctorcode]='" & FilterLiteral(doctorcode) & "' and  [apbk_appcancel]='N' and "
                                        expr = expr & (Val((fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)))) & " >= [apbk_appnfrom] and "
                                        expr = expr & (Val((fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)))) & " <= [apbk_appnto] "
                                        Dim rowstemp1() As DataRow
                                        rowstemp1 = dtsdappointmentcontrol.Select(expr)
                                        Dim minutes As Integer
                                        If rowstemp1.Count > 0 Then
                                            minutes = DateDiff(DateInterval.Minute, CDate(rowstemp1(0)("ApBK_AppFrom")), CDate(rowstemp1(0)("ApBK_AppTo")))
                                            ' An existing booking skips its full length plus one
                                            ' slot. For example, 20 minutes booked at 10-minute
                                            ' slots gives 3 steps, 30 minutes.
                                            slotReq = (minutes / dr("SlotDuation")) + 1
                                            If slotReq > 1 Then
                                                curslot = curslot + (slotReq - 1)
                                            End If

                                        Else

                                            ' No leave, block, break or booking covers this time,
                                            ' so it is offered. slotNo is the running number,
                                            ' serialNo is the schedule code, and timeSlot is the
                                            ' HH:mm string.
                                            bl_successtimeslotfound = True
                                            Dim tempslot As New TimeSlots

                                            tempslot.slotNo = curslot
                                            tempslot.serialNo = dr("schedulecode")
                                            tempslot.timeSlot = fromtime.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                            _docAppday.data.timeSlotList.Add(tempslot)
                                            slotReq = 1

                                        End If
                                    End If

                                End If
                                ' A break shorter than one slot gives a quotient of 0. Forcing 1
                                ' makes sure fromtime always moves forward, so the While loop
                                ' ends.
                                If slotReq = 0 Then

                                    slotReq = 1
                                End If
                                ' The step is the slot length times the slots consumed, so the
                                ' next test starts right after the covered span.
                                fromtime = fromtime.AddMinutes(dr("slotduation") * slotReq)
                            End While
                            ' From the second pass on, the day is added once per schedule row
                            ' after its walk. This happens whether or not that row gave free
                            ' slots, and it sets datefound.
                            If counter >= 2 Then
                                Dim validDatearray = resultDates.ToArray()
                                Dim validDateresult As String
                                validDateresult = temp_dt.ToString("yyyy-MM-dd")
                                resultDates.Add(validDateresult)
                                _docAppday.data.availableDateList = resultDates
                                datefound = True
                            End If
                        Next

                        ' Free slots on the first pass mean the requested day can be booked. The
                        ' method keeps the slots and clears the date list, and the loop exits
                        ' below.
                        If _docAppday.data.timeSlotList.Count > 0 And counter = 1 Then
                            _docAppday.success = True
                            _docAppday.data.bookingAvailable = True
                            _docAppday.data.doctorCode = doctorcode
                            _docAppday.data.hospitalCode = hospitalcode
                            _docAppday.errorinfo = Nothing
                            _docAppday.data.availableDateList = Nothing

                        ElseIf _docAppday.data.timeSlotList.Count > 0 And counter >= 2 Then
                            ' Because timeSlotList is never cleared, this branch also holds for
                            ' later days once any slot has been found. success stays True and
                            ' bookingAvailable stays False.
                            _docAppday.success = True
                            _docAppday.data.bookingAvailable = False
                            nextValidDatetemp = searchStart
                            _docAppday.data.requestedDate = nextValidDatetemp.ToString("yyyy-MM-dd")
                            _docAppday.errorinfo = Nothing
                            _docAppday.data.doctorCode = doctorcode
                            _docAppday.data.hospitalCode = hospitalcode
                        Else
                            _docAppday.success = False
                        End If

                        If Not success Then
                            _docAppday.success = False
                            _docAppday.message = Nothing
                            _docAppday.errorinfo.code = 107
                            _docAppday.errorinfo.message = "There is no schedule found for this week.Please select another date."
                            Return _docAppday
                        End If
                        ' A failed day moves to the next day and clears any message, so only the
                        ' final outcome text is kept.
                        If _docAppday.success = False Then
                            temp_dt = temp_dt.AddDays(1)
                            _docAppday.message = ""

                            Continue For
                        Else

                            ' Only a successful first pass stops the scan early. Later successful
                            ' days keep going so that every scheduled date in the week is
                            ' collected.
                            If _docAppday.success = True And counter = 1 Then
                                Exit For

                            ElseIf _docAppday.success = True And counter <= 7 Then
                                temp_dt = temp_dt.AddDays(1)
                                _docAppday.message = ""

                                Continue For
                            Else
                                Exit For


                            End If
                        End If
                    End If

                Next

                ' Unless the loop stopped on the first pass, counter is past 7 here. If dates were
                ' collected, the reply lists them with the original requested date, no slots and
                ' zero fees.
                If counter >= 2 And datefound Then
                    _docAppday.success = True
                    _docAppday.data.bookingAvailable = False
                    _docAppday.data.doctorCode = doctorcode
                    _docAppday.data.hospitalCode = hospitalcode
                    nextValidDatetemp = searchStart
                    _docAppday.data.requestedDate = nextValidDatetemp.ToString("yyyy-MM-dd")
                    _docAppday.errorinfo = Nothing
                    _docAppday.data.timeSlotList = Nothing
                    _docAppday.data.regFee = 0
                    _docAppday.data.sumFee = 0
                    _docAppday.data.consultFee = 0
                    _docAppday.data.bookingFee = 0
                ElseIf counter >= 2 And datefound = False Then
                    ' No scheduled day was found in the seven passes, so the reply returns error
                    ' 107 and no data.
                    _docAppday.success = False
                    _docAppday.data = Nothing
                    _docAppday.message = Nothing
                    _docAppday.errorinfo.code = 107
                    _docAppday.errorinfo.message = "There is no schedule found for this week.Please select another date."
                    Return _docAppday
                End If

                Return _docAppday

            Catch ex As Exception
                ' Any exception is logged with the method name, message, raw request URL and
                ' source. The partly filled object is returned with success False.
                _genFun.AddToLogFile("method name : " & MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & Current.Request.RawUrl() & " exception source : " & ex.Source, Nothing, "", "")
                _docAppday.success = False
                Return _docAppday
            End Try
        End Function

        ''' <summary>
        ''' The caller is accepted only after the app token, user token and user id all pass, in
        ''' that order. Each failure returns code 101. Field checks and business rules then give
        ''' 102, and unexpected exceptions give 500.
        ''' </summary>
        Public Function createblockedappointment(appointmentrequest As AppointmentRequest) As Appointment Implements IPatientAPI.createblockedappointment
            Dim result As New Appointment
            Dim _department As New DepartmentData
            Dim checkFlag As Boolean = Nothing
            Dim count_param As Integer = 0
            Dim approvedate As String = ""
            Dim dob As Date

            Try

                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                ' The three credentials are read from custom HTTP headers of the WCF request:
                ' app-token, userId and userToken.
                Dim app_token As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim user_id As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")
                Dim user_token As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                Dim userToken_checkFlag As Boolean
                ' A missing header becomes an empty string, so the length test below rejects it
                ' instead of raising an error.
                If IsNothing(app_token) Then
                    app_token = ""
                End If
                If (app_token.Trim.Length <= 0) Then
                    result.errorinfo.code = 101
                    result.errorinfo.message = "authentication failed"
                    result.apiVersion = AssemblyInfo.GetVersionNumber
                    result.success = False
                    result.errorlog = "authentication failed"
                    result.data = Nothing
                    Return result
                End If

                If (app_token.Trim.Length >= 0) Then
                    ' The user token is checked only after the app token has passed, using the
                    ' same VerifyAppToken call with a different kind label.
                    checkFlag = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(app_token, "AppToken")

                    If (checkFlag = True) Then

                        userToken_checkFlag = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(user_token, "UserToken")
                        If userToken_checkFlag = True Then

                            Dim dt As New DataTable
                            ' The user id must match the user token. An empty result falls to the
                            ' authentication failure branch.
                            dt = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(user_id, user_token)
                            If dt.Rows.Count > 0 Then
                                ' Each non-blank field adds one to count_param. The request goes
                                ' on only when doctor, hospital and session (or serialNo) are
                                ' non-blank and the date converts.
                                If (appointmentrequest.doctorCode Is Nothing) Then
                                ElseIf appointmentrequest.doctorCode.Trim.Length = 0 Then
                                Else
                                    count_param = count_param + 1
                                End If

                                If (appointmentrequest.hospitalCode Is Nothing) Then
                                ElseIf appointmentrequest.hospitalCode.Trim.Length = 0 Then
                                Else
                                    count_param = count_param + 1
                                End If

                                If (appointmentrequest.appointmentDate Is Nothing) Then
                                ElseIf appointmentrequest.appointmentDate.Trim.Length = 0 Then
                                Else
                                    ' The request date comes as yyyy/MM/dd and is stored as
                                    ' dd/MM/yyyy. If it does not parse, approvedate stays empty
                                    ' and the request is rejected below, even though count_param
                                    ' was raised.
                                    If _genFun.ConvertToDate(appointmentrequest.appointmentDate, dob, "yyyy/MM/dd") Then approvedate = _genFun.GetDateString(dob, "dd/MM/yyyy")
                                    count_param = count_param + 1
                                End If

                                If (appointmentrequest.memberId Is Nothing) Then
                                ElseIf appointmentrequest.memberId.Trim.Length = 0 Then
                                Else
                                    count_param = count_param + 1
                                End If

                                If (appointmentrequest.sessionCode Is Nothing) Then
                                ElseIf appointmentrequest.sessionCode.Trim.Length = 0 Then
                                Else
                                    count_param = count_param + 1
                                End If

                                If (appointmentrequest.serialNo Is Nothing) Then
                                ElseIf appointmentrequest.serialNo.Trim.Length = 0 Then
                                Else
                                    count_param = count_param + 1
                                    ' A non-blank serialNo overwrites sessionCode, so for the
                                    ' checks and lookups below the serial number acts as the
                                    ' session.
                                    appointmentrequest.sessionCode = appointmentrequest.serialNo
                                End If



                                ' memberId is not required here. A blank member only affects the
                                ' patient lookup below.
                                If Not String.IsNullOrWhiteSpace(appointmentrequest.doctorCode) AndAlso Not String.IsNullOrWhiteSpace(appointmentrequest.hospitalCode) AndAlso
                                   approvedate <> "" AndAlso Not String.IsNullOrWhiteSpace(appointmentrequest.sessionCode) Then

                                    Dim _appbll = New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
                                    Dim newpatient As String = ""
                                    Dim Patient_no As String = ""
                                    Dim patient_name1 As String = ""
                                    Dim mobile As String = ""
                                    Dim email_id As String = ""
                                    Dim dt_setting As New DataTable
                                    Dim dt_portuser As New DataTable

                                    Dim Hospitalsettings = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
                                    Dim settingsifno As New Cylaza.Sysatro.CAS.Domain.SettingsBLL

                                    ' The member is looked up for this user. The first row gives
                                    ' the patient number, name, mobile and email for the booking.
                                    dt_portuser = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GettPatientIdByRequest(appointmentrequest.memberId, user_id)

                                    If Not IsNothing(dt_portuser) Then
                                        If dt_portuser.Rows.Count > 0 Then
                                            Patient_no = dt_portuser.Rows(0)("pt_no").ToString

                                            ' newpatient is "N" only when a patient number exists.
                                            ' It is "Y" only when the lookup returns Nothing. An
                                            ' empty table leaves both values empty.
                                            If Patient_no.Trim.Length > 0 Then
                                                newpatient = "N"
                                            End If
                                            patient_name1 = dt_portuser.Rows(0)("ptc_name").ToString
                                            mobile = dt_portuser.Rows(0)("ptc_mobile").ToString
                                            email_id = dt_portuser.Rows(0)("ptc_email").ToString
                                        End If
                                    Else
                                        Patient_no = ""
                                        newpatient = "Y"
                                    End If

                                    dt_setting = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetAppParameterforAPI(appointmentrequest.hospitalCode)
                                    Dim allowregistration As String = "N"
                                    ' Registration is treated as off unless the hospital's setting
                                    ' row exists and is not null.
                                    If Not IsNothing(dt_setting) AndAlso dt_setting.Rows.Count > 0 AndAlso Not IsDBNull(dt_setting.Rows(0)("psc_allowregistration")) Then
                                        allowregistration = dt_setting.Rows(0)("psc_allowregistration")
                                    End If
                                    ' With registration off, a member without a patient number
                                    ' cannot book, and the request returns 102.
                                    If allowregistration = "N" AndAlso Patient_no.Trim.Length = 0 Then
                                        result.errorinfo.code = 102
                                        result.errorinfo.message = "appointment without valid patient number not enabled"
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.success = False
                                        result.errorlog = "appointment without valid patient number not enabled"
                                        result.data = Nothing
                                        result.message = Nothing
                                        Return result
                                    End If
                                    ' Hospital settings decide whether the hospital runs in token
                                    ' mode or time mode. This controls both the teleconsult lookup
                                    ' and how the token is filled below.
                                    Hospitalsettings = settingsifno.GetHospitalSettingsForApi()
                                    ' Teleconsult rules run only when the request asks for
                                    ' teleconsultation.
                                    If appointmentrequest.teleConsult = True Then
                                        Dim teleconsult_enabled As String = "N"

                                        Dim dtTemp As New DataTable
                                        dtTemp = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetMobAppSettings("PatientApp")
                                        If Not IsNothing(dtTemp) Then
                                            ' Teleconsultation must first be switched on for the
                                            ' patient app as a whole. Otherwise the request
                                            ' returns 102 "not available".
                                            If dtTemp.Rows(0)("MSC_TELECONSULTENABLED").ToString() = "Y" Then
                                                ' In token mode the doctor's teleconsult flag is
                                                ' looked up per hospital and session. In time mode
                                                ' it is looked up per hospital only.
                                                If Hospitalsettings.AppointmentMode = Core.HospitalSettingsDto.AppointmentModes.TokenMode Then
                                                    Dim dtTemp2 As New DataTable
                                                    dtTemp2 = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetTeleconsultEnabled(appointmentrequest.doctorCode, appointmentrequest.hospitalCode, appointmentrequest.sessionCode)
                                                    If Not IsNothing(dtTemp2) AndAlso dtTemp2.Rows.Count > 0 AndAlso Not IsDBNull(dtTemp2.Rows(0)("DOC_TELECONSULT")) Then teleconsult_enabled = dtTemp2.Rows(0)("DOC_TELECONSULT")
                                                ElseIf Hospitalsettings.AppointmentMode = Core.HospitalSettingsDto.AppointmentModes.TimeMode Then
                                                    Dim dtTemp2 As New DataTable
                                                    dtTemp2 = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetTimeTeleconsultEnabled(appointmentrequest.doctorCode, appointmentrequest.hospitalCode)
                                                    If Not IsNothing(dtTemp2) AndAlso dtTemp2.Rows.Count > 0 AndAlso Not IsDBNull(dtTemp2.Rows(0)("DOC_TELECONSULT")) Then teleconsult_enabled = dtTemp2.Rows(0)("DOC_TELECONSULT")
                                                End If
                                                ' teleconsult_enabled starts as "N" and only a
                                                ' non-null DOC_TELECONSULT changes it. A missing
                                                ' row, a null flag or another appointment mode all
                                                ' lead to this rejection.
                                                If teleconsult_enabled = "N" Then
                                                    result.errorinfo.code = 102
                                                    result.errorinfo.message = "Teleconsultation is not available for this doctor."
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                    result.success = False
                                                    result.errorlog = "Teleconsultation is not available for this doctor."
                                                    result.data = Nothing
                                                    result.message = Nothing
                                                    Return result
                                                End If
                                            Else
                                                result.errorinfo.code = 102
                                                result.errorinfo.message = "Teleconsultation is not available."
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.success = False
                                                result.errorlog = "Teleconsultation is not available."
                                                result.data = Nothing
                                                result.message = Nothing
                                                Return result
                                            End If
                                        End If
                                    End If

                                    Dim dtappstatus As New DataTable
                                    dtappstatus = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetMobAppSettings("PatientApp")
                                    If Not IsNothing(dtappstatus) Then
                                        ' When multiple appointments are switched off for the
                                        ' patient app, an existing appointment for the same
                                        ' patient, doctor, hospital and date stops the request.
                                        If dtappstatus.Rows(0)("MSC_MULTIPLEAPPOINMENTENABLED") = "N" Then
                                            Dim dtAppCheck As New DataTable
                                            dtAppCheck = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().CheckAppointment(approvedate, Patient_no, appointmentrequest.doctorCode, appointmentrequest.hospitalCode)
                                            If dtAppCheck.Rows.Count > 0 Then
                                                result.errorinfo.code = 102
                                                ' The message quotes PTD_DATE from the first
                                                ' matching appointment.
                                                result.errorinfo.message = "You have appointment on " & dtAppCheck.Rows(0)("PTD_DATE")
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.success = False
                                                result.errorlog = "You have appointment"
                                                result.data = Nothing
                                                result.message = Nothing
                                                Return result
                                            End If
                                        End If
                                    End If

                                    ' In time mode the chosen slot number is sent as the token,
                                    ' matching the slotNo values that appdayview returns.
                                    If Hospitalsettings.AppointmentMode = Core.HospitalSettingsDto.AppointmentModes.TimeMode Then
                                        appointmentrequest.token = appointmentrequest.slotNo
                                    End If

                                    ' When every check passes, the Appointment built by
                                    ' saveblockedappointment_token is returned directly. The
                                    ' request's slot, token and teleconsult flag go with the
                                    ' patient details and both tokens gathered above.
                                    Return saveblockedappointment_token(approvedate, appointmentrequest.hospitalCode, appointmentrequest.doctorCode, appointmentrequest.sessionCode, Patient_no, appointmentrequest.timeSlot, appointmentrequest.token, "DM", newpatient, user_id, appointmentrequest.memberId, patient_name1, app_token, user_token, mobile, email_id, appointmentrequest.teleConsult)
                                Else
                                    ' Reached when doctor, hospital, a convertible date or a
                                    ' session/serial number is missing.
                                    result.errorinfo.code = 102
                                    result.errorinfo.message = "invalid request"
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.success = False
                                    result.errorlog = "invalid request"
                                    result.data = Nothing
                                End If
                            Else

                                ' The user id did not match the user token.
                                result.errorinfo.code = 101
                                result.errorinfo.message = "authentication failed"
                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                result.success = False
                                result.errorlog = "authentication failed"
                                result.data = Nothing
                            End If
                        Else

                            ' The user token failed verification.
                            result.errorinfo.code = 101
                            result.errorinfo.message = "authentication failed"
                            result.apiVersion = AssemblyInfo.GetVersionNumber
                            result.success = False
                            result.errorlog = "authentication failed"
                            result.data = Nothing
                        End If
                    Else
                        ' The app token failed verification.
                        result.errorinfo.code = 101
                        result.errorinfo.message = "authentication failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber
                        result.success = False
                        result.errorlog = "authentication failed"
                        result.data = Nothing
                    End If
                End If
                Return result

            Catch ex As Exception
                ' Any exception is logged with the request URL and returned as code 500. errorlog
                ' carries the exception message.
                _genFun.AddToLogFile("method name : " & MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & Current.Request.RawUrl() & " exception source : " & ex.Source, Nothing, "", "")
                result.errorinfo.code = 500
                result.errorinfo.message = "internal server error"
                result.apiVersion = AssemblyInfo.GetVersionNumber
                result.success = False
                result.errorlog = " from createblockedappointment" + ex.Message
                result.data = Nothing

            End Try

            Return result
        End Function

    End Class

End Namespace
