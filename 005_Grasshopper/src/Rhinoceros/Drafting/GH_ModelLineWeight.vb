' Holds a print width as a Grasshopper number. Equality and hashing are based on the numeric
' Value, and ToString turns reserved ranges into print-width labels. CastFrom tries a direct
' numeric conversion before deferring to the base number cast.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Drafting

  <TypeName("Print Width")>
  <TypeDescription("Rhino model print width")>
  Public NotInheritable Class GH_ModelLineWeight
    Inherits GH_Number
    Implements IEquatable(Of GH_ModelLineWeight)

#Region "operators"

    Public Overrides Function GetHashCode() As Integer
      Return Value.GetHashCode()
    End Function
    Public Overrides Function Equals(other As Object) As Boolean
      Return Equals(TryCast(other, GH_ModelLineWeight))
    End Function
    Public Overloads Function Equals(other As GH_ModelLineWeight) As Boolean Implements IEquatable(Of GH_ModelLineWeight).Equals
      If Object.ReferenceEquals(Me, other) Then Return True
      If other Is Nothing Then Return False
      Return (Value = other.Value)
    End Function

#End Region

#Region "methods"

    Public Overrides Function ToString() As String
      ' The order of the tests matters: -1 gives "No Print", 0 gives "By Linetype", 0.00005 gives
      ' "Hairline", and 0.25 reaches the formatted number.
      If Value < 0 Then
        Return "No Print"
      ElseIf Value = 0 Then
        Return "By Linetype"
      ElseIf Value <= 0.0001 Then
        Return "Hairline"
      Else
        Return GH_Format.FormatDouble(Value)
      End If
    End Function

#End Region

#Region "constructors"
    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(value As Double)
      MyBase.New(value)
    End Sub

#End Region

    ''' <summary>
    ''' Copies only Value, which is the whole state this type compares on.
    ''' </summary>
    Public Overrides Function Duplicate() As IGH_Goo
      Return New GH_ModelLineWeight(Value)
    End Function

    Public Overrides Function CastFrom(source As Object) As Boolean
      Dim number As Double
      If (GH_Convert.ToDouble(source, number, GH_Conversion.Both)) Then
        Value = number
        Return True
      End If
      Return MyBase.CastFrom(source)
    End Function

  End Class

End Namespace
