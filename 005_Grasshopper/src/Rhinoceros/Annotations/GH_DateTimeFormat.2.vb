' Wraps a format string as Grasshopper string data and renders it against a stored moment.
' DisplayName passes Value as the format to CurrentDateTime.ToString. Equality, hashing and
' ToString look only at the format text. CurrentDateTime is carried over by Duplicate but ignored
' by Equals, so two instances with the same format compare equal whatever time they hold.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel

Namespace Grasshopper.Rhinoceros.Annotations

  <TypeName("Date Time Format")>
  <TypeDescription("Date Time Format")>
  Public NotInheritable Class GH_DateTimeFormat
    Inherits Types.GH_String
    Implements IEquatable(Of GH_DateTimeFormat)

    ''' <summary>
    ''' Evaluated per instance at construction, so each new object starts with the clock time at
    ''' which it was created.
    ''' </summary>
    Private _currentDateTime As DateTime = DateTime.Now

    Public Overrides Function GetHashCode() As Integer
      Return If(Value IsNot Nothing, Value.GetHashCode(), 0)
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, GH_DateTimeFormat))
    End Function
    Public Overloads Function Equals(other As GH_DateTimeFormat) As Boolean Implements IEquatable(Of GH_DateTimeFormat).Equals
      If Object.ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      Return Value = other.Value
    End Function

    Public Overrides Function ToString() As String
      Return Value
    End Function

    Public ReadOnly Property DisplayName As String
      Get
        ' For example, a Value of "HH:mm" with a CurrentDateTime at half past nine in the morning
        ' yields "09:30".
        Return CurrentDateTime.ToString(Value.ToString)
      End Get
    End Property
    Public Property CurrentDateTime As DateTime
      Get
        Return _currentDateTime
      End Get
      Set(value As DateTime)
        _currentDateTime = value
      End Set
    End Property

    Public Sub New()
      MyBase.New
    End Sub
    Public Sub New(value As Types.GH_String)
      MyBase.New(value)
    End Sub
    Public Sub New(value As String)
      MyBase.New(New Types.GH_String(value))
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_DateTimeFormat(Value) With {.CurrentDateTime = CurrentDateTime}
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim str As String = ""
      If (GH_Convert.ToString(source, str, GH_Conversion.Both)) Then
        Value = str
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function

  End Class

End Namespace
