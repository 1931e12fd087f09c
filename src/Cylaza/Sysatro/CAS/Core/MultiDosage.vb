Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A dosage that can carry several frequencies in lstMultiFreqList, each a MultiFrequency with
    ''' its own ItemCode, FMCode, OMNSlNo and FreqTime fields.
    ''' </summary>
    Public Class MultiDosage

        Public Property FreqTime As String
        Public Property Dose As Integer
        Public Property ItemCode As String
        Public Property DosageCode As Integer
        Public Property OMNDays As Integer
        Public Property OMNSlNo As Integer
        Public Property IMNSlno As Integer
        Public Property PeriodType As String
        Public Property FMCode As String
        Public Property ExternalMedCode As Integer
        ''' <summary>
        ''' Starts as an empty list on each new instance, so items can be added without a null
        ''' check.
        ''' </summary>
        Public Property lstMultiFreqList As New List(Of MultiFrequency)

    End Class

End Namespace
