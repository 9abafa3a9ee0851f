' Wraps a Rhino Rectangle3d, a base plane plus an X and a Y interval, as Grasshopper geometric
' data. Transforms keep the rectangle when the transform is a similarity and otherwise turn it
' into a polyline curve. The value is serialized as its plane axes and size intervals, baked as a
' polyline and previewed as four edge lines. A nested proxy exposes the plane axes and the
' intervals to a property grid through wrapper objects, and each wrapper writes its edits back
' into the owner's value through a change callback.
Imports System.Drawing
Imports System.ComponentModel

Imports Rhino.Geometry
Imports GH_IO.Serialization
Imports GH_IO.Types


Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' Rectangle wrapper class.
  ''' </summary>
  Public Class GH_Rectangle
    Inherits GH_GeometricGoo(Of Rhino.Geometry.Rectangle3d)
    Implements IGH_BakeAwareData, IGH_PreviewData

    '''<summary>
    ''' Wraps a new instance of a Rhino.Rectangle3d
    '''</summary>
    Public Sub New()
      ' An unset rectangle is not valid, so the default instance fails IsValid until a real value
      ' is assigned.
      Me.New(Rectangle3d.Unset)
    End Sub
    ''' <summary>
    ''' Wraps a Rhino.Geometry.Rectangle3d constant.
    ''' </summary>
    ''' <param name="rec">Rectangle value to wrap</param>
    Public Sub New(ByVal rec As Rectangle3d)
      MyBase.New(rec)
    End Sub
    ''' <summary>
    ''' Create a copy of a GH_Rectangle.
    ''' This is a reference copy constructor.
    ''' </summary>
    ''' <param name="other"></param>
    Public Sub New(ByVal other As GH_Rectangle)
      ' Rectangle3d is a structure, so passing the field's value gives the new instance its own
      ' rectangle.
      MyBase.New(other.m_value)
    End Sub

#Region "properties"
    Public Overrides Function Duplicate() As IGH_Goo
      Return Me.DuplicateRectangle()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return Me.DuplicateRectangle()
    End Function
    Public Function DuplicateRectangle() As GH_Rectangle
      Return New GH_Rectangle(Me)
    End Function


    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return m_value.IsValid
      End Get
    End Property

    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        ' The text explaining why the rectangle is invalid is built by GH_Format from the wrapped
        ' value.
        Return (GH_Format.FormatRectangleValidity(m_value, "Rectangle"))
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        ' The box is aligned to the world axes, so a rotated rectangle gets a box larger than the
        ' rectangle itself.
        Return m_value.BoundingBox
      End Get
    End Property
    Public Overrides Function GetBoundingBox(xform As Transform) As BoundingBox
      ' The corners are transformed as a local polyline, so the wrapped rectangle is not changed,
      ' and the box fits the transformed corners.
      Dim p As Polyline = m_value.ToPolyline
      p.Transform(xform)
      Return p.BoundingBox
    End Function

    Public Overrides Function ToString() As System.String
      Return String.Format("Rectangle (w={0}, h={1})", GH_Format.FormatDouble(Me.m_value.Width), GH_Format.FormatDouble(Me.m_value.Height))
    End Function

    Public Overrides ReadOnly Property TypeDescription() As System.String
      Get
        Return ("3D rectangle")
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As System.String
      Get
        Return ("Rectangle")
      End Get
    End Property
#End Region

#Region "casting"

    Public Overrides Function Transform(xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' A similarity keeps right angles and side ratios, so the result is still a rectangle.
      ' Shears and non-uniform scales are not similarities, and their result must become a general
      ' four-sided polyline curve.
      If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
        Dim p As Polyline = m_value.ToPolyline
        p.Transform(xform)
        Return New GH_Curve(New PolylineCurve(p))
      Else
        ' This changes the wrapped value in place, and the same instance is returned rather than a
        ' new one.
        m_value.Transform(xform)
        Return Me
      End If
    End Function
    Public Overrides Function Morph(xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing
      ' A space morph can bend straight edges, so the rectangle is turned into a NURBS curve, and
      ' the result is always a GH_Curve.
      Dim nurbscurve As NurbsCurve = m_value.ToNurbsCurve
      xmorph.Morph(nurbscurve)
      Return New GH_Curve(nurbscurve)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      ' GH_Convert does the conversion and writes straight into this instance, and it is allowed
      ' both exact and inexact conversions.
      Return (GH_Convert.ToGHRectangle(source, GH_Conversion.Both, Me))
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' This matches when T is Rectangle3d or any type it can be assigned to, such as Object.
      ' Boxing through ptr lets the structure be cast to a generic T.
      If (GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_rectangle)) Then
        Dim ptr As Object = m_value
        target = DirectCast(ptr, T)
        Return (True)
      End If

      Return (False)
    End Function
#End Region

#Region "IO"
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
      ' Only the origin and the X and Y axes are stored, as nine doubles, because the Z axis
      ' follows from those two.
      writer.SetPlane("Plane", New GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z, m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z, m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
      ' The intervals are stored with both bounds rather than as a width and height, because a
      ' rectangle need not start at its plane origin. For example, X = [-2, 3] has a width of 5
      ' but begins 2 units before the origin.
      writer.SetInterval2D("Size", New GH_Interval2D(m_value.X.T0, m_value.X.T1, m_value.Y.T0, m_value.Y.T1))
      Return True
    End Function
#End Region

#Region "baking"

    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid rectangles are not baked. For a valid one the result is true, and the new object's
      ' id is returned through obj_guid.
      If Not IsValid Then Return False

      obj_guid = doc.Objects.AddPolyline(m_value.ToPolyline, att)

      Return True
    End Function

#End Region

#Region "previewing"

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property
    ''' <summary>
    ''' Nothing is drawn here because the rectangle is previewed only as an outline.
    ''' </summary>
    Public Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      ' The corners are taken in order 0 to 3, so joining consecutive corners and then corner 3
      ' back to corner 0 closes the outline.
      Dim p1 As Point3d = m_value.Corner(0)
      Dim p2 As Point3d = m_value.Corner(1)
      Dim p3 As Point3d = m_value.Corner(2)
      Dim p4 As Point3d = m_value.Corner(3)

      args.Pipeline.DrawLine(p1, p2, args.Color, args.Thickness)
      args.Pipeline.DrawLine(p2, p3, args.Color, args.Thickness)
      args.Pipeline.DrawLine(p3, p4, args.Color, args.Thickness)
      args.Pipeline.DrawLine(p4, p1, args.Color, args.Thickness)
    End Sub

#End Region

#Region "proxy"
    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_RectangleProxy(Me)
    End Function
    Public Class GH_RectangleProxy
      Inherits GH_GooProxy(Of GH_Rectangle)

      Public Sub New(ByVal nOwner As GH_Rectangle)
        MyBase.New(nOwner)
      End Sub

      ''' <summary>
      ''' The document editor is faded out while the user picks a rectangle. Finally makes sure it
      ''' fades back in, even when picking throws.
      ''' </summary>
      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim rec As GH_Rectangle = Getters.GH_RectangleGetter.GetRectangle
          ' A Nothing result, for example a cancelled pick, leaves the owner's value unchanged.
          If rec Is Nothing Then Return
          Me.Owner.Value = rec.Value
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

#Region "plane"

      ''' <summary>
      ''' RefreshProperties.All makes the property grid re-read every property after an edit, since
      ''' moving the plane or changing an axis affects other shown values.
      ''' </summary>
      <Category("Plane"), RefreshProperties(RefreshProperties.All), Description("Base Plane origin")> _
      Public ReadOnly Property Origin() As Kernel.Utility.GH_Point3d_Wrapper
        Get
          Dim pl As Plane = Owner.m_value.Plane
          Dim po As Point3d = pl.Origin
          ' The wrapper keeps its own copy of the point, and edits reach the rectangle only
          ' through the O_Changed callback.
          Dim w As New Kernel.Utility.GH_Point3d_Wrapper(po, AddressOf O_Changed)
          pl.Origin = po
          Return (w)
        End Get
      End Property

      <Category("Plane"), DisplayName("X Axis"), Description("Plane X-Axis"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property XAxis() As Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Dim rc As Rectangle3d = Owner.m_value
          Dim pl As Plane = rc.Plane
          Dim v As Vector3d = pl.XAxis
          Dim w As New Kernel.Utility.GH_Vector3d_Wrapper(v, AddressOf X_Changed)
          pl.XAxis = v
          Return (w)
        End Get
      End Property
      <Category("Plane"), DisplayName("Y Axis"), Description("Plane Y-Axis"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property YAxis() As Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Dim rc As Rectangle3d = Owner.m_value
          Dim pl As Plane = rc.Plane
          Dim v As Vector3d = pl.YAxis
          Dim w As New Kernel.Utility.GH_Vector3d_Wrapper(v, AddressOf Y_Changed)
          pl.YAxis = v
          Return (w)
        End Get
      End Property

      <Category("Plane"), DisplayName("Z Axis"), Description("Plane Z-Axis"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property ZAxis() As Kernel.Utility.GH_Vector3d_Wrapper
        Get
          Dim rc As Rectangle3d = Owner.m_value
          Dim pl As Plane = rc.Plane
          Dim v As Vector3d = pl.ZAxis
          Dim w As New Kernel.Utility.GH_Vector3d_Wrapper(v, AddressOf Z_Changed)
          pl.ZAxis = v
          Return (w)
        End Get
      End Property

      Private Sub O_Changed(sender As Kernel.Utility.GH_Point3d_Wrapper, point As Point3d)
        ' Plane is a structure, so the plane is copied, changed and assigned back. Setting
        ' m_value.Plane.Origin directly would only change a temporary copy.
        Dim pl As Plane = Owner.m_value.Plane
        pl.Origin = point
        Owner.m_value.Plane = pl
      End Sub
      Private Sub X_Changed(sender As Kernel.Utility.GH_Vector3d_Wrapper, vector As Vector3d)
        ' GH_PlaneModifier builds the changed plane from the current plane and the new X vector,
        ' and the whole plane is then written back.
        Owner.m_value.Plane = Kernel.Utility.GH_PlaneModifier.Set_X(Owner.m_value.Plane, vector)
      End Sub
      Private Sub Y_Changed(sender As Kernel.Utility.GH_Vector3d_Wrapper, vector As Vector3d)
        Owner.m_value.Plane = Kernel.Utility.GH_PlaneModifier.Set_Y(Owner.m_value.Plane, vector)
      End Sub
      Private Sub Z_Changed(sender As Kernel.Utility.GH_Vector3d_Wrapper, vector As Vector3d)
        Owner.m_value.Plane = Kernel.Utility.GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

#End Region

#Region "edges"
      <Category("Dimensions"), Description("Width of Rectangle"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Width() As Kernel.Utility.GH_Interval_Wrapper
        Get
          Dim rec As GH_Rectangle = Owner
          Dim dom As Interval = rec.m_value.X
          ' The interval is a structure, so the wrapper holds a copy, and edits come back through
          ' W_Changed.
          Dim w As New Kernel.Utility.GH_Interval_Wrapper(dom, AddressOf W_Changed)
          rec.m_value.X = dom
          Return (w)
        End Get
      End Property
      <Category("Dimensions"), Description("Height of rectangle"), RefreshProperties(RefreshProperties.All)> _
      Public ReadOnly Property Height() As Kernel.Utility.GH_Interval_Wrapper
        Get
          Dim rec As GH_Rectangle = Owner
          Dim dom As Interval = rec.m_value.Y
          Dim w As New Kernel.Utility.GH_Interval_Wrapper(dom, AddressOf H_Changed)
          rec.m_value.Y = dom
          Return (w)
        End Get
      End Property

      Private Sub W_Changed(sender As Kernel.Utility.GH_Interval_Wrapper, int As Interval)
        ' This replaces the whole X interval, both bounds, so the width and the position along the
        ' plane's X axis both follow the edited value.
        Owner.m_value.X = int
      End Sub
      Private Sub H_Changed(sender As Kernel.Utility.GH_Interval_Wrapper, int As Interval)
        Owner.m_value.Y = int
      End Sub

      <Category("Properties"), Description("Area of rectangle region")> _
      Public ReadOnly Property Area() As String
        Get
          ' The area and circumference are shown as read-only formatted strings, and they follow
          ' any edit because the grid refreshes all properties.
          Return Me.NumberToString(Owner.m_value.Area)
        End Get
      End Property
      <Category("Properties"), Description("Circumference of rectangle region")> _
      Public ReadOnly Property Circumference() As String
        Get
          Return Me.NumberToString(Owner.m_value.Circumference)
        End Get
      End Property

#End Region

    End Class
#End Region

  End Class
End Namespace
