' Declares plain data-holding classes for a patient-facing API. Some are request shapes a caller
' fills in; the rest are response shapes built from nested lists of department, doctor and
' hospital records. Department, RecentDoctor and LabResult share one envelope: a success flag,
' apiVersion, message, a data payload and errorinfo. Every String property except memberId starts
' as an empty string, and every list or nested object is created with its owner, so a new object
' can be filled in place without first checking those members for Nothing.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace PatientAPI
    ''' <summary>
    ''' One department entry, used by both DepartmentData and SearchData.
    ''' </summary>
    Public Class DepartmentList
        Property departmentCode As String = ""
        Property departmentName As String = ""
        Property departmentShortCode As String = ""
        Property iconUrl As String = ""
    End Class
    ''' <summary>
    ''' Payload of Department. pageNo is an Integer here, so it reads 0 when never set, unlike the
    ''' String pageNo of DoctorListRequest.
    ''' </summary>
    Public Class DepartmentData
        Property departmentList As New List(Of DepartmentList)
        Property pageNo As Integer
    End Class
    ''' <summary>
    ''' Each of the three lists starts empty, so results can be appended directly and an unmatched
    ''' category still yields an empty list rather than Nothing.
    ''' </summary>
    Public Class SearchData
        Property hospitalList As New List(Of HospitalList)
        Property departmentList As New List(Of DepartmentList)
        Property doctorList As New List(Of DoctorrListt)
    End Class
    ''' <summary>
    ''' data and errorinfo are created with the envelope, so both exist even when success is False.
    ''' </summary>
    Public Class Department
        Property success As Boolean
        Property apiVersion As String = ""
        Property message As String = ""
        Property data As New DepartmentData
        Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' Combines doctor and hospital fields in one row. Rating, review count, latitude, longitude
    ''' and radius are all strings, so a consumer must parse them before comparing or doing
    ''' arithmetic.
    ''' </summary>
    Public Class RecentDoctorList
        Property doctorCode As String = ""
        Property doctorName As String = ""
        Property doctorShortName As String = ""
        Property description As String = ""
        Property departmentCode As String = ""
        Property departmentName As String = ""
        Property dpThumbUrl As String = ""
        Property dpUrl As String = ""
        Property rating As String = ""
        Property reviewCount As String = ""
        Property hospitalCode As String = ""
        Property hospitalName As String = ""
        Property hospitalAddress As String = ""
        Property hospitalIconUrl As String = ""
        Property hospitalLatitude As String = ""
        Property hospitalLongitude As String = ""
        Property hospitalRadius As String = ""
        Property doctorSalutation As String = ""


    End Class

    Public Class DefaultHospitalList
        Property hospitalCode As String = ""
        Property hospitalName As String = ""
        Property hospitalShortCode As String = ""
        Property hospitalAddress As String = ""
        Property iconUrl As String = ""
    End Class

    ''' <summary>
    ''' defaultHospital is instantiated empty, so "no default hospital" shows as blank fields rather
    ''' than Nothing.
    ''' </summary>
    Public Class RecentDoctorData
        Property recentDoctorList As New List(Of RecentDoctorList)
        Property defaultHospital As New DefaultHospitalList
    End Class
    Public Class RecentDoctor
        Property success As Boolean
        Property apiVersion As String = ""
        Property message As String = ""
        Property data As New RecentDoctorData
        Property errorinfo As New ErrorInfo
    End Class



    ''' <summary>
    ''' Carries the same fields as RecentDoctorList minus the coordinates, radius and salutation.
    ''' </summary>
    Public Class Doctordetails
        Property doctorCode As String = ""
        Property doctorName As String = ""
        Property doctorShortName As String = ""
        Property description As String = ""
        Property departmentCode As String = ""
        Property departmentName As String = ""
        Property dpThumbUrl As String = ""
        Property dpUrl As String = ""
        Property rating As String = ""
        Property reviewCount As String = ""
        Property hospitalCode As String = ""
        Property hospitalName As String = ""
        Property hospitalAddress As String = ""
        Property hospitalIconUrl As String = ""
    End Class

    ''' <summary>
    ''' Brackets let the reserved word Type serve as a property name. doctorDetails reuses the
    ''' RecentDoctorList shape.
    ''' </summary>
    Public Class LabResultDetails
        Property billNo As String = ""
        Property visitDate As String = ""
        Property [type] As String = ""

        Property pdfBuilderLink As String = ""
        Property doctorDetails As New RecentDoctorList
    End Class

    ''' <summary>
    ''' data holds a lablist object, not a list of LabResultDetails.
    ''' </summary>
    Public Class LabResult
        Property success As Boolean
        Property apiVersion As String = ""
        Property message As String = ""
        Property data As New lablist
        Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' Only memberId has no initializer, so it is Nothing until assigned, while the other filters
    ''' default to empty strings.
    ''' </summary>
    Public Class LabResultRequest
        Property memberId As String
        Property startDate As String = ""
        Property hospitalCode As String = ""
        Property doctorCode As String = ""

        Property consultationId As String = ""
        Property context As String = ""
    End Class
    ''' <summary>
    ''' pageNo arrives as a string, so it has to be parsed before it can be used as a number.
    ''' </summary>
    Public Class DoctorListRequest
        Property hospitalCode As String = ""
        Property departmentCode As String = ""

        Property pageNo As String = ""
        Property sort As String = ""
    End Class
    ''' <summary>
    ''' Doctor row keyed to its hospital only by hospitalCode, without the hospital's name or
    ''' address.
    ''' </summary>
    Public Class DoctorrListt
        Property hospitalCode As String = ""
        Property doctorCode As String = ""
        Property doctorName As String = ""
        Property doctorShortName As String = ""
        Property description As String = ""
        Property dpThumbUrl As String = ""
        Property dpUrl As String = ""
        Property rating As String = ""
        Property reviewCount As String = ""
        Property doctorSalutation As String = ""
    End Class


    Public Class DoctorList
        Property hospitalCode As String = ""
        Property hospitalName As String = ""
        Property hospitalAddress As String = ""
        Property hospitalIconUrl As String = ""
        Property doctorCode As String = ""
        Property doctorName As String = ""
        Property doctorShortName As String = ""
        Property description As String = ""
        Property dpThumbUrl As String = ""
        Property dpUrl As String = ""
        Property rating As String = ""
        Property reviewCount As String = ""
    End Class
End Namespace
