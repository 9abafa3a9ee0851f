Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' A small vector icon drawn on top of a capsule (e.g. the ghost shown on hidden objects),
  ''' scaled to whatever frame it is given.
  ''' </summary>
  Public NotInheritable Class GH_CapsuleElementIcon
    Private ReadOnly m_shape As Func(Of RectangleF, GraphicsPath)
    Private ReadOnly m_colour As Color

    Private Sub New(ByVal shape As Func(Of RectangleF, GraphicsPath), ByVal colour As Color)
      m_shape = shape
      m_colour = colour
    End Sub

    Private Shared m_ghost As GH_CapsuleElementIcon
    ''' <summary>A ghost: round head, straight sides and a wavy hem, with two eyes.</summary>
    Public Shared ReadOnly Property GhostIcon As GH_CapsuleElementIcon
      Get
        If m_ghost Is Nothing Then m_ghost = New GH_CapsuleElementIcon(AddressOf GhostShape, Color.White)
        Return m_ghost
      End Get
    End Property

    Private Shared Function GhostShape(ByVal frame As RectangleF) As GraphicsPath
      Dim x0 As Single = frame.Left + 0.2F * frame.Width
      Dim x1 As Single = frame.Left + 0.8F * frame.Width
      Dim w As Single = x1 - x0
      Dim top As Single = frame.Top + 0.1F * frame.Height
      Dim hem As Single = frame.Top + 0.9F * frame.Height
      Dim path As New GraphicsPath()
      path.AddArc(x0, top, w, w, 180, 180)
      path.AddLine(x1, top + 0.5F * w, x1, hem)
      ' Three waves back along the hem.
      Dim wave As Single = w / 6.0F
      For i As Integer = 0 To 2
        Dim xr As Single = x1 - 2 * i * wave
        path.AddLine(xr, hem, xr - wave, hem - wave)
        path.AddLine(xr - wave, hem - wave, xr - 2 * wave, hem)
      Next
      path.CloseFigure()
      Dim eye As Single = 0.12F * w
      Dim eyeY As Single = top + 0.4F * w
      path.AddEllipse(x0 + 0.3F * w - eye * 0.5F, eyeY, eye, eye * 1.5F)
      path.AddEllipse(x0 + 0.7F * w - eye * 0.5F, eyeY, eye, eye * 1.5F)
      Return path
    End Function

    ''' <summary>Draws the icon inside frame, coloured as match says.</summary>
    Public Sub RenderIcon(ByVal graphics As Graphics, ByVal frame As RectangleF, ByVal match As GH_IconMatch, ByVal style As GH_PaletteStyle)
      If frame.Width <= 0 OrElse frame.Height <= 0 Then Return
      Dim colour As Color = m_colour
      If match = GH_IconMatch.State AndAlso style IsNot Nothing Then colour = style.Edge
      Using path As GraphicsPath = m_shape(frame),
            fill As New SolidBrush(Color.FromArgb(80, colour)),
            edge As New Pen(colour, Math.Max(1.0F, frame.Width / 16.0F))
        graphics.FillPath(fill, path)
        graphics.DrawPath(edge, path)
      End Using
    End Sub
  End Class
End Namespace
