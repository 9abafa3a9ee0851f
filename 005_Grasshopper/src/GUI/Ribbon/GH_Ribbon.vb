Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Ribbon
  ''' <summary>
  ''' The component ribbon above the canvas: a row of tab grips with the panels and items of the
  ''' active tab below. Mouse events go to the active object while one holds capture, otherwise to
  ''' the active tab.
  ''' </summary>
  Public Class GH_Ribbon
    Inherits UserControl

    Private ReadOnly m_tabs As New List(Of GH_RibbonTab)
    Private m_active_object As IGH_RibbonInteractiveObject
    ''' <summary>The item under the mouse; Nothing while a button is held or no item is hit.</summary>
    Private m_focus_item As GH_RibbonItem
    Private m_tooltipDelay As Integer = 350
    Private WithEvents m_tooltip As New GH_TooltipComponent()

    Public Sub New()
      SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
      m_tooltip.Target = Me
    End Sub

#Region "Tabs"
    Public ReadOnly Property Tabs As List(Of GH_RibbonTab)
      Get
        Return m_tabs
      End Get
    End Property

    ''' <summary>The tab of the given name, created at the end of the row if there is none yet.</summary>
    Public Function EnsureTab(ByVal name As String) As GH_RibbonTab
      For Each tab As GH_RibbonTab In m_tabs
        If tab.NameFull.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return tab
      Next
      Dim output As New GH_RibbonTab(Me, name)
      m_tabs.Add(output)
      Return output
    End Function

    ''' <summary>The index of the visible tab, -1 when no tab is visible.</summary>
    Public Property ActiveTabIndex As Integer
      Get
        For t As Integer = 0 To m_tabs.Count - 1
          If m_tabs(t).Visible Then Return t
        Next
        Return -1
      End Get
      Set(ByVal value As Integer)
        If value < 0 OrElse value >= m_tabs.Count Then Return
        ActiveTab = m_tabs(value)
      End Set
    End Property

    Public Property ActiveTab As GH_RibbonTab
      Get
        For Each t As GH_RibbonTab In m_tabs
          If t.Visible Then Return t
        Next
        Return Nothing
      End Get
      Set(ByVal value As GH_RibbonTab)
        If value Is Nothing OrElse Not m_tabs.Contains(value) Then Return
        For Each t As GH_RibbonTab In m_tabs
          t.Visible = t Is value
        Next
      End Set
    End Property

    Public Property ActiveTabName As String
      Get
        Dim tab As GH_RibbonTab = ActiveTab
        If tab Is Nothing Then Return String.Empty
        Return tab.NameFull
      End Get
      Set(ByVal value As String)
        If String.IsNullOrEmpty(value) Then Return
        For Each t As GH_RibbonTab In m_tabs
          If t.NameFull.Equals(value, StringComparison.OrdinalIgnoreCase) Then
            ActiveTab = t
            Return
          End If
        Next
      End Set
    End Property

    ''' <summary>
    ''' Rebuilds all tabs from the ribbon layout of the loaded components, keeps the active tab
    ''' where it still exists, and lays the ribbon out again.
    ''' </summary>
    Public Sub PopulateRibbon()
      Dim activeName As String = ActiveTabName
      m_tabs.Clear()
      m_active_object = Nothing

      Dim server As GH_ComponentServer = Instances.ComponentServer
      If server IsNot Nothing Then
        Dim layout As GH_Layout = server.CompleteRibbonLayout
        For Each layoutTab As GH_LayoutTab In layout.Tabs
          Dim tab As GH_RibbonTab = Nothing
          For Each layoutPanel As GH_LayoutPanel In layoutTab.Panels
            For Each layoutItem As GH_LayoutItem In layoutPanel.Items
              Dim proxy As IGH_ObjectProxy = server.EmitObjectProxy(layoutItem.Id)
              If proxy Is Nothing Then Continue For
              If tab Is Nothing Then tab = EnsureTab(layoutTab.Name)
              tab.EnsurePanel(layoutPanel.Name).AddItem(New GH_RibbonItem(proxy))
            Next
          Next
        Next
      End If

      ActiveTabName = activeName
      If ActiveTab Is Nothing AndAlso m_tabs.Count > 0 Then ActiveTab = m_tabs(0)
      LayoutRibbon()
      Invalidate()
    End Sub

    ''' <summary>Places the tab grips along the top and lays out the active tab.</summary>
    Public Sub LayoutRibbon()
      Dim style As GH_TabDisplay = GH_TabDisplay.FullName
      If CentralSettings.RibbonDrawTabIcons Then style = GH_TabDisplay.Icon
      ' Shorter labels are used when the full names do not fit the width.
      For Each candidate As GH_TabDisplay In {style, GH_TabDisplay.ShortName, GH_TabDisplay.Symbol}
        style = candidate
        Dim total As Integer = 0
        For Each t As GH_RibbonTab In m_tabs
          total += t.ComputeTabSize(Font, If(style = GH_TabDisplay.Icon AndAlso Not t.HasIcon, GH_TabDisplay.ShortName, style)).Width
        Next
        If total <= ClientSize.Width Then Exit For
      Next

      Dim x As Integer = 0
      For Each t As GH_RibbonTab In m_tabs
        t.DisplayStyle = If(style = GH_TabDisplay.Icon AndAlso Not t.HasIcon, GH_TabDisplay.ShortName, style)
        Dim size As Size = t.ComputeTabSize(Font)
        t.Grip = New Rectangle(x, 0, size.Width, size.Height)
        x = t.Grip.Right
        ' Every tab gets the whole client area; its top margin keeps the panels below the grips.
        t.Region = ClientRectangle
        If t.Visible Then t.PerformLayout()
      Next
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
      MyBase.OnSizeChanged(e)
      LayoutRibbon()
    End Sub
#End Region

#Region "Active object"
    Public Property TooltipDelay As Integer
      Get
        Return m_tooltipDelay
      End Get
      Set(ByVal value As Integer)
        m_tooltipDelay = Math.Max(value, 20)
        m_tooltip.Delay = m_tooltipDelay
      End Set
    End Property

    ''' <summary>The part that holds mouse capture; it alone gets the mouse events while set.</summary>
    Public Property ActiveObject As IGH_RibbonInteractiveObject
      Get
        Return m_active_object
      End Get
      Set(ByVal value As IGH_RibbonInteractiveObject)
        m_active_object = value
      End Set
    End Property

    Public ReadOnly Property IsActiveObject As Boolean
      Get
        Return m_active_object IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' Sends a mouse event to the active object or else to the active tab, repaints when asked and
    ''' takes over or releases capture as the handler requests.
    ''' </summary>
    Private Sub Dispatch(ByVal e As MouseEventArgs, ByVal handler As Func(Of IGH_RibbonInteractiveObject, GH_RibbonMouseEventArgs, GH_RibbonMouseEvent))
      Dim args As New GH_RibbonMouseEventArgs(e, ActiveObject)
      If IsActiveObject Then
        If handler(ActiveObject, args) = GH_RibbonMouseEvent.Handled_Redraw Then Refresh()
        If args.Release Then ActiveObject = Nothing
      Else
        Dim tab As GH_RibbonTab = ActiveTab
        If tab Is Nothing Then Return
        If handler(tab, args) = GH_RibbonMouseEvent.Handled_Redraw Then Refresh()
        If args.IsActiveObject Then ActiveObject = args.ActiveObject
      End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      Dispatch(e, Function(o, a) o.MouseDown(Me, a))
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
      MyBase.OnMouseMove(e)
      Dispatch(e, Function(o, a) o.MouseMove(Me, a))
      If Not IsActiveObject AndAlso DetermineFocusItem(e) Then Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
      MyBase.OnMouseLeave(e)
      If m_focus_item IsNot Nothing Then
        m_focus_item = Nothing
        Refresh()
      End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
      MyBase.OnMouseUp(e)
      Dispatch(e, Function(o, a) o.MouseUp(Me, a))
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
      MyBase.OnMouseClick(e)
      If Not IsActiveObject Then
        ' A click on a tab grip switches tabs and never reaches the tab content.
        For Each t As GH_RibbonTab In m_tabs
          If t.Grip.Contains(e.Location) Then
            If t Is ActiveTab Then Return
            ActiveTab = t
            LayoutRibbon()
            Refresh()
            Return
          End If
        Next
      End If
      Dispatch(e, Function(o, a) o.MouseClick(Me, a))
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
      MyBase.OnMouseDoubleClick(e)
      Dispatch(e, Function(o, a) o.MouseDoubleClick(Me, a))
    End Sub

    Private Sub m_tooltip_PopulateTooltip(ByVal sender As Object, ByVal e As GH_TooltipDisplayEventArgs) Handles m_tooltip.PopulateTooltip
      If IsActiveObject Then Return
      Dim tab As GH_RibbonTab = ActiveTab
      If tab IsNot Nothing Then tab.DisplayTooltip(e)
    End Sub
#End Region

#Region "Focus"
    ''' <summary>Finds the visible item under the mouse; True when the focus item changed.</summary>
    Private Function DetermineFocusItem(ByVal e As MouseEventArgs) As Boolean
      Dim item As GH_RibbonItem = Nothing
      Dim tab As GH_RibbonTab = ActiveTab
      ' A pressed button clears the focus, so no highlight is kept during a press or drag.
      If e.Button = MouseButtons.None AndAlso tab IsNot Nothing Then
        For Each p As GH_RibbonPanel In tab.Panels
          If Not p.Visible OrElse Not p.Contains(e.Location) Then Continue For
          For Each i As GH_RibbonItem In p.VisibleItems
            If i.Contains(e.Location) Then item = i : Exit For
          Next
          Exit For
        Next
      End If
      If item Is m_focus_item Then Return False
      m_focus_item = item
      Return True
    End Function

    Public Function AmIFocused(ByVal item As GH_RibbonItem) As Boolean
      Return item IsNot Nothing AndAlso item Is m_focus_item
    End Function

    ''' <summary>Highlights the focus item behind its icon.</summary>
    Public Sub RenderFocusRectangle(ByVal g As Graphics)
      If m_focus_item Is Nothing Then Return
      Dim rec As Rectangle = m_focus_item.ContentRegion
      ' DrawRectangle covers one pixel more each way, so the outline is shrunk to stay inside.
      rec.Width -= 1 : rec.Height -= 1
      Using bg As New SolidBrush(Color.FromArgb(184, 191, 211)), pn As New Pen(Color.FromArgb(10, 36, 106))
        g.FillRectangle(bg, rec)
        g.DrawRectangle(pn, rec)
      End Using
    End Sub
#End Region

#Region "Render"
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      e.Graphics.Clear(BackColor)
      e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
      For Each t As GH_RibbonTab In m_tabs
        t.RenderTab(e.Graphics)
      Next
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then m_tooltip.Dispose()
      MyBase.Dispose(disposing)
    End Sub
#End Region
  End Class
End Namespace
