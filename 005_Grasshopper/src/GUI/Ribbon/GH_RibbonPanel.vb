' Lays out, draws and routes mouse input for one ribbon panel: a named group of GH_RibbonItem
' entries owned by a GH_RibbonTab. Items are added to AllItems, then PerformLayout stacks them top
' to bottom in fixed-size columns and records the placed ones in VisibleItems. A new column starts
' when one fills or, with separators on, when the exposure section changes. The collapse methods
' drop whole columns from the visible list and shift later columns left so a caller can narrow the
' panel, and MoveTo offsets the panel and its visible items together. Rendering and the mouse
' handlers only walk the visible list, so layout must run before them.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Ribbon
  Public NotInheritable Class GH_RibbonPanel : Inherits GH_RibbonContentBase : Implements IGH_RibbonInteractiveObject : Implements IComparable(Of GH_RibbonPanel)
#Region " Members "
    ''' <summary>
    ''' Owning tab. Owner.Owner supplies the colours and font for the dropdown, the border and
    ''' RibbonFont, so it must be set before any of them run.
    ''' </summary>
    Private m_owner As GH_RibbonTab = Nothing
    Private m_name As String = Nothing
    ''' <summary>
    ''' Every added item, in insertion order or as Sort left it. m_itemsVisible is the subset the
    ''' last PerformLayout placed, possibly reduced by a collapse.
    ''' </summary>
    Private m_items As New List(Of GH_RibbonItem)
    Private m_itemsVisible As New List(Of GH_RibbonItem)
    Private m_isdropdownvisible As Boolean = False
    ''' <summary>
    ''' Shared by all panels and drawn at 11x11 in the panel bar.
    ''' </summary>
    Private Shared m_foldouticon As Bitmap = My.Resources.Res_GUI.DropDown_11x11
#End Region

    Public Sub New()
      Region = New Rectangle(0, 0, UiAdjust(200), UiAdjust(200))
      Margin = New Padding(UiAdjust(3), UiAdjust(1), UiAdjust(1), UiAdjust(2))
      Padding = New Padding(UiAdjust(2), UiAdjust(2), UiAdjust(2), 0)
    End Sub
    Public Sub New(ByVal iName As String)
      Me.New
      m_name = iName
    End Sub

#Region " Methods and Properties "
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        m_name = value
      End Set
    End Property
    Public Property Owner() As GH_RibbonTab
      Get
        Return m_owner
      End Get
      Set(ByVal value As GH_RibbonTab)
        m_owner = value
      End Set
    End Property

    Public ReadOnly Property AllItems() As List(Of GH_RibbonItem)
      Get
        Return m_items
      End Get
    End Property
    Public ReadOnly Property VisibleItems() As List(Of GH_RibbonItem)
      Get
        Return m_itemsVisible
      End Get
    End Property

    Public Function AddItem(ByVal item As GH_RibbonItem) As Boolean
      ' Items whose exposure is negative as an integer are refused, and their Owner is left
      ' untouched.
      If CInt(item.Proxy.Exposure) < 0 Then Return False

      ' Duplicates are refused by List equality. Neither adding nor removing re-runs layout, so
      ' callers must call PerformLayout afterwards.
      If m_items.Contains(item) Then Return False
      item.Owner = Me
      m_items.Add(item)
      Return True
    End Function
    Public Function RemoveItem(ByVal item As GH_RibbonItem) As Boolean
      If Not m_items.Contains(item) Then Return False

      item.Owner = Nothing
      m_items.Remove(item)
      Return True
    End Function
    Public Function ItemAt(ByVal index As Int32) As GH_RibbonItem
      ' Indexes AllItems, so an index outside 0..Count-1 throws.
      Return m_items(index)
    End Function
    Public Function ItemAt(ByVal pt As Point) As GH_RibbonItem
      Dim index As Int32 = IndexAt(pt)
      If index < 0 Then Return Nothing
      Return m_items(index)
    End Function
    Public Function IndexAt(ByVal pt As Point) As Int32
      ' The panel bounds are tested first, so points outside the panel never reach the items. The
      ' result indexes AllItems, and the first item in list order that contains the point wins.
      If Not Me.Contains(pt) Then Return -1
      For i As Int32 = 0 To m_items.Count - 1
        If m_items(i).Contains(pt) Then Return i
      Next
      Return -1
    End Function

    Public Overloads Function Contains(ByVal id As Guid,
                             exposure As GH_Exposure) As Boolean
      ' A plain dropdown exposure is matched as octonary Or dropdown on both sides, the same
      ' mapping PerformLayout uses. Other exposures, obscure flag included, must match exactly.
      exposure = DropdownAsOctonary(exposure)

      For Each item As GH_RibbonItem In m_items
        If item.Proxy.Guid <> id Then Continue For
        If DropdownAsOctonary(item.Proxy.Exposure) <> exposure Then Continue For
        Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' Bottom strip of ContentRegion, PanelBarHeight tall, where the name and foldout icon are
    ''' drawn and where MouseDown opens the dropdown.
    ''' </summary>
    Public Function PanelBarRegion() As Rectangle
      Dim cReg As Rectangle = ContentRegion
      cReg.Y = cReg.Bottom - GH_RibbonPainter.PanelBarHeight
      cReg.Height = GH_RibbonPainter.PanelBarHeight
      Return cReg
    End Function
    ''' <summary>
    ''' Maps a plain dropdown exposure to octonary Or dropdown; any other exposure is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function DropdownAsOctonary(ByVal exposure As GH_Exposure) As GH_Exposure
      If exposure = GH_Exposure.dropdown Then Return GH_Exposure.octonary Or GH_Exposure.dropdown
      Return exposure
    End Function
    ''' <summary>
    ''' Treats two exposures as one section when they match after clearing the obscure flag. For
    ''' example, secondary Or obscure equals secondary, so an obscure item does not start a
    ''' separator of its own.
    ''' </summary>
    Private Function IdenticalExposure(ByVal A As GH_Exposure, ByVal B As GH_Exposure) As Boolean
      If A = B Then Return True
      A = A And (Not GH_Exposure.obscure)
      B = B And (Not GH_Exposure.obscure)
      Return A = B
    End Function

    Public Overrides Sub PerformLayout()
      ' Cleared even for an empty panel, so VisibleItems is never left stale.
      m_itemsVisible.Clear()

      If m_items.Count = 0 Then Exit Sub
      ' Layout fits the height of the current client region and lets the width grow with the
      ' number of columns.
      Dim cReg As Rectangle = ClientRegion

      'Mark all items as invisible.
      For Each item As GH_RibbonItem In m_items
        ' Items skipped below keep this empty region and Visible = False, so hit tests and
        ' rendering ignore them.
        item.Region = Rectangle.Empty
        item.Visible = False
      Next

      Dim last_Exposure As GH_Exposure = m_items(0).Proxy.Exposure
      Dim itm_size As New Rectangle(0, 0, Global_Proc.UiAdjust(28), Global_Proc.UiAdjust(28))
      ' If not even one item fits vertically, nothing is placed and ClientRegion is left as it
      ' was.
      If (itm_size.Height > cReg.Height) Then
        Exit Sub
      End If

      'Get grid cursor
      Dim marker_x As Int32 = cReg.X
      Dim marker_y As Int32 = cReg.Y
      ' Counts placed items, so no separator gap is inserted before the first visible item.
      Dim marker_z As Int32 = 0

      For i As Int32 = 0 To m_items.Count - 1
        Dim proxy As IGH_ObjectProxy = m_items(i).Proxy
        Dim pExposure As GH_Exposure = proxy.Exposure
        ' Exposures at or above 65536 are placed only when CentralSettings.RibbonShowObscure is
        ' on.
        If (CInt(pExposure) < 65536) OrElse CentralSettings.RibbonShowObscure Then
          'Visible
          pExposure = DropdownAsOctonary(pExposure)

          'Check if a new section has appeared.
          If Not IdenticalExposure(last_Exposure, proxy.Exposure) Then
            'Col break separator
            If CentralSettings.RibbonSeparators AndAlso marker_z > 0 Then
              ' The gap is one item width plus 10. At unit scale with cReg.X = 5, a first section
              ' at x = 5 puts the next section at 5 + 28 + 10 = 43.
              marker_x += itm_size.Width + Global_Proc.UiAdjust(10)
              marker_y = cReg.Y
            End If
          End If
          ' Only placed items update the section, so a skipped item cannot trigger a separator.
          last_Exposure = proxy.Exposure

          'If current column is full, move marker to next column.
          If marker_y + itm_size.Height > cReg.Bottom Then
            ' With cReg.Y = 2, Bottom = 90 and 28-high items, rows land at 2, 30 and 58. The
            ' marker then reaches 86, and 86 + 28 > 90 moves it to the next column.
            marker_x += itm_size.Width
            marker_y = cReg.Y
          End If

          'Place item at current marker and advance marker again.
          m_items(i).Region = New Rectangle(marker_x, marker_y, itm_size.Width, itm_size.Height)
          m_items(i).Visible = True
          m_itemsVisible.Add(m_items(i))

          marker_y += itm_size.Height
          marker_z += 1
        End If
      Next

      'Limit panel size to visible items
      Dim vReg As Rectangle = VisibleItemRegion()
      ' The union of item rectangles plus room for the bar becomes the new client region,
      ' shrinking the panel to its content.
      vReg.Height += GH_RibbonPainter.PanelBarHeight
      ClientRegion = vReg
    End Sub
    Public Sub MoveTo(ByVal x As Int32, ByVal y As Int32)
      ' Only visible items are shifted. Hidden ones keep their empty region.
      Dim dX As Int32 = x - Region.X
      Dim dY As Int32 = y - Region.Y

      Region.X += dX
      Region.Y += dY

      For Each item As GH_RibbonItem In m_itemsVisible
        item.Region.X += dX
        item.Region.Y += dY
      Next
    End Sub
    ''' <summary>
    ''' With nothing visible, the panel keeps one item-width column at its current height, so it
    ''' never collapses to zero width.
    ''' </summary>
    Private Function VisibleItemRegion() As Rectangle
      If m_itemsVisible.Count = 0 Then
        Return New Rectangle(ClientRegion.Location, New Size(Global_Proc.UiAdjust(28), ClientRegion.Height))
      End If

      Dim vReg As Rectangle = m_itemsVisible(0).Region
      For i As Int32 = 1 To m_itemsVisible.Count - 1
        vReg = Rectangle.Union(vReg, m_itemsVisible(i).Region)
      Next

      Return vReg
    End Function
    ''' <summary>
    ''' index points into m_itemsVisible. Every visible item sharing that item's X is hidden and
    ''' dropped, and items to the right slide left to close the gap.
    ''' </summary>
    Private Sub CollapseColumn(ByVal index As Int32)
      If m_itemsVisible.Count = 0 Then Exit Sub

      Dim cBound As Int32 = m_itemsVisible(index).Region.X
      Dim itemsLeft As New Rhino.Collections.RhinoList(Of GH_RibbonItem)(m_itemsVisible.Count)
      Dim itemsRight As New Rhino.Collections.RhinoList(Of GH_RibbonItem)(m_itemsVisible.Count)

      For Each item As GH_RibbonItem In m_itemsVisible
        If item.Region.X < cBound Then
          itemsLeft.Add(item)
        ElseIf item.Region.X > cBound Then
          itemsRight.Add(item)
        Else
          item.Visible = False
        End If
      Next

      ' If nothing lies left of the column, the right side slides to the first visible item's X,
      ' which is the removed column's own position.
      Dim indentX As Int32 = m_itemsVisible(0).Region.X
      If itemsLeft.Count > 0 Then
        ' Layout adds items in column order, so the last left item sits in the rightmost remaining
        ' column and its Right edge is where the next column should begin.
        indentX = itemsLeft.Item(itemsLeft.Count - 1).Region.Right
        If itemsRight.Count > 0 Then
          If CentralSettings.RibbonSeparators Then
            'Compensate for the separator
            If Not IdenticalExposure(itemsLeft.Last.Proxy.Exposure, itemsRight.First.Proxy.Exposure) Then
              ' Keeps the separator gap when the sections on either side of the removed column
              ' differ, matching PerformLayout's spacing.
              indentX += Global_Proc.UiAdjust(10)
            End If
          End If
        End If
      End If

      If itemsRight.Count > 0 Then
        ' At unit scale, if left ends at 33 and the sections differ, indentX is 43. A right column
        ' that began at 71 moves left by 71 - 43 = 28.
        Dim indentD As Int32 = itemsRight.First.Region.X - indentX
        For Each item As GH_RibbonItem In itemsRight
          item.Region.X -= indentD
        Next
      End If

      ' Rebuilding as left then right keeps the original column order that the rendering
      ' separators rely on.
      m_itemsVisible.Clear()
      m_itemsVisible.AddRange(itemsLeft)
      m_itemsVisible.AddRange(itemsRight)

      Dim vReg As Rectangle = VisibleItemRegion()
      vReg.Height += GH_RibbonPainter.PanelBarHeight
      ClientRegion = vReg
    End Sub
    Public Function CollapseLastColumn() As Boolean
      Dim count As Int32 = m_itemsVisible.Count
      ' Fails with fewer than two visible items or when first and last share an X, which means
      ' everything is in one column.
      If count < 2 Then Return False

      If m_itemsVisible(0).Region.X = m_itemsVisible(count - 1).Region.X Then
        Return False
      Else
        CollapseColumn(count - 1)
        Return True
      End If
    End Function
    Public Function CollapseLeastSignificantColumn() As Boolean
      Dim count As Int32 = m_itemsVisible.Count
      If count < 2 Then Return False

      If m_itemsVisible(0).Region.X = m_itemsVisible(count - 1).Region.X Then
        Return False
      End If

      ' Scans from the last visible item toward the front for a column made only of items with
      ' exposure of 65536 or more, removing the rightmost such column.
      For i As Int32 = m_itemsVisible.Count - 1 To 1 Step -1
        If CInt(m_itemsVisible(i).Proxy.Exposure) >= 65536 Then
          Dim rx As Int32 = m_itemsVisible(i).Region.X
          Dim safe_to_collapse As Boolean = True

          For j As Int32 = 0 To m_itemsVisible.Count - 1
            ' One item below the threshold in the same column makes the whole column unsafe to
            ' remove.
            If m_itemsVisible(j).Region.X <> rx Then Continue For
            If CInt(m_itemsVisible(j).Proxy.Exposure) < 65536 Then
              safe_to_collapse = False
              Exit For
            End If
          Next

          If safe_to_collapse Then
            CollapseColumn(i)
            Return True
          End If
        End If
      Next

      Return False
    End Function

    Public Function MinimumWidth() As Int32
      ' The narrowest a panel can be: one item column plus its margin and padding.
      Return Global_Proc.UiAdjust(28) + Margin.Horizontal + Padding.Horizontal
    End Function
    Public Function DesiredHeight(ByVal initialHeight As Int32) As Int32
      If m_items.Count = 0 Then
        Return initialHeight
      Else
        Dim paddings As Int32 = Margin.Vertical + Padding.Vertical + GH_RibbonPainter.PanelBarHeight
        ' Snaps the usable height to whole item rows, rounding to the nearest row. At a scale
        ' where UiAdjust(28) is 28, paddings of 20 and an initial height of 100 give 80/28 ≈ 2.86,
        ' then 3 rows and 3*28+20 = 104, which can exceed the initial height.
        Dim rc As Int32 = Convert.ToInt32((initialHeight - paddings) / Global_Proc.UiAdjust(28))
        ' Less than half a row of room rounds to zero rows, and the panel is sized for its bar
        ' alone.
        If rc = 0 Then
          Return GH_RibbonPainter.PanelBarHeight + Global_Proc.UiAdjust(3)
        Else
          Return rc * Global_Proc.UiAdjust(28) + paddings
        End If
      End If
    End Function

    Public Sub Sort()
      ' Uses GH_RibbonItem's own comparison. The new order shows only after the next
      ' PerformLayout.
      m_items.Sort()
    End Sub
#End Region

#Region " Interface commands "
    Public Sub DisplayTooltip(ByVal e As GH_TooltipDisplayEventArgs) Implements IGH_RibbonInteractiveObject.DisplayTooltip
      If Not Visible Then Exit Sub
      If Not Contains(e.Point) Then Exit Sub

      ' The first visible item that marks the event args valid supplies the tooltip.
      For Each item As GH_RibbonItem In m_itemsVisible
        If Not item.Visible Then Continue For
        item.DisplayTooltip(e)
        If e.Valid Then Return
      Next
    End Sub

    Public Function MouseClick(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseClick
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      ' Items are offered the click in visible-list order. The first that reports Handled or
      ' Handled_Redraw ends the search, and any other result passes the click on.
      For Each item As GH_RibbonItem In m_itemsVisible
        If Not item.Visible Then Continue For
        Select Case item.MouseClick(sender, e)
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseDoubleClick(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDoubleClick
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each item As GH_RibbonItem In m_itemsVisible
        If Not item.Visible Then Continue For
        Select Case item.MouseDoubleClick(sender, e)
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseDown(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseDown
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      ' The panel-bar test comes before the bounds test, so a press on the bar always opens an
      ' auto-closing dropdown and asks for a redraw.
      If PanelBarRegion().Contains(e.Location) Then
        DisplayDropdown()
        Return GH_RibbonMouseEvent.Handled_Redraw
      End If
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      For Each item As GH_RibbonItem In m_itemsVisible
        If Not item.Visible Then Continue For
        Select Case item.MouseDown(sender, e)
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function
    Public Function MouseMove(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseMove
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored
      If Not Me.Contains(e.Location) Then Return GH_RibbonMouseEvent.Ignored

      Dim rc As GH_RibbonMouseEvent = GH_RibbonMouseEvent.Ignored
      For Each item As GH_RibbonItem In m_itemsVisible
        If Not item.Visible Then Continue For
        Select Case item.MouseMove(sender, e)
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return rc
    End Function
    Public Function MouseUp(sender As GH_Ribbon, e As GH_RibbonMouseEventArgs) As GH_RibbonMouseEvent Implements IGH_RibbonInteractiveObject.MouseUp
      ' There is no bounds test, so every visible item sees the release even when it happens
      ' outside the panel.
      If Not Visible Then Return GH_RibbonMouseEvent.Ignored

      For Each item As GH_RibbonItem In m_itemsVisible
        If Not item.Visible Then Continue For
        Select Case item.MouseUp(sender, e)
          Case GH_RibbonMouseEvent.Handled : Return GH_RibbonMouseEvent.Handled
          Case GH_RibbonMouseEvent.Handled_Redraw : Return GH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      Return GH_RibbonMouseEvent.Ignored
    End Function

    Public Sub DisplayDropdown()
      DisplayDropdown(True)
    End Sub
    Public Function DisplayDropdown(autoCloseDropdown As Boolean) As GH_RibbonDropdown
      ' An empty panel returns Nothing without showing anything.
      If m_items.Count = 0 Then Return Nothing

      Dim pxy As New List(Of IGH_ObjectProxy)
      For Each item As GH_RibbonItem In m_items
        ' The dropdown lists every non-hidden item from AllItems, not just the visible ones, so
        ' items in collapsed columns stay reachable. Only an exact hidden value is skipped.
        If item.Proxy.Exposure = GH_Exposure.hidden Then Continue For
        pxy.Add(item.Proxy)
      Next

      Dim drop As New GH_RibbonDropdown
      drop.BackColor = Owner.Owner.BackColor
      drop.ForeColor = Owner.Owner.ForeColor
      drop.Font = Owner.Owner.Font
      drop.SetOwner(Me)
      drop.PopulateContent(pxy)
      drop.AutoClose = autoCloseDropdown

      ' The handler clears the visibility flag when the form closes.
      AddHandler drop.FormClosing, AddressOf Me.DropDownClosing
      m_isdropdownvisible = True

      drop.Show(Owner.Owner.FindForm)
      Return drop
    End Function
    Private Sub DropDownClosing(sender As Object, e As FormClosingEventArgs)
      m_isdropdownvisible = False
    End Sub

    Public Function RibbonFont() As Font
      ' Returns a new font on each call, which the caller must dispose, as RenderPanelBorder does.
      Return New Font(Owner.Owner.Font.FontFamily, UiAdjust(10), FontStyle.Regular, GraphicsUnit.Pixel)
    End Function
    Private Sub RenderPanelBorder(g As Graphics, Optional panelName As String = Nothing)
      Dim cReg As Rectangle = ContentRegion
      Dim oH As Int32 = cReg.Height
      Dim oX As Int32 = UiAdjust(28)

      Dim hBorder As GraphicsPath = GH_RibbonPainter.PanelInnerBorder(cReg)
      Dim oBorder As GraphicsPath = GH_RibbonPainter.PanelOuterBorder(cReg)

      Dim pInner As New Pen(Color.FromArgb(150, Owner.Owner.BackColor))
      Dim pEdge As New Pen(Color.FromArgb(100, Owner.Owner.ForeColor))

      Dim footer As Rectangle = PanelBarRegion()

      Dim fBorder As GraphicsPath = GH_RibbonPainter.PanelBottomBar(ContentRegion)
      Dim fBrush As New LinearGradientBrush(footer, GH_GraphicsUtil.ScaleColour(Owner.Owner.BackColor, 0.2), GH_GraphicsUtil.ScaleColour(Owner.Owner.BackColor, 0.1), LinearGradientMode.Vertical)
      fBrush.WrapMode = WrapMode.TileFlipXY

      g.DrawPath(pInner, hBorder)
      ' Panels shorter than 24 scaled units fill their whole outer border with the bar gradient
      ' instead of just the bottom bar.
      If cReg.Height >= UiAdjust(24) Then
        g.FillPath(fBrush, fBorder)
      Else
        g.FillPath(fBrush, oBorder)
      End If
      g.DrawPath(pEdge, oBorder)

      pInner.Dispose()
      pEdge.Dispose()
      hBorder.Dispose()
      oBorder.Dispose()
      fBorder.Dispose()
      fBrush.Dispose()

      If Not String.IsNullOrEmpty(panelName) Then
        Dim font As Font = RibbonFont()
        Dim fore As New SolidBrush(SystemColors.Window)
        ' The foldout icon is drawn only if the name fits with 15 units to spare. The text
        ' rectangle then narrows by 10, so the centred name stays clear of the icon.
        If GH_FontServer.StringWidth(panelName, font) < footer.Width - UiAdjust(15) Then
          g.DrawImage(m_foldouticon, footer.Right - UiAdjust(11), footer.Y + UiAdjust(2), UiAdjust(11), UiAdjust(11))
          footer.Width -= UiAdjust(10)
        End If
        footer.Y -= 1
        g.DrawString(panelName, font, fore, footer, GH_TextRenderingConstants.CenterCenter)

        fore.Dispose()
        font.Dispose()
      Else
        ' Without a name, only the icon is drawn.
        g.DrawImage(m_foldouticon, footer.Right - UiAdjust(11), footer.Y + UiAdjust(2), UiAdjust(11), UiAdjust(11))
      End If
    End Sub
    Public Sub RenderPanel(g As Graphics)
      If Not Visible Then Exit Sub

      g.SmoothingMode = SmoothingMode.HighQuality
      g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText

      RenderPanelBorder(g, Name)

      ' Starting from hidden makes the first item always begin a section, and the i > 0 test stops
      ' a separator before it.
      Dim last_seg As GH_Exposure = GH_Exposure.hidden
      For i As Int32 = 0 To m_itemsVisible.Count - 1
        If Not IdenticalExposure(m_itemsVisible(i).Proxy.Exposure, last_seg) Then
          If CentralSettings.RibbonSeparators AndAlso (i > 0) Then
            ' Drawn 5 units left of the item, the middle of the 10-unit gap PerformLayout leaves
            ' between sections.
            RenderSeparator(g, m_itemsVisible(i).Region.X - Global_Proc.UiAdjust(5))
          End If
          last_seg = m_itemsVisible(i).Proxy.Exposure
        End If
        m_itemsVisible(i).RenderItem(g)
      Next
    End Sub
    Private Sub RenderSeparator(G As Graphics, x As Int32)
      Dim trim As Int32 = GH_RibbonPainter.PanelBarHeight
      ' The separator runs from the client top down to the top of the panel bar.
      Dim cReg As Rectangle = ClientRegion
      GH_GraphicsUtil.EtchFadingVertical(G, cReg.Y, cReg.Bottom - trim, x, 200, 80)
    End Sub

    Public Function CompareTo(ByVal other As GH_RibbonPanel) As Int32 Implements System.IComparable(Of GH_RibbonPanel).CompareTo
      ' Panels with no name compare equal to each other and sort before named panels.
      If String.IsNullOrEmpty(m_name) Then Return If(String.IsNullOrEmpty(other.m_name), 0, -1)
      If String.IsNullOrEmpty(other.m_name) Then Return 1
      ' Named panels compare with String.CompareTo, which is culture-sensitive and case-aware.
      Return m_name.CompareTo(other.m_name)
    End Function
#End Region

  End Class
End Namespace
