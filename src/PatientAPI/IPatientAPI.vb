' Declares the REST surface of a patient-facing WCF web service, binding each operation to an HTTP
' path under /v1 and returning JSON from every one. The WebHttp dispatcher matches an incoming
' request's path and verb against each UriTemplate and deserializes the body into the operation's
' single parameter, or into named members for wrapped operations. It then calls the implementing
' class and serializes the return value as the response body. The contract holds no state, but
' many request and response types are shared between operations, so changing one of them alters
' the wire format of every endpoint that uses it.
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Core

Namespace PatientAPI
    ''' <summary>
    ''' ServiceContract exposes the interface to WCF; only members marked OperationContract become
    ''' callable endpoints, so an added method without that attribute would not be reachable even if
    ''' implemented.
    ''' </summary>
    <ServiceContract()>
    Public Interface IPatientAPI
        ''' <summary>
        ''' WebInvoke with no Method argument defaults to POST, so this and every other operation
        ''' that omits Method accepts only POST at its path; a GET to my_profile is rejected. With
        ''' no parameter, no part of the request body is bound to the call.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/my_profile")>
        Function GetUserProfile() As userprofile

        ''' <summary>
        ''' Bare body style means the top-level JSON object is deserialized straight into
        ''' SignupRequest, not nested under a key named after the parameter. Bare also allows only
        ''' one body parameter. The same type is the body of check_signup_data, so both endpoints
        ''' share one payload shape.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/signup")>
        Function UserSignUp(signUpRequest As SignupRequest) As signupdto

        ''' <summary>
        ''' Because the return type is a List, the Bare response is a top-level JSON array rather
        ''' than an object, so an empty result serializes as [].
        ''' </summary>
        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/ValidateUser")>
        Function ValidateUser(userValidate As UserValidate) As List(Of UserProfileDto)

        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/auth/app_settings")>
        Function GetAppSettings() As AppSettingsInfo

        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/signup_info")>
        Function GetSalutationList() As Salutation

        ''' <summary>
        ''' WrappedRequest wraps only the request: the body must be an object whose member is named
        ''' after the parameter, e.g. {"userName":"abc"}, while UserNameAvailability comes back
        ''' unwrapped. Renaming the parameter changes the JSON key clients must send.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.WrappedRequest, UriTemplate:="/v1/user/check_user_name")>
        Function CheckUserNameAvailability(userName As String) As UserNameAvailability

        ''' <summary>
        ''' Login has no Method argument, so it takes POST; the path has no template variables, so
        ''' the credentials are read only from the body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/auth/login")>
        Function Login(loginRequest As LoginRequest) As logindto

        <OperationContract()>
        <WebInvoke(RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/hospital_list")>
        Function GetHospitalList(HospitalListRequest As HospitalListRequest) As Hospital

        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/department_list")>
        Function GetDepartmentList(DepartmentListRequest As DepartmentListRequest) As Department


        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/doctor_list")>
        Function GetDoctorList(DoctorListRequest As DoctorListRequest) As Doctor

        ''' <summary>
        ''' Wrapped like check_user_name, so the body is {"hospitalCode":"H01"}; a bare JSON string
        ''' would not bind to hospitalCode.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.WrappedRequest, UriTemplate:="/v1/booking/set_default_hospital")>
        Function SetDefaultHospital(hospitalCode As String) As DefaultHospital


        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/check_mrd")>
        Function GetMRDNumberDetails(mrdRequest As MRDRequest) As MRDdto

        ''' <summary>
        ''' WrappedRequest with no parameters leaves the wrapper with no members to fill, so nothing
        ''' in any request body reaches SetDeleteUser, and any input it uses comes from outside the
        ''' body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.WrappedRequest, UriTemplate:="/v1/deleteUserId")>
        Function SetDeleteUser() As DeleteUser

        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/logout")>
        Function Logout(logoutreq As logoutRequest) As logoutdto

        ''' <summary>
        ''' RecentDoctorList declares a JSON RequestFormat but takes no parameter, so no body
        ''' content is bound.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/recent_doctor_list")>
        Function RecentDoctorList() As RecentDoctor

        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/search")>
        Function Search(searchList As SearchListAll) As SearchAll

        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/doctor/profile")>
        Function GetDoctorProfile(doctorProfileRequest As DoctorProfileRequest) As DoctorProfile

        ''' <summary>
        ''' GetOtpType is also the body for get_otp_member and verify_member, so one type carries
        ''' the fields for requesting an OTP and for verifying a member; a change to it affects all
        ''' three endpoints.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/auth/get_otp")>
        Function Getotp(getOtpType As GetOtpType) As OtpSend

        ''' <summary>
        ''' Unlike member verification, which reuses GetOtpType, verify_otp has its own request
        ''' type, so the two verification endpoints can diverge in shape.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/auth/verify_otp")>
        Function VerifyOtp(verifyOtpRequest As VerifyOtpRequest) As VerifyOtpResponse

        ''' <summary>
        ''' Parameterless and wrapped like deleteUserId, so the body has nothing to bind and only
        ''' the response carries data.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.WrappedRequest, UriTemplate:="/v1/GetOtp")>
        Function GetOtpTest() As OtpGet

        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/editAppSettings")>
        Function EditAppSetting(editAppResponse As EditAppResponse) As EditAppSet

        ''' <summary>
        ''' From here on many operations leave RequestFormat at its default while still setting
        ''' ResponseFormat to Json; the single parameter is bound Bare from the body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/cancel_appointment")>
        Function CancelAppointment(cancelappreq As CancelAppReq) As CancelAppointmentInfo

        ''' <summary>
        ''' AppointmentRequest is also the body of appointment_initiate, so history lookup and
        ''' appointment creation read the same JSON shape.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/appointment_history")>
        Function AppointmentHistory(appointmentreq As AppointmentRequest) As appointmentData

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/lab_results")>
        Function GetLabResults(labreq As LabResultRequest) As LabResult

        ''' <summary>
        ''' TimeSlotRequest is the body for time_slots, tokens and token_time_list; adding or
        ''' renaming one of its members changes all three contracts at once.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/doctor/time_slots")>
        Function GetDoctorTimeSlots(timeslotrequest As TimeSlotRequest) As DoctorTimeSlot

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/doctor/tokens")>
        Function GetDoctorTokens(timeslotrequest As TimeSlotRequest) As DoctorToken


        ''' <summary>
        ''' The REST path comes from UriTemplate, not from the method name, so renaming
        ''' createblockedappointment leaves /v1/booking/appointment_initiate unchanged for clients.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/appointment_initiate")>
        Function createblockedappointment(appointmentrequest As AppointmentRequest) As Appointment

        ''' <summary>
        ''' appointment_initiate and appointment_confirm are separate, independent operations, and
        ''' the contract itself carries no state between the two calls.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/appointment_confirm")>
        Function ConfirmAppointment(confirmRequest As ConfirmRequest) As AppointmentConfirm

        <OperationContract()>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/v1/booking/offers")>
        Function GetOffersForApi() As Offers

        ''' <summary>
        ''' update_profile returns UpdateUsers, the same response type as the update_dp_file upload,
        ''' so clients parse both results alike.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/v1/user/update_profile")>
        Function UpdateUsersForApi(UserRequest As UpdateUserRequest) As UpdateUsers

        <OperationContract()>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/v1/user/add_member")>
        Function AddRemoveUserForApi(addRemoveRequest As AddRemoveRequest) As AddRemoveUser

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/consultation_history")>
        Function consultationHistory(consultationreq As consultationRequest) As consultationData

        ''' <summary>
        ''' NotificationRequest is reused as the body for notification_action, doctor reviews and
        ''' get_feedback_form, so each of those four endpoints reads the same JSON shape.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/v1/patient/notifications")>
        Function GetNotificationsForApi(notificationRequest As NotificationRequest) As Notifiction

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/consultation_details")>
        Function consultationDetails(consreq As consultationRequestNew) As consultation

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/prescriptions")>
        Function prescriptions(prescriptionreq As prescriptionRequest) As prescription

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/notification_action")>
        Function UpdateNotificationsForApi(notificationRequest As NotificationRequest) As NotifictionUpdate

        ''' <summary>
        ''' The path /v1/user/home is bound to NotificationCountForUnread; clients call the path and
        ''' never see the method name, so either can change without affecting the other on the wire.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/home")>
        Function NotificationCountForUnread() As NotifictionUnread

        ''' <summary>
        ''' AddEditRequest is also the body of review_report, so editing a review and reporting one
        ''' share a request shape.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/doctor/edit_review")>
        Function AddEditDoctorReview(addEditRequest As AddEditRequest) As AddEditDoctor

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/doctor/review_report")>
        Function AddDoctorReviewReport(addEditRequest As AddEditRequest) As AddDoctorReview

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/radiology_images")>
        Function RadiologyImages(RadiologyImagesreq As RadiologyImageRequest) As RadiologyImage

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/immunization")>
        Function Immunizations(immunizationreq As ImmuneRequest) As Immunization

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/lab_result_chart_list")>
        Function LabResultChartList(labresultchartreq As LabresultChartRequest) As LabresultChartList

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/lab_result_chart_view")>
        Function LabResultChartView(labresultchartviewreq As LabresultChartViewRequest) As LabresultChartView

        <OperationContract()>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/v1/doctor/reviews")>
        Function GetDoctorReviews(notificationRequest As NotificationRequest) As DoctorReview

        <OperationContract()>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, ResponseFormat:=WebMessageFormat.Json, UriTemplate:="/v1/patient/get_feedback_form")>
        Function GetFeedback(notificationRequest As NotificationRequest) As Feedback

        ''' <summary>
        ''' submitFeedbackDetails is also returned by submitGeneralFeedback, so both feedback
        ''' submissions give clients the same response object.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/submit_feedback")>
        Function submitFeedback(feedback As submitFeedbackRequest) As submitFeedbackDetails


        ''' <summary>
        ''' Reuses GetOtpType, as get_otp does, but returns a member-specific response type.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/get_otp_member")>
        Function GetotpMember(getOtpType As GetOtpType) As GetOtpMemberResponse


        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="v1/user/verify_member")>
        Function VerifyotpMember(getOtpType As GetOtpType) As VerifyOtpMemberResponse


        ''' <summary>
        ''' A Stream parameter with Bare style hands the raw request body to the method unparsed,
        ''' whatever its content type; it must be the only body parameter, and the implementation
        ''' reads and interprets the bytes itself.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/update_dp_file")>
        Function UpdateUserdpForApi(mobimage As Stream) As UpdateUsers

        ''' <summary>
        ''' The continuation underscores only join the attribute lines; the binding works exactly
        ''' like the operations above, taking POST with a Bare body.
        ''' </summary>
        <OperationContract()> _
          <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/mark_arrival")> _
          Function AppointmentMarkArrival(appmarkreq As appointmentMarkRequest) As appointmentMarkArrivalDetails

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/reg_fcm_id")>
        Function PushNotificationRegistration(pushrequest As pushnotificationRegistrationrequest) As pushnotificationRegistration

        ''' <summary>
        ''' No Method argument, so saving settings takes POST; get_user_settings below is
        ''' parameterless and returns the stored settings object.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/save_user_settings")>
        Function SaveUserSettings(saveusersettingrequest As saveUsersettingRequest) As saveUserSettings


        <OperationContract()> _
          <WebInvoke(ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/get_user_settings")> _
          Function getUserSetting() As getUserSettings


        ''' <summary>
        ''' Shares both SignupRequest and signupdto with /v1/user/signup, so a client can post the
        ''' same payload to either endpoint and parse the same kind of result.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", RequestFormat:=WebMessageFormat.Json, ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/user/check_signup_data")>
        Function checksignupdata(signUpRequest As SignupRequest) As signupdto

        <OperationContract()>
        <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="v1/user/get_web_settings")>
        Function getWebSettings(webSettingsRequest As webSettingsRequest) As webSettings


        <OperationContract()> _
         <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/doctor/token_time_list")> _
         Function GetDoctorTokenTimeslots(timeslotrequest As TimeSlotRequest) As DoctorTokenTime

        ''' <summary>
        ''' Under Bare style the parameter name never appears on the wire, so the name appmarkreq
        ''' has no effect on the tokentrackRequest JSON clients send.
        ''' </summary>
        <OperationContract()> _
     <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/booking/token_track")> _
     Function GetNextCallingToken(appmarkreq As tokentrackRequest) As TokenTracking


        <OperationContract()> _
<WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/dischargesummary")> _
Function GetDischargeSummary(dischargesummaryrequest As DischargeSummaryRequest) As DischargeSummaryResponse

        ''' <summary>
        ''' The parameter is named dischargesummaryrequest but typed DoctorLeaveListRequest; Bare
        ''' binding uses the type alone, so the body must match DoctorLeaveListRequest.
        ''' </summary>
        <OperationContract()> _
<WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/doctorLeaveList")> _
Function GetDoctorLeaveList(dischargesummaryrequest As DoctorLeaveListRequest) As DoctorLeaveListResponse


        <OperationContract()> _
<WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/packageList")> _
Function GetPackageList(packageListRequest As PackageListRequest) As PackageListResponse

        ''' <summary>
        ''' Clients must send the path spelled exactly as in this UriTemplate string; editing it
        ''' changes the endpoint address, whatever the method is called.
        ''' </summary>
        <OperationContract()> _
<WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/checkPackageAvailabilty")> _
Function CheckPackageAvailability(PackageAvailabilityRequest As PackageAvailabilityRequest) As PackageAvailabilityResponse

        ''' <summary>
        ''' Each package operation (list, availability, save, history, cancel) has its own request
        ''' and response types, so each one's JSON can change without touching the others.
        ''' </summary>
        <OperationContract()> _
<WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/savePackage")> _
Function SavePackage(savePackagerequest As SavePackageRequest) As SavePackageResponse

        <OperationContract()> _
 <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/packageHistory")> _
 Function PackageHistory(packageHistoryrequest As PackageHistoryRequest) As PackageHistoryResponse


        <OperationContract()> _
      <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/packageCancel")> _
      Function PackageCancel(packageCancelRequest As PackageCancelRequest) As PackageCancelResponse

        ''' <summary>
        ''' Reading the popup status and updating it use separate request types, so their JSON
        ''' shapes are defined independently.
        ''' </summary>
        <OperationContract()> _
      <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/FeedBackPopupStatus")> _
      Function FeedBackPopupStatus(FBPopupStatusRequest As FeedBackpopupRequest) As FeedBackPopupResponse


        <OperationContract()> _
     <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/UpdateFeedBackPopupStatus")> _
     Function UpdateFeedBackPopupStatus(UpdateFBPopupStatusRequest As UpdateFBpopupRequest) As UpdateFBPopupResponse

        <OperationContract()> _
      <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/GetGeneralFeedback")> _
      Function GetGeneralFeedback(generalFBRequest As GeneralFeedbackRequest) As GeneralFeedBackResponse

        ''' <summary>
        ''' Returns submitFeedbackDetails, the same type as submit_feedback, though the request type
        ''' differs from the one that operation uses.
        ''' </summary>
        <OperationContract()> _
       <WebInvoke(Method:="POST", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, UriTemplate:="/v1/patient/submitGeneralFeedback")> _
       Function submitGeneralFeedback(submitgeneralfeedbackRequest As submitGeneralFeedbackRequest) As submitFeedbackDetails

    End Interface

End Namespace
