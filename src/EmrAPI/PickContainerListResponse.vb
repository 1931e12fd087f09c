' Defines two parallel response envelopes, one for outlets and one for pick containers, each
' holding success, apiVersion, errorinfo and a data object that wraps its list.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class OutletListResponse

    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' data is created with the envelope, but its outletList stays Nothing until assigned, so an
    ''' unfilled response has a wrapper with no list.
    ''' </summary>
    Public Property data As New OutletListWrap
    Public Property errorinfo As New ErrorInfo

End Class


Public Class OutletListWrap
    Public Property outletList As List(Of OutletList)
End Class


Public Class OutletList
    Public Property outletCode As String
    Public Property description As String
End Class


Public Class PickContainerListResponse

    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New PickContainerListWrap
    Public Property errorinfo As New ErrorInfo

End Class


Public Class PickContainerListWrap
    Public Property pickContainerList As List(Of PickContainerList)
End Class


Public Class PickContainerList
    Public Property pickContainerCode As String
    Public Property description As String
End Class
End Namespace
