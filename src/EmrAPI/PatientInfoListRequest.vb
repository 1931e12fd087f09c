' Request and response shapes for a patient information list call; the response's data bundles
' three separate lists: patient details, allergies and last visits.
Namespace EmrAPI
Public Class PatientInfoListRequest

    Public Property hospitalCode As String

    Public Property patientId As String

    Public Property ipNo As String

    ''' <summary>
    ''' A request that never sets paging still sends listCount 50 and pageIndex 1.
    ''' </summary>
    Public Property listCount As Integer = 50

    Public Property pageIndex As Integer = 1

End Class

Public Class PatientInfoListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New PatientInfoListWrap
    Public Property errorinfo As New ErrorInfo

End Class

Public Class PatientInfoListWrap
    Public Property patientDetails As List(Of PatientDetails)
    Public Property patientInfoAllergyList As List(Of PatientAllergyInfoList)
    Public Property patientLastVisitDetails As List(Of PatientLastVisitDetails)
End Class


End Namespace
