' Request and response for adding a vitals entry to an admission. Every reading, date and time is
' a String, so these classes enforce no numeric type, format or range; the response's data reuses
' the request type instead of a wrap class.
Namespace EmrAPI
Public Class VitalsAddListRequest
    Public Property hospitalCode As String
    Public Property doCode As String
    Public Property ipNo As String
    Public Property checkDateTimeNow As String
    Public Property hospitalTime As String
    Public Property vitalDate As String
    Public Property slNo As String
    Public Property temperatue As String
    Public Property pulse As String
    Public Property respiration As String
    Public Property sBP As String
    Public Property dBP As String
    Public Property weight As String
    Public Property height As String
    Public Property headCircum As String
    Public Property apGarScore As String
    Public Property abdominalGirth As String
    Public Property bMI As String
    Public Property sPO2 As String
    Public Property eTCO2 As String
    Public Property pCO2 As String
    Public Property hCO3 As String
    Public Property cVP As String
    Public Property pH As String
    Public Property fHS As String
    Public Property vitalFrom As String
    Public Property bowelWash As String
End Class

Public Class VitalsAddListResponse
    ''' <summary>
    ''' With these defaults an unfilled response reports failure, and its data is an empty request
    ''' object with every vitals field Nothing.
    ''' </summary>
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New VitalsAddListRequest
    Public Property errorinfo As New ErrorInfo
End Class
End Namespace
