' Orders names naturally (digit runs by value), equal names as the given comparer says.
Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' A string comparer that sorts digit runs by their value ("Layer 2" before "Layer 10"). Names the
  ''' inner comparer calls equal compare as equal; equality and hash codes come from the inner comparer.
  ''' </summary>
  Friend NotInheritable Class NaturalStringComparer
    Inherits StringComparer

    Private ReadOnly _inner As StringComparer

    Public Sub New(inner As StringComparer)
      _inner = If(inner, StringComparer.Ordinal)
    End Sub

    Public Overrides Function Compare(x As String, y As String) As Integer
      If _inner.Equals(x, y) Then Return 0
      Dim result As Integer = GH_Util.GH_NaturalStringComparer.Compare(x, y)
      If result <> 0 Then Return result
      Return _inner.Compare(x, y)
    End Function

    Public Overloads Overrides Function Equals(x As String, y As String) As Boolean
      Return _inner.Equals(x, y)
    End Function

    Public Overloads Overrides Function GetHashCode(obj As String) As Integer
      Return _inner.GetHashCode(obj)
    End Function
  End Class
End Namespace
