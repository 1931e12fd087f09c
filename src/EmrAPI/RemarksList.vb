' Request and response data classes for a paged, searchable remarks lookup, with the same wrapper
' shape as the other list responses.
Namespace EmrAPI
Public Class RemarksListRequest
    Public Property searchTerm As String
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1
End Class
'=======================
Public Class RemarksListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' Initialised with the response, while its remarksList stays Nothing until assigned.
    ''' </summary>
    Public Property data As New RemarksListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class RemarksListWrap
    Public Property remarksList As List(Of Remarks)
End Class

Public Class Remarks
    Public Property description As String
    Public Property code As String
    Public Property remarksAlias As String
End Class
End Namespace
