' Holds the request and response classes that the EMR API code fills and reads for discharge
' cancellation, PAC results, patient file attachments and medical record links. Each response
' class follows the same envelope: success, apiVersion, a data wrapper and errorinfo. The data
' wrapper and errorinfo are created with the response object, and success starts as False. The
' lists inside the wrappers have no initializer, so they stay Nothing until something assigns
' them.
Namespace EmrAPI
''' <summary>
''' All five fields are strings with no defaults, so a new instance holds Nothing in each one until
''' it is assigned.
''' </summary>
Public Class Discharge_DoctorList

    Public Property DO_CODE As String
    Public Property DOC_QUAL As String
    Public Property DOC_NAME As String
    Public Property DOCODEEXST As String
    Public Property RANK As String

End Class
''' <summary>
''' Carries the identifiers named in the existing summaries together with paging values.
''' </summary>
Public Class CancelResultRequest
    ''' <summary>
    ''' Discharge Type Get Prepare_DischargeSummary
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Mode As String
    ''' <summary>
    ''' HD_SLNO Get Prepare_DischargeSummary
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PreparedDoCode As String
    ''' <summary>
    ''' NH_IPNO Used InPatient_Discharge_page
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IP_NO As String
    ''' <summary>
    ''' TRSL_NO Get From Prepare_DischargeSummary()
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TRSLNO As String
    ''' <summary>
    ''' CVSL_NO Get From NewGetCasesheet
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CVSLNO As String
    ''' <summary>
    ''' User_Code Used inPatient_Discharge_Page()
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property US_CODE As String
    ''' <summary>
    ''' DS_SLNO Value Get InPatient_Discharge_Page()
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DS_SLNO As String
    ''' <summary>
    ''' Get Select Doctor Name In Prepare_DischargeSummary
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RefDoCode As String
    ''' <summary>
    ''' Get Select Doctor Name In Prepare_DischargeSummary
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RefDocname As String
    ''' <summary>
    ''' Used Prepare_Discharge Summary Pages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SignedUserCode As String
    ''' <summary>
    ''' If the caller sets nothing, the request asks for page 1 with 50 items per page.
    ''' </summary>
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1

End Class
''' <summary>
''' A response that is created but never filled reports failure, because success starts as False.
''' The data and errorinfo objects already exist after construction.
''' </summary>
Public Class CancelResultResponse
    Public Property success() As Boolean = False
    Public Property apiVersion() As String = ""
    Public Property data() As New Listss
    Public Property errorinfo() As New ErrorInfo
End Class
Public Class Listss
    ''' <summary>
    ''' This list has no initializer, so it is Nothing until assigned, and code must check for that
    ''' before looping over it.
    ''' </summary>
    Public Property result() As List(Of ListResult)
End Class
Public Class ListResult
    Public Property Lresult() As String
End Class
''' <summary>
''' Holds the same user code and DS_SLNO pair that CancelResultRequest carries.
''' </summary>
Public Class DischargeSummaryDtoS
    Public Property US_CODE As String
    Public Property DS_SLNO As String
End Class
Public Class PACResultRequest
    Public Property PT_No As String
    Public Property HO_Code As String
End Class
Public Class PACResultRequestResponse
    Public Property success() As Boolean = False
    Public Property apiVersion() As String = ""
    ''' <summary>
    ''' The data object is built here, but its result list inside is still Nothing until assigned.
    ''' </summary>
    Public Property data() As New PACResultList
    Public Property errorinfo() As New ErrorInfo
End Class
Public Class PACResultList
    Public Property result() As List(Of PACResultListData)
End Class
Public Class PACResultListData
    Public Property PacDisplay As Boolean
    Public Property link As String
End Class
Public Class EMRFilelistResponse
    ''' <summary>
    ''' There is no explicit default here, but a Boolean still starts as False.
    ''' </summary>
    Public Property success() As Boolean
    Public Property apiVersion() As String = ""
    Public Property data() As New EMRFilelistswrap
    Public Property errorinfo() As New ErrorInfo
End Class
Public Class EMRFilelistswrap
    ''' <summary>
    ''' The response is nested as folders in this list, and each folder holds its own list of files.
    ''' </summary>
    Public Property fileAttachments() As List(Of EMRFilelists)
End Class
Public Class EMRFilelists
    Public Property folderId() As String
    Public Property folderName() As String
    Public Property files() As List(Of EMRFilelistData)
End Class
''' <summary>
''' Every field starts as an empty string, so an unset value reads as "" rather than Nothing.
''' </summary>
Public Class EMRFilelistData
    Public Property id As String = ""
    Public Property name As String = ""
    Public Property url As String = ""
    Public Property mimeType As String = ""
    Public Property documentDate As String = ""
    Public Property uploadDate As String = ""
    Public Property description As String = ""
End Class
Public Class EMRFilelistResquest
    Public Property patientid As String


End Class

Public Class MedicalRecordlistResquest
    Public Property departmentmenu As String
    Public Property PatientID As String
    Public Property DoCode As String
    ''' <summary>
    ''' VisitNo and HoCode start as empty strings, while the other three fields start as Nothing.
    ''' </summary>
    Public Property VisitNo As String = ""
    Public Property HoCode As String = ""

End Class
Public Class MedicalRecordlistResponse
    Public Property success() As Boolean
    Public Property apiVersion() As String = ""
    Public Property data() As New MedicalRecordlistswrap
    Public Property errorinfo() As New ErrorInfo
End Class
Public Class MedicalRecordlistswrap
    Public Property MedicalRecord() As List(Of MedicalRecordlists)
End Class
Public Class MedicalRecordlists
    Public Property displayname As String
    ''' <summary>
    ''' Each entry pairs one display name with a single detail object, not with a list of them.
    ''' </summary>
    Public Property Medicaldetails As MedicalRecordlistData
End Class
Public Class MedicalRecordlistData
    ''' <summary>
    ''' Both fields start empty, so an entry without a link returns "" rather than Nothing.
    ''' </summary>
    Public Property Subfoldername As String = ""
    Public Property Link As String = ""

End Class
End Namespace
