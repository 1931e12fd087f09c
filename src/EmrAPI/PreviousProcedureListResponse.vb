' Response envelope for previous procedures: success starts False, apiVersion starts empty, and
' data is created up front though its list starts as Nothing.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class PreviousProcedureListResponse

    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New PreviousProcedureListWrap
    Public Property errorinfo As New ErrorInfo

End Class


Public Class PreviousProcedureListWrap
    Public Property previousProcedureList As List(Of PreviousProcedureList)
End Class


Public Class PreviousProcedureList
    ''' <summary>
    ''' orderId is the only numeric field, so it reads 0 when unset, while cancelled is a String
    ''' rather than a Boolean.
    ''' </summary>
    Public Property orderId As Integer
    Public Property requestNo As String
    Public Property slNo As String
    Public Property outletName As String
    Public Property outletCode As String
    Public Property doctorName As String
    Public Property doctorCode As String
    Public Property procedureDate As String
    Public Property cancelled As String
End Class
End Namespace
