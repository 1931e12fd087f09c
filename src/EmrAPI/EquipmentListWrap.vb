' Wraps a list of EquipmentList items in one object. The list field starts as Nothing, and the
' setter stores whatever list reference it is given.
Namespace EmrAPI
Public Class EquipmentListWrap
    Private _equipmentList As List(Of EquipmentList)

    Public Property equipmentList() As List(Of EquipmentList)
        Get
            Return Me._equipmentList
        End Get
        Set(ByVal value As List(Of EquipmentList))
            Me._equipmentList = value
        End Set
    End Property
End Class

End Namespace
