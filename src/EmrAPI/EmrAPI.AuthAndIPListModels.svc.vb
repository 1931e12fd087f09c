' Declares the request and response shapes used by the EmrAPI service, while the EmrAPI class here
' is only a partial that attaches the IEmrAPI interface.
Imports CylazaFx40.Mediware.CAS.Core
Imports CylazaFx40.Mediware.CAS.Domain
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.WebRequestMethods

Namespace EmrAPI

Partial Public Class EmrAPI
    Implements IEmrAPI

End Class
#Region "ClassObjects"

Public Class LoginRequest
    Public Property userName As String
    Public Property password As String

End Class
Public Class LogoutRequest
    Public Property deviceId As String
End Class
Public Class GenericResponse
    ''' <summary>
    ''' A new response reports failure, with empty text and an empty ErrorInfo, until the handler
    ''' sets these fields, so any path that returns it early still reads as unsuccessful.
    ''' </summary>
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As ErrorInfo = New ErrorInfo
End Class

Public Class ChangePwdRequest
    Public Property currentPassword As String
    Public Property newPassword As String
End Class

Public Class ChangePwdResponse
    Public Property deviceId As String
End Class


Public Class IPListRequest
    Public Property hospitalCode As String
    Public Property patientId As String
    Public Property patientName As String
    Public Property doctorCodes As List(Of String)
    Public Property nsCodes As List(Of String)
    Public Property dpCodes As List(Of String)
    Public Property InsCode As List(Of String)
    Public Property patientTypes As List(Of String)
    ''' <summary>
    ''' These defaults of 50 items and page 1 stay in effect unless the request supplies other
    ''' values.
    ''' </summary>
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1
    Public Property searchTerm As String
    Public Property orderBy As String
    Public Property groupBy As String
    Public Property patientStatus As List(Of String)
End Class

#End Region
End Namespace
