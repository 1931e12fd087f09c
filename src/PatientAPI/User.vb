' Declares plain data-holder classes for the patient API: a user profile bundle with its linked
' family members, and an app-settings envelope carrying a success flag, message, settings payload
' and error object. None of the classes has methods. Other code fills them and nests them inside
' one another: userprofileinfoData holds a userprofileinfo, a DefaultHospitalList and a list of
' memberListinfo, while AppSettingsInfo wraps a SettingsList that holds EmergencyService entries.
' Many string properties start as empty strings, and most nested objects and lists are created on
' construction, so a new instance can usually be populated without null checks; the exceptions are
' noted where they occur.
Imports System.Web
Imports System.Web.Services
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web.Script.Services
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Math
Imports com.paytm.pg.merchant
Imports com.paytm.merchant.CheckSumServiceHelper
Imports MCPG.CCA.Util
Imports Razorpay.Api
Namespace PatientAPI


    ''' <summary>
    ''' Groups one user id with that user's profile, a default hospital object and a member list;
    ''' all three nested values are instantiated up front, so callers can set fields or Add members
    ''' directly.
    ''' </summary>
    Public Class userprofileinfoData
        Public Property userId As String = ""
        Public Property userProfile As userprofileinfo = New userprofileinfo
        Public Property defaultHospital As DefaultHospitalList = New DefaultHospitalList
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so a user with no members yields zero
        ''' entries and a loop over it needs no null guard.
        ''' </summary>
        Public Property memberList As List(Of memberListinfo) = New List(Of memberListinfo)
    End Class
    ''' <summary>
    ''' Carries the same personal, address and sa/sc fields as userprofileinfo, plus memberId but
    ''' without userName; copying values between the two types must allow for those two differences.
    ''' </summary>
    Public Class memberListinfo
        Public Property memberId As String = ""
        Public Property name As String = ""
        Public Property MRDNumber As String = ""
        Public Property gender As String = ""
        Public Property email As String = ""
        Public Property mobNo As String = ""
        ''' <summary>
        ''' Held as text, so no date format is enforced by this class.
        ''' </summary>
        Public Property dateOfBirth As String = ""
        Public Property dpUrl As String = ""
        Public Property dpThumbUrl As String = ""
        Public Property address1 As String = ""
        Public Property address2 As String = ""
        Public Property address3 As String = ""
        Public Property address4 As String = ""
        Public Property pinCode As String = ""
        Public Property saCode As String = ""
        Public Property saDescription As String = ""
        Public Property saAlias As String = ""
        Public Property sc_code As String = ""
        Public Property sc_name As String = ""
        ''' <summary>
        ''' Kept as a String rather than a Boolean, so whatever text is assigned passes through
        ''' unchanged, and an unset value is an empty string, not False.
        ''' </summary>
        Public Property booking_allowed As String = ""
    End Class

    Public Class userprofileinfo
        Public Property name As String = ""

        Public Property MRDNumber As String = ""
        Public Property gender As String = ""
        Public Property email As String = ""
        Public Property mobNo As String = ""
        Public Property dateOfBirth As String = ""

        Public Property dpUrl As String = ""
        Public Property dpThumbUrl As String = ""
        Public Property address1 As String = ""
        Public Property address2 As String = ""
        Public Property address3 As String = ""
        Public Property address4 As String = ""
        Public Property pinCode As String = ""
        Public Property userName As String = ""
        Public Property saCode As String = ""
        Public Property saDescription As String = ""
        Public Property saAlias As String = ""
        Public Property sc_code As String = ""
        Public Property sc_name As String = ""
        Public Property booking_allowed As String = ""


    End Class
    ''' <summary>
    ''' success and apiVersion have no initializer, so they read as False and Nothing until set,
    ''' while message is empty and data and errorinfo are pre-built objects.
    ''' </summary>
    Public Class AppSettingsInfo
        Public Property success As Boolean
        Public Property apiVersion As String
        Public Property message As String = ""
        Public Property data As SettingsList = New SettingsList
        Public Property errorinfo As ErrorInfo = New ErrorInfo

    End Class
    ''' <summary>
    ''' Every Boolean here defaults to False, so any flag not explicitly set reads as False.
    ''' </summary>
    Public Class SettingsList
        Public Property loginType As String = ""
        Public Property appointmentBookingType As String = ""
        Public Property signupMRDMandatory As Boolean
        Public Property appointmentCancelAvailable As Boolean
        ''' <summary>
        ''' Like appointmentGraceDays and tokenTracking, this is a String with no initializer, so it
        ''' stays Nothing rather than empty unless assigned.
        ''' </summary>
        Public Property appointmentDateLimit As String
        Public Property markArrivalAvailable As Boolean
        Public Property hostUrl As String = ""
        Public Property paymentHostUrl As String = ""
        ''' <summary>
        ''' The string properties from here through investigationResultType have no default, unlike
        ''' hostUrl and paymentHostUrl above, so unset ones remain Nothing.
        ''' </summary>
        Public Property aboutDescription As String
        Public Property hospitalWebsiteLink As String
        Public Property hospitalTCLink As String
        Public Property privacyPolicyLink As String
        Public Property pdfPasswordProtected As Boolean
        Public Property pdfPasswordHint As String
        Public Property investigationResultType As String
        Public Property showBookingId As Boolean
        Public Property defaultCountryCode As String
        Public Property pacsEnabled As Boolean
        Public Property teleConsultEnabled As Boolean
        Public Property billsScreenEnabled As Boolean
        Public Property appointmentHint As String = ""
        Public Property newUserRegHint As String = ""
        Public Property loginOptionLabel1 As String = ""
        Public Property loginOptionLabel2 As String = ""
        Public Property showTimeWithTokenBased As Boolean
        Public Property newsTabTitle As String = ""
        Public Property enableDoctorRating As Boolean
        Public Property memberMRDMandatory As Boolean
        Public Property existingPatientRegHint As String
        Public Property loginOptionLabel3 As String = ""
        Public Property consultHistoryEnabled As Boolean
        Public Property prescriptionHistoryEnabled As Boolean
        Public Property investigationHistoryEnabled As Boolean
        Public Property appointmentHistoryEnabled As Boolean
        Public Property immunizationChartEnabled As Boolean
        Public Property treatmentSummaryEnabled As Boolean
        Public Property feedbackFormEnabled As Boolean
        Public Property documentsEnabled As Boolean
        Public Property tokenTracking As String
        Public Property teleConsultProvider As String
        Public Property teleConsultUrl As String
        Public Property appointmentGraceDays As String
        Public Property emergencyButtonLabel As String
        ''' <summary>
        ''' Created empty, so a settings object with no emergency services still exposes a list;
        ''' newReleaseInfo is likewise pre-built.
        ''' </summary>
        Public Property emergencyServiceList As List(Of EmergencyService) = New List(Of EmergencyService)
        Public Property newReleaseInfo As NewRelease = New NewRelease
        Public Property enablemultipleapp As Boolean
        Public Property enableTokenNumb As Boolean
        Public Property enabledischargesummary As Boolean
        Public Property signupEmailmandatory As Boolean
        Public Property showDischargeSummary As Boolean
        Public Property enableDoctorLeavelist As Boolean
        Public Property doctorListUrl As String = ""
        Public Property hideAppointment As Boolean
        Public Property enableHealthPackageList As Boolean
    End Class
    ''' <summary>
    ''' One emergency service entry: a display name, an icon URL and a list of phone numbers.
    ''' </summary>
    Public Class EmergencyService

        Public Property name As String = ""
        Public Property iconUrl As String = ""
        ''' <summary>
        ''' Unlike the other list properties in this file, this one has no initializer and is
        ''' Nothing until assigned, so code adding numbers must create the list first.
        ''' </summary>
        Public Property phoneNumberList As List(Of String)
    End Class
End Namespace
