' Zooms the canvas about the press point while the right button is dragged vertically. The zoom at
' press time is scaled by 2 to the power of one hundredth of the upward drag, clamped to the
' viewport limits and snapped to the default inside the default band. The offset from the press
' point to the target is scaled by the same ratio. WrapCursor moves the cursor to the opposite
' edge at the top or bottom of the canvas and shifts _anchorY to match.
Imports System.Drawing
Imports System.Windows.Forms
Imports Rhino.Geometry

Namespace Grasshopper.GUI.Canvas.Interaction

  Public Class GH_ZoomInteraction
    Inherits GH_AbstractInteraction

    Private ReadOnly _target As Vector2f
    Private ReadOnly _zoomOriginal As Single
    Private ReadOnly _anchor As Drawing.Point
    ''' <summary>
    ''' _anchorY shifts when the cursor wraps, while _anchor stays the fixed zoom center.
    ''' </summary>
    Private _anchorY As Integer


    Private _cursor As Boolean = False
    Private _preventUpdate As Boolean = False
    Protected _wrapped As Boolean = False

    Public Sub New(ByVal iParent As GH_Canvas, ByVal mEvent As GH_CanvasMouseEvent)
      MyBase.New(iParent, mEvent, True)

      _zoomOriginal = iParent.Viewport.Zoom
      _anchorY = mEvent.ControlLocation.Y
      _anchor = mEvent.ControlLocation
      ' Vector from the press point to the viewport target in control pixels.
      _target = New Vector2f
      _target.X = iParent.Viewport.Tx - mEvent.ControlX
      _target.Y = iParent.Viewport.Ty - mEvent.ControlY
    End Sub

    Protected Sub WrapCursor()
      _preventUpdate = True

      Dim p00 As Drawing.Point = Owner.PointToScreen(New Drawing.Point(0, 0))
      Dim srect As New Rectangle(p00.X, p00.Y, Owner.Width, Owner.Height)

      Dim x As Integer = Cursor.Position.X
      Dim y As Integer = Cursor.Position.Y

      If y <= srect.Top Then
        _wrapped = True
        ' The anchor moves by the distance the cursor jumps, so the upward drag, and with it the
        ' zoom, is unchanged across the wrap.
        _anchorY += srect.Height - 5
        y = srect.Bottom - 5
        Cursor.Position = New Drawing.Point(x, y)
      ElseIf y >= srect.Bottom - 1 Then
        _wrapped = True
        _anchorY -= srect.Height - 5
        y = srect.Top + 5
        Cursor.Position = New Drawing.Point(x, y)
      End If

      _preventUpdate = False
    End Sub

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button <> MouseButtons.Right Then Return GH_ObjectResponse.Release

      If Not IsActive Then
        MyBase.RespondToMouseMove(sender, e)
      End If
      If Not IsActive Then Return GH_ObjectResponse.Ignore
      If _preventUpdate = True Then Return GH_ObjectResponse.Ignore

      If _cursor = False Then
        Instances.CursorServer.AttachCursor(sender, "GH_Zoom")
        _cursor = True
      End If

      If _wrapped Then
        _wrapped = False
        Return GH_ObjectResponse.Ignore
      End If

      Dim zoomnew As Single
      Try
        ' A drag 100 pixels above the anchor doubles the press-time zoom, and 100 below halves it;
        ' a 50-pixel upward drag gives 2^0.5, about 1.41.
        zoomnew = Convert.ToSingle(2 ^ (0.01 * (_anchorY - e.ControlY)))
      Catch ex As Exception
        Return GH_ObjectResponse.Ignore
      End Try

      Dim fz_new As Single = _zoomOriginal * zoomnew
      fz_new = Math.Max(fz_new, GH_Viewport.ZoomMinimum)
      fz_new = Math.Min(fz_new, GH_Viewport.ZoomMaximum)

      If (fz_new > GH_Viewport.ZoomDefaultLower) AndAlso (fz_new < GH_Viewport.ZoomDefaultUpper) Then
        fz_new = GH_Viewport.ZoomDefault
      End If

      'If View hasn't changed, exit asap.
      If fz_new.Equals(sender.Viewport.Zoom) Then Return GH_ObjectResponse.Ignore

      ' An unchanged zoom has already returned above, which also skips WrapCursor, so the cursor
      ' only wraps after a move that changed the zoom.
      Dim target_new As Vector2f = _target
      Dim scale As Single = fz_new / _zoomOriginal

      ' With Tx 0 and a press at x 200, _target.X is -200. Doubling the zoom scales it to -400, so
      ' the new Tx is -200 and the canvas point under the press stays at 200.
      target_new.X *= scale
      target_new.Y *= scale

      sender.Viewport.Target = New Drawing.Point(Convert.ToInt32(_anchor.X + target_new.X), Convert.ToInt32(_anchor.Y + target_new.Y))

      sender.Viewport.Zoom = fz_new
      sender.OnViewportChanged()

      sender.Refresh()
      Me.WrapCursor()
      Return GH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Instances.CursorServer.ResetCursor(sender)
      Return GH_ObjectResponse.Release
    End Function

  End Class

End Namespace
