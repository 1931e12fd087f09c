' DoctorInfoDetails carries a doctor's identity, activity counts and two nested lists of
' PanicValueDetails and VIPPatientDetails rows. Status and ReturnMessage report the outcome, named
' as in DocInfoDTOList.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class DoctorInfoDetails

    <DataMember()>
    Public Property Status As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property DoctorID As String
    <DataMember()>
    Public Property DocName As String
    <DataMember()>
    Public Property Department As String
    ''' <summary>
    ''' The counts are strings, so a caller must parse them before doing any arithmetic.
    ''' </summary>
    <DataMember()>
    Public Property NoOfAppointments As String
    <DataMember()>
    Public Property NoOfConsultation As String
    <DataMember()>
    Public Property NoOfSurgery As String
    <DataMember()>
    Public Property NoOfAdmitPatients As String
    ''' <summary>
    ''' Both lists lack an initializer and stay Nothing until assigned.
    ''' </summary>
    <DataMember()>
    Public Property GetPanicValueDetails As List(Of PanicValueDetails)
    <DataMember()>
    Public Property GetVIPPatientDetails As List(Of VIPPatientDetails)
End Class

Public Class PanicValueDetails
    <DataMember()>
    Public Property PatientID As String
    <DataMember()>
    Public Property PatientName As String
    <DataMember()>
    Public Property ProcedureName As String
    ''' <summary>
    ''' ResultValue and ResultRange are separate strings; comparing a value against its range is
    ''' left to the reader.
    ''' </summary>
    <DataMember()>
    Public Property ResultValue As String
    <DataMember()>
    Public Property ResultRange As String
End Class

Public Class VIPPatientDetails
    <DataMember()>
    Public Property PatientNo As String
    <DataMember()>
    Public Property PatientName As String
    <DataMember()>
    Public Property Patienttype As String
    <DataMember()>
    Public Property IpOp As String
End Class
