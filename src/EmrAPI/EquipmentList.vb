' Holds one equipment entry as two text values, a code and a display name. Each is kept in a
' private field behind a plain get/set property that stores and returns it unchanged, with no
' checks.
Namespace EmrAPI
Public Class EquipmentList
    Private _equipmentCode As String
    Private _equipmentName As String

    Public Property equipmentCode() As String
        Get
            Return Me._equipmentCode
        End Get
        Set(ByVal value As String)
            Me._equipmentCode = value
        End Set
    End Property

    Public Property equipmentName() As String
        Get
            Return Me._equipmentName
        End Get
        Set(ByVal value As String)
            Me._equipmentName = value
        End Set
    End Property
End Class

End Namespace
