Imports Microsoft.VisualBasic

Namespace PatientAPI


    ''' <summary>
    ''' success starts False and data starts as an empty signupinfo. A failed sign-up that never
    ''' fills data still gives "" for data.userId instead of a null reference error.
    ''' </summary>
    Public Class signupdto

        Private _success As Boolean
        ''' <summary>
        ''' apiVersion and message start "" and carry whatever text the caller assigns, and nothing
        ''' here ties message to the value of success.
        ''' </summary>
        Private _apiVersion As String = ""
        Private _message As String = ""
        Private _data As New signupinfo
        ''' <summary>
        ''' _errorinfo is created along with the object, as _data is, so its members can be read
        ''' without a Nothing check unless a caller assigns Nothing.
        ''' </summary>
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
        ''' <summary>
        ''' data returns the stored signupinfo object itself, so a change made through data.userId
        ''' alters this object's own signupinfo.
        ''' </summary>
        Public Property data() As signupinfo
            Get
                Return _data
            End Get
            Set(ByVal value As signupinfo)
                ' The setter replaces the whole signupinfo object. Assigning Nothing undoes the
                ' empty default, and a later read of data.userId then throws a
                ' NullReferenceException.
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

    ''' <summary>
    ''' All four fields start "". An empty userId is the only sign in this class that no account id
    ''' was set.
    ''' </summary>
    Public Class signupinfo
        Private _userId As String = ""
        ''' <summary>
        ''' mobNo, userName and name reuse the names in SignupRequest, so a handler can copy them
        ''' across one to one, but nothing here does that copying.
        ''' </summary>
        Private _mobNo As String = ""
        Private _userName As String = ""
        Private _name As String = ""


        ''' <summary>
        ''' userId has no format rule, so any string, including "", is accepted.
        ''' </summary>
        Public Property userId() As String
            Get
                Return _userId
            End Get
            Set(ByVal value As String)
                _userId = value
            End Set
        End Property
        Public Property mobNo() As String
            Get
                Return _mobNo
            End Get
            Set(ByVal value As String)
                _mobNo = value
            End Set
        End Property

        Public Property userName() As String
            Get
                Return _userName
            End Get
            Set(ByVal value As String)
                _userName = value
            End Set
        End Property
        Public Property name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property
    End Class


End Namespace
