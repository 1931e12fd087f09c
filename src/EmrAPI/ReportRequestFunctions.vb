Namespace EmrAPI

    ''' <summary>Holds the HTTP request of the call, whose headers carry the user token.</summary>
    Public Class ReportRequestFunctions
        Public Property httpRequest As System.ServiceModel.Channels.HttpRequestMessageProperty
    End Class

End Namespace
