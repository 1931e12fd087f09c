Namespace EmrAPI

    ''' <summary>The error codes of errorinfo: 101 authentication, 500 a server error.</summary>
    Public Enum TransactionStatus
        AuthenticationFailed = 101
        InternalServerError = 500
    End Enum

End Namespace
