Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState

''' <summary>
''' The endpoint behavior "httpContext" of Web.config. Mono leaves HttpContext.Current Nothing
''' inside a WCF operation, even in ASP.NET compatibility mode, and the .svc handler keeps no
''' session, while the operations read HttpContext.Current.Request.RawUrl and write
''' Session("HoCode"). Each call gets a context of its own request with a new session, as a REST
''' client that sends no session cookie gets on IIS too.
''' </summary>
Public Class HttpContextBehavior
    Inherits BehaviorExtensionElement
    Implements IEndpointBehavior, ICallContextInitializer

    ''' <summary>The request headers that NmcAPI reads under a "_" name.</summary>
    Private Shared ReadOnly UnderscoreHeaders As String() = {"txn_id", "module_code"}

    Public Overrides ReadOnly Property BehaviorType As Type
        Get
            Return GetType(HttpContextBehavior)
        End Get
    End Property

    Protected Overrides Function CreateBehavior() As Object
        Return New HttpContextBehavior()
    End Function

    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
        For Each operation As DispatchOperation In endpointDispatcher.DispatchRuntime.Operations
            operation.CallContextInitializers.Add(Me)
        Next
    End Sub

    Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
    End Sub

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
    End Sub

    ''' <summary>
    ''' The request carries the physical path of its .svc, so that Server.MapPath works from there.
    ''' </summary>
    Public Function BeforeInvoke(instanceContext As InstanceContext, channel As IClientChannel, message As Message) As Object Implements ICallContextInitializer.BeforeInvoke
        Dim previous As HttpContext = HttpContext.Current
        ' FastCGI hands "txn_id" on as HTTP_TXN_ID and Mono's server names it "Txn-Id": the headers
        ' the operations read under a "_" name are offered under it as well. Only those, so that
        ' the transaction logs, which write every header, get no unmasked copy of a token.
        Dim oRequest As Object = Nothing
        If message.Properties.TryGetValue(HttpRequestMessageProperty.Name, oRequest) Then
            Dim headers As Net.WebHeaderCollection = CType(oRequest, HttpRequestMessageProperty).Headers
            For Each sName As String In UnderscoreHeaders
                If headers(sName) Is Nothing AndAlso headers(sName.Replace("_", "-")) IsNot Nothing Then headers.Add(sName, headers(sName.Replace("_", "-")))
            Next
        End If
        ' Mono's MapPath answers Nothing for a request without a worker request: the request is
        ' made from one whose file is the .svc.
        Dim uri As Uri = message.Headers.To
        Dim iSvc As Integer = uri.AbsolutePath.IndexOf(".svc", StringComparison.OrdinalIgnoreCase)
        Dim iEnd As Integer = If(iSvc > 0, iSvc + 4, uri.AbsolutePath.Length)
        Dim context As New HttpContext(New SvcWorkerRequest(uri.AbsolutePath.Substring(0, iEnd), uri.AbsolutePath.Substring(iEnd), uri.Query.TrimStart("?"c)))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        Return previous
    End Function

    Public Sub AfterInvoke(correlationState As Object) Implements ICallContextInitializer.AfterInvoke
        HttpContext.Current = correlationState
    End Sub

    ''' <summary>
    ''' A worker request of this application for a .svc file and the path after it.
    ''' </summary>
    Private Class SvcWorkerRequest
        Inherits SimpleWorkerRequest

        Private ReadOnly sFile As String, sPathInfo As String

        Public Sub New(ByVal sFilePath As String, ByVal sPath As String, ByVal sQuery As String)
            MyBase.New(sFilePath.TrimStart("/"c), sQuery, IO.TextWriter.Null)
            sFile = sFilePath
            sPathInfo = sPath
        End Sub

        Public Overrides Function GetFilePath() As String
            Return sFile
        End Function

        Public Overrides Function GetPathInfo() As String
            Return sPathInfo
        End Function

        Public Overrides Function GetUriPath() As String
            Return sFile & sPathInfo
        End Function

        Public Overrides Function GetRawUrl() As String
            Return sFile & sPathInfo & If(String.IsNullOrEmpty(GetQueryString()), "", "?" & GetQueryString())
        End Function

        Public Overrides Function GetFilePathTranslated() As String
            Return HostingEnvironment.MapPath(sFile)
        End Function
    End Class

End Class
