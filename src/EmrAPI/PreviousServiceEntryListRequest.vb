' Asks for earlier service entries by ipNo and a type value, both plain text.
Namespace EmrAPI
Public Class PreviousServiceEntryListRequest
    Public Property ipNo As String
    Public Property type As String
End Class

End Namespace
