' Defines the request and response objects for lab results. A ProcedureListRequest asks for
' procedures and is answered by a ProcedureList, whose data wraps a list of Procedures. An
' UpdateResultRequest sends TestResult entries for one sample and gets back an
' UpdateResultResponse holding TestResult entries. Every response carries the same success,
' message, apiVersion and ErrorInfo envelope.
Namespace LabResultAPI
    ''' <summary>
    ''' The filter fields have no defaults, so any the caller leaves unset stay Nothing, and
    ''' dateFrom is kept as text rather than a parsed date.
    ''' </summary>
    Public Class ProcedureListRequest
        Property facilityId As String
        Property sampleId As String
        Property analyzerId As String
        Property dateFrom As String

    End Class

    Public Class ProcedureList
        ''' <summary>
        ''' Starts as False with empty texts and pre-built data and errorinfo objects, so a response
        ''' that is never filled in still reads as a failure and has no null members.
        ''' </summary>
        Property success As Boolean = False
        Property message As String = ""
        Property apiVersion As String = ""
        Property data As New ProcedureListWrap
        Property errorinfo As New ErrorInfo
    End Class

    Public Class TestResult
        Property testCode As String = ""
        ''' <summary>
        ''' Numeric and character results are both strings that default to empty, so one result can
        ''' carry either or both.
        ''' </summary>
        Property resultNumeric As String = ""
        Property resultCharacter As String = ""
        Property billSerial As String = ""
        Property billItemSerial As String = ""
        Property testInitiatedTime As String = ""
        Property testCompletedTime As String = ""
        Property remarks As String = ""
        ''' <summary>
        ''' This per-result flag is False by default, so each entry in a response list can carry its
        ''' own outcome apart from the overall success.
        ''' </summary>
        Property updateStatus As Boolean = False
    End Class

    Public Class TestResultListWrap
        Property results As New List(Of TestResult)

    End Class

    Public Class ProcedureListWrap
        Property labProcedureList As New List(Of Procedures)
    End Class

    Public Class UpdateResultRequest
        Property facilityId As String = ""
        Property analyzerId As String = ""
        Property sampleId As String = ""
        Property patientId As String = ""
        Property results As New List(Of TestResult)
    End Class

    Public Class UpdateResultResponse
        Property success As Boolean = False
        Property message As String = ""
        Property apiVersion As String = ""
        Property errorinfo As New ErrorInfo
        Property data As New List(Of TestResult)
    End Class

    Public Class Procedures
        ''' <summary>
        ''' Every field, including an age split into year, month and day, is untyped text with no
        ''' default, so absent values are Nothing rather than empty.
        ''' </summary>
        Property testCode As String
        Property sampleTypeCode As String
        Property sendFlag As String
        Property billSerial As String
        Property billItemSerial As String
        Property patientId As String
        Property patientName As String
        Property gender As String
        Property yearAge As String
        Property monthAge As String
        Property dayAge As String
        Property dateOfBirth As String
        Property sampleId As String
        Property sampleDate As String
        Property doctorName As String
    End Class

    Public Class ErrorInfo
        ''' <summary>
        ''' When no error is filled in, the code defaults to 0 and the message to Nothing.
        ''' </summary>
        Property code As Integer
        Property message As String
    End Class


End Namespace
