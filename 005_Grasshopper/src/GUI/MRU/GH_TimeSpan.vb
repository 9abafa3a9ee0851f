' Models one labelled date range of the timeline together with the file entries whose dates fall
' inside it. The owner calls Layout with a running y, which stacks the entries and sets the span
' height; LayoutWidth later adjusts only the widths when the control is resized. Painting draws
' the background, the vertical label column and then each entry, all shifted by the owner's scroll
' offset.
Imports System.Drawing.Drawing2D
Imports Rhino.UI
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.MRU
  Public Class GH_TimeSpan
    Public Sub New(owner As GH_TimeLine)
      If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
      m_owner = owner
    End Sub

#Region " Private members "
    ''' <summary>
    ''' Width of the time column.
    ''' </summary>
    Public Shared ReadOnly TextColumnWidth As Integer = Global_Proc.UiAdjust(16)

    Private m_start As Date

#Region " Properties "
    ''' <summary>
    ''' Gets or sets the start of the time block.
    ''' </summary>
    Public Property SpanStart As Date
      Get
        Return m_start
      End Get
      Set(value As Date)
        m_start = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the end of the time block.
    ''' </summary>
    Public Property SpanEnd As Date
      Get
        Return m_end
      End Get
      Set(value As Date)
        m_end = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the display text for this timeline.
    ''' </summary>
    Public Property SpanText As String
      Get
        Return m_text
      End Get
      Set(value As String)
        m_text = value
      End Set
    End Property

    ''' <summary>
    ''' Gets the on-screen rectangle for this time span.
    ''' </summary>
    Public Property Bounds As Rectangle
      Get
        Return m_bounds
      End Get
      Set(value As Rectangle)
        m_bounds = value
      End Set
    End Property

    ''' <summary>
    ''' Gets all entries for this timespan.
    ''' </summary>
    Public ReadOnly Property Entries As List(Of GH_FileEntry)
      Get
        Return m_entries
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Determines if a file date is contained within the bounds of this <see cref="GH_TimeSpan"/>.
    ''' </summary>
    ''' <param name="d">The date to test.</param>
    ''' <returns>True if the date is contained inclusively, False otherwise.</returns>
    Public Function ContainsDate(d As Date) As Boolean
      ' Both ends are inclusive, so a date exactly on a shared boundary matches two spans, and the
      ' timeline keeps the first match. For example, a file saved at midnight today lands in
      ' "Today" rather than in the previous day.
      If d < SpanStart Then Return False
      If d > SpanEnd Then Return False
      Return True
    End Function

    ''' <summary>
    ''' Determines the total required Height of this <see cref="GH_TimeSpan"/>.
    ''' </summary>
    Public Sub Layout(y As Integer, width As Integer)
      ' The label runs vertically, so its string width sets the minimum height. With a 60-pixel
      ' label and three 40-pixel entries, the height is max(70, 120) = 120, while an empty span is
      ' just the label plus 10.
      Dim height As Integer = GH_FontServer.StringWidth(SpanText, SystemFonts.DefaultFont) + Global_Proc.UiAdjust(10)
      height = Math.Max(height, Entries.Count * GH_FileEntry.EntryHeight)

      m_bounds = New Rectangle(0, y, width, height)

      For i As Integer = 0 To m_entries.Count - 1
        ' Entries start right of the label column. At scale 1, a width of 300 gives entries at x
        ' 16 with width 284.
        m_entries(i).Bounds = New Rectangle(TextColumnWidth, y, width - (GH_TimeLine.ScrollWidth + Global_Proc.UiAdjust(4)), GH_FileEntry.EntryHeight)
        y += GH_FileEntry.EntryHeight
      Next
    End Sub

    Public Sub LayoutWidth(width As Integer)
      ' Skips the work when the width is unchanged; otherwise only the widths change and the
      ' heights from Layout are kept.
      If Bounds.Width = width Then Return

      m_bounds.Width = width
      For Each entry In Entries
        entry.LayoutWidth(width - (GH_TimeLine.ScrollWidth + Global_Proc.UiAdjust(4)))
      Next
    End Sub

    Public Sub PaintSpan(graphics As Graphics)
      PaintSpanBackground(graphics)
      PaintSpanText(graphics)

      For Each entry In Entries
        entry.PaintEntry(graphics)
      Next
    End Sub

    Private Sub PaintSpanBackground(graphics As Graphics)
      Dim region As Rectangle = Bounds

      region.Y -= m_owner.Offset

#Region " Brush_0 | fill "
      Using brush_0 As SolidBrush = New SolidBrush(m_owner.BackColor)
        graphics.FillRectangle(brush_0, region)
      End Using
#End Region

      ' Empty spans get a barely visible diagonal hatch to the right of the label column, which
      ' marks them as holding no files.
      If Entries.Count = 0 Then
        Dim barber_region As Rectangle = region
        barber_region.X += TextColumnWidth
        barber_region.Width -= TextColumnWidth
        Using barber_brush As HatchBrush = New HatchBrush(HatchStyle.DarkUpwardDiagonal, Color.FromArgb(10, m_owner.ForeColor), Color.FromArgb(0, m_owner.ForeColor))
          graphics.FillRectangle(barber_brush, barber_region)
        End Using
      End If

      Dim time_region As Rectangle = region
      time_region.Width = TextColumnWidth
      ' Casts a soft shadow from the column edge over three column widths, followed by a solid
      ' separator line.
      GH_GraphicsUtil.ShadowVertical(graphics, time_region.Right, time_region.Top, time_region.Bottom, 3 * TextColumnWidth, True, Color.FromArgb(30, m_owner.ForeColor))

      Using line_0 As Pen = New Pen(m_owner.ForeColor)
        graphics.DrawLine(line_0, time_region.Right, time_region.Top, time_region.Right, time_region.Bottom)
      End Using

      Using bottom_line As Pen = New Pen(Color.FromArgb(60, m_owner.ForeColor))
        bottom_line.DashPattern = New Single() {2.0F, 2.0F}
        ' A dashed 2-on, 2-off line at the bottom marks the boundary with the next span.
        graphics.DrawLine(bottom_line, region.Left + TextColumnWidth, region.Bottom - 1, region.Right, region.Bottom - 1)
      End Using
    End Sub

    Private Sub PaintSpanText(graphics As Graphics)
      If String.IsNullOrEmpty(m_text) Then Return

      Dim region As Rectangle = Bounds
      region.Y -= m_owner.Offset
      ' Clipping to the client area keeps the vertical label centred in the visible part of a span
      ' that is partly scrolled off. Fewer than 10 visible pixels leave no room, so no label is
      ' drawn.
      region = Rectangle.Intersect(region, m_owner.ClientRectangle)
      If region.Height < 10 Then Return
      region.Width = TextColumnWidth
      graphics.SmoothingMode = SmoothingMode.HighQuality

      Using text_format As StringFormat = New StringFormat
        text_format.FormatFlags = StringFormatFlags.NoWrap
        text_format.Alignment = StringAlignment.Center
        text_format.LineAlignment = StringAlignment.Center
        text_format.Trimming = StringTrimming.EllipsisCharacter

        ' Italic and two points larger than the owner's font, scaled, and blended toward the
        ' background so the label stays subdued.
        Using text_font As Font = GH_FontServer.NewFont(m_owner.Font.FontFamily, Global_Proc.UiAdjust(m_owner.Font.Size + 2.0F), FontStyle.Italic)
          Dim text_color As Color = GH_GraphicsUtil.BlendColour(m_owner.BackColor, Color.FromArgb(100, m_owner.ForeColor))
          GH_GraphicsUtil.RenderVerticalString(graphics, m_text, text_font, text_color, region, text_format)
        End Using
      End Using
    End Sub

    Private m_end As Date
    Private m_text As String
    Private m_owner As GH_TimeLine
    Private m_bounds As Rectangle
    ''' <summary>
    ''' Created with the span, so Entries is never null even before any file is added.
    ''' </summary>
    Private m_entries As List(Of GH_FileEntry) = New List(Of GH_FileEntry)
#End Region
  End Class
End Namespace
