' Request and response data classes for a paged, searchable Uom lookup, shaped like the other list
' responses.
Namespace EmrAPI
Public Class UomListRequest
    Public Property searchTerm As String
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1
End Class
'=======================
Public Class UomListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New UomListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class UomListWrap
    Public Property uomList As List(Of Uom)
End Class

Public Class Uom
    Public Property description As String
    Public Property code As String
    Public Property uomAlias As String
    ''' <summary>
    ''' Held as a string rather than a Boolean, so callers interpret its text.
    ''' </summary>
    Public Property autoCalculate As String
End Class
End Namespace
