Namespace EmrAPI

    ''' <summary>The error codes of errorinfo: 101 authentication, 107 a wrong input, 500 a server error.</summary>
    Public Enum ErrorNumber
        AuthenticationFailed = 101
        InvalidInputParameters = 107
        InternalServerError = 500
    End Enum

End Namespace
