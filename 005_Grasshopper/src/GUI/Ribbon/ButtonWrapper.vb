' Provides two pieces of ribbon UI code. The first is a double-buffered layout menu row that
' tracks which of three hot regions the mouse is over: a visibility toggle on the left, and edit
' and delete buttons on the right. The second is a static painter that builds gradient brushes and
' rounded outline paths for ribbon tabs and panels. The region properties are computed from
' ClientRectangle on every call, so they follow any resize without extra bookkeeping. Corner and
' bar sizes all come from Global_Proc.UiAdjust.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Ribbon
Public Class GH_LayoutMenuItem
  Inherits GH_DoubleBufferedPanel

  ''' <summary>
  ''' Identifies the hot region under the cursor; None means the label area or outside the control.
  ''' </summary>
  Private Enum Element
    None
    Visible
    Close
    Edit
  End Enum


  Private m_ribbon As GH_Ribbon
  Private m_layout As String
  ''' <summary>
  ''' The region currently under the mouse; MouseMove compares against it so a repaint happens only
  ''' when the hovered region changes.
  ''' </summary>
  Private m_hover As Element = Element.None

  ''' <summary>
  ''' Each pair of shared bitmaps holds the inactive (0) and active (1) image of one button, loaded
  ''' once for all instances.
  ''' </summary>
  Private Shared m_edit0 As Drawing.Bitmap = My.Resources.Res_GUI.LayoutEditInactive_20x20
  Private Shared m_edit1 As Drawing.Bitmap = My.Resources.Res_GUI.LayoutEditActive_20x20

  Private Shared m_close0 As Drawing.Bitmap = My.Resources.Res_GUI.LayoutDeleteInactive_20x20
  Private Shared m_close1 As Drawing.Bitmap = My.Resources.Res_GUI.LayoutDeleteActive_20x20

  Private Shared m_visible0 As Drawing.Bitmap = My.Resources.Res_GUI.LayoutInvisible_20x20
  Private Shared m_visible1 As Drawing.Bitmap = My.Resources.Res_GUI.LayoutVisible_20x20

  Public Property Ribbon As GH_Ribbon
    Get
      Return m_ribbon
    End Get
    Set(ByVal value As GH_Ribbon)
      m_ribbon = value
    End Set
  End Property
  Public Property LayoutFile As String
    Get
      Return m_layout
    End Get
    Set(ByVal value As String)
      m_layout = value
    End Set
  End Property

  ''' <summary>
  ''' Both entering and leaving reset the hover state, so no button stays highlighted after the
  ''' cursor passes over the edge.
  ''' </summary>
  Private Sub GH_DocumentMdiItem_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
    m_hover = Element.None
    Invalidate()
  End Sub
  Private Sub GH_DocumentMdiItem_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
    m_hover = Element.None
    Invalidate()
  End Sub
  Private Sub GH_DocumentMdiItem_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
    ' Regions are tested in a fixed order (visible, edit, close) and the first match wins; if
    ' regions ever overlap, the earlier one takes priority.
    If (VisibleRegion.Contains(e.Location)) Then
      If (m_hover <> Element.Visible) Then
        m_hover = Element.Visible
        Invalidate()
      End If
    ElseIf (EditRegion.Contains(e.Location)) Then
      If (m_hover <> Element.Edit) Then
        m_hover = Element.Edit
        Invalidate()
      End If
    ElseIf (CloseRegion.Contains(e.Location)) Then
      If (m_hover <> Element.Close) Then
        m_hover = Element.Close
        Invalidate()
      End If
    Else
      If (m_hover <> Element.None) Then
        m_hover = Element.None
        Invalidate()
      End If
    End If
  End Sub

  Private Sub GH_LayoutMenuItem_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
  End Sub

  ''' <summary>
  ''' The visibility button is a 20-pixel strip starting 1 pixel in from the left edge and spanning
  ''' the full height.
  ''' </summary>
  Public ReadOnly Property VisibleRegion As Rectangle
    Get
      Dim rec_Box = ClientRectangle
      rec_Box.X += 1
      rec_Box.Width = 20
      Return rec_Box
    End Get
  End Property
  Public ReadOnly Property CloseRegion As Rectangle
    Get
      Dim rec_Box = ClientRectangle
      ' The delete button is 20 pixels wide and ends 2 pixels short of the right edge. For a
      ' 200-wide client it spans x 178 to 198.
      rec_Box.X = rec_Box.Right - 22
      rec_Box.Width = 20
      Return rec_Box
    End Get
  End Property
  Public ReadOnly Property EditRegion As Rectangle
    Get
      Dim rec_Close = CloseRegion
      ' The edit button is the delete button moved left by its width plus a 2-pixel gap. With the
      ' same 200-wide client it spans x 156 to 176.
      rec_Close.X -= (rec_Close.Width + 2)
      Return rec_Close
    End Get
  End Property
  Public ReadOnly Property LabelRegion As Rectangle
    Get
      Dim rec_Visible = VisibleRegion
      Dim rec_Edit = EditRegion
      Dim rec_Client = ClientRectangle
      ' The label fills the gap between the buttons with 2-pixel margins. For a 200-wide client it
      ' spans x 23 to 154.
      Return Rectangle.FromLTRB(rec_Visible.Right + 2, rec_Client.Top, rec_Edit.Left - 2, rec_Client.Bottom)
    End Get
  End Property

  Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
  End Sub
  Protected Overrides Sub OnPaint(e As PaintEventArgs)
  End Sub

End Class
''' <summary>
''' The private constructor makes this a static-only helper class.
''' </summary>
Public NotInheritable Class GH_RibbonPainter
  Private Sub New()
  End Sub

  Public Shared Function TabPaneBrush(ByVal rec As Rectangle, ByVal bg As Color) As Brush
    Dim cblend = New Drawing2D.ColorBlend(4)
    ' Stops go from 20% brighter at the top to the base colour at the bottom. The brighter band
    ' ends just above the grip height.
    cblend.Colors(0) = GH_GraphicsUtil.ScaleColour(bg, 1.2)
    cblend.Colors(1) = GH_GraphicsUtil.ScaleColour(bg, 1.1)
    cblend.Colors(2) = GH_GraphicsUtil.ScaleColour(bg, 0.9)
    cblend.Colors(3) = bg
    cblend.Positions(0) = 0.0F
    ' Positions are fractions of rec.Height. With TabGripHeight 22 and a height of 100, the middle
    ' stops fall at 0.12 and 0.23.
    cblend.Positions(1) = CType(((GH_RibbonPainter.TabGripHeight - 10) / rec.Height), Single)
    cblend.Positions(2) = CType(((GH_RibbonPainter.TabGripHeight + 1) / rec.Height), Single)
    cblend.Positions(3) = 1.0F

    ' Inflate widens the rectangle only horizontally, so the vertical stop fractions computed
    ' above still match the height. The red and orange arguments are replaced by
    ' InterpolationColors.
    rec.Inflate(100, 0)
    Dim brsh = New Drawing2D.LinearGradientBrush(rec, Color.Red, Color.Orange, Drawing2D.LinearGradientMode.Vertical)
    brsh.InterpolationColors = cblend
    Return brsh
  End Function
  Public Shared Function TabEdgeBrush(ByVal rec As Rectangle) As Brush
    rec.Inflate(100, 0)
    ' Black fades from alpha 100 at the top to fully transparent at the bottom. TileFlipXY mirrors
    ' the gradient outside the rectangle instead of repeating a hard edge.
    Dim brsh = New Drawing2D.LinearGradientBrush(rec, Color.FromArgb(100, Color.Black), Color.FromArgb(0, Color.Black), Drawing2D.LinearGradientMode.Vertical)
    brsh.WrapMode = Drawing2D.WrapMode.TileFlipXY

    Return brsh
  End Function

  ''' <summary>
  ''' Adds four quarter arcs clockwise from the top-left corner. CloseAllFigures then supplies the
  ''' straight edges between them.
  ''' </summary>
  Private Shared Function RoundedRectanglePath(ByVal rec As Rectangle, ByVal cRadius As Integer) As Drawing2D.GraphicsPath
    Dim diameter As Integer = 2 * cRadius
    Dim path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
    path.AddArc(rec.X, rec.Y, diameter, diameter, 180, 90)
    path.AddArc(rec.Right - diameter, rec.Y, diameter, diameter, 270, 90)
    path.AddArc(rec.Right - diameter, rec.Bottom - diameter, diameter, diameter, 0, 90)
    path.AddArc(rec.X, rec.Bottom - diameter, diameter, diameter, 90, 90)
    path.CloseAllFigures()
    Return path
  End Function
  Public Shared Function PanelOuterBorder(ByVal rec As Rectangle) As Drawing2D.GraphicsPath
    Return RoundedRectanglePath(rec, GH_RibbonPainter.PanelCornerRadius)
  End Function
  Public Shared Function PanelInnerBorder(ByVal rec As Rectangle) As Drawing2D.GraphicsPath
    ' Shrinking both the rectangle and the radius by 1 keeps the inner outline concentric with the
    ' outer one.
    rec.Inflate(-1, -1)
    Return RoundedRectanglePath(rec, GH_RibbonPainter.PanelCornerRadius - 1)
  End Function
  Public Shared Function PanelBottomBar(ByVal rec As Rectangle) As Drawing2D.GraphicsPath
    ' Rectangles too short to hold a separate bottom bar get a fully rounded outline instead.
    If (rec.Height < Global_Proc.UiAdjust(28)) Then Return RoundedRectanglePath(rec, GH_RibbonPainter.PanelCornerRadius)

    Dim diameter As Integer = 2 * GH_RibbonPainter.PanelCornerRadius
    Dim path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
    ' The top edge of the bar lies PanelBarHeight above the bottom, offset by half a unit. Only
    ' the bottom corners are rounded.
    path.AddLine(rec.X, rec.Bottom - GH_RibbonPainter.PanelBarHeight + 0.5F, rec.Right, rec.Bottom - GH_RibbonPainter.PanelBarHeight + 0.5F)
    path.AddArc(rec.Right - diameter, rec.Bottom - diameter, diameter, diameter, 0, 90)
    path.AddArc(rec.X, rec.Bottom - diameter, diameter, diameter, 90, 90)
    path.CloseAllFigures()
    Return path
  End Function
  ''' <summary>
  ''' This is the mirror of the bottom bar: the top corners are rounded and the bottom edge is a
  ''' straight line.
  ''' </summary>
  Public Shared Function DropDownBar(ByVal rec As Rectangle) As Drawing2D.GraphicsPath
    Dim diameter As Integer = 2 * GH_RibbonPainter.PanelCornerRadius
    Dim path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath()
    path.AddArc(rec.X, rec.Y, diameter, diameter, 180, 90)
    path.AddArc(rec.Right - diameter, rec.Y, diameter, diameter, 270, 90)
    path.AddLine(rec.Right, rec.Bottom, rec.X, rec.Bottom)
    path.CloseAllFigures()
    Return path
  End Function

  Public Shared ReadOnly Property PanelBarHeight As Integer
    Get
      Return Global_Proc.UiAdjust(14)
    End Get
  End Property
  Public Shared ReadOnly Property PanelCornerRadius As Integer
    Get
      Return Global_Proc.UiAdjust(4)
    End Get
  End Property

  Public Shared ReadOnly Property TabGripHeight As Integer
    Get
      Return Global_Proc.UiAdjust(22)
    End Get
  End Property
  ''' <summary>
  ''' Outlines the content rectangle and, when the grip overlaps it horizontally, merges the grip
  ''' into the outline. The merged outline is then filleted with a radius 2 units larger than the
  ''' panel corners.
  ''' </summary>
  Public Shared Function TabOuterBorder(ByVal GripRec As Rectangle, ByVal ContentRec As Rectangle) As Drawing2D.GraphicsPath
    Dim cRadius = GH_RibbonPainter.PanelCornerRadius + Global_Proc.UiAdjust(2)

    Dim GripTopLeft = New Point(GripRec.Left, GripRec.Top)
    Dim GripTopRight = New Point(GripRec.Right, GripRec.Top)
    Dim GripBottomRight = New Point(GripRec.Right, GripRec.Bottom)
    Dim GripBottomLeft = New Point(GripRec.Left, GripRec.Bottom)
    Dim ContentTopLeft = New Point(ContentRec.Left, ContentRec.Top)
    Dim ContentTopRight = New Point(ContentRec.Right, ContentRec.Top)
    Dim ContentBottomRight = New Point(ContentRec.Right, ContentRec.Bottom)
    Dim ContentBottomLeft = New Point(ContentRec.Left, ContentRec.Bottom)

    Dim GripTopLeftContentTopLeft = New Point(ContentRec.Left, GripRec.Top)
    Dim GripTopRightContentTopRight = New Point(ContentRec.Right, GripRec.Top)

    Dim corners As Point() = {ContentTopLeft, ContentTopRight, ContentBottomRight, ContentBottomLeft, ContentTopLeft}
    ' A grip with zero width, or one lying entirely beside the content, leaves the plain content
    ' rectangle.
    If (GripRec.Width > 0 AndAlso GripTopRight.X > ContentTopLeft.X AndAlso GripTopLeft.X < ContentTopRight.X) Then
      ' If the grip reaches past the content's left edge, the outline starts at the content's left
      ' edge on the grip's top. The next case does the same on the right, and the last handles a
      ' grip lying strictly inside the content width.
      If (GripTopLeft.X <= ContentTopLeft.X) Then
        corners = {GripTopLeftContentTopLeft, GripTopRight, GripBottomRight, ContentTopRight, ContentBottomRight, ContentBottomLeft, GripTopLeftContentTopLeft}
      ElseIf (GripTopRight.X >= ContentTopRight.X) Then
        corners = {GripTopLeft, GripTopRightContentTopRight, ContentBottomRight, ContentBottomLeft, ContentTopLeft, GripBottomLeft, GripTopLeft}
      ElseIf (GripTopLeft.X > ContentTopLeft.X AndAlso GripTopRight.X < ContentTopRight.X) Then
        corners = {GripTopLeft, GripTopRight, GripBottomRight, ContentTopRight, ContentBottomRight, ContentBottomLeft, ContentTopLeft, GripBottomLeft, GripTopLeft}
      End If
    End If

    Dim path = GH_GDI_Util.FilletPolyline(corners, cRadius)
    ' When FilletPolyline returns Nothing, the same corners are used as a sharp-cornered closed
    ' polygon.
    If (path IsNot Nothing) Then
      Return path
    Else
      path = New Drawing2D.GraphicsPath()
      path.AddLines(corners)
      path.CloseAllFigures()
      Return path
    End If
  End Function

End Class
End Namespace
