' Holds a salutation list result. Salutation carries a success flag, apiVersion, message, an
' ErrorInfo and a SalutationData payload whose only member is a list of SalutationList entries.
' The payload and its list are created with the parent, so a new Salutation exposes
' data.saCodeList as an empty list with Count 0.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    Public Class SalutationData

        ''' <summary>
        ''' Begins empty rather than Nothing; the setter stores the given list reference as is, with
        ''' no check.
        ''' </summary>
        Private _saCodeList As New List(Of SalutationList)

        Public Property saCodeList() As List(Of SalutationList)
            Get
                Return _saCodeList
            End Get
            Set(ByVal value As List(Of SalutationList))
                _saCodeList = value
            End Set
        End Property

    End Class

    Public Class Salutation
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Created eagerly, so callers can add to data.saCodeList at once.
        ''' </summary>
        Private _data As New SalutationData
        Private _errorinfo As New ErrorInfo

        Public Property success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
            End Set
        End Property

        Public Property apiVersion() As String
            Get
                Return _apiVersion
            End Get
            Set(ByVal value As String)
                _apiVersion = value
            End Set
        End Property
        Public Property message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property
        Public Property data() As SalutationData
            Get
                Return _data
            End Get
            Set(ByVal value As SalutationData)
                _data = value
            End Set
        End Property


        Public Property errorinfo As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(value As ErrorInfo)
                _errorinfo = value
            End Set
        End Property


    End Class
End Namespace
