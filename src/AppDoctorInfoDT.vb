' Models a patient's summary reply. PatientInfoDetails holds identity, address lines and the last
' visit, plus nested lists of FutureVisitDetl, ResultStatus and LastLabResult rows. Success and
' ReturnMessage report whether the rest was filled.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class PatientInfoDetails

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property PatientID As String
    <DataMember()>
    Public Property PatientName As String
    <DataMember()>
    Public Property PatientAdd1 As String
    <DataMember()>
    Public Property PatientAdd2 As String
    <DataMember()>
    Public Property PatientAdd3 As String
    <DataMember()>
    Public Property PatientMobile As String
    <DataMember()>
    Public Property LastVisitDate As String
    <DataMember()>
    Public Property VisitDoctor As String
    <DataMember()>
    Public Property VisitDocDept As String
    ''' <summary>
    ''' Unlike the list in CancelAppInfo, these three lists have no initializer, so they stay
    ''' Nothing until assigned and readers should check before iterating.
    ''' </summary>
    <DataMember()>
    Public Property FutureVisitList As List(Of FutureVisitDetl)
    <DataMember()>
    Public Property ResultStatusDetails As List(Of ResultStatus)
    <DataMember()>
    Public Property LastLabResultDetails As List(Of LastLabResult)
End Class

Public Class FutureVisitDetl
    <DataMember()>
    Public Property AppointmentDate As String

    <DataMember()>
    Public Property AppointmentTokenTime As String

    <DataMember()>
    Public Property AppointmentDoctor As String

End Class

Public Class ResultStatus
    <DataMember()>
    Public Property procedureDetl As String

    <DataMember()>
    Public Property ResultStatus As String
End Class

Public Class LastLabResult

    <DataMember()>
    Public Property TestResultName As String
    ''' <summary>
    ''' The value is a string, so numeric and text results share one field with no unit or range
    ''' attached.
    ''' </summary>
    <DataMember()>
    Public Property TestResultValue As String
    <DataMember()>
    Public Property TestDate As String
    <DataMember()>
    Public Property TestRemark As String

End Class
