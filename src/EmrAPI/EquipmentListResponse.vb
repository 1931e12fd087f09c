' Holds the request and response shapes for an equipment search; the request's searchTerm and
' hospitalCode start as empty strings rather than Nothing.
Namespace EmrAPI
Public Class EquipmentListRequest
    Public Property searchTerm As String = ""
    Public Property hospitalCode As String = ""
End Class

Public Class EquipmentListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New EquipmentListWrap
    Public Property errorinfo As New ErrorInfo
End Class
End Namespace
