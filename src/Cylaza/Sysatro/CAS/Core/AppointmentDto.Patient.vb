Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class AppointmentDto

        ''' <summary>
        ''' The scheme (SC_CODE) of the member the appointment is for.
        ''' </summary>
        Public Property adc_sccode As String = ""

    End Class

End Namespace
