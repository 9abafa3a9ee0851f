' Wraps a date-time format pattern as Grasshopper string data, comparing patterns by exact ordinal
' text and previewing them against one shared display time. DisplayName formats that time with the
' current culture, and returns empty text when the pattern is empty or the pattern itself when the
' framework rejects it.
#Region "Usings"
Imports Grasshopper.Kernel.Types

#End Region

Namespace Grasshopper.Rhinoceros.Annotations
  ''' <summary>
  ''' Wraps a date-time format string.
  ''' </summary>
  <TypeName("Date Time Format")>
  <TypeDescription("Date Time Format")>
  Public NotInheritable Class AnnotationDateTimeFormat
    Inherits GH_String

#Region "Equality"

    Public Overrides Function GetHashCode() As Integer
      If Value Is Nothing Then Return 0
      Return Value.GetHashCode()
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, AnnotationDateTimeFormat))
    End Function

    Public Overloads Function Equals(other As AnnotationDateTimeFormat) As Boolean
      If other Is Nothing Then Return False
      ' Ordinal, case-sensitive comparison: "HH:mm" and "hh:mm" differ, and two Nothing patterns
      ' are equal.
      Return String.Equals(Value, other.Value, StringComparison.Ordinal)
    End Function

#End Region

#Region "Display"

    ''' <summary>
    ''' Gets the preview of the format applied to the display time.
    ''' </summary>
    Public ReadOnly Property DisplayName As String
      Get
        If String.IsNullOrEmpty(Value) Then Return String.Empty
        Try
          ' Uses the current culture, so "/" and ":" become that culture's separators; a single
          ' letter such as "d" is read as a standard format, not a custom one.
          Return DisplayDateTime.ToString(Value)
        Catch ex As FormatException
          ' A pattern the framework rejects is shown as raw text instead of failing the display.
          Return Value
        End Try
      End Get
    End Property

    ''' <summary>
    ''' The time used to preview the formats (the computer time).
    ''' </summary>
    Friend Shared Property DisplayDateTime As DateTime = DateTime.Now

#End Region

#Region "Initialization"

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(value As GH_String)
      MyBase.New(value)
    End Sub

    Public Sub New(value As String)
      MyBase.New(value)
    End Sub

#End Region

#Region "Casting"

    Public Overrides Function Duplicate() As IGH_Goo
      Return New AnnotationDateTimeFormat(Value)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Return MyBase.CastFrom(source)
    End Function

#End Region

  End Class
End Namespace
