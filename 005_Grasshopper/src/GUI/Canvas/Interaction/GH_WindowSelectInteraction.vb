' Draws a rubber-band rectangle while the mouse is dragged and, on release, changes the selection
' of every object whose attributes report lying in that rectangle. Dragging leftwards gives a
' dashed crossing box, otherwise a solid window box, and that mode is passed to IsPickRegion.
' Shift alone adds, Control alone removes and anything else replaces. UpdateExtentsStyle reads the
' keys on each move and key event and swaps the cursor to match. Escape resets the cursor and
' releases without touching the selection.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.Kernel

Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.Canvas.Interaction
Public Class GH_WindowSelectInteraction
  Inherits GH_AbstractInteraction

#Region "Nested types"
  Protected Enum SelectionType
    Replace
    AddTo
    RemoveFrom
  End Enum
#End Region

#Region "Members"
  Protected m_bCrossingBox As GH_PickBox = GH_PickBox.Window
  Protected m_SelType As SelectionType = SelectionType.Replace
  ''' <summary>
  ''' False until the first UpdateExtentsStyle call, so the cursor is attached once even when the
  ''' mode stays Replace.
  ''' </summary>
  Protected m_NewCursor As Boolean = False
  Protected m_SelBox As Rectangle
#End Region

#Region "Contructor"
  Public Sub New(ByVal iParent As GH_Canvas, ByVal mEvent As GH_CanvasMouseEvent)
    MyBase.New(iParent, mEvent, True)
  End Sub
#End Region

#Region "Methods"
  Protected Sub UpdateExtentsStyle()

    Dim newSelType As SelectionType
    ' Exact comparisons mean Shift and Control held together fall through to Replace.
    If Control.ModifierKeys = Keys.Shift Then
      newSelType = SelectionType.AddTo
    ElseIf Control.ModifierKeys = Keys.Control Then
      newSelType = SelectionType.RemoveFrom
    Else
      newSelType = SelectionType.Replace
    End If

    If newSelType <> m_SelType Or m_NewCursor = False Then
      m_SelType = newSelType
      m_NewCursor = True
      Select Case m_SelType
        Case SelectionType.Replace
          Instances.CursorServer.AttachCursor(m_Owner, "EH_SelNew")
        Case SelectionType.AddTo
          Instances.CursorServer.AttachCursor(m_Owner, "EH_SelAdd")
        Case SelectionType.RemoveFrom
          Instances.CursorServer.AttachCursor(m_Owner, "EH_SelRemove")
      End Select
    End If

  End Sub

  Protected Function ToPoint(ByVal pt As PointF) As Point
    ' Convert.ToInt32 rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
    Return New Point(Convert.ToInt32(pt.X), Convert.ToInt32(pt.Y))
  End Function

  Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    MyBase.RespondToMouseMove(sender, e)
    If m_IsActive = False Then Return GH_ObjectResponse.Ignore

    UpdateExtentsStyle()

    ' The union of two zero-size rectangles spans the two points in either drag direction: press
    ' (100, 50) and pointer (40, 80) give X 40, Y 50, width 60, height 30.
    m_SelBox = Rectangle.Union(New Rectangle(Me.ToPoint(m_CanvasMouseDown), New Size(0, 0)), New Rectangle(Me.ToPoint(e.CanvasLocation), New Size(0, 0)))
    ' A width of ZoomInverse keeps the outline one screen pixel wide at any zoom, and the dash
    ' lengths scale the same way.
    Dim selPen As New Pen(Color.Black, sender.Viewport.ZoomInverse)
    If e.CanvasX < m_CanvasMouseDown.X Then
      selPen.DashPattern = New Single() {2 * sender.Viewport.ZoomInverse, 2 * sender.Viewport.ZoomInverse}
      m_bCrossingBox = GH_PickBox.Crossing
    Else
      m_bCrossingBox = GH_PickBox.Window
    End If
    ' The overlay is drawn only when Regen_Instantiate returns True. ApplyProjection below lets
    ' the box, which is in canvas coordinates, be drawn directly.
    If sender.Regen_Instantiate Then
      sender.Regen_DrawBackGround()
      sender.Regen_DrawMiddleGround()
      sender.Regen_DrawWidgets()
      Dim g As Graphics = sender.Graphics
      sender.Viewport.ApplyProjection(g)
      Dim selBrush As New SolidBrush(Color.FromArgb(100, 255, 255, 255))
      g.SmoothingMode = SmoothingMode.None
      g.FillRectangle(selBrush, m_SelBox)
      g.DrawRectangle(selPen, m_SelBox)
      selBrush.Dispose()
      g = Nothing
      sender.Regen_Finalize()
    End If
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
    Instances.CursorServer.ResetCursor(sender)
    If m_IsActive = False Then Return GH_ObjectResponse.Release
    If m_Owner.Document Is Nothing Then Return GH_ObjectResponse.Release

    ' Replace clears every selection first, so objects outside the box end up unselected.
    If m_SelType = SelectionType.Replace Then
      'We need to de-select all objects first, then select the objects in the box.
      For Each obj As IGH_DocumentObject In m_Owner.Document.Objects
        obj.Attributes.Selected = False
      Next
    End If

    Dim Attributes As IGH_Attributes
    For Each current As IGH_DocumentObject In m_Owner.Document.Objects
      Attributes = current.Attributes
      If Attributes.IsPickRegion(m_SelBox, m_bCrossingBox) Then
        Select Case m_SelType
          Case SelectionType.Replace, SelectionType.AddTo
            Attributes.Selected = True
          Case SelectionType.RemoveFrom
            Attributes.Selected = False
        End Select
      End If
    Next current

    Instances.RedrawAll()
    Return GH_ObjectResponse.Release
  End Function
  Public Overrides Function RespondToKeyDown(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
    Select Case e.KeyCode
      Case Keys.Escape, Keys.Cancel
        Instances.CursorServer.ResetCursor(sender)
        Return GH_ObjectResponse.Release
    End Select

    ' Pressing Shift or Control mid-drag switches the mode and cursor at once, without waiting for
    ' a move.
    UpdateExtentsStyle()
    Return GH_ObjectResponse.Ignore
  End Function
  Public Overrides Function RespondToKeyUp(ByVal sender As GH_Canvas, ByVal e As System.Windows.Forms.KeyEventArgs) As GH_ObjectResponse
    Select Case e.KeyCode
      Case Keys.Shift, Keys.ShiftKey, Keys.Control, Keys.ControlKey
        UpdateExtentsStyle()
    End Select
    Return GH_ObjectResponse.Ignore
  End Function
#End Region

End Class
End Namespace
