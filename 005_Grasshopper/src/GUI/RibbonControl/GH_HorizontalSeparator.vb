' Draws a horizontal etched line across the panel, inset 5 pixels on each side, either as a dark
' line over a light one or, in EtchedFading mode, through GH_GraphicsUtil.EtchFadingHorizontal.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI
Public Class GH_HorizontalSeparator
  Inherits GH_DoubleBufferedPanel

  Public Property DisplayMode As GH_SeparatorDisplay = GH_SeparatorDisplay.Etched

  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(BackColor)

    Dim pen_dark As Pen
    Dim pen_light As Pen

    Dim x0 As Integer = 5
    Dim x1 As Integer = Me.Width - 5

    Dim xa As Integer = x0 + 20
    Dim xb As Integer = x1 - 20
    If (xa > xb) Then
      xa = Convert.ToInt32(0.5 * (xa + xb))
      xb = xa
    End If

    Dim yd As Integer = Convert.ToInt32(Math.Floor(0.5 * Me.Height))
    Dim yl As Integer = yd + 1

    ' Heights of 2 to 7 use fixed rows, so a height of 4 puts the dark line at 1 instead of 2;
    ' larger heights such as 10 use the middle row 5, with the light line at 6.
    Select Case (Me.Height - 2)
      Case 0, 1
        yd = 0 : yl = 1
      Case 2, 3
        yd = 1 : yl = 2
      Case 4, 5
        yd = 2 : yl = 3
    End Select

    If DisplayMode = GH_SeparatorDisplay.EtchedFading Then
      GH_GraphicsUtil.EtchFadingHorizontal(e.Graphics, x0, x1, yd)
      Return
    End If

    pen_dark = New Pen(Color.FromArgb(80, Color.Black))
    pen_light = New Pen(Color.FromArgb(150, Color.White))

    e.Graphics.DrawLine(pen_dark, x0, yd, x1, yd)
    e.Graphics.DrawLine(pen_light, x0, yl, x1, yl)

    pen_dark.Dispose()
    pen_light.Dispose()
  End Sub

  ''' <summary>
  ''' Left empty so base painting is skipped; all drawing happens in OnPaintBackground.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

  End Sub
End Class
End Namespace
