' Pans the canvas while the right mouse button is dragged. The constructor records the press point
' in control coordinates and the viewport target. Each move sets the target to that original
' target plus the pointer's offset from the press point, so moves do not accumulate. When the
' pointer reaches a control edge, WrapCursor moves it to the opposite side and shifts m_PanStart
' by the same distance, so the drag continues without a jump.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Plugin.EH_InstanceServer
Namespace Grasshopper.GUI.Canvas.Interaction
''' <summary>
''' Provides management of the "Hand Pan" action. (HandPan target is the right <seealso cref="MouseButtons">mouse button</seealso> drag mode.)
''' </summary>
Public Class EH_PanInteraction
  Inherits EH_AbstractInteraction

#Region "Members"
  Protected m_OriginalTarget As Point
  Protected m_PanStart As Point
  Protected m_NewCursor As Boolean = False
  Protected bPreventUpdate As Boolean = False
#End Region

#Region "Constructor"
  ''' <param name="iParent">May not be null(Nothing)</param>
  Public Sub New(ByVal iParent As EH_Canvas, ByVal mEvent As EH_CanvasMouseEvent)
    MyBase.New(iParent, mEvent, True)
    m_PanStart = mEvent.ControlLocation
    m_OriginalTarget = iParent.Viewport.Target
  End Sub
#End Region

#Region "Methods"
  Protected Sub WrapCursor()

    bPreventUpdate = True
    Dim RefArea As Rectangle = New Rectangle(Owner.PointToScreen(New Point(0, 0)), New Size(Owner.Width, Owner.Height))
    ' For an 800-wide control, hitting the left edge moves the pointer 795 to the right and adds
    ' 795 to m_PanStart.X, so e.ControlX - m_PanStart.X stays the same.
    If Cursor.Position.X <= RefArea.Left Then Cursor.Position = New Point(RefArea.Right - 5, Cursor.Position.Y) : m_PanStart.X += RefArea.Width - 5
    If Cursor.Position.X >= RefArea.Right - 1 Then Cursor.Position = New Point(RefArea.Left + 5, Cursor.Position.Y) : m_PanStart.X -= RefArea.Width - 5
    If Cursor.Position.Y <= RefArea.Top Then Cursor.Position = New Point(Cursor.Position.X, RefArea.Bottom - 5) : m_PanStart.Y += RefArea.Height - 5
    If Cursor.Position.Y >= RefArea.Bottom - 1 Then Cursor.Position = New Point(Cursor.Position.X, RefArea.Top + 5) : m_PanStart.Y -= RefArea.Height - 5
    bPreventUpdate = False
  End Sub

  Public Overrides Function RespondToMouseMove(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    ' Letting go of the right button during a move ends the pan.
    If e.Button <> MouseButtons.Right Then Return EH_ObjectResponse.Release
    If Me.IsActive = False Then MyBase.RespondToMouseMove(sender, e)
    If m_IsActive = False Then Return EH_ObjectResponse.Ignore
    If bPreventUpdate Then Return EH_ObjectResponse.Ignore

    If m_NewCursor = False Then
      CursorServer.AttachCursor(sender, "EH_HandPan")
      m_NewCursor = True
    End If

    'Find new location
    Dim dX As Integer = e.ControlX - m_PanStart.X
    Dim dY As Integer = e.ControlY - m_PanStart.Y
    ' Wrapping comes after dX and dY are taken, so this move uses the pre-wrap offset and the next
    ' move sees the shifted start.
    WrapCursor()

    'Set new location
    sender.Viewport.Tx = m_OriginalTarget.X + dX
    sender.Viewport.Ty = m_OriginalTarget.Y + dY

    'Update
    sender.Regen()
    sender.OnViewportChanged()

    Return EH_ObjectResponse.Ignore
  End Function
  Public Overrides Function RespondToMouseUp(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    CursorServer.ResetCursor(sender)
    Return EH_ObjectResponse.Release
  End Function
#End Region

End Class
End Namespace
