Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Data
Imports Newtonsoft.Json
Imports System.Text
Imports System.Security.Cryptography
Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI
        ''' <summary>
        ''' Builds an appointment DTO from either an existing patient record or a portal member,
        ''' applies portal and hospital settings, and asks PortalUserBLL to create the blocked
        ''' appointment. On success it returns the booking details plus a base64 auth token. Every
        ''' failed check returns early with success False: code 102 marks validation and settings
        ''' problems, 112 the call-center mail route, 103 an existing appointment and 500 any other
        ''' failure inside the booking call.
        ''' </summary>
        Private Shared Function saveblockedappointment_token(ByVal bookingdate As String, _
                                                             ByVal hospitalcode As String, _
                                                             ByVal doctorcode As String, _
                                                             ByVal sessioncode As String, _
                                                             ByVal patientid As String, _
                                                             ByVal slottime As String, _
                                                             ByVal token As String, _
                                                             ByVal appfrom As String, _
                                                             ByVal isnewuser As String, _
                                                             ByVal portalusercode As String, _
                                                             ByVal portalusermemberslno As String, _
                                                             ByVal username As String, _
                                                             ByVal sAppToken As String, _
                                                             ByVal sUserToken As String, _
                                                             Optional ByVal patientmobile As String = "", _
                                                             Optional ByVal patientemail As String = "", Optional ByVal teleConsult As Boolean = False) As Appointment
            Dim appdate As Date
            Dim apptdt As New AppointmentDto
            Dim genFunc As New GenFunction
            Dim resp As New Appointment
            ' Holds the portal settings payment flag; it is compared with "N" and "Y" below and,
            ' together with portaldoc, sets both online payment flags.
            Dim appfees As String
            ' For an existing patient this is the scc_onlineappointmentfee value of the patient's
            ' row; for a new portal member it is forced to "Y".
            Dim portaldoc As String
            Dim Datetimestr As String
            Dim Formatdate As String
            Dim appointmenttime As Date
            Dim objportalUser As New PortalUserBLL
            Dim tempToken As Integer
            Dim objAppBll As AppointmentDto
            Dim timestr As String
            Dim objhospset As HospitalSettingsDto
            Dim tbl As DataTable
            Dim strAppExCurdt As String = ""
            Dim Result As New JSON_result
            Dim AppExdt As DataTable
            Dim authTokenidstr As String

            Try
                ' Only an isnewuser of N, in any case, takes the existing-patient route; every
                ' other value, including an empty string, is handled as a new portal member.
                If isnewuser.ToUpper = "N" Then
                    ' A blank patient id fails with the same 102 "Invalid patient id." result as
                    ' an id that matches no row.
                    If patientid.Trim.Length > 0 Then
                        Dim resptable = New PatientBLL().GetPatientById(patientid.Trim(), "", "", "", "")
                        If resptable.Rows.Count > 0 Then
                            apptdt.ApBk_PtNo = patientid.ToString
                            apptdt.ApBk_PtName = resptable.Rows(0)("PatientName").ToString
                            ' A mobile number or email passed in by the caller overrides the
                            ' stored contact; the email is trimmed and lowercased whichever source
                            ' it comes from.
                            If (patientmobile.Trim.Length > 0) Then
                                apptdt.ApBk_PtMobile = patientmobile.Trim()
                            Else
                                apptdt.ApBk_PtMobile = resptable.Rows(0)("ptc_mobile").ToString
                            End If
                            If patientemail.Trim.Length > 0 Then
                                apptdt.ApBk_PtEmail = patientemail.Trim().ToLower()
                            Else
                                apptdt.ApBk_PtEmail = resptable.Rows(0)("ptc_email").ToString.ToLower.Trim
                            End If
                            apptdt.ApBk_PtPhone = resptable.Rows(0)("ptc_lophone").ToString
                            apptdt.ApBk_PtAddress = resptable.Rows(0)("ptc_loadd1").ToString
                            apptdt.ApBk_PtSalutationCode = resptable.Rows(0)("salutationcode").ToString
                            portaldoc = resptable.Rows(0)("scc_onlineappointmentfee").ToString
                            ' A null sc_code is stored as an empty string.
                            apptdt.adc_sccode = If(IsDBNull(resptable.Rows(0)("sc_code")), "", resptable.Rows(0)("sc_code").ToString)
                        Else
                            resp.errorinfo.message = "Invalid patient id."
                            resp.errorinfo.code = 102
                            resp.message = Nothing
                            resp.apiVersion = AssemblyInfo.GetVersionNumber()
                            resp.success = False
                            resp.data = Nothing
                            Return resp
                        End If
                    Else
                        resp.errorinfo.message = "Invalid patient id."
                        resp.errorinfo.code = 102
                        resp.message = Nothing
                        resp.apiVersion = AssemblyInfo.GetVersionNumber()
                        resp.success = False
                        resp.data = Nothing
                        Return resp
                    End If
                Else
                    ' New portal members are treated as having the online fee flag set, and the
                    ' patient id is cleared so the booking is written without a hospital patient
                    ' number.
                    portaldoc = "Y"
                    patientid = ""
                    ' The member is looked up by portal user code and member serial number; both a
                    ' Nothing table and an empty table give the 102 "Invalid member." result.
                    Dim resptable = New PortalUserBLL().GetPortalPatientsData(portalusercode.ToString().Trim(), portalusermemberslno.Trim())
                    If Not IsNothing(resptable) Then
                        If resptable.Rows.Count > 0 Then
                            ' The member name is stored in upper case, unlike the existing-patient
                            ' route, which keeps the stored name as it is.
                            apptdt.ApBk_PtName = resptable.Rows(0)("ptc_name").ToString().ToUpper()
                            apptdt.ApBk_PtMobile = resptable.Rows(0)("ptc_mobile").ToString()
                            apptdt.ApBk_PtPhone = resptable.Rows(0)("ptc_lophone").ToString()
                            apptdt.ApBk_PtEmail = resptable.Rows(0)("ptc_email").ToString()
                            apptdt.ApBk_PtSalutationCode = If(IsDBNull(resptable.Rows(0)("sa_code")), "", resptable.Rows(0)("sa_code").ToString)
                            apptdt.ApBk_PtAddress = resptable.Rows(0)("ptc_add1").ToString()
                            ' The date of birth text is read with the dd/MM/yyyy pattern into
                            ' AppBk_Dob.
                            genFunc.ConvertToDate(resptable.Rows(0)("ptd_dob").ToString().Trim(), apptdt.AppBk_Dob, "dd/MM/yyyy")

                            apptdt.AppBk_Gender = resptable.Rows(0)("ptc_sex").ToString()
                        Else
                            resp.errorinfo.message = "Invalid member."
                            resp.errorinfo.code = 102
                            resp.message = Nothing
                            resp.apiVersion = AssemblyInfo.GetVersionNumber()
                            resp.success = False
                            resp.data = Nothing
                            Return resp
                        End If
                    Else
                        resp.errorinfo.message = "Invalid member."
                        resp.errorinfo.code = 102
                        resp.message = Nothing
                        resp.apiVersion = AssemblyInfo.GetVersionNumber()
                        resp.success = False
                        resp.data = Nothing
                        Return resp
                    End If
                End If
                ' Portal settings supply the default portal user code, which must be non-empty,
                ' and the psc_payment flag; a missing or empty settings table stops with 102.
                tbl = objportalUser.GetPortalSettings("")
                If Not IsNothing(tbl) Then
                    If tbl.Rows.Count > 0 Then
                        ' Appending an empty string turns the cell into a String before its length
                        ' is tested.
                        apptdt.UserCode = tbl.Rows(0)("psc_defportaluscode") & ""
                        If (apptdt.UserCode.Length = 0) Then
                            resp.errorinfo.message = "Portal usercode is not updated in portal settings."
                            resp.errorinfo.code = 102
                            resp.apiVersion = AssemblyInfo.GetVersionNumber()
                            resp.success = False
                            resp.data = Nothing
                            resp.message = Nothing
                            Return resp
                        End If
                        appfees = tbl.Rows(0)("psc_payment").ToString()
                    Else
                        resp.errorinfo.message = "Portal settings is not available."
                        resp.errorinfo.code = 102
                        resp.apiVersion = AssemblyInfo.GetVersionNumber()
                        resp.success = False
                        resp.data = Nothing
                        resp.message = Nothing
                        Return resp
                    End If
                Else
                    resp.errorinfo.message = "Portal settings is not available."
                    resp.errorinfo.code = 102
                    resp.apiVersion = AssemblyInfo.GetVersionNumber()
                    resp.success = False
                    resp.data = Nothing
                    resp.message = Nothing
                    Return resp
                End If

                ' When the PatientApp mobile settings enable email appointments, no booking is
                ' created. The request is mailed to the call-center address, and the method
                ' returns success False with 112 if the mail went out, or 102 if it did not. The
                ' patient and portal-settings checks above must pass first.
                Dim resp1 = objportalUser.GetMobAppSettings("PatientApp")
                If Not IsNothing(resp1) Then
                    If resp1.Rows(0)("MSC_ENABLEEMAILAPPOINTMENT") = "Y" Then
                        If Not SendApntSlipAsMail(resp1.Rows(0)("MSC_CALLCENTEREMAIL"), apptdt.ApBk_PtName, patientid, bookingdate, token, slottime, hospitalcode, doctorcode, apptdt.ApBk_PtMobile) Then
                            resp.errorinfo.message = "Appointment request could not be sent to call center."
                            resp.errorinfo.code = 102
                            resp.apiVersion = AssemblyInfo.GetVersionNumber()
                            resp.success = False
                            resp.data = Nothing
                            resp.message = Nothing
                            Return resp
                        End If
                        resp.errorinfo.message = "Appointment send to call center for booking"
                        resp.errorinfo.code = 112
                        resp.apiVersion = AssemblyInfo.GetVersionNumber()
                        resp.success = False
                        resp.data = Nothing
                        resp.message = Nothing
                        Return resp
                    End If
                End If

                Dim objGenFunc = New GenFunction()
                ' The current time of day is appended to the dd/MM/yyyy booking date, so
                ' ApBk_AppDate carries the booking day plus the moment of booking, e.g. the date
                ' followed by "02:15:09 PM".
                timestr = objGenFunc.GetDateString(Date.Now, "hh:mm:ss tt")
                Datetimestr = bookingdate + " " + timestr
                genFunc.ConvertToDate(Datetimestr, apptdt.ApBk_AppDate, "dd/MM/yyyy hh:mm:ss tt")
                ' appdate holds only the date part; it feeds the slot start time and token
                ' generation.
                genFunc.ConvertToDate(bookingdate, appdate, "dd/MM/yyyy")
                objhospset = New SettingsBLL().GetHospitalSettingsForApi()
                Formatdate = "dd/MM/yyyy hh:mm tt"
                ' CStr of the date follows the current culture, and the slot text is appended to
                ' it, e.g. slot "10:30 AM" gives the booking date at 10:30. This value is used
                ' only in the STK branch.
                appointmenttime = CDate(CStr(appdate) & " " & slottime)
                ' The hospital's appointment mode decides how the booking is keyed. STK uses the
                ' session code as the schedule serial and the caller's token as both serial number
                ' and token, with start and end at the slot time. Other modes store it as the
                ' session code and generate a token when none is given.
                apptdt.ApBk_AppMode = objhospset.AppointmentMode
                If objhospset.AppointmentMode = HospitalSettingsDto.AppointmentModes.STK Then
                    apptdt.ApBk_ScheduleSerial = Trim$(sessioncode)
                    ' Val reads only leading digits, so an empty or non-numeric token becomes 0
                    ' and "12a" becomes 12.
                    apptdt.ApnSerialNo = Val(token)
                    apptdt.ApBk_AppFrom = appointmenttime
                    apptdt.ApBk_AppTo = appointmenttime
                    apptdt.ApBk_AppToken = Val(token)
                    resp.data.serialNo = Trim$(sessioncode)
                    ' Online payment is offered and required only when the portal payment flag is
                    ' Y and portaldoc is Y. With payment N both flags are False, and any other
                    ' payment value leaves them unset.
                    If appfees = "N" Then
                        resp.data.onlinePaymentAvailable = False
                        resp.data.onlinePaymentRequired = False
                    ElseIf appfees = "Y" Then
                        If (portaldoc = "Y") Then
                            resp.data.onlinePaymentAvailable = True
                            resp.data.onlinePaymentRequired = True
                        Else
                            resp.data.onlinePaymentAvailable = False
                            resp.data.onlinePaymentRequired = False
                        End If
                    End If
                Else
                    apptdt.ApBk_SessionCode = Trim$(sessioncode)
                    ' An empty token makes GenerateToken produce one from the date, trimmed doctor
                    ' and session codes, and hospital.
                    If token = "" Then
                        tempToken = objportalUser.GenerateToken(appdate, doctorcode.Trim, sessioncode.Trim, hospitalcode, "")
                        apptdt.ApBk_AppToken = Val(tempToken)
                    Else
                        apptdt.ApBk_AppToken = Val(token)
                    End If
                    resp.data.serialNo = Trim$(sessioncode)
                    ' These session times are overwritten with empty strings once the booking
                    ' succeeds.
                    resp.data.sessionStartTime = apptdt.ApBk_AppFrom
                    resp.data.sessionEndTime = apptdt.ApBk_AppTo
                    If appfees = "N" Then
                        resp.data.onlinePaymentAvailable = False
                        resp.data.onlinePaymentRequired = False
                    ElseIf appfees = "Y" Then
                        If (portaldoc = "Y") Then
                            resp.data.onlinePaymentAvailable = True
                            resp.data.onlinePaymentRequired = True
                        Else
                            resp.data.onlinePaymentAvailable = False
                            resp.data.onlinePaymentRequired = False
                        End If
                    End If
                End If

                ' The hospital code and the local hospital code take the same value; the record is
                ' written not arrived, not on standby, with the cancel flag Y and an empty cancel
                ' remark.
                apptdt.ApBk_AppHospitalCode = hospitalcode.ToString
                apptdt.ApBk_AppArrivalMark = "N"
                apptdt.ApBk_AppCancel = "Y"
                apptdt.ApBk_AppCancelRemark = ""
                ' This replaces the patient number set earlier with the trimmed id, which is empty
                ' for new portal members.
                apptdt.ApBk_PtNo = patientid.ToString.Trim
                apptdt.ApBk_DoctorCode = doctorcode.ToString.Trim
                apptdt.ApBk_LocalHospitalCode = hospitalcode.ToString
                apptdt.ApBk_AppUserCode = portalusercode
                apptdt.ApBk_AppStandBy = "N"
                apptdt.ApBk_AppFromModule = appfrom
                apptdt.PortalUserCode = portalusercode
                apptdt.MemberSlno = portalusermemberslno
                ' The teleConsult flag is stored as "Y" or "N".
                If (teleConsult = True) Then
                    apptdt.ApBk_Appteleconsultation = "Y"
                Else
                    apptdt.ApBk_Appteleconsultation = "N"
                End If
                Try
                    ' The returned DTO is the stored booking; a non-zero ApBk_SLNO is taken as the
                    ' new booking id, and zero means the block failed and yields a message without
                    ' an error code.
                    objAppBll = New PortalUserBLL().GenerateCancelledAppointment(apptdt, True)
                    If objAppBll.ApBk_SLNO <> 0 Then
                        resp.apiVersion = AssemblyInfo.GetVersionNumber()
                        ' The booking date, doctor, hospital, member and token reported back come
                        ' from the returned DTO, and the date is formatted as yyyy-MM-dd.
                        resp.data.appointmentDate = objAppBll.ApBk_AppDate.ToString("yyyy-MM-dd")
                        resp.data.doctorCode = objAppBll.ApBk_DoctorCode
                        resp.data.hospitalCode = objAppBll.ApBk_LocalHospitalCode
                        resp.data.session = ""
                        resp.data.sessionCode = apptdt.ApBk_SessionCode
                        resp.data.sessionEndTime = ""
                        resp.data.sessionStartTime = ""
                        resp.data.memberId = objAppBll.MemberSlno
                        resp.data.memberName = objAppBll.ApBk_PtName
                        resp.data.bookingId = objAppBll.ApBk_SLNO
                        ' The display id joins serial number and token with a hyphen, e.g. SLNO
                        ' 4521 and token 7 give "4521-7". The token here is the one sent in, while
                        ' slotNo and tokenNo use the returned DTO's token.
                        resp.data.bookingDisplayId = (CType(objAppBll.ApBk_SLNO, String) & "-" & apptdt.ApBk_AppToken)
                        resp.data.timeSlot = slottime
                        resp.data.slotNo = Val(objAppBll.ApBk_AppToken)
                        resp.data.tokenNo = Val(objAppBll.ApBk_AppToken)
                        resp.success = True
                        resp.message = "Appointment initiated successfully."
                        ' errorinfo is cleared at this point, which is why the catch below
                        ' recreates it before writing an error.
                        resp.errorinfo = Nothing
                        ' The stored ADD_DATE of the new booking is fetched and folded into the
                        ' auth token; when no row comes back it contributes an empty string.
                        AppExdt = New AppointmentBLL().GetSysDate(resp.data.bookingId, resp.data.hospitalCode)
                        If Not IsNothing(AppExdt) AndAlso AppExdt.Rows.Count > 0 Then
                            strAppExCurdt = AppExdt.Rows(0)("ADD_DATE").ToString
                        End If

                        ' The hash input joins a fixed prefix, the app token, user token, portal
                        ' user code, member serial, booking id and stored add date in this order,
                        ' so any change to the parts or their order gives a different hash for the
                        ' same booking.
                        authTokenidstr = "AUTH_SALT_PLACEHOLDER" & sAppToken & sUserToken & portalusercode & portalusermemberslno & resp.data.bookingId & strAppExCurdt
                        Dim authY As String = GetHash(authTokenidstr)
                        Result.authToken = authY
                        ' authId is the user token encrypted with a fixed key.
                        Result.authId = genFunc.GetEncriptData(sUserToken, "ENCRYPTION_KEY_PLACEHOLDER")

                        ' Both values are placed in a small JSON object built by hand, e.g.
                        ' {"authToken":"H","authId":"E"}, and its UTF-8 bytes are base64-encoded
                        ' into the response's authToken.
                        Dim jsonString As String = "{" & Chr(34) & "authToken" & Chr(34) & ":" & Chr(34) & authY & Chr(34) & "," & Chr(34) & "authId" & Chr(34) & ":" & Chr(34) & Result.authId & Chr(34) & "}"
                        Dim authtokenNew As Byte() = UTF8Encoding.UTF8.GetBytes(jsonString)
                        Dim authtokenNew1 As String = Convert.ToBase64String(authtokenNew)
                        resp.data.authToken = authtokenNew1
                        Return resp
                    Else
                        resp.errorinfo = Nothing
                        resp.apiVersion = AssemblyInfo.GetVersionNumber()
                        resp.success = False
                        resp.data = Nothing
                        resp.message = "Error in blocking new appointment."
                        Return resp
                    End If

                Catch ex As Exception
                    ' errorinfo may already be Nothing if the failure came after the success
                    ' fields were set, so a fresh one is taken from a new Appointment.
                    If resp.errorinfo Is Nothing Then resp.errorinfo = New Appointment().errorinfo
                    ' Exceptions are mapped by exact message text: the generic retry message
                    ' becomes 103 "Appointment already exist.", the salutation message becomes
                    ' 102, and anything else becomes 500.
                    If ex.Message = "Something Went Wrong, Try again." Then
                        resp.errorinfo.message = "Appointment already exist."
                        resp.errorinfo.code = 103
                    ElseIf ex.Message = "Salutation Can't be null" Then
                        resp.errorinfo.message = "Salutation can't be null."
                        resp.errorinfo.code = 102
                    Else
                        resp.errorinfo.code = 500
                        resp.errorinfo.message = "internal server error"
                    End If

                    resp.apiVersion = AssemblyInfo.GetVersionNumber()
                    resp.success = False
                    ' The error log holds the booking date and time, the method name and the
                    ' exception message.
                    resp.errorlog = CStr(apptdt.ApBk_AppDate) + "  saveblockedappointment_token" + ex.Message
                    resp.data = Nothing
                    resp.message = Nothing
                    Return resp
                End Try
            Catch ex As Exception
                ' Failures outside the booking call are logged with the method name, message,
                ' request URL and source; the response gets no new error code here.
                genFunc.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                resp.apiVersion = AssemblyInfo.GetVersionNumber()
                resp.success = False
                resp.data = Nothing
                resp.errorlog = CStr(apptdt.ApBk_AppDate) + " saveblockedappointment_token" + ex.Message
                Return resp
            End Try
        End Function
        ''' <summary>
        ''' Cancels the booking identified by serial number and hospital code and records the API
        ''' user's name in the remark. Every failure, including the validation steps, is thrown as
        ''' an exception whose message becomes the response message.
        ''' </summary>
        Private Shared Function cancelappointment_slno(ByVal bookingslno As String, ByVal hospitalcode As String, ByVal username As String, ByVal sendsms As String) As CancelAppointmentInfo
            Dim apptDto As New AppointmentDto()
            Dim genFunc As New GenFunction()
            Dim resp As New CancelAppointmentInfo
            Dim objportalUser As New PortalUserBLL
            Dim tbl As DataTable
            Dim criteria As New Criteria()
            Try
                Dim objcancel As New Object()

                criteria.Clear()
                criteria.Add("ApBk_SLNO", "=", bookingslno.Trim, "And")
                criteria.Add("ApBk_LocalHospitalCode", "=", hospitalcode.Trim, "")
                ' Only the first record matching both the serial number and the hospital code is
                ' used.
                apptDto = New AppointmentBLL().Retrieve(criteria)(0)
                ' Any non-empty cancel flag counts as already cancelled, so only records with an
                ' empty flag go on to cancellation.
                If apptDto.ApBk_AppCancel <> "" Then
                    Throw New Exception("appointment already cancelled")
                End If
                apptDto.ApBk_AppCancel = "Y"
                apptDto.ApBk_AppCancelRemark = "cancelled by api user- " + username + ""
                ' The default portal user code from portal settings becomes the acting user;
                ' missing settings or an empty code abort before Cancel is called.
                tbl = objportalUser.GetPortalSettings("")
                If Not IsNothing(tbl) Then
                    If tbl.Rows.Count > 0 Then

                        apptDto.UserCode = tbl.Rows(0)("psc_defportaluscode") & ""
                        If (apptDto.UserCode.Length = 0) Then
                            Throw New Exception("portal usercode is not updated in portal settings.")

                        End If

                    Else
                        Throw New Exception("portal settings is not available.")
                    End If
                Else
                    Throw New Exception("portal settings is not available.")
                End If

                objcancel = New AppointmentBLL().Cancel(apptDto, sendsms)

                ' Cancel returns an Object. A Boolean gives success or a generic error message,
                ' while any other value is treated as success and its text becomes the message.
                If TypeOf (objcancel) Is Boolean Then
                    If CType(objcancel, Boolean) Then
                        resp.success = True
                        resp.message = "appointment cancelled successfully."
                    Else
                        resp.success = False
                        resp.message = "error on cancelling appointment."
                    End If
                Else
                    resp.success = True
                    resp.message = objcancel.ToString
                End If

                Return resp
            Catch ex As Exception
                ' The exception message, including the validation messages thrown above, is
                ' returned to the caller as the response message.
                genFunc.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                resp.success = False
                resp.message = ex.Message
                Return resp
            End Try
        End Function
        ''' <summary>
        ''' patient will call this API for successful payment
        ''' </summary>
        ''' <returns>appointment confirm</returns>
        ''' <remarks></remarks>
        Public Function ConfirmAppointment(ByVal confirmRequest As ConfirmRequest) As AppointmentConfirm Implements IPatientAPI.ConfirmAppointment
            Dim obj As New AppointmentConfirm
            Dim depData As New DepartmentData()
            Dim AppAuthval As Boolean = False
            Dim AuthTblval As DataTable
            Dim UserTval As Boolean = False
            ' Counts how many of the five request fields are non-blank as each one is checked
            ' below.
            Dim ReqParamCount As Integer = 0
            Try
                ' The app-token, userId and userToken values are read from the headers of the WCF
                ' HTTP request property; a missing app-token becomes an empty string and fails
                ' with 101.
                Dim httpRequest As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim AppToken = (DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)).Headers("app-token")
                Dim sUserId = (DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)).Headers("userId")
                Dim sUserToken = (DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)).Headers("userToken")

                If IsNothing(AppToken) Then
                    AppToken = ""
                End If

                If AppToken.Trim.Length <= 0 Then
                    obj.errorinfo.code = 101
                    obj.errorinfo.message = "authentication failed"
                    obj.apiVersion = AssemblyInfo.GetVersionNumber()
                    obj.success = False
                    obj.data = Nothing
                    Return obj
                End If
                If (AppToken.Trim.Length >= 0) Then
                    ' Authentication runs in three steps, each failing with 101: the app token,
                    ' then the user token, then the user id paired with the user token must match
                    ' at least one row.
                    AppAuthval = New PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                    If (AppAuthval = True) Then
                        UserTval = New PortalUserBLL().VerifyAppToken(sUserToken, "UserToken")
                        If (UserTval = True) Then
                            AuthTblval = New PortalUserBLL().VerifyUserId(sUserId, sUserToken)
                            If (AuthTblval.Rows.Count > 0) Then
                                If confirmRequest.doctorCode Is Nothing Then
                                ElseIf confirmRequest.doctorCode.Trim.Length = 0 Then

                                Else
                                    ReqParamCount = ReqParamCount + 1
                                End If
                                If confirmRequest.hospitalCode Is Nothing Then
                                ElseIf confirmRequest.hospitalCode.Trim.Length = 0 Then

                                Else
                                    ReqParamCount = ReqParamCount + 1
                                End If
                                If confirmRequest.memberId Is Nothing Then
                                ElseIf confirmRequest.memberId.Trim.Length = 0 Then

                                Else
                                    ReqParamCount = ReqParamCount + 1
                                End If
                                If confirmRequest.bookingId Is Nothing Then
                                ElseIf confirmRequest.bookingId.Trim.Length = 0 Then

                                Else
                                    ReqParamCount = ReqParamCount + 1
                                End If
                                ' A non-blank transactionStatus is rewritten: "Y" becomes "S" and
                                ' any other value becomes "F", so both "N" and "y" become "F". A
                                ' blank or missing status is passed on unchanged.
                                If confirmRequest.transactionStatus Is Nothing Then
                                ElseIf confirmRequest.transactionStatus.Trim.Length = 0 Then

                                Else
                                    If confirmRequest.transactionStatus = "Y" Then
                                        confirmRequest.transactionStatus = "S"
                                    Else
                                        confirmRequest.transactionStatus = "F"
                                    End If
                                    ReqParamCount = ReqParamCount + 1
                                End If
                                ' The update runs only when the booking belongs to the header user
                                ' id; otherwise obj stays the freshly created AppointmentConfirm
                                ' and the success check below decides the reply. The fee values
                                ' and "HOSPFEE" are passed through as given.
                                If New PortalUserBLL().IsBookingOfUser(confirmRequest.bookingId, sUserId) Then obj = UpdateAppointment_Token(confirmRequest.bookingId, confirmRequest.doctorCode, confirmRequest.hospitalCode, confirmRequest.collectedAmount, confirmRequest.transactionId, "", confirmRequest.transactionStatus, "", "", "HOSPFEE", confirmRequest.regFee, confirmRequest.consultFee, confirmRequest.bookingFee)
                                ' On success the member id from the request is copied into the
                                ' result and errorinfo is removed; otherwise the reply carries 502
                                ' "Transaction failed", whatever the update returned.
                                If obj.success Then
                                    obj.data.memberId = confirmRequest.memberId
                                    obj.errorinfo = Nothing
                                Else
                                    obj.errorinfo.code = 502
                                    obj.errorinfo.message = "Transaction failed"
                                End If
                            Else
                                obj.errorinfo.code = 101
                                obj.errorinfo.message = "authentication failed"
                                obj.apiVersion = AssemblyInfo.GetVersionNumber()
                                obj.success = False
                                obj.data = Nothing
                            End If
                        Else
                            obj.errorinfo.code = 101
                            obj.errorinfo.message = "authentication failed"
                            obj.apiVersion = AssemblyInfo.GetVersionNumber()
                            obj.success = False
                            obj.data = Nothing
                        End If
                    Else
                        obj.errorinfo.code = 101
                        obj.errorinfo.message = "authentication failed"
                        obj.apiVersion = AssemblyInfo.GetVersionNumber()
                        obj.success = False
                        obj.data = Nothing
                    End If
                End If
                ' The transaction log is written on every path that reaches this point, including
                ' failed authentication, but not when an exception passes control to the catch.
                Dim objtranslog As New MobappTransactionLog
                objtranslog.APINAME = "ConfirmAppointment"
                objtranslog.DESCRIPTION = "/v1/booking/appointment_confirm"
                objtranslog.MH_CODE = confirmRequest.hospitalCode
                objtranslog.DO_CODE = confirmRequest.doctorCode
                ' Header values are copied into a dictionary with app-token and userToken, matched
                ' case-insensitively, replaced by "***", so the log never stores those two tokens.
                Dim Reqheaders As Dictionary(Of String, String) = httpRequest.Headers.AllKeys.ToDictionary(Function(key) key, Function(key) If(String.Equals(key, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequest.Headers(key)))
                Dim headerData As String = JsonConvert.SerializeObject(Reqheaders)
                objtranslog.headerData = headerData
                MobileapptransactioLog(objtranslog)
                Return obj
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                ' errorinfo may already be Nothing from the success path, so a fresh one is taken
                ' from a new AppointmentConfirm before the 500 error is written.
                If obj.errorinfo Is Nothing Then obj.errorinfo = New AppointmentConfirm().errorinfo
                obj.errorinfo.code = 500
                obj.errorinfo.message = "internal server error"
                obj.apiVersion = AssemblyInfo.GetVersionNumber()
                obj.success = False
                obj.data = Nothing
                Return obj
            End Try
        End Function
    End Class
End Namespace
