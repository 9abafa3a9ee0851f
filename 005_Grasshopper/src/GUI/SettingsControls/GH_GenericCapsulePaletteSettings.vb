' A settings control that edits the edge, fill and text colours of a palette style through three
' colour swatches, and previews a capsule drawn in those colours. Assigning Palette loads the
' palette's colours into the swatches and repaints. Each swatch change writes its colour back into
' the held palette, when there is one, and repaints both this control and the canvas.
Imports System.Drawing.Drawing2D

Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_GenericCapsulePaletteSettings

  Private Sub GH_GenericCapsulePaletteSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Repainting the whole control on resize and double buffering keep the preview from flickering
    ' while it is redrawn.
    Me.SetStyle(ControlStyles.ResizeRedraw, True)
    Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
    Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
  End Sub

  Private Sub GH_GenericCapsulePaletteSettings_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    e.Graphics.Clear(Me.BackColor)
    Try

      e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText

      Dim rectCap As Rectangle = Me.ClientRectangle
      ' If UiAdjust returns its argument unchanged, a 400x40 client area shrinks to X=65, Y=6,
      ' 270x28. Width is then capped at 120 and X moves to 95.
      rectCap.Inflate(UiAdjust(-65), UiAdjust(-6))
      rectCap.Width = Math.Min(rectCap.Width, UiAdjust(120))
      rectCap.X += UiAdjust(30)

      Dim capTitle As GH_Capsule = GH_Capsule.CreateTextCapsule(rectCap, rectCap, GH_Palette.Transparent, Me.Text)
      ' Both grips sit at the vertical middle of the capsule, for example 6 + 0.5*28 = 20.
      capTitle.AddInputGrip((rectCap.Y + (0.5F * rectCap.Height)))
      capTitle.AddOutputGrip((rectCap.Y + (0.5F * rectCap.Height)))
      ' The preview is built from the swatch colours rather than from m_palette, so it still shows
      ' something while no palette is assigned.
      Dim palTest As GH_PaletteStyle = New GH_PaletteStyle(swatchFill.Colour, swatchEdge.Colour, swatchText.Colour)
      capTitle.Font = GH_FontServer.Large
      capTitle.Render(e.Graphics, palTest)
      ' A new capsule is made on every paint, so it is disposed here.
      capTitle.Dispose()

      ' Alpha 100 draws the labels as a faded version of ForeColor.
      Dim bTx As SolidBrush = New SolidBrush(Drawing.Color.FromArgb(100, Me.ForeColor))
      e.Graphics.DrawString("Edge", Me.Font, bTx, New Rectangle(swatchEdge.Right + 2, swatchEdge.Top, 200, swatchEdge.Height), GH_TextRenderingConstants.NearCenter)
      e.Graphics.DrawString("Fill", Me.Font, bTx, New Rectangle(swatchFill.Right + 2, swatchFill.Top, 200, swatchFill.Height), GH_TextRenderingConstants.NearCenter)
      e.Graphics.DrawString("Text", Me.Font, bTx, New Rectangle(swatchText.Right + 2, swatchText.Top, 200, swatchText.Height), GH_TextRenderingConstants.NearCenter)
      bTx.Dispose()

    Catch ex As Exception
      'Do nothing
    End Try

  End Sub

  ''' <summary>
  ''' The palette is held by reference, so swatch edits change the caller's palette object directly.
  ''' </summary>
  Dim m_palette As GH_PaletteStyle
  Public Property Palette() As GH_PaletteStyle
    Get
      Return m_palette
    End Get
    Set(ByVal value As GH_PaletteStyle)
      m_palette = value
      swatchEdge.Colour = m_palette.Edge
      swatchFill.Colour = m_palette.Fill
      swatchText.Colour = m_palette.Text
      Me.Invalidate()
    End Set
  End Property

  Private Sub swatchEdge_ColourChanged(ByVal sender As System.Object, ByVal e As Grasshopper.GUI.GH_ColourSwatchEventArgs) Handles swatchEdge.ColourChanged
    If (m_palette IsNot Nothing) Then m_palette.Edge = e.Colour
    Me.Invalidate()
    ' The canvas is repainted so the edited colour shows there too.
    Instances.InvalidateCanvas()
  End Sub

  Private Sub swatchFill_ColourChanged(ByVal sender As System.Object, ByVal e As Grasshopper.GUI.GH_ColourSwatchEventArgs) Handles swatchFill.ColourChanged
    If (m_palette IsNot Nothing) Then m_palette.Fill = e.Colour
    Me.Invalidate()
    Instances.InvalidateCanvas()
  End Sub

  Private Sub swatchText_ColourChanged(ByVal sender As System.Object, ByVal e As Grasshopper.GUI.GH_ColourSwatchEventArgs) Handles swatchText.ColourChanged
    If (m_palette IsNot Nothing) Then m_palette.Text = e.Colour
    Me.Invalidate()
    Instances.InvalidateCanvas()
  End Sub

End Class
End Namespace
