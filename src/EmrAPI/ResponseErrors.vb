Namespace EmrAPI

    ''' <summary>The error codes of errorinfo: 101 authentication, 107 a wrong input, 500 a server error.</summary>
    Public Enum ResponseErrors
        AuthenticationError = 101
        Custom = 107
        InternalServerError = 500
    End Enum

End Namespace
