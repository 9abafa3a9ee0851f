' Provides an equivalence comparer that treats two values as the same only when they are the very
' same object instance. It implements both the project's IEquivalenceComparer overloads and the
' standard .NET equality comparer interfaces, so it can also key hashed collections by identity.
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Equivalence
  Friend Module EquivalenceComparisons

#Region "Reference Equivalence Comparer"
    ''' <summary>
    ''' Equality and hashing both ignore any Equals or GetHashCode overrides on the compared types,
    ''' so the two stay consistent with each other.
    ''' </summary>
    Private Class ReferenceComparer
      Implements IEquivalenceComparer, System.Collections.IEqualityComparer, System.Collections.Generic.IEqualityComparer(Of Object)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Reference identity is symmetric, so swapping the arguments never changes the result.
      ''' </summary>
      Public ReadOnly Property Commutative As Boolean Implements IEquivalenceComparer.Commutative
        Get
          Return True
        End Get
      End Property

      Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
        Return Object.ReferenceEquals(x, y)
      End Function
      Public Overloads Function Equivalents(Of T As Structure)(ByRef x As T?, ByRef y As T?) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function

      Public Overloads Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function
      Public Overloads Function Equivalents(Of T As Class)(ByVal x As T, ByVal y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function
      Public Overloads Function Equivalents(Of T As {Class, IEquivatable(Of T)})(ByVal x As IEquivatable(Of T), ByVal y As T) As Boolean Implements IEquivalenceComparer.Equivalents
        Return Object.ReferenceEquals(x, y)
      End Function

      ''' <summary>
      ''' These are Private, so they can be reached only through the interface types named in
      ''' Implements.
      ''' </summary>
      Private Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of Object).Equals, System.Collections.IEqualityComparer.Equals
        Return Object.ReferenceEquals(x, y)
      End Function
      Private Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements System.Collections.Generic.IEqualityComparer(Of Object).GetHashCode, System.Collections.IEqualityComparer.GetHashCode
        ' RuntimeHelpers.GetHashCode gives the identity hash even when a type overrides
        ' GetHashCode, matching the ReferenceEquals test above; null gives 0.
        Return RuntimeHelpers.GetHashCode(obj)
      End Function

    End Class
#End Region
  End Module

End Namespace
