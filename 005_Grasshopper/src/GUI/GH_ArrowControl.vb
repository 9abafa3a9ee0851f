' A user control that draws a horizontal and a vertical double-headed arrow crossing at its
' centre, in ForeColor over BackColor. All drawing happens in OnPaintBackground with a pen whose
' two ends both use the cap from ArrowLineCap, and OnPaint is left empty. Resizing triggers a full
' repaint, so the arrows always span the current size.
Namespace Grasshopper.GUI
Partial Public Class GH_ArrowControl
  Inherits System.Windows.Forms.UserControl

  Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

  ''' <summary>
  ''' Shared initializers run in declaration order, so this must stay above m_LineCapSize.
  ''' </summary>
  Protected Shared m_LineCapScale As Single = 0.5F
  ''' <summary>
  ''' With scale 0.5 this is Convert.ToInt32(6.0) = 6 pixels, the inset kept at each line end.
  ''' </summary>
  Protected Shared m_LineCapSize As Integer = Convert.ToInt32(12.0 * m_LineCapScale)

  ''' <summary>
  ''' Builds a closed triangle path used as the cap's stroke path, on an ArrowAnchor base cap.
  ''' </summary>
  Protected Function ArrowLineCap() As System.Drawing.Drawing2D.CustomLineCap

    Dim pth As New System.Drawing.Drawing2D.GraphicsPath()
    pth.AddLines(New PointF() {New PointF(0, 0),
                               New PointF(-2 * m_LineCapScale, 0),
                               New PointF(0, 3 * m_LineCapScale),
                               New PointF(2 * m_LineCapScale, 0),
                               New PointF(0, 0)}
                )
    pth.CloseAllFigures()

    Dim ret As New Drawing2D.CustomLineCap(Nothing, pth, Drawing2D.LineCap.ArrowAnchor)
    ret.SetStrokeCaps(Drawing2D.LineCap.Flat, Drawing2D.LineCap.Flat)

    pth.Dispose()
    Return ret
  End Function

  Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    e.Graphics.Clear(BackColor)

    Dim pn As New System.Drawing.Pen(ForeColor, 3.0F)
    pn.StartCap = Drawing2D.LineCap.Custom
    pn.EndCap = Drawing2D.LineCap.Custom
    Dim cap As Drawing2D.CustomLineCap = ArrowLineCap()
    pn.CustomEndCap = cap
    pn.CustomStartCap = cap
    cap.Dispose()

    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

    Dim X0 As Integer = 0
    Dim Y0 As Integer = 0
    Dim X1 As Integer = Width
    Dim Y1 As Integer = Height
    ' CInt rounds halves to even, so a width of 101 gives 50.
    Dim XM As Integer = CInt(0.5 * Width)
    Dim YM As Integer = CInt(0.5 * Height)

    ' For a width of 100 this runs from x = 6 to x = 94.
    e.Graphics.DrawLine(pn, X0 + m_LineCapSize, YM, X1 - m_LineCapSize, YM)
    e.Graphics.DrawLine(pn, XM, Y0 + m_LineCapSize, XM, Y1 - m_LineCapSize)

    pn.Dispose()

  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
  End Sub

  Private Sub GH_ArrowControl_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
    ' Repaints the whole control, because the arrow positions depend on its size.
    Me.Refresh()
  End Sub
End Class
End Namespace
