' Carries the three lookup values mobNo, dateOfBirth and MRDNo as plain strings, each with a
' getter and setter and no checks or formatting.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    Public Class MRDRequest

        'mobNo	
        'dateOfBirth	
        'MRDNo	
        Private _mobNo As String

        Public Property mobNo() As String
            Get
                Return _mobNo
            End Get
            Set(ByVal value As String)
                _mobNo = value
            End Set
        End Property
        Private _dateOfBirth As String

        Public Property dateOfBirth() As String
            Get
                Return _dateOfBirth
            End Get
            Set(ByVal value As String)
                _dateOfBirth = value
            End Set
        End Property
        ''' <summary>
        ''' Only this field starts as ""; mobNo and dateOfBirth stay Nothing until assigned, and
        ''' dateOfBirth is kept as text with no date format enforced.
        ''' </summary>
        Private _MRDNo As String = ""

        Public Property MRDNo() As String
            Get
                Return _MRDNo
            End Get
            Set(ByVal value As String)
                _MRDNo = value
            End Set
        End Property


    End Class
End Namespace
