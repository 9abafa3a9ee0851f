' Compares, equates and hashes strings ordinally while ignoring case. All three members agree, so
' "ABC" and "abc" sort as equal, are equal and hash alike, in sorted or hashed collections.
Namespace Grasshopper.Kernel
Friend Class IgnoreCaseComparer
    Implements IComparer(Of String), IEqualityComparer(Of String)

    Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
        Return String.Compare(x, y, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function Equals1(x As String, y As String) As Boolean Implements IEqualityComparer(Of String).Equals
        Return x.Equals(y, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function GetHashCode1(obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj)
    End Function

End Class
End Namespace
