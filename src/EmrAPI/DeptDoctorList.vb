' Data shapes for a department-doctor lookup. DeptDoctorList carries the keys of a request, and
' DeptDoctorListResponse wraps the result in an envelope whose data holds two doctor lists plus
' several flags.
Imports Microsoft.VisualBasic
Namespace EmrAPI
Public Class DeptDoctorList

    Public Property mhCode As String
    Public Property ip_no As String
    Public Property CVSLNO As String
    Public Property TRSLNo As String

End Class
Public Class DeptDoctorListResponse
    ''' <summary>
    ''' A new response reports failure until success is set to True, while data and errorinfo start
    ''' as empty objects rather than Nothing, so fields can be set on them right away.
    ''' </summary>
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As DeptDoctorListwrap = New DeptDoctorListwrap()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()
End Class

Public Class DeptDoctorListwrap
    ''' <summary>
    ''' Neither list has an initializer, so both stay Nothing until assigned.
    ''' </summary>
    Public Property deptDoctorList As List(Of Discharge_DeptDoctorLists)
    Public Property doctorList As List(Of Discharge_DoctorList)
    Public Property MLCRTA As Boolean
    Public Property SummaryExists As Boolean
    Public Property IsSignAuthorised As Boolean
    Public Property ApprovalEnabled As Boolean
    Public Property PREPARED_DOCODE As String
End Class
Public Class Discharge_DeptDoctorLists

    Public Property DP_CODE As String
    Public Property DPC_DESC As String
    Public Property MAINDOC_NAME As String
    Public Property DO_CODE As String
    Public Property SPC_DESC As String
    Public Property TYPE_HEAD_ASST As String
    Public Property QUAL As String
    Public Property RANK As String
    Public Property DOCODEEXST As String
End Class
End Namespace
