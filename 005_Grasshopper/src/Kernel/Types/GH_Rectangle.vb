' Wraps a Rectangle3d so Grasshopper can carry, preview, bake and serialize it; because
' Rectangle3d is a structure, copies share nothing. Transform keeps the result a rectangle only
' when every corner still lands where the transformed rectangle puts it, and otherwise returns a
' polyline curve. Morph always returns a NURBS curve, so callers must accept a different goo type
' back. Write and Read store the base plane plus the X and Y domains, and the nested proxy edits
' those parts of m_value in place through wrapper callbacks.
Imports System.ComponentModel
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Utility
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types
  ''' <summary>
  ''' GH_Rectangle defines a Goo wrapper class suitible for containing
  ''' a Rectangle3d primitive.
  ''' </summary>
  Public Class GH_Rectangle
    Inherits GH_GeometricGoo(Of Rectangle3d)
    Implements IGH_BakeAwareData, IGH_PreviewData


    ''' <summary>
    ''' Initializes a new instance of the GH_Rectangle class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the GH_Rectangle class.
    ''' </summary>
    Public Sub New(ByVal rec As Rectangle3d)
      MyBase.New(rec)
    End Sub


    ''' <summary>
    ''' Initializes a new instance of the GH_Rectangle class.
    ''' </summary>
    Public Sub New(ByVal other As GH_Rectangle)
      ' Passing the structure copies it, so the two wrappers stay independent.
      MyBase.New(other.m_value)
    End Sub

    Public Overrides Function Duplicate() As IGH_Goo
      Return DuplicateRectangle()
    End Function
    Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
      Return DuplicateRectangle()
    End Function
    Public Function DuplicateRectangle() As GH_Rectangle
      Return New GH_Rectangle(Me)
    End Function


    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        ' m_value is a structure and cannot be Nothing, so validity comes straight from
        ' Rectangle3d.
        Return m_value.IsValid
      End Get
    End Property
    Public Overrides ReadOnly Property IsValidWhyNot() As String
      Get
        Return GH_Format.FormatRectangleValidity(m_value, "Rectangle")
      End Get
    End Property

    Public Overrides ReadOnly Property Boundingbox() As BoundingBox
      Get
        Return m_value.BoundingBox
      End Get
    End Property

    ''' <summary>
    ''' Transforms the four-corner polyline instead of the rectangle, so a shear or projection that
    ''' breaks the rectangle still yields a correct box.
    ''' </summary>
    Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
      Dim pline As Polyline = m_value.ToPolyline()
      pline.Transform(xform)
      Return pline.BoundingBox
    End Function

    Public Overrides Function ToString() As String
      Return String.Format("Rectangle (w={0}, h={1})", GH_Format.FormatDouble(m_value.Width), GH_Format.FormatDouble(m_value.Height))
    End Function

    Public Overrides ReadOnly Property TypeDescription() As String
      Get
        Return "3D rectangle"
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Rectangle"
      End Get
    End Property

    Public Overrides Function Transform(ByVal xform As Transform) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' Works on a copy; m_value is replaced only once the corner check below passes.
      Dim rec As Rectangle3d = m_value
      rec.Transform(xform)

      ' Return conversion to polyline if rec has become skew or some other bull shit
      For i = 0 To 3
        ' Each original corner is transformed on its own and compared with the same corner of the
        ' transformed rectangle. A gap above 1e-6, as when a shear turns the rectangle into a
        ' parallelogram, means the result is no longer a rectangle.
        Dim pA As Point3d = m_value.Corner(i)
        Dim pB As Point3d = rec.Corner(i)
        pA.Transform(xform)
        If pA.DistanceTo(pB) > 0.000001 Then
          ' In that case Me is left unchanged, and a new polyline curve through the transformed
          ' corners is returned instead.
          Dim pline As Polyline = m_value.ToPolyline()
          pline.Transform(xform)
          Return New GH_Curve(New PolylineCurve(pline))
        End If
      Next

      ' Only this path mutates and returns Me.
      m_value = rec
      Return Me
    End Function
    Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
      If Not IsValid Then Return Nothing

      ' The result is always a new GH_Curve built from a NURBS copy, and Me is not modified.
      Dim crv As NurbsCurve = m_value.ToNurbsCurve()
      xmorph.Morph(crv)
      Return New GH_Curve(crv)
    End Function

    Public Overrides Function CastFrom(ByVal source As Object) As Boolean
      Return GH_Convert.ToGHRectangle(source, GH_Conversion.Both, Me)
    End Function
    Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
      ' The target receives a copy of the structure, so changing it does not affect this wrapper.
      If GetType(T).IsAssignableFrom(GH_TypeLib.t_rc_rectangle) Then

        Dim temp As Object = m_value
        target = CType(temp, T)
        Return True
      End If

      Return False
    End Function

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
      ' Only the origin and the X and Y axes are written; Read rebuilds the plane from these
      ' three.
      Dim plnO As Point3d = m_value.Plane.Origin
      Dim plnX As Vector3d = m_value.Plane.XAxis
      Dim plnY As Vector3d = m_value.Plane.YAxis


      writer.SetPlane("Plane", _
      New GH_IO.Types.GH_Plane(plnO.X, plnO.Y, plnO.Z, _
      plnX.X, plnX.Y, plnX.Z, plnY.X, plnY.Y, plnY.Z))
      ' Width and height are stored as the X and Y domains with their offsets, so a domain from 2
      ' to 5 is saved as 2..5 and not as a width of 3.
      writer.SetInterval2D("Size", New GH_IO.Types.GH_Interval2D(m_value.X.T0, m_value.X.T1, m_value.Y.T0, m_value.Y.T1))

      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim gh_plane As GH_IO.Types.GH_Plane = reader.GetPlane("Plane")
      Dim gh_int As GH_IO.Types.GH_Interval2D = reader.GetInterval2D("Size")

      Dim plnO As New Point3d(gh_plane.Origin.x, gh_plane.Origin.y, gh_plane.Origin.z)
      Dim plnX As New Vector3d(gh_plane.XAxis.x, gh_plane.XAxis.y, gh_plane.XAxis.z)
      Dim plnY As New Vector3d(gh_plane.YAxis.x, gh_plane.YAxis.y, gh_plane.YAxis.z)
      ' Rebuilds the plane from its origin and two axes, then the rectangle from the u and v
      ' domains written by Write.
      m_value = New Rectangle3d( _
        New Plane(plnO, plnX, plnY), _
        New Interval(gh_int.u.a, gh_int.u.b), _
        New Interval(gh_int.v.a, gh_int.v.b) _
        )

      Return True
    End Function

    Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid rectangles are never baked; valid ones are added as a polyline, not as a rectangle
      ' object.
      If Not IsValid Then Return False

      obj_guid = doc.Objects.AddPolyline(m_value.ToPolyline(), att)
      Return True
    End Function

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        Return Me.Boundingbox
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Me.IsGeometryLoaded Then
        ' A zero pen thickness draws nothing. Otherwise CInt rounds the thickness to a whole pixel
        ' width, so 1.6 gives 2.
        If args.CurvePen.Thickness <> 0 Then
          Dim c As System.Drawing.Color = args.CurvePen.Color
          Dim i As Integer = CInt(args.CurvePen.Thickness)

          Dim pt1 As Rhino.Geometry.Point3d = m_value.Corner(0)
          Dim pt2 As Rhino.Geometry.Point3d = m_value.Corner(1)
          Dim pt3 As Rhino.Geometry.Point3d = m_value.Corner(2)
          Dim pt4 As Rhino.Geometry.Point3d = m_value.Corner(3)

          ' Rectangle is just an inline curve...
          args.Pipeline.DrawLine(pt1, pt2, c, i)
          args.Pipeline.DrawLine(pt2, pt3, c, i)
          args.Pipeline.DrawLine(pt3, pt4, c, i)
          ' Corners 0 to 3 run around the rectangle, so this fourth line closes the loop back to
          ' corner 0.
          args.Pipeline.DrawLine(pt4, pt1, c, i)

        End If
      End If
    End Sub

    Public Overrides Function EmitProxy() As IGH_GooProxy
      Return New GH_RectangleProxy(Me)
    End Function

    ''' <summary>
    ''' Exposes the plane and the domains for editing; each wrapper's callback writes the change
    ''' straight into Owner.m_value.
    ''' </summary>
    Public Class GH_RectangleProxy
      Inherits GH_GooProxy(Of GH_Rectangle)
      Public Sub New(nOwner As GH_Rectangle)
        MyBase.New(nOwner)
      End Sub

      Public Overrides Sub Construct()
        Try
          Instances.DocumentEditorFadeOut()
          Dim oRef = Getters.GH_RectangleGetter.GetRectangle()
          If oRef IsNot Nothing Then
            Owner.Value = oRef.Value
          End If
        Finally
          Instances.DocumentEditorFadeIn()
        End Try
      End Sub

      <Description("Base Plane origin"), Category("Plane"),
      RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Origin() As GH_Point3d_Wrapper
        Get
          Return New GH_Point3d_Wrapper(Owner.m_value.Plane.Origin, AddressOf O_Changed)
        End Get
      End Property
      Private Sub O_Changed(sender As GH_Point3d_Wrapper, point As Point3d)
        ' Plane is a structure returned by value, so it is copied, changed and assigned back;
        ' changing the copy alone would be lost.
        Dim basePlane As Plane = Owner.m_value.Plane
        basePlane.Origin = point
        Owner.m_value.Plane = basePlane
      End Sub

      <Description("Plane X-Axis"), Category("Plane"), DisplayName("X Axis"),
      RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property XAxis() As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.XAxis, AddressOf X_Changed)
        End Get
      End Property
      Private Sub X_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        ' GH_PlaneModifier builds the changed plane, which then replaces the rectangle's plane as
        ' a whole.
        Owner.m_value.Plane = GH_PlaneModifier.Set_X(Owner.m_value.Plane, vector)
      End Sub

      <Description("Plane Y-Axis"), Category("Plane"), DisplayName("Y Axis"),
      RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property YAxis() As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.YAxis, AddressOf Y_Changed)
        End Get
      End Property
      Private Sub Y_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Owner.m_value.Plane = GH_PlaneModifier.Set_Y(Owner.m_value.Plane, vector)
      End Sub

      <Description("Plane Z-Axis"), Category("Plane"), DisplayName("Z Axis"),
      RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property ZAxis() As GH_Vector3d_Wrapper
        Get
          Return New GH_Vector3d_Wrapper(Owner.Value.Plane.ZAxis, AddressOf Z_Changed)
        End Get
      End Property
      Private Sub Z_Changed(sender As GH_Vector3d_Wrapper, vector As Vector3d)
        Owner.m_value.Plane = GH_PlaneModifier.Set_Z(Owner.m_value.Plane, vector)
      End Sub

      <Description("Width of Rectangle"), Category("Dimensions"),
      RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Width() As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(Owner.m_value.X, AddressOf W_Changed)
        End Get
      End Property
      Private Sub W_Changed(sender As GH_Interval_Wrapper, [int] As Interval)
        ' The interval replaces the domain directly, so an edit can move the rectangle along its
        ' plane axis as well as resize it.
        Owner.m_value.X = [int]
      End Sub

      <Description("Height of rectangle"), Category("Dimensions"),
      RefreshProperties(RefreshProperties.All)>
      Public ReadOnly Property Height() As GH_Interval_Wrapper
        Get
          Return New GH_Interval_Wrapper(Owner.m_value.Y, AddressOf H_Changed)
        End Get
      End Property
      Private Sub H_Changed(sender As GH_Interval_Wrapper, [int] As Interval)
        Owner.m_value.Y = [int]
      End Sub

      <Description("Area of rectangle region"), Category("Properties")>
      Public ReadOnly Property Area() As String
        Get
          ' Read-only figure formatted as text from the current m_value; like Circumference below,
          ' it follows any edit made through the wrappers.
          Return NumberToString(Owner.m_value.Area)
        End Get
      End Property

      <Description("Circumference of rectangle region"), Category("Properties")>
      Public ReadOnly Property Circumference() As String
        Get
          Return NumberToString(Owner.m_value.Circumference)
        End Get
      End Property
    End Class
  End Class
End Namespace
