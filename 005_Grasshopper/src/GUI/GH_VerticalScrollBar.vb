Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
  ''' <summary>
  ''' A thin vertical scroll bar control. The owner sets the visible height (ScreenHeight) and the
  ''' content height (TargetHeight) and shifts its content by ImpliedVerticalOffset.
  ''' </summary>
  Public Class GH_VerticalScrollBar
    Inherits Control

    Private ReadOnly m_base As New GH_ScrollBarVerticalBase
    Private m_dragging As Boolean

    Public Event ScrollRatioChanged(ByVal sender As GH_VerticalScrollBar, ByVal ratio As Double)

    Public Sub New()
      SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
      ' The drag and page code below read the bar through m_base, so its settings are made here,
      ' before any range is given.
      m_base.Minimum = 12
    End Sub

    ''' <summary>Visible height of the content area.</summary>
    Public Property ScreenHeight As Integer
      Get
        Return m_base.Display
      End Get
      Set(ByVal value As Integer)
        SetRange(value, m_base.Content)
      End Set
    End Property
    ''' <summary>Total height of the content.</summary>
    Public Property TargetHeight As Integer
      Get
        Return m_base.Content
      End Get
      Set(ByVal value As Integer)
        SetRange(m_base.Display, value)
      End Set
    End Property
    ''' <summary>Scroll position from 0 (top) to 1 (bottom).</summary>
    Public Property TargetRatio As Double
      Get
        Return m_base.OffsetNormalised
      End Get
      Set(ByVal value As Double)
        ' Only a real change of the normalised offset repaints and raises ScrollRatioChanged, so
        ' setting the same ratio again stays quiet.
        Dim before As Double = m_base.OffsetNormalised
        m_base.OffsetNormalised = value
        If m_base.OffsetNormalised <> before Then OnRatioChanged()
      End Set
    End Property
    ''' <summary>Vertical shift of the content (zero or negative).</summary>
    Public Property ImpliedVerticalOffset As Integer
      Get
        ' The offset is rounded to whole pixels by Convert.ToInt32.
        Return Convert.ToInt32(m_base.ContentOffset)
      End Get
      Set(ByVal value As Integer)
        ' The scrollable distance in pixels; for example, Content 500 and Display 200 give a range
        ' of 300.
        Dim range As Integer = m_base.Content - m_base.Display
        ' When the content fits inside the screen there is nothing to scroll, so the ratio is
        ' pinned to the top.
        If range <= 0 Then
          TargetRatio = 0
        Else
          ' Offsets are zero or negative, so the sign is flipped: an offset of -150 over a range
          ' of 300 gives a ratio of 0.5.
          TargetRatio = -value / range
        End If
      End Set
    End Property

    Private Sub SetRange(ByVal display As Integer, ByVal content As Integer)
      ' The offset must be read before Display and Content change, because the getter depends on
      ' the current range.
      Dim offset As Integer = ImpliedVerticalOffset
      m_base.Display = display
      m_base.Content = content
      ' Keep the content where it was, as far as the new range allows.
      ImpliedVerticalOffset = offset
      ' The bar size can change even when the ratio stays the same, and then no event fires, so a
      ' repaint is forced here.
      Invalidate()
    End Sub
    Private Sub OnRatioChanged()
      Invalidate()
      RaiseEvent ScrollRatioChanged(Me, m_base.OffsetNormalised)
    End Sub

    Private ReadOnly Property Rail As Rectangle
      Get
        Dim rec As Rectangle = ClientRectangle
        ' Painting, hit testing and dragging all measure the bar against this padded rectangle, so
        ' they agree on where the bar is.
        rec = Rectangle.FromLTRB(rec.Left + Padding.Left, rec.Top + Padding.Top, rec.Right - Padding.Right, rec.Bottom - Padding.Bottom)
        Return rec
      End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      e.Graphics.Clear(BackColor)
      ' With nothing to scroll, only the background is drawn.
      If m_base.Content <= m_base.Display Then Return
      Dim bar As Rectangle = m_base.ScrollBar(Rail)
      ' The height is clipped so the bar never draws past the bottom of the rail.
      bar.Height = Math.Min(bar.Height, Rail.Bottom - bar.Top)
      Using brush As New SolidBrush(ForeColor)
        e.Graphics.FillRectangle(brush, bar)
      End Using
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      If e.Button <> MouseButtons.Left OrElse m_base.Content <= m_base.Display Then Return
      Dim bar As Rectangle = m_base.ScrollBar(Rail)
      If Not bar.Contains(e.Location) Then
        ' A click beside the bar jumps one screen up or down.
        Dim page As Double = m_base.Display / Math.Max(1, m_base.Content - m_base.Display)
        TargetRatio += If(e.Y < bar.Top, -page, page)
        Return
      End If
      ' The flag is set only after the drag has been started on m_base, so OnMouseMove never
      ' continues a drag that was never begun.
      m_base.BeginDrag(Rail, e.Y)
      m_dragging = True
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
      MyBase.OnMouseMove(e)
      ' The event is raised only when ContinueDrag reports a change.
      If m_dragging AndAlso m_base.ContinueDrag(e.Y) Then OnRatioChanged()
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
      MyBase.OnMouseUp(e)
      ' Cleared for any button, which ends every drag.
      m_dragging = False
    End Sub
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
      MyBase.OnMouseWheel(e)
      ' Integer division turns one wheel notch of 120 into 30 pixels. Turning the wheel up raises
      ' the offset toward zero and scrolls toward the top.
      ImpliedVerticalOffset += e.Delta \ 4
    End Sub
  End Class
End Namespace
