' Carries special care entries to add for an admission; the response's data reuses the request
' type instead of a wrap class.
Namespace EmrAPI
Public Class SpecialCareAddListRequest
    Public Property ipNo As String
    Public Property doCode As String
    Public Property hospitalCode As String
    Public Property specialCareList As List(Of SpecialCare)
End Class

Public Class SpecialCareAddListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New SpecialCareAddListRequest
    Public Property errorinfo As New ErrorInfo
End Class
End Namespace
