' Response-only data classes for a route list: a success flag, version, error details and a
' wrapper holding Route rows of description, code and alias.
Namespace EmrAPI
Public Class RouteListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New RouteListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class RouteListWrap
    Public Property routeList As List(Of Route)
End Class

Public Class Route
    Public Property description As String
    Public Property code As String
    Public Property routeAlias As String
End Class
End Namespace
