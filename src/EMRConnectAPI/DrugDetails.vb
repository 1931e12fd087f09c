' Holds a drug request for a patient visit: string header fields and a list of item lines, each
' with an item code, a quantity and three status flags.
Imports Microsoft.VisualBasic

Namespace EMRConnectAPI
    Public Class DrugDetails
        Public Property PatientID As String = ""
        Public Property DoctorCode As String = ""
        Public Property InpatientNo As String = ""
        Public Property VisitNo As String = ""
        Public Property RequestNo As String = ""
        Public Property HospitalCode As String = ""
        Public Property Priority As String = ""
        Public Property VisitDate As String = ""
        ''' <summary>
        ''' Has no initializer, so it is Nothing until a list is assigned.
        ''' </summary>
        Public Property DrugDetailsList As List(Of DrugDetailsList)
    End Class

    Public Class DrugDetailsList
        Public Property Priority As String = ""
        Public Property ItemCode As String = ""
        ''' <summary>
        ''' A Double, so an unset quantity reads as 0.
        ''' </summary>
        Public Property Quantity As Double
        ''' <summary>
        ''' These three flags default to "N" rather than to the empty string used by the other
        ''' string fields.
        ''' </summary>
        Public Property IsEdited As String = "N"
        Public Property IsRemoved As String = "N"
        Public Property IsSaved As String = "N"
        Public Property CancelReason As String = ""
    End Class
End Namespace
