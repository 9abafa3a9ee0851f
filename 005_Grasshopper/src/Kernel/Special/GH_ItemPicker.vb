' Provides a canvas object that outputs one item taken from an incoming data tree, chosen by a
' branch path and an index within that branch, together with the on-canvas controls for choosing
' both. The attributes class lays out three rows: the nickname, a path box with a drop-down arrow,
' and a digit scroller for the index. It turns clicks, drags and menu choices into changes of the
' owner's TreePath and TreeIndex, then expires the solution after each change. During a solution
' the parameter collects its single source, resolves the path (null means the first path), clamps
' the index into the branch and appends that one item to its own data. Path and index are
' persisted through Write and Read, and the picked item is offered for viewport preview and
' baking.
Imports System.Collections
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters.Hints
Imports System.Drawing.Imaging

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Canvas attributes for the picker: fixed height, resizable in width only, with the path and
  ''' index controls drawn inside the capsule.
  ''' </summary>
  Public Class GH_ItemPickerAttributes
    Inherits GH_ResizableAttributes(Of GH_ItemPicker)

    ''' <summary>
    ''' Canvas rectangles of the three rows, recomputed by Layout from the current Bounds.
    ''' </summary>
    Private _NameBounds, _PathBounds, _ItemBounds As Rectangle

    ''' <summary>
    ''' True while the pointer hovers over the drop-down arrow with no button pressed; RenderPathUI
    ''' uses it to highlight the arrow.
    ''' </summary>
    Private _OverDropDown As Boolean
    ''' <summary>
    ''' True between a mouse down that the scroller accepted and the matching mouse up. While set,
    ''' moves go to the scroller and RenderItemUI stops overwriting the scroller value from the
    ''' owner.
    ''' </summary>
    Private _DraggingIndex As Boolean

    Public Sub New(owner As GH_ItemPicker)
      MyBase.New(owner)

      ' Layout runs before the scroller is configured, so the scroller has bounds from the start.
      Layout()

      AddHandler m_scroller.ValueChanged, AddressOf ScrollerValueChanged
      ' The scroller accepts whole numbers from 0 to 9999999 only, so the index set here is never
      ' negative. Values past the end of a branch are clamped later by the owner during the
      ' solution.
      m_scroller.AllowRadixDrag = False
      m_scroller.AllowTextInput = True
      m_scroller.DigitAlign = GH_DigitAlign.Justify
      m_scroller.DecimalPlaces = 0
      m_scroller.Digits = 8
      m_scroller.MinimumValue = 0
      m_scroller.MaximumValue = 9999999
      m_scroller.Prefix = "Index "
      m_scroller.Font = GH_FontServer.StandardAdjusted
    End Sub

    ''' <summary>
    ''' Width may grow past 175 by resizing, but Layout resets the height to 70 every time.
    ''' </summary>
    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(175, 70)
      End Get
    End Property

    ''' <summary>
    ''' Only the left and right edges can be dragged to resize, 8 px each, matching the 8 px inset
    ''' of the path and index rows.
    ''' </summary>
    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(8, 0, 8, 0)
      End Get
    End Property

    ''' <summary>
    ''' Snaps the pivot to whole pixels, forces the height to 70 and stacks the rows: name at 0–20,
    ''' path at 20–40, index at 42–62 plus one pixel. Example: Bounds at (100, 50) with width 175
    ''' gives PathBounds (108, 70, 159, 20) and ItemBounds (108, 92, 160, 21).
    ''' </summary>
    Protected Overrides Sub Layout()
      Pivot = GH_Convert.ToPoint(Pivot)
      Bounds = New RectangleF(Pivot.X, Pivot.Y, Bounds.Width, MinimumSize.Height)

      Dim nameBox As Rectangle = GH_Convert.ToRectangle(RectangleF.FromLTRB(Bounds.X, Bounds.Y + 0, Bounds.Right, Bounds.Y + 20))
      Dim pathBox As Rectangle = GH_Convert.ToRectangle(RectangleF.FromLTRB(Bounds.X, Bounds.Y + 20, Bounds.Right, Bounds.Y + 20 + 20))
      Dim scroBox As Rectangle = GH_Convert.ToRectangle(RectangleF.FromLTRB(Bounds.X, Bounds.Y + 20 + 22, Bounds.Right, Bounds.Y + 20 + 42))

      nameBox.Inflate(0, 0)
      pathBox.Inflate(-8, 0)
      scroBox.Inflate(-8, 0)

      ' The extra pixel is taken back in RenderItemUI before the border is drawn, because
      ' DrawRectangle covers width + 1 by height + 1 pixels.
      scroBox.Width += 1
      scroBox.Height += 1

      NameBounds = nameBox
      PathBounds = pathBox
      ItemBounds = scroBox

      ' The scroller hit-tests and renders in canvas coordinates, so its bounds must follow every
      ' layout.
      m_scroller.Bounds = scroBox
    End Sub

    Private Property NameBounds() As Rectangle
      Get
        Return _NameBounds
      End Get
      Set(ByVal value As Rectangle)
        _NameBounds = value
      End Set
    End Property
    Private Property PathBounds() As Rectangle
      Get
        Return _PathBounds
      End Get
      Set(ByVal value As Rectangle)
        _PathBounds = value
      End Set
    End Property
    Private Property ItemBounds() As Rectangle
      Get
        Return _ItemBounds
      End Get
      Set(ByVal value As Rectangle)
        _ItemBounds = value
      End Set
    End Property

    ''' <summary>
    ''' Text area of the path row: the row minus a square at its right end. A 159 x 20 row leaves
    ''' 139 px for text.
    ''' </summary>
    Private ReadOnly Property PathNameBounds() As Rectangle
      Get
        Dim rec As Rectangle = PathBounds
        rec.Width -= rec.Height
        Return rec
      End Get
    End Property
    ''' <summary>
    ''' Square at the right end of the path row, as wide as the row is tall, used as the drop-down
    ''' button. With the example above it is (247, 70, 20, 20).
    ''' </summary>
    Private ReadOnly Property PathMenuBounds() As Rectangle
      Get
        Dim rec As Rectangle = PathBounds
        rec.X = rec.Right - rec.Height
        rec.Width = rec.Height
        Return rec
      End Get
    End Property

    Private Property OverDropDown() As Boolean
      Get
        Return _OverDropDown
      End Get
      Set(ByVal value As Boolean)
        _OverDropDown = value
      End Set
    End Property
    Private Property DraggingIndex() As Boolean
      Get
        Return _DraggingIndex
      End Get
      Set(ByVal value As Boolean)
        _DraggingIndex = value
      End Set
    End Property

#Region "Scroller logic"
    ''' <summary>
    ''' Public so the owner's Read can seed its value right after creating the attributes.
    ''' </summary>
    Public ReadOnly m_scroller As New GH_DigitScrollerBase

    ''' <summary>
    ''' Fires for drags and typed input alike. Only a real change of the integer value updates
    ''' TreeIndex and triggers a new solution, so repeated events with the same value do nothing.
    ''' </summary>
    Private Sub ScrollerValueChanged(sender As Object, e As GH_DigitScrollerEventArgs)
      Dim test As Integer = Convert.ToInt32(e.Value)
      If Owner.TreeIndex <> test Then
        Owner.TreeIndex = test
        Owner.ExpireSolution(True)
      End If
    End Sub
#End Region

#Region "Canvas events"
    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' With no button pressed, only the hover state of the drop-down arrow is tracked, and the
      ' canvas is repainted only when that state flips.
      If e.Button = MouseButtons.None Then
        Dim over As Boolean = CType(PathMenuBounds, RectangleF).Contains(e.CanvasLocation)
        If OverDropDown <> over Then
          OverDropDown = over
          sender.Invalidate()
          Instances.CursorServer.ResetCursor(sender)

          ' Capturing while over the arrow keeps move events coming here, so leaving the arrow is
          ' detected and the capture released.
          If over Then
            Return GH_ObjectResponse.Capture
          Else
            Return GH_ObjectResponse.Release
          End If
        End If
      End If

      ' During an index drag, moves go straight to the scroller and the canvas is refreshed at
      ' once rather than invalidated, so the value follows the pointer.
      If e.Button = MouseButtons.Left AndAlso DraggingIndex Then
        m_scroller.MouseMove(e.WinFormsEventArgs, e.CanvasLocation)
        sender.Refresh()
        Return GH_ObjectResponse.Capture
      End If

      Return MyBase.RespondToMouseMove(sender, e)
    End Function

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' ZoomFadeLow is zero when the controls are faded out at low zoom; clicks then fall through
      ' to the base attributes.
      If e.Button = MouseButtons.Left AndAlso GH_Canvas.ZoomFadeLow > 0 Then
        If CType(PathMenuBounds, RectangleF).Contains(e.CanvasLocation) Then
          Dim menu As ToolStripDropDownMenu = New ToolStripDropDownMenu()
          ' The "{first}" entry carries a null Tag, which Menu_PathClicked reads as clearing
          ' TreePath. It is checked when no explicit path is set.
          Dim auto As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "{first}", AddressOf Menu_PathClicked, True, Owner.TreePath Is Nothing)
          auto.ToolTipText = "Selects whatever path occurs first in the data tree"
          auto.Tag = Nothing

          Dim tree As IGH_Structure = Owner.DataTree
          ' With no single source or an empty tree, only the "{first}" entry is offered.
          If tree IsNot Nothing AndAlso tree.PathCount > 0 Then
            GH_DocumentObject.Menu_AppendSeparator(menu)
            For Each path As GH_Path In tree.Paths
              Dim isSelected As Boolean = (path.CompareTo(Owner.TreePath) = 0)
              Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, path.ToString(), AddressOf Menu_PathClicked, True, isSelected)
              ' Each entry's Tag holds a new GH_Path built from the listed path, which
              ' Menu_PathClicked assigns to TreePath.
              item.Tag = New GH_Path(path)
            Next
          End If

          menu.Show(sender, e.ControlLocation)
          Return GH_ObjectResponse.Handled
        ElseIf CType(m_scroller.Bounds, RectangleF).Contains(e.CanvasLocation) Then
          ' The scroller decides whether the press starts a drag. A press it refuses is still
          ' reported as handled, so the base attributes do not act on it.
          DraggingIndex = m_scroller.MouseDown(e.WinFormsEventArgs, e.CanvasLocation)
          If DraggingIndex Then
            Return GH_ObjectResponse.Capture
          Else
            Return GH_ObjectResponse.Handled
          End If
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    ''' <summary>
    ''' Ends an index drag: passes the release to the scroller, clears the drag flag and releases
    ''' the capture.
    ''' </summary>
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = MouseButtons.Left AndAlso DraggingIndex Then
        m_scroller.MouseUp(e.WinFormsEventArgs, e.CanvasLocation)
        DraggingIndex = False
        sender.Invalidate()
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function

    ''' <summary>
    ''' Base tooltip first; the two control areas then replace its text and drop the description.
    ''' </summary>
    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
      MyBase.SetupTooltip(point, e)

      If CType(PathMenuBounds, RectangleF).Contains(point) Then
        e.Text = "Click here to show all currently available paths"
        e.Description = Nothing
      ElseIf CType(m_scroller.Bounds, RectangleF).Contains(point) Then
        e.Text = "Click and drag to adjust the selected item within the current list"
        e.Description = Nothing
      End If
    End Sub
#End Region

    ''' <summary>
    ''' Handles both kinds of menu entry: a null Tag resets to "{first}", and a GH_Path Tag selects
    ''' that path. Each real change records an undo event before changing TreePath, then re-solves;
    ''' choosing the active entry again does nothing.
    ''' </summary>
    Private Sub Menu_PathClicked(ByVal sender As Object, ByVal e As EventArgs)
      Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If item Is Nothing Then Return
      If item.Tag Is Nothing Then
        If Owner.TreePath Is Nothing Then Return
        Owner.RecordUndoEvent("Select {first}")
        Owner.TreePath = Nothing
        Owner.ExpireSolution(True)
        Return
      End If

      Dim p As GH_Path = TryCast(item.Tag, GH_Path)
      If p Is Nothing Then Return

      ' A null current path always counts as different from a chosen explicit path, even one equal
      ' to the tree's first path.
      If Owner.TreePath Is Nothing OrElse Owner.TreePath.CompareTo(p) <> 0 Then
        Owner.RecordUndoEvent("Select " + p.ToString())
        Owner.TreePath = p
        Owner.ExpireSolution(True)
      End If
    End Sub

#Region "Render methods"

    ''' <summary>
    ''' Wires are drawn on their own channel. Everything else happens on the Objects channel and is
    ''' skipped when Bounds, grown by 10 px, is out of view.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)

        Case GH_CanvasChannel.Objects

          If Not canvas.Viewport.IsVisible(Bounds, 10) Then Return

          Dim palette As GH_Palette = GH_CapsuleRenderEngine.GetImpliedPalette(Owner)
          Dim style As GH_PaletteStyle = GH_CapsuleRenderEngine.GetImpliedStyle(palette, Me)

          ' Capsule background with input and output grips, disposed right after drawing.
          Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, palette)
          capsule.AddInputGrip(InputGrip)
          capsule.AddOutputGrip(OutputGrip)
          capsule.Render(graphics, Selected, Owner.Locked, Owner.Hidden)
          capsule.Dispose()

          canvas.SetSmartTextRenderingHint()

          RenderNickName(canvas, graphics, style)
          RenderPathUI(canvas, graphics, style)
          RenderItemUI(canvas, graphics, style)

          ' The small decorative icon in the top-left corner appears only while ZoomFadeMedium is
          ' non-zero.
          If (GH_Canvas.ZoomFadeMedium > 0) Then RenderCherry(graphics, GH_Canvas.ZoomFadeMedium, Bounds.Location)

          graphics.SmoothingMode = SmoothingMode.HighQuality
      End Select
    End Sub
    ''' <summary>
    ''' The nickname is drawn at 60% of the zoom fade alpha and skipped below 5; for example, a fade
    ''' of 200 gives alpha 120.
    ''' </summary>
    Private Sub RenderNickName(canvas As GH_Canvas, graphics As Graphics, style As GH_PaletteStyle)
      Dim colourA As Integer = GH_Canvas.ZoomFadeLow
      If colourA < 5 Then Return

      Dim colour As SolidBrush = New SolidBrush(Color.FromArgb(Convert.ToInt32(colourA * 0.6), style.Text))
      graphics.DrawString(Owner.NickName, GH_FontServer.StandardAdjusted, colour, NameBounds, GH_TextRenderingConstants.CenterCenter)

      colour.Dispose()
    End Sub
    Private Sub RenderPathUI(canvas As GH_Canvas, graphics As Graphics, style As GH_PaletteStyle)
      Dim colourA As Integer = GH_Canvas.ZoomFadeLow
      If colourA = 0 Then Return

      Dim menuBounds As Rectangle = PathMenuBounds

      ' White backdrop at 80% of the fade alpha. Hovering fills the drop-down square with full
      ' white and draws its separator at full alpha; otherwise the separator sits at 20%.
      Dim pathBack As SolidBrush = New SolidBrush(Color.FromArgb(Convert.ToInt32(0.8 * colourA), Color.White))
      graphics.FillRectangle(pathBack, PathBounds)
      pathBack.Dispose()

      If OverDropDown Then
        Dim menuBack As SolidBrush = New SolidBrush(Color.FromArgb(colourA, Color.White))
        graphics.FillRectangle(menuBack, menuBounds)
        menuBack.Dispose()
        Dim menuSeparator As Pen = New Pen(Color.FromArgb(colourA, style.Edge))
        graphics.DrawLine(menuSeparator, menuBounds.X, menuBounds.Y, menuBounds.X, menuBounds.Bottom)
        menuSeparator.Dispose()
      Else
        Dim menuSeparator As Pen = New Pen(Color.FromArgb(Convert.ToInt32(0.2 * colourA), style.Edge))
        graphics.DrawLine(menuSeparator, menuBounds.X, menuBounds.Y, menuBounds.X, menuBounds.Bottom)
        menuSeparator.Dispose()
      End If

      Dim pathEdge As Pen = New Pen(Color.FromArgb(colourA, style.Edge))
      graphics.DrawRectangle(pathEdge, PathBounds)
      pathEdge.Dispose()

      GH_GraphicsUtil.ShadowRectangle(graphics, PathBounds, 6, Convert.ToInt32(colourA * 0.1))

      Dim pathText As SolidBrush = New SolidBrush(Color.FromArgb(colourA, style.Text))
      ' A null TreePath is shown as "{first}", matching the menu entry and the solution's fallback
      ' to the first path.
      If Owner.TreePath Is Nothing Then
        graphics.DrawString("{first}", GH_FontServer.StandardAdjusted, pathText, PathNameBounds, GH_TextRenderingConstants.CenterCenter)
      Else
        graphics.DrawString(Owner.TreePath.ToString(), GH_FontServer.StandardAdjusted, pathText, PathNameBounds, GH_TextRenderingConstants.CenterCenter)
      End If


      ' The arrow centre is snapped to whole pixels, and the triangle points down, 8 px wide and 7
      ' px tall. Example: a menu square at (247, 70, 20, 20) gives centre (257, 80) and points
      ' (253, 77), (257, 84), (261, 77).
      Dim anchor As PointF = New PointF(menuBounds.X + 0.5F * menuBounds.Width, menuBounds.Y + 0.5F * menuBounds.Height)
      anchor = GH_Convert.ToPoint(anchor)
      Dim arrowPoints() As PointF = New PointF() {New PointF(anchor.X - 4, anchor.Y - 3),
                                                  New PointF(anchor.X + 0, anchor.Y + 4),
                                                  New PointF(anchor.X + 4, anchor.Y - 3)}
      graphics.FillPolygon(pathText, arrowPoints)
      pathText.Dispose()
    End Sub
    Private Sub RenderItemUI(canvas As GH_Canvas, graphics As Graphics, style As GH_PaletteStyle)
      Dim colourA As Integer = GH_Canvas.ZoomFadeLow
      If colourA = 0 Then Return

      ' Pulls the owner's index into the scroller on each frame, so changes to TreeIndex made
      ' elsewhere show up, except mid-drag when the scroller's own value must win.
      If Not DraggingIndex AndAlso m_scroller.Value <> Owner.TreeIndex Then
        m_scroller.Value = Owner.TreeIndex
      End If

      m_scroller.DrawBorder = False
      ' Each frame the current fade alpha replaces the colours' own alpha, so the scroller fades
      ' with zoom like the other rows.
      m_scroller.BottomColour = Color.FromArgb(colourA, m_scroller.BottomColour)
      m_scroller.TopColour = Color.FromArgb(colourA, m_scroller.TopColour)
      m_scroller.TextColour = Color.FromArgb(Convert.ToInt32(colourA * 1.0), style.Text)

      ' Clipping keeps the scroller's drawing inside its row.
      graphics.SetClip(m_scroller.Bounds)
      m_scroller.Render(graphics)
      graphics.ResetClip()

      Dim scrollerEdge As Pen = New Pen(Color.FromArgb(colourA, style.Edge))
      Dim edge As Rectangle = m_scroller.Bounds
      ' DrawRectangle covers width + 1 by height + 1 pixels, so the size is reduced by one to
      ' match the enlarged box from Layout.
      edge.Width -= 1 : edge.Height -= 1
      graphics.DrawRectangle(scrollerEdge, edge)
      scrollerEdge.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a small fruit icon relative to anchor (a red gradient ball with a highlight, a stem
    ''' and a two-tone leaf), with its colours faded by alpha.
    ''' </summary>
    Private Sub RenderCherry(graphics As Graphics, alpha As Integer, anchor As PointF)
      graphics.SmoothingMode = SmoothingMode.HighQuality
      ' The half-pixel shift aligns the anti-aliased strokes with pixel centres.
      anchor.X -= 0.5F : anchor.Y -= 0.5F

      Dim eyeBounds As RectangleF = New RectangleF(anchor.X + 2.0F, anchor.Y + 2.0F, 12, 12)
      Dim irisBounds As RectangleF = New RectangleF(anchor.X + 4.0F, anchor.Y + 4.0F, 5, 5)

      Dim eyeShadow As Pen = New Pen(Color.FromArgb(Convert.ToInt32(alpha * 0.1), Color.Black), 2)
      graphics.DrawEllipse(eyeShadow, eyeBounds)
      eyeShadow.Dispose()

      Dim stemPen As Pen = New Pen(Color.FromArgb(alpha, 50, 0, 0), 2)
      Dim pointA, pointB, pointC, pointD As PointF

      ' Stem: two Bezier segments, from the top of the ball up to (17, -8) and back down to (20,
      ' 0), relative to anchor.
      pointA = New PointF(anchor.X + 9.5F, anchor.Y + 5.0F) : pointB = New PointF(anchor.X + 13.5F, anchor.Y + 1.0F)
      pointC = New PointF(anchor.X + 17.0F, anchor.Y - 2.0F) : pointD = New PointF(anchor.X + 17.0F, anchor.Y - 8.0F)
      graphics.DrawBezier(stemPen, pointA, pointB, pointC, pointD)

      pointA = New PointF(anchor.X + 17.0F, anchor.Y - 8.0F) : pointB = New PointF(anchor.X + 19.0F, anchor.Y - 6.0F)
      pointC = New PointF(anchor.X + 20.0F, anchor.Y - 4.0F) : pointD = New PointF(anchor.X + 20.0F, anchor.Y - 0.0F)
      graphics.DrawBezier(stemPen, pointA, pointB, pointC, pointD)
      stemPen.Dispose()

      Dim eyeA As PointF = New PointF(eyeBounds.Left + 1, eyeBounds.Top + 1)
      Dim eyeB As PointF = New PointF(eyeBounds.Right - 1, eyeBounds.Bottom - 1)
      ' Diagonal gradient across the ball from bright to dark red. TileFlipXY mirrors it beyond
      ' its end points, so the corners of the ellipse get no hard edge.
      Dim cherryBrush As LinearGradientBrush = New LinearGradientBrush(eyeA, eyeB, Color.FromArgb(alpha, 255, 0, 0), Color.FromArgb(alpha, 150, 0, 0))
      cherryBrush.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(cherryBrush, eyeBounds)
      cherryBrush.Dispose()
      Dim irisBrush As SolidBrush = New SolidBrush(Color.FromArgb(Convert.ToInt32(alpha * 0.5), 255, 255, 255))
      graphics.FillEllipse(irisBrush, irisBounds)
      irisBrush.Dispose()

      ' Leaf outline closed from two curves between (18, -9) and (6, -1). The gradient then runs
      ' from dark green at (18, -9) to lighter green at (6, -1).
      Dim leafShape As GraphicsPath = New GraphicsPath()
      pointA = New PointF(anchor.X + 18.0F, anchor.Y - 9.0F) : pointB = New PointF(anchor.X + 9.0F, anchor.Y - 9.0F)
      pointC = New PointF(anchor.X + 6.0F, anchor.Y - 6.5F) : pointD = New PointF(anchor.X + 6.0F, anchor.Y - 1.0F)
      leafShape.AddBezier(pointA, pointB, pointC, pointD)
      pointA = New PointF(anchor.X + 6.0F, anchor.Y - 1.0F) : pointB = New PointF(anchor.X + 11.0F, anchor.Y - 1.0F)
      pointC = New PointF(anchor.X + 18.0F, anchor.Y - 1.5F) : pointD = New PointF(anchor.X + 18.0F, anchor.Y - 9.0F)
      leafShape.AddBezier(pointA, pointB, pointC, pointD)
      leafShape.CloseFigure()
      eyeA = New PointF(pointD.X, pointD.Y) : eyeB = New PointF(pointA.X, pointA.Y)
      Dim leafBrushG As LinearGradientBrush = New LinearGradientBrush(eyeA, eyeB, Color.FromArgb(alpha, 0, 100, 0), Color.FromArgb(alpha, 40, 150, 0))
      leafBrushG.WrapMode = WrapMode.TileFlipXY
      graphics.FillPath(leafBrushG, leafShape)
      leafBrushG.Dispose()

      ' A lighter inner shape along the leaf's midline, filled over the leaf.
      pointA = New PointF(anchor.X + 17.0F, anchor.Y - 8.0F) : pointB = New PointF(anchor.X + 11.0F, anchor.Y - 7.0F)
      pointC = New PointF(anchor.X + 11.0F, anchor.Y - 4.0F) : pointD = New PointF(anchor.X + 7.0F, anchor.Y - 2.0F)
      leafShape.Dispose()
      leafShape = New GraphicsPath()
      leafShape.AddBezier(pointA, pointB, pointC, pointD)
      pointA = New PointF(anchor.X + 7.0F, anchor.Y - 2.0F) : pointB = New PointF(anchor.X + 12.0F, anchor.Y - 3.0F)
      pointC = New PointF(anchor.X + 12.0F, anchor.Y - 6.0F) : pointD = New PointF(anchor.X + 17.0F, anchor.Y - 8.0F)
      leafShape.AddBezier(pointA, pointB, pointC, pointD)
      leafShape.CloseFigure()
      graphics.FillPath(Brushes.YellowGreen, leafShape)
      leafShape.Dispose()
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' Parameter that outputs a single item chosen from the tree of its one source. TreePath and
  ''' TreeIndex hold the selection, which the attributes class reads and changes.
  ''' </summary>
  Public Class GH_ItemPicker
    Inherits GH_Param(Of IGH_Goo)
    Implements IGH_PreviewObject
    Implements IGH_BakeAwareObject

    Public Sub New()
      ' Tree access, since the whole incoming tree is needed to pick from.
      MyBase.New(New GH_InstanceDescription("Cherry Picker", "Item", "Pick a single item from a data tree", "Params", "Util"), GH_ParamAccess.tree)
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ItemPickerAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_CherryPicker_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    ''' <summary>
    ''' A constant id, identical for every instance.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{0AB6ACBF-40A6-40E1-A14E-CF0C06268E68}")
      End Get
    End Property

    ''' <summary>
    ''' A null _TreePath means "use the first path in the tree".
    ''' </summary>
    Private _TreePath As GH_Path
    Private _TreeIndex As Integer
    Private m_hidden As Boolean = False
    Public Property TreePath As GH_Path
      Get
        Return _TreePath
      End Get
      Set(ByVal value As GH_Path)
        _TreePath = value
      End Set
    End Property
    Public Property TreeIndex As Integer
      Get
        Return _TreeIndex
      End Get
      Set(value As Integer)
        _TreeIndex = value
      End Set
    End Property

    ''' <summary>
    ''' Null unless exactly one source is connected, so the path menu shows no paths when the input
    ''' is missing.
    ''' </summary>
    Public ReadOnly Property DataTree() As IGH_Structure
      Get
        If Sources.Count <> 1 Then Return Nothing
        Return Sources(0).VolatileData
      End Get
    End Property
    ''' <summary>
    ''' The branch currently picked, or null with no tree or an empty tree. A null TreePath falls
    ''' back to Branch(0).
    ''' </summary>
    Public ReadOnly Property DataList As IList
      Get
        Dim tree As IGH_Structure = DataTree
        If tree Is Nothing Then Return Nothing
        If tree.PathCount = 0 Then Return Nothing

        If TreePath Is Nothing Then
          Return tree.Branch(0)
        Else
          Return tree.Branch(TreePath)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Items are created as GH_ObjectWrapper, which holds values of any type.
    ''' </summary>
    Protected Overrides Function InstantiateT() As IGH_Goo
      Return New GH_ObjectWrapper()
    End Function
    ''' <summary>
    ''' Replaces the usual collection: instead of copying the source tree, the output becomes at
    ''' most one item. Every early exit leaves the data empty, because it is cleared first.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_FromSources()
      m_data.Clear()

      If Sources.Count = 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "No tree to cherry pick from")
        Phase = GH_SolutionPhase.Failed
        Return
      End If

      If Sources.Count > 1 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "It should not have been possible to assign more than one source")
        Phase = GH_SolutionPhase.Failed
        Return
      End If


      ' The source collects first, so its VolatileData is current before it is read.
      Sources(0).CollectData()
      Dim tree As IGH_Structure = Sources(0).VolatileData
      If tree.PathCount = 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Data tree is empty")
        ' An empty tree counts as a computed result with empty output, not a failure.
        Phase = GH_SolutionPhase.Computed
        Return
      End If

      Dim path As GH_Path = TreePath
      If path Is Nothing Then path = tree.Paths(0)

      ' A path that is not in the tree, such as a stored TreePath, warns and leaves the output
      ' empty.
      If Not tree.PathExists(path) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Path " + path.ToString() + " does not exist within the tree")
        Return
      End If

      Dim branch As IList = tree.Branch(path)
      If branch Is Nothing Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Path " + path.ToString() + " contains no items")
        Return
      End If

      ' Clamps the index into range. Example: with a branch of 3 items, TreeIndex 7 warns and
      ' picks index 2, and TreeIndex -2 warns and picks 0. For an empty branch, i ends up at -1
      ' after the second check.
      Dim i As Integer = TreeIndex
      If i < 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Index too low, will pick the first item in the list")
        i = 0
      End If
      If i >= branch.Count Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Index too high, will pick the last item in the list")
        i = branch.Count - 1
      End If

      ' The range guard turns that -1 into Nothing, and items that are not IGH_Goo also become
      ' Nothing through TryCast; that Nothing is then passed to Append.
      Dim goo As IGH_Goo = TryCast(If(i >= 0 AndAlso i < branch.Count, branch.Item(i), Nothing), IGH_Goo)

      m_data.Clear()
      m_data.Append(goo)
    End Sub

    ''' <summary>
    ''' The TreePath chunk is written only when a path is set, while ListIndex is always written.
    ''' Base data follows.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If TreePath IsNot Nothing Then
        Dim path As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("TreePath")
        TreePath.Write(path)
      End If
      writer.SetInt32("ListIndex", TreeIndex)

      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Mirror of Write: a missing TreePath chunk reads back as null, meaning "{first}".
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      TreeIndex = reader.GetInt32("ListIndex")
      ' When no attributes exist yet, they are created here and the scroller is seeded with the
      ' stored index.
      If Attributes Is Nothing Then
        CreateAttributes()
        CType(Attributes, GH_ItemPickerAttributes).m_scroller.Value = TreeIndex
      End If

      Dim path As GH_IO.Serialization.GH_IReader = reader.FindChunk("TreePath")
      If path Is Nothing Then
        TreePath = Nothing
      Else
        Dim pp As GH_Path = New GH_Path()
        pp.Read(path)
        TreePath = pp
      End If

      Return MyBase.Read(reader)
    End Function


#Region "IGH_PreviewObject implementation"
    ''' <summary>
    ''' Preview visibility flag, only stored here.
    ''' </summary>
    Public Property Hidden As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
    ''' <summary>
    ''' The preview members delegate to the inherited Preview_ helpers.
    ''' </summary>
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return Preview_ComputeClippingBox()
      End Get
    End Property
    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub
#End Region

#Region "IGH_BakeAwareObject Implementation"
    ''' <summary>
    ''' Bakeable whenever the output holds anything.
    ''' </summary>
    Public ReadOnly Property IsBakeCapable As Boolean Implements IGH_BakeAwareObject.IsBakeCapable
      Get
        Return Not m_data.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' This overload passes Nothing for the object attributes.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      BakeGeometry(doc, Nothing, obj_ids)
    End Sub
    ''' <summary>
    ''' Bakes the output data into doc with the given attributes and appends the new object ids to
    ''' the caller's obj_ids list.
    ''' </summary>
    Public Sub BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, obj_ids As List(Of System.Guid)) Implements IGH_BakeAwareObject.BakeGeometry
      Dim bk As New GH_BakeUtility(OnPingDocument)
      bk.BakeObjects(m_data, att, doc)

      obj_ids.AddRange(bk.BakedIds)
    End Sub
#End Region
  End Class
End Namespace
