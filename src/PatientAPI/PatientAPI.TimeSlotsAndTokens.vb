' Serves two authenticated patient-portal requests that return a doctor's bookable schedule for
' one day, as session time slots or as tokens, along with the fees the requesting member would
' pay. Each method reads the app token, user token and user id from the WCF HTTP request headers
' and verifies them in sequence through PortalUserBLL. It then checks the request fields and
' fetches the schedule only when the hospital settings' appointment mode matches the method. When
' booking is available, it resolves the member's patient record, asks AppointmentBLL for fee rows
' and folds them into the response. Requests that pass authentication and the field check are
' written to a transaction log with their headers. Authentication and field-check failures return
' an error code without logging.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.Hosting
Imports System.Data
Imports System.IO
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Security
Imports Cylaza.Sysatro.RestAPI.Models
Imports System.Xml.XPath
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography.X509Certificates
Imports MCPG.CCA.Util.TripleDESEncryption
Imports System.ServiceModel.Channels

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Returns session-view slots for one doctor, hospital and date, plus registration,
        ''' consultation, booking and total fees. The error codes are 101 for any failed
        ''' authentication step, 102 when a field is blank or the date does not convert, and 500 for
        ''' any exception. success and data are set only on error paths. On success they keep
        ''' whatever appdayview produced, or the defaults of a new DoctorTimeSlot when no day view
        ''' was fetched.
        ''' </summary>
        Function GetDoctorTimeSlots(timeslotrequest As TimeSlotRequest) As DoctorTimeSlot Implements IPatientAPI.GetDoctorTimeSlots
            Dim doctortimeslots As New DoctorTimeSlot
            Dim departmentinfo As New DepartmentData
            Dim hospitalsettings As HospitalSettingsDto
            Dim ISAPPTOKValid As New Boolean
            Dim csresult As Boolean
            Dim feeTable As DataTable
            Dim appointmentNewDt As DateTime


            Try
                Dim reqheaderData As String = Nothing
                ' Kept so that the header dictionary for the transaction log can be built from the
                ' same request at the end of the method.
                Dim httpRequestProperty As HttpRequestMessageProperty = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty))


                ' Header lookups return Nothing for an absent header. The header collection
                ' matches names case-insensitively, so userid here and userId in GetDoctorTokens
                ' read the same header.
                Dim app_token As String = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("app-token")
                Dim userid As String = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userid")
                Dim usertoken As String = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("usertoken")
                ' A missing app-token header becomes an empty string, so the Trim below does not
                ' throw. The request then fails with 101 instead of reaching the catch block as a
                ' 500.
                If IsNothing(app_token) Then
                    app_token = ""
                End If
                If app_token.Trim().Length <= 0 Then
                    doctortimeslots.errorinfo.code = 101
                    doctortimeslots.errorinfo.message = "authentication failed"
                    doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                    doctortimeslots.success = False
                    doctortimeslots.data = Nothing
                    Return doctortimeslots
                End If

                If app_token.Trim().Length >= 0 Then
                    ' Authentication has three steps, and each must pass. First the app token is
                    ' verified, then the user token through the same verifier with the UserToken
                    ' kind. Finally the userid and usertoken pair must return at least one row.
                    ' Any failure gives code 101 and skips the transaction log.
                    ISAPPTOKValid = (New PortalUserBLL()).VerifyAppToken(app_token, "AppToken")
                    If ISAPPTOKValid Then
                        csresult = (New PortalUserBLL()).VerifyAppToken(usertoken, "UserToken")
                        If csresult Then
                            Dim tokenValid As DataTable
                            tokenValid = (New PortalUserBLL()).VerifyUserId(userid, usertoken)
                            If tokenValid.Rows.Count > 0 Then
                                Dim paramCount As Integer = 0
                                Dim daywisedate As String = ""
                                ' Each field adds one to paramCount only when it is present and
                                ' non-blank after trimming.
                                If Not timeslotrequest.doctorCode Is Nothing AndAlso timeslotrequest.doctorCode.Trim().Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                If Not timeslotrequest.hospitalCode Is Nothing AndAlso timeslotrequest.hospitalCode.Trim().Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                If Not timeslotrequest.appointmentDate Is Nothing AndAlso timeslotrequest.appointmentDate.Trim().Length <> 0 Then
                                    Dim d As DateTime
                                    ' The date counts only when it converts from yyyy/MM/dd.
                                    ' daywisedate then holds the same day as dd/MM/yyyy, which is
                                    ' the form appdayview receives.
                                    If _genFun.ConvertToDate(timeslotrequest.appointmentDate, d, "yyyy/MM/dd") Then
                                        daywisedate = d.ToString("dd/MM/yyyy")
                                        paramCount = paramCount + 1
                                    End If
                                End If
                                If Not timeslotrequest.memberId Is Nothing AndAlso timeslotrequest.memberId.Trim().Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                ' All four fields must be non-blank and the date must convert.
                                ' Anything less returns code 102.
                                If paramCount = 4 Then
                                    Dim appellist As New ApplicableFees
                                    Dim bll As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
                                    hospitalsettings = New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
                                    Dim objHospitalId As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
                                    Dim CheckCentralHospital As String

                                    ' Settings are read on every request, so a change to the
                                    ' appointment mode or the central-hospital flag takes effect
                                    ' on the next call.
                                    hospitalsettings = objHospitalId.GetHospitalSettingsForApi
                                    ' The central-hospital flag reaches appdayview as a one-letter
                                    ' Y or N string, next to the fixed DM argument.
                                    If (hospitalsettings.CentralHospital = True) Then
                                        CheckCentralHospital = "Y"
                                    Else
                                        CheckCentralHospital = "N"
                                    End If
                                    ' Slots are fetched only in session-view mode. In any other
                                    ' mode, doctortimeslots stays the object created at the top,
                                    ' and its data decides which branch below runs.
                                    If (hospitalsettings.AppointmentMode = Cylaza.Sysatro.CAS.Core.HospitalSettingsDto.AppointmentModes.Session_View) Then
                                        doctortimeslots = appdayview(daywisedate, timeslotrequest.hospitalCode, timeslotrequest.doctorCode, "DM", CheckCentralHospital)
                                    End If
                                    ' Fees are computed only when a day view came back with
                                    ' booking available. A day view with booking unavailable is
                                    ' logged and returned as it came, with no fees, dates or
                                    ' version set by this method.
                                    If Not IsNothing(doctortimeslots.data) Then
                                        If doctortimeslots.data.bookingAvailable Then
                                            Dim PatientBLL As New PatientBLL
                                            Dim newpatientdto As New PatientDto
                                            Dim feecalcdto As New AppFeeCalcDTO
                                            Dim feescrite As New Criteria
                                            Dim GettValidResult1 As New DataTable
                                            ' Maps the member id and the header user id to a
                                            ' patient number. A missing or empty result leaves
                                            ' patientIdno empty.
                                            GettValidResult1 = (New PortalUserBLL()).GettPatientIdByRequest(timeslotrequest.memberId, userid)

                                            Dim patientIdno As String = ""

                                            If Not IsNothing(GettValidResult1) AndAlso GettValidResult1.Rows.Count > 0 Then
                                                ' An empty table leaves the number empty, so fees
                                                ' are computed for the placeholder patient below.
                                                ' DataTable column names match case-insensitively,
                                                ' so PT_NO and pt_no read the same column.
                                                Dim resultno As String = GettValidResult1.Rows(0).Item("PT_NO").ToString().Trim()
                                                ' A blank or whitespace-only PT_NO is handled the
                                                ' same as no row at all.
                                                If Not resultno = "" Then
                                                    patientIdno = GettValidResult1.Rows(0).Item("pt_no")
                                                Else
                                                    patientIdno = ""
                                                End If

                                                ' Not applies only to the length comparison. A
                                                ' number is therefore converted when its trimmed
                                                ' length is above 0 but not 10. A 10-character
                                                ' number and an empty one are left as they are.
                                                If Not patientIdno.Trim().Length = 10 And patientIdno.Trim().Length > 0 Then
                                                    patientIdno = (New PatientBLL()).PatientNumberConvert(patientIdno) + ""
                                                End If
                                            End If
                                            Dim appointmentDate As DateTime
                                            ' An empty or unconvertible date falls back to today.
                                            ' In this method, the count check above already
                                            ' required the date to convert with the same
                                            ' yyyy/MM/dd format.
                                            If timeslotrequest.appointmentDate = "" Then
                                                appointmentDate = DateTime.Today
                                            Else
                                                Dim boolresult As Boolean = _genFun.ConvertToDate(timeslotrequest.appointmentDate, appointmentDate, "yyyy/MM/dd")
                                                If boolresult = False Then
                                                    appointmentDate = DateTime.Today
                                                End If
                                            End If
                                            ' When there is a patient number, the first record
                                            ' matching PtNo supplies the fee profile. Otherwise, a
                                            ' placeholder patient with an empty number and today
                                            ' as its renewal date is priced instead.
                                            If patientIdno.Length > 0 Then
                                                feescrite.Add("PtNo", "=", patientIdno, "")
                                                newpatientdto = PatientBLL.Retrieve(feescrite)(0)
                                            Else
                                                newpatientdto = New PatientDto
                                                newpatientdto.PtNo = ""
                                                newpatientdto.PtdRenewDate = DateTime.Today
                                            End If
                                            ' If the looked-up record is Nothing, the same
                                            ' placeholder replaces it, so the fee calculation
                                            ' always receives a patient object.
                                            If IsNothing(newpatientdto) Then
                                                newpatientdto = New PatientDto
                                                newpatientdto.PtNo = ""
                                                newpatientdto.PtdRenewDate = DateTime.Today
                                            End If
                                            ' Set after either branch, so fees are priced for the
                                            ' requested hospital whichever patient object is used.
                                            newpatientdto.MultiHospitalCode = timeslotrequest.hospitalCode
                                            feecalcdto.RequiredDate = appointmentDate
                                            feecalcdto.Doctor = timeslotrequest.doctorCode
                                            ' Fee rows come back for the patient, required date
                                            ' and doctor. The PATIENTPORTAL and D arguments are
                                            ' passed unchanged to AppointmentBLL.
                                            feeTable = (New AppointmentBLL).GetFeesForPatient(newpatientdto, feecalcdto, "PATIENTPORTAL", "D")
                                            If Not IsNothing(feeTable) AndAlso feeTable.Rows.Count > 0 Then
                                                ' Rows are classified by typ: RN sets regFee, CN
                                                ' sets consultFee, and every other type sets
                                                ' bookingFee. A later row of the same class
                                                ' overwrites an earlier one. For example, with two
                                                ' rows whose typ is neither RN nor CN, the second
                                                ' row's fee becomes bookingFee.
                                                For i = 0 To feeTable.Rows.Count - 1
                                                    If feeTable.Rows(i)("typ").ToString() = "RN" Then
                                                        doctortimeslots.data.regFee = feeTable.Rows(i)("fee").ToString()
                                                    ElseIf feeTable.Rows(i)("typ").ToString() = "CN" Then
                                                        ' feescolumn is a comma-separated list. Its first
                                                        ' two parts feed the consult-fee deduction, with
                                                        ' blank parts read as 0.
                                                        Dim splitString As String() = feeTable.Rows(i)("feescolumn").split(",")
                                                        If splitString(0) = "" Then
                                                            splitString(0) = "0"
                                                        End If
                                                        If splitString(1) = "" Then
                                                            splitString(1) = "0"
                                                        End If
                                                        Dim consfeeString As String
                                                        ' When teleconsultation is requested, the ConsultFee
                                                        ' of the first row in the doctor's teleconsult table
                                                        ' is used as the consult fee. If that table is
                                                        ' empty, the method falls back to the ordinary
                                                        ' formula.
                                                        If timeslotrequest.teleConsultEnabled = True Then
                                                            Dim tele_TimeFeeTable As DataTable = (New AppointmentBLL).GetTeleconsultFeesForPatient(newpatientdto.MultiHospitalCode, timeslotrequest.doctorCode, newpatientdto.SchemeCode)
                                                            If Not IsNothing(tele_TimeFeeTable) AndAlso tele_TimeFeeTable.Rows.Count > 0 Then
                                                                consfeeString = tele_TimeFeeTable.Rows(0)("ConsultFee").ToString()
                                                            Else
                                                                ' The consult fee is FEE minus the product of the
                                                                ' first two parts, divided by 100. For FEE 500 and
                                                                ' parts 10 and 20, that is 500 - (10 * 20) / 100 =
                                                                ' 500 - 2 = 498.
                                                                consfeeString = feeTable.Rows(i)("FEE") - (Convert.ToDecimal(splitString(0)) * Convert.ToDecimal(splitString(1))) / 100
                                                            End If
                                                        Else
                                                            consfeeString = feeTable.Rows(i)("FEE") - (Convert.ToDecimal(splitString(0)) * Convert.ToDecimal(splitString(1))) / 100
                                                        End If
                                                        ' Both branches leave consfeeString as text, so
                                                        ' consultFee is always stored as a string here.
                                                        doctortimeslots.data.consultFee = consfeeString.ToString()
                                                    Else
                                                        doctortimeslots.data.bookingFee = feeTable.Rows(i)("fee").ToString()
                                                    End If
                                                Next
                                                ' Val reads the leading number of each fee string.
                                                ' For regFee 100, consultFee 498 and bookingFee 20,
                                                ' sumFee is 618.
                                                doctortimeslots.data.sumFee = Val(doctortimeslots.data.regFee) + Val(doctortimeslots.data.consultFee) + Val(doctortimeslots.data.bookingFee)
                                                ' These checks run after the sum. Any fee the table
                                                ' did not supply still appears in the response as 0
                                                ' instead of being absent.
                                                If IsNothing(doctortimeslots.data.consultFee) Then
                                                    doctortimeslots.data.consultFee = 0
                                                End If
                                                If IsNothing(doctortimeslots.data.regFee) Then
                                                    doctortimeslots.data.regFee = 0
                                                End If
                                                If IsNothing(doctortimeslots.data.bookingFee) Then
                                                    doctortimeslots.data.bookingFee = 0
                                                End If
                                                If IsNothing(doctortimeslots.data.sumFee) Then
                                                    doctortimeslots.data.sumFee = 0
                                                End If
                                            Else
                                                ' The fee fields are left as the day view returned
                                                ' them. The requested date, timestamp and version
                                                ' are still set below.
                                                doctortimeslots.message = "could not find any fee for the patient"
                                            End If


                                            Dim appointmentDate2 As DateTime
                                            ' daywisedate was built from the request date, so this
                                            ' round trip returns the requested day, now formatted
                                            ' as yyyy-MM-dd.
                                            _genFun.ConvertToDate(daywisedate, appointmentDate2, "dd/MM/yyyy")
                                            doctortimeslots.data.requestedDate = appointmentDate2.ToString("yyyy-MM-dd")
                                            ' Server local time with milliseconds and the UTC
                                            ' offset, written in zzz form such as +05:30.
                                            doctortimeslots.data.currentTimestamp = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                            doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()

                                        End If
                                    Else
                                        ' Reached when there is no day-view data, for example when
                                        ' the appointment mode is not session view. Only the
                                        ' version is set here. The date string is then parsed with
                                        ' the server culture's default rules, and a string that
                                        ' DateTime.Parse rejects raises an exception, which the
                                        ' caller receives as code 500.
                                        doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                        appointmentNewDt = DateTime.Parse(timeslotrequest.appointmentDate)
                                    End If
                                    ' A log entry is written for every request that passed
                                    ' authentication and the field check, whatever the schedule or
                                    ' fee outcome.
                                    Dim transationlog As New MobappTransactionLog
                                    transationlog.APINAME = "GetDoctorTimeSlots"
                                    transationlog.DESCRIPTION = "/v1/doctor/time_slots"
                                    transationlog.MH_CODE = timeslotrequest.hospitalCode
                                    transationlog.DO_CODE = timeslotrequest.doctorCode

                                    ' headerData stores every request header but the tokens.
                                    ' A header sent more than once appears once, with its values
                                    ' comma-joined.
                                    Dim headerDict As Dictionary(Of String, String) = httpRequestProperty.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) httpRequestProperty.Headers(k))
                                    ' The filtered headers are stored as a single JSON object that
                                    ' maps each header name to its value.
                                    reqheaderData = JsonConvert.SerializeObject(headerDict)
                                    transationlog.headerData = reqheaderData
                                    ' The response is returned only after the log call completes,
                                    ' so an exception raised while logging reaches the catch block
                                    ' and produces code 500.
                                    MobileapptransactioLog(transationlog)
                                    Return doctortimeslots
                                Else
                                    ' Authenticated requests with a blank field or an
                                    ' unconvertible date get code 102 and are not logged.
                                    doctortimeslots.errorinfo.code = 102
                                    doctortimeslots.errorinfo.message = "invalid request"
                                    doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                    doctortimeslots.success = False
                                    doctortimeslots.data = Nothing
                                End If
                            Else
                                doctortimeslots.errorinfo.code = 101
                                doctortimeslots.errorinfo.message = "authentication failed"
                                doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                doctortimeslots.success = False
                                doctortimeslots.data = Nothing
                            End If
                        Else
                            doctortimeslots.errorinfo.code = 101
                            doctortimeslots.errorinfo.message = "authentication failed"
                            doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                            doctortimeslots.success = False
                            doctortimeslots.data = Nothing
                        End If
                    Else
                        doctortimeslots.errorinfo.code = 101
                        doctortimeslots.errorinfo.message = "authentication failed"
                        doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                        doctortimeslots.success = False
                        doctortimeslots.data = Nothing
                    End If
                End If
                ' Every error path falls through to this return. The success path has already
                ' returned above, after logging.
                Return doctortimeslots
            Catch ex As Exception
                ' Logs the method name, exception message, raw URL and exception source. The
                ' exception is not rethrown, so every failure reaches the client as a normal
                ' response with code 500.
                _genFun.AddToLogFile("method name : " + MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                ' A new ErrorInfo replaces whatever error details were set earlier in the request.
                doctortimeslots.errorinfo = New ErrorInfo
                doctortimeslots.errorinfo.code = 500
                doctortimeslots.errorinfo.message = "internal server error"
                doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                doctortimeslots.success = False
                doctortimeslots.data = Nothing
                Return doctortimeslots
            End Try
        End Function
        ''' <summary>
        ''' Token-view counterpart of GetDoctorTimeSlots, with the same authentication steps and
        ''' error codes. It differs in four ways: a looser field check, an extra flat-deduction rule
        ''' for the consult fee, an echoed rather than reformatted date, and zeroed fees when
        ''' booking is unavailable.
        ''' </summary>
        Function GetDoctorTokens(timeslotrequest As TimeSlotRequest) As DoctorToken Implements IPatientAPI.GetDoctorTokens
            Dim doctortimeslots As New DoctorToken
            Dim departmentinfo As New DepartmentData
            Dim ISAPPTOKValid As New Boolean
            Dim csresult As Boolean
            Dim feeamount As Decimal
            Dim appointmentDate As DateTime
            Dim ApplicableFee() As String

            Try
                Dim reqheaderData As String = Nothing
                Dim httpRequestProperty As HttpRequestMessageProperty = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty))

                Dim app_token As String = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("app-token")
                ' These header names differ in case from those in GetDoctorTimeSlots. This has no
                ' effect, because header lookup ignores case.
                Dim userid As String = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userId")
                Dim usertoken As String = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userToken")
                If IsNothing(app_token) Then
                    app_token = ""
                End If
                ' A missing or blank app-token ends the request with 101 before any verifier is
                ' called.
                If app_token.Trim().Length <= 0 Then
                    doctortimeslots.errorinfo.code = 101
                    doctortimeslots.errorinfo.message = "authentication failed"
                    doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                    doctortimeslots.success = False
                    doctortimeslots.data = Nothing
                    Return doctortimeslots
                End If

                If app_token.Trim().Length >= 0 Then
                    ' Same three-step check as in GetDoctorTimeSlots: app token, then user token,
                    ' then the user id and token pair, which must return at least one row.
                    ISAPPTOKValid = (New PortalUserBLL()).VerifyAppToken(app_token, "AppToken")
                    If ISAPPTOKValid Then
                        csresult = (New PortalUserBLL()).VerifyAppToken(usertoken, "UserToken")
                        If csresult Then
                            Dim tokenValid As DataTable
                            tokenValid = (New PortalUserBLL()).VerifyUserId(userid, usertoken)
                            If tokenValid.Rows.Count > 0 Then
                                Dim paramCount As Integer = 0
                                ' Any three of the four fields are enough here. The date counts
                                ' without being converted, and memberId counts even when it is
                                ' only whitespace, because it is not trimmed.
                                If Not timeslotrequest.doctorCode Is Nothing AndAlso timeslotrequest.doctorCode.Trim().Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                If Not timeslotrequest.hospitalCode Is Nothing AndAlso timeslotrequest.hospitalCode.Trim().Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                If Not timeslotrequest.appointmentDate Is Nothing AndAlso timeslotrequest.appointmentDate.Trim().Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                If Not timeslotrequest.memberId Is Nothing AndAlso timeslotrequest.memberId.Length <> 0 Then
                                    paramCount = paramCount + 1
                                End If
                                If paramCount >= 3 Then
                                    Dim appellist As New ApplicableFees
                                    Dim bll As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
                                    Dim hospitalsettings As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
                                    Dim objHospitalId As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
                                    Dim feeTable As DataTable
                                    hospitalsettings = objHospitalId.GetHospitalSettingsForApi
                                    ' Tokens are fetched only in token-view mode. The request date
                                    ' is passed to apptoken_nextavailabledayview exactly as it was
                                    ' sent.
                                    If (hospitalsettings.AppointmentMode = Cylaza.Sysatro.CAS.Core.HospitalSettingsDto.AppointmentModes.Token_View) Then
                                        doctortimeslots = apptoken_nextavailabledayview(timeslotrequest.appointmentDate, timeslotrequest.hospitalCode, timeslotrequest.doctorCode)
                                    End If
                                    ' Fees are computed only when a token list came back and
                                    ' booking is available. Otherwise, the else branch reports all
                                    ' four fee fields as 0.
                                    If Not IsNothing(doctortimeslots.data.tokenList) And doctortimeslots.data.bookingAvailable Then
                                        Dim PatientBLL As New PatientBLL
                                        Dim newpatientdto As New PatientDto
                                        Dim feecalcdto As New AppFeeCalcDTO
                                        Dim feescrite As New Criteria
                                        Dim GettValidResult1 = New DataTable
                                        ' The same member id and user id lookup as in
                                        ' GetDoctorTimeSlots, giving the patient number used for
                                        ' fee pricing.
                                        GettValidResult1 = (New PortalUserBLL()).GettPatientIdByRequest(timeslotrequest.memberId, userid)

                                        Dim patientIdno As String
                                        If Not IsNothing(GettValidResult1) AndAlso GettValidResult1.Rows.Count > 0 Then

                                            ' Concatenating with an empty string turns the pt_no
                                            ' value into text. This path reads the column
                                            ' directly, without the separate blank check
                                            ' GetDoctorTimeSlots makes.
                                            patientIdno = GettValidResult1.Rows(0).Item("pt_no") & ""
                                        Else
                                            patientIdno = ""
                                        End If

                                        ' Same rule as in GetDoctorTimeSlots: a non-empty number
                                        ' whose trimmed length is not 10 goes through
                                        ' PatientNumberConvert.
                                        If Not patientIdno.Trim().Length = 10 And patientIdno.Trim().Length > 0 Then
                                            patientIdno = (New PatientBLL()).PatientNumberConvert(patientIdno) + ""
                                        End If
                                        ' The date may be blank here, because only three fields
                                        ' are required. Today is used when the date is empty, when
                                        ' it is Nothing (VB compares Nothing as equal to an empty
                                        ' string), or when it does not convert from yyyy/MM/dd.
                                        If timeslotrequest.appointmentDate = "" Then
                                            appointmentDate = DateTime.Today
                                        Else
                                            Dim boolresult As Boolean = _genFun.ConvertToDate(timeslotrequest.appointmentDate, appointmentDate, "yyyy/MM/dd")
                                            If boolresult = False Then
                                                appointmentDate = DateTime.Today
                                            End If
                                        End If
                                        ' Patient lookup and the placeholder patient follow the
                                        ' same rules as in GetDoctorTimeSlots.
                                        If patientIdno.Length > 0 Then
                                            feescrite.Add("PtNo", "=", patientIdno, "")
                                            newpatientdto = PatientBLL.Retrieve(feescrite)(0)
                                        Else
                                            newpatientdto = New PatientDto
                                            newpatientdto.PtNo = ""
                                            newpatientdto.PtdRenewDate = DateTime.Today
                                        End If
                                        If IsNothing(newpatientdto) Then
                                            newpatientdto = New PatientDto
                                            newpatientdto.PtNo = ""
                                            newpatientdto.PtdRenewDate = DateTime.Today
                                        End If
                                        ' The requested hospital overrides the patient object's
                                        ' hospital code before pricing, as in GetDoctorTimeSlots.
                                        newpatientdto.MultiHospitalCode = timeslotrequest.hospitalCode
                                        feecalcdto.RequiredDate = appointmentDate
                                        feecalcdto.Doctor = timeslotrequest.doctorCode
                                        feeTable = (New AppointmentBLL).GetFeesForPatient(newpatientdto, feecalcdto, "PATIENTPORTAL", "D")

                                        If Not IsNothing(feeTable) AndAlso feeTable.Rows.Count > 0 Then

                                            For i = 0 To feeTable.Rows.Count - 1
                                                ' DataRow column lookup falls back to a
                                                ' case-insensitive match, so TYP, FEE and FeesColumn
                                                ' read the same columns that GetDoctorTimeSlots
                                                ' reads in lower case.
                                                If feeTable.Rows(i)("TYP").ToString() = "RN" Then
                                                    doctortimeslots.data.regFee = feeTable.Rows(i)("FEE").ToString()
                                                ElseIf feeTable.Rows(i)("TYP").ToString() = "CN" Then

                                                    ' FeesColumn is split on commas, and blank values in
                                                    ' the first two parts are read as 0.
                                                    ApplicableFee = (feeTable.Rows(i)("FeesColumn")).split(",")
                                                    If ApplicableFee(0) = "" Then
                                                        ApplicableFee(0) = "0"
                                                    End If
                                                    If ApplicableFee(1) = "" Then
                                                        ApplicableFee(1) = "0"
                                                    End If
                                                    ' When teleconsultation is enabled, the doctor's
                                                    ' teleconsult fee takes precedence. The product
                                                    ' formula is used as the fallback when no
                                                    ' teleconsult row exists.
                                                    If timeslotrequest.teleConsultEnabled = True Then
                                                        Dim tele_TimeFeeTable As DataTable = (New AppointmentBLL).GetTeleconsultFeesForPatient(newpatientdto.MultiHospitalCode, timeslotrequest.doctorCode, newpatientdto.SchemeCode)
                                                        If Not IsNothing(tele_TimeFeeTable) AndAlso tele_TimeFeeTable.Rows.Count > 0 Then
                                                            feeamount = tele_TimeFeeTable.Rows(0)("ConsultFee").ToString()
                                                        Else
                                                            feeamount = feeTable.Rows(i)("FEE") - (Convert.ToDecimal(ApplicableFee(0)) * Convert.ToDecimal(ApplicableFee(1))) / 100
                                                        End If
                                                    Else
                                                        ' Without teleconsultation, a FeesColumn of exactly
                                                        ' 8 parts with a non-zero eighth part subtracts that
                                                        ' part as a flat amount: FEE 500 and an eighth part
                                                        ' of 50 give 450. A blank or zero eighth part, or
                                                        ' any other part count, uses FEE minus parts 0 and 1
                                                        ' multiplied together and divided by 100, for
                                                        ' example 500 - (10 * 20) / 100 = 498.
                                                        If ApplicableFee.Count() = 8 Then
                                                            If ApplicableFee(7) = "" Then
                                                                ApplicableFee(7) = "0"
                                                            End If
                                                            If ApplicableFee(7) <> "0" Then
                                                                ' Val reads the fee's leading number and the eighth
                                                                ' part is converted to Double, so this subtraction
                                                                ' is done in Double and then stored in the Decimal
                                                                ' feeamount.
                                                                feeamount = Val(feeTable.Rows(i)("FEE")) - CType(Convert.ToDecimal(ApplicableFee(7)), Double)
                                                            Else
                                                                feeamount = feeTable.Rows(i)("FEE") - (Convert.ToDecimal(ApplicableFee(0)) * Convert.ToDecimal(ApplicableFee(1))) / 100
                                                            End If
                                                        Else
                                                            feeamount = feeTable.Rows(i)("FEE") - (Convert.ToDecimal(ApplicableFee(0)) * Convert.ToDecimal(ApplicableFee(1))) / 100
                                                        End If

                                                    End If
                                                    ' feeamount is a Decimal, so consultFee receives the
                                                    ' decimal text of whichever rule ran last for a CN
                                                    ' row.
                                                    doctortimeslots.data.consultFee = feeamount.ToString()
                                                Else
                                                    ' Every row whose TYP is neither RN nor CN sets
                                                    ' bookingFee, and the last such row wins.
                                                    doctortimeslots.data.bookingFee = feeTable.Rows(i)("FEE").ToString()
                                                End If
                                            Next
                                            doctortimeslots.data.sumFee = doctortimeslots.data.regFee + doctortimeslots.data.consultFee + doctortimeslots.data.bookingFee

                                        Else
                                            ' When no fee rows exist, the fee fields keep the
                                            ' values from the token view, and only this message is
                                            ' added.
                                            doctortimeslots.message = "Could not find any fee for the patient"
                                        End If
                                        ' requestedDate echoes the request string unchanged, in
                                        ' whatever format the client sent.
                                        doctortimeslots.data.requestedDate = timeslotrequest.appointmentDate
                                        doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                        ' The available-date list is cleared on this path. The
                                        ' else path leaves it as the token view returned it.
                                        doctortimeslots.data.availableDateList = Nothing

                                    Else
                                        ' When there is no token list or booking is unavailable,
                                        ' every fee is reported as 0 and the requested date is
                                        ' echoed.
                                        doctortimeslots.data.sumFee = 0
                                        doctortimeslots.data.regFee = 0
                                        doctortimeslots.data.consultFee = 0
                                        doctortimeslots.data.bookingFee = 0
                                        doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                        doctortimeslots.data.requestedDate = timeslotrequest.appointmentDate
                                    End If

                                    ' Logged under its own API name and path, under the same
                                    ' conditions as GetDoctorTimeSlots: authentication and the
                                    ' field check passed.
                                    Dim transationlog As New MobappTransactionLog
                                    transationlog.APINAME = "GetDoctorTokens"
                                    transationlog.DESCRIPTION = "/v1/doctor/tokens"
                                    transationlog.MH_CODE = timeslotrequest.hospitalCode
                                    transationlog.DO_CODE = timeslotrequest.doctorCode

                                    ' Keeps every header except app-token and userToken, compared
                                    ' without regard to case, so userId and any other headers
                                    ' reach the log.
                                    Dim headerDict As Dictionary(Of String, String) = httpRequestProperty.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) httpRequestProperty.Headers(k))
                                    reqheaderData = JsonConvert.SerializeObject(headerDict)
                                    transationlog.headerData = reqheaderData
                                    MobileapptransactioLog(transationlog)
                                    Return doctortimeslots
                                Else
                                    ' Requests with fewer than three usable fields get code 102
                                    ' and are not logged.
                                    doctortimeslots.errorinfo.code = 102
                                    doctortimeslots.errorinfo.message = "invalid request"
                                    doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                    doctortimeslots.success = False
                                    doctortimeslots.data = Nothing
                                End If
                            Else
                                doctortimeslots.errorinfo.code = 101
                                doctortimeslots.errorinfo.message = "authentication failed"
                                doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                                doctortimeslots.success = False
                                doctortimeslots.data = Nothing
                            End If
                        Else
                            doctortimeslots.errorinfo.code = 101
                            doctortimeslots.errorinfo.message = "authentication failed"
                            doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                            doctortimeslots.success = False
                            doctortimeslots.data = Nothing
                        End If
                    Else
                        doctortimeslots.errorinfo.code = 101
                        doctortimeslots.errorinfo.message = "authentication failed"
                        doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                        doctortimeslots.success = False
                        doctortimeslots.data = Nothing
                    End If
                End If
                ' Every error path ends here. The success path has already returned after logging.
                Return doctortimeslots
            Catch ex As Exception
                ' Same logging as in GetDoctorTimeSlots. The exception is swallowed and reported
                ' to the client as code 500.
                _genFun.AddToLogFile("method name : " + MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                doctortimeslots.errorinfo = New ErrorInfo
                doctortimeslots.errorinfo.code = 500
                ' The message differs in capitalisation from GetDoctorTimeSlots, so clients that
                ' match on errors should compare codes rather than text.
                doctortimeslots.errorinfo.message = "Internal server error"
                doctortimeslots.apiVersion = AssemblyInfo.GetVersionNumber()
                doctortimeslots.success = False
                doctortimeslots.data = Nothing
                Return doctortimeslots
            End Try
        End Function

    End Class
End Namespace
