Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.RibbonControl
  ''' <summary>
  ''' A tab owns an ordered list of panels. It lays them out left to right, shrinking the widest
  ''' panel first until they fit the client width.
  ''' </summary>
  Public NotInheritable Class EH_RibbonTab
    Inherits EH_RibbonControlLayout
    Implements IEH_RibbonInteractiveObject

#Region " Members "
#Region " Instance Members "
    Protected m_owner As EH_RibbonControl                     'Parent of tab

    Protected m_panels As List(Of EH_RibbonPanel)             'A tab consists of one or more panels
    Protected m_defaultpanel As EH_RibbonPanel

    Protected m_tabgrip As Rectangle
    Protected m_name As String
#End Region
#End Region

#Region " Properties "
    ''' <summary>
    ''' Defines the parent object.
    ''' </summary>
    Public Property Owner() As EH_RibbonControl
      Get
        Return m_owner
      End Get
      Set(ByVal value As EH_RibbonControl)
        m_owner = value
      End Set
    End Property

    ''' <summary>
    ''' Defines the name of the tab
    ''' </summary>
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        ' A null name becomes empty, so the grip text and the default panel's name never see
        ' Nothing.
        If value Is Nothing Then value = String.Empty
        m_name = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the location in the parent for the actual tab.
    ''' </summary>
    Public Property Grip() As Rectangle
      Get
        Return m_tabgrip
      End Get
      Set(ByVal value As Rectangle)
        m_tabgrip = value
      End Set
    End Property

#End Region

#Region " Constructors "

#End Region

#Region " Methods: Setup "
    ''' <summary>
    ''' Returns False for a null proxy or one not exposed in the UI. Otherwise it returns the result
    ''' of the panel's AddItem.
    ''' </summary>
    Public Function RegisterItem(ByVal proxy As Grasshopper.Kernel.EH_ObjectProxy) As Boolean

      If proxy Is Nothing Then Return False
      If Not proxy.ExposeInUI Then Return False

      Dim nItem As EH_RibbonItem
      Dim nPanel As EH_RibbonPanel = Nothing


      If Not proxy.TypeDescription.HasSubCategory Then

        'No subcategory, place object in default panel
        If m_defaultpanel Is Nothing Then
          ' The default panel is created only once, on the first item without a subcategory. It
          ' takes the tab's name.
          m_defaultpanel = New EH_RibbonPanel()
          m_defaultpanel.Name = Name
          ' Inserted at index 0, so it stays first until Sort reorders the panels.
          AddPanel(m_defaultpanel, 0)
        End If

        nPanel = m_defaultpanel

      Else

        'Locate designated panel.
        For Each pan As EH_RibbonPanel In m_panels
          ' The first panel whose name equals the subcategory wins.
          If pan.Name = proxy.SubCategory Then
            nPanel = pan
            Exit For 'Yes, we found it...
          End If
        Next

      End If

      'Create new panel if necessary
      If nPanel Is Nothing Then
        nPanel = New EH_RibbonPanel()
        nPanel.Name = proxy.SubCategory
        Me.AddPanel(nPanel)
      End If

      nItem = New EH_RibbonItem(proxy)

      Return nPanel.AddItem(nItem)

    End Function

    ''' <summary>
    ''' Rejects a panel that is already present. Owner is set before the panel joins the list.
    ''' </summary>
    Public Function AddPanel(ByVal nPanel As EH_RibbonPanel) As Boolean
      If m_panels.Contains(nPanel) Then Return False
      nPanel.Owner = Me
      Me.m_panels.Add(nPanel)
      Return True
    End Function
    ''' <summary>
    ''' List.Insert throws ArgumentOutOfRangeException when at is below 0 or above Count.
    ''' </summary>
    Public Function AddPanel(ByVal nPanel As EH_RibbonPanel, ByVal at As Integer) As Boolean
      If m_panels.Contains(nPanel) Then Return False
      nPanel.Owner = Me
      m_panels.Insert(at, nPanel)
      Return True
    End Function
    ''' <summary>
    ''' Clears Owner so the removed panel no longer points back at this tab.
    ''' </summary>
    Public Function RemovePanel(ByVal nPanel As EH_RibbonPanel) As Boolean
      If Not m_panels.Contains(nPanel) Then Return False
      nPanel.Owner = Nothing
      m_panels.Remove(nPanel)
      Return True
    End Function

    ''' <summary>
    ''' Panels are ordered by name through EH_RibbonPanel.CompareTo, and then each panel orders its
    ''' own items. The default panel is reordered too.
    ''' </summary>
    Public Sub Sort()
      Dim pan As EH_RibbonPanel
      m_panels.Sort()
      For Each pan In m_panels
        pan.Sort()
      Next
    End Sub

    ''' <summary>
    ''' Returns the live list. Adding panels through it skips the Owner assignment done by AddPanel.
    ''' </summary>
    Public ReadOnly Property Panels() As List(Of EH_RibbonPanel)
      Get
        Return Me.m_panels
      End Get
    End Property
#End Region

#Region " Methods: Layout "
    ''' <summary>
    ''' Example: with a client width of 300 and panels of 200 and 150 (total 350), the 200 panel
    ''' shrinks to 172 (total 322) and then to 144 (total 294), which fits.
    ''' </summary>
    Public Overrides Sub PerformLayout()

      'Tab has no contents, just return
      If m_panels.Count = 0 Then Exit Sub

      Dim plim As Integer             'Pixel limit
      Dim ptot As Integer             'Total occupied width
      Dim bounds As Rectangle         'Client bounds of the tab page

      Dim idx As Integer
      Dim w0 As Integer, w1 As Integer


      'Find bounds for this tab page
      bounds = Me.ClientRegion
      ' Below 10 pixels the panels keep their previous regions and are not restacked.
      If bounds.Width < 10 Then Exit Sub
      If bounds.Height < 10 Then Exit Sub

      'Recalculate panel widths
      For Each pan As EH_RibbonPanel In m_panels
        pan.Region.Width = pan.MaximumWidth(bounds.Height)
        ' Every panel is made visible again before shrinking, so earlier layouts do not leave
        ' panels hidden.
        pan.Visible = True
      Next

      ptot = PanelTotalWidth()

      plim = bounds.Width

      While ptot > plim
        idx = WidestPanel()
        ' -1 only comes back when every panel width is negative, because the panel count is known
        ' to be nonzero.
        If idx < 0 Then Exit While

        w0 = m_panels(idx).Region.Width
        ' When the widest panel cannot shrink any further, the loop ends. The total may then still
        ' exceed plim.
        If Not m_panels(idx).Shrink Then Exit While
        w1 = m_panels(idx).Region.Width

        ' The running total is adjusted by the amount removed instead of being summed again.
        ptot -= w0 - w1
      End While

      StackPanelsLeftToRight()
    End Sub

    Protected Sub StackPanelsLeftToRight()
      If m_panels.Count = 0 Then Return

      Dim i As Integer

      'Offset collector
      Dim xoff As Integer = 0

      'Client bounds for the tab page.
      Dim screen As Rectangle = Me.ClientRegion

      For i = 0 To m_panels.Count - 1

        m_panels(i).Region.Y = screen.Y
        m_panels(i).Region.X = xoff
        m_panels(i).Region.Height = screen.Height
        ' Each panel starts at the previous panel's right edge, so there is no gap between panels.
        xoff = m_panels(i).Region.Right

        ' Panel layout must run after its region is final, because item placement reads the
        ' panel's ClientRegion.
        m_panels(i).PerformLayout()

      Next i

    End Sub
    Protected Function PanelTotalWidth() As Integer
      Dim ptot As Integer = 0

      For Each pan As EH_RibbonPanel In m_panels
        ptot += pan.Region.Width
      Next

      Return ptot
    End Function
    ''' <summary>
    ''' Because of &gt;=, a tie goes to the panel with the highest index. Returns -1 for an empty
    ''' list.
    ''' </summary>
    Protected Function WidestPanel() As Integer
      Dim widest As Integer = 0
      Dim tmpwidth As Integer

      Dim idx As Integer = -1

      For i As Integer = 0 To m_panels.Count - 1
        tmpwidth = m_panels(i).Region.Width
        If tmpwidth >= widest Then
          widest = tmpwidth
          idx = i
        End If
      Next

      Return idx
    End Function
    ''' <summary>
    ''' Because of &lt;=, a tie goes to the panel with the highest index. Returns -1 for an empty
    ''' list.
    ''' </summary>
    Protected Function ThinnestPanel() As Integer
      Dim width As Integer = Integer.MaxValue
      Dim tmpwidth As Integer

      Dim idx As Integer = -1

      For i As Integer = 0 To m_panels.Count - 1
        tmpwidth = m_panels(i).Region.Width
        If tmpwidth <= width Then
          width = tmpwidth
          idx = i
        End If
      Next

      Return idx
    End Function
#End Region

#Region " Methods: Interaction (IEH_RibbonInteractiveObject) "
    ''' <summary>
    ''' Panels are asked in list order, and the first one that shows a tooltip ends the search.
    ''' </summary>
    Public Function DisplayTooltip(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As Boolean Implements IEH_RibbonInteractiveObject.DisplayTooltip

      'No interaction with invisible tabs
      If Not Visible Then Return False

      'Is mouse coordinate within us?
      If Not Contains(e.Location) Then Return False

      'Ok, let's check panels....
      For Each pan As EH_RibbonPanel In m_panels
        If pan.DisplayTooltip(sender, e) Then Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' The first panel returning Handled or Handled_Redraw ends dispatch. Later panels never see
    ''' the click.
    ''' </summary>
    Public Function MouseClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseClick

      ' -- Clicking invisible objects is impossible.
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We're not even involved in this click

      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      ' -- Which panel did we click in?
      For Each pan As EH_RibbonPanel In m_panels
        Select Case pan.MouseClick(sender, e)
          Case EH_RibbonMouseEvent.Unset, EH_RibbonMouseEvent.Ignored
            'Do nothing
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      ' -- Well, we were obviously looking the wrong way.
      Return EH_RibbonMouseEvent.Ignored
    End Function

    Public Function MouseDoubleClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseDoubleClick

      ' -- Double clicking invisible objects is impossible.
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We're not even involved in this double clicking.
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      ' -- We have to find out where the user double clicked...
      For Each pan As EH_RibbonPanel In m_panels
        Select Case pan.MouseDoubleClick(sender, e)
          Case EH_RibbonMouseEvent.Unset, EH_RibbonMouseEvent.Ignored
            'Do nothing
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      ' -- Well, we were obviously looking the wrong way.
      Return EH_RibbonMouseEvent.Ignored
    End Function

    Public Function MouseDown(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseDown

      ' -- You can't press down invisible objects.
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We're not even involved in this button down
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      'OK.... so at least we should be getting SOMETHING now.
      For Each pan As EH_RibbonPanel In m_panels
        Select Case pan.MouseDown(sender, e)
          Case EH_RibbonMouseEvent.Unset, EH_RibbonMouseEvent.Ignored
            'Do nothing
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'Nope, obviously we were looking at the wrong place.
      Return EH_RibbonMouseEvent.Ignored
    End Function

    Public Function MouseMove(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseMove

      ' -- You can't move the mouse on invisible tabs
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We're not even involved in this mouse movement..
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      For Each pan As EH_RibbonPanel In m_panels
        Select Case pan.MouseMove(sender, e)
          Case EH_RibbonMouseEvent.Unset, EH_RibbonMouseEvent.Ignored
            'Do nothing
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      ' -- Nope, we were looking the wrong way....
      Return EH_RibbonMouseEvent.Ignored

    End Function

    ''' <summary>
    ''' Same dispatch rule as MouseClick. Panels later in the list are not asked once one handles
    ''' the release.
    ''' </summary>
    Public Function MouseUp(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseUp
      Dim i As Integer

      ' -- We can't click invisible tabs..
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We can't give feedback unless this click was within our boundaries...
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      For i = 0 To m_panels.Count - 1
        Select Case m_panels(i).MouseUp(sender, e)
          Case EH_RibbonMouseEvent.Unset, EH_RibbonMouseEvent.Ignored 'These do not have any interest.
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'If none of the items under me handled the mouse up, then I will not handle it either.
      Return EH_RibbonMouseEvent.Ignored
    End Function
#End Region

#Region " Methods: Rendering "
    ''' <summary>
    ''' Only the visible (active) tab draws its pane and panels. Other tabs draw just their grip
    ''' text.
    ''' </summary>
    Public Sub RenderTab(ByVal g As Graphics)

      If Visible Then
        DrawActiveTab(g)
        For Each pan As EH_RibbonPanel In m_panels
          pan.RenderPanel(g)
        Next
      Else
        DrawInactiveTab(g)
      End If
    End Sub

    Private Sub DrawInactiveTab(ByVal g As Graphics)
      ' Inactive text is drawn 1 pixel lower and active text 1 pixel higher than the grip
      ' rectangle.
      Me.DrawTabGripText(g, SystemColors.ControlDarkDark, 1)
    End Sub

    Private Sub DrawActiveTab(ByVal g As Graphics)
      DrawTabPane(g)
      DrawTabGripText(g, SystemColors.WindowText, -1)
    End Sub

    Private Sub DrawTabGripText(ByVal g As Graphics, ByVal c As System.Drawing.Color, Optional ByVal y_offset As Integer = 0)
      Dim brush As New SolidBrush(c)
      Dim grip As Rectangle = m_tabgrip

      grip.Y += y_offset
      ' Requires Owner to be set; the font comes from the owning control.
      g.DrawString(m_name, m_owner.Font, brush, grip, EH_RibbonPainter.Format_Center)
      brush.Dispose()
    End Sub

    Private Sub DrawTabPane(ByVal g As Graphics)
      Dim back_brush As Brush
      Dim back_path As Drawing2D.GraphicsPath
      Dim outline_pen As Pen

      Dim grip As Rectangle = Me.Grip
      Dim temprec As Rectangle = Me.Owner.ClientRectangle

      ' The brush is built from the full client rectangle before it is trimmed, so the gradient
      ' spans the grip row as well.
      back_brush = EH_RibbonPainter.TabPaneBrush(temprec, m_owner.BackColor)

      ' Shrinking by one pixel keeps the right and bottom outline strokes inside the control.
      temprec.Width -= 1
      temprec.Height -= 1
      temprec.Height -= grip.Height
      ' The pane body starts directly under the grip; TabOuterBorder joins the two shapes into one
      ' path.
      temprec.Y = grip.Bottom

      outline_pen = New Pen(Color.FromArgb(100, SystemColors.WindowText))
      back_path = EH_RibbonPainter.TabOuterBorder(grip, temprec)

      ' Sets SmoothingMode on the shared Graphics and does not restore it.
      g.SmoothingMode = SmoothingMode.HighQuality

      g.FillPath(back_brush, back_path)
      g.DrawPath(outline_pen, back_path)

      back_brush.Dispose()
      back_path.Dispose()
      outline_pen.Dispose()
    End Sub
#End Region

  End Class
End Namespace
