' A floating panel shows a document overview image from GH_DocDiagramPainter and highlights the
' part of the canvas that is currently visible. A left drag in the body pans the canvas,
' converting pane pixels into canvas translation. A click without movement smoothly recentres the
' canvas through a GH_NamedView. Dragging the top-left icon moves the window, and the top-right
' icon or loss of focus closes it. The mouse wheel zooms the canvas about its centre. m_mouseMode
' is set on hover and on press, and it drives the cursor, the close-icon highlight and what a left
' drag does. Canvas and Pane must be assigned before mouse input; painting does nothing while
' either is Nothing.
Imports Grasshopper.Kernel

Imports System.Drawing.Drawing2D


Namespace Grasshopper.GUI.Canvas
  Public Class GH_NavigationPaneDialog
    Private Enum MouseMode
      Pan
      Close
      Drag
    End Enum

#Region " Members "

    Protected m_canvas As GH_Canvas
    Protected m_pane As GH_DocDiagramPainter
    Private m_mouseMode As MouseMode = MouseMode.Pan
    Private m_mouseDownPoint As Point
    ''' <summary>
    ''' Cursor position relative to the window's top-left in screen coordinates, so a window drag
    ''' keeps the grab point under the cursor.
    ''' </summary>
    Private m_mouseDownOffset As Size
    ''' <summary>
    ''' Snapshot of the viewport taken at press time, so pan offsets are always measured from the
    ''' original translation rather than accumulated.
    ''' </summary>
    Private m_mouseDownView As GH_Viewport
    ''' <summary>
    ''' Starts True so that a MouseUp without a preceding body press cannot trigger a recentre.
    ''' </summary>
    Private m_mouseMoved As Boolean = True

#End Region

#Region " Properties "

    Public Property Canvas As GH_Canvas
      Get
        Return Me.m_canvas
      End Get
      Set(value As GH_Canvas)
        Me.m_canvas = value
      End Set
    End Property

    Public Property Pane As GH_DocDiagramPainter
      Get
        Return Me.m_pane
      End Get
      Set(value As GH_DocDiagramPainter)
        ' The dialog takes the painter's image size so the overview fills it exactly.
        Me.m_pane = value
        If (value IsNot Nothing) Then
          Me.Width = value.Size.Width
          Me.Height = value.Size.Height
        End If
      End Set
    End Property

#End Region

#Region " Initialization & Layout "

    Private Sub GH_NavigationPaneDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      ' The form has to be selectable to receive focus, because losing focus is what closes it.
      Me.SetStyle(ControlStyles.Selectable Or ControlStyles.UserPaint, True)
      Me.[Select]()
    End Sub

#End Region

#Region " Event handling "

    Private Sub GH_NavigationPaneDialog_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
      Me.Hide()
      Me.Close()
    End Sub
    ''' <summary>
    ''' A 20-unit icon at (4,4), inflated by 2 on every side. At scale 1 the hit area is
    ''' (2,2,24,24).
    ''' </summary>
    Private Function DragRegion() As Rectangle
      Dim iconSize As Integer = Global_Proc.UiAdjust(20)
      Dim rec As New Rectangle(Global_Proc.UiAdjust(4), Global_Proc.UiAdjust(4), iconSize, iconSize)
      rec.Inflate(Global_Proc.UiAdjust(2), Global_Proc.UiAdjust(2))
      Return rec
    End Function
    Private Function CloseRegion() As Rectangle
      Dim iconSize As Integer = Global_Proc.UiAdjust(20)
      ' Anchored to the right edge. With Width 200 at scale 1, X is 176 before inflation and 174
      ' after.
      Dim rec As New Rectangle(Me.Width - (iconSize + Global_Proc.UiAdjust(4)), Global_Proc.UiAdjust(4), iconSize, iconSize)
      rec.Inflate(Global_Proc.UiAdjust(2), Global_Proc.UiAdjust(2))
      Return rec
    End Function
    Private Function ViewRegion() As Rectangle
      ' The canvas's visible region in canvas coordinates, mapped into pane pixels.
      Dim region As Rectangle = GH_Convert.ToRectangle(Me.Canvas.Viewport.VisibleRegion)
      Return Me.Pane.MapRectangle(region)
    End Function
    Private Sub GH_NavigationPaneDialog_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          ' Close is tested before Drag, and anything else starts a pan.
          If (CloseRegion().Contains(e.Location)) Then
            Me.Hide()
            Me.Close()
          ElseIf (DragRegion().Contains(e.Location)) Then
            m_mouseMode = MouseMode.Drag
            m_mouseDownOffset.Width = Cursor.Position.X - Me.Left
            m_mouseDownOffset.Height = Cursor.Position.Y - Me.Top
          Else
            m_mouseMode = MouseMode.Pan
            m_mouseDownPoint = e.Location
            m_mouseDownView = Me.Canvas.Viewport.Duplicate()
            m_mouseMoved = False
          End If
        Case Else
          ' Other buttons clear the snapshot so a later left drag cannot pan from stale data.
          m_mouseDownPoint = Point.Empty
          m_mouseDownView = Nothing
      End Select
    End Sub
    Private Sub GH_NavigationPaneDialog_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove
      Select Case e.Button
        Case MouseButtons.None

          ' Repainting on every hover move keeps the close-icon highlight in step with
          ' m_mouseMode.
          Me.Invalidate()
          If (CloseRegion().Contains(e.Location)) Then
            m_mouseMode = MouseMode.Close
            Instances.CursorServer.ResetCursor(Me)
          ElseIf (DragRegion().Contains(e.Location)) Then
            m_mouseMode = MouseMode.Drag
            Instances.CursorServer.ResetCursor(Me)
          Else
            m_mouseMode = MouseMode.Pan
            If ViewRegion().Contains(e.Location) Then
              Instances.CursorServer.AttachCursor(Me, "GH_HandOpen")
            Else
              Instances.CursorServer.ResetCursor(Me)
            End If
          End If

        Case Windows.Forms.MouseButtons.Left
          Select Case m_mouseMode
            Case MouseMode.Pan
              If (m_mouseDownView IsNot Nothing) Then
                Instances.CursorServer.AttachCursor(Me, "GH_HandClosed")
                ' Pane pixels become canvas translation by dividing by Pane.Zoom times the
                ' canvas's inverse zoom. For example, with a pane zoom of 0.1 and a canvas zoom of
                ' 2, the factor is 0.05, so a 10-pixel drag gives an offset of 200.
                Dim off_x As Integer = Convert.ToInt32((e.X - m_mouseDownPoint.X) / (Me.Pane.Zoom * (Me.Canvas.Viewport.ZoomInverse)))
                Dim off_y As Integer = Convert.ToInt32((e.Y - m_mouseDownPoint.Y) / (Me.Pane.Zoom * (Me.Canvas.Viewport.ZoomInverse)))
                Me.Canvas.Viewport.Target = New Point(m_mouseDownView.Tx - off_x, m_mouseDownView.Ty - off_y)

                Me.Refresh()
                Me.Canvas.Refresh()
                m_mouseMoved = True

              End If

            Case MouseMode.Drag
              ' Moves the window so its top-left keeps the stored offset from the screen cursor.
              Me.SetBounds(Cursor.Position.X - m_mouseDownOffset.Width, Cursor.Position.Y - m_mouseDownOffset.Height, Me.Width, Me.Height, BoundsSpecified.Location)
          End Select
      End Select
    End Sub
    Private Sub GH_NavigationPaneDialog_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
      Select Case e.Button
        Case Windows.Forms.MouseButtons.Left
          Select Case m_mouseMode
            Case MouseMode.Pan
              ' A press and release without movement recentres the canvas on the clicked point
              ' over 200 ms, keeping the current zoom. The handler repaints the pane on each
              ' animation frame.
              If (Not m_mouseMoved) Then
                Dim center As Point = Me.Pane.UnmapPoint(e.Location)
                Dim view As New GH_NamedView(String.Empty, center, Me.Canvas.Viewport.Zoom, GH_NamedViewType.center)
                AddHandler view.SmoothFrame, AddressOf NamedView_SmoothFrame
                view.SetToViewport(Me.Canvas, 200)
                Refresh()
                ' Setting this prevents a repeated release from recentring again.
                m_mouseMoved = True
              End If
            Case MouseMode.Drag
              ' Releasing a window drag returns to pan mode.
              m_mouseMode = MouseMode.Pan
          End Select
      End Select
    End Sub
    Private Sub NamedView_SmoothFrame(sender As GH_NamedView, canvas As GH_Canvas)
      Me.Refresh()
    End Sub
    Private Sub GH_NavigationPaneDialog_MouseWheel(sender As Object, e As MouseEventArgs) Handles MyBase.MouseWheel
      Try
        'Grab canvas rectangle.
        'Generate fake mouse event with its coordinates at the center of the canvas.
        'This effectively Dollys a "Centroidal" zoom.
        Dim r As Rectangle = Me.Canvas.ClientRectangle
        ' Centre of the canvas client area. For example, 0 to 800 gives 400, so the wheel zoom
        ' pivots there rather than under the pane's cursor.
        Dim x As Integer = Convert.ToInt32(0.5 * (r.Left + r.Right))
        Dim y As Integer = Convert.ToInt32(0.5 * (r.Top + r.Bottom))

        Dim a As New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, x, y, e.Delta)
        Dim b As New GH_CanvasMouseEvent(Me.Canvas.Viewport, a)

        ' DollyZoom's result decides whether anything is redrawn. Any exception is caught, and the
        ' wheel event then has no effect.
        If (Me.Canvas.Viewport.DollyZoom(b)) Then
          Me.Canvas.Refresh()
          Me.Refresh()
        End If

      Catch ex As Exception

      End Try

    End Sub
    Private Sub GH_NavigationPaneDialog_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
      If (m_canvas IsNot Nothing) Then
        If (m_pane IsNot Nothing) Then
          e.Graphics.DrawImage(Me.Pane.Image, 0, 0, Me.Pane.Size.Width, Me.Pane.Size.Height)

          Dim viewRectangle As Rectangle = ViewRegion()

          ' Excluding the view rectangle lets the 150-alpha white wash dim everything except the
          ' visible region. The fill overshoots the form by one pixel on each side.
          e.Graphics.ExcludeClip(viewRectangle)
          Dim brush As New SolidBrush(Color.FromArgb(150, Color.White))
          e.Graphics.FillRectangle(brush, -1, -1, Me.Width + 2, Me.Height + 2)
          brush.Dispose()

          e.Graphics.ResetClip()
          ' The clip is reset first so the shadow and outline can draw over the dimmed area.
          GH_GraphicsUtil.ShadowRectangle(e.Graphics, viewRectangle, 10, 50)
          e.Graphics.DrawRectangle(Pens.Black, viewRectangle)

          Dim icon As Bitmap = My.Resources.Res_GUI.DragWindow_20x20
          GH_GraphicsUtil.RenderIcon(e.Graphics, DragRegion(), icon)
          icon.Dispose()

          Dim icon_close As Bitmap = Nothing
          ' The highlighted close bitmap is used only while the hover mode is Close.
          If (m_mouseMode = MouseMode.Close) Then
            icon_close = My.Resources.Res_GUI.Close_Toolbar_Active_20x20
          Else
            icon_close = My.Resources.Res_GUI.Close_Toolbar_20x20
          End If
          GH_GraphicsUtil.RenderIcon(e.Graphics, CloseRegion(), icon_close)
          icon_close.Dispose()

          e.Graphics.DrawRectangle(Pens.Black, 0, 0, Me.Width - 1, Me.Height - 1)
        End If
      End If
    End Sub

#End Region

  End Class

End Namespace
