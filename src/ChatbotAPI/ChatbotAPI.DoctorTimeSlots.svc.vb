' Answers a chatbot request for a doctor's free appointment times on one day, and the fees that
' apply. GetDoctorTimeSlots checks the app-token and usertoken headers and the three required
' request fields. When the hospital books per doctor, it asks appdayview to walk the doctor's
' schedule in slot-length steps. appdayview looks at the requested day and, if that day has no
' free slot, at up to six following days. It returns either that day's free times or a list of
' later dates with free times, and GetDoctorTimeSlots adds registration, consultation, booking and
' total fees only when the requested day itself is bookable.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.Web
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports System.Text

Namespace ChatbotAPI
    Partial Public Class ChatbotAPI
        Implements IChatbotAPI

#Region "Methods"
        '<-- Function to get doctor timeSlots -->
        Function GetDoctorTimeSlots(ByVal timeslotrequest As TimeSlotRequest) As DoctorTimeSlot Implements IChatbotAPI.GetDoctorTimeSlots
            ' objTimeSlots is the one response object that each branch fills and returns; it is
            ' replaced by appdayview's result when slots are looked up.
            Dim objTimeSlots As New DoctorTimeSlot()
            Dim objDept As New DepartmentData()
            Dim almLocale As Boolean = False
            ' REqInt counts the required fields that are present and valid (doctor code, hospital
            ' code, readable date); the lookup runs only when it reaches 3.
            Dim REqInt As Integer
            ' reqDate holds the appointment date rewritten as dd/MM/yyyy, the form appdayview
            ' parses; it stays empty if the date was missing or unreadable.
            Dim reqDate As String = ""
            Try

                ' The values come from the HTTP headers of the incoming WCF request; the usertoken
                ' and app-token pair is what gets authenticated.
                Dim strToken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim strUserid As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userid")
                Dim usertoken As String = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("usertoken")
                ' A missing app-token header becomes an empty string, so the length test below
                ' sends it to the 101 authentication reply instead of throwing.
                If IsNothing(strToken) Then
                    strToken = ""
                End If
                If (strToken.Trim().Length > 0) Then
                    Dim bllLabresultBll As New LabResultBLL()
                    ' The result is held as Object and compared with 1 late-bound; any other value
                    ' ends in the 101 branch.
                    Dim auth_user As Object = (bllLabresultBll.AuthenticateUser(usertoken, strToken))
                    If auth_user = 1 Then
                        ' A blank or whitespace-only value adds nothing to REqInt, so it leads to
                        ' the 102 invalid request reply.
                        If Not timeslotrequest.doctorCode Is Nothing Then
                            If (timeslotrequest.doctorCode.Trim().Length = 0) Then

                            Else
                                REqInt += 1
                            End If
                        End If
                        If Not timeslotrequest.hospitalCode Is Nothing Then
                            If timeslotrequest.hospitalCode.Trim().Length = 0 Then

                            Else
                                REqInt += 1
                            End If
                        End If
                        If Not timeslotrequest.appointmentDate Is Nothing Then
                            If timeslotrequest.appointmentDate.Trim().Length = 0 Then

                            Else
                                Dim dtdate As Date
                                ' The date must parse in yyyy/MM/dd form; an unreadable date
                                ' leaves REqInt short of 3 and reqDate empty.
                                If _genFun.ConvertToDate(timeslotrequest.appointmentDate, dtdate, "yyyy/MM/dd") Then
                                    reqDate = dtdate.ToString("dd/MM/yyyy")
                                    REqInt += 1
                                End If
                            End If
                        End If

                        If (REqInt = 3) Then
                            Dim appfee As New ApplicableFees()
                            Dim bllApp As New AppointmentBLL()
                            Dim objHospitalSettings As New HospitalSettingsDto
                            Dim objSettingsBLL As New SettingsBLL()
                            ' Hospital settings decide whether this is a central hospital, passed
                            ' on as Y or N, and whether appointments are booked per doctor.
                            objHospitalSettings = objSettingsBLL.GetHospitalSettingsForApi
                            Dim centralhospital As String

                            If objHospitalSettings.CentralHospital Then
                                centralhospital = "Y"
                            Else
                                centralhospital = "N"
                            End If
                            ' Only the per-doctor appointment mode runs the slot search, with the
                            ' fixed argument DM; in any other mode objTimeSlots stays the freshly
                            ' built object.
                            If (objHospitalSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Doctor) Then
                                objTimeSlots = appdayview(reqDate, timeslotrequest.hospitalCode, timeslotrequest.doctorCode, "DM", centralhospital)
                            End If

                            ' appdayview sets bookingAvailable to True only when the requested day
                            ' itself has free slots, so fees are worked out only then; a reply
                            ' that lists other dates skips this block.
                            If Not IsNothing(objTimeSlots.data) Then
                                If (objTimeSlots.data.bookingAvailable = True) Then
                                    Dim bllpatient As New PatientBLL
                                    Dim objPat As New PatientDto
                                    Dim dtt As New DateTime
                                    Dim objfeecalc As New AppFeeCalcDTO
                                    Dim objcriteria As New Criteria
                                    Dim pno As String = timeslotrequest.patientId & ""

                                    ' A 10-character patient number is used as it is. Any other
                                    ' non-empty value goes through PatientNoConvert, and & ""
                                    ' turns a Nothing patientId or result into "".
                                    If Not (pno.Trim().Length = 10) Then
                                        If pno.Trim().Length > 0 Then
                                            Dim portaluserBLL As New PortalUserBLL()
                                            pno = portaluserBLL.PatientNoConvert(pno) & ""
                                        End If
                                    End If
                                    ' The date is parsed again into a DateTime for the fee
                                    ' calculation, falling back to today if it can't be read.
                                    If (timeslotrequest.appointmentDate = "") Then
                                        dtt = System.DateTime.Today()
                                    Else
                                        If Not _genFun.ConvertToDate(timeslotrequest.appointmentDate, dtt, "yyyy/MM/dd") Then
                                            dtt = System.DateTime.Today()
                                        End If
                                    End If

                                    ' With a patient number, the first patient matching PtNo is
                                    ' used; without one, a placeholder patient with an empty
                                    ' number and today's renewal date stands in so fees can still
                                    ' be computed.
                                    If (pno.Length > 0) Then
                                        objcriteria.Add("PtNo", "=", pno, "")
                                        objPat = bllpatient.Retrieve(objcriteria)(0)
                                    Else
                                        objPat = New PatientDto
                                        objPat.PtNo = ""
                                        objPat.PtdRenewDate = Date.Today
                                    End If

                                    ' A Nothing first result is replaced with the same placeholder
                                    ' patient.
                                    If IsNothing(objPat) Then
                                        objPat = New PatientDto
                                        objPat.PtNo = ""
                                        objPat.PtdRenewDate = Date.Today
                                    End If
                                    ' MultiHospitalCode ties the fee lookup, and the teleconsult
                                    ' lookup below, to the requested hospital.
                                    objPat.MultiHospitalCode = timeslotrequest.hospitalCode

                                    objfeecalc.RequiredDate = dtt

                                    objfeecalc.Doctor = timeslotrequest.doctorCode
                                    ' GetFeesForPatient returns rows told apart by the typ column:
                                    ' RN is the registration fee, CN the consultation fee, and any
                                    ' other value the booking fee.
                                    Dim fees As DataTable = New AppointmentBLL().GetFeesForPatient(objPat, objfeecalc, "PATIENTPORTAL", "D")

                                    If (Not IsNothing(fees)) AndAlso fees.Rows.Count > 0 Then
                                        ' If two rows share a typ, the later row overwrites the
                                        ' value set by the earlier one.
                                        For lp As Integer = 0 To fees.Rows.Count - 1
                                            If fees.Rows(lp).Item("typ").ToString() = "RN" Then
                                                objTimeSlots.data.regFee = fees.Rows(lp).Item("fee").ToString()
                                            ElseIf (fees.Rows(lp).Item("typ").ToString() = "CN") Then
                                                ' feescolumn must hold at least two comma-separated
                                                ' numbers whose product over 100 is taken off FEE;
                                                ' empty parts count as 0. For example FEE 500 with
                                                ' feescolumn 20,25 gives 500 - (20 * 25) / 100 =
                                                ' 495. With fewer than two parts, arConsult(1)
                                                ' throws and the catch returns code 500.
                                                Dim arConsult() As String = fees.Rows(lp).Item("feescolumn").split(",")
                                                If (arConsult(0) = "") Then
                                                    arConsult(0) = "0"
                                                End If
                                                If (arConsult(1) = "") Then
                                                    arConsult(1) = "0"
                                                End If
                                                Dim pconsultfees As String
                                                ' For a teleconsult-enabled request, the first
                                                ' ConsultFee row for the hospital, doctor and
                                                ' patient scheme takes priority; the FEE formula is
                                                ' the fallback when no such row exists.
                                                If timeslotrequest.teleConsultEnabled = True Then
                                                    'Mobile Enable Doctor
                                                    Dim TelefeesTbl As DataTable = New AppointmentBLL().GetTeleconsultFeesForPatient(objPat.MultiHospitalCode, timeslotrequest.doctorCode, objPat.SchemeCode)
                                                    If (Not IsNothing(TelefeesTbl)) AndAlso TelefeesTbl.Rows.Count > 0 Then
                                                        pconsultfees = TelefeesTbl.Rows(0).Item("ConsultFee").ToString
                                                    Else
                                                        'Calculate normal consultation fees for Mobile Enable Doctor
                                                        pconsultfees = fees.Rows(lp).Item("FEE") - (Convert.ToDecimal(arConsult(0)) * Convert.ToDecimal(arConsult(1))) / 100
                                                    End If
                                                Else
                                                    'Calculate normal consultation fees for normal Doctor
                                                    pconsultfees = fees.Rows(lp).Item("FEE") - (Convert.ToDecimal(arConsult(0)) * Convert.ToDecimal(arConsult(1))) / 100
                                                End If

                                                ' The consultation fee is stored as text, like the
                                                ' other fee fields.
                                                objTimeSlots.data.consultFee = pconsultfees.ToString()
                                            Else
                                                ' Any typ other than RN or CN is taken as the
                                                ' booking fee.
                                                objTimeSlots.data.bookingFee = fees.Rows(lp).Item("fee").ToString()
                                            End If
                                        Next

                                        ' Val reads the leading number of each fee text, so the
                                        ' sum is formed before missing fees are set to 0; for
                                        ' example 100, 495 and 50 give a sumFee of 645.
                                        objTimeSlots.data.sumFee = Val(objTimeSlots.data.regFee) + Val(objTimeSlots.data.consultFee) + Val(objTimeSlots.data.bookingFee)

                                        ' Fee fields still Nothing here, because no row of that
                                        ' typ came back, are set to 0 so the response carries a
                                        ' number for each.
                                        If IsNothing(objTimeSlots.data.consultFee) Then
                                            objTimeSlots.data.consultFee = 0
                                        End If
                                        If IsNothing(objTimeSlots.data.regFee) Then
                                            objTimeSlots.data.regFee = 0
                                        End If
                                        If IsNothing(objTimeSlots.data.bookingFee) Then
                                            objTimeSlots.data.bookingFee = 0
                                        End If
                                        If IsNothing(objTimeSlots.data.sumFee) Then
                                            objTimeSlots.data.sumFee = 0
                                        End If
                                    Else
                                        ' With no fee rows, the success flag set by appdayview is
                                        ' left as it is; only the message tells the caller that
                                        ' fees are missing.
                                        objTimeSlots.message = ("could not find any fee for the patient")
                                    End If
                                    Dim requestedDate As New DateTime
                                    ' reqDate is parsed back from dd/MM/yyyy so that requestedDate
                                    ' goes out as yyyy-MM-dd.
                                    _genFun.ConvertToDate(reqDate, requestedDate, "dd/MM/yyyy")


                                    objTimeSlots.data.requestedDate = requestedDate.ToString("yyyy-MM-dd")
                                    ' The timestamp is local time with milliseconds and the UTC
                                    ' offset, in the form yyyy-MM-ddTHH:mm:ss.fff+hh:mm.
                                    objTimeSlots.data.currentTimestamp = System.DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                    objTimeSlots.apiVersion = AssemblyInfo.GetVersionNumber()
                                End If
                            Else
                                objTimeSlots.apiVersion = AssemblyInfo.GetVersionNumber()
                                ' This branch runs when appdayview returned no data.
                                ' DateTime.Parse reads appointmentDate with the current culture,
                                ' and text it can't read throws into the catch, which turns the
                                ' reply into code 500.
                                Dim convertdtym As DateTime = DateTime.Parse(timeslotrequest.appointmentDate)
                            End If

                            ' Completed lookups return here, whatever success flag appdayview set.
                            Return objTimeSlots
                        Else
                            ' Code 102 means a required field was missing, blank or not a
                            ' yyyy/MM/dd date.
                            objTimeSlots.errorinfo.code = 102
                            objTimeSlots.errorinfo.message = "invalid request"
                            objTimeSlots.apiVersion = AssemblyInfo.GetVersionNumber()
                            objTimeSlots.success = False
                            objTimeSlots.data = Nothing
                        End If
                    Else
                        ' A failed authentication and a missing app-token share code 101 and an
                        ' empty data section.
                        objTimeSlots.errorinfo.code = 101
                        objTimeSlots.errorinfo.message = "authentication failed"
                        objTimeSlots.apiVersion = AssemblyInfo.GetVersionNumber()
                        objTimeSlots.success = False
                        objTimeSlots.data = Nothing

                    End If
                Else
                    objTimeSlots.errorinfo.code = 101
                    objTimeSlots.errorinfo.message = "authentication failed"
                    objTimeSlots.apiVersion = AssemblyInfo.GetVersionNumber()
                    objTimeSlots.success = False
                    objTimeSlots.data = Nothing
                End If
                Return objTimeSlots

            Catch ex As Exception
                ' Any exception is logged with the method name, message, request URL and source,
                ' then turned into a generic 500 reply. errorinfo is rebuilt here so it exists
                ' even where an earlier step set it to Nothing.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                objTimeSlots.errorinfo = New ErrorInfo()
                objTimeSlots.errorinfo.code = 500
                objTimeSlots.errorinfo.message = "internal server error"
                objTimeSlots.apiVersion = AssemblyInfo.GetVersionNumber()
                objTimeSlots.success = False
                objTimeSlots.data = Nothing
            End Try
            Return objTimeSlots
        End Function

        ''' <summary>
        ''' Searches from bookingdate for up to seven days and builds the DoctorTimeSlot reply. Days
        ''' before the grace limit and hospital holidays are skipped. On a working day, each
        ''' schedule row is walked from fromtime to totime in steps of slotduation minutes, jumping
        ''' over blocked ranges, breaks and booked appointments and recording each free start. If
        ''' the first day has free slots, the method stops with bookingAvailable True; otherwise it
        ''' returns the later dates with free slots, or error 107 if there are none.
        ''' </summary>
        Private Shared Function appdayview(bookingdate As String, hospitalcode As String, doctorcode As String, ByVal advfrom As String, ByVal hos As String) As DoctorTimeSlot
            Dim _genFun As New GenFunction()
            Dim bllAppointment As New AppointmentBLL()
            Dim bllAppBlock As New AppBlockBLL()
            Dim bllSchedule As New ScheduleBLL
            Dim bapp As Boolean = True
            Dim doctorList As List(Of DoctorDto) = New List(Of DoctorDto)()
            Dim bllDoctor As New DoctorBLL()
            Dim AppBlockTbl As New DataTable
            Dim holConvert As Date
            Dim scheduleTbl As New DataTable
            Dim appTbl As New DataTable
            Dim limt As Integer = 0

            Dim str As New Text.StringBuilder()
            Dim grace_day As Integer
            Dim reqDate As Date
            Dim TimeSlot_Status As Boolean = True
            Dim doctorLeaveTbl As DataTable
            Dim docleave As Boolean = False
            Dim fromtime As Date
            ' gridlocale is the running slot number. It starts at 1, grows by one each step and by
            ' the extra slots a block, break or booking covers, and is not reset between schedule
            ' rows or days.
            Dim gridlocale As Integer = 1
            ' priodictor_Fetch is set once a later day (k of 2 or more) has a free slot; it picks
            ' the outcome after the loop.
            Dim priodictor_Fetch As Boolean = False
            Dim gridcancel As String = ""
            Dim apptransfer As String = ""
            ' locale_capacity is the number of slots the current step covers; it carries over
            ' between steps and sets how far fromtime moves.
            Dim locale_capacity As Integer
            Dim objHospital As New HospitalDto()
            Dim objHospitalBLL As New HospitalBLL()
            Dim objCriteria As New Criteria
            Dim objAppTimeSlot As New DoctorTimeSlot
            Dim ishhol As Boolean = False
            Dim holDescription As String = ""
            Dim time_val As String = ""
            ' availableDates collects later dates with free slots, in dd-MM-yyyy form.
            Dim availableDates As New List(Of String)()
            ' today is the earliest bookable date: now plus the grace days. If the grace parameter
            ' row is missing, it keeps the default Date value (year 1), so no date counts as too
            ' early.
            Dim today As Date
            Try
                ' bookingdate arrives as dd/MM/yyyy; empty or unreadable text falls back to today.
                If bookingdate = "" Then
                    reqDate = System.DateTime.Today()
                Else
                    If Not _genFun.ConvertToDate(bookingdate, reqDate, "dd/MM/yyyy") Then
                        reqDate = System.DateTime.Today()
                    End If
                End If
                Dim dtGetSchedulereadmentDT As DataTable = New PortalUserBLL().GetMobPortalParameterforAPI()
                If Not IsNothing(dtGetSchedulereadmentDT) Then
                    If dtGetSchedulereadmentDT.Rows.Count > 0 Then
                        ' PSN_APPGRACEDAY is a day offset; with a value of 2, any date before the
                        ' day after tomorrow is skipped.
                        grace_day = dtGetSchedulereadmentDT.Rows(0)("PSN_APPGRACEDAY")
                        Dim dtt As DateTime = DateTime.Now
                        Dim dtres As DateTime = dtt.AddDays(grace_day)
                        today = dtres.Date
                    End If
                End If
                ' k counts the days looked at, one per pass. It goes up on every pass, including
                ' skipped days, so the loop covers at most seven calendar days.
                Dim k As Integer = 1
                Do
                    ' A date inside the grace period is skipped and the next day is tried; success
                    ' stays False for that pass.
                    If reqDate < today Then
                        objAppTimeSlot.success = False
                        objAppTimeSlot.message = "Time slot not available "
                        reqDate = reqDate.AddDays(1)
                    Else
                        ishhol = False
                        ' Each holiday date is formatted to dd/MM/yyyy and parsed back, so only
                        ' the date part is compared with reqDate.
                        Dim dtholidays As DataTable = New AppointmentBLL().GetHospitalHolidays(hospitalcode.Trim())
                        If Not IsNothing(dtholidays) Then
                            If dtholidays.Rows.Count > 0 Then
                                For Each dr As DataRow In dtholidays.Rows
                                    Dim shol As String = _genFun.GetDateString(dr("hod_date"), "dd/MM/yyyy")
                                    _genFun.ConvertToDate(shol, holConvert, "dd/MM/yyyy")
                                    If reqDate = holConvert Then
                                        ishhol = True
                                        holDescription = (If(Not IsDBNull(dr("hoc_desc")), dr("hoc_desc"), ""))
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                        ' On a holiday, the message names the holiday and the search moves to the
                        ' next day.
                        If ishhol Then
                            objAppTimeSlot.success = False
                            objAppTimeSlot.message = "hospital holiday-" & holDescription.Trim()
                            reqDate = reqDate.AddDays(1)
                        Else
                            ' The schedule, bookings, slot blocks and leave are loaded for this
                            ' single day and filtered in memory below.
                            scheduleTbl = bllSchedule.GetScheduleForDoctor(doctorcode, reqDate, reqDate, hospitalcode)
                            appTbl = bllAppointment.GetAppointmentAsDtForApi(doctorcode, reqDate, reqDate, hospitalcode)   'Get Doctor Appointment.
                            AppBlockTbl = bllAppBlock.GetAppSlotBlockingForDoctor(hospitalcode, doctorcode, reqDate, reqDate)
                            doctorLeaveTbl = New AppointmentBLL().GetDoctorsLeaveFortheDayForApi(doctorcode, reqDate, hospitalcode.Trim)

                            Dim dtParameter As DataTable = New PortalUserBLL().GetPortalGeneralSettings(hospitalcode)
                            ' TimeSlot_Status records whether this day produced at least one free
                            ' slot; it drives the availableDates check.
                            TimeSlot_Status = False
                            ' Only this doctor's schedule rows are walked; FilterLiteral keeps a
                            ' quote in the code from breaking the filter.
                            Dim selScheduleRows() As DataRow = scheduleTbl.Select("[doccode]='" & FilterLiteral(doctorcode.ToString()) & "'")
                            For count As Integer = 0 To selScheduleRows.Length - 1
                                Dim scheduleRow As DataRow = selScheduleRows(count)
                                bapp = True
                                fromtime = scheduleRow("fromtime")

                                Dim publicbookedcount As Integer = New PortalUserBLL().GetAppointmentCount(hos, doctorcode, hospitalcode)
                                ' The end time is inclusive, so a step that lands exactly on
                                ' totime is still offered.
                                While (fromtime <= scheduleRow("totime"))
                                    ' Times are compared as HHmm numbers, so 09:30 becomes 930, to
                                    ' match the numeric from and to columns of the leave, block
                                    ' and booking tables.
                                    Dim tempVar As Double = Val(fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture))
                                    Dim selString As String = "[do_code]='" & FilterLiteral(doctorcode) & "' and " & tempVar & " >= [st_time] and " & tempVar & "<=[en_time] "
                                    ' Leave covering the current step ends the whole search at
                                    ' once with error 107 and no data, even if other days might be
                                    ' free.
                                    If doctorLeaveTbl.Rows.Count > 0 Then
                                        Dim selLeaveDoctorRows() As DataRow = doctorLeaveTbl.Select(selString)
                                        If selLeaveDoctorRows.Count > 0 Then
                                            docleave = True
                                        End If
                                    End If
                                    If docleave Then
                                        docleave = False
                                        objAppTimeSlot.success = False
                                        objAppTimeSlot.data = Nothing
                                        objAppTimeSlot.message = Nothing
                                        objAppTimeSlot.errorinfo = New ErrorInfo()
                                        objAppTimeSlot.errorinfo.code = 107
                                        objAppTimeSlot.errorinfo.message = "doctor on leave."
                                        Return objAppTimeSlot
                                    End If

                                    Dim selblock_str As String = ""
                                    ' Each step first takes the next slot number; the branches
                                    ' below add the extra numbers a multi-slot range covers.
                                    gridlocale += 1
                                    selblock_str = "[ab_doctorcode]='" & FilterLiteral(doctorcode) & "' and "
                                    selblock_str &= Val(fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [ab_appnfrom] and "
                                    selblock_str &= Val(fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " <= [ab_appnto] "
                                    selblock_str &= " and [APC_BLOCKTYPE] IN ('P','A') "
                                    ' A block of type P or A covering this time makes the step
                                    ' jump over the whole block.
                                    Dim selAppblockRows() As DataRow = AppBlockTbl.Select(selblock_str)
                                    If selAppblockRows.Count > 0 Then
                                        Dim blockcnt As Integer = DateAndTime.DateDiff(DateInterval.Minute, selAppblockRows(0)("ab_appfrom"), selAppblockRows(0)("ab_appto"))

                                        ' The step skips the block's length in slots plus one. A
                                        ' block from 10:00 to 10:30 with 15-minute slots gives 30
                                        ' / 15 + 1 = 3, so fromtime moves 45 minutes and
                                        ' gridlocale grows by 2 more. The Double result is rounded
                                        ' when assigned to Integer, so 25 / 15 + 1 becomes 3.
                                        locale_capacity = blockcnt / scheduleRow("slotduation") + 1
                                        If locale_capacity > 1 Then
                                            gridlocale = gridlocale + locale_capacity - 1
                                        End If

                                    ElseIf ((fromtime >= scheduleRow("breakstarttime")) And (fromtime < scheduleRow("breakendtime"))) Then

                                        'Calculate the count of slot based on Break time
                                        Dim cntt As Integer = DateAndTime.DateDiff(DateInterval.Minute, scheduleRow("breakstarttime"), scheduleRow("breakendtime"))

                                        ' Inside a break, the step jumps the full break length
                                        ' with no +1. A 13:00 to 14:00 break with 15-minute slots
                                        ' gives 60 / 15 = 4, a 60-minute jump measured from
                                        ' fromtime rather than from the break start.
                                        locale_capacity = cntt / scheduleRow("slotduation")

                                        If (locale_capacity > 1) Then
                                            gridlocale = gridlocale + locale_capacity - 1 'gridlocale pass the local slot count from one block time to another block time... 
                                        End If


                                    Else
                                        Dim selAppblockAppointment As String = ""
                                        ' Only bookings not marked cancelled, whose numeric from
                                        ' and to columns cover this time, count as taken.
                                        selAppblockAppointment = "[apbk_doctorcode]='" & FilterLiteral(doctorcode) & "' and " & " [apbk_appcancel]='N' and "
                                        selAppblockAppointment &= Val(fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " >= [apbk_appnfrom] and "
                                        selAppblockAppointment &= Val(fromtime.ToString("HHmm", System.Globalization.CultureInfo.InvariantCulture)) & " <= [apbk_appnto] "
                                        Dim selAppblockAppoinmentRows() As DataRow = appTbl.Select(selAppblockAppointment)
                                        If selAppblockAppoinmentRows.Count > 0 Then
                                            Dim blockcnt As Integer = DateAndTime.DateDiff(DateInterval.Minute, selAppblockAppoinmentRows(0)("ApBK_AppFrom"), selAppblockAppoinmentRows(0)("ApBK_AppTo"))

                                            ' Like a block, a booking skips its length in slots
                                            ' plus one; a 20-minute booking with 10-minute slots
                                            ' gives 20 / 10 + 1 = 3 slots, or 30 minutes.
                                            locale_capacity = blockcnt / scheduleRow("SlotDuation") + 1
                                            If locale_capacity > 1 Then
                                                gridlocale = gridlocale + locale_capacity - 1
                                            End If
                                        Else
                                            ' No leave, block, break or booking covers this time,
                                            ' so it is offered as a free slot.
                                            TimeSlot_Status = True
                                            Dim objAppTimeSlotList As New TimeSlots()


                                            ' slotNo is the running grid number and serialNo the
                                            ' schedule code of the row the slot came from.
                                            objAppTimeSlotList.slotNo = gridlocale
                                            objAppTimeSlotList.serialNo = scheduleRow("schedulecode")

                                            objAppTimeSlotList.timeSlot = fromtime.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)
                                            ' Slots from later days go into the same list, which
                                            ' is not cleared between days.
                                            objAppTimeSlot.data.timeSlotList.Add(objAppTimeSlotList)
                                            ' A free slot advances fromtime by one slot length.
                                            locale_capacity = 1

                                        End If
                                    End If
                                    ' A range shorter than half a slot rounds to 0, as a 5-minute
                                    ' break with 15-minute slots does (0.33). Forcing 1 keeps
                                    ' fromtime moving so the While loop ends.
                                    If locale_capacity = 0 Then
                                        locale_capacity = 1
                                    End If
                                    ' The next step starts after the slots this step covered.
                                    fromtime = fromtime.AddMinutes((scheduleRow("slotduation") * locale_capacity))

                                End While
                                ' From the second pass on, the day is added in dd-MM-yyyy form,
                                ' once, when it has a free slot. priodictor_Fetch then marks
                                ' that another date was found.
                                If k >= 2 AndAlso TimeSlot_Status AndAlso Not availableDates.Contains(reqDate.ToString("dd-MM-yyyy")) Then
                                    Dim items() As String = availableDates.ToArray()
                                    Dim st As String = reqDate.ToString("dd-MM-yyyy")
                                    availableDates.Add(st)
                                    objAppTimeSlot.data.availableDateList = availableDates
                                    priodictor_Fetch = True

                                End If
                            Next count

                            ' On the first day, any free slot makes the requested date bookable;
                            ' the date list is dropped and the search stops below.
                            If objAppTimeSlot.data.timeSlotList.Count > 0 And k = 1 Then
                                objAppTimeSlot.success = True
                                objAppTimeSlot.data.bookingAvailable = True
                                objAppTimeSlot.data.doctorCode = doctorcode
                                objAppTimeSlot.data.hospitalCode = hospitalcode
                                objAppTimeSlot.errorinfo = Nothing
                                objAppTimeSlot.data.availableDateList = Nothing
                            ElseIf objAppTimeSlot.data.timeSlotList.Count > 0 And k >= 2 Then
                                ' On a later day, the reply marks the requested date as not
                                ' bookable and reports it as requestedDate, while the search goes
                                ' on.
                                objAppTimeSlot.success = True
                                objAppTimeSlot.data.bookingAvailable = False
                                Dim requestedDate As New DateTime
                                _genFun.ConvertToDate(bookingdate, requestedDate, "dd/MM/yyyy")
                                objAppTimeSlot.data.requestedDate = requestedDate.ToString("yyyy-MM-dd")
                                objAppTimeSlot.errorinfo = Nothing
                                objAppTimeSlot.data.doctorCode = doctorcode
                                objAppTimeSlot.data.hospitalCode = hospitalcode
                            Else
                                ' No free slot on this day.
                                objAppTimeSlot.success = False
                            End If

                            If (bapp = False) Then
                                objAppTimeSlot.success = False
                                objAppTimeSlot.message = Nothing
                                objAppTimeSlot.errorinfo.code = 107
                                objAppTimeSlot.errorinfo.message = "There is no schedule found for this week.Please select another date."
                                Return objAppTimeSlot
                            End If
                            ' A day without slots moves the search to the next date and clears the
                            ' holiday or grace message.
                            If objAppTimeSlot.success = False Then
                                reqDate = reqDate.AddDays(1)
                                objAppTimeSlot.message = ""
                            Else
                                ' Success on the first day ends the loop with the slots in hand.
                                If objAppTimeSlot.success = True And k = 1 Then
                                    Exit Do
                                ElseIf objAppTimeSlot.success = True And k <= 7 Then
                                    ' After a free later day, the search carries on until seven
                                    ' days are covered, to collect more dates.
                                    reqDate = reqDate.AddDays(1)
                                    objAppTimeSlot.message = ""
                                Else
                                    Exit Do
                                End If
                            End If
                        End If
                    End If
                    k += 1
                Loop While k <= 7
                ' If k is still 1, the first day was bookable and the reply goes back as built.
                ' Otherwise it becomes a list of later dates, with no slot list, all fees 0 and
                ' bookingAvailable False.
                If k >= 2 And priodictor_Fetch Then
                    objAppTimeSlot.success = True
                    objAppTimeSlot.data.bookingAvailable = False
                    objAppTimeSlot.data.doctorCode = doctorcode
                    objAppTimeSlot.data.hospitalCode = hospitalcode
                    Dim requestedDate As New DateTime
                    ' requestedDate echoes the caller's original date, not the last date looked
                    ' at.
                    _genFun.ConvertToDate(bookingdate, requestedDate, "dd/MM/yyyy")
                    objAppTimeSlot.data.requestedDate = requestedDate.ToString("yyyy-MM-dd")
                    objAppTimeSlot.errorinfo = Nothing
                    objAppTimeSlot.data.timeSlotList = Nothing
                    objAppTimeSlot.data.regFee = 0
                    objAppTimeSlot.data.sumFee = 0
                    objAppTimeSlot.data.consultFee = 0
                    objAppTimeSlot.data.bookingFee = 0
                ElseIf k >= 2 And Not priodictor_Fetch Then
                    ' No later date had a free slot within the seven days, so the reply is error
                    ' 107 with no data.
                    objAppTimeSlot.success = False
                    objAppTimeSlot.data = Nothing
                    objAppTimeSlot.message = Nothing
                    objAppTimeSlot.errorinfo.code = 107
                    objAppTimeSlot.errorinfo.message = "There is no schedule found for this week.Please select another date."
                    Return objAppTimeSlot
                End If
                ' Reached with the first day's slots, or with the list of later dates.
                Return objAppTimeSlot
            Catch ex As Exception
                ' Exceptions are logged and the reply returns with success False; fields already
                ' set are left as they were.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                objAppTimeSlot.success = False
                Return objAppTimeSlot
            End Try
        End Function

        ''' <summary>
        ''' Doubles each single quote so a value can sit inside a quoted DataTable.Select literal;
        ''' for example A'B becomes A''B, and Nothing gives an empty string.
        ''' </summary>
        Private Shared Function FilterLiteral(ByVal value As String) As String
            If value Is Nothing Then
                Return ""
            End If
            Return value.Replace("'", "''")
        End Function
#End Region
    End Class
End Namespace
