' Holds userName and password as auto-properties, both Nothing until set.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    Public Class LoginRequest

        Public Property userName As String
        Public Property password As String

    End Class
End Namespace
