' Draws a vertical separator as a faded etched line on a double-buffered panel. All drawing
' happens in the background pass, and the empty OnPaint keeps any other painting from adding to
' it.
Namespace Grasshopper.GUI
  ''' <summary>
  ''' Represents a ribbon separator.
  ''' </summary>
  Public Class GH_VerticalSeparator
    Inherits GH_DoubleBufferedPanel

    Protected Overrides Sub OnPaintBackground(ByVal e As Windows.Forms.PaintEventArgs)
      Try

        'paint background
        e.Graphics.Clear(Me.BackColor)
        ' Panels narrower than 2 px or shorter than 3 px get only the cleared background.
        If Me.Width < 2 Then Return
        If Me.Height < 3 Then Return

        Dim x0 As Integer, x1 As Integer
        Dim y0 As Integer = 5
        Dim y1 As Integer = Me.Height - 5
        Dim z0 As Integer = y0 + 20
        Dim z1 As Integer = y1 - 20

        If (z0 > z1) Then
          z0 = System.Convert.ToInt32(0.5 * (z0 + z1))
          z1 = z0
        End If

        ' The line's column is x1. For widths 2 to 7 the Select Case pins it to 1, 2 or 3. For
        ' wider panels it is floor(width/2)+1, so a 20 px panel draws at column 11.
        x0 = System.Convert.ToInt32(Math.Floor(0.5 * Me.Width))
        x1 = x0 + 1

        Select Case Me.Width
          Case 2 To 3
            x0 = 0
            x1 = 1
          Case 4 To 5
            x0 = 1
            x1 = 2
          Case 6 To 7
            x0 = 2
            x1 = 3
        End Select

        ' The etch runs from 5 px below the top to 5 px above the bottom.
        GH_GraphicsUtil.EtchFadingVertical(e.Graphics, y0, y1, x1, 200, 50)

      Catch ex As Exception
      End Try
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As Windows.Forms.PaintEventArgs)
    End Sub
  End Class
End Namespace
