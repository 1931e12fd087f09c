' Wraps the ServiceEntryList rows of a previous-entry listing. The list starts as Nothing, and the
' setter stores the given reference.
Namespace EmrAPI
Public Class PreviousServiceEntryListWrap
    Private _serviceEntryList As List(Of ServiceEntryList)

    Public Property serviceEntryList() As List(Of ServiceEntryList)
        Get
            Return Me._serviceEntryList
        End Get
        Set(ByVal value As List(Of ServiceEntryList))
            Me._serviceEntryList = value
        End Set
    End Property
End Class

End Namespace
