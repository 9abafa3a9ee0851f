' Maps a content size, a visible display size and a normalised offset in [0, 1] onto a bar
' rectangle inside a vertical rail, and turns pointer movement back into that offset. Content,
' Display and Minimum are clamped to at least 1, and the offset is clamped to [0, 1]; Offset,
' ContentOffset and ScrollBar all derive their results from these. Dragging needs BeginDrag first,
' since it stores the start point, the start offset and the free travel that ContinueDrag then
' reads.
Imports System
Imports System.Drawing
Imports System.Linq

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Base
  Public Class GH_ScrollBarVerticalBase
    Private m_content As Integer = 100
    Private m_display As Integer = 100
    Private m_minimum As Integer = 12
    Private m_offset As Double = 0

    ''' <summary>
    ''' Gets or sets the minimum scrollbar bar size (height when vertical, width when horizontal).
    ''' </summary>
    Public Property Minimum() As Integer
      Get
        Return Me.m_minimum
      End Get
      Set(ByVal value As Integer)
        Me.m_minimum = Math.Max(value, 1)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the total content size.
    ''' </summary>
    Public Property Content() As Integer
      Get
        Return Me.m_content
      End Get
      Set(ByVal value As Integer)
        Me.m_content = Math.Max(value, 1)
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the display size.
    ''' </summary>
    Public Property Display() As Integer
      Get
        Return Me.m_display
      End Get
      Set(ByVal value As Integer)
        Me.m_display = Math.Max(1, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets the scroll offset position.
    ''' </summary>
    Public ReadOnly Property Offset() As Integer
      Get
        ' The scrollable range is Content minus Display. For example, content 500, display 200 and
        ' normalised offset 0.5 give floor(300 * 0.5) = 150.
        Dim range As Integer = Content - Display
        If range <= 0 Then Return 0
        Return Convert.ToInt32(Math.Floor(range * OffsetNormalised))
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the scroll offset normalised from [0...1].
    ''' </summary>
    Public Property OffsetNormalised() As Double
      Get
        Return Me.m_offset
      End Get
      Set(ByVal value As Double)
        value = Math.Min(value, 1)
        value = Math.Max(value, 0)
        Me.m_offset = value
      End Set
    End Property

    Public ReadOnly Property ContentOffset() As Double
      Get
        ' The result is zero or negative, so it can be used to shift content up. With display 200,
        ' content 500 and offset 0.5 it gives 0.5 * -300 = -150.
        Dim range As Integer = Display - Content
        If range >= 0 Then Return 0

        Return (Me.OffsetNormalised * range)
      End Get
    End Property

    Public Function ScrollBar(ByVal rail As Rectangle) As Rectangle
      Return GH_Convert.ToRectangle(Me.ScrollBar(CType(rail, RectangleF)))
    End Function
    Public Function ScrollBar(ByVal rail As RectangleF) As RectangleF
      If Display >= Content Then Return rail
      If Content <= 1 Then Return rail

      ' The bar height is proportional to the visible fraction and never less than Minimum. For
      ' example, rail height 100 with display 200 and content 500 gives a bar of 40, leaving 60 of
      ' travel, and offset 0.5 puts the top at rail.Y + 30.
      Dim ratio As Double = CType(Display, Double) / CType(Content, Double)
      Dim barheight As Double = (rail.Height * ratio)
      If barheight < Minimum Then barheight = Minimum
      Dim travel As Double = (rail.Height - barheight)
      Dim y0 As Double = rail.Y + (OffsetNormalised * travel)
      Dim y1 As Double = y0 + barheight

      Return RectangleF.FromLTRB(rail.Left, Convert.ToSingle(y0), rail.Right, Convert.ToSingle(y1))
    End Function

#Region "dragging"
    Private m_dragRegion As RectangleF
    Private m_dragBuffer As Double
    Private m_dragStartPoint As Double
    Private m_dragStartOffset As Double

    Public Sub BeginDrag(ByVal region As RectangleF, ByVal start As Double)
      m_dragRegion = region
      m_dragStartPoint = start
      m_dragStartOffset = OffsetNormalised

      Dim bar As RectangleF = ScrollBar(region)
      ' The buffer is the bar's free travel in the rail, which is the divisor that turns pixel
      ' movement into a normalised change.
      m_dragBuffer = (region.Height - bar.Height)
    End Sub
    Public Function ContinueDrag(ByVal position As Double) As Boolean
      ' A zero buffer means the bar fills the rail, for example when Display >= Content, so
      ' nothing can scroll.
      If m_dragBuffer = 0 Then Return False

      ' Delta is measured from the drag start, not from the last call, so it is added to the start
      ' offset. With a buffer of 60, moving 15 adds 0.25, and the setter clamps the result.
      Dim delta As Double = (position - m_dragStartPoint)
      delta /= m_dragBuffer
      Dim before As Double = OffsetNormalised
      OffsetNormalised = (m_dragStartOffset + delta)
      ' Returns True only when the clamped offset actually changed, so callers can skip redundant
      ' updates.
      Return (OffsetNormalised <> before)
    End Function
#End Region
  End Class
End Namespace
