' Shared drawing helpers for the ribbon, in a class that cannot be instantiated. It holds size
' constants and one cached centred string format. It also builds vertical gradient brushes for tab
' panes and edges, plus GraphicsPath outlines for rounded panels, their bottom bar, drop-down bars
' and a merged tab-grip and content shape. PanelCornerRadius and TabGripHeight feed most of these,
' so changing those shared fields reshapes every later path and brush.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Ribbon
  Public NotInheritable Class GH_RibbonPainter
#Region "Members"
    ''' <summary>
    ''' Mutable shared fields: a change affects every path and brush created afterwards.
    ''' </summary>
    Public Shared PanelBarHeight As Integer = 14
    Public Shared PanelCornerRadius As Integer = 4
    Public Shared TabGripHeight As Integer = 22
#End Region

#Region "Constructors"
    Private Sub New()

    End Sub
#End Region
#Region "Shared Brushes"
    Public Shared ReadOnly Property Format_Center() As StringFormat
      Get
        ' The static local caches one StringFormat. It is built on first access and the same
        ' instance is returned to every caller afterwards.
        Static fmt As StringFormat
        If (fmt IsNot Nothing) Then Return fmt

        fmt = New StringFormat(StringFormatFlags.NoWrap)
        fmt.Alignment = StringAlignment.Center
        fmt.LineAlignment = StringAlignment.Center
        fmt.Trimming = StringTrimming.EllipsisCharacter
        Return fmt
      End Get
    End Property

#End Region
#Region "Background"
    Public Shared Function TabPaneBrush(ByVal rec As Rectangle, ByVal bg As System.Drawing.Color) As System.Drawing.Brush
      Dim blend As New Drawing2D.ColorBlend(4)

      blend.Colors(0) = GH_GraphicsUtil.ScaleColour(bg, 1.2)
      blend.Colors(1) = GH_GraphicsUtil.ScaleColour(bg, 1.1)
      blend.Colors(2) = GH_GraphicsUtil.ScaleColour(bg, 0.9)
      blend.Colors(3) = bg
      blend.Positions(0) = 0
      ' Stops are tied to the grip height. With TabGripHeight 22 and rec.Height 100 they fall at
      ' 0, 0.12, 0.23 and 1, so the colour fades from 1.2x to 1.1x the background across the grip,
      ' is 0.9x just below it, and is the plain background at the bottom.
      blend.Positions(1) = (TabGripHeight - 10) / rec.Height
      blend.Positions(2) = (TabGripHeight + 1) / rec.Height
      blend.Positions(3) = 1

      ' Horizontal inflation leaves a vertical gradient unchanged. The Red and Orange end colours
      ' are replaced by InterpolationColors.
      rec.Inflate(100, 0)

      Dim br As New LinearGradientBrush(rec, Color.Red, Color.Orange, LinearGradientMode.Vertical)
      br.InterpolationColors = blend

      Return br
    End Function
    Public Shared Function TabEdgeBrush(ByVal rec As Rectangle) As System.Drawing.Brush
      rec.Inflate(100, 0)
      ' Fades from 100-alpha black at the top to fully transparent at the bottom. TileFlipXY
      ' mirrors the gradient outside the rectangle instead of repeating it.
      Dim br As New Drawing2D.LinearGradientBrush(rec, Color.FromArgb(100, Color.Black), Color.FromArgb(0, Color.Black), Drawing2D.LinearGradientMode.Vertical)
      br.WrapMode = Drawing2D.WrapMode.TileFlipXY
      Return br
    End Function
#End Region

#Region "Outlines"
    Private Shared Function RoundedRectanglePath(ByVal rec As Rectangle, ByVal cRadius As Integer) As GraphicsPath
      ' Each corner is a quarter arc in a square of side 2*radius, traced clockwise from the top
      ' left. CloseAllFigures joins the arcs with straight edges.
      Dim diameter As Integer = 2 * cRadius

      Dim path As New GraphicsPath()
      path.AddArc(rec.X, rec.Y, diameter, diameter, 180, 90)
      path.AddArc(rec.Right - diameter, rec.Y, diameter, diameter, 270, 90)
      path.AddArc(rec.Right - diameter, rec.Bottom - diameter, diameter, diameter, 0, 90)
      path.AddArc(rec.X, rec.Bottom - diameter, diameter, diameter, 90, 90)
      path.CloseAllFigures()
      Return path
    End Function
    Public Shared Function PanelOuterBorder(ByVal rec As Rectangle) As GraphicsPath
      Return RoundedRectanglePath(rec, PanelCornerRadius)
    End Function
    Public Shared Function PanelInnerBorder(ByVal rec As Rectangle) As GraphicsPath
      ' Shrunk by one pixel with a radius one smaller, so it follows the outer border one pixel
      ' inside.
      rec.Inflate(-1, -1)
      Return RoundedRectanglePath(rec, PanelCornerRadius - 1)
    End Function

    Public Shared Function PanelBottomBar(ByVal rec As Rectangle) As GraphicsPath
      Dim diameter As Integer = 2 * PanelCornerRadius
      Dim path As New GraphicsPath
      ' The bar's top edge sits half a pixel down. With PanelBarHeight 14 and rec.Bottom 100 the
      ' line lies at y 86.5, and only the two bottom corners are rounded.
      path.AddLine(rec.X, rec.Bottom - PanelBarHeight + 0.5F, rec.Right, rec.Bottom - PanelBarHeight + 0.5F)
      path.AddArc(rec.Right - diameter, rec.Bottom - diameter, diameter, diameter, 0, 90)
      path.AddArc(rec.X, rec.Bottom - diameter, diameter, diameter, 90, 90)
      path.CloseAllFigures()
      Return path
    End Function
    Public Shared Function DropDownBar(ByVal rec As Rectangle) As GraphicsPath
      Dim diameter As Integer = 2 * PanelCornerRadius
      Dim gp As New GraphicsPath
      ' Mirror of the bottom bar: rounded top corners and a flat bottom edge.
      gp.AddArc(rec.X, rec.Y, diameter, diameter, 180, 90)
      gp.AddArc(rec.Right - diameter, rec.Y, diameter, diameter, 270, 90)
      gp.AddLine(rec.Right, rec.Bottom, rec.X, rec.Bottom)
      gp.CloseAllFigures()
      Return gp
    End Function

    Public Shared Function TabOuterBorder(ByVal GripRec As Rectangle, ByVal ContentRec As Rectangle) As GraphicsPath
      ' Corners are filleted at PanelCornerRadius+2, which is 6 with the default radius. The
      ' polygon assumes the grip sits directly above the content.
      Dim rad As Integer = PanelCornerRadius + 2

      Dim c_tl0 As New Point(GripRec.Left, GripRec.Top)
      Dim c_tr0 As New Point(GripRec.Right, GripRec.Top)
      Dim c_br0 As New Point(GripRec.Right, GripRec.Bottom)
      Dim c_bl0 As New Point(GripRec.Left, GripRec.Bottom)

      Dim c_tl1 As New Point(ContentRec.Left, ContentRec.Top)
      Dim c_tr1 As New Point(ContentRec.Right, ContentRec.Top)
      Dim c_br1 As New Point(ContentRec.Right, ContentRec.Bottom)
      Dim c_bl1 As New Point(ContentRec.Left, ContentRec.Bottom)

      Dim c_t1 As New Point(ContentRec.Left, GripRec.Top)
      Dim c_t2 As New Point(ContentRec.Right, GripRec.Top)

      Dim points() As Point = {c_tl1, c_tr1, c_br1, c_bl1, c_tl1}
      ' Without horizontal overlap between grip and content, only the content rectangle is
      ' outlined.
      If (c_tr0.X > c_tl1.X AndAlso c_tl0.X < c_tr1.X) Then
        ' A grip starting at or left of the content is clipped to the content's left edge; the
        ' next branch clips it on the right. For example, a grip spanning 10..60 over content
        ' spanning 0..200 takes the last branch, which traces up around the grip and back down.
        If (c_tl0.X <= c_tl1.X) Then
          points = {c_t1, c_tr0, c_br0, c_tr1, c_br1, c_bl1, c_t1}
        ElseIf (c_tr0.X >= c_tr1.X) Then
          points = {c_tl0, c_t2, c_br1, c_bl1, c_tl1, c_bl0, c_tl0}
        ElseIf (c_tl0.X > c_tl1.X AndAlso c_tr0.X < c_tr1.X) Then
          points = {c_tl0, c_tr0, c_br0, c_tr1, c_br1, c_bl1, c_tl1, c_bl0, c_tl0}
        End If
      End If

      ' If FilletPolyline returns Nothing, the same points are closed into a sharp-cornered
      ' polygon instead.
      Dim gp As GraphicsPath = GH_GDI_Util.FilletPolyline(points, rad)
      If (gp IsNot Nothing) Then
        Return gp
      Else
        gp = New GraphicsPath
        gp.AddLines(points)
        gp.CloseAllFigures()
        Return gp
      End If
    End Function
#End Region
  End Class
End Namespace
