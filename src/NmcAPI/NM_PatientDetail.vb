' Plain data holders with no logic of their own: a patient visit record, a response pairing
' Metadata with a list of Result items, a client-credentials request body, and the token reply.
' Callers fill and read the properties directly, so any validation or conversion happens outside
' these classes.
Imports Microsoft.VisualBasic

Namespace NmcAPI
Public Class PatientDetail
#Region "Public Variable"
    Public Property patient_name As String
    ''' <summary>
    ''' Age is held as a number while year_of_birth stays text, so the two are never checked against
    ''' each other here.
    ''' </summary>
    Public Property patient_age As Int32
    Public Property year_of_birth As String
    Public Property visit_id As String
    Public Property address As String
    Public Property patient_abha_id As String
    Public Property patient_identification_proof As String
    Public Property patient_identification_number As String
    Public Property patient_mobile_number As String
    Public Property transaction_type As String
    Public Property uhid_number As String
    Public Property department_admitted_name As String
    Public Property department_visited_name As String
    Public Property department_visited_code As String
    ''' <summary>
    ''' Kept as a String, so no date format is parsed or enforced by this class.
    ''' </summary>
    Public Property datetime_of_transaction As String
    Public Property admission_number As String
#End Region
End Class

Public Class ResponseData
#Region "Public Variable"
    Public Property metadata As Metadata
    Public Property result As List(Of Result)
#End Region
End Class

Public Class RequestBody
#Region "Public Property"
    Public Property client_id As String
    Public Property client_secret As String
    Public Property grant_type As String
#End Region
End Class

Public Class ResponseDataForToken
#Region "Public Property"
    Public Property access_token As String
    ''' <summary>
    ''' Integer that reads 0 until it is set.
    ''' </summary>
    Public Property expires_in As Integer
    Public Property token_type As String
#End Region
End Class
End Namespace
