' Puts an interactive gumball on each point of a point cloud parameter's locally stored clouds
' while the parameter is selected, so dragging a gumball edits that point in place. Selecting
' subscribes to the gumball preview setting and builds three parallel lists of points, gumballs
' and display conduits that share one index. Deselecting unsubscribes and tears them down. A mouse
' callback created at the end of ShowAllGumballs hit-tests the conduits, writes each drag into the
' matching cloud item, expires the solution, and rebuilds every gumball on release.
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.UI
Imports Rhino.UI.Gumball
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  Class Param_PointCloudAttributes
    Inherits GH_FloatingParamAttributes

    Sub New(param As Param_PointCloud)
      MyBase.New(param)
    End Sub

    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        ' Acting only on a real change keeps the event handler from being added twice or removed
        ' when it was never added.
        If MyBase.Selected <> value Then
          MyBase.Selected = value

          If value Then
            AddHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
            ShowAllGumballs()
            Instances.ActiveRhinoDoc.Views.Redraw()
          Else
            RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
            HideAllGumballs()
            Instances.ActiveRhinoDoc.Views.Redraw()
          End If
        End If
      End Set
    End Property


    ''' <summary>
    ''' The subscription is dropped once the attributes lose their owner or the owner is no longer
    ''' in a document, so a detached parameter stops reacting to the setting.
    ''' </summary>
    Private Sub PreviewGumballsChanged_Handler()
      If Owner Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
        Return
      End If

      If Owner.OnPingDocument Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
        Return
      End If

      ' Turning the setting on shows gumballs only for a selected parameter, while turning it off
      ' hides them whatever the selection.
      If CentralSettings.PreviewGumballs Then
        If Selected Then
          ShowAllGumballs()
        End If
      Else
        HideAllGumballs()
      End If
    End Sub

    ReadOnly Property GumballCount As Integer
      Get
        Return m_gumballs.Count
      End Get
    End Property

    ''' <summary>
    ''' Conduits are disabled before disposal so they stop drawing. Clearing all three lists
    ''' together keeps their shared index aligned. Disabling the mouse handler stops a stale
    ''' callback from acting on emptied lists.
    ''' </summary>
    Sub HideAllGumballs()

      For Each conduit In m_conduits
        conduit.Enabled = False
        conduit.Dispose()
      Next

      For Each gumball In m_gumballs
        gumball.Dispose()
      Next

      m_conduits.Clear()
      m_gumballs.Clear()
      m_points.Clear()

      If m_handler IsNot Nothing Then
        m_handler.Enabled = False
        m_handler = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Starts from a clean state, so repeated calls never stack conduits.
    ''' </summary>
    Public Sub ShowAllGumballs()
      HideAllGumballs()

      If Not CentralSettings.PreviewGumballs Then Return
      If TryCast(Owner, Param_PointCloud).Hidden OrElse Owner.Locked Then Return

      Dim pCloud As Param_PointCloud = TryCast(Owner, Param_PointCloud)
      If pCloud Is Nothing Then Return

      ' Gumballs are offered only for data stored in the parameter itself: with any wired source,
      ' or with nothing stored, none are built.
      If pCloud.SourceCount > 0 Then Return
      If pCloud.PersistentData.IsEmpty Then Return

      For Each pcb As GH_PointCloud In pCloud.PersistentData.NonNulls
        If Not pcb.IsValid Then Continue For
        ' Referenced clouds are skipped, and so is any cloud of more than 1024 points, as a whole.
        ' A 1024-point cloud gets 1024 gumballs, and a 1025-point cloud gets none.
        If pcb.IsReferencedGeometry Then Continue For
        If pcb.Value.Count > 1024 Then Continue For

        For index = 0 To pcb.Value.Count - 1
          Dim gbo As New GumballObject()
          Dim pci As PointCloudItem = pcb.Value(index)

          ' With normals, the gumball frame is built from the point's normal and X/Y rotation is
          ' enabled. Without them, the frame is world-aligned and those rotations stay off.
          If pcb.Value.ContainsNormals Then
            gbo.SetFromPlane(New Plane(pci.Location, pci.Normal))
          Else
            gbo.SetFromPlane(New Plane(pci.Location, Vector3d.XAxis, Vector3d.YAxis))
          End If

          Dim up As New GumballAppearanceSettings With {
            .MenuEnabled = False,
            .RotateXEnabled = pcb.Value.ContainsNormals,
            .RotateYEnabled = pcb.Value.ContainsNormals,
            .RotateZEnabled = False,
            .ScaleXEnabled = False,
            .ScaleYEnabled = False,
            .ScaleZEnabled = False,
            .TranslateXYEnabled = False,
            .TranslateYZEnabled = False,
            .TranslateZXEnabled = False,
            .RelocateEnabled = False,
            .Radius = 50
          }

          Dim gbc As New GumballDisplayConduit(ActiveSpace.ModelSpace)
          gbc.SetBaseGumball(gbo, up)
          gbc.Enabled = True

          ' The three adds share one position, which the mouse handler later uses as a single
          ' index into all three lists.
          m_gumballs.Add(gbo)
          m_conduits.Add(gbc)
          m_points.Add(pci)
        Next
      Next
      ' The handler is created after the lists are filled, and even when no gumball was added.
      m_handler = New MouseHandler(Me)
      m_handler.Enabled = True
    End Sub
    Private m_handler As MouseHandler
    Private Class MouseHandler : Inherits MouseCallback

      ''' <summary>
      ''' An index of -1 means no gumball is being dragged.
      ''' </summary>
      Private index As Integer = -1
      Private param As Param_PointCloudAttributes
      ''' <summary>
      ''' Set on each successful pick so that exactly one undo record is written per drag, on its
      ''' first move.
      ''' </summary>
      Private undo As Boolean = False

      Sub New(owner As Param_PointCloudAttributes)
        param = owner
        Me.index = -1
      End Sub

      ''' <summary>
      ''' Returns Nothing for no pick or an index outside m_points.
      ''' </summary>
      Private Function PointCloudItem() As PointCloudItem
        If Me.index < 0 Then Return Nothing
        If param Is Nothing Then Return Nothing
        If Me.index >= param.m_points.Count Then Return Nothing
        Return param.m_points(Me.index)
      End Function

      ' The mouse down event function
      Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        ' Any previous pick is cleared first, so a miss leaves no active drag.
        Me.index = -1
        If param.m_conduits.Count = 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return

        Dim context = Me.CreatePickContext(e.View.ActiveViewport, e.ViewportPoint)

        For Each conduit In param.m_conduits
          If conduit.PickGumball(context, Nothing) Then
            ' The conduit's list position is also its point's position in m_points.
            Me.index = param.m_conduits.IndexOf(conduit)
            undo = True
            ' Cancelling keeps Rhino from also treating the click as a selection.
            e.Cancel = True
            Return
          End If
        Next

        MyBase.OnMouseDown(e)
      End Sub

      ' The mouse move event function
      Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        Dim pci As PointCloudItem

        ' Make sure there is a conduit, this appears to be
        If Me.index >= 0 AndAlso param.m_conduits.Count <> 0 Then

          ' A left mouse drag operation on a gumball modifies the value of the
          ' underlying point. This modiciation occurs in the display conduit so
          ' the model is unchanged. The changes are reflected when a solution
          ' is expired. This line of code expires the solution so the model is
          ' updated.

          ' If left mouse move and there is an active gumball... I'm assuming here
          If System.Windows.Forms.Control.MouseButtons = System.Windows.Forms.MouseButtons.Left AndAlso Me.index < param.m_conduits.Count Then

            If undo Then
              param.Owner.RecordUndoEvent("Gumball drag")
              undo = False
            End If

            ' Get the conduit
            Dim conduit As GumballDisplayConduit = param.m_conduits(Me.index)

            ' Is the gumball active?
            If conduit.PickResult.Mode = GumballMode.None Then
              Return
            End If

            conduit.CheckShiftAndControlKeys()

            ' Get a line on the ray so we can calculate the depth on the ray
            ' location on the drag
            Dim ray As Line
            ' If no frustum line is available, the ray falls back to Line.Unset.
            If Not e.View.ActiveViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, ray) Then
              ray = Line.Unset
            End If

            ' The drag target is where the mouse ray meets the active construction plane, at
            ' parameter d along the ray.
            Dim cplane As Plane = e.View.ActiveViewport.GetConstructionPlane().Plane
            Dim d As Double
            Rhino.Geometry.Intersect.Intersection.LinePlane(ray, cplane, d)
            Dim target As Point3d = ray.PointAt(d)

            ' Apply changes to the gumball
            If conduit.UpdateGumball(target, ray) Then
              ' The gumball frame's origin is written into the stored cloud item, so the
              ' parameter's data itself changes.
              pci = PointCloudItem()
              pci.Location = conduit.Gumball.Frame.Plane.Origin
              ' The normal is copied only for items that already carry a valid normal, so clouds
              ' without normals stay without them.
              If pci.Normal.IsValid Then
                pci.Normal = conduit.Gumball.Frame.Plane.Normal
              End If
              ' Expiring the solution makes downstream components see the moved point.
              param.Owner.ExpireSolution(True)
              e.Cancel = True
              Return
            End If
          End If
        End If
      End Sub

      ' The mouse up event function
      Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        If Me.index >= 0 AndAlso e.MouseButton = MouseButton.Left Then
          If param IsNot Nothing Then
            ' Rebuilding after release recreates each gumball from the edited points, and only
            ' while the parameter is still selected.
            param.HideAllGumballs() 'disposes too
            If param.Selected Then param.ShowAllGumballs()
            e.View.Document.Views.Redraw()
          End If
          Me.index = -1
          e.Cancel = True
        End If
      End Sub

      ' Call this method to create a pick context that is used when hit testing
      ' gumball components.
      Private Function CreatePickContext(ByVal view As RhinoViewport, ByVal windowPoint As System.Drawing.Point) As PickContext
        ' A point-pick context is built from the view's pick transform and frustum line, then
        ' clipped, so PickGumball can hit-test the mouse location.
        Dim context = New PickContext With {
          .View = view.ParentView,
          .PickStyle = PickStyle.PointPick
        }

        Dim xform As Transform = view.GetPickTransform(windowPoint)
        context.SetPickTransform(xform)

        Dim ray As Line
        view.GetFrustumLine(windowPoint.X, windowPoint.Y, ray)
        context.PickLine = ray

        context.UpdateClippingPlanes()
        Return context

      End Function

    End Class

    ''' <summary>
    ''' Parallel lists, index-aligned: entry i of each belongs to the same cloud point.
    ''' </summary>
    Private m_points As New List(Of PointCloudItem)
    Private m_gumballs As New List(Of GumballObject)
    Private m_conduits As New List(Of GumballDisplayConduit)

  End Class
End Namespace
