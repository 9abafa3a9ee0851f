' Draws a horizontal and a vertical double-headed arrow crossing at the centre of the control, in
' ForeColor over BackColor. All drawing happens in OnPaintBackground, and OnPaint is empty so
' nothing paints over it. A size change forces a full repaint so the arrows stay centred and span
' the new bounds.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Xml.Serialization

Namespace Grasshopper.GUI
Public Class EH_ArrowControl
    Inherits UserControl

#Region " CTOR "

  Sub New()
    MyBase.New()

    'Required for Windows.Forms Class Composition Designer support
    Me.InitializeComponent()

  End Sub

#End Region

  ''' <summary>
  ''' Both shared values are fixed when the type initialises. The size is CInt(12 * 0.5) = 6, so
  ''' changing the scale later does not update the inset.
  ''' </summary>
  Protected Shared m_LineCapScale As Single = 0.5F
  Protected Shared m_LineCapSize As Integer = CInt(12 * m_LineCapScale)

  ''' <summary>
  ''' Builds a triangular arrowhead as a fill path, with its tip at (0,3*scale) along the line
  ''' direction. GDI+ scales custom caps by the pen width, so the 3-pixel pen makes the head three
  ''' times larger.
  ''' </summary>
  Protected Function ArrowLineCap() As CustomLineCap
    Dim gp_arrow As New GraphicsPath
    gp_arrow.AddLines(New PointF() {New PointF(0, 0), _
                                     New PointF(-2 * m_LineCapScale, 0), _
                                     New PointF(0, 3 * m_LineCapScale), _
                                     New PointF(2 * m_LineCapScale, 0), _
                                     New PointF(0, 0)})
    gp_arrow.CloseAllFigures()
    Dim lc As New CustomLineCap(Nothing, gp_arrow, LineCap.ArrowAnchor)
    lc.SetStrokeCaps(LineCap.Flat, LineCap.Flat)
    gp_arrow.Dispose()
    Return (lc)
  End Function

  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(Me.BackColor)

    Dim pen As New Pen(Me.ForeColor, 3.0F)
    pen.StartCap = LineCap.Custom : pen.EndCap = LineCap.Custom
    ' The same cap is assigned to both ends, which gives each line an arrowhead at each end.
    Using cap As CustomLineCap = ArrowLineCap()
      pen.CustomEndCap = cap
      pen.CustomStartCap = cap
    End Using

    e.Graphics.SmoothingMode = SmoothingMode.HighQuality

    Dim horizontal_x1 As Integer = 0
    Dim horizontal_x2 As Integer = Me.Width
    Dim vertical_y1 As Integer = 0
    Dim vertical_y2 As Integer = Me.Height

    Dim c_x As Integer = CInt(0.5 * Me.Width)
    Dim c_y As Integer = CInt(0.5 * Me.Height)

    ' Lines are inset by m_LineCapSize from each edge so the arrowheads stay inside the control.
    ' For example, a width of 100 gives a horizontal line from x=6 to x=94 at half height.
    e.Graphics.DrawLine(pen, horizontal_x1 + m_LineCapSize, c_y, horizontal_x2 - m_LineCapSize, c_y)
    e.Graphics.DrawLine(pen, c_x, vertical_y1 + m_LineCapSize, c_x, vertical_y2 - m_LineCapSize)

    pen.Dispose()
  End Sub
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub

  Private Sub EH_ArrowControl_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
    Me.Refresh()
  End Sub

End Class
End Namespace
