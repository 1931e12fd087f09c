' Error detail carried by the response envelopes: a numeric code that starts at 0 and a message
' that starts as Nothing. A fresh ErrorInfo therefore looks the same as one whose code was
' explicitly set to 0.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Namespace ChatbotAPI
    <DataContract()>
    Public Class ErrorInfo
        Private _code As Integer
        Private _message As String

        <DataMember()>
        Public Property code() As Integer
            Get
                Return _code
            End Get
            Set(ByVal value As Integer)
                _code = value
            End Set
        End Property

        <DataMember()>
        Public Property message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property
    End Class
End Namespace
