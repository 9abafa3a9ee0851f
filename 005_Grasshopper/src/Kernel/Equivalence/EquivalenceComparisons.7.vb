' Provides a comparer that treats two values as equal only when they are the same object instance.
' It serves both the equivalence interface and the standard .NET equality comparer interfaces, so
' it can also key hash-based collections.
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Equivalence
Module EquivalenceComparisons

  Private Class ReferenceComparer
    Implements IEquivalenceComparer, IEqualityComparer, IEqualityComparer(Of Object)

    Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
      Get
        ' Reference identity is symmetric, so swapping the arguments never changes the result.
        Return True
      End Get
    End Property

    Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
      Return ReferenceEquals(x, y)
    End Function

    Public Function Equivalents(Of T As Structure)(ByRef x As T?, ByRef y As T?) As Boolean Implements IEquivalenceComparer.Equivalents
      Return ReferenceEquals(x, y)
    End Function

    Public Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
      Return ReferenceEquals(x, y)
    End Function

    Public Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
      Return ReferenceEquals(x, y)
    End Function

    Public Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
      Return ReferenceEquals(x, y)
    End Function

    ''' <summary>
    ''' Any Equals override on the compared types is bypassed; two Nothing arguments compare equal.
    ''' </summary>
    Private Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals, IEqualityComparer(Of Object).Equals
      Return ReferenceEquals(x, y)
    End Function

    ''' <summary>
    ''' Uses the identity hash, not any overridden GetHashCode, so hashing stays consistent with
    ''' ReferenceEquals and distinct instances with equal contents remain separate keys.
    ''' </summary>
    Private Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode, IEqualityComparer(Of Object).GetHashCode
      Return RuntimeHelpers.GetHashCode(obj)
    End Function

  End Class

End Module
End Namespace
