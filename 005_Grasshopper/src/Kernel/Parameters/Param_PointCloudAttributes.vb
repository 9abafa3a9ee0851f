' Shows an interactive gumball at each locally stored point of a selected point-cloud parameter
' and lets the user drag the gumballs to move points or tilt their normals. Selection and the
' global gumball preview setting drive ShowAllGumballs and HideAllGumballs. Showing always tears
' down and rebuilds three parallel lists of points, gumballs and display conduits that share
' indices. A nested mouse callback picks a conduit on left mouse down, writes that gumball's frame
' back into the matching point while dragging, and rebuilds everything on release. Enabling or
' disabling the document switches the callback and conduits on and off together.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect
Imports Rhino.UI
Imports Rhino.UI.Gumball
Imports Rhino.Input
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  Partial Friend Class Param_PointCloudAttributes
    Inherits GH_FloatingParamAttributes
    Implements IGH_GumballAwareAttributes

    Sub New(param As Param_PointCloud)
      MyBase.New(param)
    End Sub

    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        ' Reacts only to a real change, so the settings handler is never added twice or removed
        ' when it was not attached.
        If MyBase.Selected <> value Then
          MyBase.Selected = value
          If value Then
            ' While selected, a change of the global preview setting shows or hides the gumballs
            ' through PreviewGumballsChanged.
            AddHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged
            ShowAllGumballs()
          Else
            RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged
            HideAllGumballs()
          End If
        End If
      End Set
    End Property
    ''' <summary>
    ''' If the parameter is no longer in a document, the handler unsubscribes itself instead of
    ''' touching any gumballs.
    ''' </summary>
    Private Sub PreviewGumballsChanged()
      If (Owner Is Nothing) OrElse (Owner.OnPingDocument Is Nothing) Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged
      ElseIf CentralSettings.PreviewGumballs AndAlso Selected Then
        ShowAllGumballs()
      Else
        HideAllGumballs()
      End If
    End Sub

    Private Sub DocumentEnabledChanged(sender As Object, args As GH_DocEnabledEventArgs)
      m_handler.Enabled = args.Enabled
      For Each conduit In m_conduits
        conduit.Enabled = args.Enabled
      Next
    End Sub

    Public ReadOnly Property GumballCount As Integer Implements IGH_GumballAwareAttributes.GumballCount
      Get
        Return m_gumballs.Count
      End Get
    End Property

    ''' <summary>
    ''' Can be called repeatedly. The document comes from the mouse handler, which captured it when
    ''' the gumballs were shown, so the handler is removed from the same document it was added to.
    ''' </summary>
    Public Sub HideAllGumballs() Implements IGH_GumballAwareAttributes.HideAllGumballs
      Dim doc As GH_Document = If(m_handler IsNot Nothing, m_handler.Document, Nothing)
      If (doc IsNot Nothing) Then RemoveHandler doc.EnabledChanged, AddressOf DocumentEnabledChanged
      ' Each conduit is disabled before disposal so it stops drawing.
      For Each conduit In m_conduits
        conduit.Enabled = False
        conduit.Dispose()
      Next
      For Each gumball As GumballObject In m_gumballs
        gumball.Dispose()
      Next
      m_conduits.Clear()
      m_gumballs.Clear()
      m_points.Clear()

      If (m_handler IsNot Nothing) Then
        m_handler.Enabled = False
        m_handler = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Index i in m_points, m_gumballs and m_conduits always refers to the same point; MouseHandler
    ''' uses a conduit's index to find its point.
    ''' </summary>
    Private ReadOnly m_points As New List(Of PointCloudItem)
    Private ReadOnly m_gumballs As New List(Of GumballObject)
    Private ReadOnly m_conduits As New List(Of GumballDisplayConduit)
    ''' <summary>
    ''' Not Nothing only while gumballs are shown.
    ''' </summary>
    Private m_handler As MouseHandler

    Public Sub ShowAllGumballs() Implements IGH_GumballAwareAttributes.ShowAllGumballs
      ' Starts from a clean state so repeated calls never stack conduits.
      HideAllGumballs()
      Dim doc As GH_Document = Owner.OnPingDocument
      If doc Is Nothing Then Return
      ' Returns when the document's owner itself belongs to another document, that is, for a
      ' nested document.
      If doc.Owner?.OwnerDocument IsNot Nothing Then Return
      If doc.InGet Then Return
      If Not CentralSettings.PreviewGumballs Then Return
      If Not Selected Then Return

      Dim param As Param_PointCloud = TryCast(Owner, Param_PointCloud)
      If param Is Nothing Then Return
      ' Gumballs edit persistent data only, so a parameter with any incoming wire gets none.
      If param.SourceCount > 0 Then Return
      If param.PersistentData.IsEmpty Then Return

      ' Points are counted before any gumball is made, so the cap applies to the whole parameter.
      ' For example, two clouds of 600 points total 1200, which exceeds 1024, so no gumballs are
      ' shown.
      Dim m_total = 0
      For Each goo In param.PersistentData.NonNulls
        If goo.IsValid Then
          ' Referenced clouds are left out of both the count and the display.
          If Not goo.IsReferencedGeometry Then
            m_total += goo.Value.Count
          End If
        End If
      Next

      If m_total > 1024 Then
        Return
      End If

      For Each goo In param.PersistentData.NonNulls
        If goo.IsValid Then
          If Not goo.IsReferencedGeometry Then
            Dim m_includes_normals = goo.Value.ContainsNormals
            For index = 0 To goo.Value.Count - 1 Step 1
              Dim gumball = New GumballObject
              Dim point = goo.Value(index)
              ' The normal sets the frame only when the cloud has normals and this point's normal
              ' is valid and non-zero. Otherwise the gumball sits on a world-XY plane at the
              ' point.
              Dim m_use_normal = m_includes_normals AndAlso point.Normal.IsValid AndAlso Not point.Normal.IsZero
              If m_use_normal Then
                gumball.SetFromPlane(New Plane(point.Location, point.Normal))
              Else
                gumball.SetFromPlane(New Plane(point.Location, Vector3d.XAxis, Vector3d.YAxis))
              End If

              ' The menu, scaling, planar translation, relocation and Z rotation are disabled. X
              ' and Y rotation are enabled only when the normal drives the frame.
              Dim settings = New GumballAppearanceSettings With {.MenuEnabled = False, .RotateXEnabled = m_use_normal, .RotateYEnabled = m_use_normal, .RotateZEnabled = False, .ScaleXEnabled = False, .ScaleYEnabled = False, .ScaleZEnabled = False, .TranslateXYEnabled = False, .TranslateYZEnabled = False, .TranslateZXEnabled = False, .RelocateEnabled = False, .Radius = 25, .ArrowHeadWidth = 3, .ArrowHeadLength = 12}
              Dim conduit = New GumballDisplayConduit(ActiveSpace.ModelSpace)
              conduit.SetBaseGumball(gumball, settings)
              conduit.Enabled = True

              ' The three lists are appended together so they stay aligned.
              m_gumballs.Add(gumball)
              m_conduits.Add(conduit)
              m_points.Add(point)
            Next
          End If
        End If
      Next

      ' Subscribed only after everything is built; HideAllGumballs removes it.
      AddHandler doc.EnabledChanged, AddressOf DocumentEnabledChanged
      m_handler = New MouseHandler(Me) With {.Enabled = True}
    End Sub

    Partial Private Class MouseHandler
      Inherits MouseCallback
      ''' <summary>
      ''' The document captured at construction, which HideAllGumballs reads to unsubscribe.
      ''' </summary>
      Friend Document As GH_Document
      ''' <summary>
      ''' Last cursor position, used to ignore move events where the mouse has not actually moved.
      ''' </summary>
      Private PreviousViewportPoint As System.Drawing.Point?
      Public Sub New(owner As Param_PointCloudAttributes)
        MyBase.New()
        m_attributes = owner
        Document = owner.Owner.OnPingDocument
        m_index = -1
      End Sub
      ''' <summary>
      ''' Returns Nothing when no gumball is picked or the index is outside the current list.
      ''' </summary>
      Private Function PointCloudItem() As PointCloudItem
        If m_index < 0 Then Return Nothing
        If m_attributes Is Nothing Then Return Nothing
        If m_index >= m_attributes.m_points.Count() Then Return Nothing
        Return m_attributes.m_points(m_index)
      End Function

      Private m_index As Integer = -1
      ''' <summary>
      ''' Set by a successful pick so that each drag records exactly one undo event, on its first
      ''' real move.
      ''' </summary>
      Private m_undo As Boolean = False
      Private m_attributes As Param_PointCloudAttributes

      Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        PreviousViewportPoint = e.ViewportPoint
        m_index = -1
        If m_attributes.m_conduits.Count = 0 Then Return
        If e.MouseButton = MouseButton.Left Then
          Dim pickContext = CreatePickContext(e.View.ActiveViewport, e.ViewportPoint)
          For Each conduit In m_attributes.m_conduits
            ' The first conduit hit wins, and cancelling the event keeps Rhino from handling the
            ' click itself.
            If conduit.PickGumball(pickContext, Nothing) Then
              m_index = m_attributes.m_conduits.IndexOf(conduit)
              m_undo = True
              e.Cancel = True
              Return
            End If
          Next
          ' Left clicks that miss every gumball go to the base handling.
          MyBase.OnMouseDown(e)
        End If
      End Sub

      Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        If PreviousViewportPoint.HasValue Then
          If PreviousViewportPoint = e.ViewportPoint Then
            Return
          End If
        End If
        PreviousViewportPoint = e.ViewportPoint
        If m_index < 0 Then Return
        If m_attributes.m_conduits.Count = 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return
        If m_index >= m_attributes.m_conduits.Count Then Return
        ' The undo record is taken before the first change, so undo restores the point as it was
        ' before the drag.
        If m_undo Then
          m_attributes.Owner.RecordUndoEvent("Gumball drag")
          m_undo = False
        End If
        Dim conduit = m_attributes.m_conduits(m_index)
        ' A pick whose mode is None did not land on a gumball control, so there is nothing to
        ' drag.
        If conduit.PickResult.Mode = GumballMode.None Then Return

        conduit.CheckShiftAndControlKeys()
        Dim ray As Line = Nothing
        ' The frustum line through the cursor pixel is intersected with the construction plane to
        ' give the drag point passed to UpdateGumball.
        If Not e.View.ActiveViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, ray) Then
          ray = Line.Unset
        End If
        Dim plane = e.View.ActiveViewport.GetConstructionPlane.Plane
        Dim param As Double
        Call Intersection.LinePlane(ray, plane, param)
        Dim p = ray.PointAt(param)
        If Not conduit.UpdateGumball(p, ray) Then Return
        Dim pt = PointCloudItem()
        pt.Location = conduit.Gumball.Frame.Plane.Origin
        ' The normal is written back only when the point already had a valid, non-zero one.
        If pt.Normal.IsValid AndAlso Not pt.Normal.IsZero Then
          pt.Normal = conduit.Gumball.Frame.Plane.Normal
        End If
        ' Expiring during the drag lets downstream components recompute live.
        m_attributes.Owner.ExpireSolution(True)
        e.Cancel = True
      End Sub

      Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        PreviousViewportPoint = Nothing
        If m_index < 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return
        If m_attributes IsNot Nothing Then
          ' Rebuilds all gumballs from the edited data so every frame matches its point again.
          m_attributes.ShowAllGumballs()
          m_attributes.Owner.OnPreviewExpired(False)
        End If
        m_index = -1
        e.Cancel = True
      End Sub

      ''' <summary>
      ''' Builds a point-pick context for one pixel from the viewport's pick transform and the
      ''' frustum line through that pixel.
      ''' </summary>
      Private Function CreatePickContext(view As RhinoViewport, windowPoint As System.Drawing.Point) As PickContext
        Dim pickContext = New PickContext
        pickContext.View = view.ParentView
        pickContext.PickStyle = PickStyle.PointPick
        Dim xform As Transform = view.GetPickTransform(windowPoint)
        pickContext.SetPickTransform(xform)
        Dim ray As Line
        view.GetFrustumLine(CDbl(windowPoint.X), CDbl(windowPoint.Y), ray)
        pickContext.PickLine = ray
        pickContext.UpdateClippingPlanes()
        Return pickContext
      End Function
    End Class

    Public Sub ShowGumballs(show As Boolean) Implements IGH_GumballAwareAttributes.ShowGumballs
      If show Then
        ShowAllGumballs()
      Else
        HideAllGumballs()
      End If
      ' Requests a redraw whether gumballs were shown or hidden.
      Owner.OnPreviewExpired(False)
    End Sub
  End Class
End Namespace
