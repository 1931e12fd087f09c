' Holds one clinical record for a patient visit: identifying string fields that start empty, plus
' a list of description and remark pairs.
Imports Microsoft.VisualBasic

Namespace EMRConnectAPI
    Public Class ClinicalDetails
        Public Property PatientID As String = ""
        Public Property DoctorCode As String = ""
        Public Property InpatientNo As String = ""
        Public Property VisitNo As String = ""
        Public Property RequestNo As String = ""
        Public Property HospitalCode As String = ""
        Public Property VisitDate As String = ""
        ''' <summary>
        ''' Has no initializer, so it stays Nothing until a caller assigns a list.
        ''' </summary>
        Public Property DescriptionList As List(Of DescriptionList)
    End Class

    Public Class DescriptionList
        Public Property Description As String = ""
        Public Property Remarks As String = ""
    End Class
End Namespace
