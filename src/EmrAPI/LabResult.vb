' Lab-result data shapes come in two forms. EMRLabResult pairs a patient and date-range query with
' a response whose data nests LabResults into procedures, test types and single tests.
' EMRWebLabResult adds IpNo, DoCode and HoCode keys, and its response carries four URL strings
' instead of result rows. Each outer class repeats the success, apiVersion, data and errorinfo
' envelope, and its data is itself a full envelope.
Imports Microsoft.VisualBasic
Namespace EmrAPI
Public Class EMRLabResult
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' The inner response has its own success and errorinfo, so a caller sees two success flags,
    ''' both False by default.
    ''' </summary>
    Public Property data As EMRLabResultResponse = New EMRLabResultResponse()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()

    Public Property DateFrom As String
    Public Property DateTo As String
    Public Property PatientID As String
End Class

Public Class EMRWebLabResult
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As EMRLabResultWebResponse = New EMRLabResultWebResponse()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()

    Public Property PatientID As String
    Public Property IpNo As String
    Public Property DateFrom As String
    Public Property DateTo As String
    Public Property DoCode As String
    Public Property HoCode As String
End Class


Public Class EMRLabResultWebResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As LabResultWebWrap = New LabResultWebWrap()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()
End Class

Public Class EMRLabResultResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As LabResultWrap = New LabResultWrap()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()
End Class

Public Class LabResultWrap
    ''' <summary>
    ''' This list is Nothing until assigned, as are ProcedureData, TestType and Tests below.
    ''' </summary>
    Public Property labResults As List(Of LabResults)
End Class
Public Class LabResultWebWrap
    Public Property labResultUrl As String
    Public Property printUrl As String
    Public Property treeViewUrl As String
    Public Property tabularViewUrl As String
End Class


Public Class LabResults
    ''' <summary>
    ''' A date is stored both here and on each Procedure_Data, so it can be read at either level.
    ''' </summary>
    Property result_Date As String
    Property PrintURL As String
    Property ProcedureData As List(Of Procedure_Data)
End Class
Public Class Procedure_Data
    Property result_Date As String
    Property Name As String
    Property TestType As List(Of TestType)
End Class
Public Class TestType
    Property Name As String
    Property Tests As List(Of Test)
End Class
Public Class Test
    Property Name As String
    ''' <summary>
    ''' Result, NormalValue and the other test fields are strings, so any numeric comparison needs
    ''' parsing by the reader.
    ''' </summary>
    Property Result As String
    Property NormalValue As String
    Property Unit As String
    Property Remarks As String
    Property Advice As String
    Property WarningType As String
    Property ResultType As String
End Class
End Namespace
