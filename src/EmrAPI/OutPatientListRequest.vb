' Gathers filter and paging values for an outpatient list query as auto-properties.
Namespace EmrAPI
Public Class OutPatientListRequest
    Public Property hospitalCode As String
    Public Property patientId As String
    Public Property patientName As String
    Public Property showType As String
    Public Property doCode As String
    Public Property asOnDate As String
    Public Property patientTypes As List(Of String)
    ''' <summary>
    ''' Paging defaults to 50 items on page 1 when the caller sets neither. patientTypes, by
    ''' contrast, stays Nothing unless a list is assigned.
    ''' </summary>
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1
    Public Property searchTerm As String
    Public Property sessionCode As String

End Class
End Namespace
