' A ribbon tab that owns an ordered list of panels, files registered component proxies into panels
' by subcategory, and passes mouse and tooltip events on to those panels. A visible tab draws its
' bordered pane and then its panels; a hidden tab draws only its grip caption. Each mouse handler
' first requires the tab to be visible and the hit to fall inside it, then asks the panels in list
' order and stops at the first that handles the event. The IgnoreDropDownFlags switch is shared by
' all tabs and saved through Global_Proc.Settings.
Namespace Grasshopper.GUI.RibbonControl

  Public NotInheritable Class GH_RibbonTab
    Inherits GH_RibbonControlLayout
    Implements IGH_RibbonInteractiveObject

#Region " Members "
    ''' <summary>
    ''' Hosting control; the drawing methods read its ClientRectangle, Font and BackColor, so it
    ''' must be set before rendering.
    ''' </summary>
    Private m_owner As GH_RibbonControl
    ''' <summary>
    ''' Panels in drawing and hit-test order; the default panel is inserted at index 0.
    ''' </summary>
    Private m_panels As List(Of GH_RibbonPanel)
    ''' <summary>
    ''' Panel created on demand for proxies without a subcategory, named after the tab when it is
    ''' made.
    ''' </summary>
    Private m_defaultpanel As GH_RibbonPanel

    ''' <summary>
    ''' Bounds of the tab caption; DrawTabPane places the pane directly below this rectangle's
    ''' bottom edge.
    ''' </summary>
    Private m_tabgrip As Rectangle
    Private m_name As String
#End Region

#Region " Assembly Properties "

    Public Property Owner() As GH_RibbonControl
      Get
        Return m_owner
      End Get
      Set(ByVal value As GH_RibbonControl)
        m_owner = value
      End Set
    End Property
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        ' Nothing is stored as an empty string, so drawing and panel naming never see a null name.
        If value Is Nothing Then value = String.Empty
        m_name = value
      End Set
    End Property
    Public Property Grip() As Rectangle
      Get
        Return m_tabgrip
      End Get
      Set(ByVal value As Rectangle)
        m_tabgrip = value
      End Set
    End Property

    ''' <summary>
    ''' Read once from settings when the class is first used; defaults to False.
    ''' </summary>
    Private Shared m_ignoredropdownflags As Boolean = Global_Proc.Settings.GetValue("IgnoreDropDownFlags", False)
    Public Shared Property IgnoreDropDownFlags() As Boolean
      Get
        Return m_ignoredropdownflags
      End Get
      Set(ByVal value As Boolean)
        ' Skips the settings write when the value does not change.
        If (m_ignoredropdownflags = value) Then Return
        m_ignoredropdownflags = value
        Global_Proc.Settings.SetValue("IgnoreDropDownFlags", value)
      End Set
    End Property
#End Region

#Region " Object Registration "

    ''' <summary>
    ''' Returns False for a null or hidden proxy; otherwise returns the target panel's AddItem
    ''' result, and that panel may be created on the way.
    ''' </summary>
    Public Function RegisterItem(ByVal proxy As Kernel.GH_ObjectProxy) As Boolean
      If (proxy Is Nothing) Then Return False
      If (proxy.Exposure = Kernel.GH_Exposure.hidden) Then Return False

      Dim panel As GH_RibbonPanel = Nothing

      'Select the appropriate panel
      If (Not proxy.Desc.HasSubCategory) Then
        ' Every proxy without a subcategory goes to the default panel, which is created on first
        ' need, named after the tab and placed first.
        If (m_defaultpanel Is Nothing) Then
          m_defaultpanel = New GH_RibbonPanel
          Me.m_defaultpanel.Name = Me.Name
          Me.AddPanel(Me.m_defaultpanel, 0)
        End If

        panel = Me.m_defaultpanel
      Else
        Dim p As GH_RibbonPanel
        ' The first panel whose name equals the subcategory wins; the default panel is searched
        ' too, so a subcategory equal to the tab name joins it.
        For Each p In Me.m_panels
          If (p.Name = proxy.Desc.SubCategory) Then
            panel = p
            Exit For
          End If
        Next
      End If

      ' No panel has this subcategory yet, so a new one is appended after the existing panels.
      If (panel Is Nothing) Then
        panel = New GH_RibbonPanel
        panel.Name = proxy.Desc.SubCategory
        Me.AddPanel(panel)
      End If

      'Create Interactive Item
      Dim item As New GH_RibbonItem(proxy)

      'Add item
      Return panel.AddItem(item)
    End Function

    ''' <summary>
    ''' Rejects a panel that is already present; otherwise takes ownership by setting Owner and
    ''' appends it.
    ''' </summary>
    Public Function AddPanel(ByVal nPanel As GH_RibbonPanel) As Boolean
      If (m_panels.Contains(nPanel)) Then Return False

      nPanel.Owner = Me
      m_panels.Add(nPanel)

      Return True
    End Function
    ''' <summary>
    ''' at must lie in 0 through Count, or List.Insert throws.
    ''' </summary>
    Public Function AddPanel(ByVal nPanel As GH_RibbonPanel, ByVal at As Integer) As Boolean
      If (m_panels.Contains(nPanel)) Then Return False

      nPanel.Owner = Me
      m_panels.Insert(at, nPanel)

      Return True
    End Function

    ''' <summary>
    ''' Clears Owner before removal so the detached panel no longer refers back to this tab.
    ''' </summary>
    Public Function RemovePanel(ByVal nPanel As GH_RibbonPanel) As Boolean
      If (Not m_panels.Contains(nPanel)) Then Return False

      nPanel.Owner = Nothing
      m_panels.Remove(nPanel)

      Return True
    End Function
    ''' <summary>
    ''' Orders the panels with their default comparison, which List.Sort requires GH_RibbonPanel to
    ''' provide, and then sorts each panel's own contents.
    ''' </summary>
    Public Sub Sort()
      m_panels.Sort()

      Dim item As GH_RibbonPanel
      For Each item In m_panels
        item.Sort()
      Next
    End Sub

    ''' <summary>
    ''' Returns the live list, so edits made through it skip AddPanel's duplicate check and Owner
    ''' assignment.
    ''' </summary>
    Public ReadOnly Property Panels() As List(Of GH_RibbonPanel)
      Get
        Return m_panels
      End Get
    End Property
#End Region

#Region " Layout Methods "

    ''' <summary>
    ''' Lays panels edge to edge from X=0, giving each the client region's top and height and
    ''' keeping its own width; widths 100 and 60 give X values of 0 and 100, ending at 160.
    ''' </summary>
    Private Sub StackPanelsLeftToRight()
      If m_panels.Count = 0 Then Return
      Dim X As Integer = 0
      Dim maxE As Rectangle = Me.ClientRegion

      For i As Integer = 0 To m_panels.Count - 1
        m_panels(i).Region.Y = maxE.Y
        m_panels(i).Region.X = X
        m_panels(i).Region.Height = maxE.Height

        X = m_panels(i).Region.Right
        ' Layout runs after the region is set, so each panel arranges its contents against its
        ' final bounds.
        m_panels(i).PerformLayout()
      Next
    End Sub

    ''' <summary>
    ''' Sum of the current panel widths, 0 when there are no panels.
    ''' </summary>
    Private Function PanelTotalWidth() As Integer
      Dim sum As Integer = 0

      Dim panel As GH_RibbonPanel
      For Each panel In m_panels
        sum += panel.Region.Width
      Next

      Return sum
    End Function
    ''' <summary>
    ''' Index of the widest panel, or -1 when there are none; the &gt;= test sends ties to the later
    ''' panel, so widths 40, 80, 80 give 2.
    ''' </summary>
    Private Function WidestPanel() As Integer
      Dim max As Integer = 0
      Dim index As Integer = -1

      Dim width As Integer
      For i As Integer = 0 To Me.m_panels.Count - 1
        width = Me.m_panels(i).Region.Width
        If (width >= max) Then
          max = width
          index = i
        End If
      Next

      Return index
    End Function
    ''' <summary>
    ''' Index of the narrowest panel, or -1 when there are none; ties go to the later panel, so
    ''' widths 50, 30, 30 give 2.
    ''' </summary>
    Private Function ThinnestPanel() As Integer
      Dim min As Integer = Integer.MaxValue
      Dim index As Integer = -1

      Dim width As Integer
      For i As Integer = 0 To Me.m_panels.Count - 1
        width = Me.m_panels(i).Region.Width
        If (width <= min) Then
          min = width
          index = i
        End If
      Next

      Return index
    End Function

#End Region

#Region " Object Interaction "

    ''' <summary>
    ''' Panels are asked in list order, and the first that shows a tooltip ends the search.
    ''' </summary>
    Public Function DisplayTooltip(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As Boolean Implements IGH_RibbonInteractiveObject.DisplayTooltip
      If (Not Me.Visible) Then Return False
      If (Not Me.Contains(e.Location)) Then Return False

      Dim p As GH_RibbonPanel
      For Each p In Me.m_panels
        If (p.DisplayTooltip(sender, e)) Then Return True
      Next

      Return False
    End Function
    ''' <summary>
    ''' A hidden tab, or a hit outside it, returns Ignored without reaching any panel.
    ''' </summary>
    Public Function MouseClick(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseClick
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim p As GH_RibbonPanel
      For Each p In Me.m_panels
        ' Ignored moves on to the next panel; either Handled value is returned as it is, so the
        ' control still learns whether a repaint is needed.
        Select Case (p.MouseClick(sender, e))
          Case GH_RibbonMouseEvent.Ignored : Continue For
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    ''' <summary>
    ''' Same hit test and first-handler dispatch as MouseClick, for double clicks.
    ''' </summary>
    Public Function MouseDoubleClick(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDoubleClick
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim p As GH_RibbonPanel
      For Each p In Me.m_panels
        Select Case (p.MouseDoubleClick(sender, e))
          Case GH_RibbonMouseEvent.Ignored : Continue For
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    ''' <summary>
    ''' Same dispatch as MouseClick, for button presses.
    ''' </summary>
    Public Function MouseDown(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDown
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim p As GH_RibbonPanel
      For Each p In Me.m_panels
        Select Case (p.MouseDown(sender, e))
          Case GH_RibbonMouseEvent.Ignored : Continue For
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    ''' <summary>
    ''' Same dispatch as MouseClick, for pointer movement.
    ''' </summary>
    Public Function MouseMove(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseMove
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim p As GH_RibbonPanel
      For Each p In Me.m_panels
        Select Case (p.MouseMove(sender, e))
          Case GH_RibbonMouseEvent.Ignored : Continue For
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    ''' <summary>
    ''' Same dispatch as MouseClick, for button releases.
    ''' </summary>
    Public Function MouseUp(ByVal sender As GH_RibbonControl, ByVal e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseUp
      If (Not Me.Visible) Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim p As GH_RibbonPanel
      For Each p In Me.m_panels
        Select Case (p.MouseUp(sender, e))
          Case GH_RibbonMouseEvent.Ignored : Continue For
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function

#End Region

#Region " Rendering "

    ''' <summary>
    ''' The pane is drawn before the panels so they paint on top of it.
    ''' </summary>
    Public Sub RenderTab(ByVal g As Graphics)
      If (Me.Visible = True) Then

        Me.DrawActiveTab(g)

        Dim panel As GH_RibbonPanel
        For Each panel In Me.m_panels
          panel.RenderPanel(g)
        Next

      Else
        Me.DrawInactiveTab(g)
      End If
    End Sub

    Private Sub DrawInactiveTab(ByVal g As Graphics)
      ' The inactive caption is drawn in gray and one pixel lower, while the active caption is
      ' raised one pixel, so switching tabs visibly shifts the text.
      Me.DrawTabGripText(g, SystemColors.ControlDarkDark, 1)
    End Sub
    Private Sub DrawActiveTab(ByVal g As Graphics)
      Me.DrawTabPane(g)
      Me.DrawTabGripText(g, SystemColors.WindowText, -1)
    End Sub

    ''' <summary>
    ''' Clips the grip horizontally to the owner's client area; a grip spanning 90 to 150 in a
    ''' client area of 0 to 120 draws in 90 to 120, and a grip wholly outside draws nothing.
    ''' </summary>
    Private Sub DrawTabGripText(ByVal g As Graphics, ByVal c As Color, Optional ByVal y_offset As Integer = 0)
      Dim r As Rectangle = Me.Grip
      Dim a As Rectangle = Me.Owner.ClientRectangle

      r.Y += y_offset

      If (r.Right <= a.Left) Then Return
      If (r.Left >= a.Right) Then Return
      If (r.Left < a.Left) Then r = Rectangle.FromLTRB(a.Left, r.Top, r.Right, r.Bottom)
      If (r.Right > a.Right) Then r = Rectangle.FromLTRB(r.Left, r.Top, a.Right, r.Bottom)
      ' Catches a grip with no positive width, such as an empty Grip.
      If (r.Width <= 0) Then Return

      Dim sB As New SolidBrush(c)
      g.DrawString(m_name, Me.Owner.Font, sB, r, GH_RibbonPainter.Format_Center)
      sB.Dispose()
    End Sub
    ''' <summary>
    ''' Outlines the grip and the pane below it as one path. For a client area of 0,0,300,100 and a
    ''' grip 20 high at Y=0, the pane rectangle becomes X 0, Y 20, width 299, height 79.
    ''' </summary>
    Private Sub DrawTabPane(ByVal g As Graphics)
      Dim r1 As Rectangle = Me.Grip
      Dim r2 As Rectangle = Me.Owner.ClientRectangle

      Dim bP As Brush = Nothing
      Dim bE As Brush = Nothing
      Dim pP As Drawing2D.GraphicsPath

      ' Both brushes are built from the full client rectangle before it is shrunk by one pixel for
      ' the outline.
      bP = GH_RibbonPainter.TabPaneBrush(r2, Me.Owner.BackColor)
      bE = GH_RibbonPainter.TabEdgeBrush(r2)
      r2.Width -= 1
      r2.Height -= 1
      r2.Height -= r1.Height
      r2.Y = r1.Bottom

      Dim pE As New Pen(bE)
      pP = GH_RibbonPainter.TabOuterBorder(r1, r2)

      ' The smoothing mode is not restored, so the panels that RenderTab draws afterwards use it
      ' as well.
      g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      g.FillPath(bP, pP)
      g.DrawPath(pE, pP)

      ' Every GDI object made here is released once drawing is done.
      bP.Dispose()
      bE.Dispose()
      pP.Dispose()
      pE.Dispose()
    End Sub

#End Region

  End Class

End Namespace
