' A custom-painted menu entry that shows one RSS item. The constructor copies the item's date
' description, author and title into display fields. Background painting divides the client area
' into an icon column, two small-text rows for date and author, and a title area. OnPaint is left
' empty, so all drawing happens in OnPaintBackground. Mouse enter and leave force a repaint so the
' hover highlight follows the cursor, and a click opens the item's link when it is an absolute
' http or https address.
Namespace Grasshopper.GUI


  Public Class EH_RssMenuItem

    ''' <summary>
    ''' Kept so the click handler can read the item's Link later.
    ''' </summary>
    Protected m_item As RSS.EH_RSS_Item
    ''' <summary>
    ''' Chooses between the visited and unvisited icon in RenderIcon.
    ''' </summary>
    Protected m_visited As Boolean = False
    Protected m_time As String = "-"
    Protected m_text As String = "-"
    Protected m_auth As String = "-"

    Public Sub New(ByVal item As RSS.EH_RSS_Item, ByVal bVisited As Boolean)
      MyBase.New()
      InitializeComponent()

      m_item = item
      m_visited = bVisited

      m_time = item.DateDescription
      m_auth = item.Author
      m_text = item.Title

      ' Author is cut down to the text between the first "(" and the last ")", so "mail (Name)"
      ' becomes "Name"; without such a pair the whole string is kept.
      Dim f = m_auth.IndexOf("("c)
      Dim l = m_auth.LastIndexOf(")"c)
      ' Requiring l > f leaves strings like "a)b(" unchanged.
      If f >= 0 AndAlso l > f Then
        m_auth = m_auth.Substring(f + 1, l - f - 1)
      End If
    End Sub

    ''' <summary>
    ''' For a 300x40 client area: the icon gets x 0..24, the time gets x=24 with width 80 and height
    ''' 20 at the top, the author gets the same box at y=20, and the title gets x 104..300 at full
    ''' height.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
      Dim rc = Me.ClientRectangle
      Dim iconrec As Rectangle = rc
      iconrec.Width = 24
      Dim toprightrec As New Rectangle(iconrec.Right, rc.Top, 80, Convert.ToInt32(0.5 * rc.Height))
      Dim botrightrec As New Rectangle(toprightrec.X, toprightrec.Bottom, toprightrec.Width, toprightrec.Height)
      Dim textrec As New Rectangle(toprightrec.Right, rc.Top, rc.Right - toprightrec.Right, rc.Height)

      e.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType

      RenderBackground(e.Graphics, rc)
      RenderIcon(e.Graphics, iconrec)
      RenderSmallText(e.Graphics, toprightrec, m_time)
      RenderSmallText(e.Graphics, botrightrec, m_auth)
      RenderText(e.Graphics, textrec)
    End Sub

    ''' <summary>
    ''' Empty on purpose, so base painting cannot draw over what OnPaintBackground rendered.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    Protected Sub RenderBackground(ByVal g As Graphics, ByVal rec As Rectangle)
      ' Hover is decided at paint time from the cursor converted to client coordinates, which is
      ' why MouseEnter and MouseLeave call Refresh.
      If rec.Contains(PointToClient(Windows.Forms.Cursor.Position)) Then

        ' Shrinking by one pixel keeps DrawRectangle's right and bottom edges inside the client
        ' area, since it covers width+1 by height+1 pixels.
        rec.Width = rec.Width - 1
        rec.Height = rec.Height - 1

        g.FillRectangle(Brushes.Orange, rec)
        g.DrawRectangle(Pens.OrangeRed, rec)
      Else
        g.Clear(BackColor)
      End If
    End Sub
    Protected Sub RenderIcon(ByVal g As Graphics, ByVal rec As Rectangle)
      Dim icon As Image = Nothing
      If m_visited Then
        icon = My.Resources.Resources.Help_RSS_Visited
      Else
        icon = My.Resources.Resources.Help_RSS
      End If

      ' Centres a 20x20 icon in rec, e.g. x = 0.5*(0+24)-10 = 2.
      g.DrawImage(icon, Convert.ToInt32(0.5 * (rec.Left + rec.Right) - 10), Convert.ToInt32(0.5 * (rec.Top + rec.Bottom) - 10), 20, 20)
    End Sub
    Protected Sub RenderSmallText(ByVal g As Graphics, ByVal rec As Rectangle, ByVal text As String)
      ' Seven-point text in the control's font family at alpha 150 makes date and author dimmer
      ' than the title; these GDI objects are created per paint and disposed at the end.
      Dim sfont As New Font(Font.FontFamily, 7)
      Dim sbrush As New SolidBrush(Color.FromArgb(150, ForeColor))
      ' No wrapping plus ellipsis trimming keeps each field on one line and cuts overflow with
      ' "…".
      Dim fmt As New StringFormat(StringFormatFlags.NoWrap)
      fmt.Alignment = StringAlignment.Near
      fmt.LineAlignment = StringAlignment.Center
      fmt.Trimming = StringTrimming.EllipsisCharacter
      g.DrawString(text, sfont, sbrush, rec, fmt)
      sfont.Dispose()
      sbrush.Dispose()
      fmt.Dispose()
    End Sub
    Protected Sub RenderText(ByVal g As Graphics, ByVal rec As Rectangle)
      Dim sbrush As New SolidBrush(ForeColor)
      Dim fmt As New StringFormat(StringFormatFlags.NoWrap)
      fmt.Alignment = StringAlignment.Near
      fmt.LineAlignment = StringAlignment.Center
      fmt.Trimming = StringTrimming.EllipsisCharacter
      ' The title uses the control's own Font at full ForeColor opacity.
      g.DrawString(m_text, Font, sbrush, rec, fmt)
      sbrush.Dispose()
      fmt.Dispose()
    End Sub

    Private Sub EH_RssMenuItem_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
      Refresh()
    End Sub
    Private Sub EH_RssMenuItem_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
      Refresh()
    End Sub
    Private Sub EH_RssMenuItem_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick
      Try
        Dim link As Uri = Nothing
        ' Only absolute http or https links reach Process.Start; any exception while launching is
        ' swallowed.
        If Uri.TryCreate(m_item.Link, UriKind.Absolute, link) AndAlso (link.Scheme = Uri.UriSchemeHttp OrElse link.Scheme = Uri.UriSchemeHttps) Then
          Diagnostics.Process.Start(m_item.Link)
        End If
      Catch ex As Exception
      End Try
    End Sub

  End Class

End Namespace
