' Sizes and paints the Path Mapper on the canvas. Its height follows the number of pairs: Layout
' sets the bounds, PrepareForRender builds and caches a capsule coloured by the owner's runtime
' message level, and ExpireLayout disposes that capsule so the next paint rebuilds it with the new
' bounds and state. Render draws the incoming wires, the capsule, a translucent interior, and then
' either a warning icon when there are no pairs or one row per pair. Each row shows a source box,
' an arrow and a target box, and rows appear only when zoom exceeds 0.5. A left double-click
' inside the object opens the owner's editor.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special

  Public Class GH_PathMapperAttributes
    Inherits GH_ResizableAttributes(Of GH_PathMapper)

    ''' <summary>
    ''' Cached capsule, created lazily in PrepareForRender and released in ExpireLayout.
    ''' </summary>
    Private _capsule As GH_Capsule

    ''' <summary>
    ''' Loaded once and shared by every instance, so the icon is not decoded on every paint.
    ''' </summary>
    Private Shared ReadOnly _warnIcon As Bitmap = My.Resources.Res_SignalIcons.Warning_24x24

    Public Sub New(ByVal owner As GH_PathMapper)
      MyBase.New(owner)
      ' The starting size is 125 by 40. Layout later keeps the width and recomputes the height.
      MyBase.Bounds = New Rectangle(0, 0, 125, 40)
    End Sub

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left) Then
        If (Me.Bounds.Contains(e.CanvasLocation)) Then
          Me.Owner.DisplayLexerEditor()
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(100, 40)
      End Get
    End Property

    ''' <summary>
    ''' Only the left and right 6 px edges resize the object. Height is never dragged, because
    ''' Layout derives it from the pair count.
    ''' </summary>
    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(6, 0, 6, 0)
      End Get
    End Property

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
      If (Not _capsule Is Nothing) Then
        _capsule.Dispose()
        _capsule = Nothing
      End If
    End Sub

    Protected Overrides Sub Layout()
      ' Rows take 22 px each, plus 12 px of insets and 6 px of margin. For example, 3 pairs give
      ' 84 px, while 0 pairs give 18 px and are raised to the 40 px minimum.
      Dim height As Integer = Me.Owner.Lexers.Count * 22 + 12 + 6
      If (height < Me.MinimumSize.Height) Then height = Me.MinimumSize.Height

      ' Anchored at the pivot. The width keeps whatever the user resized it to.
      MyBase.Bounds = New RectangleF(Me.Pivot, New Size(CInt(Me.Bounds.Width), height))
    End Sub

    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)

      If (_capsule Is Nothing) Then
        ' Hidden is used unless the owner has a warning or an error. Because this runs only when
        ' no capsule is cached, a change in message level shows only after the layout expires.
        Dim palette As GH_Palette = Grasshopper.GUI.Canvas.GH_Palette.Hidden
        Select Case Me.Owner.RuntimeMessageLevel

          Case GH_RuntimeMessageLevel.Warning
            palette = GH_Palette.Warning

          Case GH_RuntimeMessageLevel.Error
            palette = GH_Palette.Error
        End Select

        _capsule = GH_Capsule.CreateCapsule(MyBase.Bounds, palette, 5, 20)
        _capsule.AddInputGrip(InputGrip.Y)
        _capsule.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If (channel = GH_CanvasChannel.Wires) Then
        MyBase.RenderIncomingWires(canvas.Painter, Me.Owner.Sources, Me.Owner.WireDisplay)
      End If

      If (channel = GH_CanvasChannel.Objects) Then
        ' Skips all body drawing when the bounds, padded by 10, are outside the viewport.
        If (canvas.Viewport.IsVisible(Me.Bounds, 10.0F)) Then
          _capsule.Render(graphics, Me.Selected, Me.Owner.Locked, True)

          Dim interior As Rectangle = GH_Convert.ToRectangle(MyBase.Bounds)
          ' The interior sits 6 px inside the bounds on every side, which matches the 12 px of
          ' insets counted in Layout.
          interior.Inflate(-6, -6)

          Dim brush As SolidBrush = New SolidBrush(Color.FromArgb(50, Color.White))
          graphics.FillRectangle(brush, interior)
          brush.Dispose()

          If (Me.Owner.Lexers.Count = 0) Then
            graphics.SetClip(interior)

            Dim mid_x As Integer = CInt((Me.Bounds.X + (0.5 * Me.Bounds.Width)))
            Dim mid_y As Integer = CInt((Me.Bounds.Y + (0.5 * Me.Bounds.Height)))

            ' A 24 px square centred on the object, clipped to the interior so a small interior
            ' never draws the icon past its edge.
            Dim rec As Rectangle = Rectangle.FromLTRB(mid_x - 12, mid_y - 12, mid_x + 12, mid_y + 12)
            rec = Rectangle.Intersect(rec, interior)
            GH_GraphicsUtil.RenderIcon(graphics, rec, _warnIcon)
            graphics.ResetClip()
          ElseIf (canvas.Viewport.Zoom > 0.5F) Then

            canvas.SetSmartTextRenderingHint()

            Dim base_col As Color = GH_GraphicsUtil.FadeColour(0.5, 0.8, canvas.Viewport.Zoom, Color.Black)
            Dim font_brush As SolidBrush = New SolidBrush(base_col)
            ' The box background uses the same zoom-derived alpha as the text, so both fade
            ' together.
            Dim back_brush As SolidBrush = New SolidBrush(Color.FromArgb(CInt(base_col.A), Color.White))
            Dim edge_pen As Pen = New Pen(base_col)

            graphics.SetClip(interior)
            Dim sinterior As Rectangle = interior
            sinterior.Inflate(-4, -4)

            ' middle_x is roughly the horizontal middle of the interior. It caps the source box when
            ' a row is too narrow.
            Dim middle_x As Integer = interior.X + (sinterior.Width \ 2)
            Dim row_y As Integer = sinterior.Y

            For Each lexer As Data.GH_LexerCombo In Me.Owner.Lexers
              Dim s_sz As SizeF = GH_FontServer.MeasureString(lexer.Source.Mask, GH_FontServer.ConsoleSmallAdjusted)
              Dim t_sz As SizeF = GH_FontServer.MeasureString(lexer.Target.Mask, GH_FontServer.ConsoleSmallAdjusted)

              ' Each box is 4 px wider than its measured text.
              Dim s_wu As Integer = Convert.ToInt32((s_sz.Width + 4.0F))
              Dim t_wu As Integer = Convert.ToInt32((t_sz.Width + 4.0F))

              ' Source boxes align to the left inner edge and target boxes to the right.
              Dim sr As Rectangle = New Rectangle(sinterior.X, row_y, s_wu, 20)
              Dim tr As Rectangle = New Rectangle(sinterior.Right - t_wu, row_y, t_wu, 20)

              ' When the two boxes plus a 10 px gap don't fit, the source box ends at the smaller
              ' of its own right edge and middle_x - 5, but not before tr.Left - 10, and the
              ' target box starts 10 px after it. For example, with sinterior from x 10 to 110,
              ' interior.X 6, box widths 70 and 60: middle_x is 56, the source box ends at max(40,
              ' min(80, 51)) = 51, and the target box spans 61 to 110.
              If ((sr.Width + tr.Width + 10) > sinterior.Width) Then
                Dim t1 As Integer = Math.Min(sr.Right, middle_x - 5)
                sr = Rectangle.FromLTRB(sr.X, sr.Y, Math.Max(tr.Left - 10, t1), sr.Bottom)
                tr = Rectangle.FromLTRB(sr.Right + 10, tr.Y, tr.Right, tr.Bottom)
              End If

              ' The arrow fills the horizontal gap between the two boxes, at the row's vertical
              ' centre.
              Me.DrawMappingArrow(graphics, canvas.Viewport.Zoom, sr, tr)

              graphics.FillRectangle(back_brush, sr)
              graphics.FillRectangle(back_brush, tr)
              graphics.DrawRectangle(edge_pen, sr)
              graphics.DrawRectangle(edge_pen, tr)

              graphics.DrawString(lexer.Source.Mask, GH_FontServer.ConsoleSmallAdjusted, font_brush, sr, GH_TextRenderingConstants.CenterCenter)
              graphics.DrawString(lexer.Target.Mask, GH_FontServer.ConsoleSmallAdjusted, font_brush, tr, GH_TextRenderingConstants.CenterCenter)

              ' Each 20 px box plus a 2 px gap gives the 22 px per pair that Layout reserves.
              row_y = row_y + 22
            Next

            graphics.ResetClip()

            font_brush.Dispose()
            back_brush.Dispose()
            edge_pen.Dispose()

          End If

          ' Shadow and outline are drawn in both branches, over the interior.
          GH_GraphicsUtil.ShadowRectangle(graphics, interior, 10, 50)
          graphics.DrawRectangle(Pens.Black, interior)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Draws three stacked one-pixel lines from A's right edge to B's left edge, dark above and
    ''' light below. Their alphas are blended from 0 up to 35, 100 and 150 with zoom. The operator
    ''' icon is centred on the midpoint, and it is loaded from resources on each call and disposed
    ''' after drawing.
    ''' </summary>
    Private Sub DrawMappingArrow(ByVal graphics As Graphics, ByVal zoom As Single, ByVal A As Rectangle, ByVal B As Rectangle)

      Dim arrow_one As Pen = New Pen(Color.FromArgb(GH_GraphicsUtil.BlendInteger(0.5, 0.8, 0, 35, zoom), Color.Black))
      Dim arrow_two As Pen = New Pen(Color.FromArgb(GH_GraphicsUtil.BlendInteger(0.5, 0.8, 0, 100, zoom), Color.Black))
      Dim arrow_fil As Pen = New Pen(Color.FromArgb(GH_GraphicsUtil.BlendInteger(0.5, 0.8, 0, 150, zoom), Color.White))

      Dim x0 As Integer = A.Right
      Dim x1 As Integer = B.Left
      Dim y As Integer = A.Top + A.Height \ 2

      graphics.DrawLine(arrow_two, x0, y - 1, x1, y - 1)
      graphics.DrawLine(arrow_one, x0, y, x1, y)
      graphics.DrawLine(arrow_fil, x0, y + 1, x1, y + 1)

      arrow_one.Dispose()
      arrow_two.Dispose()
      arrow_fil.Dispose()

      Dim mid_x As Integer = ((x0 + x1) \ 2)
      Dim icon As Bitmap = My.Resources.Res_GUI.Mapping_Operator_14x15
      graphics.DrawImage(icon, mid_x - (icon.Width \ 2), y - (icon.Height \ 2), icon.Width, icon.Height)
      icon.Dispose()
    End Sub

  End Class

End Namespace
