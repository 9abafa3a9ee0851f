' Adds gumball dragging in the Rhino viewport to the floating attributes of a rectangle parameter.
' Three lists hold rectangles, gumballs and display conduits, and the nested mouse handler treats
' the conduit at an index as driving the rectangle at that index. A drag starts when mouse-down
' hits a gumball. Each move rebuilds the rectangle on the gumball's frame and expires the owner's
' solution, and mouse-up ends the drag and refreshes the gumballs. A settings handler follows the
' global gumball preview setting and detaches itself once the attributes lose their owner or
' document.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Imports Rhino.Geometry
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino.UI.Gumball
Imports Rhino.Geometry.Intersect
Imports Rhino.UI

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Parameters
    Friend Class Param_RectangleAttributes
        Inherits GH_FloatingParamAttributes

        Sub New(param As Param_Rectangle)
            MyBase.New(param)
        End Sub

        ''' <summary>
        ''' Detaches itself when there is no owner or the owner is no longer in a document, so
        ''' orphaned attributes stop reacting to the setting.
        ''' </summary>
        Private Sub PreviewGumballsChanged_Handler()
            If Owner Is Nothing Then
                RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
            Else
                If Owner.OnPingDocument Is Nothing Then
                    RemoveHandler CentralSettings.PreviewGumballsChanged, AddressOf PreviewGumballsChanged_Handler
                    Return
                End If
                If CentralSettings.PreviewGumballs Then
                    If Selected Then ShowAllGumballs()
                Else
                    HideAllGumballs()
                End If
            End If
        End Sub
        Public Sub HideAllGumballs()
        End Sub

        Public Sub ShowAllGumballs()
        End Sub

        ''' <summary>
        ''' The mouse handler reads these lists by shared index: conduit i is hit-tested and
        ''' dragged, and rectangle i receives the new frame.
        ''' </summary>
        ReadOnly m_rectangles As New List(Of GH_Rectangle)
        ReadOnly m_gumballs As New List(Of GumballObject)
        ReadOnly m_conduits As New List(Of GumballDisplayConduit)

        ''' <summary>
        ''' The index field holds the picked conduit, with -1 meaning no drag is active. The undo
        ''' flag arms one undo record per drag.
        ''' </summary>
        Private Class MouseHandler
            Inherits MouseCallback

            Sub New(owner As Param_RectangleAttributes)
                param = owner
                index = -1
            End Sub

            Private param As Param_RectangleAttributes

            Private index As Integer = -1
            Private undo As Boolean = False

            ''' <summary>
            ''' Bounds-checked lookup that returns Nothing for index -1, a missing owner, or an
            ''' index past the rectangle count.
            ''' </summary>
            Private Function GhRectangle() As GH_Rectangle
                If index < 0 Then Return Nothing
                If param Is Nothing Then Return Nothing
                If index >= param.m_rectangles.Count Then Return Nothing
                Return param.m_rectangles(index)
            End Function

            Protected Overrides Sub OnMouseDown(e As MouseCallbackEventArgs)
                ' Any previous drag is cleared first; only a left click on a gumball starts a new
                ' one.
                index = -1
                If param.m_conduits.Count = 0 Then Return
                If e.Button <> MouseButtons.Left Then Return

                Dim context = CreatePickContext(e.View.MainViewport, e.ViewportPoint)
                For Each conduit As GumballDisplayConduit In param.m_conduits
                    ' The first conduit whose gumball is hit wins, and the event is cancelled. If
                    ' nothing is hit, default handling runs.
                    If conduit.PickGumball(context, Nothing) Then
                        index = param.m_conduits.IndexOf(conduit)
                        undo = True
                        e.Cancel = True
                        Return
                    End If
                Next

                MyBase.OnMouseDown(e)
            End Sub


            Protected Overrides Sub OnMouseMove(e As MouseCallbackEventArgs)
                If index < 0 Then Return
                If param.m_conduits.Count = 0 Then Return
                ' The live button state is checked, so moves after the left button is released do
                ' nothing.
                If Control.MouseButtons <> MouseButtons.Left Then Return
                If index >= param.m_conduits.Count Then Return

                ' The undo record is taken on the first move rather than on mouse-down, so a click
                ' without dragging records nothing.
                If undo Then
                    param.Owner.RecordUndoEvent("Gumball drag")
                    undo = False
                End If

                Dim conduit As GumballDisplayConduit = param.m_conduits(index)
                If conduit.PickResult.Mode = GumballMode.None Then Return

                conduit.CheckShiftAndControlKeys()

                Dim tr As RhinoViewport = e.View.MainViewport
                Dim pickline As Line
                ' The cursor's frustum line is intersected with the active construction plane to
                ' get the 3D point passed to the gumball.
                If Not tr.GetFrustumLine(e.ViewportPoint.X, e.ViewportPoint.Y, pickline) Then pickline = Line.Unset
                Dim cplane As Plane = e.View.MainViewport.GetConstructionPlane.Plane
                Dim rc As Double
                Intersection.LinePlane(pickline, cplane, rc)
                Dim pt As Point3d = pickline.PointAt(rc)

                Dim changed As Boolean = conduit.UpdateGumball(pt, pickline)

                If Not changed Then Return

                Dim r = GhRectangle()
                If r IsNot Nothing Then
                    ' The rectangle is rebuilt on the gumball frame with its X and Y intervals
                    ' kept. It moves or rotates but never resizes, so X [0, 10] and Y [0, 5] stays
                    ' 10 by 5.
                    Dim grip As Plane = conduit.Gumball.Frame.Plane

                    Dim x, y As Interval
                    x = r.Value.X
                    y = r.Value.Y
                    r.Value = New Rectangle3d(grip, x, y)

                    param.Owner.ExpireSolution(True)
                End If

                Rhino.RhinoDoc.ActiveDoc.Views.Redraw()

                e.Cancel = True
            End Sub

            Protected Overrides Sub OnMouseUp(e As MouseCallbackEventArgs)
                If index < 0 Then Return
                If e.Button <> MouseButtons.Left Then Return

                ' Gumballs are hidden and shown again only if still selected, then the drag index
                ' is reset.
                If param IsNot Nothing Then
                    param.HideAllGumballs()
                    If param.Selected Then param.ShowAllGumballs()
                    Rhino.RhinoDoc.ActiveDoc.Views.Redraw()
                End If

                index = -1
                e.Cancel = True
            End Sub

            ''' <summary>
            ''' Builds a point-pick context for gumball hit testing from the viewport's pick
            ''' transform and the frustum line at the cursor, with clipping planes updated.
            ''' </summary>
            Private Function CreatePickContext(view As RhinoViewport, windowPoint As Point) As PickContext
                Dim context As New PickContext()
                context.View = view.ParentView
                context.PickStyle = PickStyle.PointPick
                Dim xform As Transform = view.GetPickTransform(windowPoint)
                context.SetPickTransform(xform)
                Dim frustumLine As Line
                view.GetFrustumLine(windowPoint.X, windowPoint.Y, frustumLine)
                context.PickLine = frustumLine
                context.UpdateClippingPlanes()
                Return context
            End Function
        End Class

    End Class
End Namespace
