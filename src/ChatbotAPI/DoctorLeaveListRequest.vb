' A paged leave-list request; unset strings stay Nothing and the integers stay zero.
Namespace ChatbotAPI
Public Class DoctorLeaveListRequest

#Region "Property"
    Public Property HospitalCode As String
    Public Property LeaveDate As String
    Public Property listCount As Integer
    Public Property pageIndex As Integer
#End Region
End Class
End Namespace
