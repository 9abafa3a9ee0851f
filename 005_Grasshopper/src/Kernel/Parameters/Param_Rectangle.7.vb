' Holds rectangle values and gives them custom canvas attributes that carry gumball state for
' moving rectangles in the Rhino viewport. The attributes keep three lists: rectangles, gumball
' objects and display conduits. The mouse handler reads these lists by one shared index, so entry
' i of each list must belong to the same rectangle. A left press picks the first conduit whose
' gumball is hit; each drag step then rebuilds that rectangle on the gumball frame and expires the
' solution, with one undo record per drag. On release, gumballs are shown again only for selected
' attributes.
Imports System.Drawing

Imports Rhino.UI
Imports Rhino.UI.Gumball

Imports System.ComponentModel

Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.Geometry.Intersect
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects

Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML

Imports Grasshopper.Getters

Namespace Grasshopper.Kernel.Parameters

  Friend Class Param_RectangleAttributes
    Inherits GH_FloatingParamAttributes

    Public Sub New(ByVal param As Param_Rectangle)
      MyBase.New(param)
    End Sub

#Region " Gumball support "
    Private Class MouseHandler
      Inherits MouseCallback

      ''' <summary>
      ''' The attributes whose lists this handler reads; index is a position in those lists, or -1
      ''' when no drag is active.
      ''' </summary>
      Private param As Param_RectangleAttributes
      Private index As Integer = (-1)
      ''' <summary>
      ''' Set on a successful pick and cleared on the first drag step, so a whole drag produces a
      ''' single undo record.
      ''' </summary>
      Private undo As Boolean = False

      Public Sub New(ByVal owner As Param_RectangleAttributes)
        MyBase.New()
        Me.param = owner
        Me.index = (-1)
      End Sub

      Private Function GhRectangle() As GH_Rectangle
        ' Returns Nothing when no drag is active, when the owner is missing, or when the index
        ' lies past the end of the rectangle list.
        If (index < 0) Then Return Nothing
        If (param Is Nothing) Then Return Nothing
        If (index >= param.m_rectangles.Count) Then Return Nothing
        Return param.m_rectangles(index)
      End Function

      Protected Overrides Sub OnMouseDown(ByVal e As MouseCallbackEventArgs)
        index = (-1)
        ' The index is reset first so that a press which misses every gumball cannot drag a
        ' rectangle chosen earlier.
        If (param.m_conduits.Count = 0) Then Return
        If (e.Button <> MouseButtons.Left) Then Return

        Dim pick_context As PickContext = CreatePickContext(e.View.MainViewport, e.ViewportPoint)

        ' Conduits are tested in list order and the first hit wins; cancelling the event keeps
        ' Rhino from also handling the press.
        For Each conduit As GumballDisplayConduit In param.m_conduits
          If (conduit.PickGumball(pick_context, Nothing)) Then
            ' IndexOf returns the first matching entry, which is this conduit as long as the list
            ' holds no duplicates.
            index = param.m_conduits.IndexOf(conduit)
            undo = True
            e.Cancel = True
            Return
          End If
        Next

        ' A press that hits no gumball goes on to default processing.
        MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnMouseMove(ByVal e As MouseCallbackEventArgs)
        If (index < 0) Then Return
        If (param.m_conduits.Count = 0) Then Return
        ' The live button state is checked, so moves without the left button held are ignored.
        If (Control.MouseButtons <> MouseButtons.Left) Then Return

        If (index >= param.m_conduits.Count) Then Return
        If (undo = True) Then
          ' The undo event is recorded on the first move rather than on the press, so a click
          ' without a drag leaves no undo entry.
          param.Owner.RecordUndoEvent("Gumball drag")
          undo = False
        End If

        Dim conduit As GumballDisplayConduit = param.m_conduits(index)
        ' A pick result with mode None means no gumball part is being dragged.
        If (conduit.PickResult.Mode = GumballMode.None) Then Return

        conduit.CheckShiftAndControlKeys()

        Dim frustum_line As Line
        ' If the viewport cannot give a frustum line for the pointer, Line.Unset is used in its
        ' place.
        If Not e.View.MainViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, frustum_line) Then
          frustum_line = Line.Unset
        End If

        Dim cplane As Plane = e.View.MainViewport.GetConstructionPlane.Plane
        Dim line_param As Double
        ' The mouse ray is intersected with the active construction plane to get the drag point.
        Intersection.LinePlane(frustum_line, cplane, line_param)
        Dim line_pt As Point3d = frustum_line.PointAt(line_param)

        ' If the gumball rejects the update, the rectangle and the solution are left unchanged.
        If Not conduit.UpdateGumball(line_pt, frustum_line) Then Return

        ' Gumball is transformed, now we need to get gumball offset (translation + rotation)
        Dim gh As GH_Rectangle = GhRectangle()
        If (gh IsNot Nothing) Then
          Dim gb As GumballFrame = conduit.Gumball.Frame
          Dim plane_frame As Rhino.Geometry.Plane = gb.Plane
          ' Only the frame is taken from the gumball, and the X and Y intervals are kept. Dragging
          ' therefore moves and rotates the rectangle but never resizes it; for example, a
          ' rectangle spanning 0 to 4 by 0 to 2 keeps those intervals on the new frame.
          gh.Value = New Rectangle3d(plane_frame, gh.Value.X, gh.Value.Y)
          ' Expiring with True recomputes the solution with the moved rectangle.
          param.Owner.ExpireSolution(True)
        End If

        ' Views redraw on every handled move, and cancelling the event stops Rhino from handling
        ' the drag itself.
        RhinoDoc.ActiveDoc.Views.Redraw()
        e.Cancel = True
      End Sub

      Protected Overrides Sub OnMouseUp(ByVal e As MouseCallbackEventArgs)
        ' Releases that do not end a gumball drag are left alone.
        If (index < 0) Then Return
        If (e.Button <> MouseButtons.Left) Then Return

        If Not param Is Nothing Then
          ' All gumballs are hidden first and shown again only when the attributes are selected,
          ' so a deselected parameter keeps none visible after the drag.
          param.HideAllGumballs()

          If param.Selected Then
            'only show gumball for selected object
            param.ShowAllGumballs()
          End If
          RhinoDoc.ActiveDoc.Views.Redraw()
        End If
        ' Clearing the index ends the drag; further moves are ignored until the next successful
        ' pick.
        index = (-1)

        e.Cancel = True
      End Sub

      ''' <summary>
      ''' Builds a point pick at the window point from the viewport's pick transform and frustum
      ''' line, updating the clipping planes only after both are set.
      ''' </summary>
      Private Function CreatePickContext(ByVal view As RhinoViewport, ByVal windowPoint As System.Drawing.Point) As PickContext
        Dim context As New PickContext()
        context.View = view.ParentView
        context.PickStyle = PickStyle.PointPick
        Dim pick_xform As Transform = view.GetPickTransform(windowPoint)
        context.SetPickTransform(pick_xform)
        Dim pick_line As Line
        view.GetFrustumLine(windowPoint.X, windowPoint.Y, pick_line)
        context.PickLine = pick_line
        context.UpdateClippingPlanes()
        Return context
      End Function
    End Class

    ''' <summary>
    ''' These three lists are parallel: MouseHandler indexes all of them with the same index.
    ''' </summary>
    Public m_rectangles As List(Of GH_Rectangle) = New List(Of GH_Rectangle)
    Public m_gumballs As List(Of GumballObject) = New List(Of GumballObject)
    Public m_conduits As List(Of GumballDisplayConduit) = New List(Of GumballDisplayConduit)

    ''' <summary>
    ''' Responds to the global gumball preview setting. Once the owner or its document is gone, it
    ''' detaches itself from the shared event, so a closed document stops reacting to it.
    ''' </summary>
    Private Sub PreviewGumballsChanged_Handler()
      If Owner Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
        Return
      End If

      'handles the case when the closed document has already been destroyed
      If Owner.OnPingDocument() Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
        Return
      End If

      ' With previews on, gumballs appear only for selected attributes; with previews off they are
      ' hidden regardless of selection.
      If CentralSettings.PreviewGumballs Then
        If Selected Then ShowAllGumballs()
      Else
        HideAllGumballs()
      End If
    End Sub

    Public Sub HideAllGumballs()
    End Sub
    Public Sub ShowAllGumballs()
    End Sub
#End Region
  End Class

  Public Class Param_Rectangle
    Inherits GH_PersistentParam(Of GH_Rectangle)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    Sub New()
      MyBase.New(New GH_InstanceDescription("Rectangle", "Rec", "Contains a collection of rectangles", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      ' Replaces the default attributes so that this parameter carries the gumball lists and the
      ' mouse handler.
      m_attributes = New Param_RectangleAttributes(Me)
    End Sub

    Protected Overrides Function InstantiateT() As GH_Rectangle
      Return New GH_Rectangle
    End Function
    Protected Overrides Function PreferredCast(ByVal data As System.Object) As GH_Rectangle
      ' Only a boxed Rectangle3d is wrapped; any other type yields Nothing.
      If TypeOf (data) Is Rectangle3d Then
        Return New GH_Rectangle(DirectCast(data, Rectangle3d))
      End If
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
      ' A Nothing result from the getter means the user aborted.
      value = GH_RectangleGetter.GetRectangle
      If value Is Nothing Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function
    Protected Overrides Function Prompt_Plural(ByRef values As System.Collections.Generic.List(Of Grasshopper.Kernel.Types.GH_Rectangle)) As Grasshopper.Kernel.GH_GetterResult
      values = GH_RectangleGetter.GetRectangles
      ' Aborted picks and empty picks both return cancel.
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
        Return My.Resources.Res_ObjectIcons.Param_Rectangle_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me)
      html.Title = "Rectangle parameter"
      html.Description = "Represents a collection of Rectangle primitives. Rectangles are stored as parametric (non-nurbs) curves internally and can thus not be linked to rectangular curve objects in the Rhino model since rectangles in Rhino are not guaranteed to remain rectangles; both linear transforms and morphs might turn them into parallelograms or nurbs curves. <BR> <BR> " + Environment.NewLine + "Rectangle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu."
      html.ContactURI = "support@plugin.example"
      html.AddRemark("Rectangles always have a domain from zero to four.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("Rectangles can instantiate themselves from other parametric rectangles and from rectangular curves. Although Rectangle parameters do not accept Rhino object references, they are able to recognize rectangular nurbs curves when they are offered as input. This means you can sometimes feed rectangles through components that accept and output curve geometry and still end up with valid rectangles on the other end.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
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
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub
    Public Sub DrawViewportWires(ByVal args As Grasshopper.Kernel.IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportWires
      ' Wires are drawn by the shared base helper; DrawViewportMeshes draws nothing.
      Preview_DrawWires(args)
    End Sub
#End Region

#Region " IGH_Bake "
    Public ReadOnly Property IsBakeCapable As Boolean Implements Grasshopper.Kernel.IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Bake is offered whenever there is any data.
        Return Not m_data.IsEmpty
      End Get
    End Property
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal obj_ids As List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    Public Sub BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of System.Guid)) Implements Grasshopper.Kernel.IGH_BakeAwareObject.BakeGeometry
      ' Default attributes are used when none are passed. Each non-null item bakes itself, and
      ' only the ids of successful bakes reach obj_ids, which must not be Nothing.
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
        Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
      End Get
    End Property
  End Class

End Namespace
