' IComparer classes that sort loosely typed values by date or by decimal, converting each value on
' every comparison.
Imports Microsoft.VisualBasic

Public Class DateComparer
    Implements IComparer
    Function Compare(x As Object, y As Object) As Integer _
    Implements IComparer.Compare
        ' A value CDate cannot convert throws, so every item being sorted must parse as a date.
        Compare = CDate(x).CompareTo(CDate(y))
    End Function ' Compare
End Class ' DateComparer

Public Class NumericComparer
    Implements IComparer
    Function Compare(x As Object, y As Object) As Integer _
    Implements IComparer.Compare
        ' Compares numerically, so "9" sorts before "10".
        Compare = CDec(x).CompareTo(CDec(y))
    End Function ' Compare
End Class ' NumericComparer
