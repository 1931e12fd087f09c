' Data-transfer classes for a patient API: request shapes carry client input, and most response
' shapes share one envelope of success, apiVersion, message, errorinfo and, where present, data.
' Nested objects and lists are created by initializers, so a freshly built response can be filled
' in place and never holds a Nothing collection. When serialized with Newtonsoft.Json, which is
' imported here, public properties and fields become JSON keys with their names as written.
Imports System.Collections.Generic
Imports System.Web
Imports Newtonsoft.Json

Namespace PatientAPI
''' <summary>
''' String members start as "" rather than Nothing, so an unset value serializes as an empty string;
''' optionalType defaults to False.
''' </summary>
Public Class ImmunizationChartDetails
    Property itemId As String = ""
    Property title As String = ""
    Property duration As String = ""
    Property age As String = ""
    Property takenDate As String = ""
    Property vaccineDate As String = ""
    Property optionalType As Boolean
End Class

''' <summary>
''' No initializers here, so any field left out of the request stays Nothing; the dates are plain
''' strings and no format is enforced in this class.
''' </summary>
Public Class LabresultChartRequest
    Property memberId  As String
    Property startDate As String
    Property endDate   As String
End Class

Public Class LabresultChartList
    Property success    As Boolean
    Property apiVersion As String = ""
    Property message    As String = ""
    ''' <summary>
    ''' data and errorinfo are built at construction, so callers can fill data.results directly
    ''' without first creating the containers.
    ''' </summary>
    Property data       As New Lablists
    Property errorinfo  As New ErrorInfo
End Class
Public Class Lablists
    ''' <summary>
    ''' Starts as an empty list, so a response with no lab results serializes as an empty array
    ''' rather than null.
    ''' </summary>
    Property results As New List(Of LabResults)
End Class
Public Class LabResults
    Property chartId As String = ""
    Property title As String = ""
    Property checkDate As String = ""
End Class
Public Class LabresultChartViewRequest
    Property memberId  As String
    Property chartId   As String
    Property startDate As String
    Property endDate   As String
End Class
Public Class LabresultChartView
    Property success    As Boolean
    Property apiVersion As String = ""
    Property message    As String = ""
    Property data       As New viewResults
    Property errorinfo  As New ErrorInfo
End Class
Public Class viewResults
    Property chartId As String = ""
    Property title As String = ""
    Property description As String = ""
    Property minValue As String = ""
    Property maxValue As String = ""
    Property unit As String = ""
    Property type As String = ""
    ''' <summary>
    ''' Unlike the other strings in this class, yScale has no initializer and stays Nothing unless
    ''' it is assigned.
    ''' </summary>
    Property yScale As String
    ''' <summary>
    ''' Two levels of nesting: each seriesData holds its own list of Labdata points, so a chart with
    ''' two series has two entries here, each with its own x/value pairs.
    ''' </summary>
    Property series As New List(Of seriesData)
End Class
Public Class seriesData
    Property data As New List(Of Labdata)
End Class
Public Class Labdata
    Property x As String = ""
    Property value As String = ""
End Class

Public Class UpdateUserdpRequest
    Property memberId  As String = ""
    Property dpBase64 As String = ""
End Class
Public Class DoctorReview
    Property success As Boolean
    Property apiVersion As String = ""
    ''' <summary>
    ''' message has no initializer here, so it is Nothing until set, while apiVersion starts as "".
    ''' </summary>
    Property message As String
    Property errorinfo As New ErrorInfo
    Property data As New DoctorReviewList
End Class
Public Class DoctorReviewList
    Property hospitalCode As String = ""
    Property doctorCode As String = ""
    Property nextPageId As String = ""
    Property reviews As New List(Of DoctorReviewData)
End Class
Public Class DoctorReviewData
    Property id As String = ""
    Property rating As String = ""
    Property description As String = ""
    Property userName As String = ""
    Property userDpThumbUrl As String = ""
    Property userId As String = ""
    Property timeStamp As String = ""
End Class
Public Class saveUserSettings
    Property success As Boolean
    Property apiVersion As String = ""
    Property message As String
    Property errorinfo As New ErrorInfo
End Class
Public Class saveUsersettingRequest
    ''' <summary>
    ''' Booleans default to False, so a flag left out of the request is read as False.
    ''' </summary>
    Property userNotification As Boolean
    Property memberNotification As Boolean
End Class
Public Class getUserSettings
    Property success As Boolean
    Property apiVersion As String = ""
    Property message As String
    Property data As New getUserSettingList
    Property errorinfo As New ErrorInfo
End Class

Public Class getUserSettingList
    Property userNotification As Boolean
    Property memberNotification As Boolean
End Class
Public Class webSettingsData
    Property authToken As String = ""
End Class
Public Class webSettingsRequest
    Property reqType As String = ""
End Class
Public Class webSettings
    Property success As Boolean
    Property apiVersion As String = ""
    Property message As String
    Property data As New webSettingsData
    Property errorinfo As New ErrorInfo
End Class
Public Class submitFeedbackDetails
    Property success As Boolean
    Property apiVersion As String = ""
    Property message As String = ""
    Property errorinfo As New ErrorInfo
End Class

Public Class submitFeedbackRequest
    Property memberId As String
    Property consultationId As String
    Property feedback As New List(Of submitFeedbackRequestlist)
End Class
Public Class submitFeedbackRequestlist
    Property groupId As String
    Property subGroupId As String
    Property questionId As String
    Property rating As String
    Property comment As String
    Property actionRequired As String
End Class
''' <summary>
''' Declared as public fields rather than properties; Newtonsoft.Json serializes public fields by
''' default as well.
''' </summary>
Public Class JSON_result
    Public authToken As String = ""
    Public authId As String = ""
End Class
Public Class appointmentMarkRequest
    Property hospitalCode As String
    Property bookingId As String
    Property memberId As String
    Property doctorCode As String
End Class
Public Class appointmentMarkArrivalDetails
    Property success As Boolean
    Property apiVersion As String = ""
    Property message As String = ""
    Property errorinfo As New ErrorInfo
End Class
Public Class DoctorTokenTime
    Property success As Boolean
    Property apiVersion As String = ""
    Property message As String = ""
    ''' <summary>
    ''' Carries a plain errormessage string in addition to the errorinfo object, so a response from
    ''' this class can report an error in either member.
    ''' </summary>
    Property errormessage As String = ""
    Property errorinfo As New ErrorInfo
    Property data As New GetTokenTimeSlotList
End Class

End Namespace
