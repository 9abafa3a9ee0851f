' Pairs a text alias with a target Guid and sorts by alias alone. The shared helpers turn a list
' of alias strings into one comma-separated text and back. Because the parser treats both commas
' and spaces as separators, an alias containing a space comes back as two aliases.
Imports System.Collections.Generic
Imports System.Linq

Namespace Grasshopper.Kernel
  Public Class GH_Alias
    Implements IComparable(Of GH_Alias)

    ''' <summary>
    ''' Initializes a default alias.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal [alias] As String, ByVal target As Guid)
      Me.Alias = [alias]
      Me.Target = target
    End Sub

    ''' <summary>
    ''' Initializes a new alias based on an existing one.
    ''' </summary>
    ''' <param name="other">Other instance.</param>
    Public Sub New(other As GH_Alias)
      Me.Alias = other.Alias
      Me.Target = other.Target
    End Sub

    Private _Alias As String

    Public Property [Alias]() As String
      Get
        Return _Alias
      End Get
      Set(ByVal value As String)
        _Alias = value
      End Set
    End Property

    Private _Target As Guid

    Public Property Target() As Guid
      Get
        Return _Target
      End Get
      Set(ByVal value As Guid)
        _Target = value
      End Set
    End Property

    ''' <summary>
    ''' Joins with a comma and a space, so {"a", "b"} gives "a, b". Null or empty input gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function AliasToString(ByVal aliases As IEnumerable(Of String)) As String

      If aliases Is Nothing Then Return String.Empty
      Dim array As String() = aliases.ToArray()
      If array Is Nothing Then Return String.Empty
      If array.Length = 0 Then Return String.Empty

      Return String.Join(", ", array)
    End Function

    ''' <summary>
    ''' Commas become spaces, then empty pieces are dropped, so "a, b,,c" gives {"a", "b", "c"}.
    ''' Null or empty text returns Nothing rather than an empty array.
    ''' </summary>
    Public Shared Function StringToAlias(ByVal text As String) As String()

      If String.IsNullOrEmpty(text) Then
        Return Nothing
      End If
      text = text.Replace(",", " ")
      Return text.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' Only Alias is compared, ordinally and ignoring case, so "Foo" and "foo" with different
    ''' targets compare as equal.
    ''' </summary>
    Public Function CompareTo(other As GH_Alias) As Integer Implements IComparable(Of GH_Alias).CompareTo
      Return String.Compare(Me.Alias, other.Alias, StringComparison.OrdinalIgnoreCase)
    End Function
  End Class
End Namespace
