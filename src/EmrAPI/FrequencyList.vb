' Plain data classes for a frequency lookup. The request carries doctor, hospital, favourites
' filter, search text and paging. The response pairs a success flag, version and error details
' with a wrapped list of Frequencies rows. No class has behaviour, and defaults come only from
' property initialisers.
Namespace EmrAPI
Public Class FrequencyListRequest
    Public Property doCode As String
    Public Property hospitalCode As String
    Public Property favourites As Boolean = False
    Public Property searchTerm As String
    ''' <summary>
    ''' Paging falls back to 50 rows and page 1 when left unset.
    ''' </summary>
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1
End Class
'=======================
Public Class FrequencyListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New FrequencyListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class FrequencyListWrap
    ''' <summary>
    ''' Stays Nothing until assigned, even though the response creates this wrapper.
    ''' </summary>
    Public Property frequencyList As List(Of Frequencies)
End Class

Public Class Frequencies
    Public Property frequencyDescription As String
    Public Property frequencyCode As String
    Public Property frequencyAlias As String
    Public Property fmCode As String
    Public Property quantity As String
    Public Property duration As String
    Public Property durationType As String
    Public Property autoTimeChange As String
    Public Property dosageCount As String
    Public Property favourites As String
    Public Property drRank As String
    Public Property firstDoseTime As String
    Public Property oneTimeOnly As String
    Public Property itemCode As String
    Public Property itemSlNo As String
    Public Property pdcSlNo As String
    Public Property editRequired As String
End Class
End Namespace
