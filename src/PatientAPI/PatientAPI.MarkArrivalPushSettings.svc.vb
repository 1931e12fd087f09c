Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.ServiceModel.Description
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Data.SqlTypes


Namespace PatientAPI

    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Handles a patient app's "mark arrival" call for a booked appointment. It checks the app
        ''' token, the user token and the user id in that order, then validates the request. It
        ''' resolves the member's patient number and confirms the feature is enabled for the app. If
        ''' a fee is due, it requires payment before saving a visit and flagging the appointment as
        ''' arrived. Each failure returns the same response object with a numeric code, a message
        ''' and success set to False.
        ''' </summary>
        Public Function AppointmentMarkArrival(appmarkreq As appointmentMarkRequest) As appointmentMarkArrivalDetails Implements IPatientAPI.AppointmentMarkArrival
            Dim appMarkArrive As New appointmentMarkArrivalDetails
            Dim appointment As New AppointmentDto
            Dim apiVersion As String
            ' Holds the result of the app-token check; the user token is only verified when this
            ' is True.
            Dim _Solid As Boolean = False
            Dim ds As New DataTable
            Dim objportaluser As New PortalUserBLL
            Dim objsetting As New SettingsBLL
            Dim objgen As New GenFunction
            Dim objHospital As New HospitalDto
            Dim objBLNAppt As New AppointmentBLL
            Dim dsUpdateSettings As DataTable
            Dim validuser As Boolean
            Dim dtGetuser As DataTable
            Dim objConsultlist As New consultationList
            ' Passed to SaveVisit so the saved visit records that it was created through this API
            ' rather than another entry point.
            Dim visitSource As String = "API"

            Try


                ' Only the early authentication failure uses this trimmed copy; every later branch
                ' calls GetVersionNumber again.
                apiVersion = AssemblyInfo.GetVersionNumber()
                apiVersion = apiVersion.ToString().Trim()
                ' Kept as a variable because the transaction log near the end serialises every
                ' header from this same request.
                Dim requestProperty = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty)
                ' The header indexer returns Nothing for an absent header; only the app token is
                ' normalised to an empty string below, so the user token and user id reach the
                ' verification calls as they arrived.
                Dim usertoken = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("userToken")
                Dim apptoken = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("app-token")
                Dim userid = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("UserId")
                Dim transactionId = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("transactionId")
                If IsNothing(apptoken) Then
                    apptoken = ""
                    apptoken = ""
                End If
                'Check application token
                If apptoken.Trim().Length <= 0 Then
                    appMarkArrive.errorinfo.code = 101
                    appMarkArrive.errorinfo.message = "Authentication Failed"
                    appMarkArrive.apiVersion = apiVersion
                    appMarkArrive.success = False
                    Return appMarkArrive
                End If

                'Verify User Credentials
                If (apptoken.Trim().Length > 0) Then

                    ' Authentication is layered: the app token must verify as an "AppToken", then
                    ' the user token as a "UserToken", then the user id and token must resolve to
                    ' at least one row. Any step failing gives code 101.
                    _Solid = New PortalUserBLL().VerifyAppToken(apptoken, "AppToken")
                    If _Solid Then
                        validuser = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If validuser = True Then
                            dtGetuser = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dtGetuser.Rows.Count > 0 Then
                                'Validate Request
                                If appmarkreq.hospitalCode = "" Or appmarkreq.doctorCode = "" Or appmarkreq.bookingId = "" Or appmarkreq.memberId = "" OrElse Not objportaluser.IsBookingOfUser(appmarkreq.bookingId, userid) Then

                                    appMarkArrive.errorinfo.code = 102
                                    appMarkArrive.errorinfo.message = "Invalid request"
                                    appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                    appMarkArrive.success = False
                                    Return appMarkArrive

                                End If
                                'Member has a Patient NO'
                                Dim dtpatno As DataTable = New PortalUserBLL().GetpatientID(userid, appmarkreq.memberId)
                                ' A member without a non-empty PT_NO gets code 111 instead of an
                                ' arrival. Every later lookup is keyed on this patient number.
                                If dtpatno.Rows.Count > 0 AndAlso Not String.IsNullOrEmpty(dtpatno.Rows(0)("PT_NO").ToString()) Then
                                    Dim patno As String = dtpatno.Rows(0)("PT_NO").ToString().Trim()


                                    'Retrieve the patient details
                                    Dim objCriteria As New Cylaza.Sysatro.CAS.Core.Criteria
                                    Dim objPatientBLL As New PatientBLL
                                    Dim patient As PatientDto
                                    objCriteria.Add("PtNo", "=", patno, "")

                                    ' Indexes the first match directly, so a patient number with
                                    ' no retrievable record throws and ends in the 500 response
                                    ' from the Catch block.
                                    patient = objPatientBLL.Retrieve(objCriteria)(0)
                                    Dim dsArrivalsetting As DataTable
                                    ' The arrival setting is read per app token, and its first row
                                    ' must exist. Only the value "Y" in msc_markarrival enables
                                    ' marking; any other value returns code 102 "Feature Not
                                    ' Available".
                                    dsArrivalsetting = New PortalUserBLL().Getarrival(apptoken)


                                    Dim Arrivalsetting As String = dsArrivalsetting.Rows(0)("msc_markarrival").ToString().Trim()
                                    'Arrival flag value
                                    If Arrivalsetting = "Y" Then
                                        Dim usercode As String
                                        Dim dsPortaluser As DataTable
                                        dsPortaluser = New UserProfileBLL().RetrieveAsDt()
                                        Dim dsgetUserCode As DataTable
                                        dsgetUserCode = New UserProfileBLL().Getusercode()
                                        ' The visit is attributed to the configured default portal
                                        ' user code taken from the first settings row, not to the
                                        ' calling user.
                                        usercode = dsgetUserCode.Rows(0)("psc_defportaluscode").ToString().Trim()

                                        Dim objVisit As New VisitDto()
                                        ' Visit time is the server's local clock at the moment of
                                        ' the call, not the appointment time.
                                        objVisit.VisitDate = DateTime.Now()
                                        objVisit.PatientNo = patno
                                        objVisit.DoctorCode = appmarkreq.doctorCode
                                        objVisit.HospitalCode = appmarkreq.hospitalCode
                                        objVisit.UserCode = usercode
                                        ' Val reads the leading numeric part of the booking id, so
                                        ' "123" gives 123. A non-numeric id gives 0.
                                        objVisit.App_BkSlno = Val(appmarkreq.bookingId)
                                        Dim dt As DataTable = New RegistrationBLL().GetPatientById(patno, "", "", "", "", "")
                                        ' The patient category is copied onto the visit only when
                                        ' the registration lookup finds the patient; otherwise
                                        ' rpc_Cacr keeps its default.
                                        If dt.Rows.Count > 0 Then
                                            objVisit.rpc_Cacr = dt.Rows(0)("PTC_TYPE")
                                        End If

                                        ' A fresh PatientDto is used for fee calculation with only
                                        ' MultiHospitalCode set. Its SchemeCode, read later for
                                        ' teleconsult fees, is whatever a new PatientDto holds.
                                        Dim objPatient As New PatientDto()

                                        objPatient.MultiHospitalCode = appmarkreq.hospitalCode
                                        Dim objAppFeeCalcDTO As New AppFeeCalcDTO()
                                        ' Fees are priced for today's date and the requested
                                        ' doctor, through the "PATIENTPORTAL" channel with mode
                                        ' "D".
                                        objAppFeeCalcDTO.RequiredDate = DateTime.Now()
                                        objAppFeeCalcDTO.Doctor = appmarkreq.doctorCode

                                        Dim ApptfeesList As New DataTable
                                        ApptfeesList = New AppointmentBLL().GetFeesForPatient(objPatient, objAppFeeCalcDTO, "PATIENTPORTAL", "D")

                                        Dim objdoctorSchDetils As New DoctorTokenTime
                                        ' Starts at zero, so a Nothing or empty fee table leaves
                                        ' sumFee at 0. The payment check below is then skipped and
                                        ' the visit is saved directly.
                                        objdoctorSchDetils.data.sumFee = 0
                                        If Not IsNothing(ApptfeesList) Then
                                            If ApptfeesList.Rows.Count > 0 Then
                                                ' Each row is classified by TYP: "RN" sets the
                                                ' registration fee, "CN" sets the consultation fee,
                                                ' and anything else sets the booking fee. A later
                                                ' row of the same type overwrites an earlier one.
                                                For FeeCnt As Integer = 0 To ApptfeesList.Rows.Count - 1
                                                    If ApptfeesList.Rows(FeeCnt)("TYP").ToString = "RN" Then
                                                        objdoctorSchDetils.data.regFee = ApptfeesList.Rows(FeeCnt)("FEE").ToString
                                                    ElseIf ApptfeesList.Rows(FeeCnt)("TYP").ToString = "CN" Then

                                                        ' FeesColumn must hold at least two comma-separated
                                                        ' values. Without a comma, vList(1) throws and the
                                                        ' request ends in the 500 response. Empty parts are
                                                        ' treated as 0.
                                                        Dim vList As String() = ApptfeesList.Rows(FeeCnt)("FeesColumn").split(",")
                                                        If vList(0) = "" Then
                                                            vList(0) = "0"
                                                        End If
                                                        If vList(1) = "" Then
                                                            vList(1) = "0"
                                                        End If
                                                        ' The mobile app settings are re-read for every
                                                        ' consultation row; only the first row's teleconsult
                                                        ' flag is consulted.
                                                        Dim dtSettings As DataTable = New PortalUserBLL().GetMobAppSettings("PatientApp")

                                                        Dim consultedcFee As Decimal
                                                        ' With teleconsultation enabled, the first row's
                                                        ' ConsultFee from the teleconsult table wins. With
                                                        ' no such row, or with the feature off, the discount
                                                        ' formula below is used.
                                                        If dtSettings.Rows(0)("MSC_TELECONSULTENABLED").ToString = "Y" Then
                                                            Dim dtTeleConsult As DataTable = Nothing
                                                            dtTeleConsult = New AppointmentBLL().GetTeleconsultFeesForPatient(objPatient.MultiHospitalCode, appmarkreq.doctorCode, objPatient.SchemeCode)

                                                            If Not IsNothing(dtTeleConsult) AndAlso dtTeleConsult.Rows.Count > 0 Then
                                                                consultedcFee = dtTeleConsult.Rows(0)("ConsultFee").ToString
                                                            Else
                                                                ' Division binds tighter than subtraction, so the
                                                                ' product of the two values over 100 is taken off
                                                                ' the fee. For example, FEE 500 with "10,50" gives
                                                                ' 500 - (10*50)/100 = 495.
                                                                consultedcFee = ApptfeesList.Rows(FeeCnt)("FEE") - (Convert.ToDecimal(vList(0)) * Convert.ToDecimal(vList(1))) / 100
                                                            End If
                                                        Else
                                                            consultedcFee = ApptfeesList.Rows(FeeCnt)("FEE") - (Convert.ToDecimal(vList(0)) * Convert.ToDecimal(vList(1))) / 100
                                                        End If

                                                        objdoctorSchDetils.data.consultFee = consultedcFee.ToString
                                                    Else

                                                        objdoctorSchDetils.data.bookingFee = ApptfeesList.Rows(FeeCnt)("FEE").ToString
                                                    End If
                                                Next


                                                ' The total is built from whichever of the three
                                                ' fees the loop assigned. Any fee type with no
                                                ' matching row contributes its default value.
                                                objdoctorSchDetils.data.sumFee = objdoctorSchDetils.data.regFee + objdoctorSchDetils.data.consultFee + objdoctorSchDetils.data.bookingFee
                                            Else
                                                ' This message stays on the local fee object and
                                                ' never reaches the response.
                                                objdoctorSchDetils.message = "Could not find any fee for the patient"
                                            End If
                                        End If

                                        ' payment done but not saved arrival
                                        Dim result As String
                                        ' Payment status is only checked when a positive total fee
                                        ' was found. Free appointments skip straight to saving the
                                        ' visit.
                                        If objdoctorSchDetils.data.sumFee > 0 Then
                                            result = New PortalUserBLL().ISPaidORNot(appmarkreq.bookingId, appmarkreq.hospitalCode, patno)
                                            ' A result of "N" and a Nothing result both count as
                                            ' unpaid and return code 502 without saving anything.
                                            ' Or evaluates both sides, and "N" = Nothing is False
                                            ' in VB, so the IsNothing test is what catches the
                                            ' Nothing case.
                                            If result = "N" Or IsNothing(result) Then
                                                appMarkArrive.errorinfo.code = 502
                                                appMarkArrive.errorinfo.message = "Payment not completed. Please contact the OP counter."
                                                appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                                appMarkArrive.success = False
                                                appMarkArrive.message = "Nohing"
                                                Return appMarkArrive
                                            Else
                                                ' A paid booking continues to the save; success is
                                                ' decided afterwards by the arrival-status update.
                                                appMarkArrive.success = False
                                            End If

                                        End If

                                        Dim objVisitbll As New VisitBLL
                                        ' The visit is saved before the appointment is flagged as
                                        ' arrived. If the update below returns False, the saved
                                        ' visit stays in place and the caller still gets code 502.
                                        objVisitbll.SaveVisit(objVisit, False, patient, Nothing, visitSource)
                                        appMarkArrive.message = "Visit success"
                                        Dim dtUpdatearrivalstatus As Boolean = New PortalUserBLL().UpdateAppointmentMarkArrival(appmarkreq.bookingId, appmarkreq.hospitalCode)
                                        If dtUpdatearrivalstatus = True Then

                                            appMarkArrive.success = True
                                            ' A successful response carries no errorinfo object,
                                            ' which is why the Catch block recreates it before
                                            ' writing the 500 code.
                                            appMarkArrive.errorinfo = Nothing
                                            appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                            appMarkArrive.message = "Arrival marked successfully."

                                        Else
                                            appMarkArrive.errorinfo.code = 502
                                            appMarkArrive.errorinfo.message = "Failed to save arrival status"
                                            appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                            appMarkArrive.success = False
                                            Return appMarkArrive
                                        End If

                                    Else
                                        appMarkArrive.errorinfo.code = 102
                                        appMarkArrive.errorinfo.message = "Feature Not Available"
                                        appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                        appMarkArrive.success = False
                                        Return appMarkArrive
                                    End If

                                Else
                                    appMarkArrive.errorinfo.code = 111
                                    appMarkArrive.errorinfo.message = "This feature will be only available from your next visit"
                                    appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                    appMarkArrive.success = False
                                    Return appMarkArrive

                                End If




                            Else
                                ' This branch does not return, so a user id that fails to resolve
                                ' falls through to the transaction log and returns the 101
                                ' response from there.
                                appMarkArrive.errorinfo.code = 101
                                appMarkArrive.errorinfo.message = "Authentication Failed"
                                appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                                appMarkArrive.success = False
                                appMarkArrive.message = ""

                            End If


                            ' Only two outcomes reach this log: a successful arrival, and a failed
                            ' user-id lookup. Every other branch returns earlier without writing
                            ' an entry.
                            Dim objtransaction = New MobappTransactionLog()
                            objtransaction.APINAME = "AppointmentMarkArrival"
                            objtransaction.MH_CODE = appmarkreq.hospitalCode
                            objtransaction.DO_CODE = appmarkreq.doctorCode
                            objtransaction.DESCRIPTION = "/v1/booking/mark_arrival"


                            ' Copies every request header into a dictionary for the log. userToken
                            ' and app-token are matched case-insensitively and their values are
                            ' replaced with "***", so token values are not written to the log.
                            Dim ss As Dictionary(Of String, String) = (From key In requestProperty.Headers.AllKeys Select key).ToDictionary(Function(x) x, Function(y) If(String.Equals(y, "userToken", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(y, "app-token", StringComparison.OrdinalIgnoreCase), "***", requestProperty.Headers(y)))
                            Dim Jsonheader As String
                            Jsonheader = JsonConvert.SerializeObject(ss)
                            objtransaction.headerData = Jsonheader

                            MobileapptransactioLog(objtransaction)
                            Return appMarkArrive
                        Else

                            ' A valid app token with an invalid user token falls through to the
                            ' final Return without writing a transaction log entry.
                            appMarkArrive.errorinfo.code = 101
                            appMarkArrive.errorinfo.message = "Authentication Failed"
                            appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                            appMarkArrive.success = False


                        End If
                    Else
                        appMarkArrive.errorinfo.code = 101
                        appMarkArrive.errorinfo.message = "Authentication Failed"
                        appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                        appMarkArrive.success = False
                    End If
                End If

                Return appMarkArrive

            Catch ex As Exception
                ' The log line combines the method name, the exception message, the request's raw
                ' URL and the exception source, so a failure can be traced back to the endpoint
                ' that raised it.
                objgen.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo may already be Nothing if the success path cleared it before the
                ' exception, so a fresh ErrorInfo is created before the 500 code is set.
                If appMarkArrive.errorinfo Is Nothing Then appMarkArrive.errorinfo = New ErrorInfo
                appMarkArrive.errorinfo.code = 500
                appMarkArrive.errorinfo.message = "Internal Server Error"
                appMarkArrive.apiVersion = AssemblyInfo.GetVersionNumber()
                appMarkArrive.success = False
                Return appMarkArrive

            End Try

        End Function

        ''' <summary>
        ''' Registers or refreshes the push-notification details for one of the user's devices. It
        ''' uses the same three-step token and user-id check, then requires a device id plus
        ''' clientType and clientOSVersionCode headers. An existing entry for this user, device and
        ''' client type is updated; otherwise a new one is inserted.
        ''' </summary>
        Public Function PushNotificationRegistration(pushrequest As pushnotificationRegistrationrequest) As pushnotificationRegistration Implements IPatientAPI.PushNotificationRegistration
            Dim pushregistration As New pushnotificationRegistration()
            Dim _Solid As Boolean = False
            Try
                Dim apptoken As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("app-token")
                Dim userid As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("UserId")
                Dim usertoken As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("userToken")
                ' The client type and OS version come from request headers rather than the request
                ' body, and both are required below.
                Dim clientType As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("clientType")
                Dim clientOSVersionCode As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("clientOSVersionCode")
                Dim dtGetuser As DataTable
                Dim validuser As Boolean

                If IsNothing(apptoken) Then
                    apptoken = ""

                End If
                'Check application token
                If apptoken.Trim().Length <= 0 Then
                    pushregistration.errorinfo.code = 101
                    pushregistration.errorinfo.message = "Authentication Failed"
                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                    pushregistration.success = False
                    Return pushregistration

                End If

                'Verify User Credentials
                If apptoken.Trim().Length > 0 Then
                    'verfiy user token and application token
                    _Solid = New PortalUserBLL().VerifyAppToken(apptoken, "AppToken")
                    If _Solid Then

                        validuser = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If validuser = True Then

                            dtGetuser = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dtGetuser.Rows.Count > 0 Then


                                'Validate Request
                                If pushrequest.deviceId = "" Then
                                    pushregistration.errorinfo.code = 102
                                    pushregistration.errorinfo.message = "Invalid Request"
                                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                                    pushregistration.success = False
                                    pushregistration.message = Nothing
                                    Return pushregistration
                                End If
                                If clientOSVersionCode = "" Then
                                    pushregistration.errorinfo.code = 102
                                    pushregistration.errorinfo.message = "Invalid Request"
                                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                                    pushregistration.success = False
                                    pushregistration.message = Nothing
                                    Return pushregistration
                                End If

                                If clientType = "" Then
                                    pushregistration.errorinfo.code = 102
                                    pushregistration.errorinfo.message = "Invalid Request"
                                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                                    pushregistration.success = False
                                    pushregistration.message = Nothing
                                    Return pushregistration
                                End If

                                ' Looks up an existing registration by user id, device id and
                                ' client type. The same device registered under a different client
                                ' type is treated as a separate entry.
                                Dim dt As DataTable = New PortalUserBLL().GetpushDetails(userid, pushrequest.deviceId, clientType)

                                If dt.Rows.Count > 0 Then

                                    ' Updates the existing entry with the current FCM id and OS
                                    ' version. The FCM id is not validated and is stored as given.
                                    Dim userdeviceid As DataTable = New PortalUserBLL().UpdatepushDetails(userid, pushrequest.deviceId, pushrequest.fcmId, clientType, clientOSVersionCode)
                                    pushregistration.success = True
                                    pushregistration.errorinfo = Nothing
                                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                                    pushregistration.message = "Device Id updated successfully"
                                Else

                                    ' No entry matched the key, so a new one is inserted with the
                                    ' same fields the update path writes.
                                    Dim userdeviceid As DataTable = New PortalUserBLL().InsertpushDetails(userid, pushrequest.deviceId, pushrequest.fcmId, clientType, clientOSVersionCode)
                                    pushregistration.success = True
                                    pushregistration.errorinfo = Nothing
                                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                                    pushregistration.message = "Device Id saved successfully"
                                End If

                            Else
                                ' Unlike the neighbouring branches, this one does not return here;
                                ' it falls through to the final Return with the same 101 response.
                                pushregistration.errorinfo.code = 101
                                pushregistration.errorinfo.message = "Authentication Failed"
                                pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                                pushregistration.success = False
                                pushregistration.message = Nothing

                            End If
                        Else
                            pushregistration.errorinfo.code = 101
                            pushregistration.errorinfo.message = "Authentication Failed"
                            pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                            pushregistration.success = False
                            pushregistration.message = Nothing
                            Return pushregistration

                        End If
                    Else
                        pushregistration.errorinfo.code = 101
                        pushregistration.errorinfo.message = "Authentication Failed"
                        pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                        pushregistration.success = False
                        pushregistration.message = Nothing
                        Return pushregistration

                    End If
                Else
                    pushregistration.errorinfo.code = 101
                    pushregistration.errorinfo.message = "Authentication Failed"
                    pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                    pushregistration.success = False
                    pushregistration.message = Nothing
                    Return pushregistration

                End If

                Return pushregistration

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' When errorinfo was cleared on the success path, a new response's errorinfo is
                ' borrowed so the 500 code can be written.
                If pushregistration.errorinfo Is Nothing Then pushregistration.errorinfo = New pushnotificationRegistration().errorinfo
                pushregistration.errorinfo.code = 500
                pushregistration.errorinfo.message = "Internal Server Error"
                pushregistration.apiVersion = AssemblyInfo.GetVersionNumber()
                pushregistration.success = False
                pushregistration.message = Nothing
                Return pushregistration

            End Try

        End Function

        ''' <summary>
        ''' Returns the caller's two notification preferences as booleans. It first passes the same
        ''' app-token, user-token and user-id checks used by the other endpoints.
        ''' </summary>
        Public Function getUserSetting() As getUserSettings Implements IPatientAPI.getUserSetting
            Dim getsettingList As New getUserSettingList
            Dim _Solid As Boolean = False
            Dim dsUpdateSettings As DataTable

            Dim objgetUserSetting As New getUserSettings()
            Dim dtGetuser As DataTable
            Dim validuser As Boolean
            Dim dtAppSetings As DataTable

            Try
                Dim usertoken = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("userToken")
                Dim apptoken = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("app-token")
                Dim userid = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("UserId")
                Dim clientType As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("clientType")
                Dim clientOSVersionCode As String = DirectCast((OperationContext.Current.IncomingMessageProperties("httpRequest")), HttpRequestMessageProperty).Headers("clientOSVersionCode")
                ' Only the app token is normalised; the user token and user id are passed to the
                ' verification calls as received, including Nothing.
                If IsNothing(apptoken) Then
                    apptoken = ""


                End If
                'Check application token
                If apptoken.Trim().Length <= 0 Then
                    objgetUserSetting.errorinfo.code = 101
                    objgetUserSetting.errorinfo.message = "Authentication Failed"
                    objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber()
                    objgetUserSetting.success = False
                    Return objgetUserSetting

                End If
                'Verify User Credentials
                If (apptoken.Trim().Length > 0) Then
                    _Solid = New PortalUserBLL().VerifyAppToken(apptoken, "AppToken")
                    If _Solid = True Then
                        validuser = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If validuser = True Then
                            dtGetuser = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dtGetuser.Rows.Count > 0 Then

                                ' Preferences are read per user id. A user with no settings row
                                ' gets code 103 rather than default values.
                                Dim dtsetting As DataTable = New PortalUserBLL().getusersettingDetails(userid)

                                If dtsetting.Rows.Count > 0 Then

                                    objgetUserSetting.success = True
                                    objgetUserSetting.errorinfo = Nothing
                                    objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber
                                    objgetUserSetting.message = Nothing
                                    ' Only the first settings row is read; any further rows for
                                    ' the same user are ignored.
                                    Dim usernotify As String = dtsetting.Rows(0)("puc_usernotify").ToString()
                                    Dim membernotify As String = dtsetting.Rows(0)("puc_membernotify").ToString()

                                    ' Only the exact value "Y" turns a preference on. "N",
                                    ' lower-case "y", an empty value or a database null all map to
                                    ' False.
                                    If usernotify = "Y" Then
                                        objgetUserSetting.data.userNotification = True
                                    Else
                                        objgetUserSetting.data.userNotification = False
                                    End If
                                    If membernotify = "Y" Then
                                        objgetUserSetting.data.memberNotification = True
                                    Else
                                        objgetUserSetting.data.memberNotification = False
                                    End If

                                Else
                                    objgetUserSetting.errorinfo.code = 103
                                    objgetUserSetting.errorinfo.message = "Invalid Request"
                                    objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber
                                    objgetUserSetting.success = False
                                    objgetUserSetting.message = Nothing
                                End If


                            Else
                                ' Every authentication failure in this method falls through to the
                                ' single Return below instead of returning at once, and the
                                ' response is the same 101 each time.
                                objgetUserSetting.errorinfo.code = 101
                                objgetUserSetting.errorinfo.message = "Authentication Failed"
                                objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber()
                                objgetUserSetting.success = False
                                objgetUserSetting.message = Nothing
                            End If
                        Else
                            objgetUserSetting.errorinfo.code = 101
                            objgetUserSetting.errorinfo.message = "Authentication Failed"
                            objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber()
                            objgetUserSetting.success = False
                            objgetUserSetting.message = Nothing
                        End If
                    Else
                        objgetUserSetting.errorinfo.code = 101
                        objgetUserSetting.errorinfo.message = "Authentication Failed"
                        objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber()
                        objgetUserSetting.success = False
                        objgetUserSetting.message = Nothing

                    End If
                Else
                    objgetUserSetting.errorinfo.code = 101
                    objgetUserSetting.errorinfo.message = "Authentication Failed"
                    objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber()
                    objgetUserSetting.success = False
                    objgetUserSetting.message = Nothing
                End If
                Return objgetUserSetting

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")

                ' Mirrors the other endpoints: errorinfo was set to Nothing on success, so a fresh
                ' instance is taken from a new response before the 500 details are written.
                If objgetUserSetting.errorinfo Is Nothing Then objgetUserSetting.errorinfo = New getUserSettings().errorinfo
                objgetUserSetting.errorinfo.code = 500
                objgetUserSetting.errorinfo.message = "Internal Server Error"
                objgetUserSetting.apiVersion = AssemblyInfo.GetVersionNumber()
                objgetUserSetting.success = False
                objgetUserSetting.message = Nothing
                Return objgetUserSetting
            End Try
        End Function

    End Class
End Namespace
