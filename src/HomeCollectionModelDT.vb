' PackageInfo returns a list of PackageInfoList rows, each describing one package with its code,
' texts, amount and booking number.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class PackageInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property PackageCode As String
    ''' <summary>
    ''' Starts as an empty list on construction, so a new instance never holds Nothing here.
    ''' </summary>
    <DataMember()>
    Public Property PackageInfoList As New List(Of PackageInfoList)


End Class

Public Class PackageInfoList

    <DataMember()>
    Public Property Code As String
    <DataMember()>
    Public Property Description As String
    ''' <summary>
    ''' Amount is a string here, unlike the Integer fees in PatientInfo.
    ''' </summary>
    <DataMember()>
    Public Property Amount As String
    <DataMember()>
    Public Property PackageName As String
    <DataMember()>
    Public Property Bookingno As String
    <DataMember()>
    Public Property PackageDescription As String
    <DataMember()>
    Public Property PackgeDetails As String


End Class
