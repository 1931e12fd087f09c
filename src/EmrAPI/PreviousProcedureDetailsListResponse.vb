' Response envelope with success starting False; its data wrapper is created with it, while the
' previousProcedureDetailsList inside stays Nothing until filled.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class PreviousProcedureDetailsListResponse

    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New PreviousProcedureDetailsListWrap
    Public Property errorinfo As New ErrorInfo

End Class


Public Class PreviousProcedureDetailsListWrap
    Public Property previousProcedureDetailsList As List(Of PreviousProcedureDetailsList)
End Class

End Namespace
