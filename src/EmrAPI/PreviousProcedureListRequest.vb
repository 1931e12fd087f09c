' Carries patientId and ipNo as two independent strings; neither is required or checked here.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class PreviousProcedureListRequest

    Public Property patientId As String
    Public Property ipNo As String

End Class
End Namespace
