Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IPProgressNotesDto

        ''' <summary>
        ''' The IRC_ fields and the other strings start as Nothing; IRN_DRAINAGEVOL and
        ''' IRN_PAINSCORE are the only numeric values.
        ''' </summary>
        Public Property CarePlan As String
        Public Property CV_SLNO As String
        Public Property IRC_DESIRED As String
        Public Property IRC_DIET As String
        Public Property IRC_DRAINAGE As String
        Public Property IRC_DRESSING As String
        Public Property IRC_MOTION As String
        Public Property IRC_NUTRITION As String
        Public Property IRC_PAIN As String
        Public Property IRC_POSTED As String
        Public Property IRC_REMARKS As String
        Public Property IRC_ROUNDSDO_CODE As String
        Public Property IRC_SLEEP As String
        Public Property IRC_URINE As String
        ''' <summary>
        ''' IRD_ROUNDSDATE and PrevVsdDate read as Date.MinValue until set.
        ''' </summary>
        Public Property IRD_ROUNDSDATE As Date
        ''' <summary>
        ''' The two Doubles start at 0, so an unset pain score cannot be told apart from a recorded
        ''' score of zero.
        ''' </summary>
        Public Property IRN_DRAINAGEVOL As Double
        Public Property IRN_PAINSCORE As Double
        Public Property NotesType As String
        Public Property PrevVsdDate As Date

    End Class

End Namespace
