' Lets the user choose an alignment and an optional distribution mode, and shows a live preview of
' the choice. A choice comes either from twelve hover-highlighted button panels or from clickable
' shapes drawn on the preview panel. Both paths set m_align and m_distribute and then call
' SolvePreview, which runs GH_Solver over a fixed set of sample boxes, repaints, and raises
' AlignmentChanged. The shapes are outlines built once by CreateRegions in a 100-unit square. They
' are hit-tested in that square by remapping the mouse point, and scaled onto the panel when
' painted. Until Load has run CreateRegions, hovering or clicking the preview finds no region.
Imports System.Windows.Forms

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Alignment


Partial Public Class GH_AlignControl

  ''' <summary>
  ''' Sample layout in unit coordinates, where 0 to 1 spans the preview. SolvePreview rebuilds it on
  ''' every call.
  ''' </summary>
  Protected m_boxes As New List(Of RectangleF)
  ''' <summary>
  ''' Solver output in the same unit coordinates, which pnlPreview_Paint converts to pixels through
  ''' RemapBox. Before the first SolvePreview it is empty, so nothing but the regions is painted.
  ''' </summary>
  Protected m_solution As New List(Of RectangleF)
  ''' <summary>
  ''' The current choice. Both click paths overwrite it, together with m_distribute, before solving
  ''' again.
  ''' </summary>
  Protected m_align As GH_Align = GH_Align.None
  Protected m_distribute As GH_Distribute = GH_Distribute.None
  ''' <summary>
  ''' Raised at the end of every SolvePreview. This includes the first call from Load and repeated
  ''' clicks on the same choice, so listeners can receive values that have not changed.
  ''' </summary>
  Public Event AlignmentChanged(ByVal sender As GH_AlignControl, ByVal new_align As GH_Align, ByVal new_distribute As GH_Distribute)

  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' The regions must exist before the first hover or paint. SolvePreview then publishes the
  ''' initial None/None state.
  ''' </summary>
  Private Sub GH_AlignControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    CreateRegions()
    SolvePreview()
  End Sub

  Private Sub SolvePreview()

    ' A fresh list of the same six boxes means every solve starts from one fixed layout, whatever
    ' was chosen before.
    m_boxes = New List(Of RectangleF)
    m_boxes.Add(New RectangleF(0.2F, 0.1F, 0.1F, 0.1F))
    m_boxes.Add(New RectangleF(0.6F, 0.5F, 0.1F, 0.1F))
    m_boxes.Add(New RectangleF(0.8F, 0.8F, 0.1F, 0.1F))
    m_boxes.Add(New RectangleF(0.1F, 0.3F, 0.2F, 0.2F))
    m_boxes.Add(New RectangleF(0.4F, 0.7F, 0.2F, 0.2F))
    m_boxes.Add(New RectangleF(0.7F, 0.1F, 0.2F, 0.2F))

    With New GH_Solver(m_boxes)
      ' The solver works inside a 5% inset, so aligned boxes never touch the preview's edge.
      .Region = RectangleF.FromLTRB(0.05F, 0.05F, 0.95F, 0.95F)
      m_solution = .Solve(Align, Distribute)
    End With

    ' Refresh repaints at once, so the preview is already updated when AlignmentChanged handlers
    ' run.
    pnlPreview.Refresh()
    RaiseEvent AlignmentChanged(Me, m_align, m_distribute)
  End Sub

  Public ReadOnly Property Align() As GH_Align
    Get
      Return m_align
    End Get
  End Property
  Public ReadOnly Property Distribute() As GH_Distribute
    Get
      Return m_distribute
    End Get
  End Property

#Region "OnClick"
  ''' <summary>
  ''' Hover feedback shared by all twelve button panels. MouseLeave undoes it.
  ''' </summary>
  Private Sub PanelButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlLeft_00.MouseEnter, pnlLeft_01.MouseEnter, pnlRight_00.MouseEnter, pnlRight_01.MouseEnter, pnlHorizontal_00.MouseEnter, pnlHorizontal_01.MouseEnter, pnlTop_00.MouseEnter, pnlTop_01.MouseEnter, pnlBottom_00.MouseEnter, pnlBottom_01.MouseEnter, pnlVertical_00.MouseEnter, pnlVertical_01.MouseEnter
    Dim box As Windows.Forms.Panel = DirectCast(sender, Windows.Forms.Panel)
    box.BackColor = Drawing.Color.LightBlue
    box.BorderStyle = BorderStyle.FixedSingle
  End Sub
  Private Sub PanelButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlLeft_00.MouseLeave, pnlLeft_01.MouseLeave, pnlRight_00.MouseLeave, pnlRight_01.MouseLeave, pnlHorizontal_00.MouseLeave, pnlHorizontal_01.MouseLeave, pnlTop_00.MouseLeave, pnlTop_01.MouseLeave, pnlBottom_00.MouseLeave, pnlBottom_01.MouseLeave, pnlVertical_00.MouseLeave, pnlVertical_01.MouseLeave
    Dim box As Windows.Forms.Panel = DirectCast(sender, Windows.Forms.Panel)
    ' Restores the panel to the control's own colour, so the panel blends back into it.
    box.BackColor = Me.BackColor
    box.BorderStyle = BorderStyle.None
  End Sub
  ''' <summary>
  ''' The panel's Name decides the alignment, so each _00/_01 pair acts as one button. Holding Ctrl
  ''' adds distribution along the axis the alignment keeps free: Left gives Vertical, Top gives
  ''' Horizontal. The test is exact equality, so Ctrl combined with Shift or Alt counts as no Ctrl.
  ''' A name matching none of the words leaves both values at None without solving or raising the
  ''' event.
  ''' </summary>
  Private Sub PanelButton_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlLeft_00.MouseClick, pnlLeft_01.MouseClick, pnlRight_00.MouseClick, pnlRight_01.MouseClick, pnlHorizontal_00.MouseClick, pnlHorizontal_01.MouseClick, pnlTop_00.MouseClick, pnlTop_01.MouseClick, pnlBottom_00.MouseClick, pnlBottom_01.MouseClick, pnlVertical_00.MouseClick, pnlVertical_01.MouseClick

    m_distribute = GH_Distribute.None
    m_align = GH_Align.None

    Dim control_key As Boolean = (Control.ModifierKeys = Keys.Control)
    Dim name As String = DirectCast(sender, Windows.Forms.Panel).Name

    If name.Contains("Left") Then
      m_align = GH_Align.Left
      If control_key Then m_distribute = GH_Distribute.Vertical
      SolvePreview()
    ElseIf name.Contains("Right") Then
      m_align = GH_Align.Right
      If control_key Then m_distribute = GH_Distribute.Vertical
      SolvePreview()
    ElseIf name.Contains("Top") Then
      m_align = GH_Align.Top
      If control_key Then m_distribute = GH_Distribute.Horizontal
      SolvePreview()
    ElseIf name.Contains("Bottom") Then
      m_align = GH_Align.Bottom
      If control_key Then m_distribute = GH_Distribute.Horizontal
      SolvePreview()
    ElseIf name.Contains("Vertical") Then
      m_align = GH_Align.Vertical
      If control_key Then m_distribute = GH_Distribute.Vertical
      SolvePreview()
    ElseIf name.Contains("Horizontal") Then
      m_align = GH_Align.Horizontal
      If control_key Then m_distribute = GH_Distribute.Horizontal
      SolvePreview()
    End If

  End Sub

  ''' <summary>
  ''' Only a left click on a region acts. Clicking empty preview space returns early and keeps the
  ''' previous choice.
  ''' </summary>
  Private Sub pnlPreview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlPreview.MouseDown
    Select Case e.Button
      Case MouseButtons.Left
        If (ActiveRegion Is Nothing) Then Return
        m_align = ActiveRegion.m_align
        If (Control.ModifierKeys = Keys.Control) Then
          Select Case m_align
            ' Matches the button mapping: a horizontal edge or axis distributes horizontally, and
            ' a vertical one distributes vertically.
            Case GH_Align.Top, GH_Align.Bottom, GH_Align.Horizontal : m_distribute = GH_Distribute.Horizontal
            Case GH_Align.Left, GH_Align.Right, GH_Align.Vertical : m_distribute = GH_Distribute.Vertical
          End Select
        Else
          m_distribute = GH_Distribute.None
        End If
        SolvePreview()
    End Select
  End Sub
  ''' <summary>
  ''' Maps the pixel point into the 100-unit square the regions are defined in. For example, on a
  ''' 200 by 200 panel the point (100, 50) tests as (50, 25).
  ''' </summary>
  Private Sub pnlPreview_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlPreview.MouseMove
    Dim base As New Rectangle(0, 0, 100, 100)
    Dim target As Rectangle = pnlPreview.ClientRectangle
    ' The first containing region wins, in the order CreateRegions added them.
    For Each region As GH_ClickableRegion In m_regions
      If (region.Contains(e.Location, base, target)) Then
        ' The ActiveRegion setter repaints only when the region actually changes.
        ActiveRegion = region
        Return
      End If
    Next
    ActiveRegion = Nothing
  End Sub
  Private Sub pnlPreview_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlPreview.MouseLeave
    ' Clears the hover fill once the mouse leaves the panel.
    ActiveRegion = Nothing
  End Sub

#End Region

  Private Sub pnlPreview_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlPreview.Paint
    Dim bounds As Rectangle = pnlPreview.ClientRectangle
    ' Shrinks the rectangle by one pixel, because DrawRectangle covers Width+1 by Height+1 pixels.
    ' Without this the right and bottom border lines would fall outside the client area.
    bounds.Width -= 1
    bounds.Height -= 1

    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
    e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

    ' The background hatch alternates the control colour with a colour offset from it by -20.
    Dim B As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.DarkDownwardDiagonal, Me.BackColor, GH_GraphicsUtil.Colour_Offset(Me.BackColor, -20))
    e.Graphics.FillRectangle(B, bounds)
    B.Dispose()

    DrawRegions(e.Graphics, bounds)

    Dim shape_boxes As New List(Of Rectangle)
    For i As Int32 = 0 To m_solution.Count - 1
      ' Converts each solved unit box into a pixel rectangle inside bounds.
      shape_boxes.Add(RemapBox(m_solution(i), bounds))
    Next

    ' The thick black contour is drawn first and the fill goes over it. Only the outer half of the
    ' 5-pixel stroke stays visible, which gives each shape an outline.
    DrawShapeContour(e.Graphics, shape_boxes)
    DrawShapeBackground(e.Graphics, shape_boxes)
    DrawShapeHighlights(e.Graphics, shape_boxes)

    e.Graphics.ResetClip()

    ' The shadow and border are painted last, so they sit over the regions and shapes.
    GH_GraphicsUtil.ShadowRectangle(e.Graphics, bounds, 20, 50)
    e.Graphics.DrawRectangle(Pens.Black, bounds)

  End Sub

  ''' <summary>
  ''' Scales a unit box into rec. For example, (0.2, 0.1, 0.1, 0.1) in a rectangle at (0, 0) sized
  ''' 199 by 199 becomes about (39.8, 19.9, 19.9, 19.9) before conversion to integers.
  ''' </summary>
  Private Function RemapBox(ByVal box As RectangleF, ByVal rec As Rectangle) As Rectangle
    box.X = rec.X + box.X * rec.Width
    box.Y = rec.Y + box.Y * rec.Height
    box.Width *= rec.Width
    box.Height *= rec.Height
    Return GH_Convert.ToRectangle(box)
  End Function
  Private Sub DrawShapeContour(ByVal G As Graphics, ByVal boxes As IEnumerable(Of Rectangle))
    Dim pn As New Pen(Color.Black, 5.0F)
    For Each box As Rectangle In boxes
      G.DrawEllipse(pn, box)
    Next
    pn.Dispose()
  End Sub
  Private Sub DrawShapeBackground(ByVal G As Graphics, ByVal boxes As IEnumerable(Of Rectangle))
    For Each box As Rectangle In boxes
      G.FillEllipse(Brushes.OrangeRed, box)
    Next
  End Sub
  Private Sub DrawShapeEdges(ByVal G As Graphics, ByVal boxes As IEnumerable(Of Rectangle))
    Dim p1 As New Pen(Color.FromArgb(150, Color.White))
    Dim p2 As New Pen(Color.FromArgb(50, Color.Black))

    For Each box As Rectangle In boxes
      box.Inflate(-1, -1)
      G.DrawArc(p1, box, 135, 180)
      G.DrawArc(p2, box, 315, 180)
    Next

    p1.Dispose()
    p2.Dispose()
  End Sub
  Private Sub DrawShapeHighlights(ByVal G As Graphics, ByVal boxes As IEnumerable(Of Rectangle))
    Dim b As New SolidBrush(Color.FromArgb(150, Color.White))

    G.InterpolationMode = Drawing2D.InterpolationMode.Bicubic

    For Each box As Rectangle In boxes
      box.Inflate(1, 1)
      box.Offset(1, 1)
    Next

    b.Dispose()
  End Sub

#Region "Menu"
  ''' <summary>
  ''' A hover/click shape on the preview, paired with the alignment a click on it selects.
  ''' </summary>
  Private Class GH_ClickableRegion
    Public m_region As GH_GDI_PolyArc = Nothing
    Private m_path As Drawing2D.GraphicsPath = Nothing
    Public m_align As GH_Align = GH_Align.None

    ''' <summary>
    ''' Built from m_region on first use and then cached, so m_region must be set first. The cached
    ''' path stays in the 100-unit base coordinates that Contains expects.
    ''' </summary>
    Public ReadOnly Property Path() As Drawing2D.GraphicsPath
      Get
        If (m_path Is Nothing) Then m_path = m_region.ToPath()
        Return m_path
      End Get
    End Property
    ''' <summary>
    ''' Scales pt from target_region into base_region and tests it against the base-space path. For
    ''' example, with target (0, 0, 200, 200) and base (0, 0, 100, 100), the point (150, 100)
    ''' becomes (75, 50).
    ''' </summary>
    Public Function Contains(ByVal pt As PointF, ByVal base_region As Rectangle, ByVal target_region As Rectangle) As Boolean
      Dim rel_X As Single = (pt.X - target_region.X) / target_region.Width
      Dim rel_Y As Single = (pt.Y - target_region.Y) / target_region.Height
      Dim pX As Single = base_region.X + rel_X * base_region.Width
      Dim pY As Single = base_region.Y + rel_Y * base_region.Height
      Return Path.IsVisible(pX, pY)
    End Function
  End Class
  ''' <summary>
  ''' Filled once by CreateRegions. The order here is the hit-test priority in pnlPreview_MouseMove.
  ''' </summary>
  Private m_regions As New List(Of GH_ClickableRegion)
  ''' <summary>
  ''' The region under the mouse, or Nothing. Write it only through ActiveRegion, so the preview
  ''' repaints.
  ''' </summary>
  Private m_hover_region As GH_ClickableRegion = Nothing

  ''' <summary>
  ''' Draws the outline of every clickable region, scaled from the base square onto bounds, and
  ''' fills the one under the mouse.
  ''' </summary>
  Private Sub DrawRegions(ByVal G As Graphics, ByVal bounds As Rectangle)
    Dim xform As New Drawing2D.Matrix()
    xform.Translate(bounds.X, bounds.Y)
    xform.Scale(bounds.Width / 100.0F, bounds.Height / 100.0F)
    For Each region As GH_ClickableRegion In m_regions
      ' Transforms a clone, so the cached Path keeps its base coordinates for hit testing.
      Using path As Drawing2D.GraphicsPath = DirectCast(region.Path.Clone(), Drawing2D.GraphicsPath)
        path.Transform(xform)
        If region Is m_hover_region Then
          Using fill As New SolidBrush(Color.FromArgb(80, Color.LightBlue))
            G.FillPath(fill, path)
          End Using
        End If
        G.DrawPath(Pens.Gray, path)
      End Using
    Next
    xform.Dispose()
  End Sub

  Private Property ActiveRegion() As GH_ClickableRegion
    Get
      Return m_hover_region
    End Get
    Set(ByVal value As GH_ClickableRegion)
      ' Skipping unchanged values avoids repainting on every mouse move within one region.
      If (value Is m_hover_region) Then Return
      m_hover_region = value
      pnlPreview.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' All shapes use a 100 by 100 square, the same square that pnlPreview_MouseMove and DrawRegions
  ''' scale to and from.
  ''' </summary>
  Private Sub CreateRegions()
    AppendAlignLeftRegion()
    AppendAlignRightRegion()
    AppendAlignTopRegion()
    AppendAlignBottomRegion()
    AppendAlignNoneRegion()

    AppendAlignVerticalRegions()
    AppendAlignHorizontalRegions()
  End Sub

  ''' <summary>
  ''' Closed outline along the left edge, reaching from x = 0 to about 26.667. A click on it selects
  ''' Left.
  ''' </summary>
  Private Sub AppendAlignLeftRegion()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(26.667, 66.667, 21.953, 78.047, 0, 1)
    pa.AppendLine(21.953, 78.047, 9.428, 90.572)
    pa.AppendArc(9.428, 90.572, 0, 86.667, -0.707, 0.707)
    pa.AppendLine(0, 86.667, 0, 13.333)
    pa.AppendArc(0, 13.333, 9.428, 9.428, 0, -1)
    pa.AppendLine(9.428, 9.428, 21.953, 21.953)
    pa.AppendArc(21.953, 21.953, 26.667, 33.333, 0.707, 0.707)
    pa.AppendArc(26.667, 33.333, 20, 40, 0, 1)
    pa.AppendLine(20, 40, 16.667, 40)
    pa.AppendArc(16.667, 40, 6.667, 50, -1, 0)
    pa.AppendArc(6.667, 50, 16.667, 60, 0, 1)
    pa.AppendLine(16.667, 60, 20, 60)
    pa.AppendArc(20, 60, 26.667, 66.667, 1, 0)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.Left})
  End Sub
  ''' <summary>
  ''' Mirror image of the Left shape about x = 50; for example, 78.047 = 100 - 21.953.
  ''' </summary>
  Private Sub AppendAlignRightRegion()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(78.047, 78.047, 73.333, 66.667, -0.707, -0.707)
    pa.AppendArc(73.333, 66.667, 80, 60, 0, -1)
    pa.AppendLine(80, 60, 83.333, 60)
    pa.AppendArc(83.333, 60, 93.333, 50, 1, 0)
    pa.AppendArc(93.333, 50, 83.333, 40, 0, -1)
    pa.AppendLine(83.333, 40, 80, 40)
    pa.AppendArc(80, 40, 73.333, 33.333, -1, 0)
    pa.AppendArc(73.333, 33.333, 78.047, 21.953, 0, -1)
    pa.AppendLine(78.047, 21.953, 90.572, 9.428)
    pa.AppendArc(90.572, 9.428, 100, 13.333, 0.707, -0.707)
    pa.AppendLine(100, 13.333, 100, 86.667)
    pa.AppendArc(100, 86.667, 90.572, 90.572, 0, 1)
    pa.AppendLine(90.572, 90.572, 78.047, 78.047)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.Right})
  End Sub
  ''' <summary>
  ''' Outline along the top edge, from y = 0 to about 26.667. A click on it selects Top.
  ''' </summary>
  Private Sub AppendAlignTopRegion()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(60, 16.667, 50, 6.667, 0, -1)
    pa.AppendArc(50, 6.667, 40, 16.667, -1, 0)
    pa.AppendLine(40, 16.667, 40, 20)
    pa.AppendArc(40, 20, 33.333, 26.667, 0, 1)
    pa.AppendArc(33.333, 26.667, 21.953, 21.953, -1, 0)
    pa.AppendLine(21.953, 21.953, 9.428, 9.428)
    pa.AppendArc(9.428, 9.428, 13.333, 0, -0.707, -0.707)
    pa.AppendLine(13.333, 0, 86.667, 0)
    pa.AppendArc(86.667, 0, 90.572, 9.428, 1, 0)
    pa.AppendLine(90.572, 9.428, 78.047, 21.953)
    pa.AppendArc(78.047, 21.953, 66.667, 26.667, -0.707, 0.707)
    pa.AppendArc(66.667, 26.667, 60, 20, -1, 0)
    pa.AppendLine(60, 20, 60, 16.667)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.Top})
  End Sub
  ''' <summary>
  ''' Mirror image of the Top shape about y = 50, mapped to Bottom.
  ''' </summary>
  Private Sub AppendAlignBottomRegion()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(40, 83.333, 50, 93.333, 0, 1)
    pa.AppendArc(50, 93.333, 60, 83.333, 1, 0)
    pa.AppendLine(60, 83.333, 60, 80)
    pa.AppendArc(60, 80, 66.667, 73.333, 0, -1)
    pa.AppendArc(66.667, 73.333, 78.047, 78.047, 1, 0)
    pa.AppendLine(78.047, 78.047, 90.572, 90.572)
    pa.AppendArc(90.572, 90.572, 86.667, 100, 0.707, 0.707)
    pa.AppendLine(86.667, 100, 13.333, 100)
    pa.AppendArc(13.333, 100, 9.428, 90.572, -1, 0)
    pa.AppendLine(9.428, 90.572, 21.953, 78.047)
    pa.AppendArc(21.953, 78.047, 33.333, 73.333, 0.707, -0.707)
    pa.AppendArc(33.333, 73.333, 40, 80, 1, 0)
    pa.AppendLine(40, 80, 40, 83.333)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.Bottom})
  End Sub
  ''' <summary>
  ''' Central shape lying between 26.667 and 73.333 on both axes. It maps to None, so clicking it
  ''' clears the alignment.
  ''' </summary>
  Private Sub AppendAlignNoneRegion()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(66.667, 73.333, 55.286, 68.619, -1, 0)
    pa.AppendLine(55.286, 68.619, 55, 68.333)
    pa.AppendArc(55, 68.333, 45, 68.333, -0.707, -0.707)
    pa.AppendLine(45, 68.333, 44.714, 68.619)
    pa.AppendArc(44.714, 68.619, 33.333, 73.333, -0.707, 0.707)
    pa.AppendArc(33.333, 73.333, 26.667, 66.667, -1, 0)
    pa.AppendArc(26.667, 66.667, 31.381, 55.286, 0, -1)
    pa.AppendLine(31.381, 55.286, 31.667, 55)
    pa.AppendArc(31.667, 55, 31.667, 45, 0.707, -0.707)
    pa.AppendLine(31.667, 45, 31.381, 44.714)
    pa.AppendArc(31.381, 44.714, 26.667, 33.333, -0.707, -0.707)
    pa.AppendArc(26.667, 33.333, 33.333, 26.667, 0, -1)
    pa.AppendArc(33.333, 26.667, 44.714, 31.381, 1, 0)
    pa.AppendLine(44.714, 31.381, 45, 31.667)
    pa.AppendArc(45, 31.667, 55, 31.667, 0.707, 0.707)
    pa.AppendLine(55, 31.667, 55.286, 31.381)
    pa.AppendArc(55.286, 31.381, 66.667, 26.667, 0.707, -0.707)
    pa.AppendArc(66.667, 26.667, 73.333, 33.333, 1, 0)
    pa.AppendArc(73.333, 33.333, 68.619, 44.714, 0, 1)
    pa.AppendLine(68.619, 44.714, 68.333, 45)
    pa.AppendArc(68.333, 45, 68.333, 55, -0.707, 0.707)
    pa.AppendLine(68.333, 55, 68.619, 55.286)
    pa.AppendArc(68.619, 55.286, 73.333, 66.667, 0.707, 0.707)
    pa.AppendArc(73.333, 66.667, 66.667, 73.333, 0, 1)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.None})
  End Sub
  ''' <summary>
  ''' Two closed lobes, one near the top (y from 6.667 to 31.667) and one near the bottom (y from
  ''' 68.333 to 93.333). StartNewPath keeps them separate, so one region object covers both and
  ''' either lobe selects Vertical.
  ''' </summary>
  Private Sub AppendAlignVerticalRegions()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(50, 6.667, 60, 16.667, 1, 0)
    pa.AppendLine(60, 16.667, 60, 19.596)
    pa.AppendArc(60, 19.596, 55, 31.667, 0, 1)
    pa.AppendArc(55, 31.667, 45, 31.667, -0.707, 0.707)
    pa.AppendArc(45, 31.667, 40, 19.596, -0.707, -0.707)
    pa.AppendLine(40, 19.596, 40, 16.667)
    pa.AppendArc(40, 16.667, 50, 6.667, 0, -1)

    pa.StartNewPath()

    pa.AppendArc(50, 93.333, 40, 83.333, -1, 0)
    pa.AppendLine(40, 83.333, 40, 80.404)
    pa.AppendArc(40, 80.404, 45, 68.333, 0, -1)
    pa.AppendArc(45, 68.333, 55, 68.333, 0.707, -0.707)
    pa.AppendArc(55, 68.333, 60, 80.404, 0.707, 0.707)
    pa.AppendLine(60, 80.404, 60, 83.333)
    pa.AppendArc(60, 83.333, 50, 93.333, 0, 1)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.Vertical})
  End Sub
  ''' <summary>
  ''' Same construction as the vertical pair, turned onto the left and right sides. Either lobe
  ''' selects Horizontal.
  ''' </summary>
  Private Sub AppendAlignHorizontalRegions()
    Dim pa As New GH_GDI_PolyArc
    pa.AppendArc(6.667, 50, 16.667, 40, 0, -1)
    pa.AppendLine(16.667, 40, 19.596, 40)
    pa.AppendArc(19.596, 40, 31.667, 45, 1, 0)
    pa.AppendArc(31.667, 45, 31.667, 55, 0.707, 0.707)
    pa.AppendArc(31.667, 55, 19.596, 60, -0.707, 0.707)
    pa.AppendLine(19.596, 60, 16.667, 60)
    pa.AppendArc(16.667, 60, 6.667, 50, -1, 0)

    pa.StartNewPath()

    pa.AppendArc(93.333, 50, 83.333, 60, 0, 1)
    pa.AppendLine(83.333, 60, 80.404, 60)
    pa.AppendArc(80.404, 60, 68.333, 55, -1, 0)
    pa.AppendArc(68.333, 55, 68.333, 45, -0.707, -0.707)
    pa.AppendArc(68.333, 45, 80.404, 40, 0.707, -0.707)
    pa.AppendLine(80.404, 40, 83.333, 40)
    pa.AppendArc(83.333, 40, 93.333, 50, 1, 0)
    m_regions.Add(New GH_ClickableRegion With {.m_region = pa, .m_align = GH_Align.Horizontal})
  End Sub

#End Region

End Class


End Namespace
