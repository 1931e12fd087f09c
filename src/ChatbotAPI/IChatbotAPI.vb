' Defines the web contract for a chatbot service: it covers patient record lookup by MRD or mobile
' number, lists of hospitals, departments, doctors, sessions, tokens and time slots, appointment
' initiation and confirmation, lab results and doctor availability. Each operation but the last
' reads its whole request body into one object through bare body style and returns one object as
' JSON. The last operation reads its only input from the query string instead.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace ChatbotAPI
    <ServiceContract()>
    Public Interface IChatbotAPI
        'MRD details
        <OperationContract()>
        <WebInvoke(UriTemplate:="/v1/user/check_mrd",
           ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GetMRDNumberDetails(mrdRequest As MRDRequest) As MRDdto

        ''' <summary>
        ''' No Method is set here, or on the MRD and mobile-number operations, so WebInvoke's
        ''' default of POST applies to them as well.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(UriTemplate:="/v1/booking/hospital_list",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json)>
        Function GetHospitalList(HospitalListRequest As HospitalListRequest) As Hospital


        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/booking/department_list",
         ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json)>
        Function GetDepartmentList(DepartmentListRequest As DepartmentListRequest) As Department

        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/booking/doctor_list",
       ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json)>
        Function GetDoctorList(DoctorListRequest As DoctorListRequest) As Doctor


        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/booking/doctorsession_list",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare, RequestFormat:=WebMessageFormat.Json)>
        Function GetDoctorSessionList(DoctorSessionListRequest As DoctorSessionListRequest) As Session

        ''' <summary>
        ''' This operation, GetDoctorTokens and GetDoctorTimeSlots all take the same TimeSlotRequest
        ''' type, so changing that class changes what all three endpoints accept. Like the later
        ''' operations, it leaves RequestFormat at its default, while the booking list operations
        ''' above set it to JSON.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/doctor/tokentime_list",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GetDoctorTokenTimeslots(timeslotrequest As TimeSlotRequest) As DoctorTokenTime

        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/doctor/token_list",
       ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GetDoctorTokens(timeslotrequest As TimeSlotRequest) As DoctorToken


        ''' <summary>
        ''' The contract operation name comes from this lowercase method name, so renaming the
        ''' method renames the operation; the route stays fixed by the UriTemplate.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/booking/appointment_initiate",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function createblockedappointment(appointmentrequest As AppointmentRequest) As Appointment

        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/booking/appointment_confirm",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function ConfirmAppointment(confirmRequest As ConfirmRequest) As AppointmentConfirm


        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/patient/sendlabresults",
      ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function SendLabResults(labreq As ChatbotLabRequest) As ChatbotLabResult

        <OperationContract()>
        <WebInvoke(UriTemplate:="/v1/patient/get_patient_info_by_mobno", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GetPatientInfoByMobNo(mobilePatientIdRequest As MobilePatientIdRequest) As MobilePatientIdResponse

        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/doctor/time_list",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GetDoctorTimeSlots(timeslotrequest As TimeSlotRequest) As DoctorTimeSlot

        ''' <summary>
        ''' With bare body style, the whole body deserializes into the single DoctorLeaveListRequest
        ''' argument, so the parameter's name plays no part in binding.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/doctor/DoctorAvailability",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GetDoctorLeaveList(dischargesummaryrequest As DoctorLeaveListRequest) As DoctorLeaveListResponse

        ''' <summary>
        ''' ConfirmAppoinment and ConfirmAppointment differ by one letter but are separate
        ''' operations, with different routes, inputs and return types. Here the UriTemplate binds
        ''' id from the query string, so the POST body is not read.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(Method:="POST", UriTemplate:="/v1/ConfirmAppoinment?id={id}",
        ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function ConfirmAppoinment(id As String) As K7_WP_ResponseData

    End Interface
End Namespace
