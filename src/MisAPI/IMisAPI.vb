Imports Cylaza.Sysatro.RestAPI.MisAPI
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace MisAPI

    ''' <summary>
    ''' All API that are provided for MIS API module
    ''' </summary>

    <ServiceContract()>
    Public Interface IMisAPI
        ''' <summary>
        ''' This API let user login to service and should be invoked before invoking other API
        ''' </summary>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
                ResponseFormat:=WebMessageFormat.Json, _
                    UriTemplate:="/v1/auth/login")> _
        <OperationContract()> _
        Function Login(ByVal loginRequest As LoginRequest) As LoginInfo

        ''' <summary>
        ''' This API retrives list of hospitals present in a particular hospital group
        ''' </summary>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
                     ResponseFormat:=WebMessageFormat.Json, _
                         UriTemplate:="/v1/home/hospital_list")> _
        <OperationContract()> _
        Function GetHospitalList() As HospitalList

        ''' <summary>
        ''' This API bring the dashboard snap shot based on all the required params
        ''' </summary>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
                     ResponseFormat:=WebMessageFormat.Json, _
                         UriTemplate:="/v1/home/dashboard_live")> _
        <OperationContract()> _
       Function LiveDashboard(ByVal liveDbRequest As LiveDbRequest) As LiveDbResponse

        ''' <summary>
        ''' This API logs the user out of the service
        ''' </summary>
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
       ResponseFormat:=WebMessageFormat.Json, _
       UriTemplate:="/v1/auth/logout")> _
        Function Logout(ByVal logoutRequest As LogoutRequest) As GenericResponse

        ''' <summary>
        ''' Returns the same GenericResponse as Logout. Like the other operations in this interface,
        ''' it is POST because WebInvoke defaults to it. With a Bare body, the client posts the
        ''' ChangePwdRequest itself as the JSON root rather than wrapping it in a property named
        ''' after the parameter.
        ''' </summary>
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
         ResponseFormat:=WebMessageFormat.Json, _
         UriTemplate:="/v1/auth/change_password")> _
        Function ChangePassword(ByVal changePwdRequest As ChangePwdRequest) As GenericResponse
    End Interface
End Namespace
