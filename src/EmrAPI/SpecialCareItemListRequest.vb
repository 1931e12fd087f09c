' Request and response for a special care item search by text and template code, returning code
' and description pairs.
Namespace EmrAPI
Public Class SpecialCareItemListRequest
    Public Property searchTerm As String
    Public Property templateCode As String
End Class

Public Class SpecialCareItemListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New SpecialCareItemListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class SpecialCareItemListWrap
    ''' <summary>
    ''' Starts as Nothing, though the wrap itself is created with the response.
    ''' </summary>
    Public Property specialCareItemList As List(Of SpecialCareItem)
End Class

Public Class SpecialCareItem
    Public Property code As String
    Public Property description As String
End Class
End Namespace
