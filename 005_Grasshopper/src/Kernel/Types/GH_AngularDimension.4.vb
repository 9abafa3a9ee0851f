' Wraps a Rhino AngularDimension as a Grasshopper value type built on GH_Dimension, exposing it
' through a typed Value property and deriving world-space geometry from the dimension's 2D plane
' coordinates. Arc turns the stored plane points into a radius and an angle interval. Line1 and
' Line2 each read Arc and join a definition point to one arc end, while DimlinePoint and Offset
' read the stored points directly. Each derived property returns an unset or zero result when
' Value is Nothing.
Imports Grasshopper.Rhinoceros.Annotations
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  Public Class GH_AngularDimension
    Inherits GH_Dimension

#Region "Construction"
    ''' <summary>
    ''' Sets no value itself, so the wrapped dimension is whatever the base parameterless
    ''' constructor leaves.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(dimension As AngularDimension)
      MyBase.New(dimension)
    End Sub
    Public Sub New(dimension As AngularDimension, style As ModelAnnotationStyle)
      MyBase.New(dimension, style)
    End Sub
    Public Sub New(other As GH_AngularDimension)
      MyBase.New(other)
    End Sub
    Public Sub New(ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' Copies through the copy constructor, so the result keeps the angular-dimension type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateAngularDimension()
    End Function
    Public Function DuplicateAngularDimension() As GH_AngularDimension
      Return New GH_AngularDimension(Me)
    End Function
#End Region

#Region "Properties"

    Protected Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(AngularDimension)
      End Get
    End Property
    ''' <summary>
    ''' DirectCast passes Nothing through but throws if the base holds a value of another type.
    ''' </summary>
    Public Overloads Property Value As AngularDimension
      Get
        Return DirectCast(MyBase.Value, AngularDimension)
      End Get
      Set(value As AngularDimension)
        MyBase.Value = value
      End Set
    End Property

    Public Overrides ReadOnly Property TypeDescription As String
      Get
        Return "Rhino Angular Dimension"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Angular Dimension"
      End Get
    End Property
    ''' <summary>
    ''' The text form comes from GH_Format, not from the wrapped dimension.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return GH_Format.FormatAngularDimension(Me)
    End Function

    ''' <summary>
    ''' Gets the arc of this angular dimension.
    ''' </summary>
    Public ReadOnly Property Arc As Arc
      Get
        Dim angle As Arc
        If Value Is Nothing Then
          Return Arc.Unset
        Else
          Dim d As Point2d = Value.DimlinePoint
          Dim center As Point2d = Value.CenterPoint

          ' Radius is the 2D distance from DimlinePoint to CenterPoint; an invalid DimlinePoint
          ' gives NaN, and because NaN = 0 is false, the arrow points are then used below.
          Dim radius As Double = If(d.IsValid, (d - center).Length, Double.NaN)
          ' A zero radius falls back to the definition points; otherwise the arrow points set the
          ' arc ends.
          Dim pt1 As Point2d = If(radius = 0, Value.DefPoint1, Value.ArrowPoint1)
          Dim pt2 As Point2d = If(radius = 0, Value.DefPoint2, Value.ArrowPoint2)
          ' Angles are taken with Atan2 about the plane origin, so each lies between -π and π.
          Dim a1 As Double = Math.Atan2(pt1.Y, pt1.X)
          Dim a2 As Double = Math.Atan2(pt2.Y, pt2.X)
          Dim angleInterval = New Interval(a1, a2)
          ' A reversed interval is made increasing by adding 2π to its end: a1 = π/2 and a2 = -π/2
          ' give T1 = 3π/2, an arc spanning π.
          angleInterval = New Interval(angleInterval.T0, If(angleInterval.T1 < angleInterval.T0, 2 * Math.PI + angleInterval.T1, angleInterval.T1))

          ' The circle is centred on the dimension plane's origin, so the interval angles are
          ' measured from that plane's X axis.
          angle = New Arc(New Circle(Value.Plane, radius), angleInterval)
        End If
        Return angle
      End Get
    End Property
    ''' <summary>
    ''' Gets the offset distance from the angle arc (point 1) to the dimension line
    ''' </summary>
    Public ReadOnly Property Offset As Double
      Get
        Dim t As Double
        If Value Is Nothing Then
          Return 0
        ElseIf (Value.DimlinePoint - Value.CenterPoint).Length = 0 Then
          Return 0
        Else
          ' Offset is the 2D distance from DefPoint1 to ArrowPoint1; for example, (1,0) to (3,0)
          ' gives 2.
          t = Value.DefPoint1.DistanceTo(Value.ArrowPoint1)
        End If
        Return t
      End Get
    End Property
    ''' <summary>
    ''' Gets the origin point of the dimension line
    ''' </summary>
    Public ReadOnly Property DimlinePoint As Point3d
      Get
        Dim DP As Point3d
        If Value Is Nothing Then
          Return Point3d.Unset
        Else
          Dim pl As Plane = Value.Plane
          ' Plane.PointAt maps the stored 2D coordinates into world space.
          DP = pl.PointAt(Value.DimlinePoint.X, Value.DimlinePoint.Y)
        End If
        Return DP
      End Get
    End Property
    ''' <summary>
    ''' Gets the line from the first point of this dimension (DefPoint1) to the start of the arc
    ''' </summary>
    Public ReadOnly Property Line1 As Line
      Get
        Dim a As Line
        If Value Is Nothing Then
          Return Line.Unset
        Else
          Dim dimArc As Arc = Me.Arc
          Dim t1 As Double
          Dim t2 As Double
          Dim pl As Plane = Value.Plane
          ' Projecting the arc start onto the plane gives its (u, v) parameters, which PointAt
          ' turns back into a world point, so the line ends on the plane.
          pl.ClosestParameter(dimArc.StartPoint, t1, t2)
          a = New Line(pl.PointAt(Value.DefPoint1.X, Value.DefPoint1.Y), pl.PointAt(t1, t2))
        End If
        Return a
      End Get
    End Property
    ''' <summary>
    ''' Gets the line from the second point of this dimension (DefPoint2) to the end of the arc
    ''' </summary>
    Public ReadOnly Property Line2 As Line
      Get
        Dim a As Line
        If Value Is Nothing Then
          Return Line.Unset
        Else
          Dim dimArc As Arc = Me.Arc
          Dim t1 As Double
          Dim t2 As Double
          Dim pl As Plane = Value.Plane
          ' Same projection as Line1, but uses the arc end and DefPoint2.
          pl.ClosestParameter(dimArc.EndPoint, t1, t2)
          a = New Line(pl.PointAt(Value.DefPoint2.X, Value.DefPoint2.Y), pl.PointAt(t1, t2))
        End If
        Return a
      End Get
    End Property

#End Region

    Public Overrides Function CastFrom(source As Object) As Boolean
      ' Conversion is handed to GH_Convert with GH_Conversion.Both, filling this instance, and its
      ' Boolean result is returned unchanged.
      Return GH_Convert.ToGHAngularDimension(source, GH_Conversion.Both, Me)
    End Function
  End Class
End Namespace
