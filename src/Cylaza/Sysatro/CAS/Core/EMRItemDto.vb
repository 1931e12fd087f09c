Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' An item of a patient's EMR for a visit (EMRITEM): its type, text and remarks.
    ''' </summary>
    Partial Public Class EMRItemDto

        Public Enum EMRItemType
            Summary
        End Enum

        Public Property ItemType As EMRItemType
        Public Property Description As String = ""
        Public Property Remarks As String = ""
    End Class

End Namespace
