Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' Conditions for a BLL's Retrieve or RetrieveAsDt: a field (the DTO property name), an
    ''' operator, a value, and the word that joins it to the next condition ("And", "Or" or "").
    ''' </summary>
    Public Class Criteria

        Public Class Condition
            Public Property Field As String
            Public Property [Operator] As String
            Public Property Value As Object
            Public Property Joiner As String
        End Class

        Public ReadOnly Property Conditions As New List(Of Condition)

        Public Sub Add(ByVal field As String, ByVal [operator] As String, ByVal value As Object, Optional ByVal joiner As String = "And")
            Conditions.Add(New Condition With {.Field = field, .Operator = [operator], .Value = value, .Joiner = joiner})
        End Sub

        Public Sub Clear()
            Conditions.Clear()
        End Sub

    End Class

End Namespace
