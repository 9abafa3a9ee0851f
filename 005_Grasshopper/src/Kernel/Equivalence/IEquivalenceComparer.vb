' Defines a pluggable equivalence test with overloads for value types, nullables and reference
' types. A type implementing IEquivatable receives the comparer itself, so nested comparisons
' reuse one set of rules.
Namespace Grasshopper.Kernel.Equivalence
  Friend Interface IEquivalenceComparer
    ReadOnly Property Commutative As Boolean

    Overloads Function Equals(Of T As Structure)(ByRef x As T, ByRef y As T) As Boolean
    Function Equivalents(Of T As Structure)(ByRef x As Nullable(Of T), ByRef y As Nullable(Of T)) As Boolean
    Function Equivalents(Of T As {Structure, IEquivatable(Of T)})(ByRef x As T, ByRef y As IEquivatable(Of T)) As Boolean
    Function Equivalents(Of T As Class)(x As T, y As T) As Boolean
    Function Equivalents(Of T As {Class, IEquivatable(Of T)})(x As IEquivatable(Of T), y As T) As Boolean
  End Interface

  Friend Interface IEquivatable(Of T)
    Function Equivalents(other As T, comparer As IEquivalenceComparer) As Boolean
  End Interface
End Namespace
