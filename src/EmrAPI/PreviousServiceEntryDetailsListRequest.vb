' Names one earlier service entry by its ipNo and serviceSlNo, the same two values a
' ServiceEntryList row carries.
Namespace EmrAPI
Public Class PreviousServiceEntryDetailsListRequest
    Public Property ipNo As String
    Public Property serviceSlNo As String
End Class

End Namespace
