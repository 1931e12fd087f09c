' Holds only a requestNo string, unset until a caller assigns it.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class PreviousProcedureDetailsListRequest

    Public Property requestNo As String

End Class
End Namespace
