Namespace EmrAPI

    ''' <summary>Holds the HTTP request of the call, whose headers carry the user token.</summary>
    Public Class ObjectInfo
        Public Property request As System.ServiceModel.Channels.HttpRequestMessageProperty
    End Class

End Namespace
