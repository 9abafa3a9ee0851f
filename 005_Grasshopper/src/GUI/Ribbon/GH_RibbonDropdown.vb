' A popup form that lists a ribbon panel's object proxies in a grid below the panel's bar, and
' lets the user place them on the canvas. SetOwner must run before PopulateContent and before the
' form loads, because both read m_owner. PopulateContent drops hidden proxies, sorts the rest and
' splits them into exposure sections of labels. The Load handler then sizes the form around those
' labels, keeps it inside the screen and draws a title strip. Each label carries its proxy in Tag,
' which the hover, tooltip, drag and click handlers read back.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction

Namespace Grasshopper.GUI.Ribbon
Public Class GH_RibbonDropdown

    ''' <summary>
    ''' Orders proxies by their Exposure value first, and by GH_Layout.StringSort of their names
    ''' only when the exposures are equal.
    ''' </summary>
    Private Class ProxyComparer
        Implements IComparer(Of IGH_ObjectProxy)

        Public Function Compare(ByVal x As IGH_ObjectProxy, ByVal y As IGH_ObjectProxy) As Integer Implements System.Collections.Generic.IComparer(Of IGH_ObjectProxy).Compare
            Dim exposurecomparison As Integer
            exposurecomparison = x.Exposure.CompareTo(y.Exposure)

            If exposurecomparison <> 0 Then
                Compare = exposurecomparison
                Exit Function
            End If

            Compare = GH_Layout.StringSort(x.Desc.Name, y.Desc.Name)
        End Function
    End Class

    ''' <summary>
    ''' The panel this dropdown belongs to, assigned by SetOwner. It supplies the minimum content
    ''' width, the bar position, the font and the title text.
    ''' </summary>
    Private m_owner As GH_RibbonPanel
    ''' <summary>
    ''' When True, losing focus hides and closes the form.
    ''' </summary>
    Private m_auto_close As Boolean = True
    ''' <summary>
    ''' Set on a label's MouseDown and cleared on its MouseUp, so a left-button move only starts a
    ''' drag after a press on a label.
    ''' </summary>
    Private m_allow_drag As Boolean = False
    ''' <summary>
    ''' Press position in the pressed label's coordinates, which is the same space as the MouseMove
    ''' arguments used for the drag threshold.
    ''' </summary>
    Private m_mouse_down As Point = Point.Empty

    ''' <summary>
    ''' Layout must already be populated here, because the size is taken from the farthest right and
    ''' bottom edges of pnlContent's children.
    ''' </summary>
    Private Sub GH_RibbonPanelDropdown_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        pnlBar.Height = GH_RibbonPainter.PanelBarHeight

        ' Starts at the owner's content width minus one, so the dropdown is never narrower than
        ' the panel it drops from.
        Dim maxx As Integer = m_owner.ContentRegion.Width - 1
        Dim maxy As Integer = 0
        For Each c As Control In pnlContent.Controls
            maxx = Math.Max(maxx, c.Right)
            maxy = Math.Max(maxy, c.Bottom)
        Next

        ' Adds the difference between the form size and the content client area, so borders and
        ' the title bar fit around the content.
        maxx += (Me.Width - pnlContent.ClientRectangle.Width)
        maxy += (Me.Height - pnlContent.ClientRectangle.Height)

        Dim owner_bar_region As Rectangle = m_owner.PanelBarRegion()
        ' The owner's bar region is given in the client space of m_owner.Owner.Owner, so that
        ' control converts it to screen coordinates. The form opens 2 pixels below the bar.
        Dim location As Point = m_owner.Owner.Owner.PointToScreen(owner_bar_region.Location + New Size(0, owner_bar_region.Height + 2))

        Dim screen_bounds As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
        ' Shifts the form left and up until its far edges fit the working area. For example, X
        ' 1800 with width 300 on a 1920-wide screen becomes 1620.
        location.X = Math.Min(location.X, screen_bounds.Right - maxx)
        location.Y = Math.Min(location.Y, screen_bounds.Bottom - maxy)

        ' Runs after the Min step, so when the form is larger than the screen its top-left corner
        ' stays visible.
        location.X = Math.Max(location.X, screen_bounds.Left)
        location.Y = Math.Max(location.Y, screen_bounds.Top)

        ' Content larger than the working area is clipped to the screen size.
        maxx = Math.Min(maxx, screen_bounds.Width)
        maxy = Math.Min(maxy, screen_bounds.Height)

        Me.Width = maxx
        Me.Height = maxy
        Me.Location = location

        Me.GenerateTitleImage()
    End Sub
    ''' <summary>
    ''' ShowWithoutActivation returns True, so showing the form doesn't activate it. Selecting it
    ''' here gives it focus, which lets LostFocus close it later.
    ''' </summary>
    Private Sub GH_RibbonPanelDropdown_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        MyBase.Select()
    End Sub
    Private Sub GH_RibbonPanelDropdown_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        If Me.AutoClose Then
            FadeOut()
        End If
    End Sub
    ''' <summary>
    ''' Detaches the generated title bitmap before disposing it, so the panel never paints a
    ''' disposed image.
    ''' </summary>
    Private Sub GH_RibbonPanelDropdown_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Dim img As Image = pnlBar.BackgroundImage
        pnlBar.BackgroundImage = Nothing
        If img IsNot Nothing Then img.Dispose()
    End Sub
    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Hides and then closes at once, with no animation.
    ''' </summary>
    Protected Sub FadeOut()
        Me.Hide()
        Me.Close()
    End Sub
    Private Function OwnerBarRegion_Screen() As Rectangle
        OwnerBarRegion_Screen = m_owner.PanelBarRegion
        OwnerBarRegion_Screen = m_owner.Owner.Owner.RectangleToScreen(OwnerBarRegion_Screen)
    End Function
    ''' <summary>
    ''' Converts the owner's bar rectangle from screen space into pnlBar client space.
    ''' </summary>
    Private Function OwnerBarRegion_Panel() As Rectangle
        OwnerBarRegion_Panel = OwnerBarRegion_Screen()
        OwnerBarRegion_Panel = pnlBar.RectangleToClient(OwnerBarRegion_Panel)
    End Function

    ''' <summary>
    ''' Fills the bar shape and draws the drop-down icon and the owner's name mirrored top to
    ''' bottom. A vertical gradient of the fill colour is then laid over the whole bar.
    ''' </summary>
    Private Sub GenerateTitleImage()
        Dim bar_region As Rectangle = OwnerBarRegion_Panel()
        Dim font As Font = m_owner.RibbonFont()
        Dim path As System.Drawing.Drawing2D.GraphicsPath = GH_RibbonPainter.DropDownBar(pnlBar.ClientRectangle)

        Dim c1 As Color = GH_GraphicsUtil.ScaleColour(m_owner.Owner.Owner.BackColor, 0.1)
        Dim b1 As New SolidBrush(c1)

        Dim bmp As New Bitmap(pnlBar.Width, pnlBar.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        g.Clear(Color.Transparent)
        g.FillPath(b1, path)
        b1.Dispose()
        path.Dispose()

        Dim center_format As StringFormat = GH_TextRenderingConstants.CenterCenter

        ' Scaling Y by -1 flips the drawing. The bound from y = -height to 0 therefore lands in
        ' the top bar_region.Height pixels, upside down.
        Dim m As New Drawing2D.Matrix
        m.Scale(1.0F, -1.0F)
        g.Transform = m

        ' Only the size of bar_region is used. Its position is replaced by this flipped origin.
        Dim origin As New Point(0, -(bar_region.Height))
        Dim bound As New Rectangle(origin, bar_region.Size)
        Dim icon As Bitmap = My.Resources.Res_GUI.DropDown_11x11
        g.DrawImage(icon, bound.Right - 11, bound.Y + 2, 11, 11)
        icon.Dispose()

        ' Keeps the centred name clear of the 11-pixel icon at the right end.
        bound.Width -= 10
        g.DrawString(m_owner.Name, font, Brushes.White, bound, center_format)
        g.ResetTransform()
        font.Dispose()
        m.Dispose()

        ' Runs from colour c1 at alpha 100 at the top to opaque c1 at the bottom, so the mirrored
        ' text fades out towards the lower edge.
        Dim gb As New Drawing2D.LinearGradientBrush(pnlBar.ClientRectangle, Color.FromArgb(100, c1), c1, Drawing2D.LinearGradientMode.Vertical)
        g.FillRectangle(gb, pnlBar.ClientRectangle)
        gb.Dispose()
        g.Dispose()

        Me.pnlBar.BackgroundImage = bmp
        Me.pnlBar.BackgroundImageLayout = ImageLayout.Center
    End Sub

    Public Sub SetOwner(ByVal owner As GH_RibbonPanel)
        m_owner = owner
    End Sub

    Public Property AutoClose() As Boolean
        Get
            Return m_auto_close
        End Get
        Set(ByVal value As Boolean)
            m_auto_close = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the widest measured width among the names, or 0 for an empty list.
    ''' </summary>
    Private Function MaxLabelWidth(ByVal names As List(Of String), ByVal Font As Font) As Single
        Dim size As Single = 0

        For Each s As String In names
            Dim w As SizeF = GH_FontServer.MeasureString(s, Font)
            size = Math.Max(size, w.Width)
        Next

        Return size
    End Function

    Public Sub PopulateContent(ByVal proxies As List(Of IGH_ObjectProxy))

        Dim visible_proxies As New List(Of IGH_ObjectProxy)(proxies.Count)
        For Each obj As IGH_ObjectProxy In proxies
            If (obj.Exposure <> GH_Exposure.hidden) Then visible_proxies.Add(obj)
        Next

        'Sort them.
        visible_proxies.Sort(New ProxyComparer)

        'nESTED list
        Dim tcols As Integer = CInt(Math.Ceiling(visible_proxies.Count / 15.0))
        ' For up to 15 visible items, tcols is 1 and cols comes out as 1. From 16 items on, cols is
        ' 2 after the cap. For example, 20 items give tcols 2, rows 10 and cols 2. At least one
        ' visible proxy is needed here, because tcols is a divisor.
        Dim rows As Integer = CInt(Math.Floor(visible_proxies.Count / tcols))
        Dim cols As Integer = CInt(Math.Ceiling(visible_proxies.Count / rows))
        If cols > 2 Then cols = 2

        ' Column width is the widest name, plus icon room and padding.
        Dim column_width As Integer = Me.ColumnWidth(visible_proxies)
        ' Content is at least as wide as the owner's content region minus one.
        Dim content_width As Integer = Math.Max(column_width * cols, m_owner.ContentRegion.Width - 1)

        ' Splits the final width evenly over the columns, rounding up. For example, a column width
        ' of 150, 2 columns and an owner width of 401 give content_width 400 and column_width 200.
        column_width = CInt(Math.Ceiling(content_width / cols))
        Dim population As List(Of List(Of IGH_ObjectProxy)) = CreatePopulation(visible_proxies)

        Dim cx As Integer, cy As Integer, cc As Integer
        cx = 0 : cy = 0 : cc = 0
        ' Each exposure section starts on a new row. A separator goes before a section whenever
        ' pnlContent already holds any control.
        For Each group As List(Of IGH_ObjectProxy) In population
            cx = 0 : cc = 1
            If pnlContent.Controls.Count > 0 Then
                Dim sep As Control = CreateSeparator()
                sep.Left = 0
                sep.Width = content_width
                sep.Top = cy
                pnlContent.Controls.Add(sep)
                cy += sep.Height
            End If

            For i As Integer = 0 To group.Count - 1
                Dim l As GH_Label = CreateLabel(group(i), column_width)
                l.Left = cx : l.Top = cy
                pnlContent.Controls.Add(l)
                ' A row ends when it holds cols labels or the section runs out. With cols 2, a
                ' section of 3 fills rows with items 0 and 1, then item 2 alone.
                If (cc >= cols OrElse i = group.Count - 1) Then
                    cy += l.Height
                    cx = 0 : cc = 1
                Else
                    cx += l.Width
                    cc += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Measures each non-hidden name with 12 leading spaces, which leave room for the icon. Each
    ''' width is rounded up with Size.Ceiling, UiAdjust(10) padding is added, and the largest result
    ''' is kept.
    ''' </summary>
    Private Function ColumnWidth(ByVal objs As IEnumerable(Of IGH_ObjectProxy)) As Integer
        ColumnWidth = 0
        For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure <> GH_Exposure.hidden) Then
                Dim size As Size = Size.Ceiling(GH_FontServer.MeasureString(New String(" "c, 12) + obj.Desc.Name, Me.Font))    '12 spaces
                ColumnWidth = Math.Max(ColumnWidth, size.Width + Global_Proc.UiAdjust(10))
            End If
        Next
    End Function

    ''' <summary>
    ''' The label keeps a fixed size for the grid, so AutoSize is off. The proxy goes in Tag, and a
    ''' stock icon is used when the proxy has none.
    ''' </summary>
    Private Function CreateLabel(ByVal proxy As IGH_ObjectProxy, ByVal width As Integer) As GH_Label
        Dim l As New GH_Label
        l.Font = Me.Font
        l.AutoSize = False

        If proxy.Icon IsNot Nothing Then
            l.Image = proxy.Icon
        Else
            l.Image = My.Resources.Res_ObjectIcons.Obj_Unknown_24x24
        End If

        l.Dock = DockStyle.None
        l.ImageAlign = ContentAlignment.MiddleLeft
        l.TextAlign = ContentAlignment.MiddleLeft
        ' Two leading spaces separate the name from the image at the left edge.
        l.Text = New String(" "c, 2) + proxy.Desc.Name
        l.Tag = proxy
        l.Height = Global_Proc.UiAdjust(26)
        l.Width = width
        l.BackColor = Color.Transparent

        AddHandler l.MouseEnter, AddressOf Label_Enter
        AddHandler l.MouseLeave, AddressOf Label_Leave
        AddHandler l.MouseDown, AddressOf Label_MouseDown
        AddHandler l.MouseUp, AddressOf Label_MouseUp
        AddHandler l.MouseClick, AddressOf Label_MouseClick
        AddHandler l.MouseMove, AddressOf Label_MouseMove

        Return l
    End Function
    Private Function CreateSeparator() As Control
        ' Its height is added to the running row position in PopulateContent.
        Return New GH_HorizontalSeparator With {.BackColor = Me.BackColor, .Dock = DockStyle.None, .Height = Global_Proc.UiAdjust(10)}
    End Function

    ''' <summary>
    ''' Buckets proxies by exact Exposure equality: one level, alone or combined with the dropdown
    ''' flag. A plain dropdown with no level goes with septenary. Any other combination matches no
    ''' bucket and gets no label.
    ''' </summary>
    Private Function CreatePopulation(ByVal objs As List(Of IGH_ObjectProxy)) As List(Of List(Of IGH_ObjectProxy))

        Dim v1 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.primary OrElse obj.Exposure = (GH_Exposure.primary Or GH_Exposure.dropdown)) Then v1.Add(obj)
        Next

        Dim v2 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.secondary OrElse obj.Exposure = (GH_Exposure.secondary Or GH_Exposure.dropdown)) Then v2.Add(obj)
        Next

        Dim v3 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.tertiary OrElse obj.Exposure = (GH_Exposure.tertiary Or GH_Exposure.dropdown)) Then v3.Add(obj)
        Next

        Dim v4 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.quarternary OrElse obj.Exposure = (GH_Exposure.quarternary Or GH_Exposure.dropdown)) Then v4.Add(obj)
        Next

        Dim v5 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.quinary OrElse obj.Exposure = (GH_Exposure.quinary Or GH_Exposure.dropdown)) Then v5.Add(obj)
        Next

        Dim v6 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.senary OrElse obj.Exposure = (GH_Exposure.senary Or GH_Exposure.dropdown)) Then v6.Add(obj)
        Next

        Dim v7 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.septenary OrElse obj.Exposure = (GH_Exposure.septenary Or GH_Exposure.dropdown) OrElse obj.Exposure = GH_Exposure.dropdown) Then v7.Add(obj)
        Next

        Dim v8 As New List(Of IGH_ObjectProxy) : For Each obj As IGH_ObjectProxy In objs
            If (obj.Exposure = GH_Exposure.octonary OrElse obj.Exposure = (GH_Exposure.octonary Or GH_Exposure.dropdown)) Then v8.Add(obj)
        Next

        ' Buckets keep the sorted order and are added primary to octonary. Empty buckets are
        ' skipped, so no empty section or stray separator appears.
        Dim population As New List(Of List(Of IGH_ObjectProxy))
        If v1.Count > 0 Then population.Add(v1)
        If v2.Count > 0 Then population.Add(v2)
        If v3.Count > 0 Then population.Add(v3)
        If v4.Count > 0 Then population.Add(v4)
        If v5.Count > 0 Then population.Add(v5)
        If v6.Count > 0 Then population.Add(v6)
        If v7.Count > 0 Then population.Add(v7)
        If v8.Count > 0 Then population.Add(v8)

        Return population
    End Function

    ''' <summary>
    ''' Finds the label whose proxy Guid equals id and returns the square icon area at its left,
    ''' shrunk by 1 pixel per side, in form client coordinates. For example, bounds (200,36,200,26)
    ''' become (201,37,24,24). Returns False without touching rectangle when no label matches.
    ''' </summary>
    Public Function FindIconRectangle(ByVal id As System.Guid, ByRef rectangle As Rectangle) As Boolean
        For Each c As Control In pnlContent.Controls
            Dim l As GH_Label = TryCast(c, GH_Label)
            If (l IsNot Nothing) Then
                Dim p As IGH_ObjectProxy = TryCast(l.Tag, IGH_ObjectProxy)
                If (p IsNot Nothing) Then
                    If (p.Guid = id) Then
                        rectangle = l.Bounds
                        rectangle.Width = rectangle.Height
                        rectangle.Inflate(-1, -1)

                        rectangle = pnlContent.RectangleToScreen(rectangle)
                        rectangle = Me.RectangleToClient(rectangle)
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    Private Sub Label_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim l As Control = DirectCast(sender, Control)
        ' Refresh repaints the highlight at once instead of waiting for the next paint cycle.
        l.BackColor = GH_GraphicsUtil.BlendColour(Me.BackColor, EtoExtensions.ToSD(Rhino.UI.ThemeSettings.Frame.Highlight), 0.4)
        l.ForeColor = EtoExtensions.ToSD(Rhino.UI.ThemeSettings.Frame.Text.Highlight)
        l.Refresh()
    End Sub
    Private Sub Label_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim l As Control = DirectCast(sender, Control)
        l.BackColor = Color.Transparent
        l.ForeColor = Me.ForeColor
        l.Refresh()
    End Sub
    Private Sub Label_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim l As Control = DirectCast(sender, Control)
        Dim p As IGH_ObjectProxy = DirectCast(l.Tag, IGH_ObjectProxy)

        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If (Not m_allow_drag) Then Return

                ' Squared distance from the press point. A drag needs more than 5 pixels: an
                ' offset of (3,4) gives 25 and is ignored, while (4,4) gives 32 and starts a drag.
                Dim delta As Double = Math.Pow(m_mouse_down.X - e.X, 2) + Math.Pow(m_mouse_down.Y - e.Y, 2)
                If (delta <= 25) Then Return 'Mouse didn't travel far enough.

                ' The form is hidden before the drag so it doesn't cover drop targets. The drag
                ' data is the proxy Guid as text, and the form closes after DoDragDrop returns.
                Me.Hide()
                DoDragDrop(String.Format("{0}", p.Guid), DragDropEffects.Copy)
                Me.FadeOut()
            Case Windows.Forms.MouseButtons.None
                ' Resets the tooltip only when the hovered proxy changes, not on every move.
                If (FlyoutTooltip.ToolTipTitle <> p.Desc.Name) Then
                    FlyoutTooltip.ToolTipIcon = ToolTipIcon.None
                    FlyoutTooltip.ToolTipTitle = p.Desc.Name
                    FlyoutTooltip.SetToolTip(l, p.Desc.Description)
                End If
        End Select
    End Sub
    Private Sub Label_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        m_allow_drag = True
        m_mouse_down = e.Location
    End Sub
    ''' <summary>
    ''' Any button release on a label closes the dropdown. WinForms raises MouseClick before
    ''' MouseUp, so the click handler still runs first.
    ''' </summary>
    Private Sub Label_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        m_allow_drag = False
        m_mouse_down = Point.Empty
        Me.FadeOut()
    End Sub
    ''' <summary>
    ''' Nothing happens without an active canvas. With no interaction running, a new dump
    ''' interaction is started for this proxy. An aggregating dump interaction collects the proxy
    ''' instead. Any other active interaction is replaced by a new dump interaction.
    ''' </summary>
    Private Sub Label_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim canvas As GH_Canvas = Instances.ActiveCanvas
        If canvas Is Nothing Then Return

        Dim l As Control = DirectCast(sender, Control)
        Dim p As IGH_ObjectProxy = DirectCast(l.Tag, IGH_ObjectProxy)
        Dim interaction As GH_DumpInteraction = Nothing

        If canvas.ActiveInteraction Is Nothing Then
            interaction = New GH_DumpInteraction(canvas, p.Guid)
            canvas.ActiveInteraction = interaction
            canvas.Select()
            Return
        End If

        interaction = TryCast(canvas.ActiveInteraction, GH_DumpInteraction)
        If (interaction IsNot Nothing) AndAlso (interaction.IsAggregating) Then
            interaction.AppendProxy(p)
            Return
        End If

        interaction = New GH_DumpInteraction(canvas, p.Guid)
        canvas.ActiveInteraction = interaction
        canvas.Select()
    End Sub
End Class
End Namespace
