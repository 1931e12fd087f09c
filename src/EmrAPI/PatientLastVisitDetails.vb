' Flat record of one visit's hospital, doctor, room and bed, discharge and report link fields,
' holding data only. Every property is a String, including dates, times and emergencyVisit, so no
' parsing or range check happens here.
Imports Microsoft.VisualBasic
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Http

Namespace EmrAPI
Public Class PatientLastVisitDetails

    Public Property visitType As String
    Public Property hospitalCode As String
    Public Property hospitalName As String
    Public Property visitId As String
    Public Property patientType As String
    Public Property visitDate As String
    Public Property dischargeDate As String
    Public Property doCode As String
    Public Property doctorName As String
    Public Property admitDoctorCode As String
    Public Property admitDoctorName As String
    Public Property assignedRoom As String
    Public Property assignedBed As String
    Public Property patientName As String
    Public Property sex As String
    Public Property dateOfBirth As String
    Public Property mobile As String
    Public Property email As String
    Public Property expectedDischargeDate As String
    Public Property bedAllocationTime As String
    Public Property bloodGroup As String
    ''' <summary>
    ''' visitTime is kept apart from visitDate, so any code that needs a single moment must combine
    ''' the two itself.
    ''' </summary>
    Public Property visitTime As String
    Public Property emergencyVisit As String
    Public Property ipNo As String
    Public Property insuranceSlNo As String
    Public Property departmentCode As String
    Public Property departmentName As String
    Public Property schemeCode As String
    Public Property reportUrl As String
    Public Property progressNoteUrl As String
    ''' <summary>
    ''' Unlike every other property here, LabresultUrl starts as an empty string instead of Nothing,
    ''' so it reads as empty text when never assigned.
    ''' </summary>
    Public Property LabresultUrl As String = ""
  
End Class
End Namespace
