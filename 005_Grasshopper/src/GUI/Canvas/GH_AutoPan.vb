' While Enabled, a WinForms timer ticks every 40 ms and pans the owning canvas while a mouse
' button is held and the cursor sits outside an inner zone. That zone is the canvas client area,
' clipped to stay a UiAdjust-scaled 50 pixels inside the edges of the screen holding the canvas.
' Each tick shifts the viewport by a quarter of the cursor's distance outside the zone, then
' notifies and repaints the canvas. Releasing every button, or a missing canvas or viewport,
' switches the timer off.
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Canvas
Class GH_AutoPan

  Private m_canvas As GH_Canvas

  Sub New(ByVal owner As GH_Canvas)
    If (owner Is Nothing) Then Throw New ArgumentNullException("owner")
    Me.m_canvas = owner

  End Sub

  Public Property Enabled As Boolean
    Get
      ' Enabled is read from whether a timer exists, so there is no separate flag to keep in sync.
      Return (Me.m_timer IsNot Nothing)
    End Get
    Set(ByVal value As Boolean)
      ' Without this check, setting True twice would replace the running timer and leave the first
      ' one ticking.
      If (Me.Enabled = value) Then Exit Property
      If (value) Then
        Me.m_timer = New Timer()
        AddHandler Me.m_timer.Tick, AddressOf Me.TimerTick
        Me.m_timer.Interval = 40
        Me.m_timer.Start()
      Else
        If (Me.m_timer IsNot Nothing) Then
          RemoveHandler Me.m_timer.Tick, AddressOf Me.TimerTick
          Me.m_timer.Stop()
          Me.m_timer.Dispose()
          Me.m_timer = Nothing
        End If
      End If
    End Set
  End Property
  Private m_timer As Timer

  Private Sub TimerTick(ByVal sender As Object, ByVal e As EventArgs)
    ' Any exception during a tick is swallowed, so the timer keeps running.
    Try
      Dim canvas As GH_Canvas = Me.m_canvas
      If (canvas Is Nothing) Then
        Me.Enabled = False
        Return
      End If
      ' Control.MouseButtons is the global button state, so panning lasts only while a drag is in
      ' progress.
      If (Control.MouseButtons = MouseButtons.None) Then
        Me.Enabled = False
        Return
      End If

      Dim viewport As GH_Viewport = canvas.Viewport
      If (viewport Is Nothing) Then
        Me.Enabled = False
        Return
      End If

      Dim screenPoint As Point = Cursor.Position
      Dim clientPoint As Point = canvas.PointToClient(screenPoint)
      Dim canvasScreen As Rectangle = canvas.RectangleToScreen(canvas.ClientRectangle)
      Dim screenBounds As Rectangle = Screen.FromRectangle(canvasScreen).Bounds
      Dim margin As Integer = Global_Proc.UiAdjust(50)
      ' Example: a canvas filling a 1920x1080 screen at its origin, with a margin of 50, gives a
      ' zone of 50,50 to 1870,1030. A canvas well inside the screen keeps its own bounds as the
      ' zone, so panning starts only once the cursor leaves it.
      Dim screenZone As Rectangle = Rectangle.FromLTRB( _
                  Math.Max(canvasScreen.Left, screenBounds.Left + margin), _
                  Math.Max(canvasScreen.Top, screenBounds.Top + margin), _
                  Math.Min(canvasScreen.Right, screenBounds.Right - margin), _
                  Math.Min(canvasScreen.Bottom, screenBounds.Bottom - margin))
      Dim clientZone As Rectangle = canvas.RectangleToClient(screenZone)
      If (clientZone.Contains(clientPoint)) Then Return

      ' dx and dy point from the cursor back toward the zone. A cursor at x=10 against a zone left
      ' of 50 gives dx=40.
      Dim dx As Integer = 0
      Dim dy As Integer = 0
      If (clientPoint.X < clientZone.Left) Then
        dx = clientZone.Left - clientPoint.X
      ElseIf (clientPoint.X > clientZone.Right) Then
        dx = clientZone.Right - clientPoint.X
      End If
      If (clientPoint.Y < clientZone.Top) Then
        dy = clientZone.Top - clientPoint.Y
      ElseIf (clientPoint.Y > clientZone.Bottom) Then
        dy = clientZone.Bottom - clientPoint.Y
      End If

      ' Convert.ToInt32 rounds half to even, so a distance of 40 gives a step of 10 before
      ' UiAdjust, while distances of 2 or less give 0.
      viewport.Tx += Global_Proc.UiAdjust(Convert.ToInt32(dx * 0.25))
      viewport.Ty += Global_Proc.UiAdjust(Convert.ToInt32(dy * 0.25))
      canvas.OnViewportChanged()
      canvas.Refresh()
    Catch ex As Exception
    End Try
  End Sub

End Class
End Namespace
