Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Text

Namespace Grasshopper.GUI.HTML
  ''' <summary>
  ''' Represents a CSS style-rule's property and values. In CSS -terminology,
  ''' <c>width: 20pt 10pt;</c> could be considered to be a single style rule with its
  ''' property name <c>width</c> and its two values, <c>20pt</c> and <c>10pt</c>.
  ''' </summary>
  Public Class GH_CssProperty
    Implements IComparable(Of GH_CssProperty)

#Region " Fields "

    Private m_property As String
    Private m_values As New List(Of String)(1)

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new <see cref="GH_CssProperty"/> instance.
    ''' </summary>
    ''' <param name="property">Name of the property. Cannot be null.</param>
    Public Sub New(ByVal [property] As String)
      ' Null and empty names are both rejected, so a constructed instance always has a non-empty
      ' name.
      If (String.IsNullOrEmpty([property])) Then Throw New ArgumentNullException("property must be a valid string")
      m_property = [property]
      m_values = New List(Of String)(1)
    End Sub
    ''' <summary>
    ''' Initializes a new <see cref="GH_CssProperty"/> instance with a property and single value.
    ''' </summary>
    ''' <param name="property">Name of the property. Cannot be null.</param>
    ''' <param name="value">Initial value for the property. Cannot be null.</param>
    Public Sub New(ByVal [property] As String, ByVal value As String)
      If (String.IsNullOrEmpty([property])) Then Throw New ArgumentNullException("property must be a valid string")
      m_property = [property]
      ' A null value throws, while an empty one is silently dropped by AddValue.
      Me.AddValue(value)
    End Sub
    ''' <summary>
    ''' Initializes a new <see cref="GH_CssProperty"/> instance with a property and multiple
    ''' values.
    ''' </summary>
    ''' <param name="property">Name of the property. Cannot be null.</param>
    ''' <param name="values">Initial values for the property. Cannot be null.</param>
    Public Sub New(ByVal [property] As String, ByVal values As IEnumerable(Of String))
      If (String.IsNullOrEmpty([property])) Then Throw New ArgumentNullException("property must be a valid string")
      m_property = [property]
      ' Values before a null entry are already added when the exception is thrown.
      Me.AddValues(values)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets the name of this style-rule. This is never null or empty.
    ''' </summary>
    Public ReadOnly Property Name As String
      Get
        ' Name falls back to an empty string, which FormatCss checks for.
        Return If(m_property Is Nothing, String.Empty, m_property)
      End Get
    End Property
    ''' <summary>
    ''' Gets the number of values that exist in this style-rule.
    ''' </summary>
    Public ReadOnly Property ValueCount As Integer
      Get
        Return m_values.Count
      End Get
    End Property
    ''' <summary>
    ''' Gets the value, at the specific zero-based index.
    ''' </summary>
    ''' <param name="index">Zero-based index of the value to retrieve. This value cannot be negative or
    ''' larger than or equal to the size of the values collection.</param>
    ''' <returns>The value at the specified position.</returns>
    Default Public ReadOnly Property Value(ByVal index As Integer) As String
      Get
        ' Out-of-range indexes throw IndexOutOfRangeException before the list is touched.
        If (index < 0) Then Throw New IndexOutOfRangeException("index must be equal to or larger than zero.")
        If (index >= m_values.Count) Then Throw New IndexOutOfRangeException("index must be smaller than the size of the collection.")

        Return m_values(index)
      End Get
    End Property
    ''' <summary>
    ''' Gets all the values, in their correct positions.
    ''' </summary>
    Public ReadOnly Property Values As ReadOnlyCollection(Of String)
      Get
        ' This is a read-only view over the live list, so values added later show up in it.
        Return m_values.AsReadOnly
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds a new value to the collection of values.
    ''' </summary>
    ''' <param name="value">Value to add. This parameter cannot be null.</param>
    Public Sub AddValue(ByVal value As String)
      If (value Is Nothing) Then Throw New ArgumentNullException("value")
      ' Empty strings are skipped, so ValueCount counts only non-empty values.
      If (value.Length = 0) Then Return
      m_values.Add(value)
    End Sub
    ''' <summary>
    ''' Adds a collection of new values to the collection of values.
    ''' </summary>
    ''' <param name="values">Values to add. This parameter cannot be null.</param>
    Public Sub AddValues(ByVal values As IEnumerable(Of String))
      If (values Is Nothing) Then Throw New ArgumentNullException("values")

      For Each value As String In values
        Me.AddValue(value)
      Next
    End Sub
    ''' <summary>
    ''' Formats the style-rule as a string.
    ''' </summary>
    ''' <returns>A formatted CSS style-rule or a comment if <see cref="Name"/> was invalid.</returns>
    Public Function FormatCss(ByVal indent As Integer) As String
      Dim ind As String = String.Empty
      ' Two spaces per indent level; zero or negative means no indent. Indent 3 gives six spaces.
      If (indent > 0) Then ind = New String(" "c, indent * 2)

      Dim ruleName As String = Me.Name
      ' Return a CSS comment instead of a rule when there is no name.
      If (ruleName.Length = 0) Then Return ind & "/*invalid css-property specification*/"

      Dim vals As New StringBuilder
      ' Values are joined with ", ". Name width with 20pt and 10pt gives "width: 20pt, 10pt;", and
      ' no values gives "width: ;".
      If (Me.ValueCount > 0) Then
        For i As Integer = 0 To m_values.Count - 1
          If (i = m_values.Count - 1) Then
            vals.AppendFormat("{0}", m_values(i))
          Else
            vals.AppendFormat("{0}, ", m_values(i))
          End If
        Next
      End If

      Return String.Format("{0}{1}: {2};", ind, ruleName, vals)
    End Function
    ''' <summary>
    ''' Compares this <see cref="GH_CssProperty"/> instance to another one for sorting.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_CssProperty) As Integer Implements System.IComparable(Of GH_CssProperty).CompareTo
      ' NULL is always less than valid.
      If (other Is Nothing) Then Return +1

      ' Do property comparison.
      Dim cmp As Integer = m_property.CompareTo(other.m_property)
      ' Names are compared first, using String.CompareTo, which is culture-sensitive.
      If (cmp <> 0) Then Return cmp

      ' Shortest value array is less than larger array.
      If (m_values.Count < other.m_values.Count) Then Return -1
      ' The property with fewer values sorts first whatever their content, so ["b"] comes before
      ' ["a", "a"].
      If (m_values.Count > other.m_values.Count) Then Return +1

      ' Compare values at each index.
      For i As Integer = 0 To m_values.Count - 1
        ' Values are compared index by index, and only when both counts are equal.
        cmp = m_values(i).CompareTo(other.m_values(i))
        If (cmp <> 0) Then Return cmp
      Next

      ' Same name and same values in the same order compare as equal.
      Return 0
    End Function

#End Region

  End Class
End Namespace
