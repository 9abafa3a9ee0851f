Imports System.Drawing.Drawing2D
Imports Grasshopper.Plugin
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction

Namespace Grasshopper.GUI.RibbonControl
''' <summary>
''' Hosts a row of tab grips and the panels of the visible tab. Mouse events go to the active tab,
''' or only to the active object while one is set. The height snaps to what the first panel allows.
''' </summary>
Public Class EH_RibbonControl
  Inherits UserControl
  Implements IEH_FixedSizeControl

#Region "Fields"

  Protected m_tabs As List(Of EH_RibbonTab) = New List(Of EH_RibbonTab)
  ''' <summary>
  ''' The item under the mouse, highlighted by RenderFocusRectangle; it is Nothing while a button is
  ''' held or the mouse is outside every item.
  ''' </summary>
  Protected m_focus_item As EH_RibbonItem = Nothing

    ''' <summary>
    ''' While set, this receives all mouse events in place of the tabs.
    ''' </summary>
    Protected m_active_object As IEH_RibbonInteractiveObject = Nothing

#End Region

#Region "Constructor"

  Public Sub New()
    InitializeComponent()
  End Sub

#End Region

#Region "Painter"

    Private Sub EH_RibbonControl_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ResizeRedraw makes every resize repaint the whole control.
        MyBase.SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

#End Region

#Region "Management"

    Public Function AddTab(ByVal nTab As EH_RibbonTab) As Boolean
        ' Returns False for Nothing or for a tab already added. Tabs keep their insertion order,
        ' which is also the grip order.
        If nTab Is Nothing Then Return False
        If m_tabs.Contains(nTab) Then Return False

        m_tabs.Add(nTab)
        Return True
    End Function

    Public Function RemoveTab(ByVal nTab As EH_RibbonTab) As Boolean
        If nTab Is Nothing Then Return False
        If Not m_tabs.Contains(nTab) Then Return False

        m_tabs.Remove(nTab)
        Return True
    End Function

    Public Property ActiveTabIndex() As Integer
        Get
            ' The active tab is the first visible one; -1 means none is visible.
            For t As Integer = 0 To m_tabs.Count - 1
                If m_tabs(t).Visible Then Return t
            Next
            Return -1
        End Get
        Set(ByVal value As Integer)
            ' Out-of-range values are ignored. Otherwise all tabs are hidden and one is shown, so
            ' this leaves exactly one tab visible. The setter does not relayout or repaint.
            If value < 0 Then Return
            If m_tabs.Count = 0 Then Return
            If value >= m_tabs.Count Then Return

            For Each t As EH_RibbonTab In m_tabs
                t.Visible = False
            Next
            m_tabs(value).Visible = True
        End Set
    End Property
    Public Property ActiveTab() As EH_RibbonTab
        Get
            For Each t As EH_RibbonTab In m_tabs
                If t.Visible Then Return t
            Next
            Return Nothing
        End Get
        Set(ByVal value As EH_RibbonTab)
            ' Tabs that are not in the list are ignored, so a foreign tab never becomes visible
            ' through this setter.
            If value Is Nothing Then Return
            If m_tabs.Count = 0 Then Return
            If Not m_tabs.Contains(value) Then Return

            For Each t As EH_RibbonTab In m_tabs
                t.Visible = False
            Next
            value.Visible = True
        End Set
    End Property
    Public ReadOnly Property Tabs() As List(Of EH_RibbonTab)
        Get
            ' This is the live list, so changes made through it skip the checks in AddTab and
            ' RemoveTab.
            Return m_tabs
        End Get
    End Property

#End Region

#Region "Layout"

    Public Sub LayoutRibbon()
        Dim x As Integer = 0
        Dim g As Graphics = Me.CreateGraphics

        For Each t As EH_RibbonTab In m_tabs
            Dim sz As SizeF = g.MeasureString(t.Name, Me.Font)
            ' Grip width is the measured text width plus 24, converted to Integer, so text 37.6
            ' wide gives a grip of 62. Grips are placed left to right with no gap.
            t.Grip = New Rectangle(x, 0, sz.Width + 24, EH_RibbonPainter.TabGripHeight)
            x = t.Grip.Right

            ' Every tab gets the whole client area, and the grip row lies inside it.
            t.Region = Me.ClientRectangle

            ' Hidden tabs are not laid out, so switching tabs needs a new LayoutRibbon.
            If (t.Visible) Then t.PerformLayout()
        Next
        g.Dispose()
    End Sub

    Private Sub EH_RibbonControl_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        Me.LayoutRibbon()
    End Sub

#End Region

#Region "I.E.H. Fixed Size Control"

    Public Function NearestHeight(ByVal h As Integer) As Integer Implements IEH_FixedSizeControl.NearestHeight
        If ActiveTab Is Nothing Then Return h
        If ActiveTab.Panels.Count = 0 Then Return h

        'Otherwise remove the offset from the height.
        Dim offset As Integer = (Me.Height - ActiveTab.Panels(0).Region.Height)
        ' The offset is everything outside the first panel's region, including the tab grip row,
        ' and only the panel part is snapped. For example, Height 150 with a panel region 120 high
        ' gives an offset of 30, so a request of 200 asks the panel for 170, and a snapped 160
        ' comes back as 190.
        h -= offset

        'Then see what the nearest snap height is.
        Dim p_height As EH_RibbonPanel = ActiveTab.Panels(0)
        Dim s_height As Integer = p_height.DesiredHeight(h)

        'And add the offset before passing out.
        Return (s_height + offset)
    End Function
    Public Function NearestWidth(ByVal w As Integer) As Integer Implements IEH_FixedSizeControl.NearestWidth
        Return w
    End Function

#End Region

#Region "Focus Management"

    Protected Enum EH_RibbonControlFocusResult As Integer
        none
        focused
        unfocused
    End Enum

    Protected Function DetermineFocusItem(ByVal e As MouseEventArgs) As EH_RibbonControlFocusResult
        ' Any pressed button clears the hover focus, so no highlight is kept during a press or
        ' drag.
        If e.Button <> Windows.Forms.MouseButtons.None Then
            If m_focus_item IsNot Nothing Then
                m_focus_item = Nothing
                Return EH_RibbonControlFocusResult.unfocused
            Else
                Return EH_RibbonControlFocusResult.none
            End If
        End If

        For Each t As EH_RibbonTab In m_tabs
            If (Not t.Visible) Then Continue For

            For Each p As EH_RibbonPanel In t.Panels
                If (Not p.Visible) Then Continue For
                If (Not p.Contains(e.Location)) Then Continue For

                For Each i As EH_RibbonItem In p.Items
                    If (Not i.Visible) Then Continue For
                    If (Not i.Contains(e.Location)) Then Continue For

                    ' Returning none for the same item lets the caller skip an Invalidate while
                    ' the mouse moves within one item.
                    If (m_focus_item Is i) Then Return EH_RibbonControlFocusResult.none
                    m_focus_item = i
                    Return EH_RibbonControlFocusResult.focused
                Next

                ' Once a panel contains the point, later panels are skipped even if no item in
                ' this one was hit.
                Exit For
            Next

            ' Only the first visible tab is searched, which is the same tab ActiveTab returns.
            Exit For
        Next
        If (m_focus_item IsNot Nothing) Then
            m_focus_item = Nothing
            Return EH_RibbonControlFocusResult.unfocused
        End If

        Return EH_RibbonControlFocusResult.none
    End Function    'This decides what is focused and what isn't.
    Public Sub RenderFocusRectangle(ByVal g As Graphics)
        If m_focus_item Is Nothing Then Return
        ' Focus is dropped here if the cursor has left the item since the last MouseMove, so a
        ' stale highlight is not painted.
        If (Not m_focus_item.Contains(Me.PointToClient(Cursor.Position))) Then
            m_focus_item = Nothing
            Return
        End If

        Dim rec As Rectangle = m_focus_item.ContentRegion
        ' DrawRectangle covers Width + 1 by Height + 1 pixels, so both are shrunk by one to keep
        ' the outline inside ContentRegion.
        rec.Width -= 1 : rec.Height -= 1
        Dim bg As New SolidBrush(Color.FromArgb(184, 191, 211))
        Dim pn As New Pen(Color.FromArgb(10, 36, 106))

        g.FillRectangle(bg, rec)
        g.DrawRectangle(pn, rec)

        bg.Dispose()
        pn.Dispose()
    End Sub    'This only does the last leg of the focus process.
    Public Function AmIFocused(ByVal item As EH_RibbonItem) As Boolean
        Return (item Is m_focus_item)
    End Function

#End Region

#Region "Active Object Management"

    Public Property TooltipDelay() As Integer
        Get
            Return m_TooltipDelay
        End Get
        Set(ByVal value As Integer)
            ' Values under 20 are raised to 20, and every value set is saved to the settings under
            ' "Ribbon.TooltipDelay".
            m_TooltipDelay = Math.Max(value, 20)
            EH_InstanceServer.SettingsServer.SetValue("Ribbon.TooltipDelay", m_TooltipDelay)
        End Set
    End Property
  Public Property ActiveObject() As IEH_RibbonInteractiveObject
    Get
      Return m_active_object
    End Get
    Set(ByVal value As IEH_RibbonInteractiveObject)
      m_active_object = value
    End Set
  End Property
  Public ReadOnly Property IsActiveObject() As Boolean
    Get
      Return (Not m_active_object Is Nothing)
    End Get
  End Property

#End Region

#Region "Focus / Active Object Management : Events"

    Private Sub EH_RibbonControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        'Here I want to check directly against the tab, not against the control.
        'If an active object is set however, only that object may create events.
        Dim args As EH_RibbonMouseEventArgs = New EH_RibbonMouseEventArgs(e, ActiveObject)

        ' While an active object is set, it alone receives the event and the tabs see nothing. It
        ' stays set until it sets Release in the args; the other mouse handlers follow the same
        ' rule.
        If (IsActiveObject) Then
            'Send the event to the active object.
            Dim res As EH_RibbonMouseEvent = ActiveObject.MouseDown(Me, args)

            'If the event causes a redraw, perform a repaint.
            If (res = EH_RibbonMouseEvent.Handled_Redraw) Then Me.Refresh()

            'Then remove the active object if it requests removal.
            If (args.Release) Then ActiveObject = Nothing

            'We should not attempt to process it if it's handled by an active object.
        Else
            'Grab the active tab (only object to directly respond to events).
            Dim t As EH_RibbonTab = ActiveTab
            If t Is Nothing Then Return

            'Send the event to it.
            Dim res As EH_RibbonMouseEvent = t.MouseDown(Me, args)

            'If the event causes a redraw, perform a repaint.
            If res = EH_RibbonMouseEvent.Handled_Redraw Then Me.Refresh()

            'Finally, if the event requested a new active object,
            'Grab it!
            If args.IsActiveObject Then ActiveObject = args.ActiveObject
        End If
    End Sub
    Private Sub EH_RibbonControl_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        'Stay almost identical to the MouseDown process, BUT
        '[+] Process the FocusItem before any potential return.
        '[+] Start / Stop the cursor tracker for tooltip population.

        'Here I want to check directly against the tab, not against the control.
        'If an active object is set however, only that object may create events.
        Dim args As EH_RibbonMouseEventArgs = New EH_RibbonMouseEventArgs(e, ActiveObject)

        If (IsActiveObject) Then
            'Send the event to the active object.
            Dim res As EH_RibbonMouseEvent = ActiveObject.MouseMove(Me, args)

            'If the event causes a redraw, perform a repaint.
            If (res = EH_RibbonMouseEvent.Handled_Redraw) Then Me.Refresh()

            'Then remove the active object if it requests removal.
            If (args.Release) Then ActiveObject = Nothing

            'We should not attempt to process it if it's handled by an active object.
        Else
            'Grab the active tab (only object to directly respond to events).
            Dim t As EH_RibbonTab = ActiveTab
            If t Is Nothing Then Return

            'Send the event to it.
            Dim res As EH_RibbonMouseEvent = t.MouseMove(Me, args)

            'If the event causes a redraw, perform a repaint.
            'NOTE: The tab must be responsible for the focus on this one.
            'NOTE: Otherwise just return!
            Select Case res
                ' A tab that handles the move also owns focus and tooltips for it. In that case
                ' the active object capture, the focus item and the tooltip timer below are all
                ' skipped.
                Case EH_RibbonMouseEvent.Handled_Redraw
                    Me.Refresh()
                    Return
                Case EH_RibbonMouseEvent.Handled
                    Return
            End Select

            'Finally, if the event requested a new active object,
            'Grab it!
            If args.IsActiveObject Then ActiveObject = args.ActiveObject

            'Repeat the process for the FocusItem.
            Dim fcs As EH_RibbonControlFocusResult = DetermineFocusItem(e)
            If fcs <> EH_RibbonControlFocusResult.none Then Me.Invalidate()

            'If no mousebuttons are down, make sure we check the tooltip timer
            'and kickstart it if it isn't running.
            If (e.Button = Windows.Forms.MouseButtons.None) Then
                ' If the cursor is still where the tracker started, the running delay and any
                ' shown tooltip are kept.
                If (m_TooltipTracker.TrackFrom = Cursor.Position) Then Return
                ' Only a tooltip this control owns is cleared, so tooltips of other controls are
                ' left alone.
                If (EH_Tooltip.IsOwner(Me)) Then EH_Tooltip.Clear()

                m_TooltipTracker.Start(Me.TooltipDelay)
            End If
        End If
    End Sub
    Private Sub EH_RibbonControl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        'Stay identical to mousedown.
        'Here I want to check directly against the tab, not against the control.
        'If an active object is set however, only that object may create events.
        Dim args As EH_RibbonMouseEventArgs = New EH_RibbonMouseEventArgs(e, ActiveObject)

        If (IsActiveObject) Then
            'Send the event to the active object.
            Dim res As EH_RibbonMouseEvent = ActiveObject.MouseUp(Me, args)

            'If the event causes a redraw, perform a repaint.
            If (res = EH_RibbonMouseEvent.Handled_Redraw) Then Me.Refresh()

            'Then remove the active object if it requests removal.
            If (args.Release) Then ActiveObject = Nothing

            'We should not attempt to process it if it's handled by an active object.
        Else
            'Grab the active tab (only object to directly respond to events).
            Dim t As EH_RibbonTab = ActiveTab
            If t Is Nothing Then Return

            'Send the event to it.
            Dim res As EH_RibbonMouseEvent = t.MouseUp(Me, args)

            'If the event causes a redraw, perform a repaint.
            If res = EH_RibbonMouseEvent.Handled_Redraw Then Me.Refresh()

            'Finally, if the event requested a new active object,
            'Grab it!
            If args.IsActiveObject Then ActiveObject = args.ActiveObject
        End If
    End Sub
    Private Sub EH_RibbonControl_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseEnter
        Dim C As EH_Canvas = EH_InstanceServer.ActiveCanvas
        If C IsNot Nothing Then
            If C.ActiveInteraction IsNot Nothing Then
                If TypeOf (C.ActiveInteraction) Is EH_DumpInteraction Then
                    ' While the canvas runs an EH_DumpInteraction, the ribbon shows the
                    ' "EH_AddObject" cursor instead of the default one.
                    EH_InstanceServer.CursorServer.AttachCursor(Me, "EH_AddObject")
                    Return
                End If
            End If
        End If
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub EH_RibbonControl_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles Me.MouseLeave
        'Eliminate the FocusItem.  (Nothing should be focused if mouse is away).
        If (m_focus_item IsNot Nothing) Then
            ' Refresh repaints at once so the highlight vanishes as the mouse leaves.
            m_focus_item = Nothing : Me.Refresh()
        End If

        'Eliminate the Tooltip Timer & any tooltip.
        m_TooltipTracker.Stop()

        If (EH_Tooltip.IsOwner(Me)) Then EH_Tooltip.Clear()
    End Sub
    Private Sub EH_RibbonControl_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
        'Stay identical to the Mousedown process, BUT
        '[+] Check for clicking on tabs.
        Dim args As EH_RibbonMouseEventArgs = New EH_RibbonMouseEventArgs(e, ActiveObject)

        If (IsActiveObject) Then
            'Send the event to the active object.
            Dim res As EH_RibbonMouseEvent = ActiveObject.MouseClick(Me, args)

            'If the event causes a redraw, perform a repaint.
            If (res = EH_RibbonMouseEvent.Handled_Redraw) Then Me.Refresh()

            'Then remove the active object if it requests removal.
            If (args.Release) Then ActiveObject = Nothing

            'We should not attempt to process it if it's handled by an active object.
        Else
            'First check for tab changing.
            For Each t As EH_RibbonTab In m_tabs
                ' Tab grips are tested before the active tab gets the click, so a grip click never
                ' reaches tab content.
                If t.Grip.Contains(e.Location) Then
                    ' A click on the grip of the tab that is already active is consumed and not
                    ' passed to the tab.
                    If (t Is ActiveTab) Then Return

                    ' Setting ActiveTab hides every other tab. LayoutRibbon must follow because it
                    ' lays out only the visible tab.
                    ActiveTab = t
                    Me.LayoutRibbon()
                    Me.Refresh()
                    Return
                End If
            Next

            'Then process as normal.
            Dim tb As EH_RibbonTab = ActiveTab
            If tb Is Nothing Then Return

            'Send the event to it.
            Dim res As EH_RibbonMouseEvent = tb.MouseClick(Me, args)

            'If the event causes a redraw, perform a repaint.
            If res = EH_RibbonMouseEvent.Handled_Redraw Then Me.Refresh()

            'Finally, if the event requested a new active object,
            'Grab it!
            If args.IsActiveObject Then ActiveObject = args.ActiveObject
        End If
    End Sub
    Private Sub EH_RibbonControl_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        'Stay identical to mousedown.
        'Here I want to check directly against the tab, not against the control.
        'If an active object is set however, only that object may create events.
        Dim args As EH_RibbonMouseEventArgs = New EH_RibbonMouseEventArgs(e, ActiveObject)

        If (IsActiveObject) Then
            'Send the event to the active object.
            Dim res As EH_RibbonMouseEvent = ActiveObject.MouseDoubleClick(Me, args)

            'If the event causes a redraw, perform a repaint.
            If (res = EH_RibbonMouseEvent.Handled_Redraw) Then Me.Refresh()

            'Then remove the active object if it requests removal.
            If (args.Release) Then ActiveObject = Nothing

            'We should not attempt to process it if it's handled by an active object.
        Else
            'Grab the active tab (only object to directly respond to events).
            Dim t As EH_RibbonTab = ActiveTab
            If t Is Nothing Then Return

            'Send the event to it.
            Dim res As EH_RibbonMouseEvent = t.MouseDoubleClick(Me, args)

            'If the event causes a redraw, perform a repaint.
            If res = EH_RibbonMouseEvent.Handled_Redraw Then Me.Refresh()

            'Finally, if the event requested a new active object,
            'Grab it!
            If args.IsActiveObject Then ActiveObject = args.ActiveObject
        End If
    End Sub

  ''' <summary>
  ''' This reads the same setting the TooltipDelay setter writes, and 350 is used when none is
  ''' stored.
  ''' </summary>
  Protected m_TooltipDelay As Integer = EH_InstanceServer.SettingsServer.GetValue("Ribbon.TooltipDelay", 350)

  Protected WithEvents m_TooltipTracker As EH_TooltipDelayTracker = New EH_TooltipDelayTracker
  Protected Sub TooltipTrackerExpired(ByVal sender As EH_TooltipDelayTracker, ByVal e As EH_TooltipDelayTrackerEventArgs) Handles m_TooltipTracker.DelayExpired
    ' BeginInvoke runs OnDelayExpired later on the thread that owns this control, whatever thread
    ' raised DelayExpired, and returns without waiting.
    Me.BeginInvoke(New EH_TooltipDelayTracker.OnDelayExpired(AddressOf OnDelayExpired), New Object() {sender, e})
  End Sub
  Protected Sub OnDelayExpired(ByVal sender As EH_TooltipDelayTracker, ByVal e As EH_TooltipDelayTrackerEventArgs)
    ' A tooltip is shown only if no button is pressed and the cursor has not moved since the delay
    ' started. Otherwise any tooltip of ours is cleared.
    If Control.MouseButtons <> Windows.Forms.MouseButtons.None Then
      If EH_Tooltip.IsOwner(Me) Then EH_Tooltip.Clear()
      Return
    End If
    If Cursor.Position <> e.CursorAtStart Then
      If EH_Tooltip.IsOwner(Me) Then EH_Tooltip.Clear()
      Return
    End If

    'First check to see if the active tab is sitting about.
    If ActiveTab Is Nothing Then
      If EH_Tooltip.IsOwner(Me) Then EH_Tooltip.Clear()
      Return
    End If

    'Now, create a fake MouseEventArgs and create a RibbonMouseEventArgs out of it.
    Dim pt As Point = Me.PointToClient(Cursor.Position)
    ' This is built with no buttons, zero clicks and zero delta, in client coordinates, so the tab
    ' hit-tests it like a plain hover. Unlike the mouse handlers, no active object is passed on.
    Dim args As MouseEventArgs = New MouseEventArgs(MouseButtons.None, 0, pt.X, pt.Y, 0)
    Dim rb_args As EH_RibbonMouseEventArgs = New EH_RibbonMouseEventArgs(args)

    'Finally ask the conditional to be populated.
    If ActiveTab.DisplayTooltip(Me, rb_args) Then Return    'Success.

    'Conditional failed.  Clear anything from here (only necessary if tooltip is populated already..
    If EH_Tooltip.IsOwner(Me) Then EH_Tooltip.Clear()
  End Sub

#End Region

#Region "Render"

  ''' <summary>
  ''' All ribbon drawing happens here after clearing to BackColor. Tabs are drawn in list order, so
  ''' later tabs paint over earlier ones where they overlap.
  ''' </summary>
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(Me.BackColor)
    e.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
    For t As Integer = 0 To m_tabs.Count - 1
      m_tabs(t).RenderTab(e.Graphics)
    Next
  End Sub
  ''' <summary>
  ''' Because the base is not called, the Paint event is not raised for this control.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  End Sub

#End Region

End Class

''' <summary>
''' Holds only shared sizes and shapes; the private constructor blocks instances.
''' </summary>
Public NotInheritable Class EH_RibbonPainter
  Private Sub New()
  End Sub

#Region "ElementFacets"

  ''' <summary>
  ''' These are shared and writable, so changing them affects every ribbon as well as the grip
  ''' layout.
  ''' </summary>
  Public Shared PanelBarHeight As Integer = 14
  Public Shared PanelCornerRadius As Integer = 4
  Public Shared TabGripHeight As Integer = 22

  Public Shared ReadOnly Property Format_Center() As StringFormat
    Get
      ' One StringFormat is created on first use and shared by all callers, so callers must not
      ' change or dispose it.
      If bi IsNot Nothing Then Return bi

      bi = New StringFormat(StringFormatFlags.NoWrap)
      bi.Alignment = StringAlignment.Center
      bi.LineAlignment = StringAlignment.Center
      bi.Trimming = StringTrimming.EllipsisCharacter

      Return bi
    End Get
  End Property
  Private Shared bi As StringFormat

#Region "Tab Pane"

  Public Shared Function TabPaneBrush(ByVal rec As Rectangle, ByVal bg As Color) As Brush
    Dim csb As ColorBlend = New ColorBlend(4)
    csb.Colors(0) = EH_GraphicsUtil.Colour_Scale(bg, 1.2)
    csb.Colors(1) = EH_GraphicsUtil.Colour_Scale(bg, 1.1)
    csb.Colors(2) = EH_GraphicsUtil.Colour_Scale(bg, 0.9)
    csb.Colors(3) = bg
    csb.Positions(0) = 0
    ' Positions must rise from 0 to 1, so rec.Height must exceed TabGripHeight + 1. With a height
    ' of 100 the stops are 0, 0.12, 0.23 and 1.
    csb.Positions(1) = ((TabGripHeight - 10) / rec.Height)
    csb.Positions(2) = ((TabGripHeight + 1) / rec.Height)
    csb.Positions(3) = 1

    ' The gradient is vertical, so widening it by 100 on each side leaves the colour of each row
    ' unchanged.
    rec.Inflate(100, 0)
    Dim lgb As System.Drawing.Drawing2D.LinearGradientBrush = New System.Drawing.Drawing2D.LinearGradientBrush(rec, Color.Red, Color.Orange, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
    ' InterpolationColors replaces the Red and Orange given to the constructor.
    lgb.InterpolationColors = csb
    Return lgb
  End Function

#End Region

#Region "Panel"

  Protected Shared Function RoundedRectanglePath(ByVal rec As Rectangle, ByVal cRadius As Integer) As System.Drawing.Drawing2D.GraphicsPath
    ' Corners are added clockwise from top-left, and CloseAllFigures adds the straight edges
    ' between them. The diameter must not exceed rec's width or height.
    Dim diameter As Integer = 2 * cRadius

    Dim path As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath
    path.AddArc(rec.X, rec.Y, diameter, diameter, 180, 90)
    path.AddArc(rec.Right - diameter, rec.Y, diameter, diameter, 270, 90)
    path.AddArc(rec.Right - diameter, rec.Bottom - diameter, diameter, diameter, 0, 90)
    path.AddArc(rec.X, rec.Bottom - diameter, diameter, diameter, 90, 90)
    path.CloseAllFigures()

    Return path
  End Function    'Generic
  Public Shared Function PanelOuterBorder(ByVal rec As Rectangle) As System.Drawing.Drawing2D.GraphicsPath
    Return RoundedRectanglePath(rec, PanelCornerRadius)
  End Function
  Public Shared Function PanelInnerBorder(ByVal rec As Rectangle) As System.Drawing.Drawing2D.GraphicsPath
    ' Moving one pixel in with a radius one smaller keeps the inner outline parallel to the outer
    ' one, for example radius 4 outside and 3 inside.
    rec.Inflate(-1, -1)
    Return RoundedRectanglePath(rec, PanelCornerRadius - 1)
  End Function
  Public Shared Function PanelBottomBar(ByVal rec As Rectangle) As System.Drawing.Drawing2D.GraphicsPath
    Dim diameter As Integer = 2 * PanelCornerRadius

    Dim path As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath()
    ' The top edge sits PanelBarHeight above the bottom plus half a pixel; with Bottom 100 it is
    ' at y 86.5. The rest follows the panel's rounded bottom corners.
    path.AddLine(rec.X, rec.Bottom - PanelBarHeight + 0.5F, rec.Right, rec.Bottom - PanelBarHeight + 0.5F)
    path.AddArc(rec.Right - diameter, rec.Bottom - diameter, diameter, diameter, 0, 90)
    path.AddArc(rec.X, rec.Bottom - diameter, diameter, diameter, 90, 90)
    path.CloseAllFigures()

    Return path
  End Function
  Public Shared Function DropDownBar(ByVal rec As Rectangle) As System.Drawing.Drawing2D.GraphicsPath
    Dim diameter As Integer = 2 * PanelCornerRadius

    Dim path As System.Drawing.Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
    ' Rounded at the top, square at the bottom.
    path.AddArc(rec.X, rec.Y, diameter, diameter, 180, 90)
    path.AddArc(rec.Right - diameter, rec.Y, diameter, diameter, 270, 90)
    path.AddLine(rec.Right, rec.Bottom, rec.X, rec.Bottom)
    path.CloseAllFigures()

    Return path
  End Function

#End Region

#Region "Tab"

  Public Shared Function TabOuterBorder(ByVal GripRec As Rectangle, ByVal ContentRec As Rectangle) As System.Drawing.Drawing2D.GraphicsPath
    Dim MajorRad As Integer = PanelCornerRadius + 2
    Dim MajorDia As Integer = 2 * MajorRad
    ' The fillets where the grip meets the content are limited to the gap between their edges. For
    ' example, grip Right 80 and content Right 496 give 12 (2 × (4 + 2)), while equal edges give 0
    ' and the fillet is skipped.
    Dim G2C_dia As Integer = Math.Min(MajorDia, Math.Abs(GripRec.X - ContentRec.X))
    Dim C2C_dia As Integer = Math.Min(MajorDia, Math.Abs(GripRec.Right - ContentRec.Right))

    Dim path As System.Drawing.Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
    path.AddArc(GripRec.X, GripRec.Y, MajorDia, MajorDia, 180, 90)            'tlg
    path.AddArc(GripRec.Right - MajorDia, GripRec.Y, MajorDia, MajorDia, 270, 90)     'trg
    'Rbg
    If C2C_dia <> 0 Then
      ' The negative sweep draws this arc counter-clockwise, giving the concave curve from the
      ' grip side onto the content top.
      path.AddArc(GripRec.Right, ContentRec.Y - C2C_dia, C2C_dia, C2C_dia, 180, -90)  'trC'
      path.AddArc(ContentRec.Right - C2C_dia, ContentRec.Y, C2C_dia, C2C_dia, 270, 90) 'trc
    End If
    path.AddArc(ContentRec.Right - MajorDia, ContentRec.Bottom - MajorDia, MajorDia, MajorDia, 0, 90) 'brc
    path.AddArc(ContentRec.X, ContentRec.Bottom - MajorDia, MajorDia, MajorDia, 90, 90)    'blc
    'Lb
    If G2C_dia <> 0 Then
      path.AddArc(ContentRec.X, ContentRec.Y, G2C_dia, G2C_dia, 180, 90)    'tlc
      path.AddArc(GripRec.X - G2C_dia, ContentRec.Y - G2C_dia, G2C_dia, G2C_dia, 90, -90) 'tlg
    End If
    path.CloseAllFigures()

    Return path
  End Function           'Utilizes ContentToGrip & ContentToContent
  Public Shared Function TabInnerBorder(ByVal GripRec As Rectangle, ByVal ContentRec As Rectangle) As System.Drawing.Drawing2D.GraphicsPath
    Dim MajorRad As Integer = PanelCornerRadius + 2
    Dim MajorDia As Integer = 2 * MajorRad
    Dim G2C_dia As Integer = Math.Min(MajorDia, Math.Abs(GripRec.X - ContentRec.X))
    Dim C2C_dia As Integer = Math.Min(MajorDia, Math.Abs(GripRec.Right - ContentRec.Right))

    Dim path As System.Drawing.Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
    ' Convex arcs shrink by 2 and shift in by 1, while the concave arcs below grow by 2 and shift
    ' out by 1, so the whole outline stays one pixel inside TabOuterBorder.
    path.AddArc(GripRec.X + 1, GripRec.Y + 1, MajorDia - 2, MajorDia - 2, 180, 90)          'tlg
    path.AddArc(GripRec.Right - MajorDia + 1, GripRec.Y + 1, MajorDia - 2, MajorDia - 2, 270, 90)     'trg
    'Rbg
    If C2C_dia <> 0 Then
      path.AddArc(GripRec.Right - 1, ContentRec.Y - C2C_dia - 1, C2C_dia + 2, C2C_dia + 2, 180, -90)  'trC'
      path.AddArc(ContentRec.Right - C2C_dia + 1, ContentRec.Y + 1, C2C_dia - 2, C2C_dia - 2, 270, 90) 'trc
    End If
    path.AddArc(ContentRec.Right - MajorDia + 1, ContentRec.Bottom - MajorDia + 1, MajorDia - 2, MajorDia - 2, 0, 90)   'brc
    path.AddArc(ContentRec.X + 1, ContentRec.Bottom - MajorDia + 1, MajorDia - 2, MajorDia - 2, 90, 90)      'blc
    'Lb
    If G2C_dia <> 0 Then
      path.AddArc(ContentRec.X + 1, ContentRec.Y + 1, G2C_dia - 2, G2C_dia - 2, 180, 90)    'tlc
      path.AddArc(GripRec.X - G2C_dia - 1, ContentRec.Y - G2C_dia - 1, G2C_dia + 2, G2C_dia + 2, 90, -90) 'tlg
    End If
    path.CloseAllFigures()

    Return path
  End Function           'Utilizes ContentToGrip & ContentToContent

#End Region

#End Region

End Class

''' <summary>
''' Keeps three nested rectangles: Region, ContentRegion inside the margin, and ClientRegion inside
''' both margin and padding.
''' </summary>
Public Class EH_RibbonControlLayout

#Region "Layout Facets"

  Protected m_margin As Padding
  Protected m_padding As Padding
  Protected m_visible As Boolean
  Public Region As Rectangle

#End Region

#Region "Margin Facets"

  Public Property Visible() As Boolean
    Get
      Return m_visible
    End Get
    Set(ByVal value As Boolean)
      m_visible = value
    End Set
  End Property
  Public Property Padding() As Padding
    Get
      Return m_padding
    End Get
    Set(ByVal value As Padding)
      m_padding = value
    End Set
  End Property
  Public Property Padding_Top() As Integer
    Get
      Return m_padding.Top
    End Get
    Set(ByVal value As Integer)
      ' The padding and margin structures are changed in place, which works because they are
      ' fields and not properties.
      m_padding.Top = value
    End Set
  End Property
  Public Property Padding_Left() As Integer
    Get
      Return m_padding.Left
    End Get
    Set(ByVal value As Integer)
      m_padding.Left = value
    End Set
  End Property
  Public Property Padding_Right() As Integer
    Get
      Return m_padding.Right
    End Get
    Set(ByVal value As Integer)
      m_padding.Right = value
    End Set
  End Property
  Public Property Padding_Bottom() As Integer
    Get
      Return m_padding.Bottom
    End Get
    Set(ByVal value As Integer)
      m_padding.Bottom = value
    End Set
  End Property
  Public Property Margin() As Padding
    Get
      Return m_margin
    End Get
    Set(ByVal value As Padding)
      m_margin = value
    End Set
  End Property
  Public Property Margin_Top() As Integer
    Get
      Return m_margin.Top
    End Get
    Set(ByVal value As Integer)
      m_margin.Top = value
    End Set
  End Property
  Public Property Margin_Left() As Integer
    Get
      Return m_margin.Left
    End Get
    Set(ByVal value As Integer)
      m_margin.Left = value
    End Set
  End Property
  Public Property Margin_Right() As Integer
    Get
      Return m_margin.Right
    End Get
    Set(ByVal value As Integer)
      m_margin.Right = value
    End Set
  End Property
  Public Property Margin_Bottom() As Integer
    Get
      Return m_margin.Bottom
    End Get
    Set(ByVal value As Integer)
      m_margin.Bottom = value
    End Set
  End Property
  ''' <summary>
  ''' Hit tests use ContentRegion, so the margin does not count as inside.
  ''' </summary>
  Public Overridable Function Contains(ByVal pt As Point) As Boolean
    Return ContentRegion.Contains(pt)
  End Function

#End Region

#Region "Content Facets"

  Public Property Location() As Point
    Get
      Return Region.Location
    End Get
    Set(ByVal value As Point)
      ' Region is a field, so its Location can be changed in place.
      Region.Location = value
    End Set
  End Property
  Public Property ContentRegion() As Rectangle
    Get
      ' For example, Region (0,0,100,50) with a margin of 2 and padding of 3 on every side gives
      ' ContentRegion (2,2,96,46) and ClientRegion (5,5,90,40).
      Return Rectangle.FromLTRB(Me.Region.Left + Me.m_margin.Left, _
                            Me.Region.Top + Me.m_margin.Top, _
                            Me.Region.Right - Me.m_margin.Right, _
                            Me.Region.Bottom - Me.m_margin.Bottom)
    End Get
    Set(ByVal value As Rectangle)
      ' Setting either inner rectangle moves and resizes Region while margin and padding stay
      ' fixed.
      Me.Region = Rectangle.FromLTRB(value.Left - Me.m_margin.Left, _
                                     value.Top - Me.m_margin.Top, _
                                     value.Right + Me.m_margin.Right, _
                                      value.Bottom + Me.m_margin.Bottom)
    End Set
  End Property
  Public Property ClientRegion() As Rectangle
    Get
      Return Rectangle.FromLTRB(Me.Region.Left + (Me.m_margin.Left + Me.m_padding.Left), _
                            Me.Region.Top + (Me.m_margin.Top + Me.m_padding.Top), _
                            Me.Region.Right - (Me.m_margin.Right + Me.m_padding.Right), _
                            Me.Region.Bottom - (Me.m_margin.Bottom + Me.m_padding.Bottom))
    End Get
    Set(ByVal value As Rectangle)
      Me.Region = Rectangle.FromLTRB(value.Left - (Me.m_margin.Left + Me.m_padding.Left), _
                                     value.Top - (Me.m_margin.Top + Me.m_padding.Top), _
                                     value.Right + (Me.m_margin.Right + Me.m_padding.Right), _
                                      value.Bottom + (Me.m_margin.Bottom + Me.m_padding.Bottom))
    End Set
  End Property

#End Region

#Region "Type & Dimension Facets"

  Public Overridable Sub PerformLayout()
  End Sub

#End Region

End Class
End Namespace
