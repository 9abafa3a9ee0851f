' Parameter that holds planes, draws them as wire previews and bakes them into the Rhino document.
' Raw Plane values are wrapped on cast, and interactive prompts use the plane getter, where a null
' or empty result counts as cancelled. Preview runs only in the wire pass, skipping locked or
' empty parameters, null items and invalid items. The wire colour depends on whether the top-level
' attributes are selected. A shared helper builds a plane surface that covers a bounding box as
' seen on a given plane.
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  '''<summary>
  ''' Grasshopper parameter type for Plane structures.
  ''' </summary>
  Public Class Param_Plane
    Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Contains a collection of three-dimensional axis-systems", "Params", "Geometry"))
    End Sub
    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane
    End Function
    ''' <summary>
    ''' Only a Rhino Plane is wrapped here; every other type yields Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Plane
      If (TypeOf (data) Is Plane) Then Return New GH_Plane(DirectCast(data, Plane))
      Return Nothing
    End Function
    ''' <summary>
    ''' A null plane from the getter counts as cancel.
    ''' </summary>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
      value = GH_PlaneGetter.GetPlane()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    ''' <summary>
    ''' An empty list counts as cancel, just like a null one.
    ''' </summary>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult
      values = GH_PlaneGetter.GetPlanes()
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Plane parameter"
      html.Description = "Represents a collection of Plane primitives. Planes are defined by an origin point and three axis vectors. They represent local coordinate-systems which are often used in transformation operations. <BR> " & System.Environment.NewLine & "Plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu." 'About
      html.ContactURI = "support@plugin-vendor.example"
      html.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, which could mean that the preview is far too small or way too big for your purposes. At present, there is no way to adjust the size of the preview widgets.") ' remark
      html.AddRemark("Planes can instantiate themselves from a number of different data types. Anything that can be represented by a point can also be represented by a plane." & _
                     "When confronted with point data (p), a new plane parallel to the World XY plane is created with the origin at (p). Planes can also be instantiated from planar curves and surfaces.") ' remark
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion") ' remark
      Return html.HtmlFormat
    End Function

#Region "Preview"
    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Planes draw nothing in the mesh pass; their whole preview happens in DrawViewportWires.
    ''' </summary>
    Public Overloads Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Overloads Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' An empty or locked parameter draws nothing.
      If (m_data.IsEmpty) Then Return
      If (Me.Locked) Then Return

      Dim preview_args As GH_PreviewWireArgs = Nothing
      ' The wire colour follows the selection state of the top-level attributes, so a parameter
      ' inside a selected object shows the selected colour.
      If Attributes.GetTopLevel.Selected Then
        preview_args = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)
      Else
        preview_args = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness)
      End If

      ' Walks every branch and item, skipping nulls and invalid planes so that only drawable items
      ' reach DrawViewportWires.
      For Each br As List(Of GH_Plane) In m_data.Branches
        For Each item As GH_Plane In br
          If (item Is Nothing) Then Continue For
          If Not item.IsValid Then Continue For
          item.DrawViewportWires(preview_args)
        Next
      Next
    End Sub
#End Region
#Region "Bake"
    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only while the parameter holds data.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Passing Nothing makes the full overload use the document's default attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      If att Is Nothing Then att = doc.CreateDefaultAttributes()
      ' The id is reused each iteration and added to obj_ids only when that item bakes
      ' successfully.
      Dim id As Guid
      For Each inst As IGH_BakeAwareData In m_data
        If inst Is Nothing Then Continue For
        If inst.BakeGeometry(doc, att, id) Then obj_ids.Add(id)
      Next
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
      End Get
    End Property

    ''' <summary>
    ''' Projects all eight box corners onto the plane, takes the smallest and largest u and v of
    ''' those projections and pads each side by one unit. For example, the World XY plane at the
    ''' origin with a box from (0,0,0) to (2,3,5) gives u in 0..2 and v in 0..3, and so a surface of
    ''' [-1,3] by [-1,4]. An invalid plane or box returns Nothing.
    ''' </summary>
    Public Shared Function PlaneThroughBox(P As Plane, B As BoundingBox) As PlaneSurface
      If Not P.IsValid Then Return Nothing
      If Not B.IsValid Then Return Nothing

      Dim ts(7) As Double
      Dim vs(7) As Double

      ' ClosestParameter writes the corner's plane coordinates into ts and vs at the same index,
      ' one slot per corner.
      P.ClosestParameter(B.PointAt(0, 0, 0), ts(0), vs(0))
      P.ClosestParameter(B.PointAt(1, 0, 0), ts(1), vs(1))
      P.ClosestParameter(B.PointAt(1, 1, 0), ts(2), vs(2))
      P.ClosestParameter(B.PointAt(0, 1, 0), ts(3), vs(3))
      P.ClosestParameter(B.PointAt(0, 0, 1), ts(4), vs(4))
      P.ClosestParameter(B.PointAt(1, 0, 1), ts(5), vs(5))
      P.ClosestParameter(B.PointAt(1, 1, 1), ts(6), vs(6))
      P.ClosestParameter(B.PointAt(0, 1, 1), ts(7), vs(7))

      ' Seeding with MaxValue and MinValue means the first corner replaces both bounds, whatever
      ' the sign of its coordinates.
      Dim tr(1) As Double : tr(0) = Double.MaxValue : tr(1) = Double.MinValue
      Dim vr(1) As Double : vr(0) = Double.MaxValue : vr(1) = Double.MinValue

      For i As Integer = 0 To 7
        tr(0) = Math.Min(tr(0), ts(i))
        tr(1) = Math.Max(tr(1), ts(i))
        vr(0) = Math.Min(vr(0), vs(i))
        vr(1) = Math.Max(vr(1), vs(i))
      Next

      ' The padding is a fixed one unit, not relative to the box size, so the surface always
      ' extends past the projected corners.
      Return New PlaneSurface(P, New Interval(tr(0) - 1, tr(1) + 1), New Interval(vr(0) - 1, vr(1) + 1))
    End Function
  End Class
End Namespace
