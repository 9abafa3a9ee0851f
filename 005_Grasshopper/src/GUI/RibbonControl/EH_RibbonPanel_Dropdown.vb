' A pop-up form that drops below a ribbon panel's bar and lists the panel's object proxies as icon
' labels arranged in columns. SetOwner must be called before the form loads, because Load sizes
' and places the form from the owner panel, and PopulateContent also reads the owner's content
' width. PopulateContent has to fill pnlContent before Load, so the sizing loop can see the
' labels. Each label highlights on hover and shows a tooltip; a click starts a canvas interaction
' for its proxy, and a drag of more than 5 pixels sends the proxy's Guid as text. The form closes
' when it loses focus or a label is released, and it frees its title bitmap on close.
Namespace Grasshopper.GUI.RibbonControl
Partial Public Class EH_RibbonPanel_Dropdown

#Region "Members"
    ''' <summary>
    ''' The panel this dropdown belongs to; every geometry and title calculation reads from it.
    ''' </summary>
    Private m_owner As EH_RibbonPanel

    ''' <summary>
    ''' Set by a label's MouseDown and cleared by its MouseUp; MouseMove can start a drag only while
    ''' it is set.
    ''' </summary>
    Protected m_AllowDrag As Boolean = False
    ''' <summary>
    ''' The press position, in the pressed label's client coordinates.
    ''' </summary>
    Protected m_MouseDown As Point = Point.Empty
#End Region

#Region "Load"
    Private Sub EH_RibbonPanelDropdown_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        pnlBar.Height = EH_RibbonPainter.PanelBarHeight

        Dim content_size As Size
        Dim active_reg As Rectangle = m_owner.ContentRegion
        ' The width starts at the owner panel's content width minus one, so the popup is never
        ' narrower than the panel, and then grows to the furthest label edge.
        content_size.Width = active_reg.Width - 1
        content_size.Height = 0

        For Each C As Control In pnlContent.Controls
            content_size.Width = Math.Max(content_size.Width, C.Right)
            content_size.Height = Math.Max(content_size.Height, C.Bottom)
        Next

        ' Adds the difference between the form and pnlContent's client area, which turns the
        ' content size into the outer form size.
        content_size.Width += Me.Width - pnlContent.ClientRectangle.Width
        content_size.Height += Me.Height - pnlContent.ClientRectangle.Height

        Dim popup_region As Rectangle = m_owner.PanelBarRegion()

        ' The popup's top-left corner sits 2 pixels below the bottom of the panel bar, converted
        ' from host-control coordinates to screen coordinates.
        Dim new_screen As New Size(0, popup_region.Height + 2)
        Dim popup_loc As Point = m_owner.Owner.Owner.PointToScreen(popup_region.Location + new_screen)

        Dim disp_region As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
        ' The right and bottom clamps run before the left and top ones, so a popup larger than the
        ' working area keeps its top-left edge on screen. For a working area from 0 to 1920 and a
        ' popup 400 wide, an X of 1700 becomes 1520.
        popup_loc.X = Math.Min(popup_loc.X, disp_region.Right - content_size.Width)
        popup_loc.Y = Math.Min(popup_loc.Y, disp_region.Bottom - content_size.Height)
        popup_loc.X = Math.Max(popup_loc.X, disp_region.Left)
        popup_loc.Y = Math.Max(popup_loc.Y, disp_region.Top)

        ' The size is capped to the working area only after the position is placed.
        content_size.Width = Math.Min(content_size.Width, disp_region.Width)
        content_size.Height = Math.Min(content_size.Height, disp_region.Height)

        Me.Width = content_size.Width
        Me.Height = content_size.Height

        Location = popup_loc

        ' Built after Location is set, because the title rectangle is mapped into pnlBar's client
        ' coordinates from the form's screen position.
        GenerateTitleImage()
    End Sub

    Private Sub EH_RibbonPanelDropdown_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Taking focus here is what lets LostFocus close the dropdown once focus moves elsewhere.
        Me.Select()
    End Sub

    Private Sub EH_RibbonPanelDropdown_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        FadeOut()
    End Sub

    Private Sub EH_RibbonPanelDropdown_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Detaches the bitmap that GenerateTitleImage assigned to the bar and then disposes it.
        Dim img As Image = pnlBar.BackgroundImage
        pnlBar.BackgroundImage = Nothing
        If img IsNot Nothing Then img.Dispose()
    End Sub

#End Region

#Region "Methods"
    Protected Sub FadeOut()
        ' Hides the form before closing it; focus loss, label release and a finished drag all exit
        ' this way.
        Me.Hide()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The panel bar region in screen coordinates, mapped from the host control.
    ''' </summary>
    Protected Function OwnerBarRegion_Screen() As Rectangle
        Dim loc As Rectangle = m_owner.PanelBarRegion()
        loc = m_owner.Owner.Owner.RectangleToScreen(loc)
        Return loc
    End Function

    ''' <summary>
    ''' The same region in pnlBar's client coordinates, so the title lines up with the bar the popup
    ''' drops from.
    ''' </summary>
    Protected Function OwnerBarRegion_Panel() As Rectangle
        Dim loc As Rectangle = OwnerBarRegion_Screen()
        loc = pnlBar.RectangleToClient(loc)
        Return loc
    End Function

    Protected Sub GenerateTitleImage()
        Dim title_rect As Rectangle = OwnerBarRegion_Panel()
        Dim title_font As Font = m_owner.PanelBarFont()
        Dim title_shape As Drawing2D.GraphicsPath = EH_RibbonPainter.DropDownBar(pnlBar.ClientRectangle)

        ' One colour, derived from the host's back colour, fills the bar shape and also drives the
        ' gradient laid over it.
        Dim side_col As Color = EH_GraphicsUtil.Colour_Scale(m_owner.Owner.Owner.BackColor, 0.1)
        Dim side_brush As New SolidBrush(side_col)

        Dim b As Bitmap = New Bitmap(pnlBar.Width, pnlBar.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(b)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
        g.Clear(Color.Transparent)

        g.FillPath(side_brush, title_shape)
        side_brush.Dispose()
        title_shape.Dispose()
        Dim sFormat As StringFormat = EH_RibbonPainter.Format_Center

        ' A Y scale of -1 mirrors the drawing vertically. txt_rect sits at y = -height, so after
        ' the flip it covers y from 0 to the title height. The fold-out icon takes the last 11
        ' pixels at the right end, and the text width is cut by 10 to stay clear of it.
        Dim vflip As New Drawing2D.Matrix()
        vflip.Scale(1.0F, -1.0F)
        Dim txt_rect As New Rectangle(New Point(0, -title_rect.Height), title_rect.Size)
        g.Transform = vflip
        g.DrawImage(My.Resources.FoldOutIcon, txt_rect.Right - 11, txt_rect.Y + 2, 11, 11)

        txt_rect.Width -= 10
        ' The title text is the owner panel's name, centred in what remains of the rectangle.
        g.DrawString(m_owner.Name, title_font, Brushes.White, txt_rect, sFormat)
        g.ResetTransform()

        ' The font from PanelBarFont is disposed here, after its only use.
        title_font.Dispose()
        vflip.Dispose()

        Dim grfm_rect As Rectangle = pnlBar.ClientRectangle
        ' The gradient is painted over the whole bar after the shape, icon and text, fading from
        ' the side colour at alpha 100 at the top to fully opaque at the bottom.
        Dim grfm_br As New Drawing2D.LinearGradientBrush(grfm_rect, Color.FromArgb(100, side_col), side_col, Drawing2D.LinearGradientMode.Vertical)
        g.FillRectangle(grfm_br, grfm_rect)
        grfm_br.Dispose()

        g.Dispose()

        pnlBar.BackgroundImage = b
        ' Centred rather than stretched, so the bitmap keeps the pixel layout it was drawn with.
        pnlBar.BackgroundImageLayout = ImageLayout.Center

    End Sub

    Public Sub SetOwner(ByVal nOwner As EH_RibbonPanel)
        m_owner = nOwner
    End Sub

#End Region

#Region "Populate Dropdown"
    ''' <summary>
    ''' Returns the widest rendered width among the labels, measured with the font server; an empty
    ''' list gives 0.
    ''' </summary>
    Protected Function MaxLabelWidth(ByVal names As List(Of String), ByVal Font As Font) As Single
        Dim maxsz As Single = 0.0F
        For Each nm As String In names
            Dim szf As SizeF = Kernel.EH_FontServer.MeasureString(nm, Font)
            maxsz = Math.Max(maxsz, szf.Width)
        Next

        Return maxsz
    End Function

    Public Sub PopulateContent(ByVal Objects As List(Of Kernel.EH_ObjectProxy))
        Dim obj_total As Integer = Objects.Count
        ' VB "/" divides as floating point. For 23 objects, maxsbcol = ceil(2.3) = 3, rows =
        ' floor(23 / 3) = 7 and odd_cols = ceil(23 / 8) = 3.
        Dim maxsbcol As Double = Math.Ceiling(CDbl(obj_total / 10))
        Dim rows As Integer = Convert.ToInt32(Math.Floor(CDbl(obj_total / maxsbcol)))
        Dim odd_cols As Integer = Convert.ToInt32(Math.Ceiling(CDbl(obj_total) / CDbl(rows + 1)))

        Dim index As Integer = -1
        Dim current_left As Integer = 0
        Dim current_top As Integer = 0

        ' The outer loop has no practical bound and ends only when the objects run out. Each
        ' column takes rows + 1 objects because the inner loop runs 0 To rows, so 23 objects fill
        ' columns of 8, 8 and 7.
        For subbar_col As Integer = 0 To Integer.MaxValue
            Dim labels As New List(Of String)
            Dim ids As New List(Of Integer)

            For i As Integer = 0 To rows
                index += 1
                ' Reaching the end leaves index equal to Objects.Count, which the check after the
                ' column uses to stop.
                If index = Objects.Count Then Exit For

                ' Twelve leading spaces push the text to the right of the left-aligned icon, and
                ' they also count toward the measured width.
                labels.Add((New String(" "c, 12)) & Objects(index).Name)
                ids.Add(index)
            Next

            ' Adds ten pixels of padding to the widest label.
            Dim sblabel_width As Single = MaxLabelWidth(labels, Font) + 10

            ' The column with index odd_cols - 1 is stretched to reach the right edge of the
            ' owner's content region, so with 23 objects the third column takes up any leftover
            ' width.
            If subbar_col = odd_cols - 1 Then sblabel_width = Math.Max(sblabel_width, m_owner.ContentRegion.Width - current_left)

            current_top = 0
            For i As Integer = 0 To labels.Count - 1
                Dim toolbaritem As New EH_Label()
                toolbaritem.Font = Font
                toolbaritem.AutoSize = False
                toolbaritem.AutoEllipsis = True
                If Objects(ids(i)).Icon IsNot Nothing Then
                    toolbaritem.Image = Objects(ids(i)).Icon
                Else
                    toolbaritem.Image = My.Resources.Default_24x24_WhiteIcon
                End If

                toolbaritem.ImageAlign = ContentAlignment.MiddleLeft
                toolbaritem.TextAlign = ContentAlignment.MiddleLeft
                toolbaritem.Text = labels(i)
                ' The proxy is kept in Tag, and every label handler reads it back from there.
                toolbaritem.Tag = Objects(ids(i))

                toolbaritem.Height = 26
                toolbaritem.Width = Convert.ToInt32(sblabel_width)
                toolbaritem.Left = current_left
                toolbaritem.Top = current_top
                current_top += toolbaritem.Height

                AddHandler toolbaritem.MouseDown, AddressOf Label_MouseDown
                AddHandler toolbaritem.MouseUp, AddressOf Label_MouseUp
                AddHandler toolbaritem.MouseClick, AddressOf Label_MouseClick
                AddHandler toolbaritem.MouseMove, AddressOf Label_MouseMove
                pnlContent.Controls.Add(toolbaritem)
            Next

            ' Leaves a one-pixel gap between columns.
            current_left += Convert.ToInt32(sblabel_width) + 1

            If index = Objects.Count Then
                Exit For
            End If
        Next
    End Sub

    Private Sub Label_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim label_s As Control = CType(sender, System.Windows.Forms.Control)
        Dim o As Kernel.EH_ObjectProxy = CType(label_s.Tag, Kernel.EH_ObjectProxy)
        Select Case e.Button
            Case MouseButtons.Left
                If m_AllowDrag Then
                    ' Compares a squared distance against 25, so a drag starts after 5 pixels,
                    ' half the ribbon item's threshold.
                    Dim distance As Double = Math.Pow(CDbl(m_MouseDown.X - e.X), 2) + Math.Pow(CDbl(m_MouseDown.Y - e.Y), 2)
                    If distance > 25 Then
                        Me.Hide()
                        ' The form is hidden during the blocking drag and closed once the drag
                        ' returns.
                        Me.DoDragDrop(String.Format("{0}", o.Guid), DragDropEffects.Copy)
                        Me.FadeOut()
                    End If
                End If

            Case MouseButtons.None
                Dim C As Control
                For Each C In pnlContent.Controls
                    If C Is sender Then
                        ' Me.Tag remembers the highlighted label, so repeated moves over it return
                        ' before any recolouring or tooltip work.
                        If C Is Me.Tag Then Return

                        ' The hovered label gets the highlight colour, and every other label
                        ' reverts to the system control colour.
                        C.BackColor = Color.FromArgb(170, 180, 200)
                        Me.Tag = C
                    Else
                        C.BackColor = System.Drawing.SystemColors.Control
                    End If
                Next

                Me.Refresh()

                FlyoutTooltip.ToolTipIcon = ToolTipIcon.None
                FlyoutTooltip.ToolTipTitle = o.Name
                FlyoutTooltip.SetToolTip(label_s, o.Description)
        End Select
    End Sub

    Private Sub Label_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        m_AllowDrag = True
        m_MouseDown = e.Location
    End Sub

    Private Sub Label_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Releasing a label ends any drag state and closes the dropdown.
        m_AllowDrag = False
        m_MouseDown = Point.Empty

        Dim label_s As Control = CType(sender, System.Windows.Forms.Control)
        Dim o As Kernel.EH_ObjectProxy = CType(label_s.Tag, Kernel.EH_ObjectProxy)

        FadeOut()
    End Sub

    Private Sub Label_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim canvas As Canvas.EH_Canvas = Plugin.EH_InstanceServer.ActiveCanvas
        If canvas Is Nothing Then Return

        Dim label_s As Control = CType(sender, System.Windows.Forms.Control)
        Dim o As Kernel.EH_ObjectProxy = CType(label_s.Tag, Kernel.EH_ObjectProxy)

        ' The same canvas hand-off as a ribbon item's click: an EH_DumpInteraction for the proxy's
        ' Guid, then focus to the canvas.
        Dim interact As New Canvas.Interaction.EH_DumpInteraction(canvas, o.Guid)
        canvas.ActiveInteraction = interact
        canvas.Select()
    End Sub

#End Region

End Class
End Namespace
