' Provides two shared comparers for render content fields: Name matches and orders fields by name
' ignoring case, and Value decides whether two fields hold the same value. Value requires the same
' runtime field type. It compares doubles and floats within a fixed tolerance, points and vectors
' within Rhino's zero tolerance, and everything else by Object.Equals on the boxed value. Value
' cannot sort, because its Compare throws.
Imports Rhino.Geometry
Imports Rhino.Render.Fields

Namespace Grasshopper.Rhinoceros.Render
  Friend MustInherit Class RenderFieldComparer
    Implements IComparer(Of Field), IEqualityComparer(Of Field)

    Public MustOverride Function Compare(x As Field, y As Field) As Integer Implements IComparer(Of Field).Compare
    Public MustOverride Overloads Function Equals(x As Field, y As Field) As Boolean Implements IEqualityComparer(Of Field).Equals
    Public MustOverride Overloads Function GetHashCode(obj As Field) As Integer Implements IEqualityComparer(Of Field).GetHashCode

    Private NotInheritable Class FieldNameComparer
      Inherits RenderFieldComparer

      Public Overrides Function Compare(x As Field, y As Field) As Integer
        Return StringComparer.OrdinalIgnoreCase.Compare(x?.Name, y?.Name)
      End Function

      Public Overrides Function Equals(x As Field, y As Field) As Boolean
        Return StringComparer.OrdinalIgnoreCase.Equals(x?.Name, y?.Name)
      End Function

      Public Overrides Function GetHashCode(obj As Field) As Integer
        If obj Is Nothing Then Return 0
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(obj.Name)
      End Function
    End Class

    Private NotInheritable Class FieldValueComparer
      Inherits RenderFieldComparer

      ''' <summary>
      ''' Absolute tolerance for double and float fields. Example: 0.500 and 0.515 differ by 0.015
      ''' and are equal, while 0.500 and 0.530 differ by 0.03 and are not.
      ''' </summary>
      Private Const c_epsilon As Double = 0.02

      Public Overrides Function Compare(x As Field, y As Field) As Integer
        Throw New NotSupportedException
      End Function

      Public Overrides Function Equals(x As Field, y As Field) As Boolean

        If ReferenceEquals(x, y) Then Return True
        If x Is Nothing Then Return False
        If y Is Nothing Then Return False

        ' Fields of different runtime types are unequal even if their values would convert, so
        ' each branch below sees two fields of the same kind.
        If x.GetType <> y.GetType Then Return False

        If TypeOf x Is DoubleField AndAlso TypeOf y Is DoubleField Then
          Return Math.Abs(x.GetValue(Of Double) - y.GetValue(Of Double)) <= c_epsilon

        ElseIf TypeOf x Is FloatField AndAlso TypeOf y Is FloatField Then
          ' The Single difference is widened to Double for the check against the tolerance.
          Return Math.Abs(x.GetValue(Of Single) - y.GetValue(Of Single)) <= c_epsilon

        ElseIf TypeOf x Is Point2dField AndAlso TypeOf y Is Point2dField Then
          ' Each coordinate must match within RhinoMath.ZeroTolerance, far tighter than the 0.02
          ' used for plain numbers.
          Return x.GetValue(Of Point2d).EpsilonEquals(y.GetValue(Of Point2d), Rhino.RhinoMath.ZeroTolerance)

        ElseIf TypeOf x Is Point3dField AndAlso TypeOf y Is Point3dField Then
          Return x.GetValue(Of Point3d).EpsilonEquals(y.GetValue(Of Point3d), Rhino.RhinoMath.ZeroTolerance)

        ElseIf TypeOf x Is Point4dField AndAlso TypeOf y Is Point4dField Then
          Return x.GetValue(Of Point4d).EpsilonEquals(y.GetValue(Of Point4d), Rhino.RhinoMath.ZeroTolerance)

        ElseIf TypeOf x Is Vector2dField AndAlso TypeOf y Is Vector2dField Then
          Return x.GetValue(Of Vector2d).EpsilonEquals(y.GetValue(Of Vector2d), Rhino.RhinoMath.ZeroTolerance)

        ElseIf TypeOf x Is Vector3dField AndAlso TypeOf y Is Vector3dField Then
          Return x.GetValue(Of Vector3d).EpsilonEquals(y.GetValue(Of Vector3d), Rhino.RhinoMath.ZeroTolerance)

        Else
          ' All remaining field types need exact equality of their boxed values.
          Return Object.Equals(x.ValueAsObject, y.ValueAsObject)
        End If
      End Function

      Public Overrides Function GetHashCode(obj As Field) As Integer
        If obj Is Nothing Then Return 0
        ' Fields compared within a tolerance hash by their type only, so values that are equal within
        ' tolerance always share a hash code.
        If TypeOf obj Is DoubleField OrElse TypeOf obj Is FloatField OrElse
           TypeOf obj Is Point2dField OrElse TypeOf obj Is Point3dField OrElse TypeOf obj Is Point4dField OrElse
           TypeOf obj Is Vector2dField OrElse TypeOf obj Is Vector3dField Then
          Return obj.GetType.GetHashCode
        End If
        ' Other fields hash by their boxed value, matching the exact comparison in Equals.
        Return obj.ValueAsObject.GetHashCode
      End Function

    End Class

    ''' <summary>
    ''' NoIdentity equality in RenderContentComparer matches field values through Value.
    ''' </summary>
    Public Shared ReadOnly Name As RenderFieldComparer = New FieldNameComparer
    Public Shared ReadOnly Value As RenderFieldComparer = New FieldValueComparer

  End Class
End Namespace
