''' <summary>
''' Sorts values that convert to Integer from largest to smallest. Compare(3, 5) returns 2, so 5
''' comes before 3.
''' </summary>
Public Class DiscendingComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements System.Collections.IComparer.Compare
        Dim result As Integer = CInt(x) - CInt(y)
        Return -result
    End Function

End Class
