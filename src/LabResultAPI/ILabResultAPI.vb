' Declares the WCF contract a lab or radiology system calls to read procedures, write back
' results, change study status and send patient details. Every operation answers POST, because no
' Method is set, and exchanges one bare JSON object in each direction. Each request type is paired
' with its own response type.
Imports Cylaza.Sysatro.RestAPI.LabResultAPI
Imports System.ServiceModel
Imports System.ServiceModel.Web


Namespace LabResultAPI

''' <summary>
''' The URI templates are the public names here. RISPatientDetails, for example, is reached at
''' /v1/generateOrder, so renaming a method does not change what clients call.
''' </summary>
<ServiceContract()> _
Public Interface ILabResultAPI

    ''' <summary>
    ''' Retrieving the list of procedures
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
		ResponseFormat:=WebMessageFormat.Json, _
	   UriTemplate:="/v1/getLabProcedures")> _
    Function getLabProcedures(ByVal ProcedureListRequest As ProcedureListRequest) As ProcedureList


    ''' <summary>
    ''' updating lab results
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
		ResponseFormat:=WebMessageFormat.Json, _
	   UriTemplate:="/v1/updateResults")> _
    Function updateLabResults(ByVal UpdateResultRequest As UpdateResultRequest) As UpdateResultResponse


    ''' <summary>
    ''' updating study status
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
		ResponseFormat:=WebMessageFormat.Json, _
	   UriTemplate:="/v1/updateStudyStatus")> _
    Function updateStudyStatus(ByVal studyStatusRequest As StudyStatusRequest) As StudyStatusResponse

    ''' <summary>
    ''' service to get paitent details for RIS
    ''' </summary>
    <OperationContract()> _
    <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
		ResponseFormat:=WebMessageFormat.Json, _
	   UriTemplate:="/v1/generateOrder")> _
    Function RISPatientDetails(ByVal _RISPatientDetails As RISPatientDetails) As RISResponse

End Interface


End Namespace
