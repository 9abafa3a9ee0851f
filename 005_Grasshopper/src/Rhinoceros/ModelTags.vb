' Tags of a piece of model content (the host keeps them as one text, tags separated by ';').
Namespace Grasshopper.Rhinoceros
  ''' <summary>
  ''' The tag text of model content. The default value (no text) means "not set"; Empty means "no tags".
  ''' Tags compare case-insensitively, ignoring their order and surrounding white space.
  ''' </summary>
  Public Structure ModelTags
    Implements IEquatable(Of ModelTags)

    Public Shared ReadOnly Empty As New ModelTags(String.Empty)
    Private Const Separator As Char = ";"c

    Private ReadOnly _text As String

    Public Sub New(text As String)
      _text = text
    End Sub

    ''' <summary>The separate tags, trimmed, empty ones left out.</summary>
    Public Function Split() As String()
      If _text Is Nothing Then Return New String() {}
      Return _text.Split(Separator).Select(Function(t) t.Trim()).Where(Function(t) t.Length > 0).ToArray()
    End Function

    Public ReadOnly Property IsDefault As Boolean
      Get
        Return _text Is Nothing
      End Get
    End Property
    Public ReadOnly Property IsEmpty As Boolean
      Get
        Return _text IsNot Nothing AndAlso Split().Length = 0
      End Get
    End Property
    Public ReadOnly Property IsDefaultOrEmpty As Boolean
      Get
        Return _text Is Nothing OrElse Split().Length = 0
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return If(_text, String.Empty)
    End Function

    Public Overloads Function Equals(other As ModelTags) As Boolean Implements IEquatable(Of ModelTags).Equals
      If IsDefault OrElse other.IsDefault Then Return IsDefault = other.IsDefault
      Dim a = Split().Select(Function(t) t.ToUpperInvariant()).OrderBy(Function(t) t, StringComparer.Ordinal)
      Dim b = other.Split().Select(Function(t) t.ToUpperInvariant()).OrderBy(Function(t) t, StringComparer.Ordinal)
      Return a.SequenceEqual(b)
    End Function
    Public Overrides Function Equals(obj As Object) As Boolean
      Return TypeOf obj Is ModelTags AndAlso Equals(DirectCast(obj, ModelTags))
    End Function
    Public Overrides Function GetHashCode() As Integer
      Dim hash As Integer = 0
      For Each t In Split()
        hash = hash Xor StringComparer.OrdinalIgnoreCase.GetHashCode(t)
      Next
      Return hash
    End Function

    Public Shared Widening Operator CType(value As String) As ModelTags
      Return New ModelTags(value)
    End Operator
    Public Shared Widening Operator CType(value As ModelTags) As String
      Return value._text
    End Operator
    Public Shared Operator =(left As ModelTags, right As ModelTags) As Boolean
      Return left.Equals(right)
    End Operator
    Public Shared Operator <>(left As ModelTags, right As ModelTags) As Boolean
      Return Not left.Equals(right)
    End Operator
  End Structure
End Namespace
