' Pans the canvas viewport while the right mouse button is dragged. On each move, the target is
' set to its value at press time plus the total cursor offset from the press point. At a canvas
' edge, WrapCursor moves the cursor to the opposite edge and shifts the stored press point by the
' same amount, so the offset does not jump.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Canvas.Interaction

  Public Class GH_PanInteraction
    Inherits GH_AbstractInteraction

    Protected m_originalTarget As Point
    Protected m_panStart As Point
    Protected m_newCursor As Boolean = False
    Protected m_preventUpdate As Boolean = False

    Public Sub New(ByVal iParent As GH_Canvas, ByVal mEvent As GH_CanvasMouseEvent)
      MyBase.New(iParent, mEvent, True)

      m_panStart = mEvent.ControlLocation
      m_originalTarget = iParent.Viewport.Target

    End Sub

    Protected Sub WrapCursor()
      'Wrap the cursor around the edges of the screen.
      m_preventUpdate = True

      Dim p00 As Point = Me.Owner.PointToScreen(New Point(0, 0))
      Dim srect As New Rectangle(p00.X, p00.Y, Owner.Width, Owner.Height)

      Dim frect As Rectangle = Screen.FromPoint(Cursor.Position).Bounds
      ' The canvas rectangle is clipped to the monitor under the cursor, so wrapping also happens
      ' at a monitor edge when the canvas extends past it.
      srect = Rectangle.FromLTRB(Math.Max(srect.Left, frect.Left), Math.Max(srect.Top, frect.Top), Math.Min(srect.Right, frect.Right), Math.Min(srect.Bottom, frect.Bottom))

      ' The cursor moves Width - 5 and m_panStart.X moves with it: with the area at screen x 0 and
      ' 800 wide, a press at 300 and the cursor at 0, the cursor jumps to 795 and m_panStart.X
      ' becomes 1095, so dx stays -300.
      If Cursor.Position.X <= srect.Left Then
        Cursor.Position = New Point(srect.Right - 5, Cursor.Position.Y)
        m_panStart.X += srect.Width - 5
      End If
      If Cursor.Position.X >= srect.Right - 1 Then
        Cursor.Position = New Point(srect.Left + 5, Cursor.Position.Y)
        m_panStart.X -= srect.Width - 5
      End If

      If Cursor.Position.Y <= srect.Top Then
        Cursor.Position = New Point(Cursor.Position.X, srect.Bottom - 5)
        m_panStart.Y += srect.Height - 5
      End If
      If Cursor.Position.Y >= srect.Bottom - 1 Then
        Cursor.Position = New Point(Cursor.Position.X, srect.Top + 5)
        m_panStart.Y -= srect.Height - 5
      End If

      m_preventUpdate = False
    End Sub

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button <> MouseButtons.Right Then Return GH_ObjectResponse.Release

      If Not IsActive Then
        MyBase.RespondToMouseMove(sender, e)
      End If
      If m_IsActive = False Then Return GH_ObjectResponse.Ignore
      If m_preventUpdate = True Then Return GH_ObjectResponse.Ignore

      If m_newCursor = False Then
        Instances.CursorServer.AttachCursor(sender, "GH_HandPan")
        m_newCursor = True
      End If

      ' Offsets are measured from the press point rather than from the previous move, so Tx equals
      ' the press-time target plus the whole drag.
      Dim dx As Integer = e.ControlX - m_panStart.X
      Dim dy As Integer = e.ControlY - m_panStart.Y

      Me.WrapCursor()

      sender.Viewport.Tx = m_originalTarget.X + dx
      sender.Viewport.Ty = m_originalTarget.Y + dy
      sender.Refresh()
      sender.OnViewportChanged()

      Return GH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Instances.CursorServer.ResetCursor(sender)
      Return GH_ObjectResponse.Release
    End Function

  End Class

End Namespace
