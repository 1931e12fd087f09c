' Serves two chatbot appointment operations: building the free-token view for one doctor session
' from a requested day, and validating a request to block an appointment slot before handing it
' on. apptokentime_nextavailabledayview walks up to seven consecutive days. On each day it skips
' dates inside the booking grace period, hospital holidays, leave, non-consulting weekdays and
' sessions that have already ended, then collects token numbers not held by any non-cancelled
' booking. doctorhaveconsultation is the weekday check the two paths share: it runs per session
' inside that walk and before a time-based booking. createblockedappointment checks header
' credentials, validates the body, and applies registration and teleconsultation rules. It then
' returns whatever saveblockedappointment_token produces. Outcomes travel back in success flags,
' messages and numeric error codes; exceptions are caught and turned into failed results.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.RestAPI.Model
Imports Cylaza.Sysatro.RestAPI.Utils
Imports Cylaza.Sysatro.CAS.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Common

Namespace ChatbotAPI
    Partial Public Class ChatbotAPI
        Implements IChatbotAPI



        ''' <summary>
        ''' Returns the free tokens of one session on the requested day, or, when that day has none,
        ''' the later dates that do. bookingdate is read as yyyy/MM/dd, and session is matched
        ''' against CS_CODE of the doctor's sessions in the hospital. The single apptTimeToken
        ''' object is filled in place as the day loop goes, and each pass may overwrite flags set by
        ''' an earlier pass.
        ''' </summary>
        Private Shared Function apptokentime_nextavailabledayview(ByVal bookingdate As String, ByVal hospitalcode As String, ByVal doctorcode As String, ByVal session As String) As DoctorTokenTime

            Dim _genfun As New GenFunction()
            Dim _scheduleBll As New ScheduleBLL()
            Dim _appointment As New AppointmentBLL()
            Dim ddate As DateTime
            Dim startdate As DateTime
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
            ' available is set whenever any token is found on any examined day and is never
            ' cleared. Once True, every later pass that reaches the success branches after the
            ' session loop counts as a success.
            Dim available As Boolean = False
            Dim session_inact As String
            Dim strsession As String = ""
            Dim tokenCount As Integer = 0
            Dim apptdetails As String = ""
            Dim sessdate As String = ""
            Dim nontokendate As String = ""
            Dim nonconsulting As String = ""
            Dim apptTimeToken As New DoctorTokenTime

            Dim pre_booking_days As Integer
            Dim maxdate As Date
            Dim bReturn As Boolean = False
            Dim nextavailable_token As String = ""
            Dim bSuccess As Boolean = False
            Dim strnextdate As String = ""
            Dim i As Integer = 0
            ' avaldays records that some look-ahead day, from pass 2 on, had a free token; it
            ' selects the date-list result after the loop.
            Dim avaldays As Boolean = False
            ' avaltoken marks the current session row as unusable (non-consulting, on leave or
            ' already ended) and is reset before the next row is read.
            Dim avaltoken As Boolean = False
            ' avaldate marks that the current look-ahead day had a free token, so that day is
            ' added once to availableDateList.
            Dim avaldate As Boolean = False
            Dim dceObjRecPermanentNon As DataRow
            Dim datePermanentNon As DateTime
            Dim datenum As Integer
            Try
                If bookingdate = "" Then
                    ddate = DateTime.Today
                Else
                    ' A date that does not match yyyy/MM/dd is treated like a blank one, so a
                    ' malformed request still yields a view starting today.
                    If Not _genfun.ConvertToDate(bookingdate, ddate, "yyyy/MM/dd") Then
                        ddate = DateTime.Today
                    End If
                End If

                ' startdate keeps the requested day because ddate is advanced on every pass; it
                ' becomes requestedDate in the date-list result.
                startdate = ddate
                Dim dtmobparam As DataTable
                dtmobparam = New PortalUserBLL().GetMobPortalParameterforAPI()
                If Not IsNothing(dtmobparam) Then
                    If dtmobparam.Rows.Count > 0 Then
                        ' PSN_APPGRACEDAY is a day count: with 2 on the 10th, maxdate is the 12th.
                        ' When the parameter table is missing or empty, maxdate keeps the default
                        ' Date value, so the earlier-than-maxdate skip below never fires.
                        pre_booking_days = CInt(dtmobparam.Rows(0)("PSN_APPGRACEDAY"))
                        maxdate = DateTime.Now.AddDays(pre_booking_days).Date

                    End If
                End If
                ' datenum counts passes, including skipped days: pass 1 is the requested day and
                ' passes 2 to 7 are the look-ahead. When the loop runs out, datenum is 8; an Exit
                ' For leaves the number of the pass that ended it.
                For datenum = 1 To 7
                    avaldate = False
                    ' Days before maxdate are passed over but still use up a pass. With maxdate on
                    ' the 12th and a request for the 10th, passes 1 and 2 skip the 10th and 11th,
                    ' and the 12th is examined as pass 3, which can only lead to a date-list
                    ' result.
                    If ddate < maxdate Then
                        apptTimeToken.success = False
                        apptTimeToken.message = "Token not available "
                        ddate = ddate.AddDays(1)
                        Continue For
                    End If
                    Dim dtDoctorLeave As DataTable
                    ' Leave rows for this doctor and day; they are matched per session code inside
                    ' the session loop.
                    dtDoctorLeave = New AppointmentBLL().GetDoctorsLeaveFortheDayForApi(doctorcode, ddate, hospitalcode.Trim())


                    ' All bookings of the doctor for this one day. Free tokens are found by
                    ' filtering this table in memory, token by token.
                    tablerec = _appointment.GetAppointmentAsDtForApi(doctorcode, ddate, ddate, hospitalcode)
                    Dim dthokholiday As DataTable = New AppointmentBLL().GetHospitalHolidays(hospitalcode.Trim())
                    Dim hol As Boolean = False
                    Dim holdes As String = ""
                    If (Not IsNothing(dthokholiday)) Then
                        If dthokholiday.Rows.Count > 0 Then
                            Dim dceObjHospitalHoliday As DataRow
                            For Each dceObjHospitalHoliday In dthokholiday.Rows
                                ' The holiday date is round-tripped through a dd/MM/yyyy string so
                                ' that only its date part is compared with ddate.
                                Dim datehol As String = _genfun.GetDateString(dceObjHospitalHoliday("hod_date"), "dd/MM/yyyy")
                                Dim datehostholiday As DateTime
                                _genfun.ConvertToDate(datehol, datehostholiday, "dd/MM/yyyy")
                                If ddate = datehostholiday Then
                                    hol = True
                                    ' A null holiday description becomes empty text.
                                    holdes = If(Not (IsDBNull(dceObjHospitalHoliday("hoc_desc"))), dceObjHospitalHoliday("hoc_desc"), "")
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' A holiday ends the pass with success False, so the day is never reported,
                    ' and the message is emptied before the next day.
                    If hol = True Then
                        apptTimeToken.success = False
                        apptTimeToken.message = "hospital holiday-" & holdes.Trim
                        ddate = ddate.AddDays(1)
                        apptTimeToken.message = ""
                        Continue For
                    End If


                    ' Session rows carry the token settings (total, ssn_inettoken, ssn_advstep,
                    ' ssn_inetstart), the start and end times, DOC_NONCON and DOC_TELECONSULT that
                    ' are read below.
                    doctors = New PortalUserBLL().GetDoctorSessions(doctorcode, hospitalcode)



                    Dim dceObjRec As DataRow

                    Dim sesrows() As DataRow

                    ' Only rows for the requested hospital and session code are kept; no match
                    ' sends the day to the "Appointment booking not available" branch.
                    sesrows = doctors.Select("[ssc_mhcode]='" & hospitalcode.Trim() & "' and  [CS_CODE]='" & session & "'")
                    If Not (IsNothing(sesrows)) Then
                        If sesrows.Count > 0 Then

                            For Each dceObjRec In sesrows
                                Dim toksessavail As String
                                ' A session on a weekday the settings list as non-consulting, or
                                ' one with no token settings row at all, is blocked.
                                If Not doctorhaveconsultation(doctorcode, ddate, hospitalcode, dceObjRec("cs_code")) Then
                                    avaltoken = True
                                End If
                                ' Checked only if the session is not already blocked; any leave
                                ' row for this doctor and session code blocks it.
                                If dtDoctorLeave.Rows.Count > 0 And avaltoken = False Then
                                    Dim topicrowsleave() As DataRow = dtDoctorLeave.Select("[do_code]='" & doctorcode & "' and [cs_code]='" & dceObjRec("cs_code") & "'")
                                    If topicrowsleave.Count > 0 Then
                                        avaltoken = True
                                    End If
                                End If
                                Dim timecheck As DateTime
                                ' For today only, csn_etime is appended to today's date and parsed
                                ' as dd/MM/yyyy hh:mm:ss tt. A session whose end has passed gives
                                ' no tokens; if the text does not parse, the session stays open.
                                If Not IsDBNull(dceObjRec("csn_etime")) And ddate.Date = DateTime.Today And avaltoken = False Then
                                    If _genfun.ConvertToDate(_genfun.GetDateString(DateTime.Today, "dd/MM/yyyy") + " " & dceObjRec("csn_etime"), timecheck, "dd/MM/yyyy hh:mm:ss tt") Then

                                        If timecheck < DateTime.Now Then
                                            avaltoken = True
                                        End If
                                    End If

                                End If
                                ' A blocked session is skipped and the flag reset, so the next
                                ' session row starts unblocked.
                                If avaltoken = True Then
                                    avaltoken = False
                                    Continue For
                                Else
                                    ' tokenCount is the number of appointments already counted for
                                    ' this session, day and doctor; it is later compared with the
                                    ' session total.
                                    tokenCount = New PortalUserBLL().GetAppointmentCountForToken(dceObjRec("cs_code"), ddate, doctorcode)


                                    ' The three-letter upper-case weekday in the invariant
                                    ' culture, for example MON, used to search DOC_NONCON.
                                    Dim datetoken As String = (ddate).ToString("ddd", System.Globalization.CultureInfo.InvariantCulture).ToUpper()

                                    ' Null settings count as 0. These values are Object, so the
                                    ' arithmetic below is resolved by late binding.
                                    Dim ssn_gentok As Object = IIf(IsDBNull(dceObjRec("total")), 0, dceObjRec("total"))
                                    Dim ssn_toklimit As Object = IIf(IsDBNull(dceObjRec("ssn_inettoken")), 0, dceObjRec("ssn_inettoken"))
                                    Dim ssn_tokstep As Object = IIf(IsDBNull(dceObjRec("ssn_advstep")), 0, dceObjRec("ssn_advstep"))
                                    Dim ssn_tokstart As Object = IIf(IsDBNull(dceObjRec("ssn_inetstart")), 0, dceObjRec("ssn_inetstart"))
                                    ' ssn_tok keeps the unadjusted internet limit for the
                                    ' comparison with portal bookings, because ssn_toklimit is
                                    ' rewritten next.
                                    Dim ssn_tok As Object = ssn_toklimit
                                    ' total counts bookings of this session and day made through
                                    ' the portal, as selected by the "DM" argument.
                                    Dim total As Integer = New PortalUserBLL().GetPortalAppointmentCount_Token(ddate, dceObjRec("cs_code"), hospitalcode, doctorcode, "DM")
                                    ' This branch sets the last token number the walk may reach.
                                    ' With start 1, limit 5 and step 2, the else branch gives 1 +
                                    ' (5*2 - 1) = 10, so tokens 1, 3, 5, 7 and 9 are tried. With
                                    ' start 3, limit 5 and step 2, the first branch gives 5 + (3*2
                                    ' - 1) = 10 and raises tokenCount by the same 5, so tokens 3,
                                    ' 5, 7 and 9 are tried.
                                    If ssn_tokstart > 1 Then
                                        tokenCount = tokenCount + (ssn_tokstart * ssn_tokstep - 1)

                                        ssn_toklimit = ssn_toklimit + (ssn_tokstart * ssn_tokstep - 1)

                                    Else
                                        ssn_toklimit = ssn_tokstart + (ssn_toklimit * ssn_tokstep - 1)
                                    End If
                                    ' The session is opened only while its adjusted booked count
                                    ' is still below the session total.
                                    If tokenCount < ssn_gentok Then
                                        nonconsulting = If(IsDBNull(dceObjRec("DOC_NONCON")), "", dceObjRec("DOC_NONCON"))
                                        nonconsulting = StrConv(nonconsulting, vbUpperCase)

                                        ' Repeats the weekday check using the session row's own
                                        ' DOC_NONCON, so a listed day drops this session even when
                                        ' the settings check let it through.
                                        If nonconsulting.IndexOf(datetoken) >= 0 Then
                                            Continue For

                                        End If
                                        ' Tokens are offered only while portal bookings stay below
                                        ' the unadjusted limit; with a limit of 5 and 5 portal
                                        ' bookings, none are offered.
                                        If ssn_tok > total Then

                                            Dim tokenfound As Boolean = False
                                            tokenstart = ssn_tokstart
                                            ' Walks candidate numbers from the start in steps of
                                            ' ssn_tokstep. A number is free when no non-cancelled
                                            ' booking of this doctor and session holds it.
                                            While tokenstart <= ssn_toklimit
                                                apptdetails = ""
                                                apptdetails = "[apbk_doctorcode]='" & doctorcode & "' and  [apbk_appcancel]='N' and "
                                                apptdetails = apptdetails + " [APBK_SESSIONCODE]='" & dceObjRec("cs_code") & "' and [APBK_APPTOKEN]=" & tokenstart

                                                Dim apptTokenArray As DataRow() = tablerec.Select(apptdetails)
                                                Dim cnt As Integer = apptTokenArray.Count
                                                If cnt > 0 Then
                                                Else
                                                    ' Each free token becomes one entry with session
                                                    ' code, name and number. Entries from every examined
                                                    ' day go into the same tokenList.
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
                                                        appStartTime = _genfun.GetDateString(dceObjRec("CSN_STIME"), "dd/MM/yyyy hh:mm tt")
                                                    End If
                                                    Dim datestart As DateTime
                                                    _genfun.ConvertToDate(appStartTime, datestart, "dd/MM/yyyy hh:mm tt")

                                                    ' The teleconsultation flag is True only when
                                                    ' DOC_TELECONSULT is exactly Y.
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
                                            ' A free token on a look-ahead day marks both this day
                                            ' and the overall result as having availability.
                                            If datenum >= 2 And tokenfound = True Then
                                                avaldays = True
                                                avaldate = True
                                            End If

                                        End If
                                    End If

                                End If

                            Next
                            ' Runs after every session of the day has been walked, so each
                            ' look-ahead day with tokens is listed once, formatted as dd-MM-yyyy.
                            If datenum >= 2 And avaldate = True Then
                                Dim dateavail As New DateAvailability()
                                apptTimeToken.data.availableDateList.Add(ddate.ToString("dd-MM-yyyy"))
                                avaldate = False
                            End If

                            ' On the requested day, any free token yields the token view:
                            ' bookingAvailable True, requestedDate as dd/MM/yyyy and no date list.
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
                            ' No session row matched the hospital and session code for this day.
                            apptTimeToken.success = False
                            apptTimeToken.message = "Appointment booking not available"
                        End If
                    End If
                    ' A failed pass moves to the next day. A success on the requested day stops
                    ' the search with its tokens. A success on a later day keeps scanning, so
                    ' every remaining day can add its date.
                    If apptTimeToken.success = False Then
                        ddate = ddate.AddDays(1)
                        apptTimeToken.message = ""
                        Continue For
                    Else
                        If apptTimeToken.success = True And datenum = 1 Then
                            Exit For
                        End If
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
                ' After a full scan datenum is 8, so this fires whenever a look-ahead day had
                ' tokens. tokenList is cleared because it then holds look-ahead tokens only; the
                ' result keeps availableDateList and the original requested date.
                If datenum >= 2 And avaldays = True Then
                    apptTimeToken.success = True
                    apptTimeToken.data.bookingAvailable = False
                    apptTimeToken.data.doctorCode = doctorcode
                    apptTimeToken.data.hospitalCode = hospitalcode
                    apptTimeToken.data.requestedDate = _genfun.GetDateString(startdate, "dd/MM/yyyy")
                    apptTimeToken.data.currentTimestamp = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                    apptTimeToken.errorinfo = Nothing
                    apptTimeToken.data.tokenList = Nothing
                    Return apptTimeToken

                End If
                ' Reached with the requested-day token view, or with the failure set just above.
                Return apptTimeToken
            Catch ex As Exception
                ' The log gets the method name, exception message, raw request URL and source; the
                ' caller gets a generic message plus the exception text in errormessage.
                _genfun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                apptTimeToken.success = False
                apptTimeToken.message = "Internal server error."
                apptTimeToken.errormessage = ex.Message
                Return apptTimeToken
            End Try
        End Function

        ''' <summary>
        ''' Returns True when the doctor has a token settings row for the hospital and session, and
        ''' the weekday of ddate is not in that row's doc_noncon text. No row, a listed weekday, or
        ''' any exception gives False. For example, a Sunday gives the key SUN, so a doc_noncon of
        ''' "sun,wed" returns False.
        ''' </summary>
        Private Shared Function doctorhaveconsultation(ByVal sdocode As String, ByVal ddate As DateTime, ByVal shospital As String, Optional ByVal cs_code As String = "") As Boolean
            Dim docinfo As String = ""
            Dim datetoken As String = ""
            Dim docsettings As New DataTable()
            Dim appointment As New AppointmentBLL()
            Dim _genFun As New GenFunction()
            Try
                ' Only the first settings row is consulted, even if several come back.
                docsettings = appointment.GetDocTokenSettings(sdocode, shospital, cs_code)

                If docsettings.Rows.Count > 0 Then
                    datetoken = (ddate).ToString("ddd", System.Globalization.CultureInfo.InvariantCulture).ToUpper()
                    If Not IsNothing(docsettings) Then
                        If Not IsDBNull(docsettings.Rows(0).Item("doc_noncon")) Then
                            docinfo = docsettings.Rows(0).Item("doc_noncon").ToString().ToUpper()
                        Else
                            docinfo = ""
                        End If
                    End If
                    ' A plain substring search over the upper-cased text, so the separator used
                    ' between day names does not matter.
                    If docinfo.IndexOf(datetoken) >= 0 Then
                        Return False

                    Else

                        Return True
                    End If
                Else
                    Return False
                End If

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")

                Return False
            End Try
        End Function
        ''' <summary>
        ''' Validates a block-appointment request and forwards it to saveblockedappointment_token
        ''' with the fixed "CH" argument. Failures come back as an Appointment with success False:
        ''' 101 for missing or rejected credentials; 102 for invalid input or disabled registration
        ''' or teleconsultation; 103 for a non-consulting session; 500 for exceptions.
        ''' </summary>
        Public Function createblockedappointment(ByVal appointmentrequest As AppointmentRequest) As Appointment Implements IChatbotAPI.createblockedappointment

            Dim dtempty As New DataTable()
            Dim doctorlist As DoctorData
            Dim errormsg As String
            Dim userToken As String
            Dim appapiToken As String
            Dim Appointment As New Appointment
            Dim slots As New DepartmentData
            Dim validuser As Integer = 0
            Dim count As Integer = 0
            Dim frmdatereceived As DateTime
            Dim dateBookAppointment As String = ""
            Dim frmDateyyyymmdd As DateTime
            Try
                ' Both credentials come from HTTP headers of the incoming WCF request; a missing
                ' userToken stays Nothing and is passed on unchanged.
                appapiToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appapiToken) Then
                    appapiToken = ""
                End If
                ' A missing or whitespace-only app-token is rejected before any user lookup.
                If appapiToken.Trim.Length <= 0 Then
                    Appointment.errorinfo.code = 101
                    Appointment.errorinfo.message = "authentication failed"
                    Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                    Appointment.success = False
                    Appointment.errorlog = "authentication failed"
                    Appointment.data = Nothing
                    Return Appointment
                End If
                If appapiToken.Trim.Length >= 0 Then

                    ' AuthenticateUser must return 1 for the token pair; any other value ends in
                    ' error 101.
                    validuser = New LabResultBLL().AuthenticateUser(userToken, appapiToken)

                    If validuser = 1 Then
                        Dim validparam As Integer = 0
                        If appointmentrequest.doctorCode Is Nothing Then
                        ElseIf appointmentrequest.doctorCode.Trim.Length = 0 Then
                        Else
                            validparam = validparam + 1
                        End If
                        If appointmentrequest.hospitalCode Is Nothing Then
                        ElseIf appointmentrequest.hospitalCode.Trim.Length = 0 Then
                        Else
                            validparam = validparam + 1
                        End If
                        If appointmentrequest.appointmentDate Is Nothing Then
                        ElseIf appointmentrequest.appointmentDate.Trim.Length = 0 Then
                        Else
                            ' appointmentDate is parsed as yyyy/MM/dd and re-formatted as
                            ' dd/MM/yyyy, the form used from here on. If it does not parse,
                            ' dateBookAppointment stays empty and the request is rejected as
                            ' invalid.
                            If _genFun.ConvertToDate(appointmentrequest.appointmentDate, frmDateyyyymmdd, "yyyy/MM/dd") Then dateBookAppointment = _genFun.GetDateString(frmDateyyyymmdd, "dd/MM/yyyy")
                            validparam = validparam + 1
                        End If
                        If appointmentrequest.sessionCode Is Nothing Then
                        ElseIf appointmentrequest.sessionCode.Trim.Length = 0 Then
                        Else
                            validparam = validparam + 1
                        End If
                        If appointmentrequest.serialNo Is Nothing Then
                        ElseIf appointmentrequest.serialNo.Trim.Length = 0 Then
                        Else
                            validparam = validparam + 1
                            ' A non-blank serialNo replaces sessionCode, so it takes precedence
                            ' over any sessionCode sent with it.
                            appointmentrequest.sessionCode = appointmentrequest.serialNo
                        End If
                        ' The request goes on only when doctor, hospital and session (or serialNo) are non-blank and the date parses.
                        If Not String.IsNullOrWhiteSpace(appointmentrequest.doctorCode) AndAlso Not String.IsNullOrWhiteSpace(appointmentrequest.hospitalCode) AndAlso
                           dateBookAppointment <> "" AndAlso Not String.IsNullOrWhiteSpace(appointmentrequest.sessionCode) Then

                            Dim _appbooking As New AppointmentBLL()
                            Dim hsdto As New HospitalSettingsDto()
                            Dim _settingsBLL As New SettingsBLL()
                            Dim newregister As String = ""
                            Dim regdate As String = ""
                            Dim pnum As String = ""
                            Dim mobileno As String = ""
                            Dim remarks As String = ""
                            Dim patientstatus As String = ""

                            Dim dtConfig As DataTable
                            Dim dtTeleParam As DataTable
                            Dim strTeleconsultEnabled As String
                            Dim strTeleparam As String


                            Dim strAllowRegistration As String = ""
                            Dim strAppModeAllowRegistration = ""
                            Dim appdatetime As DateTime
                            Dim dtAppVal As New DataTable()


                            ' A null patientId is treated as empty.
                            pnum = If(appointmentrequest.patientId, "")

                            ' A supplied patient number marks an existing patient (newregister N),
                            ' and numbers not 10 characters long go through PatientNoConvert.
                            ' Without one, the booking is a new registration (Y) and the mobile
                            ' number is forwarded.
                            If pnum.Trim.Length > 0 Then
                                newregister = "N"
                                If pnum.Trim.Length <> 10 And pnum.Trim.Length > 0 Then

                                    pnum = New PortalUserBLL().PatientNoConvert(pnum)
                                End If

                            Else
                                pnum = ""
                                newregister = "Y"
                                mobileno = appointmentrequest.mobileno
                            End If
                            dtConfig = New PortalUserBLL().GetAppParameterforAPI(appointmentrequest.hospitalCode)

                            ' Booking without a patient number is refused only when
                            ' psc_allowregistration is N, which is also the value used when the
                            ' table, row or column value is missing.
                            strAppModeAllowRegistration = "N"
                            If Not IsNothing(dtConfig) AndAlso dtConfig.Rows.Count > 0 Then
                                If Not (IsDBNull(dtConfig.Rows(0)("psc_allowregistration"))) Then
                                    strAppModeAllowRegistration = dtConfig.Rows(0)("psc_allowregistration")
                                End If
                            End If
                            If strAppModeAllowRegistration = "N" Then
                                If pnum.Trim.Length = 0 Then
                                    Appointment.errorinfo.code = 102
                                    Appointment.errorinfo.message = "appointment without valid patient number not enabled"
                                    Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                                    Appointment.success = False
                                    Appointment.errorlog = "appointment without valid patient number not enabled"
                                    Appointment.data = Nothing
                                    Appointment.message = Nothing
                                    Return Appointment

                                End If
                            End If
                            ' The hospital's AppointmentMode decides both which teleconsultation
                            ' lookup runs and whether the token or the time-based path follows.
                            hsdto = _settingsBLL.GetHospitalSettingsForApi()
                            ' Teleconsultation needs the PatientApp setting MSC_TELECONSULTENABLED
                            ' = Y and then a DOC_TELECONSULT other than N for the doctor. A doctor
                            ' lookup with no row or a null value keeps the default N and is
                            ' refused. If the PatientApp settings table itself is Nothing, neither
                            ' check runs and the request goes on.
                            If appointmentrequest.teleConsult = True Then
                                Dim wTeleEnabled As String = "N"
                                Dim dtInterface As DataTable
                                dtInterface = New PortalUserBLL().GetMobAppSettings("PatientApp")
                                If Not IsNothing(dtInterface) Then
                                    If dtInterface.Rows.Count > 0 AndAlso dtInterface.Rows(0)("MSC_TELECONSULTENABLED").ToString() = "Y" Then

                                        ' In time-based mode the lookup uses doctor, hospital and
                                        ' session; in token mode it uses doctor and hospital only.
                                        If hsdto.AppointmentMode = HospitalSettingsDto.AppointmentModes.TimeBased Then
                                            Dim dt_result As DataTable = New PortalUserBLL().GetTeleconsultEnabled(appointmentrequest.doctorCode, appointmentrequest.hospitalCode,
                                                                     appointmentrequest.sessionCode)
                                            If Not IsNothing(dt_result) AndAlso dt_result.Rows.Count > 0 AndAlso Not IsDBNull(dt_result.Rows(0)("DOC_TELECONSULT")) Then
                                                wTeleEnabled = dt_result.Rows(0)("DOC_TELECONSULT")
                                            End If
                                        ElseIf hsdto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token Then
                                            Dim dt_result As DataTable = New PortalUserBLL().GetTimeTeleconsultEnabled(appointmentrequest.doctorCode, appointmentrequest.hospitalCode)
                                            If Not IsNothing(dt_result) AndAlso dt_result.Rows.Count > 0 AndAlso Not IsDBNull(dt_result.Rows(0)("DOC_TELECONSULT")) Then
                                                wTeleEnabled = dt_result.Rows(0)("DOC_TELECONSULT")
                                            End If
                                        End If

                                        If wTeleEnabled = "N" Then
                                            Appointment.errorinfo.code = 102
                                            Appointment.errorinfo.message = "Teleconsultation is not available for this doctor."
                                            Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                                            Appointment.success = False
                                            Appointment.errorlog = "Teleconsultation is not available for this doctor."
                                            Appointment.data = Nothing
                                            Appointment.message = Nothing
                                            Return Appointment
                                        End If
                                    Else
                                        Appointment.errorinfo.code = 102
                                        Appointment.errorinfo.message = "Teleconsultation is not available."
                                        Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                                        Appointment.success = False
                                        Appointment.errorlog = "Teleconsultation is not available."
                                        Appointment.data = Nothing
                                        Appointment.message = Nothing
                                        Return Appointment


                                    End If
                                End If

                            End If

                            ' In token mode the requested slotNo becomes the token, and no
                            ' consulting-day check is made here. In time-based mode the booking
                            ' date is checked against the doctor's non-consulting weekdays for the
                            ' session.
                            If hsdto.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token Then

                                appointmentrequest.token = appointmentrequest.slotNo
                            Else
                                ' If the re-formatted date does not parse, today's weekday is
                                ' checked instead.
                                If Not _genfun.ConvertToDate(dateBookAppointment, frmdatereceived, "dd/MM/yyyy") Then
                                    frmdatereceived = DateTime.Today
                                End If


                                If Not doctorhaveconsultation(appointmentrequest.doctorCode, frmdatereceived, appointmentrequest.hospitalCode,
                                                              appointmentrequest.sessionCode) Then
                                    Appointment.errorinfo.code = 103
                                    Appointment.errorinfo.message = "Non Consulting Session"
                                    Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                                    Appointment.success = False
                                    Appointment.errorlog = "Non Consulting Session"
                                    Appointment.data = Nothing
                                    Return Appointment
                                End If
                            End If


                            ' Every check has passed. remarks is always empty here, and mobileno
                            ' is filled only for new registrations.
                            Return saveblockedappointment_token(dateBookAppointment, appointmentrequest.hospitalCode, appointmentrequest.doctorCode,
                                                    appointmentrequest.sessionCode, pnum, appointmentrequest.timeSlot,
                                                    appointmentrequest.token, "CH", newregister,
                                                    appointmentrequest.firstname, appointmentrequest.lastname,
                                                    appointmentrequest.gender, appointmentrequest.dob, appapiToken, userToken, mobileno, remarks,
                                                    appointmentrequest.teleConsult)

                        Else
                            Appointment.errorinfo.code = 102
                            Appointment.errorinfo.message = "invalid request"
                            Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                            Appointment.success = False
                            Appointment.errorlog = "invalid request"
                            Appointment.data = Nothing
                        End If
                    Else
                        Appointment.errorinfo.code = 101
                        Appointment.errorinfo.message = "authentication failed"
                        Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                        Appointment.success = False
                        Appointment.errorlog = "authentication failed"
                        Appointment.data = Nothing
                    End If
                Else
                    Appointment.errorinfo.code = 101
                    Appointment.errorinfo.message = "authentication failed"
                    Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                    Appointment.success = False
                    Appointment.errorlog = "authentication failed"
                    Appointment.data = Nothing

                End If


                ' Returns the 101 or 102 failures filled in above that did not return early.
                Return Appointment

            Catch ex As Exception

                ' Unlike the other failures, errorlog here carries the exception message after a
                ' fixed text naming the method.
                Appointment.errorinfo.code = 500
                Appointment.errorinfo.message = "internal server error"
                Appointment.apiVersion = AssemblyInfo.GetVersionNumber()
                Appointment.success = False
                Appointment.errorlog = " from createblockedappointment" & ex.Message
                Appointment.data = Nothing
                Return Appointment
            End Try

        End Function
    End Class



End Namespace
