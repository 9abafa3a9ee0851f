' Treats two values as equal only when Object.ReferenceEquals reports that they are the same
' instance. Every equivalence overload and both the generic and non-generic equality comparer
' members route to that one call. Hashing uses the runtime identity hash, so hash-based
' collections that use this comparer agree with its Equals.
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Equivalence
Friend Module EquivalenceComparisons

  ''' <summary>
  ''' A fresh instance holds no state, so one instance gives the same answers as any other.
  ''' </summary>
  Private Class ReferenceComparer
    Implements IEquivalenceComparer, IEqualityComparer, IEqualityComparer(Of Object)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reports True because ReferenceEquals(x, y) and ReferenceEquals(y, x) always give the same
    ''' result, so callers may swap the arguments freely.
    ''' </summary>
    Public ReadOnly Property Commutative() As Boolean Implements IEquivalenceComparer.Commutative
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' The generic overloads differ only in constraints and parameter passing; each one passes its
    ''' two arguments straight to Object.ReferenceEquals.
    ''' </summary>
    Public Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean Implements IEquivalenceComparer.Equals
      Return Object.ReferenceEquals(x, y)
    End Function
    Public Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
      Return Object.ReferenceEquals(x, y)
    End Function
    Public Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean Implements IEquivalenceComparer.Equivalents
      Return Object.ReferenceEquals(x, y)
    End Function
    Public Function Equivalents(Of T As Class)(ByVal x As T, ByVal y As T) As Boolean Implements IEquivalenceComparer.Equivalents
      Return Object.ReferenceEquals(x, y)
    End Function
    Public Function Equivalents(Of T As {Class, IEquivatable(Of T)})(ByVal x As IEquivatable(Of T), ByVal y As T) As Boolean Implements IEquivalenceComparer.Equivalents
      Return Object.ReferenceEquals(x, y)
    End Function

    ''' <summary>
    ''' Declared Private with Implements, so it can be reached only through IEqualityComparer or
    ''' IEqualityComparer(Of Object), not as a public member of the class.
    ''' </summary>
    Private Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer.Equals, IEqualityComparer(Of Object).Equals
      Return Object.ReferenceEquals(x, y)
    End Function
    ''' <summary>
    ''' RuntimeHelpers.GetHashCode ignores any GetHashCode override on obj. Two distinct objects
    ''' that compare equal under their own Equals therefore still hash as separate keys, which
    ''' matches the identity test in Equals.
    ''' </summary>
    Private Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer.GetHashCode, IEqualityComparer(Of Object).GetHashCode
      Return RuntimeHelpers.GetHashCode(obj)
    End Function
  End Class

End Module
End Namespace
