' Wraps a Rhino angular dimension as Grasshopper goo. Storage, references, duplication, drawing
' and baking are inherited from the dimension and annotation base classes. The geometric
' properties are derived from the dimension's plane-local 2D points and mapped into world space
' through its plane. Value narrows the base value with TryCast, so a base value that is not an
' angular dimension reads as Nothing, and each derived property then returns its Unset or zero
' fallback.
Imports System.ComponentModel
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros.Annotations

Namespace Grasshopper.Kernel.Types
  Public Class GH_AngularDimension
    Inherits GH_Dimension

#Region "Constructors"

    Public Sub New()
    End Sub
    Public Sub New(ByVal dimension As AngularDimension)
      MyBase.New(dimension)
    End Sub
    Public Sub New(ByVal dimension As AngularDimension, ByVal style As ModelAnnotationStyle)
      MyBase.New(dimension, style)
    End Sub
    Public Sub New(ByVal other As GH_AngularDimension)
      MyBase.New(other)
    End Sub
    Public Sub New(ByVal ref_guid As Guid)
      MyBase.New(ref_guid)
    End Sub
    Friend Sub New(ByVal objectReference As Rhino.DocObjects.ObjRef)
      MyBase.New(objectReference)
    End Sub

    ''' <summary>
    ''' The base Duplicate and DuplicateGeometry both call this override, so copies go through the
    ''' copy constructor and keep the angular type.
    ''' </summary>
    Public Overrides Function DuplicateAnnotation() As GH_AnnotationBase
      Return DuplicateAngularDimension()
    End Function
    Public Function DuplicateAngularDimension() As GH_AngularDimension
      Return New GH_AngularDimension(Me)
    End Function

#End Region

#Region "Properties"

    Protected Overloads Overrides ReadOnly Property ValueType As Type
      Get
        Return GetType(AngularDimension)
      End Get
    End Property

    Public Overloads Property Value As AngularDimension
      Get
        Return TryCast(MyBase.Value, AngularDimension)
      End Get
      Set(ByVal value As AngularDimension)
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
    Public Overrides Function ToString() As String
      Return GH_Format.FormatAngularDimension(Me)
    End Function
    ''' <summary>
    ''' The radius is the plane-local distance from the center point to the dimension-line point, or
    ''' NaN when that point is invalid. A zero radius takes the end angles from the definition
    ''' points instead of the arrow points. Angles are Atan2 of the raw plane coordinates, so they
    ''' are measured about the plane origin.
    ''' </summary>
    Public ReadOnly Property Arc As Arc
      Get
        If Value Is Nothing Then Return Arc.Unset
        Dim dimlinePt As Point2d = Value.DimlinePoint, c As Point2d = Value.CenterPoint
        Dim rad As Double = If(dimlinePt.IsValid, (dimlinePt - c).Length, Double.NaN)

        Dim pa, pb As Point2d
        If rad = 0.0 Then
          pa = Value.DefPoint1
          pb = Value.DefPoint2
        Else
          pa = Value.ArrowPoint1
          pb = Value.ArrowPoint2
        End If

        Dim ivl, ivl_swapped As Interval, n As Double = RhinoMath.TwoPI
        ivl = New Interval(Math.Atan2(pa.Y, pa.X), Math.Atan2(pb.Y, pb.X))
        ' Atan2 returns values in -π..π, so an end angle below the start gets 2π added to keep the
        ' interval increasing. For example, start 3.0 and end -3.0 become 3.0..3.283, a sweep of
        ' about 0.283 rad across the seam.
        ivl_swapped = New Interval(ivl.T0, If(ivl.T1 < ivl.T0, n + ivl.T1, ivl.T1))

        Return New Arc(New Circle(Value.Plane, rad), ivl_swapped)
      End Get
    End Property
    ''' <summary>
    ''' Returns zero when there is no value or the dimension-line point coincides with the center.
    ''' Otherwise it is the plane-local distance from the first definition point to the first arrow
    ''' point.
    ''' </summary>
    Public ReadOnly Property Offset As Double
      Get
        If Value Is Nothing Then Return 0.0
        If (Value.DimlinePoint - Value.CenterPoint).Length = 0.0 Then
          Return 0.0
        End If
        Return Value.DefPoint1.DistanceTo(Value.ArrowPoint1)
      End Get
    End Property
    Public ReadOnly Property DimlinePoint As Point3d
      Get
        If Value Is Nothing Then Return Point3d.Unset
        Dim p As Plane = Value.Plane
        Return p.PointAt(Value.DimlinePoint.X, Value.DimlinePoint.Y)
      End Get
    End Property
    Public ReadOnly Property Line1 As Line
      Get
        If Value Is Nothing Then Return Line.Unset
        Dim dimArc As Arc = Me.Arc
        Dim p As Plane = Value.Plane, t, s As Double
        ' The arc start is a world point. Projecting it to plane parameters and mapping back puts
        ' the line end on the dimension plane, paired with the world position of DefPoint1.
        p.ClosestParameter(dimArc.StartPoint, t, s) 'We must get the line connecting the arc this way

        Return New Line(p.PointAt(Value.DefPoint1.X, Value.DefPoint1.Y), p.PointAt(t, s))
      End Get
    End Property
    ''' <summary>
    ''' Mirrors Line1, using DefPoint2 and the arc end point.
    ''' </summary>
    Public ReadOnly Property Line2 As Line
      Get
        If Value Is Nothing Then Return Line.Unset
        Dim dimArc As Arc = Me.Arc
        Dim p As Plane = Value.Plane, t, s As Double
        p.ClosestParameter(dimArc.EndPoint, t, s) 'We must get the line connecting the arc this way

        Return New Line(p.PointAt(Value.DefPoint2.X, Value.DefPoint2.Y), p.PointAt(t, s))
      End Get
    End Property
#End Region

#Region "Casting"

    ''' <summary>
    ''' Conversion is delegated to GH_Convert with both primary and secondary conversions allowed,
    ''' and the result is written into this instance.
    ''' </summary>
    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHAngularDimension(source, GH_Conversion.Both, Me)
    End Function

#End Region

  End Class

End Namespace
