' Stores rectangles that can be edited interactively in the Rhino viewport. While a parameter with
' local persistent data is selected, its attributes place a gumball and display conduit on each
' non-referenced rectangle. A mouse callback turns gumball drags into new Rectangle3d values and
' re-solves the document. Three parallel lists keep the rectangle, gumball and conduit for each
' entry at the same index. ShowAllGumballs always starts by tearing everything down through
' HideAllGumballs, so every rebuild starts from empty lists. The parameter class calls show or
' hide around prompts, persistent data edits, file reads, document removal and context changes.
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Attributes
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports Rhino.Display
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports Rhino.UI.Gumball
Imports GH_Html = Grasshopper.GUI.HTML

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_RectangleAttributes
    Inherits GH_FloatingParamAttributes

    ''' <summary>
    ''' These three lists stay parallel: entry i in each belongs to the same rectangle. They are
    ''' filled together in ShowAllGumballs and cleared together in HideAllGumballs.
    ''' </summary>
    Private ReadOnly m_rectangles As List(Of GH_Rectangle) = New List(Of GH_Rectangle)
    Private ReadOnly m_gumballs As List(Of GumballObject) = New List(Of GumballObject)
    Private ReadOnly m_conduits As List(Of GumballDisplayConduit) = New List(Of GumballDisplayConduit)
    ''' <summary>
    ''' Exists only between a ShowAllGumballs call that gets past its early checks and the next
    ''' HideAllGumballs call.
    ''' </summary>
    Private m_handler As MouseHandler

    Public Sub New(ByVal param As Param_Rectangle)
      MyBase.New(param)

      ' Subscribes to a global settings event; the handler unsubscribes itself once it finds the
      ' attributes detached from a document.
      AddHandler CentralSettings.PreviewGumballsChanged, AddressOf Me.PreviewGumballsChanged_Handler
    End Sub

    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(ByVal value As Boolean)
        ' Acts only on a real change, so setting the same selection state again does not rebuild
        ' the gumballs.
        If Not MyBase.Selected = value Then
          MyBase.Selected = value
          If value Then
            Me.ShowAllGumballs()
          Else
            Me.HideAllGumballs()
          End If
        End If
      End Set
    End Property

    Private Sub PreviewGumballsChanged_Handler()
      ' Without an owner, or without a document behind the owner, the handler detaches itself so
      ' stale attributes stop reacting to the setting.
      If Me.Owner Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf Me.PreviewGumballsChanged_Handler
        Return
      End If

      If (Me.Owner.OnPingDocument() Is Nothing) Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf Me.PreviewGumballsChanged_Handler
        Return
      End If

      ' Turning the setting off hides the gumballs; turning it on shows them only for a selected
      ' parameter.
      If Not CentralSettings.PreviewGumballs Then
        Me.HideAllGumballs()
        Return
      End If

      If Not Me.Selected Then
        Return
      End If

      Me.ShowAllGumballs()
    End Sub

    Public ReadOnly Property GumballCount As Integer
      Get
        Return Me.m_gumballs.Count
      End Get
    End Property

    Public Sub HideAllGumballs()
      For Each c As GumballDisplayConduit In Me.m_conduits
        ' Each conduit is disabled before it is disposed so that it stops drawing in the viewport.
        c.Enabled = False
        c.Dispose()
      Next

      For Each g As GumballObject In Me.m_gumballs
        g.Dispose()
      Next

      ' Emptying the lists brings the conduit count to zero, which the mouse handler checks before
      ' it acts on an event.
      Me.m_conduits.Clear()
      Me.m_gumballs.Clear()
      Me.m_rectangles.Clear()

      If Me.m_handler Is Nothing Then Return
      ' The mouse callback is disabled and dropped, so no drag is handled until gumballs are shown
      ' again.
      Me.m_handler.Enabled = False
      Me.m_handler = Nothing
    End Sub

    Public Sub ShowAllGumballs()
      ' Hiding first means repeated calls never duplicate gumballs, conduits or handlers.
      Me.HideAllGumballs()
      If Not CentralSettings.PreviewGumballs Then Return
      If Not Me.Selected Then Return

      Dim param As Param_Rectangle = TryCast(Me.Owner, Param_Rectangle)
      If param Is Nothing Then Return
      If param.Locked Then Return
      If param.Hidden Then Return
      ' Gumballs appear only when the parameter is unlocked, not hidden, has no wired sources and
      ' holds some persistent data.
      If param.SourceCount > 0 Then Return
      If param.PersistentData.IsEmpty Then Return

      Dim aspace As Rhino.DocObjects.ActiveSpace = Rhino.DocObjects.ActiveSpace.ModelSpace
      For Each ghr As GH_Rectangle In param.PersistentData.NonNulls
        ' Referenced rectangles are skipped, so list positions here need not match positions in
        ' PersistentData; only the three lists stay aligned with each other.
        If ghr.IsReferencedGeometry Then Continue For
        Dim gb As New GumballObject
        Dim gx As Plane = ghr.Value.Plane
        ' The box is measured in the rectangle's own plane by mapping that plane to WorldXY, so
        ' the gumball frame sits on the rectangle plane and the box gives its local extents.
        Dim gb_bbox As BoundingBox = ghr.GetBoundingBox(Transform.PlaneToPlane(ghr.Value.Plane, Plane.WorldXY))

        gb.SetFromBoundingBox(gx, gb_bbox)

        '...setup gumball
        Dim ap As New GumballAppearanceSettings
        ' Only rotation, X and Y scaling and in-plane XY translation are enabled; the disabled Z
        ' scale and out-of-plane drags are not offered, and the menu and relocate options are off.
        ap.MenuEnabled = False
        ap.RotateXEnabled = True
        ap.RotateYEnabled = True
        ap.RotateZEnabled = True
        ap.ScaleXEnabled = True
        ap.ScaleYEnabled = True
        ap.ScaleZEnabled = False
        ap.TranslateXYEnabled = True
        ap.TranslateYZEnabled = False
        ap.TranslateZXEnabled = False
        ap.RelocateEnabled = False
        ap.Radius = 50

        Dim conduit As New GumballDisplayConduit(aspace)
        conduit.SetBaseGumball(gb, ap)
        conduit.Enabled = True

        Me.m_gumballs.Add(gb)
        Me.m_conduits.Add(conduit)
        Me.m_rectangles.Add(ghr)
      Next

      ' A handler is created even when every rectangle was referenced; in that case the conduit
      ' list is empty and OnMouseDown returns at once.
      Me.m_handler = New MouseHandler(Me)
      Me.m_handler.Enabled = True
    End Sub

    Private Class MouseHandler
      Inherits MouseCallback

      Private ReadOnly param As Param_RectangleAttributes
      ''' <summary>
      ''' An index of -1 means no gumball drag is in progress; the undo flag lets each drag record
      ''' one undo event.
      ''' </summary>
      Private index As Integer = -1
      Private undo As Boolean = False

      Public Sub New(ByVal owner As Param_RectangleAttributes)
        Me.param = owner
        Me.index = -1
      End Sub

      Private Function GhRectangle() As GH_Rectangle
        If Me.index < 0 Then Return Nothing
        If Me.param Is Nothing Then Return Nothing
        If Me.index >= Me.param.m_rectangles.Count Then Return Nothing
        Return Me.param.m_rectangles(Me.index)
      End Function

      Protected Overrides Sub OnMouseDown(ByVal e As MouseCallbackEventArgs)
        ' The index is reset on every press. The base handler runs only when a left click hits no
        ' gumball; a non-left click or an empty conduit list returns before reaching it.
        Me.index = -1
        If Me.param.m_conduits.Count = 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return
        Dim pick As PickContext = Me.CreatePickContext(e.View.ActiveViewport, e.ViewportPoint)
        For Each conduit As GumballDisplayConduit In Me.param.m_conduits
          If conduit.PickGumball(pick, Nothing) Then
            ' The first conduit whose gumball is hit becomes the drag target, and cancelling the
            ' event keeps Rhino from handling the click itself.
            Me.index = Me.param.m_conduits.IndexOf(conduit)
            Me.undo = True
            e.Cancel = True
            Return
          End If
        Next
        MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnMouseMove(ByVal e As MouseCallbackEventArgs)
        If Me.index < 0 Then Return
        If Me.param.m_conduits.Count = 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return
        If Me.index >= Me.param.m_conduits.Count Then Return

        ' The undo record is made on the first movement, not on the press, so a click without a
        ' drag adds no undo entry.
        If Me.undo Then
          Me.param.Owner.RecordUndoEvent("Gumball drag")
          Me.undo = False
        End If

        Dim gc As GumballDisplayConduit = Me.param.m_conduits(Me.index)
        If gc.PickResult.Mode = GumballMode.None Then Return
        gc.CheckShiftAndControlKeys()

        Dim dragLine As New Line
        ' When the viewport cannot give a frustum line for the cursor, Line.Unset is used.
        If Not e.View.ActiveViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, dragLine) Then
          dragLine = Line.Unset
        End If

        Dim cplane As Plane = e.View.ActiveViewport.GetConstructionPlane().Plane
        Dim tt As Double
        ' The cursor ray is intersected with the active construction plane, and the resulting
        ' point is passed to the gumball together with the ray.
        Intersection.LinePlane(dragLine, cplane, tt)
        Dim pt As Point3d = dragLine.PointAt(tt)
        If gc.UpdateGumball(pt, dragLine) Then

          '... get rectangle and update it (plane and xy-interval)
          Dim ghrec As GH_Rectangle = Me.GhRectangle()
          If ghrec IsNot Nothing Then
            Dim pln As Plane = gc.Gumball.Frame.Plane
            ' The rectangle is rebuilt on the gumball frame plane, centred on its origin, with
            ' half-widths taken from the scale grip distances. For example, distances X = 3 and Y
            ' = 2 give the intervals [-3,3] and [-2,2], a 6 by 4 rectangle.
            Dim ix As New Interval(-gc.Gumball.Frame.ScaleGripDistance.X, gc.Gumball.Frame.ScaleGripDistance.X)
            Dim iy As New Interval(-gc.Gumball.Frame.ScaleGripDistance.Y, gc.Gumball.Frame.ScaleGripDistance.Y)

            ghrec.Value = New Rectangle3d(pln, ix, iy)

            ' A changed rectangle re-solves the document; without a rectangle at this index only
            ' the preview is redrawn.
            Me.param.Owner.ExpireSolution(True)
          Else
            Me.param.Owner.OnPreviewExpired(False)
          End If
          ' The event is cancelled only when the gumball reported an update.
          e.Cancel = True
        End If
      End Sub

      Protected Overrides Sub OnMouseUp(ByVal e As MouseCallbackEventArgs)
        If Me.index < 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return
        If Me.param IsNot Nothing Then
          'Reset the gumball update
          Me.param.ShowAllGumballs()
          Me.param.Owner.OnPreviewExpired(False)
        End If
        Me.index = -1
        e.Cancel = True
      End Sub

      Private Function CreatePickContext(view As RhinoViewport, windowPoint As System.Drawing.Point) As PickContext
        ' Builds a point-pick context for the cursor location from the viewport's pick transform
        ' and frustum line, which PickGumball uses for its hit test.
        Dim pick As New PickContext() With {
          .View = view.ParentView,
          .PickStyle = PickStyle.PointPick}
        Dim xform As Transform = view.GetPickTransform(windowPoint)
        pick.SetPickTransform(xform)
        Dim pickLine As Line
        view.GetFrustumLine(windowPoint.X, windowPoint.Y, pickLine)
        pick.PickLine = pickLine
        pick.UpdateClippingPlanes()
        Return pick
      End Function
    End Class

  End Class


  <ParameterAutocomplete(GH_ParameterSide.Input, "{D93100B6-D50B-40b2-831A-814659DC38E3}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{E5C33A79-53D5-4F2B-9A97-D3D45C780EDC}")>
  Public Class Param_Rectangle
    Inherits GH_PersistentParam(Of GH_Rectangle)
    Implements IGH_PreviewObject, IGH_BakeAwareObject, IRcpAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Rectangle", "Rec", "Contains a collection of rectangles", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      ' The attributes must be Param_RectangleAttributes, because ShowGumballs reaches them
      ' through TryCast.
      m_attributes = New Param_RectangleAttributes(Me)
    End Sub

    Protected Overrides Sub PrepareForPrompt()
      MyBase.PrepareForPrompt()
      ' Gumballs are hidden with a preview redraw while the user picks; RecoverFromPrompt rebuilds
      ' them before the base recovery runs.
      ShowGumballs(False, True)
    End Sub

    Protected Overrides Function InstantiateT() As GH_Rectangle
      Return New GH_Rectangle()
    End Function

    Protected Overrides Sub RecoverFromPrompt()
      ShowGumballs(True, True)
      MyBase.RecoverFromPrompt()
    End Sub

    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Rectangle
      ' Only a Rectangle3d value is wrapped directly; any other input makes this method return
      ' Nothing.
      If TypeOf data Is Rectangle3d Then Return New GH_Rectangle(DirectCast(data, Rectangle3d))
      Return Nothing
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Rectangle) As GH_GetterResult
      value = Grasshopper.Getters.GH_RectangleGetter.GetRectangle()
      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Rectangle)) As GH_GetterResult
      values = Grasshopper.Getters.GH_RectangleGetter.GetRectangles()
      ' A Nothing list and an empty list both count as a cancelled prompt.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    ''' <summary>
    ''' Routes every show or hide request to the attributes, and redraws the preview only when the
    ''' caller asks for it.
    ''' </summary>
    Private Sub ShowGumballs(ByVal show As Boolean, Optional ByVal redraw As Boolean = False)
      Dim r As Param_RectangleAttributes = TryCast(MyBase.m_attributes, Param_RectangleAttributes)
      If r Is Nothing Then Return

      If show Then
        r.ShowAllGumballs()
      Else
        r.HideAllGumballs()
      End If

      If redraw Then Me.OnPreviewExpired(False)
    End Sub

    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      ' The gumballs are removed without a preview redraw before the base removal runs.
      Me.ShowGumballs(False)
      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
      Select Case context
        Case GH_DocumentContext.Close, GH_DocumentContext.Sticky, GH_DocumentContext.Unloaded
          ' Closing, sticky and unloaded contexts hide the gumballs without a redraw.
          Me.ShowGumballs(False, False)
      End Select
    End Sub

    Private Sub OnObjectChanged(ByVal sender As Object, ByVal e As GH_ObjectChangedEventArgs) Handles MyBase.ObjectChanged
      ' Edits to persistent data rebuild the gumballs so they match the new rectangles;
      ' ShowAllGumballs still applies its selection and state checks.
      If e.Type = GH_ObjectEventType.PersistentData Then
        Me.ShowGumballs(True)
      End If
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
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
      Dim html As New GH_Html.GH_HtmlFormatter(Me) With {
        .Title = "Rectangle parameter",
        .Description = "Represents a collection of Rectangle primitives. Rectangles are stored as parametric (non-nurbs) curves internally and can thus not be " &
                       "linked to rectangular curve objects in the Rhino model since rectangles in Rhino are not guaranteed to remain rectangles; both linear " &
                       "transforms and morphs might turn them into parallelograms or nurbs curves. <BR> <BR> " & System.Environment.NewLine &
                       "Rectangle parameters are capable of storing persistent data. You can set the persistent records through the parameter menu.",
        .ContactURI = "https://forum.example/"
      }
      html.AddRemark("Rectangles always have a domain from zero to four.", GH_Html.GH_HtmlFormatterPalette.Black, GH_Html.GH_HtmlFormatterPalette.White)
      html.AddRemark("Rectangles can instantiate themselves from other parametric rectangles and from rectangular curves. Although Rectangle parameters do not " &
                     "accept Rhino object references, they are able to recognize rectangular nurbs curves when they are offered as input. This means you can " &
                     "sometimes feed rectangles through components that accept and output curve geometry and still end up with valid rectangles on the other end.",
                     GH_Html.GH_HtmlFormatterPalette.Black, GH_Html.GH_HtmlFormatterPalette.White)
      html.AddRemark("If confronted with uncastable data, the parameter will contain an error message for each failed conversion",
                     GH_Html.GH_HtmlFormatterPalette.Black, GH_Html.GH_HtmlFormatterPalette.White)
      Return html.HtmlFormat()
    End Function

    ''' <summary>
    ''' Only stored here; ShowAllGumballs reads it and skips building gumballs while it is True, but
    ''' setting it does not remove gumballs that already exist.
    ''' </summary>
    Private m_hidden As Boolean = False

    Public Property [Hidden]() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return Me.m_hidden
      End Get
      Set(v As Boolean)
        Me.m_hidden = v
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Me.Preview_ComputeClippingBox()
      End Get
    End Property

    ''' <summary>
    ''' Rectangles are drawn only in the wire pass; the mesh pass draws nothing.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Me.Preview_DrawWires(args)
    End Sub

    Public ReadOnly Property IsBakeCapable() As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking is offered as soon as the collected data tree holds anything.
        Return Not Me.m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Me.BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' The new object ids are appended to the caller's list, which is not cleared first.
      Dim bake As New GH_BakeUtility(Me.OnPingDocument())
      bake.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bake.BakedIds)
    End Sub

    Public Function PublishRcpItem() As GUI.RemotePanel.IRcpItem Implements IRcpAwareObject.PublishRcpItem
      ' Reuses the generic persistent-parameter proxy to publish this parameter to the remote
      ' control panel.
      Return New GH_PersistentParam(Of GH_Rectangle).GH_PersistentParamPublishProxy(Me)
    End Function

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{ABF9C670-5462-4cd8-ACB3-F1AB0256DBF3}")
      End Get
    End Property

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim result As Boolean = MyBase.Read(reader)
      ' Gumballs are rebuilt after loading; ShowAllGumballs returns early unless the parameter is
      ' selected, unlocked, not hidden, unwired and has persistent data.
      Me.ShowGumballs(True)
      Return result
    End Function
  End Class
End Namespace
