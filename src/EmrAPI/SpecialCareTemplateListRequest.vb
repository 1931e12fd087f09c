' Request and response for listing special care templates by doCode; each returned templateCode
' matches the templateCode field of SpecialCareItemListRequest.
Namespace EmrAPI
Public Class SpecialCareTemplateListRequest
    Public Property doCode As String
End Class

Public Class SpecialCareTemplateListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New SpecialCareTemplateListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class SpecialCareTemplateListWrap
    ''' <summary>
    ''' Nothing until assigned, even though the wrap exists from construction.
    ''' </summary>
    Public Property specialCareTemplateList As List(Of SpecialCareTemplateList)
End Class

Public Class SpecialCareTemplateList
    Public Property templateCode As String
    Public Property description As String
End Class
End Namespace
