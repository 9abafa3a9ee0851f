' Defines the Plane parameter and the canvas attributes that give its stored planes a gumball.
' Param_Plane holds GH_Plane items; it prompts the user for planes, registers referenced IDs,
' draws wire previews and bakes its collected data. Param_PlaneAttributes yields one gumball per
' non-null persistent plane, and dragging that gumball writes the gumball frame back into the same
' GH_Plane item. PlaneThroughBox is a standalone shared helper that builds a plane surface large
' enough to cover a bounding box.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_PlaneAttributes
    Inherits GH_FloatingGeometryParamAttributes(Of GH_Plane)

    Public Sub New(param As Param_Plane)
      MyBase.New(param)
    End Sub

    'Gumball enumerator
    Protected Overrides Iterator Function GetGumballItems() As IEnumerable(Of ItemGumball)
      ' TryCast gives Nothing when the owner is not a Param_Plane, and the iterator then ends
      ' without yielding any gumball.
      Dim param As Param_Plane = TryCast(Owner, Param_Plane)
      If param Is Nothing Then Exit Function

      ' Only persistent data is offered, not the collected m_data, and NonNulls skips empty slots.
      ' Each gumball keeps the GH_Plane item itself, so moving the gumball edits the stored record
      ' directly.
      For Each item In param.PersistentData.NonNulls
        Dim x As New Rhino.UI.Gumball.GumballObject
        x.SetFromPlane(item.Value)
        Yield New PlaneGumball(item, x)
      Next
    End Function

    ''' <summary>
    ''' A basic implementation for a Plane gumball.
    ''' </summary>
    Protected Class PlaneGumball
      Inherits ItemGumball

      ''' <summary>
      ''' The shared constructor sets Settings once, before any instance passes it to the base
      ''' constructor. Rotation about all three axes and translation in the XY plane are enabled;
      ''' scaling, relocation and the menu are off.
      ''' </summary>
      Shared Sub New()
        Settings = New Rhino.UI.Gumball.GumballAppearanceSettings With
          {
            .MenuEnabled = False,
            .RotateXEnabled = True,
            .RotateYEnabled = True,
            .RotateZEnabled = True,
            .ScaleXEnabled = False,
            .ScaleYEnabled = False,
            .ScaleZEnabled = False,
            .TranslateXYEnabled = True,
            .TranslateYZEnabled = False,
            .TranslateZXEnabled = False,
            .RelocateEnabled = False,
            .Radius = 50
          }
      End Sub

      Public Sub New(value As GH_Plane, gumball As Rhino.UI.Gumball.GumballObject)
        MyBase.New(value, gumball, Settings)
      End Sub

      Public Overrides Function OnMouseMove(e As Rhino.UI.MouseCallbackEventArgs) As Boolean
        ' Clearing ReferenceID detaches the item from any referenced document object, so the
        ' dragged plane is kept as the item's own value.
        Value.ReferenceID = Nothing
        ' The gumball frame carries both the new origin and the rotated axes, so the whole plane
        ' is replaced.
        Dim gumballPlane = Conduit.Gumball.Frame.Plane
        Value.Value = gumballPlane

        Return True
      End Function
    End Class

  End Class

  <ParameterAutocomplete(GH_ParameterSide.Input, "{BC3E379E-7206-4e7b-B63A-FF61F4B38A3E}"),
   ParameterAutocomplete(GH_ParameterSide.Output, "{3CD2949B-4EA8-4ffb-A70C-5C380F9F46EA}")>
  Public Class Param_Plane
    Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IRcpAwareObject

    ''' <summary>
    ''' Initializes a new instance of the Plane parameter.
    ''' </summary>
    Public Sub New()
      ' Name "Plane", nickname "Pln", shown under the Params category in the Geometry subcategory.
      MyBase.New(New GH_InstanceDescription("Plane", "Pln", "Contains a collection of three-dimensional axis-systems", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      ' Installing Param_PlaneAttributes is what gives persistent planes their gumball on the
      ' canvas.
      m_attributes = New Param_PlaneAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane()
    End Function
    ''' <summary>
    ''' Only a Rhino Plane structure is wrapped here; any other input, such as a point or a curve,
    ''' returns Nothing from this method.
    ''' </summary>
    Protected Overrides Function PreferredCast(data As Object) As GH_Plane
      If TypeOf data Is Plane Then Return New GH_Plane(CType(data, Plane))
      Return Nothing
    End Function

    ''' <summary>Models can be cross referenced and this method will be called on all swapped guids.</summary>
    ''' <param name="id_list">Input list of cross references (original_guid, new_guid).</param>
    Public Overrides Sub RegisterRemoteIDs(id_list As GH_GuidTable)
      ' With wired sources the collected m_data holds the live values. Without sources, the
      ' persistent records are what must be registered.
      If (SourceCount > 0) Then
        For Each geo As IGH_GeometricGoo In m_data
          If (geo IsNot Nothing AndAlso geo.IsReferencedGeometry) Then
            ' Each referenced item maps its ReferenceID to this parameter, so the ID can be
            ' swapped if the model is cross-referenced.
            id_list.Add(geo.ReferenceID, Me)
          End If
        Next
      Else
        For Each geo As IGH_GeometricGoo In PersistentData
          If (geo IsNot Nothing AndAlso geo.IsReferencedGeometry) Then
            id_list.Add(geo.ReferenceID, Me)
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Prompt the user for a single plane.
    ''' </summary>
    ''' <param name="value">Pointer to the value that will contain a unique plane.</param>
    ''' <returns>The result of the prompt operation.</returns>
    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
      ' The getter returns Nothing when the user aborts, which is reported as cancel.
      value = Getters.GH_PlaneGetter.GetPlane()
      If (value Is Nothing) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success

    End Function
    ''' <summary>
    ''' Prompt the user for a set of planes.
    ''' </summary>
    ''' <param name="values">Pointer to an empty list that will be filled with new planes.</param>
    ''' <returns>The result of the prompt operation.</returns>
    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult
      values = Getters.GH_PlaneGetter.GetPlanes()
      ' An empty selection is treated the same as an abort.
      If (values Is Nothing OrElse values.Count = 0) Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Gets the exposure of this parameter. Always secondary.
    ''' </summary>
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    ''' <summary>
    ''' Gets the Icon for this parameter. Plane parameters have a special icon.
    ''' </summary>
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim frm As New GH_HtmlFormatter(Me) With
        {
          .Title = "Plane parameter",
          .Description = "Represents a collection of Plane primitives. Planes are defined by an origin point and three axis vectors. They represent local coordinate-systems which are often used in transformation operations. <BR> " & Environment.NewLine &
                         "Plane parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
          .ContactURI = "https://discourse.teltera.example/"
        }
      frm.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, which could mean that the preview is far too small or way too big for your purposes. At present, there is no way to adjust the size of the preview widgets.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      frm.AddRemark("Planes can instantiate themselves from a number of different data types. Anything that can be represented by a point can also be represented by a plane.When confronted with point data (p), a new plane parallel to the World XY plane is created with the origin at (p). Planes can also be instantiated from planar curves and surfaces.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      frm.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      Return frm.HtmlFormat()
    End Function

    ''' <summary>Allows parameter hiding.</summary>
    Public Overloads Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        If m_hidden <> value Then
          m_hidden = value
        End If
      End Set
    End Property
    Private m_hidden As Boolean = False

    ''' <summary>Allows parameter Previews.</summary>
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>Implements <see cref="IGH_PreviewObject.ClippingBox"/></summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        ' The box is computed on each call by the inherited preview helper, not cached here.
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    ''' <summary>Implements <see cref="IGH_PreviewObject.DrawViewportMeshes"/></summary>
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    ''' <summary>Implements <see cref="IGH_PreviewObject.DrawViewportWires"/></summary>
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' No wires are drawn when there is no collected data or when the parameter is locked.
      If m_data.IsEmpty Then Return
      If [Locked] Then Return
      Dim wire_args As GH_PreviewWireArgs
      ' The selection state of the top-level attributes picks the colour, so a parameter embedded
      ' in a component follows that component's selection.
      If Attributes.GetTopLevel.Selected Then
        wire_args = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)
      Else
        wire_args = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness)
      End If
      For Each branch As List(Of GH_Plane) In m_data.Branches
        For Each item As GH_Plane In branch
          ' Null and invalid planes are skipped so that one bad item does not stop the rest from
          ' drawing.
          If ((item IsNot Nothing) AndAlso item.IsValid) Then
            item.DrawViewportWires(wire_args)
          End If
        Next
      Next
    End Sub

    ''' <summary>Implements <see cref="IGH_BakeAwareObject.IsBakeCapable"/></summary>
    ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered only when the collected data is not empty; persistent data alone does
        ' not count.
        Return Not m_data.IsEmpty
      End Get
    End Property
    ''' <summary>Implements <see cref="IGH_BakeAwareObject.BakeGeometry(RhinoDoc, List{Guid})"/></summary>
    Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards to the overload below with no object attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>Implements <see cref="IGH_BakeAwareObject.BakeGeometry(RhinoDoc, ObjectAttributes, List{Guid})"/></summary>
    Sub BakeGeometry(doc As Rhino.RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The utility bakes all of m_data into the given Rhino document, and the new object IDs are
      ' appended to the caller's list rather than replacing it.
      Dim bake As New GH_BakeUtility(OnPingDocument)
      bake.BakeObjects(m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

    ''' <summary>Create a new proxy to represent this parameter.</summary>
    ''' <returns>New instance of <see cref="GH_PersistentParamPublishProxy"/>.</returns>
    Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_PersistentParamPublishProxy(Me)
    End Function
    Const ComponentGuidStr = "{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}"
    ''' <summary>Gets the unique ID of this parameter.</summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' A new Guid is parsed from the constant on every read.
        Return New Guid(ComponentGuidStr)
      End Get
    End Property

    ''' <summary>
    ''' Projects the eight box corners onto P, takes the smallest and largest s and t parameters,
    ''' and pads each range by one unit. For example, with P as world XY and a box from (0,0,0) to
    ''' (2,3,4), s spans 0 to 2 and t spans 0 to 3, so the surface gets domains [-1,3] and [-1,4].
    ''' An invalid plane or box returns Nothing.
    ''' </summary>
    Public Shared Function PlaneThroughBox(P As Plane, B As BoundingBox) As PlaneSurface
      If Not P.IsValid Then Return Nothing
      If Not B.IsValid Then Return Nothing

      Dim s As Double() = New Double(7) {}
      Dim t As Double() = New Double(7) {}
      ' PointAt takes normalized box coordinates, so each 0/1 triple is one corner; every corner
      ' gets its plane parameters in the same slot of s and t.
      P.ClosestParameter(B.PointAt(0, 0, 0), s(0), t(0))
      P.ClosestParameter(B.PointAt(1, 0, 0), s(1), t(1))
      P.ClosestParameter(B.PointAt(1, 1, 0), s(2), t(2))
      P.ClosestParameter(B.PointAt(0, 1, 0), s(3), t(3))
      P.ClosestParameter(B.PointAt(0, 0, 1), s(4), t(4))
      P.ClosestParameter(B.PointAt(1, 0, 1), s(5), t(5))
      P.ClosestParameter(B.PointAt(1, 1, 1), s(6), t(6))
      P.ClosestParameter(B.PointAt(0, 1, 1), s(7), t(7))
      ' The lower end is seeded with Double.MaxValue and the upper end with Double.MinValue, the
      ' most negative double, so the first corner sets both ends of each range.
      Dim sdom As Double() = {Double.MaxValue, Double.MinValue}
      Dim tdom As Double() = {Double.MaxValue, Double.MinValue}
      For i As Integer = 0 To 7
        sdom(0) = Math.Min(sdom(0), s(i))
        sdom(1) = Math.Max(sdom(1), s(i))
        tdom(0) = Math.Min(tdom(0), t(i))
        tdom(1) = Math.Max(tdom(1), t(i))
      Next

      ' The extra unit on every side keeps box corners that lie exactly on the range limits inside
      ' the surface.
      Return New PlaneSurface(P, New Interval(sdom(0) - 1, sdom(1) + 1), New Interval(tdom(0) - 1, tdom(1) + 1))
    End Function
  End Class
End Namespace
