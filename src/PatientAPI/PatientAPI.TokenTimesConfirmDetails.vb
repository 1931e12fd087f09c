' Assembles the responses of a patient mobile API. One private helper turns an already stored
' booking into an appointment confirmation, and one service operation returns a doctor's token
' list together with the fees the calling patient would pay. Both load the hospital settings
' first, because the appointment mode (token number or time slot) decides which lookup runs. The
' service operation checks HTTP headers in a fixed order, then validates the request body, fills
' token and fee data, and writes a transaction log entry with the token headers masked. Its
' failures come back as errorinfo codes in the returned object rather than as thrown exceptions.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Razorpay.Api
Imports System.Net.Mail
Imports System.IO
Imports System.Globalization
Imports System.ServiceModel.Channels
Imports Newtonsoft.Json
Imports System.Web
Imports System.Dynamic


Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Builds an AppointmentConfirm from a stored booking. Patient name, token, date and
        ''' session come from the booking row, and doctor and hospital details come from the doctor
        ''' profile. Time slot, member id, booking id and the three fee figures are echoed from the
        ''' arguments. The total is taken from Amount as passed in; it is not recomputed from the
        ''' fee arguments.
        ''' </summary>
        Private Function GetConfirmedAppointmentDetails(ByVal TimeSlot As String, ByVal memberId As String, ByVal BookingSlno As String,
                                     ByVal DoctorCode As String, ByVal HospitalCode As String,
                                     ByVal Amount As String, ByVal TransactionID As String, ByVal ResponseString As String,
                                     ByVal Status As String, Optional ByVal PatientMobile As String = "", Optional ByVal PatientEmail As String = "",
                                     Optional ByVal CallFrom As String = "", Optional RegistrationFee As Double = 0, Optional ConsutltationFee As Double = 0, Optional BookingFee As Double = 0) As AppointmentConfirm


            Dim HospitalSettings As HospitalSettingsDto = New HospitalSettingsDto
            Dim obj_settingBLL As SettingsBLL
            Dim confirmedAppointment = New AppointmentConfirm()
            Dim dtApptInfo As DataTable = Nothing
            Dim DeptDesc As String
            Dim id As String = ""
            DeptDesc = ""
            obj_settingBLL = New SettingsBLL
            ' Settings are loaded on every call. AppointmentMode selects the "T" (token) or "S"
            ' (slot) variant of the booking lookup below.
            HospitalSettings = obj_settingBLL.GetHospitalSettingsForApi

            ' Only these two modes load a row. Everything after this reads Rows(0) of the table
            ' without checking the count, so BookingSlno must be numeric (CLng) and must name an
            ' existing booking for HospitalCode.
            If HospitalSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.TokenNumber Then
                dtApptInfo = New AppointmentBLL().GetAppointmentInfo(CLng(BookingSlno), HospitalCode.Trim, "", "T")
            ElseIf HospitalSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.Timeslot Then
                dtApptInfo = New AppointmentBLL().GetAppointmentInfo(CLng(BookingSlno), HospitalCode.Trim, "", "S")
            End If

            Dim obj_PatientDto As New PatientDto
            Dim obj_PatientBLL As New PatientBLL
            Dim obj_criteria As New Criteria
            Dim obj_AppFeeCalcDTO As New AppFeeCalcDTO

            ' The patient number is copied from the booking row, or is empty when the column is
            ' DBNull. Retrieve(...)(0) takes the first match, and a Nothing result is replaced by
            ' an empty PatientDto.
            obj_criteria.Add("PtNo", "=", If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_PtNo")), dtApptInfo.Rows(0).Item("ApBk_PtNo"), ""), "")
            obj_PatientDto = obj_PatientBLL.Retrieve(obj_criteria)(0)
            If IsNothing(obj_PatientDto) Then
                obj_PatientDto = New PatientDto
            End If
            obj_PatientDto.MultiHospitalCode = HospitalCode
            ' obj_AppFeeCalcDTO is used here only to hold the booking date and doctor. The date is
            ' later formatted as yyyy-MM-dd for appointmentDate.
            obj_AppFeeCalcDTO.RequiredDate = CDate(If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_AppDate")), dtApptInfo.Rows(0).Item("ApBk_AppDate"), ""))
            obj_AppFeeCalcDTO.Doctor = CStr(If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_DoctorCode")), dtApptInfo.Rows(0).Item("ApBk_DoctorCode"), ""))
            ' id is the booking's session code and DeptDesc is the session description (CSC_DESC).
            ' Both default to an empty string when the column is DBNull.
            id = CStr(If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_SessionCode")), dtApptInfo.Rows(0).Item("ApBk_SessionCode"), ""))
            DeptDesc = CStr(If(Not IsDBNull(dtApptInfo.Rows(0).Item("CSC_DESC")), dtApptInfo.Rows(0).Item("CSC_DESC"), ""))

            Dim imagePath As String = HospitalSettings.WebImagePath
            ' Doctor profile rows are fetched with the DoctorCode argument, not with the doctor
            ' stored on the booking.
            Dim dtDoctorDetails = New PortalUserBLL().GetDoctorProfileForAPI(HospitalCode, DoctorCode)

            ' The success flag and message are set unconditionally. This method has no Try, so any
            ' failed lookup above reaches the caller as an exception.
            confirmedAppointment.success = True
            confirmedAppointment.apiVersion = AssemblyInfo.GetVersionNumber()
            confirmedAppointment.message = "Appointment booked successfully."
            confirmedAppointment.data.sessionCode = id
            confirmedAppointment.data.session = DeptDesc
            ' tokenNo is empty for a DBNull token. The same column feeds the display id two fields
            ' below.
            confirmedAppointment.data.tokenNo = CStr(If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_AppToken")), dtApptInfo.Rows(0).Item("ApBk_AppToken"), ""))
            confirmedAppointment.data.timeSlot = TimeSlot
            confirmedAppointment.data.appointmentDate = obj_AppFeeCalcDTO.RequiredDate.ToString("yyyy-MM-dd")
            confirmedAppointment.data.memberId = memberId
            confirmedAppointment.data.memberName = CStr(If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_PtName")), dtApptInfo.Rows(0).Item("ApBk_PtName"), ""))
            confirmedAppointment.data.bookingId = BookingSlno
            ' The display id joins the booking serial and the token with a hyphen. For example,
            ' booking 1523 with token 7 gives "1523-7", and a DBNull token gives "1523-".
            confirmedAppointment.data.bookingDisplayId = BookingSlno + "-" & If(Not IsDBNull(dtApptInfo.Rows(0).Item("ApBk_AppToken")), dtApptInfo.Rows(0).Item("ApBk_AppToken"), "")
            ' The fee arguments are Doubles turned into text with CStr, while sumFee is the Amount
            ' string exactly as the caller passed it.
            confirmedAppointment.data.consultFee = CStr(ConsutltationFee)
            confirmedAppointment.data.bookingFee = CStr(BookingFee)
            confirmedAppointment.data.regFee = CStr(RegistrationFee)
            confirmedAppointment.data.sumFee = Amount

            ' Concatenating with "" turns a DBNull column into empty text before the trim, so only
            ' an exact "Y" marks a teleconsultation. In that case the URL and provider come from
            ' configuration keys and the meeting id comes from the booking row. Other bookings set
            ' only teleConsult to False and leave the URL, provider and id unset.
            If (dtApptInfo.Rows(0).Item("ADC_TELECONSULT") & "").Trim = "Y" Then
                confirmedAppointment.data.teleConsult = True
                confirmedAppointment.data.teleConsultUrl = _genFun.GetConfiguration("TeleConsulMobiletUrl")
                confirmedAppointment.data.teleConsultProvider = _genFun.GetConfiguration("TeleConsultApp")
                confirmedAppointment.data.teleConsultId = (dtApptInfo.Rows(0).Item("ADC_TELECONSULTID") & "").Trim
            Else
                confirmedAppointment.data.teleConsult = False
            End If


            ' Every profile row writes into the same doctorDetails object, so when several rows
            ' come back the response carries the last row's values.
            If Not IsNothing(dtDoctorDetails) Then
                If dtDoctorDetails.Rows.Count > 0 Then
                    Dim drDept As RecentDoctorList
                    For i = 0 To dtDoctorDetails.Rows.Count - 1
                        drDept = New RecentDoctorList
                        confirmedAppointment.data.doctorDetails.departmentCode = (dtDoctorDetails.Rows(i)("dp_code") & "").Trim
                        confirmedAppointment.data.doctorDetails.departmentName = (dtDoctorDetails.Rows(i)("dpc_desc") & "").Trim
                        confirmedAppointment.data.doctorDetails.doctorCode = (dtDoctorDetails.Rows(i)("do_code") & "").Trim
                        confirmedAppointment.data.doctorDetails.doctorName = (dtDoctorDetails.Rows(i)("doc_name") & "").Trim
                        confirmedAppointment.data.doctorDetails.doctorShortName = (dtDoctorDetails.Rows(i)("doc_alias") & "").Trim
                        confirmedAppointment.data.doctorDetails.description = (dtDoctorDetails.Rows(i)("doc_qual") & "").Trim
                        confirmedAppointment.data.doctorDetails.hospitalCode = (dtDoctorDetails.Rows(i)("hospitalCode") & "").Trim
                        confirmedAppointment.data.doctorDetails.hospitalName = (dtDoctorDetails.Rows(i)("hospitalName") & "").Trim
                        confirmedAppointment.data.doctorDetails.hospitalAddress = (dtDoctorDetails.Rows(i)("hospitalAddress") & "").Trim
                        confirmedAppointment.data.doctorDetails.rating = (dtDoctorDetails.Rows(i)("don_avgreview") & "").Trim
                        confirmedAppointment.data.doctorDetails.reviewCount = (dtDoctorDetails.Rows(i)("don_reviewtotcount") & "").Trim
                        ' The thumbnail and full image URLs are both built as
                        ' getdoctorpath(imagePath, doctor code) plus the stored image name, so
                        ' they come out equal. A DBNull image column leaves both empty.
                        If Not IsDBNull(dtDoctorDetails.Rows(i)("doC_IMAGEPATH")) Then
                            confirmedAppointment.data.doctorDetails.dpThumbUrl = getdoctorpath(imagePath, confirmedAppointment.data.doctorDetails.doctorCode) + (dtDoctorDetails.Rows(i)("doC_IMAGEPATH") & "").Trim
                            confirmedAppointment.data.doctorDetails.dpUrl = getdoctorpath(imagePath, confirmedAppointment.data.doctorDetails.doctorCode) + (dtDoctorDetails.Rows(i)("DOC_IMAGEPATH") & "").Trim
                        Else
                            confirmedAppointment.data.doctorDetails.dpThumbUrl = ""
                            confirmedAppointment.data.doctorDetails.dpUrl = ""
                        End If
                        ' Location, radius and icon values are copied as trimmed text, with no
                        ' numeric parsing.
                        confirmedAppointment.data.doctorDetails.hospitalLatitude = (dtDoctorDetails.Rows(i)("mhc_latitude") & "").Trim
                        confirmedAppointment.data.doctorDetails.hospitalLongitude = (dtDoctorDetails.Rows(i)("mhc_longitude") & "").Trim
                        confirmedAppointment.data.doctorDetails.hospitalRadius = (dtDoctorDetails.Rows(i)("mhc_radius") & "").Trim
                        confirmedAppointment.data.doctorDetails.hospitalIconUrl = (dtDoctorDetails.Rows(i)("MHC_IMagepath") & "").trim
                    Next
                End If
            End If
            Return confirmedAppointment
        End Function

        ''' <summary>
        ''' Service operation for a doctor's token/time list on a date. Authentication runs in four
        ''' steps: the app-token header must be non-blank, VerifyAppToken must accept it,
        ''' VerifyAppToken must accept the userToken header, and VerifyUserId must return a row for
        ''' the userId and userToken pair. A failure at any step returns code 101 "authentication
        ''' failed" with data set to Nothing.
        ''' </summary>
        Public Function GetDoctorTokenTimeslots(timeslotrequest As TimeSlotRequest) As DoctorTokenTime Implements IPatientAPI.GetDoctorTokenTimeslots
            Dim tokenTime As New DoctorTokenTime
            Dim token As New DepartmentData
            Dim AppDate As Date
            Dim valid As Boolean = False
            Dim dt_UserDetails As DataTable
            Dim prefToken As Boolean

            Try
                ' nvc is kept so that all request headers can be logged at the end. The three
                ' reads below fetch the same HttpRequestMessageProperty through its "httpRequest"
                ' key. A missing header comes back as Nothing, and only app-token is defaulted to
                ' "" here.
                Dim nvc As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)


                Dim headerCount As Integer = 0
                Dim obj_DoctorBll = New DoctorBLL
                Dim appToken As String = DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")
                Dim usertoken As String = DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then appToken = ""

                ' A blank or whitespace-only app-token fails before any verification call is made.
                If appToken.Trim.Length <= 0 Then
                    tokenTime.errorinfo.code = 101
                    tokenTime.errorinfo.message = "authentication failed"
                    tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                    tokenTime.success = False
                    tokenTime.data = Nothing
                    Dim ApptokenRequired As DoctorTokenTime
                    ApptokenRequired = tokenTime
                    Return ApptokenRequired
                Else
                    If appToken.Trim.Length >= 0 Then
                        valid = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")

                        If valid = True Then

                            ' The userToken header goes through the same verifier with the
                            ' "UserToken" kind. A missing userToken header is passed on as
                            ' Nothing.
                            prefToken = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                            If prefToken = True Then

                                ' Checks that the userId header and the userToken belong together.
                                ' An empty table fails authentication in the same way as a
                                ' rejected token.
                                dt_UserDetails = New PortalUserBLL().VerifyUserId(userId, usertoken)
                                If dt_UserDetails.Rows.Count > 0 Then

                                    ' headerCount counts body fields that are present and not
                                    ' blank. doctorCode, hospitalCode and appointmentDate are
                                    ' trimmed first; memberId is not, so a memberId made only of
                                    ' spaces still counts.
                                    If timeslotrequest.doctorCode Is Nothing Then
                                    ElseIf timeslotrequest.doctorCode.Trim.Length = 0 Then

                                    Else
                                        headerCount = headerCount + 1
                                    End If
                                    If timeslotrequest.hospitalCode Is Nothing Then
                                    ElseIf timeslotrequest.hospitalCode.Trim.Length = 0 Then

                                    Else
                                        headerCount = headerCount + 1
                                    End If
                                    If timeslotrequest.appointmentDate Is Nothing Then
                                    ElseIf timeslotrequest.appointmentDate.Trim.Length = 0 Then

                                    Else
                                        headerCount = headerCount + 1
                                    End If

                                    If timeslotrequest.memberId Is Nothing Then
                                    ElseIf timeslotrequest.memberId.Length = 0 Then

                                    Else
                                        headerCount = headerCount + 1
                                    End If


                                    ' Any three of the four fields are enough, so a request may
                                    ' leave out one of them, such as memberId or the date. Fewer
                                    ' than three returns code 102 "invalid request".
                                    If headerCount >= 3 Then
                                        Dim appfeesdto As New ApplicableFees
                                        Dim obj_AptBll = New AppointmentBLL
                                        Dim obj_settingBLL As SettingsBLL
                                        Dim HospitalSettings As HospitalSettingsDto = New HospitalSettingsDto
                                        obj_settingBLL = New SettingsBLL
                                        HospitalSettings = obj_settingBLL.GetHospitalSettingsForApi
                                        ' Only TokenNumber mode replaces tokenTime with the
                                        ' next-available-day view. In other modes tokenTime stays
                                        ' the freshly constructed object.
                                        If HospitalSettings.AppointmentMode = HospitalSettingsDto.AppointmentModes.TokenNumber Then
                                            tokenTime = apptokentime_nextavailabledayview(timeslotrequest.appointmentDate, timeslotrequest.hospitalCode, timeslotrequest.doctorCode, userId)
                                        End If
                                        ' And, unlike AndAlso, evaluates both sides. Fees are
                                        ' computed only when a token list exists and booking is
                                        ' available; otherwise the Else branch sets every fee
                                        ' field to zero.
                                        If Not IsNothing(tokenTime.data.tokenList) And tokenTime.data.bookingAvailable = True Then

                                            Dim obj_PatientBLL As New PatientBLL
                                            Dim obj_PatientDto As New PatientDto
                                            Dim obj_AppFeeCalcDTO As New AppFeeCalcDTO
                                            Dim obj_criteria As New Criteria

                                            Dim _ptno As String
                                            Dim dt_Ptno As New DataTable
                                            ' The body's memberId is resolved to a patient number
                                            ' for this user. A missing table or an empty table
                                            ' yields an empty number.
                                            dt_Ptno = New PortalUserBLL().GettPatientIdByRequest(timeslotrequest.memberId, userId)
                                            If Not IsNothing(dt_Ptno) Then
                                                If dt_Ptno.Rows.Count > 0 Then _ptno = dt_Ptno.Rows(0)("pt_no") & "" Else _ptno = ""
                                            Else
                                                _ptno = ""
                                            End If
                                            ' A non-empty number that is not exactly 10 characters
                                            ' after trimming goes through PatientNumberConvert.
                                            ' For example, a 6-character number is converted,
                                            ' while a 10-character one is used unchanged.
                                            If _ptno.Trim.Length <> 10 And _ptno.Trim.Length > 0 Then
                                                _ptno = New PatientBLL().PatientNumberConvert(_ptno) & ""
                                            End If

                                            ' In VB a Nothing string equals "", so a missing or
                                            ' empty date means today. Otherwise yyyy/MM/dd is
                                            ' tried first; if ConvertToDate reports failure, the
                                            ' text is parsed with en-GB conventions (day before
                                            ' month). An unparsable date throws and ends in the
                                            ' 500 response.
                                            If timeslotrequest.appointmentDate = "" Then
                                                AppDate = DateTime.Today
                                            ElseIf Not _genFun.ConvertToDate(timeslotrequest.appointmentDate, AppDate, "yyyy/MM/dd") Then
                                                AppDate = Convert.ToDateTime(timeslotrequest.appointmentDate, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat)
                                            End If

                                            ' A patient number selects the first stored patient
                                            ' that matches. Without a number, or when Retrieve
                                            ' yields Nothing, a placeholder patient with an empty
                                            ' number and today's renewal date is used, so the fee
                                            ' lookup can still run.
                                            If _ptno.Length > 0 Then

                                                obj_criteria.Add("PtNo", "=", _ptno, "")
                                                obj_PatientDto = obj_PatientBLL.Retrieve(obj_criteria)(0)

                                            Else
                                                obj_PatientDto = New PatientDto
                                                obj_PatientDto.PtNo = ""
                                                obj_PatientDto.PtdRenewDate = DateTime.Today
                                            End If
                                            If IsNothing(obj_PatientDto) Then

                                                obj_PatientDto = New PatientDto
                                                obj_PatientDto.PtNo = ""
                                                obj_PatientDto.PtdRenewDate = DateTime.Today

                                            End If
                                            ' The fee lookup input is the hospital from the
                                            ' request, the parsed date and the requested doctor.
                                            ' The returned rows are distinguished by their TYP
                                            ' column below.
                                            obj_PatientDto.MultiHospitalCode = timeslotrequest.hospitalCode
                                            obj_AppFeeCalcDTO.RequiredDate = AppDate
                                            obj_AppFeeCalcDTO.Doctor = timeslotrequest.doctorCode

                                            Dim dtFees As DataTable
                                            dtFees = New AppointmentBLL().GetFeesForPatient(obj_PatientDto, obj_AppFeeCalcDTO, "PATIENTPORTAL", "D")

                                            If Not IsNothing(dtFees) AndAlso dtFees.Rows.Count > 0 Then
                                                ' "RN" rows set the registration fee, "CN" rows set
                                                ' the consultation fee, and any other type sets the
                                                ' booking fee. If a type repeats, the later row
                                                ' overwrites the earlier one.
                                                For i As Integer = 0 To dtFees.Rows.Count - 1
                                                    If dtFees.Rows(i)("TYP").ToString() = "RN" Then
                                                        tokenTime.data.regFee = dtFees.Rows(i)("FEE").ToString()
                                                    ElseIf dtFees.Rows(i)("TYP").ToString() = "CN" Then
                                                        ' FeesColumn holds two comma-separated numbers;
                                                        ' their product divided by 100 is subtracted from
                                                        ' FEE. For example, FEE 500 with "200,10" gives 500
                                                        ' − 200×10/100 = 480. Blank parts count as 0, so ","
                                                        ' leaves the fee unchanged. The text needs at least
                                                        ' one comma, because feeval(1) is read.
                                                        Dim feeval() As String = dtFees.Rows(i)("FeesColumn").split(",")
                                                        If feeval(0) = "" Then feeval(0) = "0"
                                                        If feeval(1) = "" Then feeval(1) = "0"
                                                        Dim consultFee As Decimal

                                                        ' For teleconsult requests, a dedicated fee row
                                                        ' looked up by hospital, doctor and the patient's
                                                        ' scheme code replaces the calculation. When no
                                                        ' table or no row comes back, the same
                                                        ' FEE-minus-reduction formula applies.
                                                        If timeslotrequest.teleConsultEnabled Then

                                                            Dim dtFeesTele As DataTable = New AppointmentBLL().GetTeleconsultFeesForPatient(obj_PatientDto.MultiHospitalCode, timeslotrequest.doctorCode, obj_PatientDto.SchemeCode)
                                                            If Not IsNothing(dtFeesTele) Then
                                                                If dtFeesTele.Rows.Count > 0 Then
                                                                    consultFee = dtFeesTele.Rows(0)("ConsultFee").ToString()
                                                                Else
                                                                    consultFee = dtFees.Rows(i)("FEE") - (Convert.ToDecimal(feeval(0)) * Convert.ToDecimal(feeval(1)) / 100)
                                                                End If
                                                            Else
                                                                consultFee = dtFees.Rows(i)("FEE") - (Convert.ToDecimal(feeval(0)) * Convert.ToDecimal(feeval(1)) / 100)
                                                            End If

                                                        Else
                                                            consultFee = dtFees.Rows(i)("FEE") - (Convert.ToDecimal(feeval(0)) * Convert.ToDecimal(feeval(1)) / 100)
                                                        End If
                                                        tokenTime.data.consultFee = consultFee.ToString()
                                                    Else
                                                        tokenTime.data.bookingFee = dtFees.Rows(i)("FEE").ToString()
                                                    End If
                                                Next
                                                ' sumFee is built from the three fee fields after
                                                ' the loop. A fee type missing from the rows
                                                ' contributes whatever that field already held from
                                                ' the token view.
                                                tokenTime.data.sumFee = tokenTime.data.regFee + tokenTime.data.consultFee + tokenTime.data.bookingFee
                                            Else
                                                ' When no fee rows come back, only a message is set;
                                                ' success and the token data keep their earlier
                                                ' values.
                                                tokenTime.message = "Could not find any fee for the patient"
                                            End If

                                            tokenTime.data.requestedDate = timeslotrequest.appointmentDate
                                            tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                                            ' availableDateList is cleared on this branch only.
                                            ' requestedDate echoes the raw request text, not the
                                            ' parsed date.
                                            tokenTime.data.availableDateList = Nothing
                                        Else
                                            tokenTime.data.sumFee = 0
                                            tokenTime.data.regFee = 0
                                            tokenTime.data.consultFee = 0
                                            tokenTime.data.bookingFee = 0
                                            tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                                            tokenTime.data.requestedDate = timeslotrequest.appointmentDate
                                        End If
                                        ' The transaction log is written only for requests that
                                        ' passed authentication and field validation, whether or
                                        ' not booking was available. It records the user,
                                        ' hospital, doctor and route string.
                                        Dim s As New MobappTransactionLog
                                        s.APINAME = "GetDoctorTokenTimeslots"
                                        s.PUNSLONO = userId
                                        s.MH_CODE = timeslotrequest.hospitalCode
                                        s.DO_CODE = timeslotrequest.doctorCode
                                        s.DESCRIPTION = "/v1/doctor/token_time_list"

                                        ' All request headers are serialized into a JSON object.
                                        ' The values of app-token and userToken, matched
                                        ' case-insensitively, are replaced by "***" in headerData,
                                        ' while userId and every other header are logged as
                                        ' received.
                                        Dim headerInfo = JsonConvert.SerializeObject(nvc.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", nvc.Headers(k))))
                                        s.headerData = headerInfo
                                        ' Logging happens before the return, so an exception from
                                        ' the logger also ends in the 500 response.
                                        MobileapptransactioLog(s)
                                        Return tokenTime
                                    Else
                                        tokenTime.errorinfo.code = 102
                                        tokenTime.errorinfo.message = "invalid request"
                                        tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                                        tokenTime.success = False
                                        tokenTime.data = Nothing
                                        Dim Apptokeninvalid As DoctorTokenTime
                                        Apptokeninvalid = tokenTime
                                        Return Apptokeninvalid
                                    End If
                                Else
                                    tokenTime.errorinfo.code = 101
                                    tokenTime.errorinfo.message = "authentication failed"
                                    tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                                    tokenTime.success = False
                                    tokenTime.data = Nothing
                                    Dim Apptokeninvalid As DoctorTokenTime
                                    Apptokeninvalid = tokenTime
                                    Return Apptokeninvalid
                                End If


                            Else

                                tokenTime.errorinfo.code = 101
                                tokenTime.errorinfo.message = "authentication failed"
                                tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                                tokenTime.success = False
                                tokenTime.data = Nothing
                                Dim Apptokeninvalid As DoctorTokenTime
                                Apptokeninvalid = tokenTime
                                Return Apptokeninvalid

                            End If
                        Else
                            tokenTime.errorinfo.code = 101
                            tokenTime.errorinfo.message = "authentication failed"
                            tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                            tokenTime.success = False
                            tokenTime.data = Nothing
                            Dim ApptokenVerify As DoctorTokenTime
                            ApptokenVerify = tokenTime
                            Return ApptokenVerify
                        End If
                        Return tokenTime
                    End If

                End If
                Return tokenTime

            Catch ex As Exception
                ' Any exception, including date parse errors and failed lookups, is logged with
                ' the method name, message, request URL and source. It is then turned into code
                ' 500, with the exception text copied into errormessage and data set to Nothing.
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                tokenTime.errorinfo.code = 500
                tokenTime.errorinfo.message = "Internal server error"
                tokenTime.apiVersion = AssemblyInfo.GetVersionNumber()
                tokenTime.errormessage = ex.Message
                tokenTime.success = False
                tokenTime.data = Nothing
                Return tokenTime
            End Try

        End Function

    End Class

End Namespace
