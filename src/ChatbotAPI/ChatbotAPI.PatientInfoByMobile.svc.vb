' Serves a chatbot-facing WCF service by building JSON-ready response objects from hospital data.
' GetConfirmedAppointmentDetails reads the hospital's appointment mode, loads the booking row, and
' adds the patient record and doctor profile to assemble an appointment confirmation.
' GetPatientInfoByMobNo checks the app-token and userToken request headers through
' AuthenticateUser and then returns every patient row found for a mobile number. Both methods
' report the assembly version as apiVersion. The lookup method signals outcomes with error codes
' 101 (authentication), 102 (no patient) and 500 (exception).
#Region "Imports"
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.ServiceModel.Activation
Imports System.IO.File
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports Newtonsoft.Json
Imports DotNetIntegrationKit
Imports Paytm
Imports MCPG.CCA.Util
Imports System.Data
#End Region

Namespace ChatbotAPI
    Partial Public Class ChatbotAPI
        Implements IChatbotAPI

#Region "Appointment"
        ''' <summary>
        ''' Builds the confirmation from the first row of the booking lookup for BookingSlno and
        ''' HospitalCode. The fee parameters are copied into the result unchanged, and Amount
        ''' becomes sumFee as given, so the caller must supply values that already agree with each
        ''' other.
        ''' </summary>
        Private Function GetConfirmedAppointmentDetails(ByVal TimeSlot As String, ByVal patientId As String, ByVal BookingSlno As String, ByVal DoctorCode As String, ByVal HospitalCode As String, ByVal Amount As String,
                                                        ByVal TransactionID As String, ByVal ResponseString As String, ByVal Status As String, Optional PatientMobile As String = "", Optional PatientEmail As String = "", Optional CallFrom As String = "",
                                                        Optional RegistrationFee As Double = 0, Optional ConsutltationFee As Double = 0, Optional BookingFee As Double = 0) As AppointmentConfirm
            Dim HospitaSettingsDto As New HospitalSettingsDto()
            Dim _settingsBLL As SettingsBLL
            Dim AppConfirm As New AppointmentConfirm
            Dim dt As System.Data.DataTable
            Dim dt1 As DataTable
            Dim SessionCode As String = ""
            Dim SessionName As String = ""
            Dim WebImagePath As String

            _settingsBLL = New SettingsBLL()
            ' The hospital settings decide which lookup flag is used and supply WebImagePath.
            HospitaSettingsDto = _settingsBLL.GetHospitalSettingsForApi()
            ' ByTime bookings are fetched with the flag "T" and BySession bookings with "S". The
            ' flag selects how GetAppointmentInfo reads the booking.
            If HospitaSettingsDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.ByTime Then
                dt = New AppointmentBLL().GetAppointmentInfo(BookingSlno, HospitalCode.Trim, "", "T")
            ElseIf HospitaSettingsDto.AppointmentMode = HospitalSettingsDto.AppointmentModes.BySession Then
                dt = New AppointmentBLL().GetAppointmentInfo(BookingSlno, HospitalCode.Trim, "", "S")
            End If

            Dim PatientDto As New PatientDto
            Dim PatBLL As New PatientBLL
            Dim fields As New Criteria
            Dim AppFeeCalcDTO As New AppFeeCalcDTO
            ' A DBNull patient number becomes an empty-string criterion. Only the first element of
            ' the Retrieve result is used.
            fields.Add("PtNo", "=", If(Not IsDBNull(dt.Rows(0)("ApBk_PtNo")), dt.Rows(0)("ApBk_PtNo"), ""), "")
            PatientDto = PatBLL.Retrieve(fields)(0)

            ' A missing patient is replaced by a blank DTO, so the MultiHospitalCode assignment
            ' below still has an object to write to.
            If IsNothing(PatientDto) Then
                PatientDto = New PatientDto
            End If
            PatientDto.MultiHospitalCode = HospitalCode
            ' RequiredDate keeps the booking's appointment date, which is later formatted as
            ' yyyy-MM-dd for appointmentDate.
            AppFeeCalcDTO.RequiredDate = If(Not IsDBNull(dt.Rows(0)("ApBk_AppDate")), dt.Rows(0)("ApBk_AppDate"), "")
            AppFeeCalcDTO.Doctor = If(Not IsDBNull(dt.Rows(0)("ApBk_DoctorCode")), dt.Rows(0)("ApBk_DoctorCode"), "")
            SessionCode = If(Not IsDBNull(dt.Rows(0)("ApBk_SessionCode")), dt.Rows(0)("ApBk_SessionCode"), "")
            SessionName = If(Not IsDBNull(dt.Rows(0)("CSC_DESC")), dt.Rows(0)("CSC_DESC"), "")
            WebImagePath = HospitaSettingsDto.WebImagePath

            ' The doctor profile is looked up by the DoctorCode parameter, not by the doctor code
            ' read from the booking row.
            dt1 = (New PortalUserBLL).GetDoctorProfileForAPI(HospitalCode, DoctorCode)
            AppConfirm.success = True
            AppConfirm.apiVersion = AssemblyInfo.GetVersionNumber
            AppConfirm.message = "Appointment booked successfully."
            AppConfirm.data.sessionCode = SessionCode
            AppConfirm.data.session = SessionName
            AppConfirm.data.tokenNo = If(Not IsDBNull(dt.Rows(0)("ApBk_AppToken")), dt.Rows(0)("ApBk_AppToken"), "")
            AppConfirm.data.timeSlot = TimeSlot
            AppConfirm.data.appointmentDate = AppFeeCalcDTO.RequiredDate.ToString("yyyy-MM-dd")
            AppConfirm.data.patientId = patientId
            AppConfirm.data.patientName = If(Not IsDBNull(dt.Rows(0)("ApBk_PtName")), dt.Rows(0)("ApBk_PtName"), "")
            AppConfirm.data.bookingId = BookingSlno
            ' The display id joins the booking number and token with a hyphen. For example,
            ' booking 1050 with token 7 gives "1050-7", and a DBNull token gives "1050-".
            AppConfirm.data.bookingDisplayId = BookingSlno & "-" & If(Not IsDBNull(dt.Rows(0)("ApBk_AppToken")), dt.Rows(0)("ApBk_AppToken"), "")
            AppConfirm.data.consultFee = ConsutltationFee
            AppConfirm.data.bookingFee = BookingFee
            AppConfirm.data.regFee = RegistrationFee
            AppConfirm.data.sumFee = Amount

            ' Appending "" turns a DBNull flag into an empty string before Trim. Only an exact "Y"
            ' enables teleconsult, so "y" or "N" both give False.
            If (dt.Rows(0)("ADC_TELECONSULT") & "").Trim = "Y" Then
                AppConfirm.data.teleConsult = True
                ' The teleconsult URL and provider come from configuration keys rather than from
                ' the booking row.
                AppConfirm.data.teleConsultUrl = _genFun.GetConfiguration("TeleConsulMobiletUrl")
                AppConfirm.data.teleConsultProvider = _genFun.GetConfiguration("TeleConsultApp")
                AppConfirm.data.teleConsultId = (dt.Rows(0)("ADC_TELECONSULTID") & "").Trim
            Else
                AppConfirm.data.teleConsult = False
            End If

            ' Each row overwrites the same doctorDetails object, so when several profile rows come
            ' back, the last row's values are the ones returned.
            If Not IsNothing(dt1) AndAlso dt1.Rows.Count > 0 Then
                For i As Integer = 0 To dt1.Rows.Count - 1
                    Dim recent As New RecentDoctorList
                    AppConfirm.data.doctorDetails.departmentCode = (dt1.Rows(i)("dp_code") & "").Trim
                    AppConfirm.data.doctorDetails.departmentName = (dt1.Rows(i)("dpc_desc") & "").Trim
                    AppConfirm.data.doctorDetails.doctorCode = (dt1.Rows(i)("do_code") & "").Trim
                    AppConfirm.data.doctorDetails.doctorName = (dt1.Rows(i)("doc_name") & "").Trim
                    AppConfirm.data.doctorDetails.doctorShortName = (dt1.Rows(i)("doc_alias") & "").Trim
                    AppConfirm.data.doctorDetails.description = (dt1.Rows(i)("doc_qual") & "").Trim
                    AppConfirm.data.doctorDetails.hospitalCode = (dt1.Rows(i)("hospitalCode") & "").Trim
                    AppConfirm.data.doctorDetails.hospitalName = (dt1.Rows(i)("hospitalName") & "").Trim
                    AppConfirm.data.doctorDetails.hospitalAddress = (dt1.Rows(i)("hospitalAddress") & "").Trim
                    ' Rating and review count are passed through as trimmed strings, and a DBNull
                    ' value becomes an empty string.
                    AppConfirm.data.doctorDetails.rating = (dt1.Rows(i)("don_avgreview") & "").Trim
                    AppConfirm.data.doctorDetails.reviewCount = (dt1.Rows(i)("don_reviewtotcount") & "").Trim
                    ' When the image path is DBNull, both picture URLs are blanked. Otherwise they
                    ' keep whatever values doctorDetails already holds.
                    If Not IsDBNull(dt1.Rows(i)("doC_IMAGEPATH")) Then
                    Else
                        AppConfirm.data.doctorDetails.dpThumbUrl = ""
                        AppConfirm.data.doctorDetails.dpUrl = ""
                    End If

                    ' The hospital's location and icon values are copied as trimmed strings, with
                    ' no numeric parsing.
                    AppConfirm.data.doctorDetails.hospitalLatitude = (dt1.Rows(i)("mhc_latitude") & "").Trim
                    AppConfirm.data.doctorDetails.hospitalLongitude = (dt1.Rows(i)("mhc_longitude") & "").Trim
                    AppConfirm.data.doctorDetails.hospitalRadius = (dt1.Rows(i)("mhc_radius") & "").Trim
                    AppConfirm.data.doctorDetails.hospitalIconUrl = (dt1.Rows(i)("MHC_IMagepath") & "").trim
                Next
            End If
            ' The caller receives the same object whether or not any doctor profile row was found;
            ' without one, doctorDetails stays at its defaults.
            Return AppConfirm

        End Function

#End Region

#Region "Medisource"
        ''' <summary>
        ''' The method requires a non-blank app-token header and an AuthenticateUser result of
        ''' exactly 1. The mobile number must be non-empty. The outcome is one of four: auth failure
        ''' (101), no match (102), a list of patients, or an exception (500).
        ''' </summary>
        Public Function GetPatientInfoByMobNo(mobilePatientIdRequest As MobilePatientIdRequest) As MobilePatientIdResponse Implements IChatbotAPI.GetPatientInfoByMobNo
            Dim mobilePatientIdResponse As New MobilePatientIdResponse
            Dim intAnonymous As Integer = 0
            Dim paramCount As Integer = 0
            Dim patientInfoList As New List(Of PatientInfo)
            Dim hospitalSettings As New HospitalSettingsDto()
            Try
                ' Both tokens are read from the raw HTTP request headers of the current WCF
                ' operation. A header that is absent comes back as Nothing.
                Dim strAppToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim strUserToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                ' A missing app-token is normalised to "" so that the Trim call below cannot fail
                ' on Nothing.
                If IsNothing(strAppToken) Then
                    strAppToken = ""
                End If
                If strAppToken.Trim.Length <= 0 Then
                    mobilePatientIdResponse.errorinfo.code = 101
                    mobilePatientIdResponse.errorinfo.message = "Authentication Failed"
                    mobilePatientIdResponse.apiVersion = AssemblyInfo.GetVersionNumber
                    mobilePatientIdResponse.success = False
                    mobilePatientIdResponse.data = Nothing
                    Return mobilePatientIdResponse
                Else
                    If strAppToken.Trim.Length >= 0 Then
                        ' The user token is passed along as read, even when absent. Any result
                        ' other than 1 falls through to the 101 authentication failure.
                        intAnonymous = (New LabResultBLL()).AuthenticateUser(strUserToken, strAppToken)
                        If intAnonymous = 1 Then
                            ' paramCount counts the search values supplied. Only mobileNo is
                            ' counted, so a count of 1 or more simply means a mobile number was
                            ' given.
                            If mobilePatientIdRequest.mobileNo IsNot Nothing AndAlso mobilePatientIdRequest.mobileNo.Length <> 0 Then
                                paramCount = paramCount + 1
                            End If
                            If paramCount >= 1 Then
                                ' The lookup can return Nothing, an empty table, or matching rows.
                                ' Nothing and an empty table produce the same 102 response.
                                Dim dt As DataTable = (New PatientBLL).getPatientInfoByMobileNumber(mobilePatientIdRequest.mobileNo)
                                If dt Is Nothing Then
                                    mobilePatientIdResponse.errorinfo.code = 102
                                    mobilePatientIdResponse.errorinfo.message = "No Patient found"
                                    mobilePatientIdResponse.success = False
                                    mobilePatientIdResponse.data = Nothing
                                    mobilePatientIdResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                    Return mobilePatientIdResponse
                                ElseIf dt.Rows.Count > 0 Then
                                    mobilePatientIdResponse.success = True
                                    mobilePatientIdResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                    mobilePatientIdResponse.errorinfo.message = Nothing
                                    ' One PatientInfo is produced per row, in the order the table
                                    ' returns them, so several patients sharing a number are all
                                    ' listed.
                                    For i As Integer = 0 To dt.Rows.Count - 1
                                        Dim patientInfo As New PatientInfo
                                        ' ToString already converts a DBNull column to "", so the
                                        ' IIf always yields that string. A null name therefore
                                        ' arrives as an empty string, not as null.
                                        patientInfo.patientName = IIf(IsDBNull(dt.Rows(i)("PTC_PTNAME").ToString()), "", dt.Rows(i)("PTC_PTNAME").ToString())
                                        patientInfo.gender = IIf(IsDBNull(dt.Rows(i)("PTC_SEX").ToString()), "", dt.Rows(i)("PTC_SEX").ToString())
                                        patientInfo.patientId = IIf(IsDBNull(dt.Rows(i)("PT_NO").ToString()), "", dt.Rows(i)("PT_NO").ToString())
                                        patientInfo.address = IIf(IsDBNull(dt.Rows(i)("ADDRESS").ToString()), "", dt.Rows(i)("ADDRESS").ToString())
                                        patientInfo.phone = IIf(IsDBNull(dt.Rows(i)("PTC_LOPHONE").ToString()), "", dt.Rows(i)("PTC_LOPHONE").ToString())
                                        patientInfo.mobile = IIf(IsDBNull(dt.Rows(i)("PTC_MOBILE").ToString()), "", dt.Rows(i)("PTC_MOBILE").ToString())
                                        ' dob and age are passed on in whatever string form the
                                        ' lookup produces; no date formatting is applied here.
                                        patientInfo.dob = IIf(IsDBNull(dt.Rows(i)("DOB").ToString()), "", dt.Rows(i)("DOB").ToString())
                                        patientInfo.age = IIf(IsDBNull(dt.Rows(i)("AGE").ToString()), "", dt.Rows(i)("AGE").ToString())
                                        patientInfo.salutation = IIf(IsDBNull(dt.Rows(i)("SALUTATION").ToString()), "", dt.Rows(i)("SALUTATION").ToString())
                                        patientInfoList.Add(patientInfo)
                                    Next
                                    ' On success errorinfo is cleared, so the response carries
                                    ' data and no error object.
                                    mobilePatientIdResponse.data = patientInfoList
                                    mobilePatientIdResponse.errorinfo = Nothing
                                Else
                                    mobilePatientIdResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                    mobilePatientIdResponse.errorinfo.code = 102
                                    mobilePatientIdResponse.errorinfo.message = "No Patient found"
                                    mobilePatientIdResponse.success = False
                                    mobilePatientIdResponse.data = Nothing
                                End If
                            Else
                                ' Reached when no mobile number was supplied; it is reported as
                                ' "No Patient found" rather than as a request error.
                                mobilePatientIdResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                mobilePatientIdResponse.errorinfo.code = 102
                                mobilePatientIdResponse.errorinfo.message = "No Patient found"
                                mobilePatientIdResponse.success = False
                                mobilePatientIdResponse.data = Nothing

                            End If


                        Else
                            ' This branch covers tokens that were present but rejected by
                            ' AuthenticateUser.
                            mobilePatientIdResponse.errorinfo.code = 101
                            mobilePatientIdResponse.errorinfo.message = "Authentication Failed"
                            mobilePatientIdResponse.success = False
                            mobilePatientIdResponse.data = Nothing
                        End If
                    End If
                End If
                ' Every non-exception path except the two early returns ends here with the fields
                ' its branch set.
                Return mobilePatientIdResponse ' success response
            Catch ex As Exception
                ' errorinfo may have been cleared by the success path, so a fresh default instance
                ' is borrowed from a new response before its fields are written.
                If mobilePatientIdResponse.errorinfo Is Nothing Then mobilePatientIdResponse.errorinfo = New MobilePatientIdResponse().errorinfo
                ' Any exception, whether from header access, authentication or the data lookup, is
                ' reported uniformly as code 500 without its details.
                mobilePatientIdResponse.errorinfo.code = 500 'internal server error
                mobilePatientIdResponse.errorinfo.message = "Internal Server Error"
                mobilePatientIdResponse.apiVersion = AssemblyInfo.GetVersionNumber
                mobilePatientIdResponse.success = False
                mobilePatientIdResponse.data = Nothing
                Return mobilePatientIdResponse
            End Try
        End Function
#End Region

    End Class
End Namespace
