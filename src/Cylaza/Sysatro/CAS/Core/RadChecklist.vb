Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Each member is a String with no initializer, so an unset contrast or Mannitol field is
    ''' Nothing rather than "".
    ''' </summary>
    Public Class RadChecklist

        Public Property ProcCode As String
        Public Property IVContrast As String
        Public Property OralContrast As String
        Public Property RectalContrast As String
        Public Property Plain As String
        Public Property Mannitol As String
        Public Property RCOrder As String

    End Class

End Namespace
