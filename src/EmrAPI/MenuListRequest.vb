' Carries four text values for a menu list lookup as auto-properties, all Nothing until set.
Namespace EmrAPI
Public Class MenuListRequest

    Public Property hospitalCode As String
    Public Property patientId As String
    Public Property doCode As String
    Public Property ipNo As String
End Class

End Namespace
