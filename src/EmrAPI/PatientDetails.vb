' Flat holder for one patient's identity, contact, admission, doctor, insurance scheme and package
' fields, with no behavior of its own. Every property is a String with no initializer, so any
' field that is never assigned stays Nothing and readers must check each one.
Imports Microsoft.VisualBasic

Namespace EmrAPI
Public Class PatientDetails
    Public Property hospitalCode As String
    Public Property ipNo As String
    Public Property patientId As String
    Public Property patientName As String
    Public Property patientType As String
    Public Property gender As String
    ''' <summary>
    ''' dateOfBirth and age are separate strings, so nothing keeps them consistent and neither is
    ''' parsed as a date or number here.
    ''' </summary>
    Public Property dateOfBirth As String
    Public Property age As String
    Public Property address As String
    Public Property bloodGroup As String
    Public Property mobile As String
    Public Property email As String
    Public Property guardian As String
    Public Property fatherName As String
    Public Property motherName As String
    Public Property insuranceName As String
    Public Property nationality As String
    Public Property admitDate As String
    Public Property maritalStatus As String
    Public Property occupation As String
    Public Property doctorName As String
    Public Property doctorCode As String
    Public Property lastVisitedDoctor As String
    Public Property nursingStation As String
    Public Property nextOfKin As String
    Public Property nextOfKinRelation As String
    Public Property religion As String
    Public Property photoUrl As String
    Public Property bedNo As String
    Public Property district As String
    ''' <summary>
    ''' vip, like packageStatus and donor, is a String rather than a Boolean, so its accepted values
    ''' depend on whoever fills it.
    ''' </summary>
    Public Property vip As String
    Public Property schemeCode As String
    Public Property schemeName As String
    Public Property insuranceSlNo As String
    Public Property packageCode As String
    Public Property packageName As String
    Public Property packageStatus As String
    Public Property donor As String
End Class
End Namespace
