' Describes one menu entry as four independent text values: name, keyword, menu id and snapshot.
' Each is kept in a private field behind a get/set property that stores and returns the value
' unchanged, so empty or Nothing values pass straight through.
Namespace EmrAPI
Public Class MenuList
    Private _name As String
    Private _keyword As String
    Private _menuId As String
    Private _snapShot As String

    Public Property name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    Public Property keyword() As String
        Get
            Return Me._keyword
        End Get
        Set(ByVal value As String)
            Me._keyword = value
        End Set
    End Property

    Public Property menuId() As String
        Get
            Return Me._menuId
        End Get
        Set(ByVal value As String)
            Me._menuId = value
        End Set
    End Property

    Public Property snapShot() As String
        Get
            Return Me._snapShot
        End Get
        Set(ByVal value As String)
            Me._snapShot = value
        End Set
    End Property
End Class
End Namespace
