' DocInfoDTOList wraps a list of DocInfoDTO rows, each holding a doctor's ID, name and department.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class DocInfoDTO

    <DataMember()>
    Public Property DoctorID As String

    <DataMember()>
    Public Property DocName As String


    <DataMember()>
    Public Property Department As String

End Class


Public Class DocInfoDTOList

    ''' <summary>
    ''' The outcome flag here is named Status, not Success as in most other replies.
    ''' </summary>
    <DataMember()>
    Public Property Status As Boolean

    <DataMember()>
    Public Property ReturnMessage As String

    <DataMember()>
    Public Property DocInfoList As List(Of DocInfoDTO)

End Class
