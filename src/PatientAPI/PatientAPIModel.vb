' Plain property classes for a patient API's requests and replies, with Newtonsoft.Json imported.
' Request objects carry a member identifier plus filters or paging values. Reply objects share one
' envelope: a success flag, API version, message, a typed data payload and error details. Payloads
' nest down to lists of consultations, prescriptions, radiology images and immunization chart
' entries. Nested objects and lists are created on construction, so a new reply can be walked
' without null checks. Most strings start empty, though some classes leave theirs Nothing; the
' classes hold no logic and need no call order.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace PatientAPI
''' <summary>
''' Per-appointment record combining booking status, time slot, teleconsultation link fields and the
''' patient. teleConsult has no initializer, so it starts False like any Boolean.
''' </summary>
Public Class appointmentInfoTime
    Public Property status As String = ""
    Public Property patientArrived As Boolean = False
    Public Property timeSlot As String = ""
    Public Property appointmentDate As String = ""
    Public Property timeStamp As String = ""
    Public Property bookingId As String = ""
    Public Property bookingDisplayId As String = ""
    Public Property teleConsult As Boolean
    Public Property teleConsultProvider As String = ""
    Public Property teleConsultId As String = ""
    Public Property teleConsultUrl As String = ""
    Public Property doctorDetails As New RecentDoctorList
    Public Property appointmentPdfLink As String = ""
    Public Property patientId As String = ""
    Public Property patientName As String = ""
End Class
Public Class consultationRequest
    Public Property memberId As String = ""
    Public Property startDate As String = ""
    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""
    ''' <summary>
    ''' Starts at -1 rather than 0, so an unset paging value can be told apart from a real zero;
    ''' pageIndex below follows the same rule.
    ''' </summary>
    Public Property listCount As Integer = -1
    Public Property pageIndex As Integer = -1
End Class
''' <summary>
''' Envelope for a list of consultations. data.results holds consultationListtwo entries, the
''' lighter shape without review, treatment or prescription links.
''' </summary>
Public Class consultationData
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New consultationDetails
    Public Property errorinfo As New ErrorInfo
End Class
Public Class consultationDetails
    Public Property startDate As String = ""
    Public Property endDate As String = ""
    Public Property results As New List(Of consultationListtwo)
End Class
Public Class consultationListtwo
    Public Property consultationId As String = ""
    Public Property visitDate As String = ""
    ''' <summary>
    ''' The empty parentheses change nothing; this is an ordinary Boolean property.
    ''' </summary>
    Public Property feedbackPending() As Boolean = False
    Public Property doctorDetails As New RecentDoctorList

End Class
''' <summary>
''' Full consultation record, carried singly in consultation.data. It adds review, treatment-summary
''' and prescription links to the list shape.
''' </summary>
Public Class consultationList
    Public Property consultationId As String = ""
    Public Property visitDate As String = ""
    Public Property feedbackPending() As Boolean = False
    Public Property doctorDetails As New RecentDoctorList
    Public Property myReview As New consultationmyreview
    Public Property treatmentSummary As New consultationTreatment
    Public Property prescription As New consultationPrescription
End Class
''' <summary>
''' Unlike most classes here, these strings have no initializer and stay Nothing until set.
''' </summary>
Public Class consultationmyreview
    Public Property doctorCode As String
    Public Property hospitalCode As String
    Public Property rating As String
    Public Property comment As String
    Public Property consultationId As String
End Class
Public Class consultationTreatment
    Public Property pdfBuilderLink As String
End Class
Public Class consultationPrescription
    Public Property pdfBuilderLink As String
End Class
''' <summary>
''' Identifies one consultation by member and consultation id, in place of the date, hospital and
''' doctor filters of consultationRequest.
''' </summary>
Public Class consultationRequestNew
    Public Property memberId As String
    Public Property consultationId As String
End Class
Public Class consultation
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New consultationList
    Public Property errorinfo As New ErrorInfo
End Class
''' <summary>
''' Same startDate, endDate and results shape as prescriptionList and consultationDetails, here over
''' LabResultDetails.
''' </summary>
Public Class lablist
    Public Property startDate As String
    Public Property endDate As String
    Public Property results As New List(Of LabResultDetails)
End Class
Public Class prescriptionRequest
    Public Property memberId As String
    Public Property startDate As String
    Public Property hospitalCode As String
    Public Property doctorCode As String
    ''' <summary>
    ''' Same -1 paging defaults as consultationRequest.
    ''' </summary>
    Public Property listCount As Integer = -1
    Public Property pageIndex As Integer = -1
End Class
Public Class prescription
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New prescriptionList
    Public Property errorinfo As New ErrorInfo
End Class
Public Class prescriptionDetails
    Public Property consultationId As String
    Public Property prescriptionId As String
    Public Property pdfBuilderLink As String
    Public Property timestamp As String
    Public Property visitDate As String
    ''' <summary>
    ''' A public field, not a property; Newtonsoft.Json still reads and writes public fields by
    ''' default.
    ''' </summary>
    Public doctorDetails As New Doctordetails
End Class
Public Class prescriptionList
    Public Property startDate As String
    Public Property endDate As String
    Public Property results As New List(Of prescriptionDetails)
End Class
Public Class RadiologyImageRequest
    Public Property memberId As String = ""
    Public Property billNo As String = ""
End Class
''' <summary>
''' Envelope for the radiology images of one bill. data.results groups images under titled entries,
''' each holding a thumbnail URL and a full image URL.
''' </summary>
Public Class RadiologyImage
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New RadiologyImageList
    Public Property errorinfo As New ErrorInfo
End Class
Public Class RadiologyImageList
    Public Property billNo As String = ""
    Public Property results As New List(Of RadiologyList)
End Class
Public Class RadiologyList
    Public Property title As String = ""
    Public Property id As String = ""
    Public Property images As New List(Of ImageList)
End Class
Public Class ImageList
    Public Property imageThumbUrl As String = ""
    Public Property imageUrl As String = ""
End Class
Public Class ImmuneRequest
    Public Property memberId As String = ""
    Public Property showOptional As String = ""
End Class
Public Class Immunization
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New ImmunizationDetails
    Public Property errorinfo As New ErrorInfo
End Class
Public Class ImmunizationDetails
    ''' <summary>
    ''' nextVaccine uses the same type as each chart entry. Like chart, it is created on
    ''' construction, so it is never Nothing on a new instance.
    ''' </summary>
    Public Property nextVaccine As New ImmunizationChartDetails
    Public Property chart As New List(Of ImmunizationChartDetails)

End Class

End Namespace
