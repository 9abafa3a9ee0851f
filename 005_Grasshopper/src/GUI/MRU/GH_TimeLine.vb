Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports System.ComponentModel

Namespace Grasshopper.GUI.MRU
  ''' <summary>
  ''' Scrolling list of recent files, grouped into time spans stacked top to bottom. Spans and
  ''' entries keep their bounds in content coordinates, and the scroll offset is subtracted only
  ''' when painting and hit-testing.
  ''' </summary>
  Public Class GH_TimeLine
    Inherits GH_DoubleBufferedPanel

#Region " Private Members "
    ''' <summary>
    ''' Width of the vertical scroll bar.
    ''' </summary>
    Public Shared ReadOnly ScrollWidth As Integer = Global_Proc.UiAdjust(12)

    ''' <summary>
    ''' Vertical scrollbar.
    ''' </summary>
    Private ReadOnly m_scroll As GH_ScrollBarVerticalBase = New GH_ScrollBarVerticalBase

    ''' <summary>
    ''' List of time spans to display.
    ''' </summary>
    Private ReadOnly m_spans As List(Of GH_TimeSpan) = New List(Of GH_TimeSpan)

    ''' <summary>
    ''' Active file entry (i.e. mouse is hovering over).
    ''' </summary>
    Private m_activeEntry As GH_FileEntry

    ''' <summary>
    ''' Controls tooltip display.
    ''' </summary>
    Private m_tooltip As GH_TooltipComponent

    ''' <summary>
    ''' Is the mouse dragging?
    ''' </summary>
    Private m_scrollDrag As Boolean = False

#End Region

    Public Sub New()
      MyBase.New
    End Sub

#Region " Events "
    ''' <summary>
    ''' Signature of the <see cref="FileSelected"/> event.
    ''' </summary>
    ''' <param name="sender">Event source.</param>
    ''' <param name="path">Path of file.</param>
    Public Delegate Sub FileSelectedEventHandler(sender As GH_TimeLine, path As String)

    ''' <summary>
    ''' Raised when a file is selected, for whatever reason.
    ''' </summary>
    Public Event FileSelected As FileSelectedEventHandler
#End Region

    ''' <summary>
    ''' Initializes and populates this <see cref="GH_TimeLine"/> control with all records 
    ''' in the Most recently used database. Calling this method repetitively will cause 
    ''' the control to refresh itself.
    ''' </summary>
    Public Sub SetupTimeline()
      ' Each call rebuilds every span and resets the scroll position to the top.
      SetupTimeline(Instances.MruServer.Records)
    End Sub

    ''' <summary>
    ''' Initializes and populates this <see cref="GH_TimeLine"/> control with a set of 
    ''' entries.
    ''' </summary>
    ''' <param name="entries">The entries to load.</param>
    Public Sub SetupTimeline(entries As IEnumerable(Of GH_MRU_Entry))
      CreateSpans()
      PopulateSpans(entries)
      LayoutSpans()
      If IsHandleCreated Then ResolveFileStates()
    End Sub

    ''' <summary>
    ''' Creates all the spans for the timeline.
    ''' </summary>
    Private Sub CreateSpans()
      m_spans.Clear()

      Dim t1 As DateTime = DateTime.Today
      Dim t2 As DateTime = DateTime.Now
      ' The "Just now" span covers the last hour. It only exists after 03:00, so t2.Hour - 1 never
      ' goes below zero. At 14:25:40 it runs from 13:25:00 to 14:25:40, and "Today" then runs from
      ' 00:00 to 13:25.
      If (t2 - t1).TotalHours > 3 Then
        t1 = New DateTime(t2.Year, t2.Month, t2.Day, t2.Hour - 1, t2.Minute, 0)
        AddSpan("Just now", t1, t2)
        t2 = t1
        t1 = DateTime.Today
      End If

      AddSpan("Today", t1, t2) : t2 = t1
      ' This steps back one day at a time until midnight on Monday and labels each day by its
      ' weekday. On a Wednesday this adds Tuesday and Monday. On a Monday it adds no weekday
      ' spans.
      Do While (t1.DayOfWeek <> DayOfWeek.Monday)
        t2 = t1 : t1 -= New TimeSpan(24, 0, 0)
        AddSpan($"{t1.DayOfWeek}", t1, t2)
      Loop
      ' This covers the seven days before this week's Monday.
      t2 = t1 : t1 -= New TimeSpan(7, 0, 0, 0)
      AddSpan("Last week", t1, t2)

      ' This starts at the first day of the month that contains the start of last week. If last
      ' week starts on the 1st, the range is empty and the span is dropped.
      t2 = t1 : t1 = New DateTime(t1.Year, t1.Month, 1)
      AddSpan("This month", t1, t2)

      ' Six more whole months, each labelled with its month name in the current culture. January
      ' steps back to December of the previous year.
      For i As Integer = 1 To 6
        t2 = t1
        If t1.Month > 1 Then
          t1 = New DateTime(t1.Year, (t1.Month - 1), 1)
        Else
          t1 = New DateTime(t1.Year - 1, 12, 1)
        End If
        AddSpan(t1.ToString("MMMM"), t1, t2)
      Next

      ' This catches every date older than the last monthly span.
      AddSpan("Time immemorial", Date.MinValue, t1)
    End Sub

    ''' <summary>
    ''' Creates a bunch of timespans on occasion.
    ''' </summary>
    Private Function AddSpan(text As String, t0 As Date, t1 As Date) As Boolean
      ' An empty or reversed range adds no span. Callers ignore the result.
      If t1 <= t0 Then Return False

      Dim span As New GH_TimeSpan(Me)
      span.SpanStart = t0
      span.SpanEnd = t1
      span.SpanText = text
      m_spans.Add(span)

      Return True
    End Function

    Private Sub PopulateSpans(entries As IEnumerable(Of GH_MRU_Entry))
      If entries Is Nothing OrElse entries.Count = 0 Then Return

      For i As Integer = 0 To entries.Count - 1
        Dim d As Date = entries(i).FileDate
        Dim p As String = entries(i).FilePath
        Dim n As String = entries(i).FileName
        If String.IsNullOrEmpty(p) Then Continue For

        ' Spans are ordered newest first and ContainsDate includes both ends, so a date on a
        ' boundary goes to the more recent span. Dates later than now match no span and are not
        ' shown.
        For Each span In m_spans
          If span.ContainsDate(d) Then
            span.Entries.Add(New GH_FileEntry(Me, p, d, n))
            Exit For
          End If
        Next
      Next

      ' Sorting ascending by date and then reversing puts the newest file first in each span.
      For Each span In m_spans
        span.Entries.Sort()
        span.Entries.Reverse()
      Next
    End Sub

    Private Sub LayoutSpans()
      Dim y As Integer = 0
      ' Each span starts where the previous one ends, so y finishes as the total content height
      ' used by the scroll bar.
      For Each span In m_spans
        span.Layout(y, ClientSize.Width)
        y = span.Bounds.Bottom
      Next

      m_scroll.Display = ClientSize.Height
      m_scroll.Content = y
      m_scroll.Minimum = Global_Proc.UiAdjust(20)
      m_scroll.OffsetNormalised = 0.0
      LayoutWidth()
    End Sub

    Private Sub LayoutWidth()
      If m_spans.Count = 0 Then Return
      ' All spans share one width, so checking the first span is enough to skip a relayout.
      If m_spans(0).Bounds.Width = ClientRectangle.Width Then Return

      For Each span In m_spans
        span.LayoutWidth(ClientSize.Width)
      Next
      Invalidate()
    End Sub

    ''' <summary>
    ''' Gets or sets the file entry that is currently hovered on. 
    ''' Active entries are highlighted and raise higher quality thumbnail previews 
    ''' in the tooltip.
    ''' </summary>
    Public Property ActiveEntry As GH_FileEntry
      Get
        Return m_activeEntry
      End Get
      Set(value As GH_FileEntry)
        ' This repaints only when the hovered entry actually changes.
        If m_activeEntry Is value Then Return
        m_activeEntry = value
        Invalidate()
      End Set
    End Property

    Private Sub CreateTooltip()
      ' Safe to call repeatedly. The tooltip exists only while the window handle exists.
      If m_tooltip IsNot Nothing Then Return

      m_tooltip = New GH_TooltipComponent()
      m_tooltip.Enabled = True
      m_tooltip.Target = Me
      AddHandler m_tooltip.PopulateTooltip, AddressOf PopulateTooltip
    End Sub
    Private Sub DestroyTooltip()
      If m_tooltip Is Nothing Then Return

      RemoveHandler m_tooltip.PopulateTooltip, AddressOf PopulateTooltip
      m_tooltip.Enabled = False
      m_tooltip.Dispose()
      m_tooltip = Nothing
    End Sub
    Private Sub PopulateTooltip(sender As Object, e As GH_TooltipDisplayEventArgs)
      Dim entry As GH_FileEntry = FindEntryAt(e.Point)
      If entry Is Nothing Then Return

      e.Title = entry.FileName
      e.Text = entry.FilePath
      e.Icon = entry.Icon

      ' If the thumbnail fails to load, the tooltip still shows the name, path and icon.
      Try
        Dim bmp As Drawing.Bitmap = GH_DocumentIO.GetDocumentThumbnail(entry.FilePath)
        If bmp IsNot Nothing Then
          e.Diagram = bmp
        End If
      Catch ex As Exception
        'Oh well.
      End Try
    End Sub

    Private ReadOnly Property ScrollRegion As Rectangle
      Get
        Dim r As Rectangle = ClientRectangle
        r.X = r.Right - ScrollWidth
        r.Width = ScrollWidth
        Return r
      End Get
    End Property

    Private ReadOnly Property ScrollBar As GH_ScrollBarVerticalBase
      Get
        Return m_scroll
      End Get
    End Property

    Private ReadOnly Property ScrollBarShape As Rectangle
      Get
        Return m_scroll.ScrollBar(ScrollRegion)
      End Get
    End Property

    ''' <summary>
    ''' Returns total height of all spans.
    ''' </summary>
    Private ReadOnly Property SpanHeight As Integer
      Get
        If m_spans Is Nothing Then Return 0
        Dim n As Integer = m_spans.Count
        If n = 0 Then Return 0
        Return m_spans(n - 1).Bounds.Bottom - m_spans(0).Bounds.Top - 1
      End Get
    End Property

    Public ReadOnly Property Offset As Integer
      Get
        Return m_scroll.Offset
      End Get
    End Property

    ''' <summary>
    ''' File existence is checked only here, when the handle is created or the timeline is set up
    ''' after that. Each entry starts its own background thread and repaints the panel when the
    ''' check finishes.
    ''' </summary>
    Private Sub ResolveFileStates()
      For Each span In m_spans
        For Each entry In span.Entries
          entry.ResolveFileState()
        Next
      Next
    End Sub

    Private Sub GH_TimeLine_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
      ResolveFileStates()

      CreateTooltip()
    End Sub
    Private Sub GH_TimeLine_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
      DestroyTooltip()
    End Sub

    Private Sub GH_TimeLine_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
      LayoutWidth()
      m_scroll.Display = ClientSize.Height
    End Sub

    ''' <summary>
    ''' All drawing happens in OnPaintBackground.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As Windows.Forms.PaintEventArgs)
      ' Do nothing.
    End Sub
    Protected Overrides Sub OnPaintBackground(e As Windows.Forms.PaintEventArgs)
      e.Graphics.Clear(BackColor)

      For Each span In m_spans
        span.PaintSpan(e.Graphics)
      Next

      Dim scroll_bar_region As Rectangle = ScrollBarShape
      ' No thumb is drawn when its height is zero.
      If scroll_bar_region.Height > 0 Then
        scroll_bar_region.Inflate(-2, -2)
        Dim path As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(scroll_bar_region, 10)
        e.Graphics.FillPath(SystemBrushes.ControlDarkDark, path)
        path.Dispose()
      End If
    End Sub

    Private Function FindEntryAt(pt As Point) As GH_FileEntry
      ' This converts control coordinates to content coordinates. The span bounds are tested first
      ' to skip entries of other spans.
      pt.Y += Offset
      For Each span In m_spans
        If span.Bounds.Contains(pt) Then
          For Each entry In span.Entries
            If entry.Bounds.Contains(pt) Then Return entry
          Next
        End If
      Next
      Return Nothing
    End Function

    Private Sub GH_TimeLine_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
      ActiveEntry = Nothing
      [Select]()
    End Sub
    Private Sub GH_TimeLine_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
      ActiveEntry = Nothing
      m_scrollDrag = False
    End Sub
    Private Sub GH_TimeLine_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
      If e.Button = MouseButtons.Left Then
        ' Pressing on the thumb starts a drag and never selects a file underneath it.
        If ScrollBarShape.Contains(e.Location) Then
          m_scrollDrag = True
          m_scroll.BeginDrag(ScrollRegion, e.Y)
          Return
        End If

        Dim entry As GH_FileEntry = FindEntryAt(e.Location)
        If entry IsNot Nothing Then
          RaiseEvent FileSelected(Me, entry.FilePath)
        End If
      End If
    End Sub
    Private Sub GH_TimeLine_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
      ' Hover tracking is paused while any button is held.
      If e.Button = MouseButtons.None Then
        ActiveEntry = FindEntryAt(e.Location)
      End If

      If e.Button = MouseButtons.Left Then
        If m_scrollDrag Then
          ' The panel repaints only when the drag actually moved the offset.
          If m_scroll.ContinueDrag(e.Y) Then Refresh()
        End If
      End If
    End Sub
    Private Sub GH_TimeLine_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
      m_scrollDrag = False
    End Sub
  End Class
End Namespace
