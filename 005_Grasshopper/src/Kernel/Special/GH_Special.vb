' Holds the data for a colour legend of named entries and draws it two ways: as a GDI+ picture
' inside a screen rectangle, and as Rhino viewport geometry (edge lines, false-colour meshes and
' 3D text) inside a 3D rectangle. Both paths first trim the name and colour lists to the same
' length, then dispatch on the legend type to a discrete layout (one solid block per entry) or a
' smooth layout (gradients between entry centres), either vertical or horizontal. The 3D geometry
' is built lazily by EnsureLayout and reused until ClearCachedGeometry is called, so callers that
' change names, colours, type or Bounds3D must clear the cache themselves. A small structure also
' holds markup width, colour and dash pattern, with a reset to defaults.
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.Display

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' GH_LegendData represents the data model of a legend preview.
  ''' </summary>
  Public Class GH_LegendData
    Implements IGH_PreviewData

    ''' <summary>
    ''' Both Render and EnsureLayout have no branch for None, so a legend of this type draws nothing
    ''' on screen and builds empty 3D lists.
    ''' </summary>
    Private m_type As GH_LegendType = GH_LegendType.None

    ''' <summary>
    ''' Parallel lists: name i is paired with colour i. BalanceLegend trims the longer list before
    ''' any drawing.
    ''' </summary>
    Private m_tag As New List(Of String)
    Private m_col As New List(Of Color)

    ''' <summary>
    ''' Screen drawing uses m_bounds2d and 3D drawing uses m_bounds3d; the two are independent and
    ''' neither is derived from the other.
    ''' </summary>
    Private m_bounds3d As Rectangle3d
    Private m_bounds2d As Rectangle

    ''' <summary>
    ''' Cached viewport geometry. A null m_3dEdges is the signal EnsureLayout uses to rebuild all
    ''' four lists.
    ''' </summary>
    Private m_3dEdges As List(Of Line)
    Private m_3dMeshes As List(Of Mesh)
    ''' <summary>
    ''' Kept index-parallel with m_3dTagStrings: an entry is added to both lists or to neither.
    ''' </summary>
    Private m_3dTagColours As List(Of Color)
    Private m_3dTagStrings As List(Of Text3d)
    Private m_3dClippingBox As BoundingBox = BoundingBox.Empty

    ''' <summary>
    ''' Gets a list of all the names in this legend.
    ''' </summary>
    Public ReadOnly Property Names As List(Of String)
      Get
        ' Returns the live list, so callers edit names in place; such edits do not invalidate the
        ' cached 3D geometry.
        Return m_tag
      End Get
    End Property
    ''' <summary>
    ''' Gets a list of all the colours in this legend.
    ''' </summary>
    Public ReadOnly Property Colours As List(Of Color)
      Get
        Return m_col
      End Get
    End Property
    ''' <summary>
    ''' Gets or sets the type of this Legend.
    ''' </summary>
    Public Property Type As GH_LegendType
      Get
        Return m_type
      End Get
      Set(ByVal value As GH_LegendType)
        m_type = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the 3 dimensional area occupied by the legend.
    ''' </summary>
    Public Property Bounds3D() As Rectangle3d
      Get
        Return m_bounds3d
      End Get
      Set(ByVal value As Rectangle3d)
        m_bounds3d = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the screen 2d area occupied by the legend.
    ''' </summary>
    Public Property Bounds2D() As Rectangle
      Get
        Return m_bounds2d
      End Get
      Set(ByVal value As Rectangle)
        m_bounds2d = value
      End Set
    End Property

    ''' <summary>
    ''' Trims the tag and colour tables such that they have the same number
    ''' of elements.
    ''' </summary>
    Private Sub BalanceLegend()
      ' Permanently removes the surplus items. For example, 5 names and 3 colours give count 3,
      ' and names 3 and 4 are removed.
      If m_tag.Count <> m_col.Count Then
        Dim count As Integer = Math.Min(m_tag.Count, m_col.Count)
        If m_tag.Count < m_col.Count Then
          m_col.RemoveRange(count, m_col.Count - count)
        Else
          m_tag.RemoveRange(count, m_tag.Count - count)
        End If
      End If
    End Sub


    Public Sub Render(ByVal graphics As Graphics)
      ' Legends under 8 pixels in width or height are skipped entirely.
      If Me.Bounds2D.Width < 8 Then Return
      If Me.Bounds2D.Height < 8 Then Return
      ' Checked before balancing so that at least one pair survives; the render methods index
      ' m_col(0) without further checks.
      If Me.Names.Count = 0 OrElse Me.Colours.Count = 0 Then Return
      Me.BalanceLegend()
      Select Case Me.Type
        Case GH_LegendType.DiscreteVertical
          Me.RenderDiscreteVertical(graphics)
        Case GH_LegendType.DiscreteHorizontal
          Me.RenderDiscreteHorizontal(graphics)
        Case GH_LegendType.SmoothVertical
          Me.RenderSmoothVertical(graphics)
        Case GH_LegendType.SmoothHorizontal
          Me.RenderSmoothHorizontal(graphics)
      End Select
    End Sub
    ''' <summary>
    ''' Each gradient runs from the centre of box i to the centre of box i+1, and the outer halves
    ''' of the first and last boxes are flat. With three 20-pixel boxes starting at y=0: flat colour
    ''' 0 from 0 to 10, blends over 10–30 and 30–50, then flat colour 2 from 50 to 60.
    ''' </summary>
    Private Sub RenderSmoothVertical(ByVal graphics As Graphics)
      Dim mode As Drawing2D.SmoothingMode = graphics.SmoothingMode
      ' Anti-aliasing is turned off so the filled boxes and outlines land on whole pixels; the
      ' caller's mode is restored at the end.
      graphics.SmoothingMode = Drawing2D.SmoothingMode.None

      Dim cnt As Integer = m_tag.Count

      Dim boxes As List(Of Rectangle) = Me.VerticalBoxes(Me.Bounds2D)
      Me.RenderAlphaBackground(graphics, Me.Bounds2D)

      If cnt > 0 Then
        Dim box1 As RectangleF = RectangleF.FromLTRB(boxes(0).X, _
             boxes(0).Y, boxes(0).Right, boxes(0).Top + 0.5F * boxes(0).Height)
        Me.RenderGradientBox(graphics, box1, m_col(0), m_col(0), True)
      End If
      If cnt > 1 Then
        Dim box1 As RectangleF = RectangleF.FromLTRB(boxes(cnt - 1).X, _
             boxes(cnt - 1).Top + 0.5F * boxes(cnt - 1).Height, boxes(cnt - 1).Right, boxes(cnt - 1).Bottom)
        Me.RenderGradientBox(graphics, box1, m_col(cnt - 1), m_col(cnt - 1), True)
      End If
      For i As Integer = 0 To cnt - 2
        Dim rc0 As Rectangle = boxes(i)
        Dim rc1 As Rectangle = boxes(i + 1)
        Dim box As RectangleF = RectangleF.FromLTRB( _
            rc0.Left, _
            rc0.Y + 0.5F * rc0.Height, _
            rc0.Right, _
            rc1.Y + 0.5F * rc1.Height)
        Me.RenderGradientBox(graphics, box, m_col(i), m_col(i + 1), True)
      Next

      ' Tags are drawn after the fills so that the text sits on top of the colours.
      Me.RenderVerticalTags(graphics, boxes)

      Dim edge As Rectangle = Me.Bounds2D
      ' The outline has a black outer line and a white inner line whose alpha follows the canvas
      ' zoom fade.
      graphics.DrawRectangle(Pens.Black, edge)
      edge.Inflate(-1, -1)

      Dim alpha As Integer = GH_Canvas.ZoomFadeMedium
      Using whitePen As Pen = New Pen(Color.FromArgb(alpha, Color.White))
        graphics.DrawRectangle(whitePen, edge)
      End Using

      graphics.SmoothingMode = mode
    End Sub
    ''' <summary>
    ''' Each entry gets its own solid box with a black outline and a faded white inner outline, so
    ''' the separators come from the per-box outlines.
    ''' </summary>
    Private Sub RenderDiscreteVertical(ByVal graphics As Graphics)
      Dim mode As Drawing2D.SmoothingMode = graphics.SmoothingMode
      graphics.SmoothingMode = Drawing2D.SmoothingMode.None

      Dim cnt As Integer = m_tag.Count

      Dim boxes As List(Of Rectangle) = Me.VerticalBoxes(Me.Bounds2D)
      Dim alpha As Integer = GH_Canvas.ZoomFadeMedium
      Dim pen As New Pen(Color.FromArgb(alpha, Color.White))
      Me.RenderAlphaBackground(graphics, Me.Bounds2D)
      ' VerticalBoxes returns one box per name, so boxes(i) exists for every i in this range.
      For i As Integer = 0 To m_tag.Count - 1
        Dim edge As Rectangle = boxes(i)
        Me.RenderGradientBox(graphics, edge, m_col(i), m_col(i), True)
        graphics.DrawRectangle(Pens.Black, edge)
        edge.Inflate(-1, -1)
        graphics.DrawRectangle(pen, edge)
      Next
      pen.Dispose()

      Me.RenderVerticalTags(graphics, boxes)

      graphics.SmoothingMode = mode
    End Sub
    ''' <summary>
    ''' Mirrors RenderSmoothVertical along X. The boxes here vary in width with their text, so the
    ''' gradient spans are uneven.
    ''' </summary>
    Private Sub RenderSmoothHorizontal(ByVal graphics As Graphics)
      Dim mode As Drawing2D.SmoothingMode = graphics.SmoothingMode
      graphics.SmoothingMode = Drawing2D.SmoothingMode.None


      Dim cnt As Integer = m_tag.Count

      Dim boxes As List(Of Rectangle) = Me.HorizontalBoxes(Me.Bounds2D)
      Me.RenderAlphaBackground(graphics, Me.Bounds2D)

      If cnt > 0 Then
        Dim box1 As RectangleF = RectangleF.FromLTRB(boxes(0).X, _
             boxes(0).Y, boxes(0).Left + 0.5F * boxes(0).Width, boxes(0).Bottom)
        Me.RenderGradientBox(graphics, box1, m_col(0), m_col(0), False)
      End If
      If cnt > 1 Then
        Dim box1 As RectangleF = RectangleF.FromLTRB( _
             boxes(cnt - 1).X + 0.5F * boxes(cnt - 1).Width, _
             boxes(cnt - 1).Top, boxes(cnt - 1).Right, boxes(cnt - 1).Bottom)
        Me.RenderGradientBox(graphics, box1, m_col(cnt - 1), m_col(cnt - 1), False)
      End If
      For i As Integer = 0 To cnt - 2
        Dim rc0 As Rectangle = boxes(i)
        Dim rc1 As Rectangle = boxes(i + 1)
        Dim box As RectangleF = RectangleF.FromLTRB( _
            rc0.X + 0.5F * rc0.Width, _
            rc0.Y, _
            rc1.X + 0.5F * rc1.Width, _
            rc1.Bottom)
        Me.RenderGradientBox(graphics, box, m_col(i), m_col(i + 1), False)
      Next

      Me.RenderHorizontalTags(graphics, boxes)

      Dim edge As Rectangle = Me.Bounds2D
      graphics.DrawRectangle(Pens.Black, edge)
      edge.Inflate(-1, -1)

      Dim alpha As Integer = GH_Canvas.ZoomFadeMedium
      Using whitePen As Pen = New Pen(Color.FromArgb(alpha, Color.White))
        graphics.DrawRectangle(whitePen, edge)
      End Using

      graphics.SmoothingMode = mode
    End Sub
    ''' <summary>
    ''' Horizontal counterpart of RenderDiscreteVertical, using text-sized boxes from
    ''' HorizontalBoxes.
    ''' </summary>
    Private Sub RenderDiscreteHorizontal(ByVal graphics As Graphics)
      Dim mode As Drawing2D.SmoothingMode = graphics.SmoothingMode
      graphics.SmoothingMode = Drawing2D.SmoothingMode.None

      Dim cnt As Integer = m_tag.Count

      Dim boxes As List(Of Rectangle) = Me.HorizontalBoxes(Me.Bounds2D)
      Dim alpha As Integer = GH_Canvas.ZoomFadeMedium
      Dim pen As New Pen(Color.FromArgb(alpha, Color.White))
      Me.RenderAlphaBackground(graphics, Me.Bounds2D)
      For i As Integer = 0 To cnt - 1
        Dim edge As Rectangle = boxes(i)
        Me.RenderGradientBox(graphics, edge, m_col(i), m_col(i), False)
        graphics.DrawRectangle(Pens.Black, edge)
        edge.Inflate(-1, -1)
        graphics.DrawRectangle(pen, edge)
      Next
      pen.Dispose()

      Me.RenderHorizontalTags(graphics, boxes)

      graphics.SmoothingMode = mode
    End Sub

    ''' <summary>
    ''' The checkerboard is painted at most once, and only if some colour is not fully opaque, so
    ''' translucent entries show a checker pattern behind them.
    ''' </summary>
    Private Sub RenderAlphaBackground(ByVal graphics As Graphics, ByVal area As Rectangle)

      For Each col As Color In m_col
        If col.A < 255 Then

          Using transparent As HatchBrush = New HatchBrush(HatchStyle.LargeCheckerBoard, Color.White, Color.LightGray)
            Dim origin As System.Drawing.Point = graphics.RenderingOrigin
            ' The rendering origin is moved to the legend corner so the hatch pattern is anchored
            ' to the legend; the caller's origin is put back afterwards.
            graphics.RenderingOrigin = area.Location
            graphics.FillRectangle(transparent, area)
            graphics.RenderingOrigin = origin
          End Using

          Exit For
        End If
      Next

    End Sub

    ''' <summary>
    ''' A fade value of zero or less means the text would be invisible, so no tags are drawn.
    ''' Otherwise the value becomes the text alpha.
    ''' </summary>
    Private Sub RenderVerticalTags(ByVal graphics As Graphics, ByVal boxes As List(Of Rectangle))
      Dim zoom As Integer = GH_Canvas.ZoomFadeMedium
      If zoom <= 0 Then Return

      For i As Integer = 0 To boxes.Count - 1

        If m_tag(i) Is Nothing Then Continue For
        If m_tag(i).Length = 0 Then Continue For

        Dim bx As Rectangle = boxes(i)
        ' All vertical boxes share the same width, so one narrow box means every box is narrow and
        ' the loop can stop.
        If bx.Width < 12 Then Exit For

        bx.Inflate(-5, 0)
        Dim col As Color = Me.TagForeColour(Me.m_col(i))
        Using brush As SolidBrush = New SolidBrush(Color.FromArgb(zoom, col))
          graphics.DrawString(m_tag(i), GH_FontServer.StandardAdjusted, brush, _
              bx, GH_TextRenderingConstants.NearCenter)
        End Using

      Next
    End Sub
    ''' <summary>
    ''' Unlike the vertical case, each box has its own width here, so a narrow box is skipped with
    ''' Continue For rather than ending the loop.
    ''' </summary>
    Private Sub RenderHorizontalTags(ByVal graphics As Graphics, ByVal boxes As List(Of Rectangle))
      Dim zoom As Integer = GH_Canvas.ZoomFadeMedium
      If zoom <= 0 Then Return

      For i As Integer = 0 To boxes.Count - 1

        If m_tag(i) Is Nothing Then Continue For
        If m_tag(i).Length = 0 Then Continue For

        Dim bx As Rectangle = boxes(i)
        If bx.Width < 10 Then Continue For

        bx.Inflate(-3, 0)
        Dim col As Color = Me.TagForeColour(Me.m_col(i))
        Using brush As SolidBrush = New SolidBrush(Color.FromArgb(zoom, col))
          graphics.DrawString(m_tag(i), GH_FontServer.StandardAdjusted, brush, _
              bx, GH_TextRenderingConstants.CenterCenter)
        End Using

      Next
    End Sub

    ''' <summary>
    ''' Splits the area into equal bands with index 0 at the top. Each edge is rounded on its own,
    ''' so neighbouring boxes share edges with no gaps. Example: Y=0, height 10 and 3 names give
    ''' edges 0, 3.33→3, 6.67→7 and 10.
    ''' </summary>
    Private Function VerticalBoxes(ByVal area As Rectangle) As List(Of Rectangle)
      Dim cnt As Integer = m_tag.Count
      If cnt = 0 Then Return New List(Of Rectangle)
      Dim boxes As New List(Of Rectangle)
      For i As Integer = 0 To cnt - 1
        Dim t0 As Double = area.Y + CDbl(i + 0) / CDbl(cnt) * area.Height
        Dim t1 As Double = area.Y + CDbl(i + 1) / CDbl(cnt) * area.Height
        boxes.Add(Rectangle.FromLTRB(area.Left, _
            Convert.ToInt32(t0), _
            area.Right, _
            Convert.ToInt32(t1)))
      Next
      Return boxes
    End Function
    ''' <summary>
    ''' Each box starts at its tag's text width (at least 24, and 24 for an empty tag). Any space
    ''' left over is then shared out equally. Example: width 200 with tags of widths 40 and empty
    ''' gives a total of 64; the remaining 136 is split as 68 each, giving boxes 108 and 92 wide. If
    ''' the texts need more than the area, DA is negative and every box shrinks by the same amount.
    ''' </summary>
    Private Function HorizontalBoxes(ByVal area As Rectangle) As List(Of Rectangle)
      Dim cnt As Integer = m_tag.Count
      If cnt = 0 Then Return New List(Of Rectangle)

      Dim base_length As New List(Of Double)
      Dim base_total As Integer = 0
      For i As Integer = 0 To cnt - 1
        Dim txt As String = m_tag(i)
        If String.IsNullOrEmpty(txt) Then
          base_length.Add(24)
          base_total += 24
        Else
          Dim tw As Integer = GH_FontServer.StringWidth(txt, GH_FontServer.Standard)
          tw = Math.Max(tw, 24)
          base_length.Add(tw)
          base_total += tw
        End If
      Next
      Dim TA As Double = area.Width - base_total
      Dim DA As Double = TA / CDbl(cnt)

      For i As Integer = 0 To base_length.Count - 1
        base_length(i) += DA
      Next

      Dim boxes As New List(Of Rectangle)
      ' The running edge is kept as a Double and only rounded when each box is built, so rounding
      ' errors do not add up and adjacent boxes share exact edges.
      Dim l As Double = area.X
      Dim m As Double = 0
      For i As Integer = 0 To cnt - 1
        m = l + base_length(i)
        boxes.Add(Rectangle.FromLTRB(Convert.ToInt32(l), area.Top, Convert.ToInt32(m), area.Bottom))
        l = m
      Next


      Return boxes
    End Function

    ''' <summary>
    ''' When both colours are equal, a solid brush is used; otherwise a linear gradient is drawn
    ''' along Y or X.
    ''' </summary>
    Private Sub RenderGradientBox(ByVal graphics As Graphics, ByVal box As RectangleF, ByVal col0 As Color, ByVal col1 As Color, ByVal vertical As Boolean)

      If col0 = col1 Then
        Using brush As SolidBrush = New SolidBrush(col0)
          graphics.FillRectangle(brush, box)
        End Using
        Return
      End If

      Using brush As New LinearGradientBrush(box, col0, col1, If(vertical, LinearGradientMode.Vertical, LinearGradientMode.Horizontal))
        ' Mirroring the tile keeps the pixels at the far edge of the box from wrapping back to
        ' col0, which would otherwise show a thin seam of the wrong colour.
        brush.WrapMode = WrapMode.TileFlipXY
        graphics.FillRectangle(brush, box)
      End Using

    End Sub

    ''' <summary>
    ''' Picks a text colour that contrasts with the entry colour, by delegating to GH_GraphicsUtil.
    ''' </summary>
    Private Function TagForeColour(ByVal col As Color) As Color
      Return GH_GraphicsUtil.ForegroundColour(col, 200)
    End Function


    ''' <summary>
    ''' Clears all cached geometry in anticipation of recalculation.
    ''' </summary>
    Public Sub ClearCachedGeometry()

      ' Meshes and Text3d objects are disposed before being dropped. Nulling m_3dEdges makes the
      ' next EnsureLayout rebuild everything.
      m_3dClippingBox = BoundingBox.Empty

      m_3dEdges = Nothing
      m_3dTagColours = Nothing

      If (m_3dMeshes IsNot Nothing) Then
        For Each m In m_3dMeshes
          If (m IsNot Nothing) Then m.Dispose()
        Next
        m_3dMeshes.Clear()
        m_3dMeshes = Nothing
      End If

      If (m_3dTagStrings IsNot Nothing) Then
        For Each dot In m_3dTagStrings
          If (dot IsNot Nothing) Then dot.Dispose()
        Next
        m_3dTagStrings.Clear()
        m_3dTagStrings = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Ensures that everything is up to date.
    ''' </summary>
    Private Sub EnsureLayout()
      ' Balancing runs on every call, even when the cache is reused, so the layout methods can
      ' index m_col by tag index.
      BalanceLegend()
      If (m_3dEdges Is Nothing) Then
        ' Disposes any leftover meshes or text before the lists are replaced.
        ClearCachedGeometry()
        m_3dEdges = New List(Of Line)
        m_3dMeshes = New List(Of Mesh)
        m_3dTagStrings = New List(Of Text3d)
        m_3dTagColours = New List(Of Color)

        Select Case Type
          Case GH_LegendType.DiscreteVertical : LayoutDiscreteVertical()
          Case GH_LegendType.DiscreteHorizontal : LayoutDiscreteHorizontal()
          Case GH_LegendType.SmoothVertical : LayoutSmoothVertical()
          Case GH_LegendType.SmoothHorizontal : LayoutSmoothHorizontal()
        End Select
        ' The clipping box covers only the 3D rectangle, taken after layout.
        m_3dClippingBox = Me.Bounds3D.BoundingBox
      End If
    End Sub
    ''' <summary>
    ''' Draws the four outer edges, then fits one text per non-empty tag, then appends one
    ''' flat-coloured quad per entry into a single mesh. For every box after the first, it adds a
    ''' separator line along X.
    ''' </summary>
    Private Sub LayoutDiscreteVertical()
      Dim backMesh As New Mesh()

      Dim backBox As Rectangle3d = Me.Bounds3D
      m_3dEdges.Add(New Line(backBox.Corner(0), backBox.Corner(1)))
      m_3dEdges.Add(New Line(backBox.Corner(1), backBox.Corner(2)))
      m_3dEdges.Add(New Line(backBox.Corner(2), backBox.Corner(3)))
      m_3dEdges.Add(New Line(backBox.Corner(3), backBox.Corner(0)))

      For i As Integer = 0 To m_tag.Count - 1
        If String.IsNullOrEmpty(m_tag(i)) Then Continue For
        ' Index 0 maps to the T1 end of the Y interval, so entry order matches the screen layout,
        ' where index 0 is the top box.
        Dim vertbox As Rectangle3d = Me.VerticalBox(backBox, i, i + 1)
        Dim dot As Text3d = FitText(vertbox, m_tag(i))
        If dot IsNot Nothing Then
          m_3dTagStrings.Add(dot)
          m_3dTagColours.Add(TagForeColour(m_col(i)))
        End If
      Next
      For i As Integer = 0 To m_tag.Count - 1
        Dim vertbox As Rectangle3d = Me.VerticalBox(backBox, i, i + 1)
        backMesh.Append(VerticalQuad(vertbox, m_col(i), m_col(i)))
        If (i > 0) Then m_3dEdges.Add(New Line(vertbox.Corner(0), vertbox.Corner(1)))
      Next

      m_3dMeshes.Add(backMesh)
    End Sub
    ''' <summary>
    ''' Same as the vertical layout, but the boxes split the X interval, so the separators run along
    ''' the rectangle's Y side (corners 0 to 3).
    ''' </summary>
    Private Sub LayoutDiscreteHorizontal()
      Dim backMesh As New Mesh()

      Dim backBox As Rectangle3d = Me.Bounds3D
      m_3dEdges.Add(New Line(backBox.Corner(0), backBox.Corner(1)))
      m_3dEdges.Add(New Line(backBox.Corner(1), backBox.Corner(2)))
      m_3dEdges.Add(New Line(backBox.Corner(2), backBox.Corner(3)))
      m_3dEdges.Add(New Line(backBox.Corner(3), backBox.Corner(0)))

      For i As Integer = 0 To m_tag.Count - 1
        If String.IsNullOrEmpty(m_tag(i)) Then Continue For
        Dim horzbox As Rectangle3d = Me.HorizontalBox(backBox, i, i + 1)
        Dim dot As Text3d = FitText(horzbox, m_tag(i))
        If dot IsNot Nothing Then
          m_3dTagStrings.Add(dot)
          m_3dTagColours.Add(TagForeColour(m_col(i)))
        End If
      Next
      For i As Integer = 0 To m_tag.Count - 1
        Dim horzbox As Rectangle3d = Me.HorizontalBox(backBox, i, i + 1)
        backMesh.Append(HorizontalQuad(horzbox, m_col(i), m_col(i)))
        If (i > 0) Then m_3dEdges.Add(New Line(horzbox.Corner(0), horzbox.Corner(3)))
      Next

      m_3dMeshes.Add(backMesh)
    End Sub
    ''' <summary>
    ''' The mesh holds two flat half-boxes at the ends plus one gradient quad between each pair of
    ''' neighbouring centres. For three entries the spans are 0–0.5, 2.5–3, 0.5–1.5 and 1.5–2.5 in
    ''' entry units.
    ''' </summary>
    Private Sub LayoutSmoothVertical()
      Dim backMesh As New Mesh()

      Dim backBox As Rectangle3d = Me.Bounds3D
      m_3dEdges.Add(New Line(backBox.Corner(0), backBox.Corner(1)))
      m_3dEdges.Add(New Line(backBox.Corner(1), backBox.Corner(2)))
      m_3dEdges.Add(New Line(backBox.Corner(2), backBox.Corner(3)))
      m_3dEdges.Add(New Line(backBox.Corner(3), backBox.Corner(0)))

      For i As Integer = 0 To m_tag.Count - 1
        If String.IsNullOrEmpty(m_tag(i)) Then Continue For
        Dim vertbox As Rectangle3d = Me.VerticalBox(backBox, i, i + 1)
        Dim dot As Text3d = FitText(vertbox, m_tag(i))
        If dot IsNot Nothing Then
          m_3dTagStrings.Add(dot)
          m_3dTagColours.Add(TagForeColour(m_col(i)))
        End If
      Next

      ' Tags are only laid out for non-empty names, but the colour mesh covers every entry.
      Dim cnt As Integer = m_tag.Count

      Dim box_0 As Rectangle3d = Me.VerticalBox(backBox, 0.0, 0.5)
      backMesh.Append(VerticalQuad(box_0, m_col(0), m_col(0)))
      ' The last half-box runs from cnt-0.5 to cnt in the reversed-index units used by
      ' VerticalBox.
      backMesh.Append(VerticalQuad(Me.VerticalBox(backBox, cnt - 0.5, cnt), m_col(cnt - 1), m_col(cnt - 1)))

      For i As Integer = 0 To cnt - 2
        Dim box As Rectangle3d = Me.VerticalBox(backBox, i + 0.5, i + 1.5)
        backMesh.Append(VerticalQuad(box, m_col(i), m_col(i + 1)))
      Next

      m_3dMeshes.Add(backMesh)
    End Sub
    ''' <summary>
    ''' Horizontal counterpart of LayoutSmoothVertical, built from fractional spans along X.
    ''' </summary>
    Private Sub LayoutSmoothHorizontal()
      Dim backMesh As New Mesh()

      Dim backBox As Rectangle3d = Me.Bounds3D
      m_3dEdges.Add(New Line(backBox.Corner(0), backBox.Corner(1)))
      m_3dEdges.Add(New Line(backBox.Corner(1), backBox.Corner(2)))
      m_3dEdges.Add(New Line(backBox.Corner(2), backBox.Corner(3)))
      m_3dEdges.Add(New Line(backBox.Corner(3), backBox.Corner(0)))

      For i As Integer = 0 To m_tag.Count - 1
        If String.IsNullOrEmpty(m_tag(i)) Then Continue For
        Dim horzbox As Rectangle3d = Me.HorizontalBox(backBox, i, i + 1)
        Dim dot As Text3d = FitText(horzbox, m_tag(i))
        If dot IsNot Nothing Then
          m_3dTagStrings.Add(dot)
          m_3dTagColours.Add(TagForeColour(m_col(i)))
        End If
      Next

      Dim cnt As Integer = m_tag.Count

      Dim box_0 As Rectangle3d = Me.HorizontalBox(backBox, 0.0, 0.5)
      backMesh.Append(HorizontalQuad(box_0, m_col(0), m_col(0)))
      backMesh.Append(HorizontalQuad(Me.HorizontalBox(backBox, cnt - 0.5, cnt), m_col(cnt - 1), m_col(cnt - 1)))

      For i As Integer = 0 To cnt - 2
        Dim box As Rectangle3d = Me.HorizontalBox(backBox, i + 0.5, i + 1.5)
        backMesh.Append(HorizontalQuad(box, m_col(i), m_col(i + 1)))
      Next

      m_3dMeshes.Add(backMesh)
    End Sub
    ''' <summary>
    ''' Takes fractional entry positions and counts them from the T1 end of the Y interval. Example:
    ''' 4 entries, Y=[0,8], top 1 and bottom 2 give t0=3→ParameterAt(0.75)=6 and t1=2→4, so the
    ''' interval is (6,4). The X interval is kept unchanged.
    ''' </summary>
    Private Function VerticalBox(ByVal bounds As Rectangle3d, ByVal top As Double, ByVal bottom As Double) As Rectangle3d
      Dim t0 As Double = m_tag.Count - top
      Dim t1 As Double = m_tag.Count - bottom
      t0 = bounds.Y.ParameterAt(t0 / CDbl(m_tag.Count))
      t1 = bounds.Y.ParameterAt(t1 / CDbl(m_tag.Count))
      Dim ival As New Interval(t0, t1)
      Return New Rectangle3d(bounds.Plane, bounds.X, ival)
    End Function
    ''' <summary>
    ''' Splits X into equal parts counted from X.T0. Example: 4 entries, X=[0,8], left 1 and right 2
    ''' give [2,4]. Unlike the screen HorizontalBoxes, the width does not depend on text length.
    ''' </summary>
    Private Function HorizontalBox(ByVal bounds As Rectangle3d, ByVal left As Double, ByVal right As Double) As Rectangle3d
      Dim t0 As Double = left
      Dim t1 As Double = right
      t0 = bounds.X.ParameterAt(t0 / CDbl(m_tag.Count))
      t1 = bounds.X.ParameterAt(t1 / CDbl(m_tag.Count))
      Dim ival As New Interval(t0, t1)
      Return New Rectangle3d(bounds.Plane, ival, bounds.Y)
    End Function
    ''' <summary>
    ''' Corners 0 and 1 share one Y side (the edge used as a separator in LayoutDiscreteVertical)
    ''' and get c0, while corners 2 and 3 get c1, so the false colours blend across Y.
    ''' </summary>
    Private Function VerticalQuad(ByVal rec As Rectangle3d, ByVal c0 As Color, ByVal c1 As Color) As Mesh
      Dim M As New Mesh()
      M.Vertices.Add(rec.Corner(0))
      M.Vertices.Add(rec.Corner(1))
      M.Vertices.Add(rec.Corner(2))
      M.Vertices.Add(rec.Corner(3))
      M.VertexColors.Add(c0)
      M.VertexColors.Add(c0)
      M.VertexColors.Add(c1)
      M.VertexColors.Add(c1)
      M.Faces.AddFace(0, 1, 2, 3)

      ' Normals are computed so that the shaded viewport pipeline can light the quad.
      M.Normals.ComputeNormals()
      M.FaceNormals.ComputeFaceNormals()

      Return M
    End Function
    ''' <summary>
    ''' Here c0 goes on corners 0 and 3 and c1 on corners 1 and 2, so the blend runs along X.
    ''' </summary>
    Private Function HorizontalQuad(ByVal rec As Rectangle3d, ByVal c0 As Color, ByVal c1 As Color) As Mesh
      Dim M As New Mesh()
      M.Vertices.Add(rec.Corner(0))
      M.Vertices.Add(rec.Corner(1))
      M.Vertices.Add(rec.Corner(2))
      M.Vertices.Add(rec.Corner(3))
      M.VertexColors.Add(c0)
      M.VertexColors.Add(c1)
      M.VertexColors.Add(c1)
      M.VertexColors.Add(c0)
      M.Faces.AddFace(0, 1, 2, 3)

      M.Normals.ComputeNormals()
      M.FaceNormals.ComputeFaceNormals()

      Return M
    End Function
    ''' <summary>
    ''' The text is built at height 1 and measured, then its height is scaled so that its box fits
    ''' the narrower fit of width or height, at 70%. Example: a 10×2 target and a 5×1.2 unit text
    ''' box give min(2, 1.67) → height 1.17. The plane origin is then moved back by half the new
    ''' size so the text is centred on the target.
    ''' </summary>
    Private Function FitText(ByVal target As Rectangle3d, ByVal [string] As String) As Text3d
      ' Moves the plane origin to the middle of the target, which the centring offsets below rely
      ' on.
      target.RecenterPlane(target.Center)

      Dim text As New Text3d([string], Plane.WorldXY, 1.0)
      Dim bound As BoundingBox = text.BoundingBox
      Dim scalar As Double = Math.Min(Math.Abs(target.Width) / bound.Diagonal.X,
                                      Math.Abs(target.Height) / bound.Diagonal.Y)
      text.Height = 0.7 * scalar

      bound = text.BoundingBox
      Dim dx As Double = 0.5 * bound.Diagonal.X
      Dim dy As Double = 0.5 * bound.Diagonal.Y

      Dim tp As Plane = target.Plane
      tp.Origin -= dx * tp.XAxis
      tp.Origin -= dy * tp.YAxis
      text.TextPlane = tp

      Return text
    End Function

    ''' <summary>
    ''' Building the layout here means the first clipping-box request fills the 3D cache. Unlike the
    ''' draw methods, this property does not check that Bounds3D is valid.
    ''' </summary>
    Public ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        If Me.Names.Count = 0 OrElse Me.Colours.Count = 0 Then Return BoundingBox.Empty
        EnsureLayout()
        Return m_3dClippingBox
      End Get
    End Property
    ''' <summary>
    ''' Degenerate bounds are rejected before any layout is built, so zero-width or zero-height
    ''' rectangles never reach the VerticalBox or HorizontalBox division.
    ''' </summary>
    Public Sub DrawViewportWires(ByVal args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires

      If Not Me.Bounds3D.IsValid Then Return
      If Me.Bounds3D.X.IsSingleton Then Return
      If Me.Bounds3D.Y.IsSingleton Then Return

      If Me.Names.Count = 0 Then Return
      If Me.Colours.Count = 0 Then Return

      Me.EnsureLayout()
      args.Pipeline.DrawLines(m_3dEdges, Color.Black, 2)
      For i As Integer = 0 To m_3dTagStrings.Count - 1
        If m_3dTagStrings(i) IsNot Nothing Then
          ' Colours are looked up by the same index, which relies on the layout adding text and
          ' colour entries together.
          args.Pipeline.Draw3dText(m_3dTagStrings(i), m_3dTagColours(i))
        End If
      Next

    End Sub
    ''' <summary>
    ''' Meshes are drawn only in pipelines that support shading. DrawMeshFalseColors shows the
    ''' per-vertex colours set by the quads.
    ''' </summary>
    Public Sub DrawViewportMeshes(ByVal args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes

      If Not Me.Bounds3D.IsValid Then Return
      If Me.Bounds3D.X.IsSingleton Then Return
      If Me.Bounds3D.Y.IsSingleton Then Return

      If Me.Names.Count = 0 Then Return
      If Me.Colours.Count = 0 Then Return

      If Not args.Pipeline.SupportsShading Then Return

      Me.EnsureLayout()
      For i As Integer = 0 To m_3dMeshes.Count - 1
        If m_3dMeshes(i) IsNot Nothing Then
          args.Pipeline.DrawMeshFalseColors(m_3dMeshes(i))
        End If
      Next

    End Sub

  End Class
  ''' <summary>
  ''' GH_Markup object properties.
  ''' </summary>
  Public Structure GH_MarkupProperties

    ''' <summary>
    ''' As a structure, a new value starts with zero width, an empty colour and the pattern enum's
    ''' zero value until SetDefault is called.
    ''' </summary>
    Private _Width As Single
    Private _Colour As Color
    Private _Pattern As GH_MarkupDashPattern

    ''' <summary>
    ''' Resets all properties to their default values.
    ''' </summary>
    Public Sub SetDefault()
      ' Default markup is a 3-unit-wide solid black line.
      Me.Width = 3.0F
      Me.Colour = Color.Black
      Me.Pattern = GH_MarkupDashPattern.Solid
    End Sub

    Public Property Width As Single
      Get
        Return _Width
      End Get
      Set(ByVal value As Single)
        _Width = value
      End Set
    End Property
    Public Property Colour As Color
      Get
        Return _Colour
      End Get
      Set(ByVal value As Color)
        _Colour = value
      End Set
    End Property
    Public Property Pattern As GH_MarkupDashPattern
      Get
        Return _Pattern
      End Get
      Set(ByVal value As GH_MarkupDashPattern)
        _Pattern = value
      End Set
    End Property

  End Structure

End Namespace
