' Reply that points to a patient's lab result through ResultPath, tagged with the patient and a
' multi-hospital code.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class LabResultURL

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property MultiHospitalCode As String
    <DataMember()>
    Public Property PatientID As String
    <DataMember()>
    Public Property PatientName As String
    <DataMember()>
    Public Property ResultPath As String


End Class
