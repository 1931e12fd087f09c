Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' One result of a lab analyser for a test of a sample (LABRESULT).
    ''' </summary>
    Partial Public Class LabResultUpdation
        Public Property EquipmentID As String = ""
        Public Property PortNo As String = ""
        Public Property SampleNo As String = ""
        Public Property SubTestCode As String = ""
        Public Property MainTestCode As String = ""
        Public Property CharacterResult As String = ""
        Public Property NumericResult As Double
        Public Property SerialNo As String = ""
        Public Property BillNo As String = ""
    End Class

End Namespace
