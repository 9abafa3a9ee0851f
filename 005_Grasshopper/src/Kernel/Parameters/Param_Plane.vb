' Holds a persistent parameter of planes that draws them as viewport wires, bakes them, and lets
' the user drag locally stored planes with on-screen gumballs. Param_Plane owns the data and sends
' each visibility change to ShowGumballs, which rebuilds or removes the widgets held by
' Param_PlaneAttributes. Those changes are hiding, locking, document context, prompting, reading
' and persistent data edits. The attributes keep three parallel lists of planes, gumballs and
' display conduits, filled together so that one index refers to the same plane in each. A nested
' mouse callback picks a conduit on mouse down, writes the dragged frame back into the matching
' GH_Plane on mouse move, and rebuilds every gumball on mouse up. Subscription to the global
' gumball setting is switched on in AddedToDocument and off in RemovedFromDocument or when the
' attributes are recreated.
Imports System.Drawing
Imports System.IO
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.RemotePanel
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Getters

Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.UI
Imports Rhino.Input.Custom
Imports Grasshopper.Kernel.Types

Imports Rhino.UI.Gumball

Namespace Grasshopper.Kernel.Parameters
  ''' <summary>
  ''' Provides a Plane param wrapper class.
  ''' </summary>
  <ParameterAutocomplete(GH_ParameterSide.Input, "{BC3E379E-7206-4e7b-B63A-FF61F4B38A3E}")>
  <ParameterAutocomplete(GH_ParameterSide.Output, "{3CD2949B-4EA8-4ffb-A70C-5C380F9F46EA}")>
  Public Class Param_Plane
    Inherits GH_PersistentParam(Of GH_Plane)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject
    Implements IRcpAwareObject

#Region "Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Plane",
                               "Pln",
          "Contains a collection of three-dimensional axis-systems",
          "Params",
          "Geometry"))

      ' The field is set directly rather than through Hidden, so construction triggers no gumball
      ' work.
      m_hidden = False
    End Sub

#End Region

#Region "Attributes"

    Public Overrides Sub CreateAttributes()
      ' The outgoing attributes stop listening to the global gumball setting first, or their
      ' subscription would outlive them. The new attributes subscribe in their own constructor.
      Dim previous = TryCast(m_attributes, Param_PlaneAttributes)
      If previous IsNot Nothing Then previous.ListenToGumballSetting(False)
      m_attributes = New Param_PlaneAttributes(Me)
    End Sub

#End Region

#Region "Custom UI"


    Protected Overrides Function InstantiateT() As GH_Plane
      Return New GH_Plane
    End Function

    ''' <summary>
    ''' Only a Rhino Plane value is wrapped. Every other input type yields Nothing, meaning this
    ''' parameter offers no preferred cast for it.
    ''' </summary>
    Protected Overrides Function PreferredCast(ByVal data As Object) As GH_Plane
      If TypeOf (data) Is Plane Then
        Dim sphere As GH_Plane = New GH_Plane(CType(data, Plane))
        Return sphere
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' A parameter with sources scans its volatile data, and one without scans its persistent data.
    ''' Only referenced geometry contributes its ReferenceID, mapped to this parameter, and null
    ''' entries are skipped.
    ''' </summary>
    Public Overrides Sub RegisterRemoteIDs(ByVal id_list As GH_GuidTable)
      If SourceCount > 0 Then
        For Each goo As IGH_GeometricGoo In m_data
          If goo IsNot Nothing AndAlso goo.IsReferencedGeometry Then
            id_list.Add(goo.ReferenceID, Me)
          End If
        Next
      Else
        For Each goo As IGH_GeometricGoo In Me.PersistentData
          If goo IsNot Nothing AndAlso goo.IsReferencedGeometry Then
            id_list.Add(goo.ReferenceID, Me)
          End If
        Next
      End If
    End Sub
#End Region

#Region "Drawing"

    ''' <summary>
    ''' Projects all eight box corners onto P, takes the minimum and maximum of their s and t
    ''' parameters, and pads that range by one unit on each side. For example, corners projecting to
    ''' s in 0..10 and t in -2..3 give the intervals [-1,11] and [-3,4]. An invalid plane or box
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function PlaneThroughBox(P As Plane, B As BoundingBox) As PlaneSurface
      If Not P.IsValid Then Return Nothing
      If Not B.IsValid Then Return Nothing

      Dim s(7) As Double
      Dim t(7) As Double

      P.ClosestParameter(B.PointAt(0, 0, 0), s(0), t(0))
      P.ClosestParameter(B.PointAt(1, 0, 0), s(1), t(1))
      P.ClosestParameter(B.PointAt(1, 1, 0), s(2), t(2))
      P.ClosestParameter(B.PointAt(0, 1, 0), s(3), t(3))

      P.ClosestParameter(B.PointAt(0, 0, 1), s(4), t(4))
      P.ClosestParameter(B.PointAt(1, 0, 1), s(5), t(5))
      P.ClosestParameter(B.PointAt(1, 1, 1), s(6), t(6))
      P.ClosestParameter(B.PointAt(0, 1, 1), s(7), t(7))

      Dim S0(1) As Double
      ' Seeded at the extremes so that the first corner replaces both the minimum and the maximum.
      S0(0) = Double.MaxValue
      S0(1) = Double.MinValue
      Dim T0(1) As Double
      T0(0) = Double.MaxValue
      T0(1) = Double.MinValue

      For i As Integer = 0 To 7
        S0(0) = Math.Min(S0(0), s(i))
        S0(1) = Math.Max(S0(1), s(i))
        T0(0) = Math.Min(T0(0), t(i))
        T0(1) = Math.Max(T0(1), t(i))
      Next

      ' The padding of 1 is in plane parameter units, so the surface always extends slightly past
      ' the box outline.
      Return New PlaneSurface(P, New Interval(S0(0) - 1, S0(1) + 1), New Interval(T0(0) - 1, T0(1) + 1))
    End Function

#End Region

#Region "Preview"

    Private m_hidden As Boolean
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal Value As Boolean)
        ' Acts only on an actual change. Hiding removes the gumballs, and showing asks for a
        ' rebuild, which still checks selection and the other conditions.
        If m_hidden <> Value Then
          m_hidden = Value
          ShowGumballs(Not Value, False)
        End If
      End Set
    End Property

    Public Overrides Property [Locked] As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(value As Boolean)
        ' Locking hides the gumballs and unlocking tries to show them again, in the same
        ' change-only way as Hidden.
        If MyBase.Locked <> value Then
          MyBase.Locked = value
          ShowGumballs(Not value, False)
        End If
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property

    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      'Planes have no meshes
    End Sub

    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      ' Nothing is drawn for empty volatile data or a locked parameter.
      If m_data.IsEmpty OrElse Locked Then Return

      Dim preview_args As GH_PreviewWireArgs
      ' Selection is read from the top-level attributes, so a selected owner draws its planes in
      ' the selected wire colour.
      If Attributes.GetTopLevel.Selected Then
        preview_args = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour_Selected, args.DefaultCurveThickness)
      Else
        preview_args = New GH_PreviewWireArgs(args.Viewport, args.Display, args.WireColour, args.DefaultCurveThickness)
      End If

      For Each path As List(Of GH_Plane) In m_data.Branches
        For Each pln As GH_Plane In path
          ' Null and invalid planes are skipped individually, so one bad item does not stop the
          ' others from drawing.
          If pln Is Nothing Then Continue For
          If pln.IsValid Then pln.DrawViewportWires(preview_args)
        Next
      Next
    End Sub

#End Region

#Region "IO"

    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
      Dim rc As Boolean = MyBase.Read(reader)
      ' Gumballs are rebuilt after a read, because the persistent planes they mirror may have been
      ' replaced.
      ShowGumballs(True, False)
      Return rc
    End Function

#End Region

#Region "Baking"

    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        ' Baking depends on the volatile data, not the persistent data.
        Return Not m_data.IsEmpty
      End Get
    End Property

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      ' Forwards with no object attributes.
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub

    Public Sub BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, ByVal obj_ids As List(Of Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bakeUtility As New GH_BakeUtility(OnPingDocument())
      ' Bakes the volatile tree. The resulting ids are appended to the caller's list rather than
      ' replacing it.
      bakeUtility.BakeObjects(Me.m_data, att, doc)
      obj_ids.AddRange(bakeUtility.BakedIds)
    End Sub

#End Region

    Public Function PublishRcpItem() As IRcpItem Implements IRcpAwareObject.PublishRcpItem
      Return New GH_PersistentParam(Of GH_Plane).GH_PersistentParamPublishProxy(Me)
    End Function

#Region "Component Data"

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{4F8984C4-7C7A-4d69-B0A2-183CBB330D20}")
      End Get
    End Property

    Protected Overrides Sub PrepareForPrompt()
      MyBase.PrepareForPrompt()
      ' Gumballs are removed and the preview redrawn after the base prepares. RecoverFromPrompt
      ' restores them in the mirrored order.
      ShowGumballs(False, True)
    End Sub

    Protected Overrides Sub RecoverFromPrompt()
      ShowGumballs(True, True)
      MyBase.RecoverFromPrompt()
    End Sub

    Protected Overrides Function Prompt_Plural(ByRef values As List(Of GH_Plane)) As GH_GetterResult
      values = GH_PlaneGetter.GetPlanes()

      ' A null or empty selection counts as a cancel.
      If values Is Nothing OrElse values.Count = 0 Then Return GH_GetterResult.cancel
      Return GH_GetterResult.success
    End Function

    Protected Overrides Function Prompt_Singular(ByRef value As GH_Plane) As GH_GetterResult
      value = GH_PlaneGetter.GetPlane()

      If value Is Nothing Then
        Return GH_GetterResult.cancel
      Else
        Return GH_GetterResult.success
      End If
    End Function

#End Region

    ''' <summary>
    ''' Does nothing when the attributes are of another type. The redraw flag only expires the
    ''' preview; it never expires the solution.
    ''' </summary>
    Private Sub ShowGumballs(ByVal show As Boolean, Optional ByVal redraw As Boolean = False)
      Dim attr = TryCast(m_attributes, Param_PlaneAttributes)
      If attr IsNot Nothing Then
        If show Then attr.ShowAllGumballs() Else attr.HideAllGumballs()
        If redraw Then Me.OnPreviewExpired(False)
      End If
    End Sub

    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      ' Gumballs are hidden before unsubscribing and before the base detaches the object from the
      ' document.
      ShowGumballs(False)
      Dim attr = TryCast(m_attributes, Param_PlaneAttributes)
      If attr IsNot Nothing Then attr.ListenToGumballSetting(False)
      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      ' The base attaches first, and the attributes then start following the global gumball
      ' setting.
      MyBase.AddedToDocument(document)
      Dim attr = TryCast(m_attributes, Param_PlaneAttributes)
      If attr IsNot Nothing Then attr.ListenToGumballSetting(True)
    End Sub

    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
      Select Case context
        ' Close, unload and lock hide the gumballs. Other contexts leave them as they are, so
        ' nothing here shows them again.
        Case GH_DocumentContext.Close, GH_DocumentContext.Unloaded, GH_DocumentContext.Lock
          ShowGumballs(False, False)
      End Select
    End Sub

    Private Sub OnObjectChanged(sender As Object, e As GH_ObjectChangedEventArgs) Handles Me.ObjectChanged
      ' Any persistent data change rebuilds the gumballs, which keeps their list indices aligned
      ' with the new data.
      If e.Type = GH_ObjectEventType.PersistentData Then
        ShowGumballs(True)
      End If
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_Plane_24x24
      End Get
    End Property

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim H As New GH_HtmlFormatter(Me)

      H.Title = "Plane parameter"
      H.Description = "Represents a collection of Plane primitives. " & _
                      "Planes are defined by an origin point and three " & _
                      "axis vectors. They represent local coordinate-systems which are often used in " & _
                      "transformation operations. <BR> " & Environment.NewLine & _
                      "Plane parameters are capable of storing persistent data. You can set the persistent " & _
                      "records through the parameter menu."

      H.ContactURI = "https://forum.example/"

      H.AddRemark("Planes are previewed as small C-plane grid systems. The extent of these grids is always 1.0 in each direction, which could mean that the preview is far too small or way too big for your purposes. At present, there is no way to adjust the size of the preview widgets.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      H.AddRemark("Planes can instantiate themselves from a number of different data types. " & _
                  "Anything that can be represented by a point can " & _
                  "also be represented by a plane." & _
                  "When confronted with point data (p), a new plane " & _
                  "parallel to the World XY plane is created with the " & _
                  "origin at (p). Planes can also be instantiated from " & _
                  "planar curves and surfaces.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      H.AddRemark("If confronted with uncastable data, the parameter will " & _
                  "contain an error message for each failed conversion", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return H.HtmlFormat
    End Function
  End Class

  ''' <summary>
  ''' Attributes that give each local persistent plane an editable gumball while the parameter is
  ''' selected.
  ''' </summary>
  Friend Class Param_PlaneAttributes
    Inherits GH_FloatingParamAttributes

    Public Sub New(param As Param_Plane)
      MyBase.New(param)
      ' Subscribes at construction. The subscription ends through ListenToGumballSetting(False),
      ' or when the handler finds the owner missing or outside a document.
      AddHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
    End Sub

    ''' <summary>
    ''' Starts or stops following the global gumball setting. Never subscribes twice.
    ''' </summary>
    Friend Sub ListenToGumballSetting(listen As Boolean)
      ' Removing first leaves at most one subscription; in .NET, removing a handler that is not
      ' attached has no effect.
      RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
      If listen Then AddHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
    End Sub

    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        ' Selection alone decides whether gumballs are built or removed here.
        If MyBase.Selected <> value Then
          MyBase.Selected = value
          If value Then ShowAllGumballs() Else HideAllGumballs()
        End If
      End Set
    End Property

    Private Sub PreviewGumballsChanged_Handler()
      ' With no owner, or an owner outside any document, the handler unsubscribes itself.
      ' Otherwise, turning the setting on shows gumballs only when selected, and turning it off
      ' hides them.
      If Owner Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
      ElseIf Owner.OnPingDocument() Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
      ElseIf CentralSettings.PreviewGumballs Then
        If Selected Then ShowAllGumballs()
      Else
        HideAllGumballs()
      End If
    End Sub

    Public ReadOnly Property GumballCount As Integer
      Get
        Return m_gumballs.Count
      End Get
    End Property

    Public Sub HideAllGumballs()
      ' Conduits are disabled before being disposed so they stop drawing. All three lists are then
      ' cleared together, and the mouse handler is disabled and dropped.
      For Each cdt As GumballDisplayConduit In m_conduits
        cdt.Enabled = False
        cdt.Dispose()
      Next
      For Each gmb As GumballObject In m_gumballs
        gmb.Dispose()
      Next

      m_conduits.Clear()
      m_gumballs.Clear()
      m_planes.Clear()

      If m_handler IsNot Nothing Then
        m_handler.Enabled = False
        m_handler = Nothing
      End If
    End Sub

    Public Sub ShowAllGumballs()
      ' Always begins by removing everything, so each call is a full rebuild. Nothing is shown
      ' without the global preview setting and selection.
      HideAllGumballs()

      If Not CentralSettings.PreviewGumballs OrElse Not Selected Then Return
      Dim param = TryCast(Owner, Param_Plane)
      ' Locked, hidden, wired or empty parameters get no gumballs.
      If param Is Nothing OrElse param.Locked OrElse param.Hidden OrElse param.SourceCount > 0 OrElse param.PersistentData.IsEmpty Then Return

      For Each goo As GH_Plane In param.PersistentData.NonNulls
        ' Referenced planes are skipped, so only locally stored planes are editable. The three
        ' lists grow together, which keeps their indices matched.
        If goo.IsReferencedGeometry Then Continue For
        Dim gumball = New GumballObject()
        gumball.SetFromPlane(goo.Value)

        ' Allows rotation about all three axes and translation in the gumball XY plane. Scaling,
        ' the other translations, relocation and the menu are disabled.
        Dim Look = New GumballAppearanceSettings() With {.MenuEnabled = False, .RotateXEnabled = True, .RotateYEnabled = True, .RotateZEnabled = True, .ScaleXEnabled = False, .ScaleYEnabled = False, .ScaleZEnabled = False, .TranslateXYEnabled = True, .TranslateYZEnabled = False, .TranslateZXEnabled = False, .RelocateEnabled = False, .Radius = 50}
        Dim conduit = New GumballDisplayConduit(ActiveSpace.ModelSpace)
        conduit.SetBaseGumball(gumball, Look)
        conduit.Enabled = True

        m_gumballs.Add(gumball)
        m_conduits.Add(conduit)
        m_planes.Add(goo)
      Next

      ' One mouse handler serves every gumball. It is created even when no plane qualified, in
      ' which case OnMouseDown returns at once.
      m_handler = New MouseHandler(Me)
      m_handler.Enabled = True
    End Sub

    Private Class MouseHandler
      Inherits MouseCallback

      Private param As Param_PlaneAttributes
      Private index As Integer = -1
      ''' <summary>
      ''' Armed on mouse down and consumed on the first drag move. A plain click therefore records
      ''' no undo, and a drag records exactly one.
      ''' </summary>
      Private undo As Boolean = False

      Public Sub New(owner As Param_PlaneAttributes)
        Me.param = owner
        Me.index = -1
      End Sub

      Private Function GhPlane() As GH_Plane
        ' Guards against a stale index after the lists have been rebuilt.
        If index < 0 Then Return Nothing
        If param Is Nothing Then Return Nothing
        If index >= param.m_planes.Count Then Return Nothing
        Return param.m_planes(index)
      End Function

      Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        ' The previous pick is cleared first, so a click that misses leaves the handler idle.
        index = -1

        If param.m_conduits.Count = 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return

        Dim context = CreatePickContext(e.View.ActiveViewport, e.ViewportPoint)

        For Each c As GumballDisplayConduit In param.m_conduits
          ' The first conduit whose gumball is hit wins. Its position also indexes m_planes, and
          ' cancelling the event keeps the click from reaching the viewport.
          If c.PickGumball(context, Nothing) Then
            index = param.m_conduits.IndexOf(c)
            undo = True
            e.Cancel = True
            Return
          End If
        Next

        MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        ' Responds only to a left-button drag that began on a gumball whose index is still in
        ' range.
        If index < 0 OrElse param.m_conduits.Count = 0 OrElse e.MouseButton <> MouseButton.Left OrElse index >= param.m_conduits.Count Then Return
        If undo Then
          param.Owner.RecordUndoEvent("Gumball drag")
          undo = False
        End If

        Dim c = param.m_conduits(index)
        ' Mode None means the pick hit no handle, so there is nothing to drag.
        If c.PickResult.Mode = GumballMode.None Then Return

        c.CheckShiftAndControlKeys()

        Dim pickline As Line
        If Not e.View.ActiveViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, pickline) Then
          pickline = Line.Unset
        End If

        ' The mouse ray is intersected with the active construction plane to get the coordinate
        ' that UpdateGumball takes together with the ray.
        Dim cplane = e.View.ActiveViewport.GetConstructionPlane().Plane
        Dim t As Double
        Intersect.Intersection.LinePlane(pickline, cplane, t)
        Dim coordinate = pickline.PointAt(t)

        If Not c.UpdateGumball(coordinate, pickline) Then Return

        Dim ip = GhPlane()
        If ip IsNot Nothing Then
          ' The reference is cleared so the plane becomes a local value, then the gumball frame is
          ' written back and the solution expired to push the change downstream.
          ip.ReferenceID = Nothing
          ip.Value = c.Gumball.Frame.Plane
          param.Owner.ExpireSolution(True)
        Else
          ' With no matching plane, only the preview is refreshed.
          param.Owner.OnPreviewExpired(False)
        End If
        e.Cancel = True
      End Sub

      Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        If index < 0 OrElse e.MouseButton <> MouseButton.Left Then Return

        If param IsNot Nothing Then
          ' Rebuilding after the drag places fresh gumballs at the updated planes.
          param.ShowAllGumballs()
          param.Owner.OnPreviewExpired(False)
        End If
        index = -1
        e.Cancel = True
      End Sub

      ''' <summary>
      ''' Builds a point-pick context from the viewport's pick transform and the frustum line
      ''' through the clicked pixel, then updates its clipping planes.
      ''' </summary>
      Private Function CreatePickContext(view As RhinoViewport, windowPoint As System.Drawing.Point) As PickContext
        Dim context = New PickContext() With {.View = view.ParentView, .PickStyle = PickStyle.PointPick}
        Dim xform As Transform = view.GetPickTransform(windowPoint)
        context.SetPickTransform(xform)
        Dim screenPointAsPickLine As Line

        view.GetFrustumLine(windowPoint.X, windowPoint.Y, screenPointAsPickLine)
        context.PickLine = screenPointAsPickLine
        context.UpdateClippingPlanes()

        Return context
      End Function
    End Class

    Private m_handler As MouseHandler
    ''' <summary>
    ''' m_planes, m_gumballs and m_conduits are parallel lists, always filled and cleared together.
    ''' </summary>
    Private m_planes As New List(Of GH_Plane)
    Private m_gumballs As New List(Of GumballObject)
    Private m_conduits As New List(Of GumballDisplayConduit)
  End Class
End Namespace
