' Viewport gumballs for a point parameter. While the parameter is selected, unlocked, visible and
' unwired, each persistent point stored as a plain coordinate gets a gumball at that point. The
' gumball is aligned to the world X and Y axes. The attributes keep parallel lists of points,
' gumballs and conduits with matching indices, rebuilt as a whole by ShowAllGumballs and cleared
' by HideAllGumballs. A nested mouse callback picks a gumball and writes the dragged frame origin
' back into the matching point. Turning on the global gumball setting shows them only for a
' selected owner, and turning it off hides them.
Imports System.Drawing
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types.Transforms
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Getters

Imports GH_IO.Serialization
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Runtime
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.UI
Imports Rhino.UI.Gumball
Imports Rhino.Input.Custom

Namespace Grasshopper.Kernel.Parameters
  Friend Class Param_PointAttributes
    Inherits GH_FloatingParamAttributes


    Public Sub New(param As Param_Point)
      MyBase.New(param)
      ' Subscribes at construction. The handler removes itself once the owner is missing or no
      ' longer in a document.
      AddHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
    End Sub

    Public Overrides Property Selected As Boolean
      Get
        Return MyBase.Selected
      End Get
      Set(value As Boolean)
        If MyBase.Selected <> value Then
          MyBase.Selected = value
          ' Selection alone decides whether gumballs are built or removed.
          If value Then ShowAllGumballs() Else HideAllGumballs()
        End If
      End Set
    End Property

    Private Sub PreviewGumballsChanged_Handler()
      If Owner Is Nothing Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
      ElseIf Owner.OnPingDocument Is Nothing Then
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
      ' Conduits stop drawing before they are disposed. All three lists are then cleared and the
      ' mouse handler is dropped.
      For Each c As GumballDisplayConduit In m_conduits
        c.Enabled = False
        c.Dispose()
      Next
      For Each g As GumballObject In m_gumballs
        g.Dispose()
      Next

      m_conduits.Clear()
      m_gumballs.Clear()
      m_points.Clear()

      If m_handler IsNot Nothing Then
        m_handler.Enabled = False
        m_handler = Nothing
      End If
    End Sub

    Public Sub ShowAllGumballs()
      ' Always a full rebuild, which also requires the global preview setting and selection.
      HideAllGumballs()

      If Not CentralSettings.PreviewGumballs OrElse Not Selected Then Return
      Dim param = TryCast(Owner, Param_Point)
      If param Is Nothing OrElse param.Locked OrElse param.Hidden OrElse param.SourceCount > 0 OrElse param.PersistentData.IsEmpty Then Return

      For Each goo As GH_Point In param.PersistentData.NonNulls
        ' Only plain coordinate points are shown; points of any other reference type are skipped.
        If goo.ReferenceType <> GH_PointRefType.coordinate Then Continue For
        Dim g = New GumballObject()
        ' The gumball frame sits at the point with world X and Y axes, so its origin is the point
        ' itself.
        g.SetFromPlane(New Plane(goo.Value, Vector3d.XAxis, Vector3d.YAxis))

        ' Every rotate, scale, translate, relocate and menu option is turned off, with a radius of
        ' 50.
        Dim look As New GumballAppearanceSettings() With {
          .MenuEnabled = False,
          .RotateXEnabled = False,
          .RotateYEnabled = False,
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

        Dim c = New GumballDisplayConduit(ActiveSpace.ModelSpace)
        c.SetBaseGumball(g, look)
        c.Enabled = True

        m_gumballs.Add(g)
        m_conduits.Add(c)
        m_points.Add(goo)
      Next

      ' One handler serves every gumball and is created even when no point qualified.
      m_handler = New MouseHandler(Me)
      m_handler.Enabled = True
    End Sub

    Private Class MouseHandler
      Inherits MouseCallback

      Private param As Param_PointAttributes
      Private index As Integer = -1
      ''' <summary>
      ''' Set on mouse down and cleared on the first drag move, so each drag records one undo event.
      ''' </summary>
      Private undo As Boolean = False

      Public Sub New(owner As Param_PointAttributes)
        Me.param = owner
        Me.index = -1
      End Sub

      Private Function GhPoint() As GH_Point
        ' Returns Nothing for an unset or out-of-range index.
        If index < 0 Then Return Nothing
        If param Is Nothing Then Return Nothing
        If index >= param.m_points.Count Then Return Nothing
        Return param.m_points(index)
      End Function

      Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        index = -1

        If param.m_conduits.Count = 0 Then Return
        If e.MouseButton <> MouseButton.Left Then Return

        Dim context = CreatePickContext(e.View.ActiveViewport, e.ViewportPoint)

        For Each c As GumballDisplayConduit In param.m_conduits
          ' The first hit conduit wins, and its index also addresses m_points.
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
        If index < 0 OrElse param.m_conduits.Count = 0 OrElse e.MouseButton <> MouseButton.Left OrElse index >= param.m_conduits.Count Then Return
        If undo Then
          CType(param.Owner, IGH_DocumentObject).RecordUndoEvent("Gumball drag")
          undo = False
        End If

        Dim c = param.m_conduits(index)
        If c.PickResult.Mode = GumballMode.None Then Return

        c.CheckShiftAndControlKeys()

        Dim pickline As Line
        If Not e.View.ActiveViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, pickline) Then
          pickline = Line.Unset
        End If

        ' The mouse ray is projected onto the active construction plane to feed UpdateGumball.
        Dim cplane = e.View.ActiveViewport.GetConstructionPlane().Plane
        Dim t As Double
        Intersect.Intersection.LinePlane(pickline, cplane, t)
        Dim coordinate = pickline.PointAt(t)

        If Not c.UpdateGumball(coordinate, pickline) Then Return

        Dim ip = GhPoint()
        If ip IsNot Nothing Then
          ' Reference data is cleared so the point becomes local, then the frame origin is stored
          ' and the solution expired.
          ip.ReferenceData = Nothing
          ip.Value = c.Gumball.Frame.Plane.Origin
          param.Owner.ExpireSolution(True)
        Else
          param.Owner.OnPreviewExpired(False)
        End If
        e.Cancel = True
      End Sub

      Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        If index < 0 OrElse e.MouseButton <> MouseButton.Left Then Return

        If param IsNot Nothing Then
          ' Gumballs are rebuilt at the new positions once the drag ends.
          param.ShowAllGumballs()
          param.Owner.OnPreviewExpired(False)
        End If
        index = -1
        e.Cancel = True
      End Sub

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
    ''' Parallel to m_gumballs and m_conduits, index for index.
    ''' </summary>
    Private m_points As New List(Of GH_Point)
    Private m_gumballs As New List(Of GumballObject)
    Private m_conduits As New List(Of GumballDisplayConduit)
  End Class
End Namespace
