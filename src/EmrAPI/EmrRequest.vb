' Defines plain data classes for an EMR API covering progress notes, ICD description lookup and
' selection, patient diagnosis lists and diagnosis favourites, and none of them holds logic. Each
' response class shares one envelope shape: a success flag, an apiVersion string, a data payload
' and an errorinfo object. Several responses use the matching request type as their payload, so
' the returned data has the same fields that were sent. Most fields are Strings, so dates, scores
' and flags travel as text, and any parsing or checking happens in the code that uses these
' classes.
Imports System.Web
Imports CylazaFx40.Sysatro.CAS.Domain
Imports Newtonsoft.Json

Namespace EmrAPI
    ''' <summary>
    ''' ProgressNote holds the same clinical fields as ProgressNoteRequest but identifies people
    ''' through User and Doctor objects rather than the request's doCode and preparedBy strings.
    ''' </summary>
    Public Class ProgressNote
        Public Property hospitalCode As String
        Public Property slNo As String
        Public Property ipNo As String
        Public Property patientId As String
        Public Property notes As String
        Public Property notesDate As String
        Public Property pain As String
        Public Property sleep As String
        Public Property motion As String
        Public Property urine As String
        Public Property drainage As String
        Public Property drainageVolume As String
        Public Property posted As String
        Public Property desired As String
        Public Property dressing As String
        Public Property diet As String
        Public Property painScore As String
        Public Property nutrition As String
        Public Property carePlan As String
        ''' <summary>
        ''' notesType starts as an empty string while the other String fields start as Nothing, so
        ''' on a new instance an unset notes type reads differently from the other unset fields.
        ''' </summary>
        Public Property notesType As String = ""
        Public Property createdUser As User
        Public Property doctorDetails As Doctor
    End Class

    Public Class ProgressNoteResponse
        ''' <summary>
        ''' A newly built response reports failure until success is set True. data and errorinfo are
        ''' created up front, so reading their members on a fresh response does not hit a null
        ''' reference.
        ''' </summary>
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' The payload type is ProgressNoteRequest, not ProgressNote, so this response carries
        ''' doCode and preparedBy strings instead of User and Doctor objects.
        ''' </summary>
        Public Property data As ProgressNoteRequest = New ProgressNoteRequest
        Public Property errorinfo As ErrorInfo = New ErrorInfo
    End Class

    Public Class ProgressNoteRequest
        Public Property hospitalCode As String
        Public Property slNo As String
        Public Property ipNo As String
        Public Property patientId As String
        Public Property doCode As String
        Public Property notes As String
        Public Property notesDate As String
        Public Property pain As String
        Public Property sleep As String
        Public Property motion As String
        Public Property urine As String
        Public Property drainage As String
        Public Property drainageVolume As String
        Public Property posted As String
        Public Property desired As String
        Public Property dressing As String
        Public Property diet As String
        Public Property painScore As String
        Public Property nutrition As String
        Public Property carePlan As String
        Public Property notesType As String = ""
        Public Property preparedBy As String = ""
    End Class

    Public Class IcdDescriptionListRequest
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        ''' <summary>
        ''' Unless overridden, a request carries listCount 50, pageIndex 1, favourites "N" and an
        ''' empty entryMode, while both filter strings, version and opIP stay Nothing.
        ''' </summary>
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property sIcdNameFilter As String
        Public Property sIcdCodeFilter As String
        Public Property favourites As String = "N"
        Public Property version As String
        Public Property opIP As String
        Public Property entryMode As String = ""
    End Class

    Public Class IcdDescriptionListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As IcdDescriptionListWrap = New IcdDescriptionListWrap
        Public Property errorinfo As ErrorInfo = New ErrorInfo
    End Class

    Public Class IcdDescriptionListWrap
        ''' <summary>
        ''' The list is not created here, so it stays Nothing until assigned, and callers must check
        ''' it before iterating.
        ''' </summary>
        Public Property icdDescriptionList As List(Of IcdDescription)
    End Class

    Public Class IcdDescription
        Public Property description As String
        Public Property code As String
        Public Property remark As String
        Public Property itemCode As String
        Public Property version As String
        ''' <summary>
        ''' favourite and excluded are text here, unlike the Boolean favourite in
        ''' DiagnosisFavouritesAddRequestList.
        ''' </summary>
        Public Property favourite As String
        Public Property excluded As String

    End Class

    Public Class IcdDescriptionAddListRequest
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property ipNo As String
        Public Property patientId As String
        Public Property cvSlNo As String
        Public Property trSlNo As String
        Public Property visitDate As String
        Public Property ipOtherDiagnosis As String
        ''' <summary>
        ''' This list also stays Nothing until assigned. Each entry carries the code, version, type,
        ''' level, catCode and removed fields that Diagnosis also exposes.
        ''' </summary>
        Public Property icdDescriptionAddList As List(Of IcdDescriptionAddList)
    End Class

    Public Class IcdDescriptionAddList
        Public Property code As String
        Public Property version As String
        Public Property type As String
        Public Property level As String
        Public Property catCode As String
        ''' <summary>
        ''' removed is a String rather than a Boolean, so its accepted values are set by whatever
        ''' fills or reads it.
        ''' </summary>
        Public Property removed As String
    End Class


    Public Class IcdDescriptionAddListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' The payload reuses the request type, so the response data has the same shape as the
        ''' submitted request.
        ''' </summary>
        Public Property data As IcdDescriptionAddListRequest = New IcdDescriptionAddListRequest
        Public Property errorinfo As ErrorInfo = New ErrorInfo
    End Class

    Public Class DiagnosisListRequest
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property cvSlNo As String
        Public Property trSlNo As String
        Public Property admitDate As String
    End Class

    Public Class DiagnosisListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As DiagnosisListWrap = New DiagnosisListWrap
        Public Property errorinfo As ErrorInfo = New ErrorInfo
    End Class

    Public Class DiagnosisListWrap
        ''' <summary>
        ''' diagnosisList is Nothing until assigned, and otherDiagnosis holds a single free-text
        ''' value alongside the coded list.
        ''' </summary>
        Public Property diagnosisList As List(Of Diagnosis)
        Public Property otherDiagnosis As String
    End Class

    Public Class Diagnosis
        ''' <summary>
        ''' orderId is an Integer, so it reads 0 when not set rather than Nothing.
        ''' </summary>
        Public Property orderId As Integer
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        Public Property doctorName As String
        Public Property visitDate As String
        Public Property favourite As String
        Public Property excluded As String
        Public Property slNo As String
        Public Property code As String
        Public Property description As String
        Public Property version As String
        Public Property type As String
        Public Property level As String
        Public Property catCode As String
        Public Property removed As String
    End Class

    Public Class DiagnosisFavouritesAddRequestList
        Public Property doCode As String
        Public Property code As String
        Public Property version As String
        ''' <summary>
        ''' favourite is a Boolean defaulting to False here, whereas IcdDescription and Diagnosis
        ''' carry favourite as a String.
        ''' </summary>
        Public Property favourite As Boolean
    End Class

    Public Class DiagnosisFavouritesAddResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' As with the other responses, the payload is the request type itself, created up front so
        ''' it is never Nothing on a new response.
        ''' </summary>
        Public Property data As DiagnosisFavouritesAddRequestList = New DiagnosisFavouritesAddRequestList
        Public Property errorinfo As ErrorInfo = New ErrorInfo
    End Class
End Namespace
