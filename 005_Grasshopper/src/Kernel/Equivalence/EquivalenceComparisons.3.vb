' Supplies an equivalence comparer that defers every decision to the values' own Equals methods.
' It is exposed through IEquivalenceComparer and through both .NET equality comparer interfaces,
' so one instance can serve Grasshopper's equivalence checks and hashed collections alike.
Imports Grasshopper.Kernel.Equivalence
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Equivalence
  Partial Module EquivalenceComparisons

    Private Class BitwiseComparer
      Inherits Object
      Implements IEquivalenceComparer, IEqualityComparer, IEqualityComparer(Of Object)

      ''' <summary>
      ''' Always True, so callers may treat Equivalents(x, y) and Equivalents(y, x) as
      ''' interchangeable.
      ''' </summary>
      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property

      ''' <summary>
      ''' x must not be Nothing here, because Equals is called on it directly; only the object
      ''' overload below handles Nothing.
      ''' </summary>
      Public Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equals(y)
      End Function

      Public Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equals(y)
      End Function

      Public Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equals(y)
      End Function

      ''' <summary>
      ''' Nullable Equals treats two empty values as equal, and one empty value against one filled
      ''' value as unequal.
      ''' </summary>
      Public Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return x.Equals(y)
      End Function

      Public Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        Return x.Equals(y)
      End Function

      Private Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer.Equals, IEqualityComparer(Of Object).Equals
        ' Two Nothing arguments count as equal, and Nothing against any object counts as unequal,
        ' without calling Equals.
        If x Is Nothing Then Return y Is Nothing
        Return x.Equals(y)
      End Function

      Private Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer.GetHashCode, IEqualityComparer(Of Object).GetHashCode
        ' Nothing hashes to 0, which keeps GetHashCode consistent with Equals treating two Nothing
        ' values as equal.
        If obj Is Nothing Then Return 0
        Return obj.GetHashCode()
      End Function
    End Class

  End Module

End Namespace
