' Defines the web contract for an EMR connector that accepts patients, service, admission,
' reference and drug requests, clinical summaries, summary files and invoices, and that returns
' patient data. None of the operations sets Method, so all of them use POST. Each operation but
' the last takes one bare JSON-mapped object and answers with one response object in JSON.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace EMRConnectAPI
    <ServiceContract()> _
    Public Interface IEMRConnectAPI

        <OperationContract()> <WebInvoke(UriTemplate:="/v1/GeneratePatient", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function GeneratePatient(_PatientDetails As PatientDetails) As GeneratePatientResponse

        <OperationContract()> <WebInvoke(UriTemplate:="/v1/GenerateServiceRequest", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function GenerateServiceRequest(ProcedureDetails As ServiceDetails) As GenerateServiceResponse

        <OperationContract()> <WebInvoke(UriTemplate:="/v1/GenerateAdmissionRequest", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function GenerateAdmissionRequest(_AdmissionDetails As AdmissionDetails) As GenerateAdmissionResponse

        <OperationContract()> <WebInvoke(UriTemplate:="/v1/GenerateReferenceRequest", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function GenerateReferenceRequest(_ReferenceDetails As ReferenceDetails) As GenerateReferenceResponse

        ''' <summary>
        ''' The parameter is named _ReferenceDetails but is typed DrugDetails; with bare body style
        ''' only the type shapes the expected body.
        ''' </summary>
        <OperationContract()> <WebInvoke(UriTemplate:="/v1/GenerateDrugRequest", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function GenerateDrugRequest(_ReferenceDetails As DrugDetails) As GenerateDrugResponse

        ''' <summary>
        ''' This operation and UpdateClinicalSummaryFile both return GenerateClinicalResponse, so a
        ''' change to that class alters both replies.
        ''' </summary>
        <OperationContract()> <WebInvoke(UriTemplate:="/v1/UpdateClinicalSummary", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function UpdateClinicalSummary(_ClinicalDetails As ClinicalDetails) As GenerateClinicalResponse

        <OperationContract()> <WebInvoke(UriTemplate:="/v1/UpdateClinicalSummaryFile", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function UpdateClinicalSummaryFile(_ClinicalFile As ClinicalFile) As GenerateClinicalResponse

        ''' <summary>
        ''' The route InvoiceDetails differs from the method name. Clients address the route, while
        ''' the contract operation name follows GenerateInvoiceReport.
        ''' </summary>
        <OperationContract()> <WebInvoke(UriTemplate:="/v1/InvoiceDetails", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function GenerateInvoiceReport(_InvoiceDetails As InvoiceDetails) As GenerateInvoiceResponse

        ''' <summary>
        ''' The UriTemplate binds PropId and RegNo from the query string as strings, so this POST
        ''' does not read a request body.
        ''' </summary>
        <OperationContract()> <WebInvoke(UriTemplate:="/v1/Get_patData_K7?PropId={PropId}&RegNo={RegNo}", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.Bare)> _
        Function Get_patData_K7(PropId As String, RegNo As String) As K7ResponseData

    End Interface
End Namespace
