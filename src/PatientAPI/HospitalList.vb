' Holds the request filters and result rows for hospital and department listings. HospitalData
' wraps one page of HospitalList rows together with its page number.
Namespace PatientAPI


Public Class HospitalListRequest
    Public Property doctorCode As String = ""
    Public Property departmentCode As String = ""
    ''' <summary>
    ''' pageNo is a String here but an Integer in HospitalData, so copying it across needs a
    ''' conversion.
    ''' </summary>
    Public Property pageNo As String = ""
    Public Property sort As String = ""
End Class

Public Class HospitalList


    Public Property hospitalCode As String = ""
    Public Property hospitalName As String = ""
    Public Property hospitalShortCode As String = ""
    Public Property hospitalAddress As String = ""
    Public Property iconUrl As String = ""
    ''' <summary>
    ''' Latitude, longitude and radius are stored as strings, so any numeric use has to parse them
    ''' first.
    ''' </summary>
    Public Property hospitalLatitude As String = ""
    Public Property hospitalLongitude As String = ""
    Public Property hospitalRadius As String = ""

End Class
Public Class HospitalData
    ''' <summary>
    ''' The empty constructor adds nothing: hospitalList is still set to an empty list by its
    ''' initializer.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property hospitalList As New List(Of HospitalList)
    Public Property pageNo As Integer

End Class

Public Class DepartmentListRequest
    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""
    Public Property pageNo As String = ""
    Public Property sort As String = ""
End Class

End Namespace
