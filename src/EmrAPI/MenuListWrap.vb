' Wraps a list of MenuList entries. The list is Nothing until the setter stores a list reference,
' and it keeps that same instance rather than a copy.
Namespace EmrAPI
Public Class MenuListWrap
    Private _menuList As List(Of MenuList)
    Public Property menuList() As List(Of MenuList)
        Get
            Return Me._menuList
        End Get
        Set(ByVal value As List(Of MenuList))
            Me._menuList = value
        End Set
    End Property
End Class
End Namespace
