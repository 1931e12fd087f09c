' Declares one web endpoint that takes a corporate alert as a bare request body and returns its
' response object serialized as JSON.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace BankInterfaceAPI
    <ServiceContract()>
    Public Interface IBankInterfaceAPI

        <OperationContract()> <WebInvoke(UriTemplate:="/v1/GenericCorporateAlertData", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)>
        Function GenericCorporateAlertData(Details As GenericCorporateAlert) As GenericCorporateAlertResponse

    End Interface

End Namespace
