' Defines the radiology exchange objects. A StudyStatusRequest reports a study's status by
' accession number and is answered by a StudyStatusResponse. RISPatientDetails sends a patient
' with its studies and is answered by a RISResponse carrying an orderId. Both responses reuse the
' ErrorInfo envelope from the lab models.
Namespace LabResultAPI


    Public Class StudyStatusRequest
        Property patientId As String

        Property accessionNo As String
        ''' <summary>
        ''' status and completedTime default to empty text, while patientId and accessionNo start as
        ''' Nothing.
        ''' </summary>
        Property status As String = ""
        Property completedTime As String = ""

    End Class


    Public Class StudyStatusResponse
        Property success As Boolean = False
        Property message As String = ""
        Property apiVersion As String = ""
        Property data As New RadilogyResultStatus
        Property errorinfo As New ErrorInfo

    End Class

    Public Class RadilogyResultStatus
        Property studyStatus As Boolean = False
    End Class


    Public Class RISPatientDetails

        Property patientId As String = ""
        Property patientName As String = ""
        Property age As String = ""
        Property gender As String = ""

        Property dob As String = ""
        Property hospitalCode As String = ""
        ''' <summary>
        ''' This list has no initializer, so it is Nothing until assigned and callers must create it
        ''' before adding studies; RISResponse.studies behaves the same way.
        ''' </summary>
        Property studies As List(Of studies)

    End Class

    Public Class studies

        Property [procedure] As String = ""
        Property modality As String = ""
        Property accessionNo As String = ""
    End Class

    Public Class RISResponse
        Property success As Boolean = False
        Property message As String = ""
        Property apiVersion As String = ""
        Property errorinfo As New ErrorInfo
        Property orderId As String = ""
        Property studies As List(Of studies)
    End Class


End Namespace
