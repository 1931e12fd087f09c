' Plain data containers with no behaviour of their own: a response envelope that carries a status,
' message, success flag, error text and a list of item records; a second wrapper around the same
' kind of list; and separate records for patient details, service orders with their line items,
' admission requests and reference requests. No class here validates, converts or links to
' another, so each field holds only what a caller assigns, and the defaults set below are what it
' reads until then.
Namespace EMRConnectAPI
    ''' <summary>
    ''' Every string starts as "" and success starts as False, so an envelope that was never filled
    ''' in reads as unsuccessful with empty text rather than Nothing. Because result starts as an
    ''' empty list, a caller can loop over it or Add to it without a null check.
    ''' </summary>
    Public Class K7ResponseData
        Public Property status As String = ""
        Public Property message As String = ""
        Public Property success As Boolean = False
        Public Property result As List(Of ItemDetails) = New List(Of ItemDetails)
        Public Property errorinfo As String = ""
    End Class
    ''' <summary>
    ''' Unlike the other records, these string properties have no initializer and stay Nothing until
    ''' set. Only result_code has a default, 0. The dates are plain strings and no format is
    ''' enforced.
    ''' </summary>
    Public Class ItemDetails
        Public Property RegNo As String
        Public Property PatientType As String
        Public Property RoomNo As String
        Public Property RoomType As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property MobileNo As String
        Public Property Bystander_MobileNo As String
        Public Property Nationality As String
        Public Property Email As String
        Public Property AdmitDate As String
        Public Property DischargeDate As String
        Public Property Triggerdate As String
        Public Property Status As String
        Public Property PatientStatus As String
        Public Property result_code As Integer = 0
        Public Property result_msg As String
    End Class
    ''' <summary>
    ''' Holds the same List(Of ItemDetails) type as K7ResponseData.result and also starts empty
    ''' rather than Nothing.
    ''' </summary>
    Public Class ItemListWrap
        Public Property itemList As List(Of ItemDetails) = New List(Of ItemDetails)
    End Class
    ''' <summary>
    ''' Every property is a String that defaults to "", including DOB and the phone numbers, so no
    ''' type or format is checked. A record that was never filled in yields empty strings, not
    ''' Nothing.
    ''' </summary>
    Public Class PatientDetails
        Public Property PatientID As String = ""
        Public Property ServiceNo As String = ""
        Public Property FullName As String = ""
        Public Property FirstName As String = ""
        Public Property MiddleName As String = ""
        Public Property LastName As String = ""
        Public Property PatientType As String = ""
        Public Property Gender As String = ""
        Public Property DOB As String = ""
        Public Property Salutation As String = ""
        Public Property Address1 As String = ""
        Public Property Address2 As String = ""
        Public Property Address3 As String = ""
        Public Property Address4 As String = ""
        Public Property LocalPhone As String = ""
        Public Property PermanentPhone As String = ""
        Public Property Nationality As String = ""
        Public Property NationalityCode As String = ""
        Public Property Email As String = ""
        Public Property Mobile As String = ""
        Public Property Fax As String = ""
        Public Property Region As String = ""
        Public Property Religion As String = ""
        Public Property Language As String = ""
        Public Property Occupation As String = ""
        Public Property PrAdd2 As String = ""
        Public Property Organisation As String = ""
        Public Property MaritalStatus As String = ""
        Public Property NextOfKin As String = ""
        Public Property KinRelation As String = ""
        Public Property PrAdd1 As String = ""
        Public Property PrAdd3 As String = ""
        Public Property Foreigner As String = ""
        Public Property CountryCode As String = ""
        Public Property BloodGorup As String = ""
        Public Property NationalID As String = ""
        Public Property HospitalCode As String = ""
        Public Property SchemeCode As String = ""
        Public Property PinCode As String = ""
        Public Property MLC As String = ""
        Public Property SourceInfo As String = ""
        Public Property Insurance As String = ""
        Public Property InsuranceCompany As String = ""
        Public Property DoctorCode As String = ""
    End Class
    Public Class ServiceDetails
        Public Property PatientID As String = ""
        Public Property DoctorCode As String = ""
        Public Property BedCode As String = ""
        Public Property LabCode As String = ""
        Public Property InpatientNo As String = ""
        Public Property VisitNo As String = ""
        Public Property ServiceNo As String = ""
        Public Property HospitalCode As String = ""
        Public Property Priority As String = ""
        Public Property VisitDate As String = ""
        Public Property UniqueRequestID As String = ""
        ''' <summary>
        ''' This list has no initializer, so unlike the other lists it is Nothing until assigned,
        ''' and code that adds line items must create it first. The property shares its name with
        ''' its element class ServiceDetailsList.
        ''' </summary>
        Public Property ServiceDetailsList As List(Of ServiceDetailsList)
    End Class
    ''' <summary>
    ''' A single line item of a service order. Quantity is a Double defaulting to 0, and the three
    ''' flags are strings that start as "N" rather than Booleans.
    ''' </summary>
    Public Class ServiceDetailsList
        Public Property Priority As String = ""
        Public Property ProcedureCode As String = ""
        Public Property Quantity As Double
        Public Property IsEdited As String = "N"
        Public Property IsRemoved As String = "N"
        Public Property IsSaved As String = "N"
        Public Property CancelReason As String = ""
    End Class
    ''' <summary>
    ''' Has the same fields as ReferenceDetails except that it has no RequestType. All of them are
    ''' strings defaulting to "".
    ''' </summary>
    Public Class AdmissionDetails
        Public Property PatientID As String = ""
        Public Property ReqToDoctorCode As String = ""
        Public Property ReqByDoctorCode As String = ""
        Public Property Remarks As String = ""
        Public Property ReqToDate As String = ""
        Public Property VisitslNo As String = ""
        Public Property RequestIpNo As String = ""
        Public Property EmergencyPatient As String = ""
        Public Property Reason As String = ""
        Public Property HospitalCode As String = ""
    End Class
    ''' <summary>
    ''' Matches AdmissionDetails field for field, plus RequestType. A value set on one class is not
    ''' carried over to the other.
    ''' </summary>
    Public Class ReferenceDetails
        Public Property PatientID As String = ""
        Public Property ReqToDoctorCode As String = ""
        Public Property ReqByDoctorCode As String = ""
        Public Property Remarks As String = ""
        Public Property ReqToDate As String = ""
        Public Property VisitslNo As String = ""
        Public Property RequestIpNo As String = ""
        Public Property RequestType As String = ""
        Public Property EmergencyPatient As String = ""
        Public Property Reason As String = ""
        Public Property HospitalCode As String = ""
    End Class

End Namespace
