' A ribbon tab that holds an ordered list of panels, draws its grip label and pane, and shrinks
' its panels to fit the width it is given. The constructor looks up the short name, symbol name
' and icon from the component server by the full category name. DisplayStyle decides both the
' label measured by ComputeTabSize and the label drawn by DrawTabGrip. PerformLayout first lets
' each panel size itself, then collapses columns until the total width fits, then places the
' panels side by side. Tooltip, mouse and render calls pass through the same panel list in order,
' so the order in which panels are added decides both their left-to-right position and which one
' gets an event first.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI.Ribbon
  Public NotInheritable Class GH_RibbonTab
    Inherits Grasshopper.GUI.Ribbon.GH_RibbonContentBase
    Implements Grasshopper.GUI.Ribbon.IGH_RibbonInteractiveObject

#Region "Properties"

    ReadOnly Property Owner As GH_Ribbon
      Get
        Return m_owner
      End Get
    End Property
    ReadOnly Property NameFull As String
      Get
        Return m_nameFull
      End Get
    End Property
    ReadOnly Property NameShort As String
      Get
        Return m_nameShort
      End Get
    End Property
    ReadOnly Property NameSymbol As String
      Get
        Return m_nameSymbol
      End Get
    End Property
    ReadOnly Property Icon As Bitmap
      Get
        Return m_icon
      End Get
    End Property
    ReadOnly Property HasIcon As Boolean
      Get
        ' The icon lookup may return Nothing, so Icon style draws nothing for tabs without one.
        Return m_icon IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Starts as None in the constructor; until it is changed, the grip shows no label and
    ''' ComputeTabSize returns only the padding width.
    ''' </summary>
    Property DisplayStyle As GH_TabDisplay
#End Region

#Region "Size computation"
    ''' <summary>
    ''' Measures the tab using its current DisplayStyle.
    ''' </summary>
    Friend Function ComputeTabSize(font As System.Drawing.Font) As System.Drawing.Size
      Return ComputeTabSize(font, DisplayStyle)
    End Function
    ''' <summary>
    ''' Height is always TabGripHeight. Width is the label width plus UiAdjust(12) of padding.
    ''' Symbol and Icon use a fixed UiAdjust(16) rather than measuring the text, and None still gets
    ''' the padding, so the result is never zero wide. For example, a 60-pixel full name with
    ''' UiAdjust returning its input gives 72.
    ''' </summary>
    Friend Function ComputeTabSize(font As Font, display As GH_TabDisplay) As Size
      Dim output As New Size
      output.Height = GH_RibbonPainter.TabGripHeight
      Select Case display
        Case GH_TabDisplay.FullName
          output.Width = Grasshopper.Kernel.GH_FontServer.StringWidth(m_nameFull, font)
        Case GH_TabDisplay.ShortName
          output.Width = Grasshopper.Kernel.GH_FontServer.StringWidth(m_nameShort, font)
        Case GH_TabDisplay.Symbol
          output.Width = Global_Proc.UiAdjust(16)
        Case GH_TabDisplay.Icon
          output.Width = Global_Proc.UiAdjust(16)
        Case GH_TabDisplay.None
          output.Width = 0
      End Select
      output.Width = output.Width + Global_Proc.UiAdjust(12)
      Return output
    End Function
#End Region

    Sub New(owner As GH_Ribbon, name As String)
      m_owner = owner
      m_nameFull = name
      ' The short name, symbol name and icon are all keyed on the full name.
      m_nameSymbol = Instances.ComponentServer.GetCategorySymbolName(m_nameFull)
      m_nameShort = Instances.ComponentServer.GetCategoryShortName(m_nameFull)
      m_icon = Instances.ComponentServer.GetCategoryIcon(m_nameFull)
      DisplayStyle = GH_TabDisplay.None

      ' The region is a starting size that layout replaces. The top margin equals TabGripHeight,
      ' which is also the grip height that ComputeTabSize reports.
      Region = New System.Drawing.Rectangle(0, 0, 200, 200)
      Padding = New Padding(2)
      Margin = New Padding(0, GH_RibbonPainter.TabGripHeight, 0, 0)
    End Sub
    Private ReadOnly m_icon As System.Drawing.Bitmap = Nothing

    ''' <summary>
    ''' Full name of the tab, usually "Category".
    ''' </summary>
    Private ReadOnly m_nameFull As String = String.Empty
    ''' <summary>
    ''' Short name of the tab, for display purposes.
    ''' </summary>
    Private ReadOnly m_nameShort As String = String.Empty
    ''' <summary>
    ''' Symbolic name to display when space is tight.
    ''' </summary>
    Private ReadOnly m_nameSymbol As String = String.Empty


    ''' <summary>
    ''' Parent ribbon which contains this tab.
    ''' </summary>
    Private ReadOnly m_owner As GH_Ribbon = Nothing
    ''' <summary>
    ''' Panels defined on this ribbon tab.
    ''' </summary>
    Private m_panels As New List(Of GH_RibbonPanel)

    ''' <summary>
    ''' Rectangle of the tab's label strip. DrawTabGrip clips it to the owner's client area, and
    ''' DrawTabPane starts the pane at its bottom edge.
    ''' </summary>
    Public Property Grip As Rectangle = Rectangle.Empty
    Public ReadOnly Property Panels As List(Of GH_RibbonPanel)
      Get
        Return m_panels
      End Get
    End Property

    ''' <summary>
    ''' Matching ignores case, so "Params" and "params" return the same panel. A new panel is
    ''' appended, which makes it the rightmost panel and the last to receive events.
    ''' </summary>
    Public Function EnsurePanel(name As String) As GH_RibbonPanel
      For Each panel As GH_RibbonPanel In m_panels
        If panel.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return panel
      Next

      Dim output As New GH_RibbonPanel(name)
      output.Owner = Me
      m_panels.Add(output)
      Return output
    End Function

    ''' <summary>
    ''' Performs layout of all Ribbon Panels inside this Tab.
    ''' </summary>
    Public Overrides Sub PerformLayout()
      ' If there are no panels, or the client region is under 10 pixels in either direction, the
      ' method returns and the panels keep their previous regions.
      If m_panels.Count = 0 Then Return

      ' Construct initial region.
      Dim rci = ClientRegion
      If rci.Width < 10 OrElse rci.Height < 10 Then Return

      For Each panel In m_panels
        ' Each panel gets a provisional region 100 wide and the full height, then lays itself out,
        ' so its width afterwards reflects its own content.
        panel.Region = New Rectangle(rci.X, rci.Y, 100, rci.Height)
        panel.Visible = True
        panel.PerformLayout()
      Next

      ' Make all the panels fit the region.
      Dim total = TotalPanelWidth()
      Dim width = rci.Width

      ' First pass: sweep from the rightmost panel to the left, asking each to collapse its least
      ' significant column. It stops as soon as the total fits, or when a whole sweep collapses
      ' nothing. For example, with width 500 and panels 300 and 280 (total 580), if the right
      ' panel shrinks to 200 the total becomes 500 and the loop exits before the left panel is
      ' touched.
      While total > width
        Dim collapsedAny = False
        For i = m_panels.Count - 1 To 0 Step -1
          Dim before = m_panels(i).Region.Width

          If m_panels(i).CollapseLeastSignificantColumn() Then
            collapsedAny = True
            Dim after = m_panels(i).Region.Width
            ' The running total is adjusted by each panel's change in width instead of being
            ' summed again.
            total = total - (before - after)
            If total <= width Then Exit While
          End If
        Next

        If Not collapsedAny Then Exit While
      End While

      ' Second pass, used only if collapsing columns was not enough: repeatedly collapse the last
      ' column of the widest panel. The loop ends when there is no panel, when the collapse
      ' reports failure, or when the width does not change, so it cannot spin forever.
      While total > width
        Dim iLargest = LargestPanel()
        If iLargest < 0 Then Exit While

        Dim before = m_panels(iLargest).Region.Width
        If Not m_panels(iLargest).CollapseLastColumn() Then Exit While

        Dim after = m_panels(iLargest).Region.Width
        If after = before Then Exit While
        total = total - (before - after)
      End While

      ' Positions are set only after all widths are final.
      StackPanelsLeftToRight()
    End Sub

    Private Sub StackPanelsLeftToRight()
      If m_panels.Count = 0 Then Return

      Dim columnBounds = ClientRegion
      Dim current As Integer = columnBounds.X

      For i = 0 To m_panels.Count - 1
        ' Each panel starts at the previous panel's right edge with no gap. For example, widths
        ' 120 and 80 give x positions L and L + 120, where L is the client region's left edge.
        m_panels(i).MoveTo(current, columnBounds.Y)
        current = m_panels(i).Region.Right
      Next
    End Sub

    Private Function TotalPanelWidth() As Integer
      Dim total As Integer = 0
      For Each panel In m_panels
        total += panel.Region.Width
      Next
      Return total
    End Function
    ''' <summary>
    ''' Returns -1 only when there are no panels. Because the comparison is &gt;= and starts at 0, a
    ''' zero-width panel can still be chosen, and ties go to the later index.
    ''' </summary>
    Private Function LargestPanel() As Integer
      Dim max_width As Integer = 0
      Dim max_index As Integer = -1

      For i = 0 To m_panels.Count - 1
        Dim w = m_panels(i).Region.Width
        If w >= max_width Then
          max_width = w
          max_index = i
        End If
      Next

      Return max_index
    End Function
    ''' <summary>
    ''' Mirror of LargestPanel: -1 only for an empty list, and ties go to the later index.
    ''' </summary>
    Private Function SmallestPanel() As Integer
      Dim min_width As Integer = Integer.MaxValue
      Dim min_index As Integer = -1

      For i = 0 To m_panels.Count - 1
        Dim w = m_panels(i).Region.Width
        If w <= min_width Then
          min_width = w
          min_index = i
        End If
      Next

      Return min_index
    End Function

    ''' <summary>
    ''' Acts only when the tab is visible and the point lies inside it. Panels are asked in list
    ''' order until one marks the arguments valid.
    ''' </summary>
    Public Sub DisplayTooltip(e As GH_TooltipDisplayEventArgs) Implements IGH_RibbonInteractiveObject.DisplayTooltip
      If Not Me.Visible Then Return
      If Not Me.Contains(e.Point) Then Return

      For Each panel In m_panels
        panel.DisplayTooltip(e)
        If e.Valid Then Exit For
      Next
    End Sub
    ''' <summary>
    ''' The first panel that returns Handled or Handled_Redraw ends the search and its result is
    ''' returned. Any other result moves on to the next panel. MouseDoubleClick, MouseDown,
    ''' MouseMove and MouseUp follow the same pattern.
    ''' </summary>
    Public Function MouseClick(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseClick
      If Not Me.Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each panel In m_panels
        Dim rc = panel.MouseClick(sender, e)
        Select Case rc
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
          Case Else : Continue For
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseDoubleClick(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDoubleClick
      If Not Me.Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each panel In m_panels
        Dim rc = panel.MouseDoubleClick(sender, e)
        Select Case rc
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
          Case Else : Continue For
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseDown(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDown
      If Not Me.Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each panel In m_panels
        Dim rc = panel.MouseDown(sender, e)
        Select Case rc
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
          Case Else : Continue For
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseMove(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseMove
      If Not Me.Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each panel In m_panels
        Dim rc = panel.MouseMove(sender, e)
        Select Case rc
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
          Case Else : Continue For
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseUp(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseUp
      If Not Me.Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each panel In m_panels
        Dim rc = panel.MouseUp(sender, e)
        Select Case rc
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
          Case Else : Continue For
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function

    ''' <summary>
    ''' Visible acts as the selected state here. A hidden tab draws only a faded grip, while a
    ''' visible one draws the pane, then a full-colour grip, then its panels on top.
    ''' </summary>
    Public Sub RenderTab(g As Graphics)
      If Not Me.Visible Then
        DrawInactiveTab(g)
        Return
      End If

      DrawActiveTab(g)
      For Each panel In m_panels
        panel.RenderPanel(g)
      Next
    End Sub

    Private Sub DrawInactiveTab(g As Graphics)
      ' Inactive grips use the owner's text colour at alpha 128 and are drawn one pixel lower,
      ' while the active grip is drawn one pixel higher.
      DrawTabGrip(g, Color.FromArgb(128, Owner.ForeColor), 1)
    End Sub
    Private Sub DrawActiveTab(g As Graphics)
      DrawTabPane(g)
      DrawTabGrip(g, Owner.ForeColor, -1)
    End Sub
    ''' <summary>
    ''' The grip is trimmed to the owner's client rectangle, and nothing is drawn if it lies wholly
    ''' outside. For example, a grip spanning x -20 to 60 in an owner spanning 0 to 800 is drawn
    ''' from 0 to 60.
    ''' </summary>
    Private Sub DrawTabGrip(graphics As Graphics, color As Color, Optional yOffset As Integer = 0)
      Dim gripRegion = Grip
      gripRegion.Y += yOffset

      Dim ownerRegion = Owner.ClientRectangle
      If gripRegion.Right <= ownerRegion.Left OrElse gripRegion.Left >= ownerRegion.Right Then Return
      If gripRegion.Left < ownerRegion.Left Then gripRegion = Rectangle.FromLTRB(ownerRegion.Left, gripRegion.Top, gripRegion.Right, gripRegion.Bottom)
      If gripRegion.Right > ownerRegion.Right Then gripRegion = Rectangle.FromLTRB(gripRegion.Left, gripRegion.Top, ownerRegion.Right, gripRegion.Bottom)

      If gripRegion.Width <= 0 Then Return

      ' In Icon style only the icon is drawn. In None style the text stays empty, so nothing
      ' visible is drawn.
      If DisplayStyle = GH_TabDisplay.Icon Then
        If HasIcon Then GH_GraphicsUtil.RenderIcon(graphics, gripRegion, m_icon)
      Else
        Dim text As String = String.Empty
        Select Case DisplayStyle
          Case GH_TabDisplay.FullName : text = m_nameFull
          Case GH_TabDisplay.ShortName : text = m_nameShort
          Case GH_TabDisplay.Symbol : text = m_nameSymbol
        End Select

        Dim textBrush As New SolidBrush(color)
        graphics.DrawString(text, Owner.Font, textBrush, gripRegion, GH_TextRenderingConstants.CenterCenter)
        textBrush.Dispose()
      End If
    End Sub
    Private Sub DrawTabPane(g As Graphics)
      Dim gripRegion = Grip
      Dim ownerRegion = Owner.ClientRectangle

      ' Both brushes are built from the full owner rectangle, before it is shrunk below.
      Dim bg = Grasshopper.GUI.Ribbon.GH_RibbonPainter.TabPaneBrush(ownerRegion, Owner.BackColor)
      Dim eg = Grasshopper.GUI.Ribbon.GH_RibbonPainter.TabEdgeBrush(ownerRegion)

      ' The pane is shrunk by one pixel in each direction so the border stays inside the owner,
      ' and it starts at the grip's bottom edge. For example, an 800x120 owner with a 24-high grip
      ' at Y 0 gives a pane 799 wide and 95 high starting at Y 24.
      ownerRegion.Width -= 1
      ownerRegion.Height -= 1
      ownerRegion.Height -= gripRegion.Height
      ownerRegion.Y = gripRegion.Bottom

      Dim ep = New Pen(eg)
      ' A single outline covers both the grip and the pane, so one fill and one stroke draw the
      ' whole tab shape.
      Dim gp = Grasshopper.GUI.Ribbon.GH_RibbonPainter.TabOuterBorder(gripRegion, ownerRegion)

      g.SmoothingMode = SmoothingMode.HighQuality
      g.FillPath(bg, gp)
      g.DrawPath(ep, gp)

      bg.Dispose() : eg.Dispose() : gp.Dispose() : ep.Dispose()
    End Sub
  End Class
End Namespace
