' Declares a two-operation WCF contract: one endpoint fetches statistics data and the other issues
' a token.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Namespace NmcAPI

    <ServiceContract()>
    Public Interface INmcAPI
        ''' <summary>
        ''' This is the only operation in these contracts with Method set to GET, so it takes no
        ''' body and is called by a plain URL request.
        ''' </summary>
        <OperationContract()> _
       <WebInvoke(Method:="GET", _
               BodyStyle:=WebMessageBodyStyle.Bare, _
                ResponseFormat:=WebMessageFormat.Json, _
                    UriTemplate:="/v1/getDataForStatistics")> _
       Function getDataForStatistics() As ResponseData

        ''' <summary>
        ''' Without a Method set, this defaults to POST and receives the RequestBody as bare JSON.
        ''' </summary>
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
                ResponseFormat:=WebMessageFormat.Json, _
                    UriTemplate:="/v1/getToken")> _
        Function getToken(requestbody As RequestBody) As ResponseDataForToken

    End Interface

End Namespace
