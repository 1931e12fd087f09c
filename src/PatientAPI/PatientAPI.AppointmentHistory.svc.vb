' Serves the patient app's appointment history for one member: it authenticates the caller from
' HTTP headers, reads hospital and mobile-app settings, queries appointments, and maps each
' database row onto a response item. Authentication runs in a fixed order: app-token, then
' userToken, then the UserId and userToken pair, and each failure answers code 101. The hospital's
' AppointmentMode picks one of two near-parallel branches: time-slot items from
' GetappointmenthistorytimeForAPI or token items from GetappointmenthistorytokenForAPI. Both
' branches share the date-window rule, the status mapping and the receipt-link building. Values
' read once before the loop (host address, receipt flag, image path, patient number and name) feed
' the per-row mapping, and any exception is logged and turned into a code 500 response with no
' data.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.IO.StringWriter
Imports System.Dynamic
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.ComponentModel
Imports paytm
Imports System.Web
Imports DotNetIntegrationKit

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI
        ''' <summary>
        ''' Takes memberId, type, startDate, hospitalCode, doctorCode and showCancelled from the
        ''' request body and the credentials from headers. It answers 101 for failed authentication,
        ''' 102 for a startDate that is not yyyy/MM/dd, 500 for any exception, and otherwise success
        ''' with a possibly empty list.
        ''' </summary>
        Public Function AppointmentHistory(ByVal appointmentreq As AppointmentRequest) As appointmentData Implements IPatientAPI.AppointmentHistory
            Dim _appointmentInfoTime As appointmentInfoTime
            Dim response As New appointmentData
            Dim _appointmentInfotoken As appointmentInfoToken
            Dim _appointmentdto As New AppointmentDto
            Dim dtrecentDoc As New DataTable
            Dim _portaluser As New PortalUserBLL
            Dim _setting As New SettingsBLL
            Dim dbdata As New GenFunction
            Dim hspsetting As New HospitalDto
            Dim _appointmentbllTok As New AppointmentBLL
            Dim hopitalsettings As New HospitalSettingsDto
            Dim recentdoc As RecentDoctorList
            Dim _appointmentList As New appointmentList
            Dim _appointmentTokenList As List(Of appointmentInfoToken)
            Dim appointUsr As Boolean
            Dim UsrToken As Boolean
            Dim datevalue As DateTime
            ' Captured once so that every end-date clamp in this call compares against the same
            ' instant.
            Dim mytoday As Date = DateTime.Now
            Dim pt_no As String = ""
            ' Key passed to GetImagePath; the same literal selects the mobile settings row further
            ' down.
            Dim hostName As String = "PatientApp"
            Dim hostIP As String
            Dim hospImage As String
            Dim patName As String = ""
            Dim strCMD As String = ""
            Dim pay_date As Date
            Dim appoint_date1 As Date
            Dim StrShowAppointReceipt As String = ""
            ' Receives the parsed startDate; the three-month window is measured from it.
            Dim seven_old_date As Date
            ' Stays at the Date default of year 1, January 1 when startDate is empty, and that
            ' default still reaches the query and, in some paths, the response.
            Dim endDate As Date
            ' Holds the header dump written to the transaction log, with token values masked.
            Dim fulljson As String
            Try
                ' Headers come from the WCF HTTP request property; a header that was not sent
                ' reads as Nothing.
                Dim req As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim hdnQueryToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim hdnQueryUserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserId")
                Dim hdnQueryUserToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                ' Only app-token is normalised from Nothing to empty; UserId and userToken are
                ' passed on as read, possibly Nothing.
                If IsNothing(hdnQueryToken) Then
                    hdnQueryToken = ""
                End If
                ' A blank or whitespace-only app-token is refused before any database lookup is
                ' made.
                If hdnQueryToken.Trim.Length <= 0 Then
                    response.errorinfo.code = 101
                    response.errorinfo.message = "Authentication Failed"
                    response.apiVersion = AssemblyInfo.GetVersionNumber
                    response.success = False
                    Return response
                End If
                'usr_token verifying with the database which we send at registration time
                If hdnQueryToken.Trim.Length > 0 Then
                    ' Each check opens a new PortalUserBLL; a false result from any of the three
                    ' steps lands in one of the 101 branches near the end.
                    appointUsr = New PortalUserBLL().VerifyAppToken(hdnQueryToken, "AppToken")
                    If appointUsr = True Then
                        UsrToken = New PortalUserBLL().VerifyAppToken(hdnQueryUserToken, "UserToken")
                        If UsrToken = True Then
                            ' The UserId header must pair with the userToken in at least one row;
                            ' an empty table answers 101 with data cleared.
                            Dim dtUser As DataTable = New PortalUserBLL().VerifyUserId(hdnQueryUserId, hdnQueryUserToken)
                            If dtUser.Rows.Count > 0 Then
                                hopitalsettings = _setting.GetHospitalSettingsForApi
                                hospImage = New PortalUserBLL().GetImagePath(hostName)
                                ' Resolves the member to a patient number for this user. With no
                                ' row, pt_no and patName stay empty, the history query still runs
                                ' with an empty patient number, and receipt links are skipped.
                                Dim dtPtNo As DataTable = New PortalUserBLL().GetpatientID(hdnQueryUserId, appointmentreq.memberId)
                                If dtPtNo.Rows.Count > 0 Then
                                    pt_no = dtPtNo.Rows(0)("PT_NO").ToString.Trim
                                    patName = New PortalUserBLL().Getpatientname(pt_no)
                                    ' Guards against a Nothing result so the later Trim and IIf
                                    ' calls on patName cannot fail.
                                    If String.IsNullOrEmpty(patName) Then
                                        patName = ""
                                    End If
                                End If

                                ' Rows(0) is read without a count check, so a missing settings row
                                ' throws and ends the call in the 500 handler.
                                Dim dtlSet As DataTable = New PortalUserBLL().GetMobAppSettings("PatientApp")
                                hostIP = dtlSet.Rows(0)("MSC_HOSTIPADDRESS").ToString
                                ' Only the exact value "Y" turns on the receipt links built inside
                                ' the loops.
                                StrShowAppointReceipt = dtlSet.Rows(0)("MSC_SHOWAPPOINTMENTRECIEPT").ToString
                                ' A mode that matches neither branch queries nothing and reaches
                                ' the shared Return below with the response as constructed.
                                If hopitalsettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Date Then
                                    If appointmentreq.startDate <> "" Then
                                        ' startDate must be yyyy/MM/dd. Any other value
                                        ' answers 102.
                                        If Not dbdata.ConvertToDate(appointmentreq.startDate, seven_old_date, "yyyy/MM/dd") Then
                                            response.errorinfo.code = 102
                                            response.errorinfo.message = "Invalid date"
                                            response.apiVersion = AssemblyInfo.GetVersionNumber
                                            response.success = False
                                            response.data = Nothing
                                            Return response
                                        End If
                                        ' Window example: a start of day 10 gives an end of day 10
                                        ' three months later; if that lies in the future, it is
                                        ' cut back to now. AddMonths clamps the day, so day 31
                                        ' plus three months lands on day 30 of a 30-day month.
                                        endDate = seven_old_date.AddMonths(3)
                                        If endDate > mytoday Then
                                            endDate = mytoday
                                        End If
                                        ' The response echoes the end date with dashes, while the
                                        ' query below receives it with the culture date separator
                                        ' through the yyyy/MM/dd pattern.
                                        response.data.endDate = endDate.ToString("yyyy-MM-dd")
                                        response.data.startDate = appointmentreq.startDate
                                    End If
                                    ' With no startDate, endDate still holds the year-1 default,
                                    ' so that value is what goes to the query as the end bound.
                                    Dim endapt As String = endDate.ToString("yyyy/MM/dd")
                                    ' Blanks both echoed dates for an open-ended request; the
                                    ' empty-result branch below writes endDate again.
                                    If appointmentreq.startDate = "" Then
                                        response.data.endDate = ""
                                        response.data.startDate = ""
                                    End If
                                    ' All row filtering (type, window, hospital, doctor, cancelled
                                    ' rows) happens in this query; the loop only maps columns.
                                    Dim dttableapp As DataTable = New PortalUserBLL().GetappointmenthistorytimeForAPI(pt_no, hdnQueryUserId, appointmentreq.memberId, appointmentreq.type, appointmentreq.startDate, endapt, appointmentreq.hospitalCode, appointmentreq.doctorCode, appointmentreq.showCancelled)
                                    If dttableapp.Rows.Count > 0 Then
                                        response.success = True
                                        response.apiVersion = AssemblyInfo.GetVersionNumber
                                        response.message = ""
                                        For i As Integer = 0 To dttableapp.Rows.Count - 1
                                            _appointmentInfoTime = New appointmentInfoTime
                                            recentdoc = New RecentDoctorList
                                            ' ADD_DATE goes through its string form and is
                                            ' converted back to a Date implicitly, so parsing
                                            ' follows the server culture.
                                            datevalue = dttableapp.Rows(i)("ADD_DATE").ToString
                                            ' The zzz part prints the server's local offset,
                                            ' because the parsed value carries no time zone of its
                                            ' own.
                                            Dim _timestamp As String = datevalue.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                            ' Only the three known type values set a status; any
                                            ' other type leaves status at whatever
                                            ' appointmentInfoTime starts with.
                                            If appointmentreq.type = "upcoming" Then
                                                If (dttableapp.Rows(i)("ADC_CANCEL") & "").Trim = "Y" Then
                                                    _appointmentInfoTime.status = "cancelled"
                                                Else
                                                    _appointmentInfoTime.status = "booked"
                                                End If
                                            ElseIf appointmentreq.type = "historyRecent" Or appointmentreq.type = "historyByStartDate" Then
                                                ' Visited wins over cancelled: a row with both
                                                ' PTC_MARK and ADC_CANCEL set to "Y" reports
                                                ' "visited". For "upcoming", PTC_MARK is not looked
                                                ' at.
                                                If (dttableapp.Rows(i)("PTC_MARK") & "").Trim = "Y" Then
                                                    _appointmentInfoTime.status = "visited"
                                                Else
                                                    If (dttableapp.Rows(i)("ADC_CANCEL") & "").Trim = "Y" Then
                                                        _appointmentInfoTime.status = "cancelled"
                                                    Else
                                                        _appointmentInfoTime.status = "not-visited"
                                                    End If
                                                End If
                                            End If
                                            ' Appending an empty string turns a DBNull column into
                                            ' "" before Trim, so a null flag counts as not
                                            ' arrived.
                                            If (dttableapp.Rows(i)("ADC_MARKARRIVAL") & "").Trim = "Y" Then
                                                _appointmentInfoTime.patientArrived = True
                                            Else
                                                _appointmentInfoTime.patientArrived = False
                                            End If

                                            _appointmentInfoTime.timeSlot = CType((dttableapp.Rows(i)("TIMESLOT") & "").Trim, String)
                                            _appointmentInfoTime.appointmentDate = CType((dttableapp.Rows(i)("ptd_date") & "").Trim, String)
                                            _appointmentInfoTime.timeStamp = _timestamp
                                            _appointmentInfoTime.bookingId = CType((dttableapp.Rows(i)("BK_SLNO") & "").Trim, String)
                                            ' Display id joins booking serial and token, e.g.
                                            ' BK_SLNO 1042 and DON_TOKEN 7 give "1042-7"; an empty
                                            ' token gives "1042-".
                                            _appointmentInfoTime.bookingDisplayId = CType((dttableapp.Rows(i)("BK_SLNO") & "").Trim & "-" & (dttableapp.Rows(i)("DON_TOKEN") & "").Trim, String)
                                            ' Url and provider come from configuration and are the
                                            ' same for every teleconsult row; only the id is per
                                            ' row.
                                            If (dttableapp.Rows(i)("ADC_TELECONSULT") & "").Trim = "Y" Then
                                                _appointmentInfoTime.teleConsult = True
                                                _appointmentInfoTime.teleConsultUrl = dbdata.GetConfiguration("TeleConsultMobileUrl")
                                                _appointmentInfoTime.teleConsultProvider = dbdata.GetConfiguration("TeleConsultApp")
                                                _appointmentInfoTime.teleConsultId = CType((dttableapp.Rows(i)("ADC_TELECONSULTID") & "").Trim, String)
                                            Else
                                                _appointmentInfoTime.teleConsult = False
                                            End If

                                            _appointmentInfoTime.doctorDetails.doctorCode = CType((dttableapp.Rows(i)("DO_CODE") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.doctorName = CType((dttableapp.Rows(i)("DOC_NAME") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.doctorShortName = CType((dttableapp.Rows(i)("DOC_ALIAS") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.description = CType((dttableapp.Rows(i)("DOC_QUAL") & "").Trim, String)


                                            ' Only DBNull is tested here; an empty image path
                                            ' still yields the bare folder prefix from
                                            ' getdoctorpath. Thumbnail and full image get the same
                                            ' address.
                                            If Not IsDBNull(dttableapp.Rows(i)("doc_imagepath")) Then
                                                _appointmentInfoTime.doctorDetails.dpThumbUrl = getdoctorpath(hospImage, _appointmentInfoTime.doctorDetails.doctorCode) + (dttableapp.Rows(i)("doc_imagepath") & "").Trim
                                                _appointmentInfoTime.doctorDetails.dpUrl = getdoctorpath(hospImage, _appointmentInfoTime.doctorDetails.doctorCode) + (dttableapp.Rows(i)("doc_imagepath") & "").Trim
                                            Else
                                                _appointmentInfoTime.doctorDetails.dpThumbUrl = ""
                                                _appointmentInfoTime.doctorDetails.dpUrl = ""
                                            End If

                                            _appointmentInfoTime.doctorDetails.rating = CType((dttableapp.Rows(i)("don_avgreview") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.reviewCount = CType((dttableapp.Rows(i)("don_reviewtotcount") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalCode = CType((dttableapp.Rows(i)("MH_CODE") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalName = CType((dttableapp.Rows(i)("MHC_DESC") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalAddress = CType((dttableapp.Rows(i)("MHC_ADD1") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalIconUrl = ""
                                            _appointmentInfoTime.doctorDetails.departmentCode = CType((dttableapp.Rows(i)("DP_CODE") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.departmentName = CType((dttableapp.Rows(i)("SPC_DESC") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalLatitude = CType((dttableapp.Rows(i)("mhc_latitude") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalLongitude = CType((dttableapp.Rows(i)("mhc_longitude") & "").Trim, String)
                                            _appointmentInfoTime.doctorDetails.hospitalRadius = CType((dttableapp.Rows(i)("mhc_radius") & "").Trim, String)

                                            ' Outside this block appointmentPdfLink is never
                                            ' assigned, so rows without the flag or without a
                                            ' patient number keep the type's default.
                                            If StrShowAppointReceipt = "Y" AndAlso pt_no <> "" Then
                                                strCMD = ""
                                                Dim strBookingDate As String = _appointmentInfoTime.appointmentDate
                                                Dim dateCheck As Boolean = dbdata.ConvertToDate(pay_date, strBookingDate, "dd/MM/yy")
                                                dateCheck.ToString()
                                                ' Receipts are looked up by patient number, the
                                                ' upper-cased appointment date text and doctor code,
                                                ' not by booking id.
                                                Dim dtReceipt As DataTable = New PortalUserBLL().GetReceiptDtl(pt_no, strBookingDate.ToUpper, _appointmentInfoTime.doctorDetails.doctorCode)

                                                ' Cancelled rows keep strCMD empty, so in this
                                                ' branch they, like rows without a receipt, get an
                                                ' empty link rather than none.
                                                If (dttableapp.Rows(i)("ADC_CANCEL") & "").Trim = "Y" Then

                                                ElseIf dtReceipt.Rows.Count > 0 Then
                                                    ' In this branch tokenNo is always sent empty. All
                                                    ' values are URL-encoded before they are appended.
                                                    strCMD = hostIP & "/IP/PrintReceipt.aspx?ReqType=APIAppointmentPrint&memberId=" & HttpUtility.UrlEncode(appointmentreq.memberId & "")
                                                    strCMD += "&appointmentDate=" & HttpUtility.UrlEncode(_appointmentInfoTime.appointmentDate & "")
                                                    strCMD += "&tokenNo="
                                                    strCMD += "&bookingId=" & HttpUtility.UrlEncode(_appointmentInfoTime.bookingId & "")
                                                    strCMD += "&doCode=" & HttpUtility.UrlEncode(_appointmentInfoTime.doctorDetails.doctorCode & "")
                                                    strCMD += "&patientId=" & HttpUtility.UrlEncode(pt_no)
                                                    strCMD += "&HoCode=" & HttpUtility.UrlEncode(_appointmentInfoTime.doctorDetails.hospitalCode & "")
                                                    strCMD += "&docName=" & HttpUtility.UrlEncode(_appointmentInfoTime.doctorDetails.doctorName & "")
                                                    ' Session is appended exactly as GetHMACSHA256
                                                    ' returns it over the booking id, without UrlEncode.
                                                    strCMD += "&Session=" & dbdata.GetHMACSHA256(_appointmentInfoTime.bookingId, "ElAPISession", True)

                                                End If
                                                ' Assigned for every row that entered this block,
                                                ' including cancelled and receipt-less ones, which
                                                ' get "".
                                                _appointmentInfoTime.appointmentPdfLink = strCMD
                                            End If

                                            _appointmentInfoTime.patientId = CType(IIf(pt_no = "", "", pt_no), String)
                                            _appointmentInfoTime.patientName = CType(IIf(String.IsNullOrEmpty(patName), "", patName), String)

                                            ' Rows are collected on _appointmentList so the whole
                                            ' list can be attached to the response after the loop.
                                            _appointmentList.appointmentTimeList.Add(_appointmentInfoTime)
                                        Next
                                        ' memberId is echoed only when rows were found; the empty
                                        ' branch leaves it unset.
                                        response.data.memberId = appointmentreq.memberId
                                        response.errorinfo = Nothing
                                        response.data.appointmentTimeList = _appointmentList.appointmentTimeList
                                    Else
                                        response.errorinfo = Nothing
                                        response.message = ""
                                        response.apiVersion = AssemblyInfo.GetVersionNumber
                                        response.success = True
                                        response.data.startDate = appointmentreq.startDate
                                        ' This overwrites the blank written above, so an
                                        ' open-ended request with no rows echoes the year-1
                                        ' default end date.
                                        response.data.endDate = endDate.ToString("yyyy-MM-dd")
                                        response.data.appointmentTimeList = _appointmentList.appointmentTimeList
                                    End If
                                ElseIf hopitalsettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Token Then
                                    If appointmentreq.startDate <> "" Then
                                        ' Same yyyy/MM/dd validation and 102 answer as the date
                                        ' branch; data is cleared so no partial window is
                                        ' returned.
                                        If Not dbdata.ConvertToDate(appointmentreq.startDate, seven_old_date, "yyyy/MM/dd") Then
                                            response.errorinfo.code = 102
                                            response.errorinfo.message = "Invalid date"
                                            response.apiVersion = AssemblyInfo.GetVersionNumber
                                            response.success = False
                                            response.data = Nothing
                                            Return response
                                        End If
                                        ' Same three-month window, clamped to the captured current
                                        ' time.
                                        endDate = seven_old_date.AddMonths(3)
                                        If endDate > mytoday Then
                                            endDate = mytoday
                                        End If
                                        response.data.endDate = endDate.ToString("yyyy-MM-dd")
                                        response.data.startDate = appointmentreq.startDate
                                    End If
                                    Dim endapt As String = endDate.ToString("yyyy/MM/dd")
                                    If appointmentreq.startDate = "" Then
                                        response.data.endDate = ""
                                        response.data.startDate = ""
                                    End If
                                    ' The token query gets the same arguments as the time query;
                                    ' only the query and the item shape differ.
                                    Dim dttableapp As DataTable = New PortalUserBLL().GetappointmenthistorytokenForAPI(pt_no, hdnQueryUserId, appointmentreq.memberId, appointmentreq.type, appointmentreq.startDate, endapt, appointmentreq.hospitalCode, appointmentreq.doctorCode, appointmentreq.showCancelled)
                                    If dttableapp.Rows.Count > 0 Then

                                        response.success = True
                                        response.apiVersion = AssemblyInfo.GetVersionNumber
                                        response.message = ""
                                        _appointmentTokenList = New List(Of appointmentInfoToken)
                                        ' Written again whenever rows exist, so an empty startDate
                                        ' echoes "" as start but the year-1 default as end.
                                        response.data.startDate = appointmentreq.startDate
                                        response.data.endDate = CType(endDate.ToString("yyyy-MM-dd"), String)
                                        For i As Integer = 0 To dttableapp.Rows.Count - 1
                                            _appointmentInfotoken = New appointmentInfoToken
                                            recentdoc = New RecentDoctorList
                                            datevalue = dttableapp.Rows(i)("ADD_DATE").ToString
                                            Dim _timestamp As String = datevalue.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")

                                            If appointmentreq.type = "upcoming" Then
                                                If (dttableapp.Rows(i)("ADC_CANCEL") & "").Trim = "Y" Then
                                                    _appointmentInfotoken.status = "cancelled"
                                                Else
                                                    _appointmentInfotoken.status = "booked"
                                                End If
                                            ElseIf appointmentreq.type = "historyRecent" Or appointmentreq.type = "historyByStartDate" Then
                                                ' Same priority as the time branch: visited before
                                                ' cancelled before not-visited.
                                                If (dttableapp.Rows(i)("PTC_MARK") & "").Trim = "Y" Then
                                                    _appointmentInfotoken.status = "visited"
                                                ElseIf (dttableapp.Rows(i)("ADC_CANCEL") & "").Trim = "Y" Then
                                                    _appointmentInfotoken.status = "cancelled"
                                                Else
                                                    _appointmentInfotoken.status = "not-visited"
                                                End If
                                            End If

                                            If (dttableapp.Rows(i)("ADC_MARKARRIVAL") & "").Trim = "Y" Then
                                                _appointmentInfotoken.patientArrived = True
                                            Else
                                                _appointmentInfotoken.patientArrived = False
                                            End If
                                            ' Session name, start and end times and code describe
                                            ' the clinic session the token belongs to.
                                            _appointmentInfotoken.session = CType((dttableapp.Rows(i)("CSC_DESC") & "").Trim, String)
                                            _appointmentInfotoken.sessionStartTime = CType((dttableapp.Rows(i)("sessionStartTime") & "").Trim, String)
                                            _appointmentInfotoken.sessionEndTime = CType((dttableapp.Rows(i)("sessionEndTime") & "").Trim, String)
                                            _appointmentInfotoken.sessionCode = CType((dttableapp.Rows(i)("CS_CODE") & "").Trim, String)
                                            _appointmentInfotoken.tokenNo = CType((dttableapp.Rows(i)("DON_TOKEN") & "").Trim, String)
                                            ' A null TIMESLOT leaves timeSlot unset here, whereas
                                            ' the time branch always writes a string.
                                            If Not IsDBNull(dttableapp.Rows(i)("TIMESLOT")) Then
                                                _appointmentInfotoken.timeSlot = CType((dttableapp.Rows(i)("TIMESLOT") & "").Trim, String)
                                            End If
                                            _appointmentInfotoken.appointmentDate = CType((dttableapp.Rows(i)("ptd_date") & "").Trim, String)
                                            _appointmentInfotoken.timeStamp = _timestamp
                                            _appointmentInfotoken.bookingId = CType((dttableapp.Rows(i)("BK_SLNO") & "").Trim, String)
                                            If (dttableapp.Rows(i)("ADC_TELECONSULT") & "").Trim = "Y" Then
                                                _appointmentInfotoken.teleConsult = True
                                                _appointmentInfotoken.teleConsultUrl = dbdata.GetConfiguration("TeleConsultMobileUrl")
                                                _appointmentInfotoken.teleConsultProvider = dbdata.GetConfiguration("TeleConsultApp")
                                                _appointmentInfotoken.teleConsultId = CType((dttableapp.Rows(i)("ADC_TELECONSULTID") & "").Trim, String)
                                            Else
                                                _appointmentInfotoken.teleConsult = False
                                            End If
                                            _appointmentInfotoken.doctorDetails.doctorCode = CType((dttableapp.Rows(i)("DO_CODE") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.doctorName = CType((dttableapp.Rows(i)("DOC_NAME") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.doctorShortName = CType((dttableapp.Rows(i)("DOC_ALIAS") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.description = CType((dttableapp.Rows(i)("DOC_QUAL") & "").Trim, String)

                                            If Not IsDBNull(dttableapp.Rows(i)("doc_imagepath")) Then
                                                _appointmentInfotoken.doctorDetails.dpThumbUrl = getdoctorpath(hospImage, _appointmentInfotoken.doctorDetails.doctorCode) + (dttableapp.Rows(i)("doc_imagepath") & "").Trim
                                                _appointmentInfotoken.doctorDetails.dpUrl = getdoctorpath(hospImage, _appointmentInfotoken.doctorDetails.doctorCode) + (dttableapp.Rows(i)("doc_imagepath") & "").Trim
                                            Else
                                                _appointmentInfotoken.doctorDetails.dpThumbUrl = ""
                                                _appointmentInfotoken.doctorDetails.dpUrl = ""
                                            End If
                                            ' Salutation is filled only for token items.
                                            If Not IsDBNull(dttableapp.Rows(i)("SAC_DESC")) Then
                                                _appointmentInfotoken.doctorDetails.doctorSalutation = CType((dttableapp.Rows(i)("SAC_DESC") & "").Trim, String)
                                            Else
                                                _appointmentInfotoken.doctorDetails.doctorSalutation = ""
                                            End If

                                            _appointmentInfotoken.doctorDetails.rating = CType((dttableapp.Rows(i)("don_avgreview") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.reviewCount = CType((dttableapp.Rows(i)("don_reviewtotcount") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalCode = CType((dttableapp.Rows(i)("MH_CODE") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalName = CType((dttableapp.Rows(i)("MHC_DESC") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalAddress = CType((dttableapp.Rows(i)("MHC_ADD1") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalIconUrl = ""
                                            _appointmentInfotoken.doctorDetails.departmentCode = CType((dttableapp.Rows(i)("DP_CODE") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.departmentName = CType((dttableapp.Rows(i)("SPC_DESC") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalLatitude = CType((dttableapp.Rows(i)("mhc_latitude") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalLongitude = CType((dttableapp.Rows(i)("mhc_longitude") & "").Trim, String)
                                            _appointmentInfotoken.doctorDetails.hospitalRadius = CType((dttableapp.Rows(i)("mhc_radius") & "").Trim, String)
                                            If StrShowAppointReceipt = "Y" AndAlso pt_no <> "" Then
                                                strCMD = ""
                                                Dim strBookingDate As String = _appointmentInfotoken.appointmentDate
                                                ' The parse result is not used; the receipt lookup
                                                ' below still receives the raw date text.
                                                Dim dateCheck As Boolean = dbdata.ConvertToDate(appoint_date1, strBookingDate, "dd/MM/yy")
                                                dateCheck.ToString()
                                                Dim dtReceipt As DataTable = New PortalUserBLL().GetReceiptDtl(pt_no, strBookingDate.ToUpper, _appointmentInfotoken.doctorDetails.doctorCode)

                                                ' Cancelled rows skip the assignment entirely in
                                                ' this branch, so their appointmentPdfLink keeps the
                                                ' default.
                                                If (dttableapp.Rows(i)("ADC_CANCEL") & "").Trim = "Y" Then

                                                Else
                                                    If dtReceipt.Rows.Count > 0 Then
                                                        strCMD = hostIP & "/IP/PrintReceipt.aspx?ReqType=APIAppointmentPrint&memberId=" & HttpUtility.UrlEncode(appointmentreq.memberId & "")
                                                        strCMD += "&appointmentDate=" & HttpUtility.UrlEncode(_appointmentInfotoken.appointmentDate & "")
                                                        ' Unlike the time branch, the token link carries the
                                                        ' real token number.
                                                        strCMD += "&tokenNo=" & HttpUtility.UrlEncode(_appointmentInfotoken.tokenNo & "")
                                                        strCMD += "&bookingId=" & HttpUtility.UrlEncode(_appointmentInfotoken.bookingId & "")
                                                        strCMD += "&doCode=" & HttpUtility.UrlEncode(_appointmentInfotoken.doctorDetails.doctorCode & "")
                                                        strCMD += "&patientId=" & HttpUtility.UrlEncode(pt_no)
                                                        strCMD += "&HoCode=" & HttpUtility.UrlEncode(_appointmentInfotoken.doctorDetails.hospitalCode & "")
                                                        strCMD += "&docName=" & HttpUtility.UrlEncode(_appointmentInfotoken.doctorDetails.doctorName & "")
                                                        strCMD += "&Session=" & dbdata.GetHMACSHA256(_appointmentInfotoken.bookingId, "ElAPISession", True)

                                                    End If
                                                    ' Rows without a receipt get an empty link; only
                                                    ' non-cancelled rows reach this line.
                                                    _appointmentInfotoken.appointmentPdfLink = strCMD
                                                End If
                                            End If

                                            ' Trimmed copies are stored; patName and pt_no are
                                            ' never Nothing here, so ToString cannot fail.
                                            _appointmentInfotoken.patientName = CType(IIf(String.IsNullOrEmpty(patName.ToString().Trim), "", patName.ToString().Trim), String)
                                            _appointmentInfotoken.patientId = CType(IIf(pt_no.ToString().Trim = "", "", pt_no.ToString().Trim), String)


                                            _appointmentList.appointmentTokenList.Add(_appointmentInfotoken)
                                        Next
                                        response.data.memberId = appointmentreq.memberId
                                        response.errorinfo = Nothing
                                        response.data.appointmentTokenList = _appointmentList.appointmentTokenList
                                    Else
                                        response.errorinfo = Nothing
                                        response.message = ""
                                        response.apiVersion = AssemblyInfo.GetVersionNumber
                                        response.success = True
                                        ' Start and end dates are left as set before the query,
                                        ' and memberId is not echoed.
                                        response.data.appointmentTokenList = _appointmentList.appointmentTokenList
                                    End If
                                    ' Only the token branch writes a transaction log; the date
                                    ' branch falls through to the shared Return without one.
                                    Dim transactionlog As New MobappTransactionLog
                                    transactionlog.APINAME = "AppointmentHistory"
                                    transactionlog.DESCRIPTION = "/v1/booking/appointment_history"
                                    transactionlog.MH_CODE = appointmentreq.hospitalCode
                                    transactionlog.DO_CODE = appointmentreq.doctorCode
                                    ' Every request header is logged; app-token and userToken
                                    ' values are replaced by "***" with a case-insensitive name
                                    ' match, while UserId and all other headers keep their values.
                                    fulljson = JsonConvert.SerializeObject(req.Headers.AllKeys.ToDictionary(Function(kv) kv, Function(kv) If(String.Equals(kv, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(kv, "userToken", StringComparison.OrdinalIgnoreCase), "***", req.Headers(kv))))
                                    transactionlog.headerData = fulljson

                                    MobileapptransactioLog(transactionlog)
                                    Return response
                                End If
                            Else
                                ' The user id and token pair matched no row.
                                response.errorinfo.code = 101
                                response.errorinfo.message = "Authentication Failed"
                                response.apiVersion = AssemblyInfo.GetVersionNumber
                                response.success = False
                                response.data = Nothing
                            End If
                        Else
                            ' userToken failed verification, though app-token passed.
                            response.errorinfo.code = 101
                            response.errorinfo.message = "Authentication Failed"
                            response.apiVersion = AssemblyInfo.GetVersionNumber
                            response.success = False
                            response.data = Nothing
                        End If
                    Else
                        ' app-token was present but failed verification.
                        response.errorinfo.code = 101
                        response.errorinfo.message = "Authentication Failed"
                        response.apiVersion = AssemblyInfo.GetVersionNumber
                        response.success = False
                        response.data = Nothing
                    End If
                End If
                ' Reached by the date branch, by any unmatched mode and by the three
                ' authentication failures.
                Return response
            Catch ex As Exception
                ' Logs method name, exception message, raw request URL and source; the stack trace
                ' is not written.
                dbdata.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")

                ' Success paths set errorinfo to Nothing, so a fresh response is needed before the
                ' 500 code can be written to it, as the first checks above do on a new object.
                If response.errorinfo Is Nothing Then
                    response = New appointmentData
                End If
                response.errorinfo.code = 500
                response.errorinfo.message = "Internal Server Error"
                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.success = False
                ' Any partial data gathered before the exception is dropped, so the client gets
                ' only the error.
                response.data = Nothing
                Return response
            End Try


        End Function

    End Class
End Namespace
