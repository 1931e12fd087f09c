' Holds only a hospitalCode string, left Nothing until a caller sets it.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class OutletListRequest

    Public Property hospitalCode As String

End Class
End Namespace
