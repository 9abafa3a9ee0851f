' Supplies an identity-based comparer inside the EquivalenceComparisons module. Every Equals and
' Equivalents overload reduces to Object.ReferenceEquals. The hash code comes from the runtime
' identity hash, so it agrees with that equality test when the comparer keys hashed collections.
Imports System.Collections

Namespace Grasshopper.Kernel.Equivalence
  Partial Friend Module EquivalenceComparisons

    Private Class ReferenceComparer
      Implements IEquivalenceComparer, IEqualityComparer, IEqualityComparer(Of Object)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Reference equality is commutative.
      ''' </summary>
      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property

      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        Return Object.ReferenceEquals(x, y)
      End Function

      Public Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function

      Public Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function

      ''' <summary>
      ''' For reference types, two arguments match only when they are the same instance or both
      ''' Nothing; any Equals override on T is never consulted.
      ''' </summary>
      Public Function Equivalents(Of T As Class)(x As T, y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function

      Public Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function

#Region "IEqualityComparer Implementation"
      ''' <summary>
      ''' This is Private, but hashed collections still reach it through the IEqualityComparer
      ''' interfaces.
      ''' </summary>
      Private Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer.Equals, IEqualityComparer(Of Object).Equals
        Return Object.ReferenceEquals(x, y)
      End Function

      Private Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer.GetHashCode, IEqualityComparer(Of Object).GetHashCode
        ' RuntimeHelpers.GetHashCode ignores overridden GetHashCode methods, so the same instance
        ' always yields the same hash, as ReferenceEquals requires.
        Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
      End Function
#End Region

    End Class

  End Module
End Namespace
