Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' What AppointmentBLL.GetFeesForPatient computes the fees for: the day and the doctor.
    ''' </summary>
    Partial Public Class AppFeeCalcDTO
        Public Property RequiredDate As Date
        Public Property Doctor As String = ""
    End Class

End Namespace
