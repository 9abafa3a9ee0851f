' Zooms the canvas while the right mouse button is dragged vertically, keeping the canvas point
' under the press at the anchor pixel. Zoom is the original zoom times 2 raised to (m_ZoomLevel -
' current y) / 100, clamped to 0.05..10 and snapped to 1 near unity. The target is the anchor plus
' the press-time target offset, scaled by the zoom ratio. WrapCursor moves the pointer between the
' top and bottom edges and shifts m_ZoomLevel to match, and m_wrapped makes the next move skip.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Plugin.EH_InstanceServer

Imports RMA.OpenNURBS
Namespace Grasshopper.GUI.Canvas.Interaction
''' <summary>
''' Provides management of the "Zoom" action.
''' </summary>
Public Class EH_ZoomInteraction
  Inherits EH_AbstractInteraction

#Region "Members"
  Protected m_TarVec As IOn2fVector
  Protected m_Anchor As Point
  Protected m_OriginalZoom As Single
  Protected m_ZoomLevel As Integer
  Protected m_NewCursor As Boolean = False
  Protected bPreventUpdate As Boolean = False
  Protected m_wrapped As Boolean = False
#End Region

#Region "Constructor"
  Public Sub New(ByVal iParent As EH_Canvas, ByVal mEvent As EH_CanvasMouseEvent)
    MyBase.New(iParent, mEvent, True)
    m_OriginalZoom = iParent.Viewport.Zoom
    m_ZoomLevel = CType(mEvent.ControlLocation.Y, Integer)
    m_Anchor = CType(mEvent.ControlLocation, Point)
    m_TarVec = New On2fVector(iParent.Viewport.Tx - mEvent.ControlX, iParent.Viewport.Ty - mEvent.ControlY)
  End Sub
#End Region

#Region "Methods"
  Protected Sub WrapCursor()

    bPreventUpdate = True
    Dim RefArea As Rectangle = New Rectangle(Owner.PointToScreen(New Point(0, 0)), New Size(Owner.Width, Owner.Height))
    Dim X As Integer = Cursor.Position.X
    Dim Y As Integer = Cursor.Position.Y

    If (Y <= RefArea.Top) Then
      m_wrapped = True
      ' Jumping from the top to 5 above the bottom raises the pointer y by about height - 5, so
      ' adding the same amount keeps m_ZoomLevel - y, and the zoom, unchanged.
      m_ZoomLevel += RefArea.Height - 5
      Y = RefArea.Bottom - 5
      Cursor.Position = New Point(X, Y)

    ElseIf (Y >= RefArea.Bottom - 1) Then
      m_wrapped = True
      m_ZoomLevel -= RefArea.Height - 5
      Y = RefArea.Top + 5
      Cursor.Position = New Point(X, Y)
    End If

    bPreventUpdate = False
  End Sub

  Public Overrides Function RespondToMouseMove(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    If e.Button <> MouseButtons.Right Then Return EH_ObjectResponse.Release
    If Me.IsActive = False Then MyBase.RespondToMouseMove(sender, e)
    If m_IsActive = False Then Return EH_ObjectResponse.Ignore
    If bPreventUpdate Then Return EH_ObjectResponse.Ignore

    If m_NewCursor = False Then
      CursorServer.AttachCursor(sender, "EH_Zoom")
      m_NewCursor = True
    End If

    If m_wrapped Then
      m_wrapped = False
      Return EH_ObjectResponse.Ignore
    End If

    Dim NewZoom As Single
    Dim ScaleFactor As Single
    Try
      ' With m_ZoomLevel 300, y 200 gives 2^1 = 2 and y 350 gives about 0.71, so each 100 pixels
      ' upward doubles the zoom.
      ScaleFactor = CType(2 ^ (0.01 * (m_ZoomLevel - e.ControlY)), Single)
    Catch ex As Exception
      Return EH_ObjectResponse.Ignore
    End Try

    NewZoom = m_OriginalZoom * ScaleFactor
    If NewZoom < 0.05F Then NewZoom = 0.05F
    If NewZoom > 10.0F Then NewZoom = 10.0F
    ' Any result between 0.95 and 1.1, such as 1.05, becomes exactly 1.
    If NewZoom > 0.95F And NewZoom < 1.1F Then NewZoom = 1.0F

    If NewZoom = sender.Viewport.Zoom Then Return EH_ObjectResponse.Ignore

    Dim TarVec As New On2fVector(m_TarVec)
    ' Anchor (400, 300) with press-time target (100, 50) gives m_TarVec (-300, -250); doubling the
    ' zoom puts the target at (-200, -200).
    TarVec *= NewZoom / m_OriginalZoom

    sender.Viewport.Target = New Point(Convert.ToInt32(m_Anchor.X + TarVec.x), Convert.ToInt32(m_Anchor.Y + TarVec.y))
    sender.Viewport.Zoom = NewZoom

    sender.OnViewportChanged()
    sender.Regen()

    WrapCursor()
    Return EH_ObjectResponse.Ignore
  End Function
  Public Overrides Function RespondToMouseUp(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
    CursorServer.ResetCursor(sender)
    Return EH_ObjectResponse.Release
  End Function
#End Region

End Class
End Namespace
