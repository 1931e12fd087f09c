Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' One frequency entry, held in IPPrescMedDto.lstFreqList; all five properties are Strings that
    ''' start as Nothing.
    ''' </summary>
    Public Class Frequency

        Public Property ItemCode As String
        Public Property FreqId As String
        Public Property FreqTime As String
        Public Property FMCode As String
        Public Property FreqDesc As String

    End Class

End Namespace
