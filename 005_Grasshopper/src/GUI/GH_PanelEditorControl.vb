' A WinForms control for editing a panel's text and display settings. It pairs the ContentBox text
' box with twelve icon buttons centred in the control's padding bands: alignment along the top,
' font buttons on the left, paths, indices and colour on the right, and multiline, wrap and
' special codes along the bottom. Every button rectangle is recomputed from ClientRectangle and
' Padding whenever it is asked for, so hit testing, hover boxes, tooltips and painting always
' agree on the layout. Clicks change the properties object held in m_properties and copy the
' visible ones, such as wrap, alignment, font and colours, onto ContentBox. Any mouse activity
' invalidates the control so OnPaintBackground redraws the state and hover highlights.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Namespace Grasshopper.GUI
Public Class GH_PanelEditorControl

  Private Shared ReadOnly IconSize As Integer = Global_Proc.UiAdjust(24)
  ''' <summary>
  ''' Side length of each square button cell. Neighbouring buttons are offset by exactly this
  ''' amount, so they touch edge to edge.
  ''' </summary>
  Private Shared ReadOnly ButtonSize As Integer = Global_Proc.UiAdjust(28)

  ''' <summary>
  ''' Members run in the same order as the array from AllButtons, so AlignLeft (0) through
  ''' SpecialCodes (11) match array positions, and MaxIndex equals the last valid position.
  ''' </summary>
  Private Enum Buttons
    None = -1
    AlignLeft
    AlignCenter
    AlignRight
    IncreaseFont
    AssignFont
    DecreaseFont
    DrawIndices
    DrawPaths
    AssignColour
    MultiLine
    Wrap
    SpecialCodes
    MaxIndex = SpecialCodes
  End Enum

  Public Sub New()
    InitializeComponent()

    ' Selectable lets the control take focus. Double buffering with AllPaintingInWmPaint prevents
    ' flicker, since every mouse move causes a full repaint. ResizeRedraw is needed because every
    ' button position depends on the client size.
    SetStyle(ControlStyles.Selectable, True)
    SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    SetStyle(ControlStyles.ResizeRedraw, True)
    SetStyle(ControlStyles.AllPaintingInWmPaint, True)

  End Sub

  ''' <summary>
  ''' The setter below either resets this object or replaces it, and never assigns Nothing, so every
  ''' member can read it without a null check.
  ''' </summary>
  Private m_properties As New GH_PanelProperties

  Public Property PanelProperties As GH_PanelProperties
    Get
      Return m_properties
    End Get
    Set
      ' When Value is Nothing, the existing instance is reset to defaults in place rather than
      ' being replaced.
      If Value Is Nothing Then
        m_properties.ResetToDefault()
      Else
        ' A new instance is built from Value instead of storing Value itself, so later edits made
        ' in this control land on the control's own object.
        m_properties = New GH_PanelProperties(Value)
      End If

      ' When wrapping is on, only a vertical scrollbar is shown, because wrapped text does not
      ' need horizontal scrolling.
      If m_properties.Wrap Then
        ContentBox.WordWrap = True
        ContentBox.ScrollBars = ScrollBars.Vertical
      Else
        ContentBox.WordWrap = False
        ContentBox.ScrollBars = ScrollBars.Both
      End If

      Select Case m_properties.Alignment
        ' Default and Left both show as left-aligned text; only the button highlight tells the two
        ' apart.
        Case Grasshopper.Kernel.Special.GH_Panel.Alignment.Default, Grasshopper.Kernel.Special.GH_Panel.Alignment.Left
          ContentBox.TextAlign = HorizontalAlignment.Left
        Case Grasshopper.Kernel.Special.GH_Panel.Alignment.Right
          ContentBox.TextAlign = HorizontalAlignment.Right
        Case Grasshopper.Kernel.Special.GH_Panel.Alignment.Center
          ContentBox.TextAlign = HorizontalAlignment.Center
      End Select

      ' Only the family and style of the panel font are used. The editor always shows 10 points,
      ' which is why the font-size tooltips say size only affects the actual panel.
      Dim font As Font = GH_FontServer.NewFont(m_properties.Font, 10.0F, m_properties.Font.Style)
      ContentBox.Font = font
      ' A text box rejects semi-transparent background colours, so both colours are made fully
      ' opaque before they are assigned.
      ContentBox.BackColor = StripAlpha(m_properties.InferredBackColour)
      ContentBox.ForeColor = StripAlpha(m_properties.InferredForeColour)

      ' Repaint so the button highlights reflect the new properties.
      Invalidate()
    End Set
  End Property

  Public Property PanelContent As String
    Get
      Return ContentBox.Text
    End Get
    Set(value As String)
      ContentBox.Text = value
    End Set
  End Property

#Region "Buttons"
  ''' <summary>
  ''' The order here must match the Buttons enum so that an enum value can index this array.
  ''' </summary>
  Private Function AllButtons() As Rectangle()
    Return New Rectangle() {ButtonAlignLeft,
                            ButtonAlignCenter,
                            ButtonAlignRight,
                            ButtonIncreaseFont,
                            ButtonAssignFont,
                            ButtonDecreaseFont,
                            ButtonDrawIndices,
                            ButtonDrawPaths,
                            ButtonAssignColour,
                            ButtonMultiLine,
                            ButtonWrap,
                            ButtonSpecialCodes}
  End Function

  ''' <summary>
  ''' Anchor of the top row. It is centred horizontally and sits at half the top padding. For
  ''' example, with width 400, Padding.Top 40 and ButtonSize 28: x = 200 - 14 = 186, y = 20 - 14 =
  ''' 6. The left and right alignment buttons then start at x = 158 and x = 214.
  ''' </summary>
  Private ReadOnly Property ButtonAlignCenter As Rectangle
    Get
      Dim x As Integer = ClientRectangle.X + ClientRectangle.Width \ 2
      Dim y As Integer = ClientRectangle.Y + Padding.Top \ 2
      x -= (ButtonSize \ 2)
      y -= (ButtonSize \ 2)
      Return New Rectangle(x, y, ButtonSize, ButtonSize)
    End Get
  End Property

  Private ReadOnly Property ButtonAlignLeft As Rectangle
    Get
      Dim rec As Rectangle = ButtonAlignCenter
      rec.Offset(-ButtonSize, 0)
      Return rec
    End Get
  End Property

  Private ReadOnly Property ButtonAlignRight As Rectangle
    Get
      Dim rec As Rectangle = ButtonAlignCenter
      rec.Offset(ButtonSize, 0)
      Return rec
    End Get
  End Property

  ''' <summary>
  ''' Anchor of the left column, centred vertically within the left padding band. Increase sits one
  ''' cell above it and Decrease one cell below.
  ''' </summary>
  Private ReadOnly Property ButtonAssignFont As Rectangle
    Get
      Dim x As Integer = ClientRectangle.X + Padding.Left \ 2
      Dim y As Integer = ClientRectangle.Y + ClientRectangle.Height \ 2
      x -= (ButtonSize \ 2)
      y -= (ButtonSize \ 2)
      Return New Rectangle(x, y, ButtonSize, ButtonSize)
    End Get
  End Property

  Private ReadOnly Property ButtonIncreaseFont As Rectangle
    Get
      Dim rec As Rectangle = ButtonAssignFont
      rec.Offset(0, -ButtonSize)
      Return rec
    End Get
  End Property

  Private ReadOnly Property ButtonDecreaseFont As Rectangle
    Get
      Dim rec As Rectangle = ButtonAssignFont
      rec.Offset(0, ButtonSize)
      Return rec
    End Get
  End Property

  ''' <summary>
  ''' Anchor of the right column, measured inward from the right edge by half the right padding.
  ''' Indices sits one cell above and colour one cell below.
  ''' </summary>
  Private ReadOnly Property ButtonDrawPaths As Rectangle
    Get
      Dim x As Integer = ClientRectangle.Right - Padding.Right \ 2
      Dim y As Integer = ClientRectangle.Y + ClientRectangle.Height \ 2
      x -= (ButtonSize \ 2)
      y -= (ButtonSize \ 2)
      Return New Rectangle(x, y, ButtonSize, ButtonSize)
    End Get
  End Property

  Private ReadOnly Property ButtonDrawIndices As Rectangle
    Get
      Dim rec As Rectangle = ButtonDrawPaths
      rec.Offset(0, -ButtonSize)
      Return rec
    End Get
  End Property

  Private ReadOnly Property ButtonAssignColour As Rectangle
    Get
      Dim rec As Rectangle = ButtonDrawPaths
      rec.Offset(0, ButtonSize)
      Return rec
    End Get
  End Property

  ''' <summary>
  ''' Anchor of the bottom row, centred horizontally at half the bottom padding up from the bottom
  ''' edge. MultiLine sits to its left and SpecialCodes to its right.
  ''' </summary>
  Private ReadOnly Property ButtonWrap As Rectangle
    Get
      Dim x As Integer = ClientRectangle.X + ClientRectangle.Width \ 2
      Dim y As Integer = ClientRectangle.Bottom - Padding.Bottom \ 2
      x -= (ButtonSize \ 2)
      y -= (ButtonSize \ 2)
      Return New Rectangle(x, y, ButtonSize, ButtonSize)
    End Get
  End Property

  Private ReadOnly Property ButtonMultiLine As Rectangle
    Get
      Dim rec As Rectangle = ButtonWrap
      rec.Offset(-ButtonSize, 0)
      Return rec
    End Get
  End Property

  Private ReadOnly Property ButtonSpecialCodes As Rectangle
    Get
      Dim rec As Rectangle = ButtonWrap
      rec.Offset(ButtonSize, 0)
      Return rec
    End Get
  End Property
#End Region

#Region "Interaction"
  ''' <summary>
  ''' The hover box is drawn from the live cursor position, so enter, leave and move all force a
  ''' repaint. On leave, the repaint finds no button under the cursor and clears the box.
  ''' </summary>
  Private Sub GH_PanelEditorControl_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
    Invalidate()
  End Sub

  Private Sub GH_PanelEditorControl_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
    Invalidate()
  End Sub

  Private Sub GH_PanelEditorControl_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
    Invalidate()
  End Sub

  ''' <summary>
  ''' The ElseIf chain makes at most one button react to a click. A click outside every button
  ''' changes nothing and only repaints.
  ''' </summary>
  Private Sub GH_PanelEditorControl_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
    If (ButtonAlignCenter.Contains(e.Location)) Then

      ' Clicking the active alignment again reverts to Default, which displays as left, so each
      ' alignment button works as a toggle.
      If PanelProperties.Alignment = GH_Panel.Alignment.Center Then
        PanelProperties.Alignment = GH_Panel.Alignment.Default
        ContentBox.TextAlign = HorizontalAlignment.Left
      Else
        PanelProperties.Alignment = GH_Panel.Alignment.Center
        ContentBox.TextAlign = HorizontalAlignment.Center
      End If

    ElseIf (ButtonAlignLeft.Contains(e.Location)) Then

      If PanelProperties.Alignment = GH_Panel.Alignment.Left Then
        PanelProperties.Alignment = GH_Panel.Alignment.Default
        ContentBox.TextAlign = HorizontalAlignment.Left
      Else
        PanelProperties.Alignment = GH_Panel.Alignment.Left
        ContentBox.TextAlign = HorizontalAlignment.Left
      End If

    ElseIf (ButtonAlignRight.Contains(e.Location)) Then

      If PanelProperties.Alignment = GH_Panel.Alignment.Right Then
        PanelProperties.Alignment = GH_Panel.Alignment.Default
        ContentBox.TextAlign = HorizontalAlignment.Left
      Else
        PanelProperties.Alignment = GH_Panel.Alignment.Right
        ContentBox.TextAlign = HorizontalAlignment.Right
      End If

    ElseIf (ButtonIncreaseFont.Contains(e.Location)) Then

      ' Font size changes are stored only in the properties. ContentBox keeps its fixed 10 point
      ' size.
      PanelProperties.IncreaseFont()

    ElseIf (ButtonAssignFont.Contains(e.Location)) Then

      PickNewFont()

    ElseIf (ButtonDecreaseFont.Contains(e.Location)) Then

      PanelProperties.DecreaseFont()

    ElseIf (ButtonDrawIndices.Contains(e.Location)) Then

      PanelProperties.DrawIndices = Not PanelProperties.DrawIndices

    ElseIf (ButtonDrawPaths.Contains(e.Location)) Then

      PanelProperties.DrawPaths = Not PanelProperties.DrawPaths

    ElseIf (ButtonAssignColour.Contains(e.Location)) Then

      'Start Colour picking menu here.
      Dim menu As New ToolStripDropDown
      ' Builds a popup with a label and a colour picker seeded with the current panel colour. The
      ' chosen colour arrives through MenuColourChanged.
      GH_DocumentObject.Menu_AppendItem(menu, "Panel Background", Nothing, False)
      GH_DocumentObject.Menu_AppendColourPicker(menu, PanelProperties.Colour, New GH_DocumentObject.ColourEventHandler(AddressOf MenuColourChanged))
      ' The menu opens at the click point, which is in this control's client coordinates.
      menu.Show(Me, e.Location)

    ElseIf (ButtonWrap.Contains(e.Location)) Then

      ' Toggles wrapping and mirrors it onto ContentBox in the same way the PanelProperties setter
      ' does.
      PanelProperties.Wrap = Not PanelProperties.Wrap
      If PanelProperties.Wrap Then
        ContentBox.WordWrap = True
        ContentBox.ScrollBars = ScrollBars.Vertical
      Else
        ContentBox.WordWrap = False
        ContentBox.ScrollBars = ScrollBars.Both
      End If

    ElseIf (ButtonMultiLine.Contains(e.Location)) Then

      ' Multiline and special codes have no effect inside the editor; they are only stored and
      ' shown as highlights.
      PanelProperties.Multiline = Not PanelProperties.Multiline

    ElseIf (ButtonSpecialCodes.Contains(e.Location)) Then

      PanelProperties.SpecialCodes = Not PanelProperties.SpecialCodes

    End If
    ' Repaint so toggled states and alignment highlights update straight away.
    Invalidate()
  End Sub

  ''' <summary>
  ''' Stores the picked colour, then recomputes the inferred back and fore colours. The foreground
  ''' can depend on the new background, so both are refreshed.
  ''' </summary>
  Private Sub MenuColourChanged(sender As GH_ColourPicker, e As GH_ColourPickerEventArgs)
    PanelProperties.Colour = e.Colour
    ContentBox.BackColor = StripAlpha(PanelProperties.InferredBackColour)
    ContentBox.ForeColor = StripAlpha(PanelProperties.InferredForeColour)
  End Sub

  ''' <summary>
  ''' Keeps RGB and forces alpha to 255. For example, ARGB (128, 255, 200, 0) becomes (255, 255,
  ''' 200, 0).
  ''' </summary>
  Private Function StripAlpha(color As Color) As Color
    Return System.Drawing.Color.FromArgb(color.R, color.G, color.B)
  End Function

  ''' <summary>
  ''' Shows the font picker parented to the containing form. A Nothing result means the user
  ''' cancelled, and the properties stay untouched.
  ''' </summary>
  Public Sub PickNewFont()
    Dim font As Font = GH_FontPicker.ShowFontPickerWindow(PanelProperties.Font, FindForm())
    If font IsNot Nothing Then
      PanelProperties.Font = font
      ' m_properties and PanelProperties are the same object here, so this reads the font that was
      ' just assigned, again fixed at 10 points.
      Dim f As Font = GH_FontServer.NewFont(m_properties.Font, 10.0F, m_properties.Font.Style)
      ContentBox.Font = f
    End If
  End Sub
#End Region

#Region "Painting"
  ''' <summary>
  ''' Icon bitmaps are loaded per control instance from the GUI resources and drawn on every paint.
  ''' </summary>
  Dim m_iconAlignLeft As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_AlignLeft_24x24
  Dim m_iconAlignCenter As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_AlignCenter_24x24
  Dim m_iconAlignRight As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_AlignRight_24x24

  Dim m_iconIncreaseFont As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_IncreaseFont_24x24
  Dim m_iconDecreaseFont As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_DecreaseFont_24x24
  Dim m_iconAssignFont As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_PickFont_24x24

  Dim m_iconDrawPaths As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_DrawPaths_24x24
  Dim m_iconDrawIndices As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_DrawIndices_24x24

  Dim m_iconAssignColour As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_PickColour_24x24

  Dim m_iconWrap As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_Wrap_24x24
  Dim m_iconMultiLine As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_MultiLine_24x24
  Dim m_iconSpecialCodes As System.Drawing.Bitmap = My.Resources.Res_GUI.Panel_SpecialCodes_24x24

  ''' <summary>
  ''' Left empty so that the base control paints nothing over what OnPaintBackground has drawn.
  ''' </summary>
  Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
    'All paint code lives in OnPaintBackground().
  End Sub

  ''' <summary>
  ''' Draws in layers: clear, then state highlights, then the hover box, then the icons last so
  ''' nothing covers them.
  ''' </summary>
  Protected Overrides Sub OnPaintBackground(e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(BackColor)

    Dim buttonAL As Rectangle = ButtonAlignLeft
    Dim buttonAC As Rectangle = ButtonAlignCenter
    Dim buttonAR As Rectangle = ButtonAlignRight

    Dim buttonII As Rectangle = ButtonIncreaseFont
    Dim buttonAF As Rectangle = ButtonAssignFont
    Dim buttonDF As Rectangle = ButtonDecreaseFont

    Dim buttonDI As Rectangle = ButtonDrawIndices
    Dim buttonDP As Rectangle = ButtonDrawPaths

    Dim buttonAC2 As Rectangle = ButtonAssignColour
    Dim buttonML As Rectangle = ButtonMultiLine
    Dim buttonWR As Rectangle = ButtonWrap
    Dim buttonSC As Rectangle = ButtonSpecialCodes

    'boxes to be highlighted
    Dim highlight As New List(Of Rectangle)
    ' Default alignment adds no highlight, which is how it is told apart from an explicit Left.
    Select Case PanelProperties.Alignment
      Case GH_Panel.Alignment.Left
        highlight.Add(buttonAL)
      Case GH_Panel.Alignment.Center
        highlight.Add(buttonAC)
      Case GH_Panel.Alignment.Right
        highlight.Add(buttonAR)
    End Select

    If PanelProperties.Wrap Then highlight.Add(buttonWR)
    If PanelProperties.Multiline Then highlight.Add(buttonML)
    If PanelProperties.SpecialCodes Then highlight.Add(buttonSC)
    If PanelProperties.DrawPaths Then highlight.Add(buttonDP)
    If PanelProperties.DrawIndices Then highlight.Add(buttonDI)

    If (highlight.Count > 0) Then
      ' The highlighted rectangles are passed together to BoxUnion. Each returned point array is
      ' filled and outlined as one polygon.
      Dim joins As List(Of Point()) = GH_GDI_Util.BoxUnion(highlight)
      If (joins IsNot Nothing AndAlso joins.Count > 0) Then
        Dim brush As Brush = GH_GraphicsUtil.HighlightBrush()
        Dim pen As Pen = GH_GraphicsUtil.HighlightPen()

        For Each join As Point() In joins
          e.Graphics.FillPolygon(brush, join)
          e.Graphics.DrawPolygon(pen, join)
        Next

        ' The brush and pen are created for this paint only and are released after every polygon
        ' has been drawn.
        brush.Dispose()
        pen.Dispose()
      End If
    End If

    ' Cursor.Position is in screen coordinates and must be converted to client coordinates before
    ' hit testing. This check runs on every repaint, not just on mouse events.
    Dim mloc As Point = PointToClient(Cursor.Position)
    If (buttonAC.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonAC, 0, False, True)
    ElseIf (buttonAL.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonAL, 0, False, True)
    ElseIf (buttonAR.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonAR, 0, False, True)
    ElseIf (buttonII.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonII, 0, False, True)
    ElseIf (buttonAF.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonAF, 0, False, True)
    ElseIf (buttonDF.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonDF, 0, False, True)
    ElseIf (buttonDI.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonDI, 0, False, True)
    ElseIf (buttonDP.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonDP, 0, False, True)
    ElseIf (buttonAC2.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonAC2, 0, False, True)
    ElseIf (buttonWR.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonWR, 0, False, True)
    ElseIf (buttonML.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonML, 0, False, True)
    ElseIf (buttonSC.Contains(mloc)) Then
      GH_GraphicsUtil.RenderHighlightBox(e.Graphics, buttonSC, 0, False, True)
    End If

    '24x24 buttons
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonAL, m_iconAlignLeft)
    ' Icons are drawn into the same 28 pixel cells used for hit testing and highlights.
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonAC, m_iconAlignCenter)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonAR, m_iconAlignRight)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonII, m_iconIncreaseFont)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonAF, m_iconAssignFont)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonDF, m_iconDecreaseFont)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonDI, m_iconDrawIndices)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonDP, m_iconDrawPaths)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonAC2, m_iconAssignColour)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonWR, m_iconWrap)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonML, m_iconMultiLine)
    GH_GraphicsUtil.RenderIcon(e.Graphics, buttonSC, m_iconSpecialCodes)
  End Sub
#End Region

#Region "Tooltip"
  ''' <summary>
  ''' Uses the same rectangles as click handling, so a tooltip always describes the button a click
  ''' would trigger. If the point is outside every button, no fields are set.
  ''' </summary>
  Private Sub Tooltip_PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs) Handles Tooltip.PopulateTooltip
    If (ButtonAlignCenter.Contains(e.Point)) Then
      e.Title = "Align Center"
      e.Text = "Center align the contents of the panel"
      e.Icon = My.Resources.Res_GUI.Panel_AlignCenter_24x24
    ElseIf (ButtonAlignLeft.Contains(e.Point)) Then
      e.Title = "Align Left"
      e.Text = "Left align the contents of the panel"
      e.Icon = My.Resources.Res_GUI.Panel_AlignLeft_24x24
    ElseIf (ButtonAlignRight.Contains(e.Point)) Then
      e.Title = "Align Right"
      e.Text = "Right align the contents of the panel"
      e.Icon = My.Resources.Res_GUI.Panel_AlignRight_24x24

    ElseIf (ButtonIncreaseFont.Contains(e.Point)) Then
      e.Title = "Increase Font Size"
      e.Text = "Increase the font size"
      ' Matches PickNewFont and the PanelProperties setter, which both fix the editor font at 10
      ' points.
      e.Description = "(Font size is ignored in this editor and will only affect the actual panel)"
      e.Icon = My.Resources.Res_GUI.Panel_IncreaseFont_24x24

    ElseIf (ButtonAssignFont.Contains(e.Point)) Then
      e.Title = "Change Font"
      e.Text = "Assign a different font to the panel"
      e.Description = "(Font size is ignored in this editor and will only affect the actual panel)"
      e.Icon = My.Resources.Res_GUI.Panel_PickFont_24x24

    ElseIf (ButtonDecreaseFont.Contains(e.Point)) Then
      e.Title = "Decrease Font Size"
      e.Text = "Decrease the font size"
      e.Description = "(Font size is ignored in this editor and will only affect the actual panel)"
      e.Icon = My.Resources.Res_GUI.Panel_DecreaseFont_24x24

    ElseIf (ButtonDrawIndices.Contains(e.Point)) Then
      e.Title = "Draw Indices"
      e.Text = "Prefix the items in the panel with their respective list index"
      e.Icon = My.Resources.Res_GUI.Panel_DrawIndices_24x24
    ElseIf (ButtonDrawPaths.Contains(e.Point)) Then
      e.Title = "Draw Paths"
      e.Text = "Include data tree path indicators between separate data lists"
      e.Icon = My.Resources.Res_GUI.Panel_DrawPaths_24x24

    ElseIf (ButtonAssignColour.Contains(e.Point)) Then
      e.Title = "Change Colour"
      e.Text = "Assign a different background colour to the panel"
      e.Icon = My.Resources.Res_GUI.Panel_PickColour_24x24

    ElseIf (ButtonWrap.Contains(e.Point)) Then
      e.Title = "Wrap Items"
      e.Text = "Wrap wide entries if they exceed the width of the panel"
      e.Icon = My.Resources.Res_GUI.Panel_Wrap_24x24
    ElseIf (ButtonMultiLine.Contains(e.Point)) Then
      e.Title = "Multiline Items"
      e.Text = "Treat the entire panel content as a single item instead of one item per line"
      ' Stored like the other toggles; the editor itself keeps showing the raw text either way.
      e.Description = "(Only applies to panels without incoming wires)"
      e.Icon = My.Resources.Res_GUI.Panel_MultiLine_24x24
    ElseIf (ButtonSpecialCodes.Contains(e.Point)) Then
      e.Title = "Special Codes"
      e.Text = "Convert special codes in the text: {space}, {tab}, {newline}"
      e.Icon = My.Resources.Res_GUI.Panel_SpecialCodes_24x24
    End If
  End Sub
#End Region

End Class
End Namespace
