' Defines the data contracts that the EMR connect operations return. Each class is a flat record
' holding an error code and message, the API version and the identifiers produced by one generate
' call. The classes hold no logic and share no state. A service fills the properties, and the data
' contract serializer writes every DataMember property under its property name exactly as spelled.
Imports System.Runtime.Serialization

Namespace EMRConnectAPI

    ''' <summary>
    ''' String members start as empty strings, so a response built in code serializes them as empty
    ''' text rather than null. This initializer does not run when the serializer rebuilds an
    ''' instance from incoming data.
    ''' </summary>
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.EMRConnectAPI")>
    Public Class GeneratePatientResponse
        <DataMember()>
        Public Property errorCode As String = ""
        <DataMember()>
        Public Property errorMessage As String = ""
        <DataMember()> _
        Public Property apiVersion As String = ""
        <DataMember()>
        Public Property PatientID As String = ""
    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.EMRConnectAPI")>
    Public Class GenerateServiceResponse
        <DataMember()>
        Public Property errorCode As String = ""
        <DataMember()>
        Public Property errorMessage As String = ""
        <DataMember()> _
        Public Property apiVersion As String = ""
        <DataMember()>
        Public Property PatientID As String = ""
        <DataMember()>
        Public Property ProcedureCode As String = ""
        <DataMember()>
        Public Property ServiceNo As String = ""
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.EMRConnectAPI")>
    Public Class GenerateAdmissionResponse
        <DataMember()>
        Public Property errorCode As String = ""
        <DataMember()>
        Public Property errorMessage As String = ""
        <DataMember()> _
        Public Property apiVersion As String = ""
        <DataMember()>
        Public Property PatientID As String = ""
    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.EMRConnectAPI")>
    Public Class GenerateReferenceResponse
        <DataMember()>
        Public Property errorCode As String = ""
        <DataMember()>
        Public Property errorMessage As String = ""
        <DataMember()> _
        Public Property apiVersion As String = ""
        <DataMember()>
        Public Property PatientID As String = ""

    End Class

    ''' <summary>
    ''' Besides the shared fields, a drug response also carries an item code and a request number.
    ''' No Name is set on any DataMember, so renaming a property here changes the member name that
    ''' clients read.
    ''' </summary>
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.EMRConnectAPI")>
    Public Class GenerateDrugResponse
        <DataMember()>
        Public Property errorCode As String = ""
        <DataMember()>
        Public Property errorMessage As String = ""
        <DataMember()> _
        Public Property apiVersion As String = ""
        <DataMember()>
        Public Property ItemCode As String = ""
        <DataMember()>
        Public Property PatientID As String = ""
        <DataMember()>
        Public Property RequestNo As String = ""
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.EMRConnectAPI")>
    Public Class GenerateClinicalResponse
        <DataMember()>
        Public Property errorCode As String = ""
        <DataMember()>
        Public Property errorMessage As String = ""
        <DataMember()> _
        Public Property apiVersion As String = ""
        <DataMember()>
        Public Property PatientID As String = ""

    End Class
End Namespace
