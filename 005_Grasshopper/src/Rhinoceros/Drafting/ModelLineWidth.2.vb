' Wraps a Grasshopper number as a Rhino model print width. Instances compare by value, and
' negative, zero and tiny widths display as named states rather than digits. Casting first tries a
' plain double conversion and falls back to the base number cast.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Rhinoceros.Drafting
  <TypeName("Print Width")>
  <TypeDescription("Rhino model print width")>
  Public NotInheritable Class ModelLineWidth
    Inherits GH_Number

#Region "overrides"
    Public Overrides Function GetHashCode() As Integer
      Return Value.GetHashCode()
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
      ' An argument of another type becomes Nothing here, so it compares unequal.
      Return Equals(TryCast(other, ModelLineWidth))
    End Function

    Public Overloads Function Equals(other As ModelLineWidth) As Boolean
      If ReferenceEquals(Me, other) Then
        Return True
      End If

      If other Is Nothing Then
        Return False
      End If

      ' Exact double equality, consistent with GetHashCode hashing the same Value.
      Return Value = other.Value
    End Function

    Public Overrides Function ToString() As String
      If Value < 0.0 Then
        Return "No Print"
      End If
      If Value = 0.0 Then
        Return "Default"
      End If
      ' Checked after zero, so only widths in (0, 0.0001] land here: 0.00005 shows "Hairline",
      ' while 0.001 is formatted as a number.
      If Value <= 0.0001 Then
        Return "Hairline"
      End If

      Return GH_Format.FormatDouble(Value)
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "Rhino model print width"
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Print Width"
      End Get
    End Property
#End Region

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(value As Double)
      MyBase.New(value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return New ModelLineWidth(Value)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim v As Double

      ' A successful conversion overwrites Value and skips the base cast entirely.
      If GH_Convert.ToDouble(source, v, GH_Conversion.Both) Then
        Value = v
        Return True
      End If

      Return MyBase.CastFrom(source)
    End Function
  End Class
End Namespace
