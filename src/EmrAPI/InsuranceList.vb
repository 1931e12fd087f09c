Namespace EmrAPI
''' <summary>
''' Represents the request object for retrieving an insurance list.
''' </summary>
Public Class InsuranceListRequest

    ''' <summary>
    ''' Gets or sets the hospital code.
    ''' </summary>
    Public Property hospitalCode As String

    ''' <summary>
    ''' Gets or sets the patient ID.
    ''' </summary>
    Public Property patientId As String

    ''' <summary>
    ''' Gets or sets the patient name.
    ''' </summary>
    Public Property patientName As String

    ''' <summary>
    ''' Gets or sets the list of doctor codes.
    ''' </summary>
    Public Property doctorCodes As List(Of String)

    ''' <summary>
    ''' Gets or sets the list of nursing station codes.
    ''' </summary>
    Public Property nsCodes As List(Of String)

    ''' <summary>
    ''' Gets or sets the list of department codes.
    ''' </summary>
    Public Property dpCodes As List(Of String)

    ''' <summary>
    ''' Gets or sets the list of patient types.
    ''' </summary>
    Public Property patientTypes As List(Of String)

    ''' <summary>
    ''' Gets or sets the count of items to be returned in the list.
    ''' </summary>
    Public Property listCount As Integer = 50

    ''' <summary>
    ''' Gets or sets the index of the page to be retrieved.
    ''' </summary>
    Public Property pageIndex As Integer = 1

    ''' <summary>
    ''' Gets or sets the search term used for filtering the insurance list.
    ''' </summary>
    Public Property searchTerm As String

    ''' <summary>
    ''' Gets or sets the field used for sorting the insurance list.
    ''' </summary>
    Public Property orderBy As String

    ''' <summary>
    ''' Gets or sets the field used for grouping the insurance list.
    ''' </summary>
    Public Property groupBy As String

    ''' <summary>
    ''' Gets or sets the list of patient statuses.
    ''' </summary>
    Public Property patientStatus As List(Of String)

End Class
''' <summary>
''' Represents the response object for retrieving an insurance list.
''' </summary>
Public Class InsuranceListResponse
    ''' <summary>
    ''' Indicates whether the retrieval was successful.
    ''' </summary>
    Public Property success() As Boolean = False
    ''' <summary>
    ''' Indicates the message for response retrieval
    ''' </summary>
    Public Property message() As String = ""
    ''' <summary>
    ''' Gets or sets the API version used for the request.
    ''' </summary>
    Public Property apiVersion() As String = ""
    ''' <summary>
    ''' Gets or sets the data wrapper containing the insurance list.
    ''' </summary>
    Public Property data() As New InsuranceListWrap

    ''' <summary>
    ''' Gets or sets the error information returned in the response.
    ''' </summary>
    Public Property errorinfo() As New ErrorInfo

End Class
''' <summary>
''' Represents the wrapper object for insurance data.
''' </summary>
Public Class InsuranceListWrap
    ''' <summary>
    ''' Gets or sets the list of insurance data.
    ''' </summary>
    Public Property InsuranceList() As New List(Of Insurancedata)
End Class
''' <summary>
''' Represents the insurance data object.
''' </summary>
Public Class Insurancedata
    ''' <summary>
    ''' Initializes a new instance of the Insurancedata class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gets or sets the IPNO of the insurance data.
    ''' </summary>
    Public Property ipno() As String = ""
    ''' <summary>
    ''' Gets or sets the patient ID associated with the insurance data.
    ''' </summary>
    Public Property patientId() As String = ""

    ''' <summary>
    ''' Gets or sets the patient name associated with the insurance data.
    ''' </summary>
    Public Property patientName As String

    ''' <summary>
    ''' Gets or sets the nursing station information.
    ''' </summary>
    Public Property nursingStation As NursingStation

    ''' <summary>
    ''' Gets or sets the bed number associated with the insurance data.
    ''' </summary>
    Public Property bedNo As String

    ''' <summary>
    ''' Gets or sets the admit date of the patient.
    ''' </summary>
    Public Property admitDate As String

    ''' <summary>
    ''' Gets or sets the age of the patient.
    ''' </summary>
    Public Property age As String

    ''' <summary>
    ''' Gets or sets the gender of the patient.
    ''' </summary>
    Public Property gender As String

    ''' <summary>
    ''' Gets or sets the nationality of the patient.
    ''' </summary>
    Public Property nationality As String

    ''' <summary>
    ''' Gets or sets the reason for the insurance data.
    ''' </summary>
    Public Property reason As String

    ''' <summary>
    ''' Gets or sets the doctor associated with the insurance data.
    ''' </summary>
    Public Property doctor As Doctor

    ''' <summary>
    ''' Gets or sets the department information.
    ''' </summary>
    Public Property department As Department

    ''' <summary>
    ''' Gets or sets the patient type.
    ''' </summary>
    Public Property patientType As PatientType

    ''' <summary>
    ''' Gets or sets the status of the insurance data.
    ''' </summary>
    Public Property status As String
    ''' <summary>
    ''' InsCode has no initializer and stays Nothing when unset. By contrast, ipno and patientId
    ''' start as "", and the nested nursingStation, doctor, department and patientType objects stay
    ''' Nothing until they are assigned.
    ''' </summary>
    Public Property InsCode As String
End Class
''' <summary>
''' None of these fields has a default, so any that the caller omits are Nothing. admitDate is a
''' plain String, so no date format is enforced at this level, and whatever text arrives is passed
''' along unchanged.
''' </summary>
Public Class MedicationSheetRequest
    ''' <summary>
    ''' Gets or sets the patientId.
    ''' </summary>
    Public Property patientId As String
    ''' <summary>
    ''' Gets or sets the ipNo.
    ''' </summary>
    Public Property ipNo As String
    ''' <summary>
    ''' Gets or sets the doCode.
    ''' </summary>
    Public Property doCode As String
    ''' <summary>
    ''' Gets or sets the hospital code.
    ''' </summary>
    Public Property hospitalCode As String
    ''' <summary>
    ''' Gets or sets the cvSlNo.
    ''' </summary>
    Public Property cvSlNo As String
    ''' <summary>
    ''' Gets or sets the trSlNo.
    ''' </summary>
    Public Property trSlNo As String
    ''' <summary>
    ''' Gets or sets the admitDate.
    ''' </summary>
    Public Property admitDate As String
End Class
Public Class MedicationSheetResponse
    ''' <summary>
    ''' success starts as False, so a response returned without being completed reports failure.
    ''' </summary>
    Public Property success() As Boolean = False
    Public Property apiVersion() As String = ""
    ''' <summary>
    ''' data is created with the response and its Link starts as "", so a sheet with no link carries
    ''' an empty string rather than Nothing.
    ''' </summary>
    Public Property data() As New medicalSheet
    Public Property errorinfo() As New ErrorInfo
End Class
''' <summary>
''' It holds a single link rather than a list, unlike the other result wrappers in this namespace.
''' </summary>
Public Class medicalSheet
    Public Property Link As String = ""
End Class
End Namespace
