Public Class CUpdateCompare
    Implements IComparer
    Private ComparerX As New System.Collections.CaseInsensitiveComparer

    ''' <summary>
    ''' Letter case is ignored, so "abc" and "ABC" compare equal.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Return ComparerX.Compare(x, y)
    End Function
End Class
