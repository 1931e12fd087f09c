' Request for a special care list by ipNo and doCode; SpecialCare is also the item type sent when
' adding entries.
Namespace EmrAPI
Public Class SpecialCareListRequest
    Public Property ipNo As String
    Public Property doCode As String
End Class

''' <summary>
''' Defaults are success False, an empty apiVersion, and data and errorinfo created up front, while
''' the list inside data starts as Nothing.
''' </summary>
Public Class SpecialCareListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New SpecialCareListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class SpecialCareListWrap
    Public Property specialCareList As List(Of SpecialCare)
End Class

Public Class SpecialCare
    Public Property orderId As Integer
    Public Property code As String
    Public Property description As String
    Public Property remarks As String
    Public Property slNo As String
    Public Property scSlNo As String
    Public Property cancel As String
    Public Property given As String
    Public Property givenTime As String
    Public Property nurseRemarks As String
    Public Property saved As String
End Class
End Namespace
