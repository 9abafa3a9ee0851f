' Holds a date-time format pattern as Grasshopper string data and previews it by formatting a
' per-thread sample date with the invariant culture. Equality and hashing depend only on the
' stored pattern text. Values can be built from a String or a GH_String, duplicated, or cast from
' either of those types.
Imports Grasshopper.Kernel.Types
Imports System.Globalization

Namespace Grasshopper.Rhinoceros.Annotations

  <TypeName("Date Time Format")> _
  <TypeDescription("Date Time Format")> _
  Public NotInheritable Class GH_DateTimeFormat
    Inherits GH_String

    Public Overrides Function GetHashCode() As Integer
      ' Uses the same Value as Equals; a null pattern hashes to 0.
      Return If(Value Is Nothing, 0, Value.GetHashCode())
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      ' Any object that is not a GH_DateTimeFormat becomes Nothing here, so a plain GH_String with
      ' the same text is not equal.
      Return Equals(TryCast(other, GH_DateTimeFormat))
    End Function

    Public Overloads Function Equals(other As GH_DateTimeFormat) As Boolean
      If Object.ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      Return Value = other.Value
    End Function

    Public ReadOnly Property DisplayName() As String
      Get
        ' Applies the pattern to the shared sample date, so "yyyy" yields that date's four-digit
        ' year, whatever the current culture.
        Return DisplayDateTime.ToString(Value.ToString(), CultureInfo.InvariantCulture)
      End Get
    End Property

    Friend Shared Property DisplayDateTime As Date
      Get
        Return _DisplayDateTime.Value
      End Get
      Set(ByVal value As Date)
        _DisplayDateTime.Value = value
      End Set
    End Property

    ''' <summary>
    ''' The factory runs once per thread on first read, so each thread keeps its own sample date,
    ''' and setting it on one thread leaves the others unchanged.
    ''' </summary>
    Private Shared ReadOnly _DisplayDateTime As New Threading.ThreadLocal(Of Date)(Function() Date.Now)

    Public Sub New()
    End Sub

    Public Sub New(ByVal value As GH_String)
      MyBase.New(value)
    End Sub

    Public Sub New(ByVal value As String)
      ' Wraps the text so construction goes through the GH_String copy path.
      MyBase.New(New GH_String(value))
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      ' Passes the raw pattern string, so the copy is made through the String constructor.
      Return New GH_DateTimeFormat(MyBase.Value)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      'Delegate to less specific type
      Dim str As GH_String = TryCast(source, GH_String)
      ' This also matches GH_DateTimeFormat, since it derives from GH_String.
      If str IsNot Nothing Then
        MyBase.Value = str.Value
        Return True
      End If
      'Interpret instances of System.String
      If TypeOf source Is String Then
        MyBase.Value = CType(source, String)
        Return True
      End If
      ' Value is left unchanged when the cast fails.
      Return False
    End Function

  End Class

End Namespace
