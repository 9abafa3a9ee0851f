' Paints the canvas layers through the owning canvas's Graphics object: the background, per-object
' rendering, pivot markers, recipient cones, phase labels and the placeholder screens. The caller
' runs DrawBackground first and then the later layers, and each later call paints over what came
' before. Wires come from DrawConnection, which builds a Bezier path with ConnectionPath and a pen
' from GenerateWirePen; that pen's type and empty flag can come from SpecialWireType, and its
' colour comes from GenerateWirePen_Fill. Grid spacing and colours live in per-instance fields and
' the nested EH_Palette. The wire-style and background switches are shared fields read from the
' settings server.
Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Plugin

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' Every drawing call goes through m_Canvas.Graphics, so methods that reset or replace the
  ''' transform store it and restore it before returning.
  ''' </summary>
  Public Class EH_Painter

#Region "Members"
    ''' <summary>
    ''' Grid spacing in canvas units: a horizontal line every 50 units and a vertical line every 150
    ''' units.
    ''' </summary>
    Protected m_RowHeight As Integer = 50
    Protected m_RulerWidth As Integer = 20
    Protected m_ColumnWidth As Integer = 150
    ''' <summary>
    ''' The painter owns this palette instance and exposes it read-only, but callers can still
    ''' change its public colour fields in place.
    ''' </summary>
    Protected m_Palette As New EH_Palette
    Protected m_Canvas As EH_Canvas
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The owner is required because every rendering method reads m_Canvas.Graphics or
    ''' m_Canvas.Viewport.
    ''' </summary>
    Public Sub New(ByVal nOwner As EH_Canvas)
      If (nOwner Is Nothing) Then
        ASSERT_Util.ASSERT(New Guid("{C0AC4B93-B8D0-4fdd-9492-6215B1453E6D}"), "EH_Painter cannot be constructed without an EH_Canvas.")
      End If
      m_Canvas = nOwner
    End Sub
#End Region

#Region "Properties"
    Public Property ColumnWidth() As Integer
      Get
        Return m_ColumnWidth
      End Get
      Set(ByVal value As Integer)
        m_ColumnWidth = value
      End Set
    End Property
    Public Property RowHeight() As Integer
      Get
        Return m_RowHeight
      End Get
      Set(ByVal value As Integer)
        m_RowHeight = value
      End Set
    End Property
    Public Property RulerWidth() As Integer
      Get
        Return m_RulerWidth
      End Get
      Set(ByVal value As Integer)
        m_RulerWidth = value
      End Set
    End Property
    Public ReadOnly Property Palette() As EH_Palette
      Get
        Return m_Palette
      End Get
    End Property

    ''' <summary>
    ''' Read from the settings server once, when the class is first used; the setter below keeps the
    ''' settings value in sync.
    ''' </summary>
    Private Shared m_b_special_wires As Boolean = EH_InstanceServer.SettingsServer.GetValue("SpecialWires", False)
    Public Shared Property SpecialWires() As Boolean
      Get
        Return m_b_special_wires
      End Get
      Set(ByVal value As Boolean)
        ' Returning early on an unchanged value avoids a redundant write to the settings server.
        If (m_b_special_wires = value) Then Return
        m_b_special_wires = value
        EH_InstanceServer.SettingsServer.SetValue("SpecialWires", value)
      End Set
    End Property
    ''' <summary>
    ''' Sorts a data structure into a wire type through the ByRef outputs. Nothing or an empty
    ''' structure gives Static_Item and empty. More than one path gives Static_Tree, and it counts
    ''' as empty only when every branch has zero items. For example, branch counts 0, 0, 2 give
    ''' Static_Tree and not empty. A single path gives Static_Item for 0 or 1 items (empty only for
    ''' 0) and Static_List for 2 or more.
    ''' </summary>
    Public Shared Sub SpecialWireType(ByVal target As IEH_Structure, ByRef p_type As EH_ConnectionType, ByRef b_empty As Boolean)
      '// Special case for NULL targets
      If target Is Nothing OrElse target.IsEmpty Then
        p_type = EH_ConnectionType.Static_Item
        b_empty = True
        Return
      End If

      If target.PathCount > 1 Then
        p_type = EH_ConnectionType.Static_Tree
        b_empty = True
        ' The loop stops at the first non-empty branch, and p_type is already set to Static_Tree
        ' at that point.
        For i As Integer = 0 To target.PathCount - 1
          If target.Branch(i).Count > 0 Then
            b_empty = False
            Return
          End If
        Next
      Else
        If target.Branch(0).Count = 0 Then
          p_type = EH_ConnectionType.Static_Item
          b_empty = True
        ElseIf target.Branch(0).Count = 1 Then
          p_type = EH_ConnectionType.Static_Item
          b_empty = False
        Else
          b_empty = False
          p_type = EH_ConnectionType.Static_List
        End If
      End If
    End Sub

    ''' <summary>
    ''' Both background settings are read once when the class is first used; this class never writes
    ''' them back.
    ''' </summary>
    Private Shared m_custom_bg As Boolean = EH_InstanceServer.SettingsServer.GetValue("CustomBackground", False)
    Private Shared m_custom_bg_color As Color = EH_InstanceServer.SettingsServer.GetValue("CustomBackgroundColor", Color.White)

#End Region

#Region "Rendering Methods"
    ''' <summary>
    ''' The default layers are drawn in order: the backdrop, then the grid lines on top of it, then
    ''' the shadow along the origin edges on top of both.
    ''' </summary>
    Public Sub DrawBackground(ByVal VP As EH_Viewport)
      Dim VisibleCanvas As RectangleF = VP.VisibleRegion

      If Not m_custom_bg Then
        '// Draw backdrop
        DrawCanvas(VP, VisibleCanvas)

        '// Draw grid
        DrawHorizontalGridLines(VP, VisibleCanvas)
        DrawVerticalGridLines(VP, VisibleCanvas)

        '// Draw content drop-shadows
        DrawSlabShadow(VP, VisibleCanvas)

      Else

        ' In the custom branch the whole visible region is flooded with one colour, with no grid
        ' and no shadow.
        Dim pal_bg As New SolidBrush(m_custom_bg_color)
        Dim rec_bg As Rectangle = EH_Convert.ToRectangle(m_Canvas.Viewport.VisibleRegion())
        ' The float region is converted to integer bounds and then grown by 10 units on each side,
        ' so rounding cannot leave a bare strip at the edges.
        rec_bg.Inflate(10, 10)

        m_Canvas.Graphics.FillRectangle(pal_bg, rec_bg)

        pal_bg.Dispose()

      End If

    End Sub
    ''' <summary>
    ''' Objects render in the definition's list order, so later objects paint over earlier ones; the
    ''' Channel value is passed to each object's attributes unchanged.
    ''' </summary>
    Public Sub DrawMiddleGround(ByVal iDef As EH_Definition, ByVal Channel As EH_CanvasChannel)
      If (iDef Is Nothing) Then
        ASSERT_Util.ASSERT(New Guid("{A335EC0E-B22D-4766-A0EA-1F9726F563BD}"), "Cannot draw a NULL definition.")
      End If
      m_Canvas.Graphics.SmoothingMode = SmoothingMode.HighQuality
      m_Canvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType

      For i As Integer = 0 To iDef.ObjectCount - 1
        Dim obj As IEH_DefinitionObject = iDef.Objects(i)
        obj.Attributes.Render(m_Canvas, Channel)
      Next
    End Sub
    ''' <summary>
    ''' The transform is reset so the crosshairs are a fixed 6 pixels across at any zoom. Each pivot
    ''' is projected into control coordinates by the viewport, and the original transform is
    ''' restored at the end.
    ''' </summary>
    Public Sub DrawPivots(ByVal iDef As EH_Definition)
      Dim gt As Matrix = m_Canvas.Graphics.Transform()
      Dim zf As Single = gt.Elements(0)
      m_Canvas.Graphics.ResetTransform()

      Dim w_pen As New Pen(Color.White, 3.0!)
      w_pen.StartCap = LineCap.Square
      w_pen.EndCap = LineCap.Square

      Dim b_pen As New Pen(Color.Black, 1.0!)
      Dim sz As Single = 3.0!

      For Each a As IEH_Attributes In iDef.Attributes
        Dim cVP As PointF = m_Canvas.Viewport.ProjectPoint(a.Pivot)
        Dim cPP As Point = EH_Convert.ToPoint(cVP)
        ' Each arm is drawn in 3-pixel white first, with square caps, and then in 1-pixel black on
        ' top, so the marker shows on both light and dark content.
        m_Canvas.Graphics.DrawLine(w_pen, CSng(cPP.X), cPP.Y - sz, CSng(cPP.X), cPP.Y + sz)
        m_Canvas.Graphics.DrawLine(w_pen, cPP.X - sz, CSng(cPP.Y), cPP.X + sz, CSng(cPP.Y))

        m_Canvas.Graphics.DrawLine(b_pen, CSng(cPP.X), cPP.Y - sz, CSng(cPP.X), cPP.Y + sz)
        m_Canvas.Graphics.DrawLine(b_pen, cPP.X - sz, CSng(cPP.Y), cPP.X + sz, CSng(cPP.Y))
      Next

      w_pen.Dispose()
      b_pen.Dispose()

      m_Canvas.Graphics.Transform = gt
    End Sub
    Public Sub DrawRecipientLinks(ByVal iDef As EH_Definition)

      For Each a As IEH_Attributes In iDef.Attributes
        '// Only render recipient links of selected objects.
        If Not (a.Selected) Then Continue For
        '// Only render recipient links of parameters
        If Not (TypeOf a.Owner Is IEH_Param) Then Continue For
        DrawRecipientLinks(CType(a.Owner, IEH_Param))
      Next
    End Sub
    Protected Sub DrawRecipientLinks(ByVal param As IEH_Param)
      ' The pen width is the viewport's ZoomInverse, which keeps the outline at about one screen
      ' pixel as the zoom changes.
      Dim pen As New Pen(Color.DarkMagenta, m_Canvas.Viewport.ZoomInverse)
      Dim fill As New SolidBrush(Color.FromArgb(100, Color.Magenta))

      For Each tar As IEH_Param In param.Recipients
        ' The target box is grown by 2 units so the cone outline does not sit on the recipient's
        ' border.
        Dim rec As Rectangle = EH_Convert.ToRectangle(tar.Attributes.BoundingBox)
        rec.Inflate(2, 2)
        Dim w As PointF = param.Attributes.OutputGrip
        Dim path As GraphicsPath = EH_GraphicsUtil.BoxViewCone(w, rec)

        ' When the cone helper returns Nothing for a recipient, that recipient is skipped and the
        ' rest are still drawn.
        If (path Is Nothing) Then Continue For

        m_Canvas.Graphics.FillPath(fill, path)
        m_Canvas.Graphics.DrawPath(pen, path)

        path.Dispose()
      Next

      pen.Dispose()
      fill.Dispose()

    End Sub
    Public Sub DrawStateFlags(ByVal iDef As EH_Definition)
      ' Element 0 of the transform is its x scale, used here as the zoom level; below 0.8 the
      ' labels would be too small, so none are drawn.
      Dim zoom_scale As Single = m_Canvas.Graphics.Transform.Elements(0)
      If (zoom_scale < 0.8F) Then Return

      Dim sf As New StringFormat(StringFormatFlags.NoWrap)
      sf.Alignment = StringAlignment.Center
      sf.LineAlignment = StringAlignment.Far

      For Each o As IEH_DefinitionObject In iDef.Objects
        If TypeOf o Is IEH_ActiveObject Then
          Dim ao As IEH_ActiveObject = CType(o, IEH_ActiveObject)
          Dim rec As RectangleF = ao.Attributes.BoundingBox
          ' The label box is a 20-unit strip directly above the object's bounding box, and the
          ' bottom alignment sets the text on the box's top edge.
          rec.Height = 20
          rec.Y -= rec.Height

          Select Case ao.Phase
            Case EH_SolutionPhase.Blank : m_Canvas.Graphics.DrawString("Blank", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
            Case EH_SolutionPhase.Collected : m_Canvas.Graphics.DrawString("Collected", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
            Case EH_SolutionPhase.Collecting : m_Canvas.Graphics.DrawString("Collecting", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
            Case EH_SolutionPhase.Computed : m_Canvas.Graphics.DrawString("Computed", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
            Case EH_SolutionPhase.Computing : m_Canvas.Graphics.DrawString("Computing", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
            Case EH_SolutionPhase.Failed : m_Canvas.Graphics.DrawString("Failed", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
            Case Else
              m_Canvas.Graphics.DrawString("Unknown", EH_FontServer.StandardItalic, Brushes.DarkRed, rec, sf)
          End Select
        End If
      Next
      sf.Dispose()
    End Sub
    Public Sub DrawNoDefinitionMessage()
      ' The identity transform puts the veil and text in control pixels; the veil overlaps the
      ' viewport by one pixel on each side to cover edge pixels.
      Dim gt As Matrix = m_Canvas.Graphics.Transform
      m_Canvas.Graphics.Transform = New Matrix
      Dim pal_white As New SolidBrush(Color.FromArgb(150, 255, 255, 255))
      m_Canvas.Graphics.FillRectangle(pal_white, -1, -1, m_Canvas.Viewport.Width + 2, m_Canvas.Viewport.Height + 2)
      pal_white.Dispose()

      m_Canvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
      Dim fnt As New Font("Times", 12.0F, FontStyle.Bold)
      m_Canvas.Graphics.DrawString("No definition loaded", fnt, Brushes.Black, 20, 20)
      fnt.Dispose()
      fnt = New Font("Times", 12.0F, FontStyle.Italic)
      m_Canvas.Graphics.DrawString("Either add a new component in order to" & ASSERT_Util.lf & _
                                   "automatically instantiate a new definition," & ASSERT_Util.lf & _
                                   "or open a new definition through the File menu…", fnt, Brushes.Black, 20, 40)
      fnt.Dispose()
      m_Canvas.Graphics.Transform = gt
    End Sub
    ''' <summary>
    ''' Fills the client area with a vertical orange-to-dark-red gradient and writes the notice in
    ''' control pixels.
    ''' </summary>
    Public Sub DrawNULLBuffer()
      '//---------------------------------------------------------------------------------
      '//Simulate user information
      '//---------------------------------------------------------------------------------
      Dim gr As Graphics = m_Canvas.Graphics
      Dim bg As New LinearGradientBrush(m_Canvas.ClientRectangle, Color.OrangeRed, Color.DarkRed, LinearGradientMode.Vertical)
      gr.FillRectangle(bg, m_Canvas.ClientRectangle)
      gr.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
      Dim Message As String = "This control is inactive during Designmode..."
      Dim gf As New Font("Arial", 12, FontStyle.Italic Or FontStyle.Bold, GraphicsUnit.Point)
      Dim sf As New SolidBrush(Color.FromArgb(50, 0, 0, 0))
      Dim df As New SolidBrush(Color.FromArgb(255, 0, 0, 0))
      ' A 50-alpha copy of the text drawn 2 pixels down and to the right acts as a drop shadow
      ' under the opaque text.
      gr.DrawString(Message, gf, sf, 22.0F, 22.0F)
      gr.DrawString(Message, gf, df, 20.0F, 20.0F)
      sf.Dispose()
      df.Dispose()
      bg.Dispose()
      gf.Dispose()
    End Sub

#Region "Background Rendering"
    ''' <summary>
    ''' Areas at negative canvas coordinates are hatched with the locked colour, and the quadrant
    ''' with x and y both at 0 or above gets the plain background.
    ''' </summary>
    Protected Sub DrawCanvas(ByVal VP As EH_Viewport, ByVal pRec As RectangleF)
      Dim LockedBrush As Brush = New HatchBrush(HatchStyle.DarkUpwardDiagonal, Palette.LockedBackground, Palette.Background)
      Dim UnLockedBrush As Brush = New SolidBrush(Palette.Background)
      ' Anti-aliasing is off so the edges where the fills meet stay crisp.
      m_Canvas.Graphics.SmoothingMode = SmoothingMode.None


      Dim A As Single = pRec.Left
      Dim aa As Single = Math.Max(0.0!, A)
      Dim B As Single = pRec.Right
      Dim C As Single = pRec.Top
      Dim cc As Single = Math.Max(0.0!, C)
      Dim d As Single = pRec.Bottom

      ' If the region is entirely left of or above the origin, all of it is locked; if it starts
      ' strictly inside the positive quadrant, all of it is plain.
      If (B < 0.0F) Or (d < 0.0F) Then
        m_Canvas.Graphics.FillRectangle(LockedBrush, pRec)

      ElseIf (A > 0.0F) And (C > 0.0F) Then
        m_Canvas.Graphics.FillRectangle(UnLockedBrush, pRec)

      Else
        ' In the mixed case the region is split at x = 0 and y = 0. For example, the region
        ' (-100,-50) to (300,200) gives w1 = 100, w2 = 300, h1 = 50 and h2 = 200. That makes three
        ' locked pieces (the corner, the left strip and the top strip) and a 300 by 200 plain
        ' piece at the origin.
        Dim w1 As Single = Clip((aa - A), 0.0F, pRec.Width)
        Dim w2 As Single = Clip((B - aa), 0.0F, pRec.Width)
        Dim h1 As Single = Clip((cc - C), 0.0F, pRec.Height)
        Dim h2 As Single = Clip((d - cc), 0.0F, pRec.Height)

        m_Canvas.Graphics.FillRectangle(LockedBrush, A, C, w1, h1)
        m_Canvas.Graphics.FillRectangle(LockedBrush, A, cc, w1, h2)
        m_Canvas.Graphics.FillRectangle(LockedBrush, aa, C, w2, h1)
        m_Canvas.Graphics.FillRectangle(UnLockedBrush, aa, cc, w2, h2)
      End If

      LockedBrush.Dispose()
      UnLockedBrush.Dispose()
    End Sub
    Protected Sub DrawVerticalGridLines(ByVal VP As EH_Viewport, ByVal pRec As RectangleF)
      ' Below zoom 0.2 no grid is drawn. Otherwise the line alpha comes from BlendByte, which is
      ' given the current zoom.
      If (VP.Zoom < 0.2) Then Return

      Dim x As Single
      Dim IntensityI As Integer = EH_GraphicsUtil.BlendByte(0.2, 0.5, 0, 30, VP.Zoom)

      Dim pCol As Color = Color.FromArgb(IntensityI, 0, 0, 0)
      Dim Pen As Pen = New Pen(pCol)

      ' Convert.ToInt32 rounds to the nearest integer, so subtracting 1 makes the first line fall
      ' at or left of the visible edge. For example, Left = 390 gives 390 / 150 = 2.6, which
      ' rounds to 3 and becomes 2, so the first line is at x = 300.
      Dim iMin As Integer = Convert.ToInt32(pRec.Left / ColumnWidth) - 1
      Dim cY As Single = 0.0!
      cY = Math.Max(cY, pRec.Top)
      cY = Math.Min(cY, pRec.Bottom)
      ' The upper bound is only nominal; the loop always ends at the first line past the right
      ' edge.
      For i As Integer = iMin To Integer.MaxValue
        x = ColumnWidth * i
        If (x > pRec.Right) Then Exit For
        m_Canvas.Graphics.DrawLine(Pen, x, pRec.Top, x, pRec.Bottom)
      Next
      Pen.Dispose()
    End Sub
    Protected Sub DrawHorizontalGridLines(ByVal VP As EH_Viewport, ByVal pRec As RectangleF)
      If (VP.Zoom < 0.2) Then Return

      Dim y As Single
      Dim IntensityI As Integer = EH_GraphicsUtil.BlendByte(0.2, 0.5, 0, 30, VP.Zoom)
      Dim pCol As Color = Color.FromArgb(IntensityI, 0, 0, 0)
      Dim Pen As Pen = New Pen(pCol)

      ' The same start rule as the vertical lines: rounding then subtracting one row puts the
      ' first line at or above the top edge.
      Dim iMin As Integer = Convert.ToInt32(pRec.Top / RowHeight) - 1
      Dim cX As Single = 0.0!
      cX = Math.Max(cX, pRec.Left)
      cX = Math.Min(cX, pRec.Right)
      For i As Integer = iMin To Integer.MaxValue
        y = RowHeight * i
        If (y > pRec.Bottom) Then Exit For
        m_Canvas.Graphics.DrawLine(Pen, pRec.Left, y, pRec.Right, y)
      Next
      Pen.Dispose()

    End Sub
    ''' <summary>
    ''' Draws a 30-unit soft shadow beyond the top (y = 0) and left (x = 0) edges of the positive
    ''' canvas quadrant, plus a rounded corner piece where the two meet.
    ''' </summary>
    Protected Sub DrawSlabShadow(ByVal VP As EH_Viewport, ByVal pRec As RectangleF)

      '// Generate execution bounding rectangle
      Dim SlabDepth As Integer = 30
      Dim SlabTop As Color = Color.FromArgb(80, 0, 0, 0)
      Dim SlabBottom As Color = Color.FromArgb(0, 0, 0, 0)
      ' Clamping 0 into [Left, Right] gives the x where the top shadow begins: 0 when the origin
      ' column is visible, otherwise the nearer visible edge. SlabHeight does the same for the
      ' left shadow in y.
      Dim SlabWidth As Single = 0.0!
      SlabWidth = Math.Max(SlabWidth, pRec.Left)
      SlabWidth = Math.Min(SlabWidth, pRec.Right)
      Dim SlabHeight As Single = 0.0!
      SlabHeight = Math.Max(SlabHeight, pRec.Top)
      SlabHeight = Math.Min(SlabHeight, pRec.Bottom)

      Dim SlabBrush As LinearGradientBrush = Nothing

      '// Draw rectangular shadow on the left and top sides.
      If ((pRec.Top < 0.0F) And (pRec.Top > -(pRec.Height + SlabDepth))) Then
        m_Canvas.Graphics.DrawLine(Pens.Black, SlabWidth, 0.0F, SlabWidth + pRec.Width, 0.0F)
        Dim rec As New RectangleF(SlabWidth, -SlabDepth, pRec.Width + 10.0F, SlabDepth)
        SlabBrush = New LinearGradientBrush(rec, SlabBottom, SlabTop, LinearGradientMode.Vertical)
        SlabBrush.SetSigmaBellShape(0.99F)
        m_Canvas.Graphics.FillRectangle(SlabBrush, rec)
        SlabBrush.Dispose()
      End If

      If (pRec.Left < 0.0F) And (pRec.Left > -(pRec.Width + SlabDepth)) Then
        m_Canvas.Graphics.DrawLine(Pens.Black, 0.0F, SlabHeight, 0.0F, SlabHeight + pRec.Height)
        Dim rec As New RectangleF(-SlabDepth, SlabHeight, SlabDepth, pRec.Height + 10.0F)
        SlabBrush = New LinearGradientBrush(rec, SlabBottom, SlabTop, LinearGradientMode.Horizontal)
        SlabBrush.SetSigmaBellShape(0.99F)
        m_Canvas.Graphics.FillRectangle(SlabBrush, rec)
        SlabBrush.Dispose()
      End If

      '// Draw beveled shadow
      Dim BevelRect As New RectangleF(-SlabDepth, -SlabDepth, 2 * SlabDepth, 2 * SlabDepth)
      Dim IntersectionRect As RectangleF = RectangleF.Intersect(pRec, BevelRect)
      If Not (IntersectionRect.IsEmpty) Then
        Dim BevelPath As New GraphicsPath
        BevelPath.AddEllipse(BevelRect)

        Dim BevelBrush As New PathGradientBrush(BevelPath) With {.CenterColor = SlabTop}
        BevelBrush.CenterPoint = New Point(0, 0)
        BevelBrush.SurroundColors = New Color() {SlabBottom}
        BevelBrush.SetSigmaBellShape(0.99F)

        m_Canvas.Graphics.FillRectangle(BevelBrush, New RectangleF(-SlabDepth, -SlabDepth, SlabDepth, SlabDepth))

        BevelPath.Dispose()
        BevelBrush.Dispose()

      End If

    End Sub
#End Region
#End Region

#Region "Draw Connection"
    ''' <summary>
    ''' Builds a small closed outline, 2 units wide and 3 long, with ArrowAnchor as the base cap; it
    ''' is used as the start cap of dynamic wires.
    ''' </summary>
    Protected Function ArrowLineCap() As CustomLineCap
      Dim sz As Single = 1
      Dim gp As New GraphicsPath
      gp.AddLines(New PointF() {New PointF(0.0F, 0.0F), New PointF(-1.0F * sz, 0.0F), _
                                New PointF(0.0F, +3.0F * sz), New PointF(+1.0F * sz, 0.0F), _
                                New PointF(0.0F, 0.0F)})
      gp.CloseAllFigures()
      ' The path is passed as the stroke path, with no fill path.
      ArrowLineCap = New CustomLineCap(Nothing, gp, LineCap.ArrowAnchor)
      ArrowLineCap.SetStrokeCaps(LineCap.Flat, LineCap.Flat)
      gp.Dispose()
    End Function
    ''' <summary>
    ''' Builds a two-pronged plug outline, 4 units wide and 10 long at size 2. Nothing shown in this
    ''' class uses it.
    ''' </summary>
    Protected Function PlugLineCap() As CustomLineCap
      Dim sz As Single = 2.0!
      Dim gp As New GraphicsPath
      gp.AddLines(New PointF() {New PointF(0, 0), _
                                New PointF(-sz, 0), _
                                New PointF(-sz, sz * 2), _
                                New PointF(-sz * 0.5F, sz * 3), _
                                New PointF(-sz * 0.5F, sz * 5), _
                                New PointF(-sz * 0.5F, sz * 3), _
                                New PointF(sz * 0.5F, sz * 3), _
                                New PointF(sz * 0.5F, sz * 5), _
                                New PointF(sz * 0.5F, sz * 3), _
                                New PointF(sz, sz * 3), _
                                New PointF(sz, 0), _
                                New PointF(0, 0)})
      gp.CloseAllFigures()
      PlugLineCap = New CustomLineCap(Nothing, gp, LineCap.ArrowAnchor)
      PlugLineCap.SetStrokeCaps(LineCap.Flat, LineCap.Flat)
      gp.Dispose()
    End Function
    ''' <summary>
    ''' Builds a cubic Bezier between the two grips. Each control point is pushed along the grip's
    ''' direction by t = max(|dx| / 2, 0.75 * |dy|). For example, A = (0,0) facing right and B =
    ''' (200,40) facing left give t = max(100, 30) = 100, so the control points are (100,0) and
    ''' (100,40).
    ''' </summary>
    Public Shared Function ConnectionPath(ByVal A As PointF, ByVal B As PointF, ByVal ADir As EH_WireDirection, ByVal BDir As EH_WireDirection) As GraphicsPath
      Dim tAlt As Single = 0.75F * Math.Abs(B.Y - A.Y)
      Dim t As Single = Math.Abs(0.5! * (B.X - A.X))
      If (t < tAlt) Then t = tAlt

      Dim aA, aB As PointF
      If (ADir = EH_WireDirection.Left) Then
        aA = New PointF(A.X - t, A.Y)
      Else
        aA = New PointF(A.X + t, A.Y)
      End If
      If (BDir = EH_WireDirection.Left) Then
        aB = New PointF(B.X - t, B.Y)
      Else
        aB = New PointF(B.X + t, B.Y)
      End If

      Dim Path As New GraphicsPath
      ' The curve runs from B to A, so a pen's start cap is drawn at the B end.
      Path.AddBezier(B, aB, aA, A)
      Return Path
    End Function
    ''' <summary>
    ''' Clamps a value into [min, max]; for example, Clip(-5, 0, 10) returns 0. The default bounds
    ''' leave the value unchanged.
    ''' </summary>
    Protected Function Clip(ByVal [in] As Integer, Optional ByVal min As Integer = Integer.MinValue, Optional ByVal max As Integer = Integer.MaxValue) As Integer
      Return Math.Min(Math.Max([in], min), max)
    End Function
    Protected Function Clip(ByVal [in] As Single, Optional ByVal min As Single = -Single.MaxValue, Optional ByVal max As Single = Single.MaxValue) As Single
      Return Math.Min(Math.Max([in], min), max)
    End Function
    ''' <summary>
    ''' For example, Math.PI gives 180.
    ''' </summary>
    Protected Function ToDegrees(ByVal [in] As Double) As Single
      '// Convert from radians to degrees
      Return Convert.ToSingle((180 * ([in] / Math.PI)))
    End Function
    ''' <summary>
    ''' Culls wires that would not be seen, then strokes the Bezier from ConnectionPath with a pen
    ''' chosen by connection type. Drawing errors are reported through ASSERT together with the
    ''' inputs.
    ''' </summary>
    Public Sub DrawConnection(ByVal A As PointF, ByVal B As PointF, ByVal A_Dir As EH_WireDirection, ByVal B_Dir As EH_WireDirection, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Type As EH_ConnectionType, ByVal Empty As Boolean)
      '// Never try to draw a wire that is near zero-length
      If (Math.Abs(A.X - B.X) < 2) AndAlso (Math.Abs(A.Y - B.Y) < 2) Then
        Exit Sub
      End If

      '// Calculate the bounding box for this wire
      Dim WW As Single = Math.Abs(B.X - A.X)
      Dim WH As Single = Math.Abs(B.Y - A.Y)
      ' Transform element 0 turns the larger extent into screen pixels at the current zoom.
      Dim WS As Single = Math.Max(WW, WH) * m_Canvas.Graphics.Transform.Elements(0)


      '// Don't draw wires smaller than 8 pixels
      If (WS) < 8 Then Exit Sub
      Dim VisibleRegion As RectangleF = m_Canvas.Viewport.VisibleRegion
      ' The region is padded by 500 units horizontally because the Bezier tangents can reach well
      ' past both endpoints in x. A wire is culled only when both endpoints lie beyond the same
      ' side.
      VisibleRegion.Inflate(500.0F, 10.0F)
      If (A.Y < VisibleRegion.Top) AndAlso (B.Y < VisibleRegion.Top) Then Return
      If (A.Y > VisibleRegion.Bottom) AndAlso (B.Y > VisibleRegion.Bottom) Then Return
      If (A.X < VisibleRegion.Left) AndAlso (B.X < VisibleRegion.Left) Then Return
      If (A.X > VisibleRegion.Right) AndAlso (B.X > VisibleRegion.Right) Then Return

      '// Connection is within visible region, generate the curve
      Dim Path As GraphicsPath = ConnectionPath(A, B, A_Dir, B_Dir)
      If (Path Is Nothing) Then
        Path = New GraphicsPath
        Path.AddLine(A, B)
      End If

      '// Generate the wire pen
      Dim Pen As Pen = GenerateWirePen(A, B, A_Selected, B_Selected, Type, Empty)
      ' GenerateWirePen returns Nothing for connection types it does not list; those wires fall
      ' back to a plain black pen.
      If (Pen Is Nothing) Then Pen = New Pen(Color.Black)
      Try
        m_Canvas.Graphics.DrawPath(Pen, Path)

      Catch ex As Exception
        ASSERT_Util.ASSERT(New Guid("{72303320-11AD-484e-BE32-8BDAA7377BE0}"), _
                           "Connection could not be drawn:" & ASSERT_Util.lf & _
                           ex.Message & ASSERT_Util.lf & ASSERT_Util.lf & _
                           String.Format("A: ({0}, {1})", A.X, A.Y) & ASSERT_Util.lf & _
                           String.Format("B: ({0}, {1})", B.X, B.Y) & ASSERT_Util.lf & _
                           String.Format("A_Dir: {0}", A_Dir) & ASSERT_Util.lf & _
                           String.Format("B_Dir: {0}", B_Dir) & ASSERT_Util.lf & _
                           String.Format("A_Selected: {0}", A_Selected) & ASSERT_Util.lf & _
                           String.Format("B_Selected: {0}", B_Selected) & ASSERT_Util.lf & _
                           String.Format("Type: {0}", Type))

      End Try

      Path.Dispose()
      Pen.Dispose()
    End Sub
    ''' <summary>
    ''' Sends each connection type to its own pen builder. Every builder except Dynamic takes its
    ''' colour from GenerateWirePen_Fill.
    ''' </summary>
    Protected Function GenerateWirePen(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Type As EH_ConnectionType, ByVal Empty As Boolean) As Pen
      Select Case Type
        Case EH_ConnectionType.Static_Generic : Return GenerateWirePen_Static_Generic(A, B, A_Selected, B_Selected, Empty)
        Case EH_ConnectionType.Static_Item : Return GenerateWirePen_Static_Item(A, B, A_Selected, B_Selected, Empty)
        Case EH_ConnectionType.Static_List : Return GenerateWirePen_Static_List(A, B, A_Selected, B_Selected, Empty)
        Case EH_ConnectionType.Static_Tree : Return GenerateWirePen_Static_Tree(A, B, A_Selected, B_Selected, Empty)
        Case EH_ConnectionType.Dynamic : Return GenerateWirePen_Dynamic()
        Case EH_ConnectionType.Wireless : Return GenerateWirePen_WireLess(A, B, A_Selected, B_Selected, Empty)
      End Select
      Return Nothing
    End Function
    Protected Function GenerateWirePen_Dynamic() As Pen
      ' This pen is a dashed 3-unit line in the palette foreground colour, with the arrow cap at
      ' its start. GDI+ dash lengths are multiples of the pen width, so the dashes are 6 units
      ' long with 3-unit gaps.
      Dim pen As New Pen(Palette.Foreground, 3.0F)
      Dim cap As CustomLineCap = ArrowLineCap()
      pen.CustomStartCap = cap
      cap.Dispose()
      pen.DashPattern = New Single() {0.5F * 4, 1.0F}
      pen.LineJoin = LineJoin.Round
      Return pen
    End Function
    ''' <summary>
    ''' The 0.1 dash with round caps gives a dotted line: each dot is about the 4-unit pen width
    ''' across, with gaps of about 4 units.
    ''' </summary>
    Protected Function GenerateWirePen_WireLess(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Empty As Boolean) As Pen
      Dim pen As Pen = WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 4.0F)
      pen.DashCap = DashCap.Round
      pen.DashPattern = New Single() {0.1F, 1.0F}
      pen.LineJoin = LineJoin.Round
      Return pen
    End Function
    ''' <summary>
    ''' This method takes ownership of the brush and disposes it once the pen is built, so callers
    ''' must not use that brush afterwards.
    ''' </summary>
    Private Function WirePen(ByVal fill As Brush, ByVal width As Single) As Pen
      Dim pen As New Pen(fill, width)
      fill.Dispose()
      Return pen
    End Function
    Protected Function GenerateWirePen_Static_Generic(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Empty As Boolean) As Pen
      Return WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 3.0!)
    End Function
    Protected Function GenerateWirePen_Static_Item(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Empty As Boolean) As Pen
      Return WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 3.0!)
    End Function
    Protected Function GenerateWirePen_Static_List(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Empty As Boolean) As Pen
      '// Deny compound lines when zoomed out all the way
      If (m_Canvas.Graphics.Transform.Elements(0) < 0.5F) Then Return GenerateWirePen_Static_Item(A, B, A_Selected, B_Selected, Empty)
      ' The compound array splits the 5-unit stroke into two 2-unit strands with a 1-unit gap,
      ' which draws lists as a double line.
      Dim wire As Pen = WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 5.0!)
      wire.CompoundArray = New Single() {0.0F, 0.4F, 0.6F, 1.0F}
      Return wire
    End Function
    Protected Function GenerateWirePen_Static_Tree(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal Empty As Boolean) As Pen
      '// Deny compound lines when zoomed out all the way
      If (m_Canvas.Graphics.Transform.Elements(0) < 0.5F) Then Return GenerateWirePen_Static_Item(A, B, A_Selected, B_Selected, Empty)
      Dim wire As Pen = WirePen(GenerateWirePen_Fill(A, B, A_Selected, B_Selected, Empty), 5.0!)
      wire.DashCap = DashCap.Round
      ' The double line has 1.75-unit strands and a 1.5-unit gap. The stroke is dashed in 15-unit
      ' runs with 2.5-unit breaks (multiples of the 5-unit width), which sets tree wires apart
      ' from lists.
      wire.DashPattern = New Single() {3.0F, 0.5F}
      wire.CompoundArray = New Single() {0.0F, 0.35F, 0.65F, 1.0F}
      Return wire
    End Function
    ''' <summary>
    ''' Both ends selected gives the selection colour. Neither end selected gives translucent black,
    ''' or orange-red when empty. With exactly one end selected, the method returns a gradient that
    ''' is the selection colour at the selected end.
    ''' </summary>
    Public Function GenerateWirePen_Fill(ByVal A As PointF, ByVal B As PointF, ByVal A_Selected As Boolean, ByVal B_Selected As Boolean, ByVal empty As Boolean) As Brush

      If (A_Selected = True) AndAlso (B_Selected = True) Then Return New SolidBrush(Palette.DefaultSelection)
      If (A_Selected = False) AndAlso (B_Selected = False) Then
        If (empty) Then
          Return New SolidBrush(Color.FromArgb(180, 255, 60, 0))
        Else
          Return New SolidBrush(Color.FromArgb(150, 0, 0, 0))
        End If
      End If

      '// ONE side is selected, generate a selection brush
      Dim IdleColor As Color = Color.FromArgb(120, 0, 0, 0)
      ' The idle colour at the unselected end of a gradient is slightly lighter than the
      ' unselected wire colour: alpha 120 rather than 150 when not empty.
      If (empty) Then IdleColor = Color.FromArgb(150, 255, 60, 0)

      If (A_Selected = True) And (B_Selected = True) Then
        Return New SolidBrush(Palette.DefaultSelection)
      ElseIf (A_Selected = False) And (B_Selected = False) Then
        Return New SolidBrush(IdleColor)
      Else

        Dim dX As Single = Math.Abs(A.X - B.X)
        Dim dY As Single = Math.Abs(A.Y - B.Y)
        ' The gradient spans the endpoints' bounding box, grown by 2 units, so both endpoints fall
        ' inside it.
        Dim FR As RectangleF = RectangleF.FromLTRB(Math.Min(A.X, B.X), _
                                                   Math.Min(A.Y, B.Y), _
                                                   Math.Max(A.X, B.X), _
                                                   Math.Max(A.Y, B.Y))
        FR.Inflate(2.0F, 2.0F)
        Dim gdiBrush As LinearGradientBrush
        ' The gradient follows the wire's larger extent. For example, a selected A = (0,0) and B =
        ' (300,50) give a horizontal blend that starts with the selection colour at the left.
        If (dX > dY) Then
          'Blend horizontal
          If ((A_Selected = True) And (A.X < B.X)) Or ((B_Selected = True) And (B.X < A.X)) Then
            gdiBrush = New LinearGradientBrush(FR, Palette.DefaultSelection, IdleColor, LinearGradientMode.Horizontal)
          Else
            gdiBrush = New LinearGradientBrush(FR, IdleColor, Palette.DefaultSelection, LinearGradientMode.Horizontal)
          End If

        Else
          'Blend Vertical
          If (((A_Selected = True) And (A.Y < B.Y)) Or ((B_Selected = True) And (B.Y < A.Y))) Then
            gdiBrush = New LinearGradientBrush(FR, Palette.DefaultSelection, IdleColor, LinearGradientMode.Vertical)
          Else
            gdiBrush = New LinearGradientBrush(FR, IdleColor, Palette.DefaultSelection, LinearGradientMode.Vertical)
          End If
        End If

        If (gdiBrush Is Nothing) Then Return New SolidBrush(IdleColor)

        ' TileFlipXY mirrors the gradient outside its rectangle, so curve bulges that run past the
        ' endpoints fade back instead of jumping to the other colour.
        gdiBrush.WrapMode = WrapMode.TileFlipXY
        Return gdiBrush
      End If

    End Function

#End Region

#Region "Palette"
    Public Class EH_Palette
      ''' <summary>
      ''' The locked colour is the system control colour scaled to 95 % on each channel; for
      ''' example, 240 becomes 228. It is used as the hatch colour over the plain background.
      ''' </summary>
      Public LockedBackground As Color = Color.FromArgb(Convert.ToInt32(0.95 * SystemColors.Control.R), _
                                                        Convert.ToInt32(0.95 * SystemColors.Control.G), _
                                                        Convert.ToInt32(0.95 * SystemColors.Control.B))
      Public Background As Color = SystemColors.Control
      Public Foreground As Color = SystemColors.ControlText
      Public Content As Color = SystemColors.Window
      ''' <summary>
      ''' This is the colour for selected wire ends, used as the solid fill and at the selected end
      ''' of gradients.
      ''' </summary>
      Public DefaultSelection As Color = Color.FromArgb(100, 200, 0)
      Public SelectedBackground As Color = SystemColors.Highlight
      Public SelectedForeGround As Color = SystemColors.HighlightText
      Public Highlight As Color = Color.FromArgb(200, 255, 255, 255)
      Public Shadow As Color = Color.FromArgb(128, 0, 0, 0)
      Public error_dark As Color = Color.FromArgb(150, 0, 0)
      Public error_bright As Color = Color.FromArgb(255, 140, 150)
      Public warning_dark As Color = Color.FromArgb(240, 100, 0)
      Public warning_bright As Color = Color.FromArgb(255, 200, 0)
      Public neutral_dark As Color = Color.FromArgb(0, 0, 150)
      Public neutral_bright As Color = Color.FromArgb(100, 150, 255)
      Public valid_dark As Color = Color.FromArgb(0, 150, 0)
      Public valid_bright As Color = Color.FromArgb(150, 255, 0)
    End Class
#End Region

  End Class
End Namespace
