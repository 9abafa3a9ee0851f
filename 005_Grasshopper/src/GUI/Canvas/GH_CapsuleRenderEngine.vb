Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' Draws the layers of a capsule (grips, background, highlight, outline, icon, text) and holds
  ''' the shared shape and style helpers that attributes use to draw in the capsule look.
  ''' </summary>
  Public Class GH_CapsuleRenderEngine
    ''' <summary>
    ''' The capsule whose Box, outline and highlight shapes, grips and text fields every instance
    ''' method below reads. The shared methods never touch it.
    ''' </summary>
    Private ReadOnly m_capsule As GH_Capsule

    Public Sub New(ByVal capsule As GH_Capsule)
      m_capsule = capsule
    End Sub

#Region " Styles "
    ''' <summary>The palette an object is drawn in, from its runtime message level.</summary>
    Public Shared Function GetImpliedPalette(ByVal obj As IGH_ActiveObject) As GH_Palette
      Return GH_Skin.DefaultPalette(obj)
    End Function

    ''' <summary>The skin style for a palette in the given state. Locked wins over hidden.</summary>
    Public Shared Function GetImpliedStyle(ByVal palette As GH_Palette, ByVal selected As Boolean, ByVal locked As Boolean, ByVal hidden As Boolean) As GH_PaletteStyle
      ' Locked is tested first, so a locked object gets a locked style whatever its palette or
      ' hidden flag. For example, locked, hidden and selected gives palette_locked_selected.
      If locked Then
        Return If(selected, GH_Skin.palette_locked_selected, GH_Skin.palette_locked_standard)
      End If
      ' Only the Normal palette is swapped for Hidden. A hidden object already in another palette
      ' keeps that palette.
      If hidden AndAlso palette = GH_Palette.Normal Then palette = GH_Palette.Hidden
      Return GH_Skin.GetPalette(palette, selected)
    End Function

    Public Shared Function GetImpliedStyle(ByVal palette As GH_Palette, ByVal attributes As IGH_Attributes) As GH_PaletteStyle
      ' The owner may implement neither interface. In that case AndAlso skips the dereference, and
      ' locked or hidden counts as False.
      Dim owner As IGH_DocumentObject = attributes.DocObject
      Dim active As IGH_ActiveObject = TryCast(owner, IGH_ActiveObject)
      Dim preview As IGH_PreviewObject = TryCast(owner, IGH_PreviewObject)
      Return GetImpliedStyle(palette, attributes.Selected, active IsNot Nothing AndAlso active.Locked, preview IsNot Nothing AndAlso preview.Hidden)
    End Function

    ''' <summary>
    ''' Same result as the four-argument GetImpliedStyle, which it calls unchanged.
    ''' </summary>
    Public Shared Function GetPaletteStyle(ByVal palette As GH_Palette, ByVal selected As Boolean, ByVal locked As Boolean, ByVal hidden As Boolean) As GH_PaletteStyle
      Return GetImpliedStyle(palette, selected, locked, hidden)
    End Function
#End Region

#Region " Shapes "
    Public Shared Function CreateRoundedRectangle(ByVal rec As RectangleF, ByVal radius As Single) As GraphicsPath
      ' All four corners get one radius, and neither side is jagged.
      Return CreateJaggedRectangle(rec, radius, radius, radius, radius, False, False)
    End Function

    ''' <summary>
    ''' A rectangle with corner radii in clockwise order from the top left. A jagged side is drawn
    ''' as a zigzag instead of a straight edge.
    ''' </summary>
    Public Shared Function CreateJaggedRectangle(ByVal rec As RectangleF, ByVal r0 As Single, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal jaggedLeft As Boolean, ByVal jaggedRight As Boolean) As GraphicsPath
      Dim path As New GraphicsPath()
      ' Radii are clamped to 0 to half the shorter side, so opposite arcs can meet but never
      ' overlap. For example, on a 40 by 20 rectangle a radius of 15 becomes 10.
      Dim limit As Single = 0.5F * Math.Min(rec.Width, rec.Height)
      r0 = Math.Max(0.0F, Math.Min(r0, limit))
      r1 = Math.Max(0.0F, Math.Min(r1, limit))
      r2 = Math.Max(0.0F, Math.Min(r2, limit))
      r3 = Math.Max(0.0F, Math.Min(r3, limit))
      ' A jagged side forces its two corners square, so the zigzag runs the full height from
      ' corner point to corner point.
      If jaggedLeft Then r0 = 0 : r3 = 0
      If jaggedRight Then r1 = 0 : r2 = 0

      ' The outline is traced clockwise from the top left. Each arc or line starts where the
      ' previous one ended, and arcs are skipped when their radius is 0.
      If r0 > 0 Then path.AddArc(rec.Left, rec.Top, 2 * r0, 2 * r0, 180, 90)
      path.AddLine(rec.Left + r0, rec.Top, rec.Right - r1, rec.Top)
      If r1 > 0 Then path.AddArc(rec.Right - 2 * r1, rec.Top, 2 * r1, 2 * r1, 270, 90)
      If jaggedRight Then
        ' The right side runs downward with side 1, so its odd points step 2 units left, into the
        ' shape. The left side runs upward with side -1, so its points step right, also inward.
        AddZigZag(path, New PointF(rec.Right, rec.Top), New PointF(rec.Right, rec.Bottom), 1)
      Else
        path.AddLine(rec.Right, rec.Top + r1, rec.Right, rec.Bottom - r2)
      End If
      If r2 > 0 Then path.AddArc(rec.Right - 2 * r2, rec.Bottom - 2 * r2, 2 * r2, 2 * r2, 0, 90)
      path.AddLine(rec.Right - r2, rec.Bottom, rec.Left + r3, rec.Bottom)
      If r3 > 0 Then path.AddArc(rec.Left, rec.Bottom - 2 * r3, 2 * r3, 2 * r3, 90, 90)
      If jaggedLeft Then
        AddZigZag(path, New PointF(rec.Left, rec.Bottom), New PointF(rec.Left, rec.Top), -1)
      Else
        path.AddLine(rec.Left, rec.Bottom - r3, rec.Left, rec.Top + r0)
      End If
      ' Closes the figure back to the start of the top edge, or to the end of the top-left arc
      ' when there is one.
      path.CloseFigure()
      Return path
    End Function

    Private Shared Sub AddZigZag(ByVal path As GraphicsPath, ByVal a As PointF, ByVal b As PointF, ByVal side As Integer)
      Dim length As Single = Math.Abs(b.Y - a.Y)
      ' The number of segments is roughly one per 6 units of length, but at least 2. For example,
      ' a 30-unit side gives 5 segments of 6 units. A zero-length side still gives 2 segments of
      ' zero height.
      Dim count As Integer = Math.Max(2, CInt(Math.Round(length / 6.0F)))
      Dim dy As Single = (b.Y - a.Y) / count
      Dim pts As New List(Of PointF)
      pts.Add(a)
      For i As Integer = 1 To count - 1
        ' Odd-numbered points are pushed 2 units sideways and even ones stay on the edge line. The
        ' end points a and b always lie exactly on the rectangle's corners.
        Dim x As Single = a.X + If(i Mod 2 = 1, -2.0F * side, 0.0F)
        pts.Add(New PointF(x, a.Y + i * dy))
      Next
      pts.Add(b)
      path.AddLines(pts.ToArray())
    End Sub

    ''' <summary>The shape of the highlight band along the top of a capsule.</summary>
    Public Shared Function CreateHighlightBar(ByVal rec As RectangleF, ByVal r0 As Single, ByVal r1 As Single, ByVal highlight As Integer, ByVal jaggedLeft As Boolean, ByVal jaggedRight As Boolean) As GraphicsPath
      ' A highlight of 0 or less means no bar, and RenderHighlight treats Nothing as nothing to
      ' draw.
      If highlight <= 0 Then Return Nothing
      ' The bar is inset 1 unit inside the outline and its height is capped at the inner height.
      ' For example, a 100 by 20 rect with highlight 30 gives a 98 by 18 bar.
      Dim bar As New RectangleF(rec.X + 1, rec.Y + 1, rec.Width - 2, Math.Min(highlight, rec.Height - 2))
      If bar.Width <= 0 OrElse bar.Height <= 0 Then Return Nothing
      ' The top radii shrink by 1 to follow the 1-unit inset, and the bottom corners stay square.
      ' The radii are clamped again against the smaller bar.
      Return CreateJaggedRectangle(bar, Math.Max(0, r0 - 1), Math.Max(0, r1 - 1), 0, 0, jaggedLeft, jaggedRight)
    End Function
#End Region

#Region " Grips "
    ''' <summary>
    ''' Input and output grips currently share one look through RenderGrip.
    ''' </summary>
    Public Shared Sub RenderInputGrip(ByVal graphics As Graphics, ByVal zoom As Single, ByVal location As PointF, ByVal visible As Boolean)
      RenderGrip(graphics, zoom, location, visible)
    End Sub

    Public Shared Sub RenderOutputGrip(ByVal graphics As Graphics, ByVal zoom As Single, ByVal location As PointF, ByVal visible As Boolean)
      RenderGrip(graphics, zoom, location, visible)
    End Sub

    Private Shared Sub RenderGrip(ByVal graphics As Graphics, ByVal zoom As Single, ByVal location As PointF, ByVal visible As Boolean)
      If Not visible Then Return
      ' Grips fade out when zoomed far out.
      If zoom < 0.5F Then Return
      ' A radius of 4 gives an 8 by 8 white circle with a 1-unit black edge, centred on the grip
      ' location.
      Dim r As Single = 4.0F
      Dim rec As New RectangleF(location.X - r, location.Y - r, 2 * r, 2 * r)
      graphics.FillEllipse(Brushes.White, rec)
      Using edge As New Pen(Color.Black, 1.0F)
        graphics.DrawEllipse(edge, rec)
      End Using
    End Sub

    Public Sub RenderGrips(ByVal G As Graphics)
      ' Elements(0) is the matrix's first entry, which equals the horizontal scale when the
      ' transform has no rotation or skew.
      Dim zoom As Single = G.Transform.Elements(0)
      For Each p As Point In m_capsule.m_grips_in
        RenderInputGrip(G, zoom, p, True)
      Next
      For Each p As Point In m_capsule.m_grips_out
        RenderOutputGrip(G, zoom, p, True)
      Next
    End Sub

    ''' <summary>Grips for translucent capsules: outlines only, so the fill behind stays visible.</summary>
    Public Sub RenderGrips_Alternative(ByVal G As Graphics)
      Using edge As New Pen(Color.FromArgb(150, Color.Black), 1.0F)
        ' Input and output grips are drawn alike as unfilled 6 by 6 circles in 150-alpha black.
        For Each p As Point In m_capsule.m_grips_in.Concat(m_capsule.m_grips_out)
          G.DrawEllipse(edge, p.X - 3, p.Y - 3, 6, 6)
        Next
      End Using
    End Sub
#End Region

#Region " Layers "
    Public Sub RenderBackground(ByVal G As Graphics, ByVal zoom As Single, ByVal style As GH_PaletteStyle)
      Dim shape As GraphicsPath = m_capsule.OutlineShape
      ' With no outline shape nothing is drawn. The other layer methods follow the same rule.
      If shape Is Nothing Then Return
      ' The style builds the brush from the capsule box and zoom. Using disposes it right after
      ' the fill.
      Using brush As Brush = style.CreateBrush(m_capsule.Box, zoom)
        G.FillPath(brush, shape)
      End Using
    End Sub

    Public Sub RenderBackground_Alternative(ByVal G As Graphics, ByVal colour As Color, ByVal gradient As Boolean)
      Dim shape As GraphicsPath = m_capsule.OutlineShape
      If shape Is Nothing Then Return
      If gradient Then
        ' With a gradient, a palette style is built from the single colour and its brush is made
        ' at a fixed zoom of 1.
        Using brush As Brush = New GH_PaletteStyle(colour).CreateBrush(m_capsule.Box, 1.0F)
          G.FillPath(brush, shape)
        End Using
      Else
        Using brush As New SolidBrush(colour)
          G.FillPath(brush, shape)
        End Using
      End If
    End Sub

    Public Sub RenderHighlight(ByVal G As Graphics)
      Dim shape As GraphicsPath = m_capsule.HighlightShape
      If shape Is Nothing Then Return
      Dim rec As RectangleF = shape.GetBounds()
      If rec.Height <= 0 Then Return
      ' The brush span reaches 1 unit past the bar at top and bottom. The fade runs from 120-alpha
      ' white just above the bar to fully transparent just below it.
      Using brush As New LinearGradientBrush(New RectangleF(rec.X, rec.Y - 1, rec.Width, rec.Height + 2), Color.FromArgb(120, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        G.FillPath(brush, shape)
      End Using
    End Sub

    Public Sub RenderOutlines(ByVal G As Graphics, ByVal zoom As Single, ByVal style As GH_PaletteStyle)
      Dim shape As GraphicsPath = m_capsule.OutlineShape
      If shape Is Nothing Then Return
      ' The edge colour comes from the style, and the pen width is always 1.
      Using edge As New Pen(style.Edge, 1.0F)
        G.DrawPath(edge, shape)
      End Using
    End Sub

    Public Sub RenderIcon(ByVal G As Graphics, ByVal icon As Image, ByVal dx As Integer, ByVal dy As Integer)
      ' Centres the icon on the capsule's own Box.
      RenderIcon(G, icon, m_capsule.Box, dx, dy)
    End Sub

    ''' <summary>Draws the icon centred in box, shifted by dx and dy.</summary>
    Public Sub RenderIcon(ByVal G As Graphics, ByVal icon As Image, ByVal box As RectangleF, ByVal dx As Integer, ByVal dy As Integer)
      If icon Is Nothing Then Return
      ' Centring example: a box at X 10 that is 24 wide, with a 16-wide icon, gives x = 14 + dx.
      ' CInt then rounds to a whole pixel, with ties to even, and the image is drawn at its own
      ' size.
      Dim x As Single = box.X + 0.5F * (box.Width - icon.Width) + dx
      Dim y As Single = box.Y + 0.5F * (box.Height - icon.Height) + dy
      G.DrawImage(icon, New RectangleF(CInt(x), CInt(y), icon.Width, icon.Height))
    End Sub

    Public Sub RenderIcon(ByVal G As Graphics, ByVal icon As Image, ByVal interpolation As InterpolationMode, ByVal alpha As Single, ByVal dx As Integer, ByVal dy As Integer)
      If icon Is Nothing Then Return
      Dim box As Rectangle = m_capsule.Box
      ' Here the centre is rounded first and dx and dy are added afterwards, so the offsets stay
      ' exact whole pixels.
      Dim x As Integer = CInt(box.X + 0.5F * (box.Width - icon.Width)) + dx
      Dim y As Integer = CInt(box.Y + 0.5F * (box.Height - icon.Height)) + dy
      ' The previous interpolation mode is saved and put back after drawing, so later drawing on G
      ' is unaffected.
      Dim old As InterpolationMode = G.InterpolationMode
      G.InterpolationMode = interpolation
      Using attributes As New Imaging.ImageAttributes()
        attributes.SetColorMatrix(GH_GraphicsUtil.TransparencyMatrix(CDbl(alpha)))
        G.DrawImage(icon, New Rectangle(x, y, icon.Width, icon.Height), 0, 0, icon.Width, icon.Height, GraphicsUnit.Pixel, attributes)
      End Using
      G.InterpolationMode = old
    End Sub

    Public Sub RenderText(ByVal G As Graphics, ByVal colour As Color)
      ' Without text or a font there is nothing to draw.
      If m_capsule.m_text Is Nothing OrElse m_capsule.m_font Is Nothing Then Return
      Dim box As RectangleF = m_capsule.m_boxText
      Using brush As New SolidBrush(colour), format As New StringFormat()
        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center
        format.Trimming = StringTrimming.EllipsisCharacter
        ' For vertical text the origin moves to the text box centre and turns -90 degrees, and the
        ' layout rectangle swaps width and height. For example, a 20 by 80 box gives an 80 by 20
        ' layout at (-40, -10). Restore undoes the transform.
        If m_capsule.m_orientation = GH_Orientation.vertical_center Then
          Dim state As Drawing2D.GraphicsState = G.Save()
          G.TranslateTransform(box.X + 0.5F * box.Width, box.Y + 0.5F * box.Height)
          G.RotateTransform(-90)
          G.DrawString(m_capsule.m_text, m_capsule.m_font, brush, New RectangleF(-0.5F * box.Height, -0.5F * box.Width, box.Height, box.Width), format)
          G.Restore(state)
        Else
          G.DrawString(m_capsule.m_text, m_capsule.m_font, brush, box, format)
        End If
      End Using
    End Sub

    ''' <summary>Draws a message in a small band below the capsule and returns that band.</summary>
    Public Function RenderMessage(ByVal G As Graphics, ByVal message As String, ByVal style As GH_PaletteStyle) As Rectangle
      ' A null or empty message draws nothing and returns Rectangle.Empty.
      If String.IsNullOrEmpty(message) Then Return Rectangle.Empty
      Dim box As Rectangle = m_capsule.Box
      Dim font As Font = GH_FontServer.StandardAdjusted
      Dim size As SizeF = G.MeasureString(message, font)
      ' The band is centred under the box with 2 units of padding on each side, 2 extra in height,
      ' and its top on box.Bottom. For example, a box at X 0 that is 100 wide, with 40 by 12 text,
      ' gives a band at X 28 that is 44 by 14.
      Dim band As New RectangleF(box.X + 0.5F * (box.Width - size.Width) - 2, box.Bottom, size.Width + 4, size.Height + 2)
      ' Only the bottom corners (r2, r3) are rounded, so the band's top sits square against the
      ' capsule.
      Using path As GraphicsPath = CreateJaggedRectangle(band, 0, 0, 3, 3, False, False), fill As New SolidBrush(style.Fill), edge As New Pen(style.Edge), text As New SolidBrush(style.Text)
        G.FillPath(fill, path)
        G.DrawPath(edge, path)
        G.DrawString(message, font, text, band.X + 2, band.Y + 1)
      End Using
      ' Ceiling rounds outward, so the returned rectangle covers the whole fractional band.
      Return Rectangle.Ceiling(band)
    End Function

    ''' <summary>Draws count dots in the middle of the left and right edges.</summary>
    Public Sub RenderBoundaryDots(ByVal G As Graphics, ByVal count As Integer, ByVal style As GH_PaletteStyle)
      Dim box As Rectangle = m_capsule.Box
      ' The dots are spaced 6 units apart and centred on the box's vertical middle. For example,
      ' count 3 with the centre at 50 gives 44, 50 and 56. A count of 0 or less draws nothing.
      Dim y0 As Single = box.Y + 0.5F * box.Height - 3.0F * (count - 1)
      Using brush As New SolidBrush(style.Edge)
        For i As Integer = 0 To count - 1
          Dim y As Single = y0 + 6.0F * i
          ' Each dot is 2 by 2 and centred on y. The left dot sits 2 units inside the left edge,
          ' and the right dot spans 4 to 2 units inside the right edge.
          G.FillEllipse(brush, box.Left + 2, y - 1, 2, 2)
          G.FillEllipse(brush, box.Right - 4, y - 1, 2, 2)
        Next
      End Using
    End Sub

    ''' <summary>Draws a flat rounded button with centred text.</summary>
    Public Shared Sub RenderButton(ByVal G As Graphics, ByVal box As RectangleF, ByVal text As String, ByVal font As Font, ByVal textColour As Color, ByVal fillColour As Color, ByVal edgeColour As Color, ByVal radius As Single, ByVal edgeWidth As Single)
      ' CreateRoundedRectangle clamps radius to half the box's shorter side. Every brush, pen,
      ' format and path is disposed when the block ends.
      Using path As GraphicsPath = CreateRoundedRectangle(box, radius), fill As New SolidBrush(fillColour), edge As New Pen(edgeColour, edgeWidth), brush As New SolidBrush(textColour), format As New StringFormat()
        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center
        G.FillPath(fill, path)
        G.DrawPath(edge, path)
        G.DrawString(text, font, brush, box, format)
      End Using
    End Sub
#End Region
  End Class
End Namespace
