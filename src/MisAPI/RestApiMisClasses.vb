' Value-only classes for login, hospital listing and live dashboard exchanges. LoginInfo,
' HospitalList and LiveDbResponse share one envelope: success, apiVersion, message, a payload in
' data and an ErrorInfo. LiveDbRequest carries a hospital code and filter date; the dashboard
' reply nests a Hospital with its report rows.
Namespace MisAPI
Public Class ErrorInfo
    Public Property code As Integer
    Public Property message As String
End Class
Public Class LoginInfo
    ''' <summary>
    ''' Defaults give a new LoginInfo success False, empty strings, and non-null data and errorinfo.
    ''' </summary>
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New UserInfo
    Public Property errorinfo As New ErrorInfo
End Class
Public Class Hospital
    Public Property hospitalName As String
    Public Property hospitalCode As String
End Class
Public Class HospitalList
    Public Property success As Boolean = False
    Public Property message As String = ""
    Public Property apiVersion As String = ""
    Public Property data As New HospitalListWrap
    Public Property errorinfo As New ErrorInfo
End Class
Public Class HospitalListWrap
    ''' <summary>
    ''' Starts as an empty list, so iterating a new wrap needs no null check.
    ''' </summary>
    Public Property hospitalList As New List(Of Hospital)
End Class
Public Class UserInfo
    Public Property name As String = ""
    Public Property userName As String = ""
    Public Property userToken As String = ""
    Public Property userId As String = ""
    Public Property email As String = ""
    Public Property mobNo As String = ""
End Class
Public Class LiveDbRequest
    Public Property hospitalCode As String
    Public Property filterDate As String
End Class
Public Class LiveDbReport
    Public Property id As String
    Public Property title As String
    Public Property value As String
    Public Property type As String
    Public Property unitSymbol As String
End Class
Public Class LiveDashboard
    Public Property filterDate As String
    Public Property reportStatus As String
    Public Property report As List(Of LiveDbReport)
End Class
Public Class LiveDbWrap
    Public Property hospital As Hospital
    Public Property dashboard As LiveDashboard
End Class
''' <summary>
''' No initializers, unlike LoginInfo and HospitalList: data and errorinfo are Nothing until
''' assigned, and report inside LiveDashboard likewise.
''' </summary>
Public Class LiveDbResponse
    Public Property success As Boolean
    Public Property apiVersion As String
    Public Property message As String
    Public Property data As LiveDbWrap
    Public Property errorinfo As ErrorInfo
End Class

End Namespace
