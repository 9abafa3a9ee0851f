Imports Rhino.Geometry
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Geometry
	''' <summary>
	''' Axis-aligned rectangle. NaN fields mean empty (IsValid is False) until Grow or a constructor
	''' sets them. Most methods assume x_min &lt;= x_max and y_min &lt;= y_max.
	''' </summary>
	Public Class Rectangle2

#Region "fields"

    Public x_min As Double = Double.NaN   '< Corner coordinate
    Public y_min As Double = Double.NaN
    Public x_max As Double = Double.NaN   '< Corner coordinate
    Public y_max As Double = Double.NaN

#End Region

#Region "constructors & simple operators"
    ''' <summary>
    ''' Creates a new Rectangle2 instance.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new Rectangle2 instance.
    ''' </summary>
    ''' <param name="x0">x Coordinate of first corner.</param>
    ''' <param name="y0">y Coordinate of first corner.</param>
    ''' <param name="x1">x Coordinate of second corner.</param>
    ''' <param name="y1">y Coordinate of second corner.</param>
    Public Sub New(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
      ' No reordering happens here. New(5,0,1,3) leaves x_min=5 above x_max=1 until MakeIncreasing
      ' is called.
      x_min = x0
      x_max = x1
      y_min = y0
      y_max = y1
    End Sub
    ''' <summary>
    ''' Creates a new rectangle2 instance.
    ''' </summary>
    ''' <param name="p0">First corner.</param>
    ''' <param name="p1">Second corner.</param>
    Public Sub New(ByVal p0 As Node2, ByVal p1 As Node2)
      x_min = p0.x
      x_max = p1.x
      y_min = p0.y
      y_max = p1.y
      Me.MakeIncreasing()
    End Sub
#End Region

#Region "methods"
    ''' <summary>
    ''' Ensures corners of rectangle are increasing and decreasing.
    ''' You must call this function after setting min and max values manually.
    ''' You do not need to call this function if you use the constructor with two corner nodes.
    ''' </summary>
    Public Sub MakeIncreasing()
      ' If any corner is NaN, no swap is attempted.
      If Me.IsValid = False Then Return
      If (x_min > x_max) Then
        Dim tmp As Double = x_min
        x_min = x_max
        x_max = tmp
      End If
      If (y_min > y_max) Then
        Dim tmp As Double = y_min
        y_min = y_max
        y_max = tmp
      End If
    End Sub

    ''' <summary>
    ''' Gets Node2 at parameter coordinates.
    ''' </summary>
    ''' <param name="x">parameter, where 0.0 <= s <= 1.0.</param>
    ''' <param name="y">parameter, where 0.0 <= t <= 1.0.</param>
    ''' <returns>Node2 that is (^, ^) = x * ( p1 - p0 ) + y * ( p1 - p0 ).</returns>
    Public Function PointAt(ByVal x As Double, ByVal y As Double) As Node2
      ' Not clamped. (0,0) gives the min corner, (1,1) the max corner, and (0.5,0.5) the centre.
      Return New Node2((x_min + x * (x_max - x_min)), (y_min + y * (y_max - y_min)))
    End Function

    ''' <summary>
    ''' Returns parameter of point on the rectangle that is closest to a given test point.
    ''' </summary>
    ''' <param name="pt">Point to test.</param>
    ''' <returns>Node2 that is (>= 0.0 and <= 1.0, >= 0.0 and <= 1.0).</returns>
    Public Overloads Function ParameterAt(ByVal pt As Node2) As Node2
      Return Me.ParameterAt(pt.x, pt.y)
    End Function
    ''' <summary>
    ''' Returns parameter of point on the rectangle that is closest to a given test point.
    ''' </summary>
    ''' <param name="x">x Coordinate to test.</param>
    ''' <param name="y">y Coordinate to test.</param>
    ''' <returns>Node2 that is (>= 0.0 and <= 1.0, >= 0.0 and <= 1.0).</returns>
    Public Overloads Function ParameterAt(ByVal x As Double, ByVal y As Double) As Node2
      ' For zero width, every x maps to 0, which avoids dividing by zero.
      If (Me.x_max = Me.x_min) Then
        x = 0.0
      Else
        ' Not clamped. With x from 0 to 10, x=15 gives 1.5 and x=-5 gives -0.5.
        x = ((x - Me.x_min) / (Me.x_max - Me.x_min))
      End If
      If (Me.y_max = Me.y_min) Then
        y = 0.0
      Else
        y = ((y - Me.y_min) / (Me.y_max - Me.y_min))
      End If
      Return New Node2(x, y)
    End Function
#End Region

#Region "grow functions"
    ''' <summary>
    ''' Increases the dimensions of the rectangle to bound a point.
    ''' </summary>
    ''' <param name="pt">Other point.</param>
    Public Overloads Sub Grow(ByVal pt As Node2)
      Me.Grow(pt.x, pt.y)
    End Sub
    ''' <summary>
    ''' Increases the dimensions of the rectangle to bound a point.
    ''' </summary>
    ''' <param name="x">x Coordinate to bound.</param>
    ''' <param name="y">y Coordinate to bound.</param>
    Public Overloads Sub Grow(ByVal x As Double, ByVal y As Double)
      ' An empty rectangle takes the point as both corners, so the first Grow yields a zero-size
      ' rectangle.
      If (Me.IsValid) Then
        Me.x_min = Math.Min(Me.x_min, x)
        Me.x_max = Math.Max(Me.x_max, x)
        Me.y_min = Math.Min(Me.y_min, y)
        Me.y_max = Math.Max(Me.y_max, y)
      Else
        Me.x_min = x
        Me.x_max = x
        Me.y_min = y
        Me.y_max = y
      End If
    End Sub
    ''' <summary>
    ''' Increases the dimensions of the rectangle to bound another rectangle.
    ''' </summary>
    ''' <param name="rec">Other rectangle.</param>
    Public Overloads Sub Grow(ByVal rec As Rectangle2)
      ' Reads the corners with PointAt(0,0) and PointAt(1,1), so rec must be increasing. An empty
      ' rec gives NaN corners, and Math.Min and Math.Max pass NaN through, so this rectangle
      ' becomes invalid too.
      Me.Grow(rec.PointAt(0.0, 0.0))
      Me.Grow(rec.PointAt(1.0, 1.0))
    End Sub
#End Region

#Region "containment methods"
    ''' <summary>
    ''' Verify if a Node2 lies within the boundary of this rectangle.
    ''' </summary>
    ''' <param name="pt">Point to test.</param>
    ''' <returns>Containment information.</returns>
    Public Overloads Function Includes(ByVal pt As Node2) As Containment
      Return Me.Includes(pt.x, pt.y)
    End Function
    ''' <summary>
    ''' Verify if a Node2 lies within the boundary of this rectangle.
    ''' </summary>
    ''' <param name="x">x Coordinate to test.</param>
    ''' <param name="y">y Coordinate to test.</param>
    ''' <returns>Containment information.</returns>
    Public Overloads Function Includes(ByVal x As Double, ByVal y As Double) As Containment
      ' Relies on min <= max. If min > max on either axis, every point is outside.
      If x < Me.x_min Then Return Containment.outside
      If x > Me.x_max Then Return Containment.outside
      If y < Me.y_min Then Return Containment.outside
      If y > Me.y_max Then Return Containment.outside
      ' Points on the boundary are coincident, decided by exact equality.
      If x = Me.x_min OrElse x = Me.x_max Then Return Containment.coincident
      If y = Me.y_min OrElse y = Me.y_max Then Return Containment.coincident
      Return Containment.inside
    End Function
    ''' <summary>
    ''' Intersects this Rectangle2 with a given Line2.
    ''' </summary>
    ''' <param name="line">Line to intersect with.</param>
    ''' <returns>A node2 if successiful, null if the line did not intersect.</returns>
    Public Function Intersect(ByVal line As Line2) As Node2
      ' Double.MaxValue marks that no hit has been found yet.
      Dim best As Double = Double.MaxValue
      Dim t As Double

      ' Get b00
      If Line2.Intersect(line, New Line2(Me.x_min, Me.y_min, Me.x_max, Me.y_min), t) = LineX.Point AndAlso (t > 1.0E-12) AndAlso (t < best) Then
        best = t
      End If
      ' Get b10
      If Line2.Intersect(line, New Line2(Me.x_max, Me.y_min, Me.x_max, Me.y_max), t) = LineX.Point AndAlso (t > 1.0E-12) AndAlso (t < best) Then
        best = t
      End If
      ' Get b11
      If Line2.Intersect(line, New Line2(Me.x_max, Me.y_max, Me.x_min, Me.y_max), t) = LineX.Point AndAlso (t > 1.0E-12) AndAlso (t < best) Then
        best = t
      End If
      ' Get b01
      If (Line2.Intersect(line, New Line2(Me.x_min, Me.y_max, Me.x_min, Me.y_min), t) = LineX.Point) AndAlso (t > 1.0E-12) AndAlso (t < best) Then
        best = t
      End If

      ' No intersection
      If best = Double.MaxValue Then Return Nothing

      Return line.PointAt(best)
    End Function
#End Region

#Region "properties"

    ''' <summary>
    ''' Gets a value indicating whether or not all coordinates in 
    ''' this tuple are valid numbers (not NaN).
    ''' The x and y coordinates are tested.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
      Get
        If (Double.IsNaN(Me.x_min)) Then Return False
        If (Double.IsNaN(Me.x_max)) Then Return False
        If (Double.IsNaN(Me.y_min)) Then Return False
        If (Double.IsNaN(Me.y_max)) Then Return False
        Return True
      End Get
    End Property

#End Region

  End Class
End Namespace
