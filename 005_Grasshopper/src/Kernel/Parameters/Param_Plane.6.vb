' Holds plane values, taken either from RhinoCommon Plane objects or from interactive picking.
' Each valid plane is drawn as wires in the viewport, in the selected or the normal wire colour.
' Baking hands every non-null item to its own bake routine, with either the given or the default
' document attributes, and gathers the ids of new objects. The shared PlaneThroughBox helper sizes
' a PlaneSurface on a plane so that it covers the projection of a bounding box.
Imports System.Drawing

Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Represents an indexed list of Planes.
  ''' </summary>
  Public Class Param_Plane
    Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    Sub New()
      MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Contains a collection of three-dimensional axis-systems", "Params", "Geometry"))
    End Sub

    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane
    End Function
    ''' <summary>
    ''' Only a boxed RhinoCommon Plane is wrapped here; any other type yields Nothing.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As System.Object) As GH_Plane
      If TypeOf (data) Is Plane Then
        Return New GH_Plane(DirectCast(data, Plane))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
      ' The getter returns Nothing when the user aborts, and that is reported as cancel.
      value = GH_PlaneGetter.GetPlane
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult
      values = GH_PlaneGetter.GetPlanes
      ' An aborted pick and an empty pick both count as cancel, so a success always carries at
      ' least one plane.
      If (values Is Nothing) OrElse (values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)

      html.Title = "Plane parameter"
      html.Description = "Represents a collection of Plane primitives. Planes are defined by an origin point and three axis vectors. They represent local coordinate-systems which are often used in transformation operations. <BR> " + Environment.NewLine + "Plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "support@plugin.example"
      html.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, which could mean that the preview is far too small or way too big for your purposes. At present, there is no way to adjust the size of the preview widgets.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Planes can instantiate themselves from a number of different data types. Anything that can be represented by a point can also be represented by a plane." + "When confronted with point data (p), a new plane parallel to the World XY plane is created with the origin at (p). Planes can also be instantiated from planar curves and surfaces.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat
    End Function

#Region " IGH_Preview "
    Private m_hidden As Boolean = False
    Public Property Hidden As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    Public ReadOnly Property ClippingBox As BoundingBox Implements Grasshopper.Kernel.IGH_PreviewObject.ClippingBox
      Get
        ' Computed on every access from the current data.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>
    ''' Planes are drawn as wires only, so this pass draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportWires
      ' Nothing is drawn when the data is empty or the parameter is locked.
      If m_data.IsEmpty Then Return
      If Me.Locked Then Return

      Dim wire_arg As GH_PreviewWireArgs
      ' Selection is read from the top-level attributes, so a parameter embedded in a component
      ' draws in the selected colour when that component is selected.
      If (Me.Attributes.GetTopLevel.Selected) Then
        wire_arg = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)
      Else
        wire_arg = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness)
      End If

      For Each path As List(Of GH_Plane) In m_data.Branches
        For Each item As GH_Plane In path
          ' Null entries and invalid planes are skipped one by one, so one bad item does not stop
          ' the rest from drawing.
          If item Is Nothing Then Continue For
          If Not item.IsValid Then Continue For
          item.DrawViewportWires(wire_arg)
        Next
      Next
    End Sub
#End Region

#Region " IGH_Bake "
    Public ReadOnly Property IsBakeCapable As Boolean Implements Grasshopper.Kernel.IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is offered whenever any data exists, even if every item later fails to bake.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Passes no attributes so that the overload below supplies the document defaults.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      ' obj_ids must not be Nothing. Only ids of items whose own bake reports success are
      ' appended, so the list can end up shorter than the data.
      If att Is Nothing Then att = doc.CreateDefaultAttributes
      For Each item As IGH_BakeAwareData In m_data
        Dim obj_id As Guid
        If (item IsNot Nothing) AndAlso (item.BakeGeometry(doc, att, obj_id)) Then
          obj_ids.Add(obj_id)
        End If
      Next
    End Sub
#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the plane or the box is invalid. Each of the eight box corners is
    ''' projected onto P as a (u, v) pair, and the extremes become the surface domains, padded by
    ''' one unit on every side. Example: with P as the World XY plane and B from (0,0,0) to (2,3,5),
    ''' u runs 0 to 2 and v runs 0 to 3, giving intervals -1 to 3 and -1 to 4.
    ''' </summary>
    Public Shared Function PlaneThroughBox(ByVal P As Rhino.Geometry.Plane, ByVal B As Rhino.Geometry.BoundingBox) As PlaneSurface
      'make sure the inputs make sense
      If Not (P.IsValid) Then Return Nothing
      If Not (B.IsValid) Then Return Nothing

      ' compute coordinates of corners on the plane defined by P
      Dim plane_coor_u(7) As Double, plane_coor_v(7) As Double
      ' Corners are addressed by normalised box coordinates, 0 or 1 on each axis, so all eight are
      ' reached whatever the box size.
      P.ClosestParameter(B.PointAt(0.0, 0.0, 0.0), plane_coor_u(0), plane_coor_v(0))  ' X=0 Y=0 Z=0 corner of B
      P.ClosestParameter(B.PointAt(1.0, 0.0, 0.0), plane_coor_u(1), plane_coor_v(1))  ' X=1 Y=0 Z=0 corner of B
      P.ClosestParameter(B.PointAt(1.0, 1.0, 0.0), plane_coor_u(2), plane_coor_v(2))  ' X=1 Y=1 Z=0 corner of B
      P.ClosestParameter(B.PointAt(0.0, 1.0, 0.0), plane_coor_u(3), plane_coor_v(3))  ' X=0 Y=1 Z=0 corner of B
      P.ClosestParameter(B.PointAt(0.0, 0.0, 1.0), plane_coor_u(4), plane_coor_v(4))  ' X=0 Y=0 Z=1 corner of B
      P.ClosestParameter(B.PointAt(1.0, 0.0, 1.0), plane_coor_u(5), plane_coor_v(5))  ' X=1 Y=0 Z=1 corner of B
      P.ClosestParameter(B.PointAt(1.0, 1.0, 1.0), plane_coor_u(6), plane_coor_v(6))  ' X=1 Y=1 Z=1 corner of B
      P.ClosestParameter(B.PointAt(0.0, 1.0, 1.0), plane_coor_u(7), plane_coor_v(7))  ' X=0 Y=1 Z=1 corner of B

      ' get min and max in each direction
      Dim minmaxu() As Double = {Double.MaxValue, Double.MinValue}
      ' Each array holds {min, max}. Starting from Double.MaxValue and Double.MinValue, the most
      ' negative double, means the first corner always replaces both entries.
      Dim minmaxv() As Double = {Double.MaxValue, Double.MinValue}
      Dim i As Integer

      For i = 0 To 7
        minmaxu(0) = Math.Min(minmaxu(0), plane_coor_u(i))
        minmaxu(1) = Math.Max(minmaxu(1), plane_coor_u(i))
        minmaxv(0) = Math.Min(minmaxv(0), plane_coor_v(i))
        minmaxv(1) = Math.Max(minmaxv(1), plane_coor_v(i))
      Next i

      ' Return plane, slighty expanded to ensure that the plane encloses
      ' the whole box.
      Return New PlaneSurface(P, New Interval(minmaxu(0) - 1, minmaxu(1) + 1), New Interval(minmaxv(0) - 1, minmaxv(1) + 1))
    End Function
  End Class
End Namespace
