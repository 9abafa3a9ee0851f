' Wraps a date-time format pattern as Grasshopper string data whose equality and hash both come
' from the pattern text. DisplayName previews the pattern by formatting a per-thread preview time,
' set through DisplayDateTime, with invariant culture on every read.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Annotations
  <TypeName("Date Time Format")>
  <TypeDescription("Date Time Format")>
  Public NotInheritable Class AnnotationDateTimeFormat
    Inherits GH_String

    Public Overrides Function GetHashCode() As Integer
      ' Nothing hashes to 0; otherwise the pattern's own hash is used, so equal patterns land in
      ' the same bucket.
      Return If(Value?.GetHashCode(), 0)
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, AnnotationDateTimeFormat))
    End Function

    Public Overloads Function Equals(other As AnnotationDateTimeFormat) As Boolean
      If ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      Return (Me.Value = other.Value)
    End Function

    Public ReadOnly Property DisplayName As String
      Get
        ' Invariant culture fixes the separators, so "/" and ":" print as those characters; e.g.
        ' "HH:mm" at 14:05 gives "14:05".
        Return DisplayDateTime.ToString(Me.Value.ToString(), CultureInfo.InvariantCulture)
      End Get
    End Property

    Friend Shared Property DisplayDateTime As DateTime
      Get
        Return _DisplayDateTime.Value
      End Get
      Set(value As DateTime)
        _DisplayDateTime.Value = value
      End Set
    End Property
    ''' <summary>
    ''' ThreadLocal gives every thread its own value, first filled with DateTime.Now on that
    ''' thread's first read; a value set on one thread is not seen by the others.
    ''' </summary>
    Private Shared ReadOnly _DisplayDateTime As New Threading.ThreadLocal(Of DateTime)(Function() DateTime.Now)

    Public Sub New()
    End Sub

    Public Sub New(value As GH_String)
      MyBase.New(value)
    End Sub

    Public Sub New(value As String)
      MyBase.New(New GH_String(value))
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return New AnnotationDateTimeFormat(Me.Value)
    End Function

    ''' <summary>
    ''' A GH_String has its text copied and a raw String is taken as is; anything else returns False
    ''' and leaves Value unchanged.
    ''' </summary>
    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim temp As GH_String = TryCast(source, GH_String)
      If temp IsNot Nothing Then
        Me.Value = temp.Value
        Return True
      End If
      Dim str As String = TryCast(source, String)
      If str IsNot Nothing Then
        Me.Value = str
        Return True
      End If
      Return False
    End Function

  End Class
End Namespace
