Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' One answer of a feedback (PATIENTFEEDBACKDETL): the question OptionSlNo of its group and
    ''' sub-group, the rating, a remark, whether action is asked (ActionReq Y or N).
    ''' </summary>
    Partial Public Class PFeedBackDetlDto
        Inherits DTO

        Public Property GroupId As Long
        Public Property SubGroupId As Long
        Public Property OptionSlNo As Long
        Public Property AnswerValue As Long
        Public Property Remarks As String = ""
        Public Property ActionReq As String = ""
    End Class

End Namespace
