' Holds the ribbon items of one panel inside a tab, places them in columns inside its client
' region, reports size needs to the owning tab, forwards mouse events to the items and paints its
' frame with a bottom bar. The tab first sizes panels with MaximumWidth and repeated Shrink calls.
' It then sets Y, X and Height and calls PerformLayout, so item placement always follows the width
' chosen there. Each mouse handler passes the event to the items in list order and returns the
' first Handled or Handled_Redraw result. A press on the bottom bar opens a dropdown form of the
' item proxies, and m_isdropdownvisible records whether that form is open.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms


Namespace Grasshopper.GUI.RibbonControl
  Partial Public NotInheritable Class EH_RibbonPanel
    Inherits EH_RibbonControlLayout
    Implements IEH_RibbonInteractiveObject, IComparable(Of EH_RibbonPanel)


#Region " Members "
#Region " Instance Members "
    ''' <summary>
    ''' The tab's own owner supplies the font and back colour used by the dropdown and by rendering,
    ''' so both levels of ownership must be set before those run.
    ''' </summary>
    Protected m_owner As EH_RibbonTab      'Parent
    ''' <summary>
    ''' List order is layout order and hit-test priority, and the first entry serves as the size
    ''' sample for every row, column and width calculation.
    ''' </summary>
    Protected m_items As List(Of EH_RibbonItem)  'Child items


    ''' <summary>
    ''' Drawn centred in the bottom bar by RenderPanel and used as the sort key by CompareTo; when
    ''' Nothing or empty, no text is drawn.
    ''' </summary>
    Protected m_name As String      'optional panel name.

    ''' <summary>
    ''' Set to True just before the dropdown form is shown and reset by DropDownClosing when that
    ''' form closes.
    ''' </summary>
    Protected m_isdropdownvisible As Boolean
#End Region
#End Region

#Region " Properties "
    ''' <summary>
    ''' Defines the panel name.
    ''' </summary>
    Public Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        m_name = value
      End Set
    End Property

    Public Property Owner() As EH_RibbonTab
      Get
        Return m_owner
      End Get
      Set(ByVal value As EH_RibbonTab)
        m_owner = value
      End Set
    End Property
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Chains to the parameterless constructor first, so the name is stored after the base setup
    ''' has run.
    ''' </summary>
    Public Sub New(ByVal iName As String)
      Me.New()
      m_name = iName
    End Sub

    ''' <summary>
    ''' Returns a strip PanelBarHeight tall at the bottom of ContentRegion; with content Y=0,
    ''' Height=80 and a bar height of 16, the strip starts at Y=64.
    ''' </summary>
    Public Function PanelBarRegion() As Rectangle
      Dim main As Rectangle = Me.ContentRegion
      main.Y = main.Bottom - EH_RibbonPainter.PanelBarHeight
      main.Height = EH_RibbonPainter.PanelBarHeight

      Return main
    End Function
#End Region

#Region " Methods: Setup "
    ''' <summary>
    ''' Duplicates are rejected with False and their owner is left untouched; new items are
    ''' appended, so they are laid out after the existing ones.
    ''' </summary>
    Public Function AddItem(ByVal nItem As EH_RibbonItem) As Boolean
      If m_items.Contains(nItem) Then Return False
      nItem.Owner = Me
      m_items.Add(nItem)
      Return True
    End Function
    ''' <summary>
    ''' Clears the item's owner only if it belonged to this list; returns False otherwise.
    ''' </summary>
    Public Function RemoveItem(ByVal nItem As EH_RibbonItem) As Boolean
      If Not m_items.Contains(nItem) Then Return False
      nItem.Owner = Nothing
      m_items.Remove(nItem)
      Return True
    End Function

    ''' <summary>
    ''' An out-of-range index throws, as List(Of T) does.
    ''' </summary>
    Public Function ItemAt(ByVal index As Integer) As EH_RibbonItem
      Return Items(index)
    End Function

    ''' <summary>
    ''' Returns Nothing when the point is outside the panel or no item contains it.
    ''' </summary>
    Public Function ItemAt(ByVal pt As Point) As EH_RibbonItem
      Dim idx As Integer = IndexAt(pt)
      If idx < 0 Then Return Nothing
      Return Me.Items(idx)
    End Function

    ''' <summary>
    ''' Returns the first matching item in list order, so where items overlap, the earlier one wins;
    ''' returns -1 outside the panel.
    ''' </summary>
    Public Function IndexAt(ByVal pt As Point) As Integer
      If Not Me.Contains(pt) Then Return -1

      For i As Integer = 0 To m_items.Count - 1
        If m_items(i).Contains(pt) Then Return i
      Next

      Return -1

    End Function

    ''' <summary>
    ''' Fills columns top to bottom, then left to right, and leaves hidden any item that does not
    ''' fit.
    ''' </summary>
    Public Overrides Sub PerformLayout()

      'Can't layout empty panels.
      If m_items.Count = 0 Then Exit Sub

      Dim x As Integer
      Dim y As Integer

      Dim content As Rectangle

      Dim irec As Rectangle

      ' Every item is hidden first, so an item that is skipped or left unplaced stays hidden.
      For Each item As EH_RibbonItem In m_items
        item.Visible = False
      Next

      content = Me.ClientRegion
      ' If the client region cannot hold even one item of the first item's size, every item stays
      ' hidden.
      If content.Width < m_items(0).Region.Width Then Return
      If content.Height < m_items(0).Region.Height Then Return

      x = content.X
      y = content.Y

      For Each item As EH_RibbonItem In m_items
        ' The same item is retried at the top of the next column after an overflow, so this loop
        ' runs at most twice per item unless columns keep overflowing.
        Do
          item.Location = New Point(x, y)
          item.PerformLayout()

          irec = item.Region
          ' An item smaller than 2 px on either side is skipped and stays hidden; the cursor does
          ' not move.
          If irec.Width < 2 OrElse irec.Height < 2 Then Exit Do

          ' Only an item whose whole rectangle lies inside the content region is shown.
          If content.Contains(irec) Then
            item.Visible = True
            y = irec.Bottom

            Exit Do
          End If

          'If item overflowed width and if this was the last column, stop..
          If irec.Right > content.Right Then Exit Sub

          'Start a new column.
          x = irec.Right
          ' Example: content Y=10, Bottom=70 and items 24 high give rows at y=10 and y=34. The
          ' third item would reach 82, so it moves to x=irec.Right, y=10. If it also overflows on
          ' the right, layout stops and the remaining items stay hidden.
          y = content.Y
        Loop
      Next
    End Sub

    ''' <summary>
    ''' Calculates how many rows of items are present in this panel.
    ''' </summary>
    ''' <param name="height_override">Value to use in place of Region.Height</param>
    Public Function ItemRows(Optional ByVal height_override As Integer = -1) As Integer
      ' Example: height 100, vertical margin plus padding 8 and a bar of 16 leave 76; with items
      ' 24 high, Floor gives 3 rows.
      If m_items.Count < 1 Then Return 0
      If height_override <= 0 Then height_override = Me.Region.Height

      Dim aheight As Integer = height_override - (Margin.Vertical + Padding.Vertical + EH_RibbonPainter.PanelBarHeight)
      If aheight < Me.m_items(0).Region.Height Then Return 0

      Return CInt(Math.Floor(aheight / Me.m_items(0).Region.Height))
    End Function

    ''' <summary>
    ''' Calculates how many columns of items are present in this panel.
    ''' </summary>
    ''' <param name="width_override">Value to use in place of Region.Width</param>
    Public Function ItemColumns(Optional ByVal width_override As Integer = -1) As Integer
      ' Same calculation across the width, without the bar term; returns 0 when not even one
      ' column fits.
      If m_items.Count < 1 Then Return 0
      If width_override <= 0 Then width_override = Me.Region.Width

      Dim awidth As Integer = width_override - (Margin.Horizontal + Padding.Horizontal)
      If awidth < Me.m_items(0).Region.Width Then Return 0

      Return CInt(Math.Floor(awidth / Me.m_items(0).Region.Width))
    End Function

    ''' <summary>
    ''' Calculate the maximum width the panel can posses (for a given height).
    ''' </summary>
    ''' <param name="height_override">Value to use in place of the region's height.</param>
    ''' <remarks>All items are treated as having the same size.</remarks>
    Public Function MaximumWidth(Optional ByVal height_override As Integer = -1) As Integer
      ' A fixed 100 px is returned for an empty panel and whenever no row fits, so the tab never
      ' receives a zero width.
      If m_items.Count = 0 Then Return 100 'Let's not work with 0 width panels.
      If m_items.Count = 1 Then Return MinimumWidth()

      Dim sample As EH_RibbonItem = m_items(0)

      If height_override <= 0 Then height_override = Me.Region.Height

      'Height of all items.
      Dim aheight As Integer = height_override - (Margin.Vertical + Padding.Vertical + EH_RibbonPainter.PanelBarHeight)
      If aheight <= 0 Then Return 100 'Let's not work with 0 width panels.

      Dim rows As Integer = CInt(Math.Floor(aheight / sample.Region.Height))
      If rows = 0 Then Return 100 'Only values >= 1 are acceptable.

      ' Example: 7 items in 3 rows need Ceiling(7/3)=3 columns, so the width is three item widths
      ' plus horizontal margin and padding.
      Dim cols As Integer = CInt(Math.Ceiling(m_items.Count / rows))

      Return cols * sample.Region.Width + (Margin.Horizontal + Padding.Horizontal)
    End Function
    ''' <summary>
    ''' Room for 28 px of content plus margins; Shrink also steps down in 28 px units.
    ''' </summary>
    Public Function MinimumWidth() As Integer
      Return 28 + Me.m_margin.Horizontal + Me.m_padding.Horizontal
    End Function
    ''' <summary>
    ''' Returns False once the width is at or below the minimum, which lets the tab end its shrink
    ''' loop.
    ''' </summary>
    Public Function Shrink() As Boolean
      Dim minwidth As Integer = MinimumWidth()
      Dim width As Integer = Region.Width

      If width <= minwidth Then Return False

      ' Example: with a minimum of 40, widths go 100, 72, 44, 40, and the next call returns False.
      width = Math.Max(width - 28, minwidth)

      Region.Width = width
      Return True
    End Function

    ''' <summary>
    ''' Unlike ItemRows, CInt rounds to nearest, with halves going to even. Example: given 100 with
    ''' 24 px of margin, padding and bar and items 24 high, 76/24 rounds to 3, giving 72+24=96.
    ''' </summary>
    Public Function DesiredHeight(ByVal given_height As Integer) As Integer
      If m_items.Count = 0 Then Return given_height

      Dim fill_vert As Integer

      Dim full_hmargin As Integer = Margin.Vertical + Padding.Vertical + EH_RibbonPainter.PanelBarHeight
      given_height -= full_hmargin


      Dim nhigh As Integer = CInt(given_height / m_items(0).Region.Height)
      If nhigh = 0 Then
        ' A panel with room for no rows still gets a bar height plus 3 px.
        Return EH_RibbonPainter.PanelBarHeight + 3
      End If

      fill_vert = nhigh * m_items(0).Region.Height

      Return fill_vert + full_hmargin

    End Function

    Public Sub Sort()
      ' Relies on the default comparison of EH_RibbonItem.
      m_items.Sort()
    End Sub

    Public ReadOnly Property Items() As List(Of EH_RibbonItem)
      Get
        Return Me.m_items
      End Get
    End Property
#End Region

#Region " Methods: Interaction (IEH_RibbonInteractiveObject) "
    ''' <summary>
    ''' The first item that reports a tooltip ends the search.
    ''' </summary>
    Public Function DisplayTooltip(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As Boolean Implements IEH_RibbonInteractiveObject.DisplayTooltip

      'Hidden objects can not display tooltips.
      If Not Me.Visible Then Return False

      'Is this mouse coordinate within our boundaries?
      If Not Contains(e.Location) Then Return False

      'Ok, we have a chance to display a tooltip.
      For Each item As EH_RibbonItem In m_items
        If item.DisplayTooltip(sender, e) Then Return True
      Next
      Return False
    End Function

    Public Function MouseClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseClick
      ' Any result other than the two handled values lets the next item try.
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We aren't involved in this click...
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      ' -- We are, lets see which item has been clicked.
      For Each item As EH_RibbonItem In m_items
        Select Case item.MouseClick(sender, e)
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'Oops... Go No Further
      Return EH_RibbonMouseEvent.Ignored

    End Function

    Public Function MouseDoubleClick(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseDoubleClick
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We aren't involved in this doubleclick...
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      For Each item As EH_RibbonItem In m_items
        Select Case item.MouseDoubleClick(sender, e)
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'Oops.. No Further
      Return EH_RibbonMouseEvent.Ignored

    End Function

    Public Function MouseDown(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseDown
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' The bar lies inside ContentRegion, so it is tested first; a press there opens the dropdown
      ' and never reaches the items.
      If PanelBarRegion.Contains(e.Location) Then
        Me.DisplayDropdown()
        Return EH_RibbonMouseEvent.Handled_Redraw
      End If

      ' -- We aren't involved in this mouse down...
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      For Each item As EH_RibbonItem In m_items
        Select Case item.MouseDown(sender, e)
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'Nothing here, try somewhere else.
      Return EH_RibbonMouseEvent.Ignored

    End Function

    Public Function MouseMove(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseMove
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      ' -- We aren't involved in this mouse move...
      If Not Contains(e.Location) Then Return EH_RibbonMouseEvent.Ignored

      ' Never changed, so an unhandled move always returns Ignored.
      Dim rc As EH_RibbonMouseEvent = EH_RibbonMouseEvent.Ignored

      ' -- Let's see which item has been hovered from one of our children...
      For Each item As EH_RibbonItem In m_items
        Select Case item.MouseMove(sender, e)
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'Nope.. not here...
      Return rc

    End Function

    ''' <summary>
    ''' There is no Contains test here, so items receive mouse-up events even when the release
    ''' happens outside this panel.
    ''' </summary>
    Public Function MouseUp(ByVal sender As EH_RibbonControl, ByVal e As EH_RibbonMouseEventArgs) As EH_RibbonMouseEvent Implements IEH_RibbonInteractiveObject.MouseUp
      If Not Visible Then Return EH_RibbonMouseEvent.Ignored

      For Each item As EH_RibbonItem In m_items
        Select Case item.MouseUp(sender, e)
          Case EH_RibbonMouseEvent.Handled
            Return EH_RibbonMouseEvent.Handled
          Case EH_RibbonMouseEvent.Handled_Redraw
            Return EH_RibbonMouseEvent.Handled_Redraw
        End Select
      Next

      'Nope.. nothing.
      Return EH_RibbonMouseEvent.Ignored
    End Function

    ''' <summary>
    ''' Gathers each item's Proxy in list order and shows the form owned by the form that contains
    ''' the ribbon control; needs both owner levels to be set.
    ''' </summary>
    Public Sub DisplayDropdown()
      If Me.m_items.Count = 0 Then Exit Sub

      Dim Form As EH_RibbonPanel_Dropdown
      Dim Proxies As New List(Of Grasshopper.Kernel.EH_ObjectProxy)

      For Each Item As EH_RibbonItem In m_items
        Proxies.Add(Item.Proxy)
      Next

      Form = New EH_RibbonPanel_Dropdown()

      Form.Font = Owner.Owner.Font
      Form.SetOwner(Me)
      Form.PopulateContent(Proxies)
      ' The handler resets m_isdropdownvisible when the form closes.
      AddHandler Form.FormClosing, AddressOf DropDownClosing

      m_isdropdownvisible = True
      Form.Show(Me.Owner.Owner.FindForm)
    End Sub
    Private Sub DropDownClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
      m_isdropdownvisible = False
    End Sub
#End Region

#Region " Methods: Rendering "
    ''' <summary>
    ''' Creates a new 10 px font on each call, so the caller must dispose it, as RenderPanelBorder
    ''' does.
    ''' </summary>
    Public Function PanelBarFont() As Font
      Return New Font(Me.Owner.Owner.Font.FontFamily, 10, FontStyle.Regular, GraphicsUnit.Pixel)
    End Function
    ''' <summary>
    ''' Drawing order: inner outline, fill, outer outline, fold icon, then name, so the outer line
    ''' and the text lie over the fill.
    ''' </summary>
    Protected Sub RenderPanelBorder(ByVal g As Graphics, Optional ByVal sTag As String = Nothing)

      Dim content As Rectangle = ContentRegion

      Dim inner_outline As Drawing2D.GraphicsPath = EH_RibbonPainter.PanelInnerBorder(content)
      Dim outer_outline As Drawing2D.GraphicsPath = EH_RibbonPainter.PanelOuterBorder(content)
      Dim inner_outline_pen As New Pen(Color.FromArgb(150, SystemColors.Window))
      Dim outer_outline_pen As New Pen(Color.FromArgb(100, SystemColors.WindowText))

      Dim bbar As Rectangle = PanelBarRegion()
      Dim bpath As Drawing2D.GraphicsPath = EH_RibbonPainter.PanelBottomBar(Me.ContentRegion)
      Dim bbrush As New LinearGradientBrush(bbar, EH_GraphicsUtil.Colour_Scale(Me.Owner.Owner.BackColor, 0.2), EH_GraphicsUtil.Colour_Scale(Me.Owner.Owner.BackColor, 0.1), LinearGradientMode.Vertical)
      bbrush.WrapMode = WrapMode.TileFlipXY

      g.DrawPath(inner_outline_pen, inner_outline)

      'Fill outer lines so that only shadows are blocked.
      If content.Height >= 24 Then
        ' Panels with at least 24 px of content fill only the bottom bar path; shorter panels fill
        ' the whole outer outline.
        g.FillPath(bbrush, bpath)
      Else
        g.FillPath(bbrush, outer_outline)
      End If

      g.DrawPath(outer_outline_pen, outer_outline)


      inner_outline_pen.Dispose()
      outer_outline_pen.Dispose()
      inner_outline.Dispose()
      outer_outline.Dispose()
      bpath.Dispose()
      bbrush.Dispose()

      'Render the panel drop button
      Using fold_icon As Image = My.Resources.FoldOutIcon
        ' An 11 px icon sits at the right end of the bar, 2 px below its top.
        g.DrawImage(fold_icon, bbar.Right - 11, bbar.Y + 2, 11, 11)
      End Using


      ' -- Render Panel Name
      If Not String.IsNullOrEmpty(sTag) Then
        Dim font As Font = Me.PanelBarFont
        Dim brush As SolidBrush = New SolidBrush(SystemColors.Window)

        ' Lifted by 1 px and narrowed by 10 px, so the centred name keeps clear of the icon at the
        ' right end.
        bbar.Y -= 1
        bbar.Width -= 10

        g.DrawString(sTag, font, brush, bbar, EH_RibbonPainter.Format_Center)

        brush.Dispose()
        font.Dispose()
      End If

    End Sub

    Public Sub RenderPanel(ByVal g As Graphics)
      ' Hidden panels draw neither their frame nor their items.
      If Not Visible Then Exit Sub

      g.SmoothingMode = SmoothingMode.HighQuality
      g.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType

      RenderPanelBorder(g, Name)

      ' Items are drawn after the frame, so they appear on top of it.
      For Each item As EH_RibbonItem In m_items
        item.RenderItem(g)
      Next

    End Sub
#End Region

#Region " Methods: Sorting (IComparable) "
    ''' <summary>
    ''' Panels with a null or empty name compare equal to each other and sort before named panels.
    ''' </summary>
    Public Function CompareTo(ByVal other As EH_RibbonPanel) As Integer Implements System.IComparable(Of EH_RibbonPanel).CompareTo
      ' Example: an empty name against "Maths" gives -1, and two empty names give 0; two non-empty
      ' names use String.CompareTo.
      If String.IsNullOrEmpty(Me.m_name) Then Return If(String.IsNullOrEmpty(other.m_name), 0, -1)
      If String.IsNullOrEmpty(other.m_name) Then Return 1

      Return Me.m_name.CompareTo(other.m_name)
    End Function
#End Region

  End Class
End Namespace
