' Attributes for a rectangle parameter that let the user drag its rectangles in Rhino viewports
' with gumballs. Three lists hold the rectangles, gumballs and display conduits, and the nested
' mouse callback treats the conduit list and the rectangle list as matching by position. On a left
' press the callback finds the picked conduit and stores its index. Each later drag move updates
' that gumball and rebuilds the rectangle at the same index on the gumball frame, then expires the
' owner's solution. Releasing the button asks the attributes to hide their gumballs and to show
' them again if still selected. A handler for the global gumball-preview setting shows or hides
' the gumballs, and unsubscribes itself once the owner or its document is gone.
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports Rhino.UI.Gumball
Imports Rhino.Display

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters

Namespace Grasshopper.Kernel.Attributes
  Friend Class Param_RectangleAttributes : Inherits GH_FloatingParamAttributes

    ''' <summary>
    ''' Read by position: the rectangle at index i is the one rewritten when the conduit at index i
    ''' in m_conduits is dragged.
    ''' </summary>
    Private m_rectangles As List(Of GH_Rectangle)
    Private m_gumballs As List(Of GumballObject)
    Private m_conduits As List(Of GumballDisplayConduit)

    Public Sub New(param As Param_Rectangle)
      MyBase.New(param)
      m_rectangles = New List(Of GH_Rectangle)()
      m_gumballs = New List(Of GumballObject)()
      m_conduits = New List(Of GumballDisplayConduit)()
    End Sub

    ''' <summary>
    ''' Reacts to the global preview-gumballs setting; removing the handler when there is no owner
    ''' or no document stops detached attributes from answering the shared event again.
    ''' </summary>
    Private Sub PreviewGumballsChanged_Handler()
      If (Owner Is Nothing) Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
        Return
      End If
      If (Owner.OnPingDocument() Is Nothing) Then
        RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
        Return
      End If
      ' With previews enabled, gumballs appear only for a selected parameter; disabling previews
      ' hides them whether selected or not.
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

    ''' <summary>
    ''' Runs a drag: index is -1 while idle and otherwise the position of the dragged conduit, and
    ''' undo is set on press so that exactly one undo record is made per drag.
    ''' </summary>
    Private Class MouseHandler : Inherits MouseCallback
      Dim attributes As Param_RectangleAttributes
      Dim index As Integer = -1
      Dim undo As Boolean = False
      Public Sub New(owner As Param_RectangleAttributes)
        attributes = owner : index = -1
      End Sub

      ''' <summary>
      ''' Returns Nothing rather than throwing when idle or when the index lies past the end of the
      ''' rectangle list.
      ''' </summary>
      Private Function GhRectangle() As GH_Rectangle
        If (index < 0) Then Return Nothing
        If (attributes Is Nothing) Then Return Nothing
        If (index >= attributes.m_rectangles.Count) Then Return Nothing
        Return attributes.m_rectangles(index)
      End Function

      ''' <summary>
      ''' Every press clears the previous drag; only the left button starts one, and only while at
      ''' least one conduit exists.
      ''' </summary>
      Protected Overloads Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
        index = -1
        If (attributes.m_conduits.Count = 0) Then Return
        If (e.MouseButton <> System.Windows.Forms.MouseButtons.Left) Then Return

        Dim context As PickContext = CreatePickContext(e.View.MainViewport, e.ViewportPoint)
        For Each conduit As GumballDisplayConduit In attributes.m_conduits
          ' The first conduit whose gumball is hit wins; cancelling the event keeps Rhino from
          ' also handling the click.
          If (conduit.PickGumball(context, Nothing)) Then
            index = attributes.m_conduits.IndexOf(conduit)
            ' The undo record waits for the first real movement, so a click without a drag leaves
            ' the undo history untouched.
            undo = True
            e.Cancel = True
            Return
          End If
        Next
        MyBase.OnMouseDown(e)
      End Sub
      Protected Overloads Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
        If (index < 0) Then Return
        If (attributes.m_conduits.Count = 0) Then Return
        ' Reads the live button state because move events also fire while no button is held.
        If (System.Windows.Forms.Control.MouseButtons <> System.Windows.Forms.MouseButtons.Left) Then Return
        If (index >= attributes.m_conduits.Count) Then Return

        If (undo = True) Then
          DirectCast(attributes.Owner, IGH_DocumentObject).RecordUndoEvent("Gumball drag")
          undo = False
        End If

        Dim conduit As GumballDisplayConduit = attributes.m_conduits.Item(index)
        ' A pick that hit no gumball handle leaves the mode None, so there is nothing to drag.
        If (conduit.PickResult.Mode = GumballMode.None) Then Return
        conduit.CheckShiftAndControlKeys()

        Dim frustum_line As Line
        ' Casts the mouse ray through the viewport and intersects it with the construction plane
        ' to get the point the gumball is dragged to; a failed ray falls back to Line.Unset.
        If Not e.View.MainViewport.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, frustum_line) Then
          frustum_line = Line.Unset
        End If
        Dim constplane As Plane = e.View.MainViewport.GetConstructionPlane().Plane
        Dim intersection_param As Double
        Call Rhino.Geometry.Intersect.Intersection.LinePlane(frustum_line, constplane, intersection_param)
        Dim hit_point As Point3d = frustum_line.PointAt(intersection_param)
        Dim change As Boolean = conduit.UpdateGumball(hit_point, frustum_line)
        If Not change Then Return

        Dim ghr As GH_Rectangle = GhRectangle()
        If ghr IsNot Nothing Then
          Dim frame As Plane = conduit.Gumball.Frame.Plane
          ' Keeps the rectangle's X and Y intervals and swaps only its plane for the gumball
          ' frame, so dragging moves and rotates the rectangle without resizing it.
          ghr.Value = New Rectangle3d(frame, ghr.Value.X, ghr.Value.Y)
          ' Passing True makes the owner recompute with the moved rectangle.
          attributes.Owner.ExpireSolution(True)
        End If

        RhinoDoc.ActiveDoc.Views.Redraw()
        e.Cancel = True
      End Sub
      ''' <summary>
      ''' Ends the drag; setting index back to -1 makes further moves return at once.
      ''' </summary>
      Protected Overloads Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
        If (index < 0) Then Return
        If (e.MouseButton <> System.Windows.Forms.MouseButtons.Left) Then Return
        If (attributes IsNot Nothing) Then
          attributes.HideAllGumballs()
          If (attributes.Selected) Then attributes.ShowAllGumballs()
          RhinoDoc.ActiveDoc.Views.Redraw()
        End If
        index = -1
        e.Cancel = True
      End Sub

      ''' <summary>
      ''' Builds a point-pick context from the viewport's pick transform and the frustum line
      ''' through the clicked pixel, which PickGumball tests against.
      ''' </summary>
      Private Function CreatePickContext(view As RhinoViewport, windowPoint As System.Drawing.Point) As PickContext
        Dim context As New PickContext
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

  End Class
End Namespace
