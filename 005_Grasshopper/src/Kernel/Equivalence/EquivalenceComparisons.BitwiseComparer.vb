' Value types are compared and hashed by their value through DefaultEquality, while reference
' types are compared and hashed by identity, so any Equals or GetHashCode override is ignored. One
' class serves the kernel's IEquivalenceComparer contract and the framework's non-generic and
' generic IEqualityComparer, so it can also back hash-based collections keyed by Object. The
' hashing path takes the same branch as the comparison path, so items that compare equal land in
' the same bucket.
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Equivalence
  Partial Friend Module EquivalenceComparisons

    Private Class BitwiseComparer
      Implements IEquivalenceComparer
      Implements IEqualityComparer
      Implements IEqualityComparer(Of Object)

      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property

      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        Return DefaultEquality.Equals(x, y)
      End Function

      Public Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return DefaultEquality.Equals(x, y)
      End Function

      Public Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return DefaultEquality.Equals(x, y)
      End Function

      ''' <summary>
      ''' Class overloads test identity only, so two distinct instances with identical content are
      ''' not equivalent.
      ''' </summary>
      Public Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return ReferenceEquals(x, y)
      End Function

      Public Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return ReferenceEquals(x, y)
      End Function

      Private Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals, IEqualityComparer(Of Object).Equals
        Dim result As Boolean
        ' When x is Nothing the conditional access yields Nothing, which If treats as False, so
        ' the reference branch runs and Nothing equals only Nothing.
        If x?.GetType().IsValueType Then
          result = DefaultEquality.Equals(x, y)
        Else
          result = ReferenceEquals(x, y)
        End If
        Return result
      End Function

      Private Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode, IEqualityComparer(Of Object).GetHashCode
        ' Value types hash through DefaultEquality, which also compares them. For reference
        ' types the identity hash ignores any GetHashCode override and stays the same while the
        ' object's state changes.
        If obj?.GetType().IsValueType Then
          Return DefaultEquality.GetHashCode(obj)
        End If
        ' A null obj also reaches this line, because the conditional check reads as False.
        Return RuntimeHelpers.GetHashCode(obj)
      End Function

    End Class

  End Module
End Namespace
