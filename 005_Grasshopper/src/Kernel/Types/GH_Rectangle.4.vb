' Wraps a Rhino Rectangle3d as Grasshopper geometry data, and every feature works on the single
' stored value m_value: duplication, bounding boxes, transforms, casting, serialization, baking
' and viewport preview. Operations a rectangle can survive, namely similarity transforms, change
' m_value and return the same instance. Operations it cannot survive, namely non-similarity
' transforms and space morphs, return a new GH_Curve and leave the rectangle untouched. The nested
' proxy shows the plane and the two size intervals in a property grid through wrapper objects.
' Each wrapper's change callback writes the edit straight back into the owner's m_value.
Imports System
Imports System.Drawing
Imports System.Linq
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Imports GH_IO
Imports GH_IO.Types
Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Rhino.Geometry

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Utility
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Types

  ''' <summary>
  ''' Defines a 3d rectangle geometry type.
  ''' </summary>
Public Class GH_Rectangle
      Inherits GH_GeometricGoo(Of Rectangle3d)
      Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Constructors"
      Public Sub New()
          MyBase.new()
      End Sub
      Public Sub New(ByVal rec As Rectangle3d)
          MyBase.New(rec)
      End Sub
      Public Sub New(ByVal other As GH_Rectangle)
          ' Copies the other instance's rectangle into the new one; Duplicate, DuplicateGeometry
          ' and DuplicateRectangle all go through this constructor.
          MyBase.New(other.m_value)
      End Sub
#End Region

#Region "Methods"

      Public Overrides Function Duplicate() As IGH_Goo
          Return DuplicateRectangle()
      End Function
      Public Overrides Function DuplicateGeometry() As IGH_GeometricGoo
          Return DuplicateRectangle()
      End Function
      Public Function DuplicateRectangle() As GH_Rectangle
          Return New GH_Rectangle(Me)
      End Function

      ''' <summary>
      ''' Validity is the rectangle's own IsValid, which Transform, Morph and BakeGeometry check
      ''' before doing any work.
      ''' </summary>
      Public Overrides ReadOnly Property IsValid() As Boolean
          Get
              Return m_value.IsValid
          End Get
      End Property

      Public Overrides ReadOnly Property Boundingbox() As BoundingBox
          Get
              Return m_value.BoundingBox
          End Get
      End Property

      ''' <summary>
      ''' Transforms a polyline built from the rectangle instead of the rectangle itself, so the
      ''' stored value stays unchanged and a shear or non-uniform scale still gives the box of the
      ''' distorted outline.
      ''' </summary>
      Public Overrides Function GetBoundingBox(ByVal xform As Transform) As BoundingBox
          Dim pl As Polyline = m_value.ToPolyline
          pl.Transform(xform)
          Return pl.BoundingBox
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

          ' A similarity (rotation, translation, uniform scale, reflection) keeps a rectangle a
          ' rectangle; a shear or non-uniform scale need not, so the outline is transformed as a
          ' closed polyline and returned as a new GH_Curve while Me stays as it was.
          If xform.SimilarityType = TransformSimilarityType.NotSimilarity Then
              Dim poly As Polyline = m_value.ToPolyline
              poly.Transform(xform)
              Return New GH_Curve(New PolylineCurve(poly))
          End If

          ' Similarity case: m_value is transformed in place and the same instance is returned, so
          ' a caller that needs the original must Duplicate first.
          m_value.Transform(xform)
          Return Me
      End Function

      Public Overrides Function Morph(ByVal xmorph As SpaceMorph) As IGH_GeometricGoo
          If Not IsValid Then Return Nothing
          ' Morphing always yields a GH_Curve built from a NURBS copy of the outline, since a
          ' morph can bend the edges so they are no longer straight or planar.
          Dim nc As NurbsCurve = m_value.ToNurbsCurve
          xmorph.Morph(nc)
          Return New GH_Curve(nc)
      End Function

      Public Overrides Function CastFrom(ByVal source As Object) As Boolean
          ' Delegates to GH_Convert.ToGHRectangle at the Secondary conversion level, passing Me as
          ' the instance to fill.
          Return GH_Convert.ToGHRectangle(source, GH_Conversion.Secondary, Me)
      End Function

      Public Overrides Function CastTo(Of Q)(ByRef target As Q) As Boolean
          ' Succeeds only when Q can hold a Rectangle3d, for example Rectangle3d itself or Object;
          ' the value is boxed through CObj so CType can convert it to the generic Q.
          If GetType(Q).IsAssignableFrom(GH_TypeLib.t_rc_rectangle) Then
              target = CType((CObj(m_value)), Q)
              Return True
          End If
          Return False
      End Function

      ''' <summary>
      ''' The plane is stored as its origin plus X and Y axes, nine numbers in all; the Z axis is
      ''' not written because it follows from the other two.
      ''' </summary>
      Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
          'Write internals.
          writer.SetPlane("Plane", New GH_Plane(m_value.Plane.Origin.X, m_value.Plane.Origin.Y, m_value.Plane.Origin.Z,
                                                m_value.Plane.XAxis.X, m_value.Plane.XAxis.Y, m_value.Plane.XAxis.Z,
                                                m_value.Plane.YAxis.X, m_value.Plane.YAxis.Y, m_value.Plane.YAxis.Z))
          ' Both ends of each interval are kept rather than width and height, so an X interval of
          ' [2,5] is written as 2 and 5, not as a width of 3, and the rectangle's offset within
          ' its plane is preserved.
          writer.SetInterval2D("Size", New GH_Interval2D(m_value.X.T0, m_value.X.T1, m_value.Y.T0, m_value.Y.T1))

          Return True
      End Function

#Region "IGH_BakeAwareData Members"
      Public Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements Grasshopper.Kernel.IGH_BakeAwareData.BakeGeometry
          If (Not Me.IsValid) Then
              Return False
          End If
          ' Bakes as a closed polyline rather than a rectangle object and returns the new object's
          ' id through obj_guid; invalid rectangles are rejected above before the document is
          ' touched.
          obj_guid = doc.Objects.AddPolyline(m_value.ToPolyline, att)
          Return True
      End Function

#End Region
#Region "IGH_PreviewData Members"
      Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
          Get
              ' Clipping uses the untransformed bounding box of m_value.
              Return Boundingbox
          End Get
      End Property

    ''' <summary>
    ''' Draws nothing in the shaded pass; the rectangle is previewed only by its outline in
    ''' DrawViewportWires.
    ''' </summary>
    Public Sub DrawViewportMeshes(vp As RhinoViewport, pl As DisplayPipeline, material As DisplayMaterial) Implements Grasshopper.Kernel.IGH_PreviewData.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(vp As RhinoViewport, pl As DisplayPipeline, color As System.Drawing.Color, thickness As Integer) Implements Grasshopper.Kernel.IGH_PreviewData.DrawViewportWires
              ' Corners are numbered in order around the rectangle, so joining 0-1, 1-2, 2-3 and
              ' 3-0 traces the closed outline with no diagonal.
              Dim c0 As Point3d = m_value.Corner(0)
              Dim c1 As Point3d = m_value.Corner(1)
              Dim c2 As Point3d = m_value.Corner(2)
              Dim c3 As Point3d = m_value.Corner(3)
              pl.DrawLine(c0, c1, color, thickness)
              pl.DrawLine(c1, c2, color, thickness)
              pl.DrawLine(c2, c3, color, thickness)
              pl.DrawLine(c3, c0, color, thickness)
    End Sub
#End Region

#End Region

#Region "Proxy Class"

      Public Overrides Function EmitProxy() As IGH_GooProxy
          Return New GH_RectangleProxy(Me)
      End Function

      ''' <summary>
      ''' Property-grid view of a GH_Rectangle: each editable property returns a fresh wrapper
      ''' holding the current value and a callback, and the callback writes the edited value back
      ''' into m_owner.m_value.
      ''' </summary>
      Public Class GH_RectangleProxy
          Inherits GH_GooProxy(Of GH_Rectangle)

          Public Sub New(ByVal nOwner As GH_Rectangle)
              MyBase.New(nOwner)
          End Sub

#Region "Plane Properties"

          ''' <summary>
          ''' RefreshProperties.All makes the grid re-read every property after an edit, so Area and
          ''' Circumference follow changes to the plane or size.
          ''' </summary>
          <RefreshProperties(RefreshProperties.All)> _
          <System.ComponentModel.Description("Base Plane origin")> _
          <System.ComponentModel.Category("Plane")> _
          Public ReadOnly Property Origin() As GH_Point3d_Wrapper
              Get
                  Dim rc As GH_Point3d_Wrapper
                  With Me.m_owner.m_value.Plane
                      Dim temp As Point3d = .Origin
                      rc = New GH_Point3d_Wrapper(temp, AddressOf O_Changed)
                      .Origin = temp
                  End With
                  Return rc
              End Get
          End Property
          Private Sub O_Changed(ByVal sender As GH_Point3d_Wrapper, ByVal point As Point3d)
              With Me.m_owner.m_value
                  ' Plane is a structure returned by value, so the origin is changed on a copy and
                  ' the whole plane is assigned back; setting .Plane.Origin directly would only
                  ' alter a temporary.
                  Dim temp As Plane = .Plane
                  temp.Origin = point
                  .Plane = temp
              End With
          End Sub

          <RefreshProperties(RefreshProperties.All)> _
          <System.ComponentModel.Description("Plane X-Axis")> _
          <System.ComponentModel.DisplayName("X Axis")> _
          <System.ComponentModel.Category("Plane")> _
          Public ReadOnly Property XAxis() As GH_Vector3d_Wrapper
              Get
                  With Me.m_owner.Value.Plane
                      Dim vec As Vector3d = .XAxis
                      Dim v As New GH_Vector3d_Wrapper(vec, AddressOf X_Changed)
                      .XAxis = vec
                      Return v
                  End With
              End Get
          End Property
          Private Sub X_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
              ' The replacement plane comes from GH_PlaneModifier.Set_X given the current plane
              ' and the new vector, and is assigned whole for the same value-copy reason as in
              ' O_Changed.
              m_owner.m_value.Plane = GH_PlaneModifier.Set_X(m_owner.m_value.Plane, vector)
          End Sub

          <RefreshProperties(RefreshProperties.All)> _
          <System.ComponentModel.Description("Plane Y-Axis")> _
          <System.ComponentModel.DisplayName("Y Axis")> _
          <System.ComponentModel.Category("Plane")> _
          Public ReadOnly Property YAxis() As GH_Vector3d_Wrapper
              Get
                  With Me.m_owner.Value.Plane
                      Dim vec As Vector3d = .YAxis
                      Dim v As New GH_Vector3d_Wrapper(vec, AddressOf Y_Changed)
                      .YAxis = vec
                      Return v
                  End With
              End Get
          End Property
          Private Sub Y_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
              ' Same pattern as X_Changed, using Set_Y for the Y axis.
              m_owner.m_value.Plane = GH_PlaneModifier.Set_Y(m_owner.m_value.Plane, vector)
          End Sub

          <RefreshProperties(RefreshProperties.All)> _
          <System.ComponentModel.Description("Plane Z-Axis")> _
          <System.ComponentModel.DisplayName("Z Axis")> _
          <System.ComponentModel.Category("Plane")> _
          Public ReadOnly Property ZAxis As GH_Vector3d_Wrapper
              Get
                  With Me.m_owner.Value.Plane
                      Dim vec As Vector3d = .ZAxis
                      Dim v As New GH_Vector3d_Wrapper(vec, AddressOf Z_Changed)
                      .ZAxis = vec
                      Return v
                  End With
              End Get
          End Property
          Private Sub Z_Changed(ByVal sender As GH_Vector3d_Wrapper, ByVal vector As Vector3d)
              ' Same pattern, using Set_Z; a Z-axis edit reaches the rectangle only through the
              ' plane GH_PlaneModifier returns.
              m_owner.m_value.Plane = GH_PlaneModifier.Set_Z(m_owner.m_value.Plane, vector)
          End Sub

#End Region

#Region "Dimensions"
          <RefreshProperties(RefreshProperties.All)> _
          <System.ComponentModel.Description("Width of Rectangle")> _
          <System.ComponentModel.Category("Dimensions")> _
          Public ReadOnly Property Width() As GH_Interval_Wrapper
              Get
                  With Me.m_owner
                      Dim i As Interval = .m_value.X
                      Dim Int As New GH_Interval_Wrapper(i, AddressOf W_Changed)
                      .m_value.X = i
                      Return Int
                  End With
              End Get
          End Property
          Private Sub W_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
              ' The whole X interval is replaced, so the width is its length and its start is the
              ' offset along the plane's X axis: [2,5] gives a width of 3 starting 2 units from
              ' the origin.
              m_owner.m_value.X = int
          End Sub

          <RefreshProperties(RefreshProperties.All)> _
          <System.ComponentModel.Description("Height of rectangle")> _
          <System.ComponentModel.Category("Dimensions")> _
          Public ReadOnly Property Height() As GH_Interval_Wrapper
              Get
                  With Me.m_owner
                      Dim i As Interval = .m_value.Y
                      Dim Int As New GH_Interval_Wrapper(i, AddressOf H_Changed)
                      .m_value.Y = i
                      Return Int
                  End With
              End Get
          End Property
          Private Sub H_Changed(ByVal sender As GH_Interval_Wrapper, ByVal int As Interval)
              ' Same as W_Changed for the Y interval, which sets the height and its offset along
              ' the plane's Y axis.
              m_owner.m_value.Y = int
          End Sub

          <System.ComponentModel.Category("Properties")> _
          <System.ComponentModel.Description("Area of rectangle region")> _
          Public ReadOnly Property Area() As String
              Get
                  ' Returned as text formatted by NumberToString, so the grid shows it as a
                  ' read-only value rather than an editable number.
                  Return NumberToString(m_owner.m_value.Area)
              End Get
          End Property

          <System.ComponentModel.Category("Properties")> _
          <System.ComponentModel.Description("Circumference of rectangle region")> _
          Public ReadOnly Property Circumference() As String
              Get
                  ' Circumference is the full perimeter of the rectangle, formatted the same way
                  ' as Area.
                  Return NumberToString(m_owner.m_value.Circumference)
              End Get
          End Property

#End Region

      End Class

#End Region

  End Class

End Namespace
