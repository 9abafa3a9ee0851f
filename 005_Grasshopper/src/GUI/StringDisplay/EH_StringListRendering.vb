' Keeps an ordered list of text items, measures them into stacked rows and draws the rows that
' fall inside a destination rectangle, with vertical scrolling. BuildCache must run after the
' items are added. It gives every item a cached rectangle of full row width, stacking them
' downward from zero, and stores their union as the bounding box. The RenderItems overloads then
' read that box and the cached heights, shift the rows by the scroll offset, and pass each visible
' row with its screen rectangle to a drawing callback. The simpler overloads wrap a plain text
' drawer around that callback.
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.StringDisplay
Partial Public Class EH_StringList(Of T As IEH_StringListItem)

#Region "members"
  Protected m_items As New List(Of T)

    'CACHED DATA
  Protected m_total_box As Rectangle

  ''' <summary>
  ''' Sets where the stack sits when it is shorter than the destination. Near keeps it at the top,
  ''' while Center and Far move it down. Only RenderItems reads it.
  ''' </summary>
  Private line_alignment As StringAlignment = StringAlignment.Near
#End Region

#Region "constructors and build"
  Public Sub New()
    ClearItems()
  End Sub
  Public Sub New(ByVal initial_capacity As Integer)
    ClearItems()
    m_items.Capacity = initial_capacity
  End Sub

  ''' <summary>
  ''' Adds the item without touching the cached box, so BuildCache has to run again before rendering
  ''' for the new item to get a size.
  ''' </summary>
  Public Sub AppendItem(ByVal new_item As T)
    m_items.Add(new_item)
  End Sub

#End Region

#Region "data access"

  Public ReadOnly Property BoundingBox() As Rectangle
    Get
      Return m_total_box
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal i As Integer) As T
    Get
      Return m_items(i)
    End Get
  End Property
  Public ReadOnly Property Text(ByVal i As Integer) As String
    Get
      Return m_items(i).Text
    End Get
  End Property

  Public ReadOnly Property Size(ByVal i As Integer) As Rectangle
    Get
      Return m_items(i).Size
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return m_items.Count
    End Get
  End Property
  Public Property Capacity() As Integer
    Get
      Return m_items.Capacity
    End Get
    Set(ByVal value As Integer)
      m_items.Capacity = value
    End Set
  End Property
  ''' <summary>
  ''' Every built row is at least one pixel high, so a built cache over a non-empty list never gives
  ''' an empty box. An empty list leaves the box empty and reports False.
  ''' </summary>
  Public ReadOnly Property IsCached() As Boolean
    Get
      If (m_total_box.IsEmpty()) Then Return False
      Return True
    End Get
  End Property
  Public Property StackAlignment() As StringAlignment
    Get
      Return line_alignment
    End Get
    Set(ByVal value As StringAlignment)
      line_alignment = value
    End Set
  End Property

#End Region

#Region "cache handling"
  Public Sub ClearItems()
    m_items.Clear()
    DestroyCache()
  End Sub
  Private Sub DestroyCache()
    m_total_box = Rectangle.Empty
  End Sub

  ''' <summary>
  ''' Measures each item's text wrapped to the width of black_box and stacks the rows downward from
  ''' Y = 0; only that width is used. Each row gets one extra pixel of height. Example: measured
  ''' heights 14, 14 and 28 give rows at Y 0, 15 and 30 with heights 15, 15 and 29, so the box spans
  ''' 0 to 59.
  ''' </summary>
  Public Sub BuildCache(ByVal black_box As Rectangle, ByVal font As Drawing.Font)
    DestroyCache()
    If Count = 0 Then Return

    Dim runner As Integer = 0
    Dim max_width As Integer = black_box.Width

    Dim item_size As Size
    Dim item_height As Integer
    Dim item As T
    For j As Integer = 0 To Count - 1
      item = Me(j)

      item_size = EH_FontServer.MeasureString(item.Text, font, max_width).ToSize
      item_height = item_size.Height + 1

      item.Size = New Rectangle(0, runner, max_width, item_height)

      runner += item_height
    Next

    ' Rows are stacked top to bottom at equal width, so the union of the first and last row covers
    ' all of them.
    m_total_box = Rectangle.Union(Size(0), Size(Count - 1))

  End Sub

  ''' <summary>
  ''' Supplies a font per item, so BuildCache can measure items in different fonts. It is invoked
  ''' once per item.
  ''' </summary>
  Public Delegate Function GetItemFont(ByVal item As T) As Drawing.Font
  Public Sub BuildCache(ByVal black_box As Rectangle, ByVal dlg As GetItemFont)
    DestroyCache()
    If Count = 0 Then Return

    Dim runner As Integer = 0
    Dim max_width As Integer = black_box.Width

    Dim item_size As Size
    Dim item_height As Integer
    Dim item As T
    For j As Integer = 0 To Count - 1
      item = Me(j)

      item_size = EH_FontServer.MeasureString(item.Text, dlg.Invoke(item), max_width).ToSize
      item_height = item_size.Height + 1

      item.Size = New Rectangle(0, runner, max_width, item_height)

      runner += item_height
    Next

    m_total_box = Rectangle.Union(Size(0), Size(Count - 1))

  End Sub

#End Region


#Region "RENDRERING BUSINESS"
  Public Sub RenderScrollBar(ByVal d_graphics As Graphics, _
                             ByVal destination As Rectangle, _
                             ByVal scroll_ratio As Double, _
                             ByRef scroll_rectangle As Rectangle)

    ' The default bar color is black at alpha 100 of 255.
    RenderScrollBar(d_graphics, destination, scroll_ratio, Color.FromArgb(100, 0, 0, 0), scroll_rectangle)

  End Sub

  ''' <summary>
  ''' Builds a capsule as wide as rec: a half circle at the top and one at the bottom, both inset by
  ''' one pixel, joined into straight sides when the figure is closed. The caller receives the path
  ''' and must dispose it.
  ''' </summary>
  Protected Function ScrollBarShape(ByVal rec As Rectangle) As GraphicsPath
    Dim bar_shape As New GraphicsPath
    Dim scroll_diameter As Integer = rec.Width
    bar_shape.AddArc(rec.Left, rec.Top + 1, scroll_diameter, scroll_diameter, 180, 180)
    bar_shape.AddArc(rec.Left, rec.Bottom - (scroll_diameter + 1), scroll_diameter, scroll_diameter, 0, 180)
    bar_shape.CloseAllFigures()
    Return bar_shape
  End Function

  Public Sub RenderItems(ByVal d_graphics As Graphics, _
                         ByVal destination As Rectangle, _
                         ByVal scroll_ratio As Double, _
                         ByVal item_font As Font)

    RenderItems(d_graphics, destination, scroll_ratio, item_font, Color.Black)

  End Sub
  Public Sub RenderItems(ByVal d_graphics As Graphics, _
                         ByVal destination As Rectangle, _
                         ByVal scroll_ratio As Double, _
                         ByVal item_font As Font, _
                         ByVal fore_color As Color)

    ' Rows are left aligned, centered vertically in their rectangle, and trimmed with an ellipsis
    ' when the text is too wide. The format is disposed once every row has been drawn.
    Dim item_format As New StringFormat
    item_format.Alignment = StringAlignment.Near
    item_format.LineAlignment = StringAlignment.Center
    item_format.Trimming = StringTrimming.EllipsisCharacter

    RenderItems(d_graphics, destination, scroll_ratio, item_font, fore_color, item_format)
    item_format.Dispose()

  End Sub

  Public Sub RenderItems(ByVal d_graphics As Graphics, _
                        ByVal destination As Rectangle, _
                        ByVal scroll_ratio As Double, _
                        ByVal item_font As Font, _
                        ByVal item_color As Color, _
                        ByVal item_format As StringFormat)

    ' Bundles the graphics, brush, font and format so one instance method can serve as the
    ' RenderItem callback. The brush made here is disposed after the last row is drawn.
    Dim container As New EH_ItemRenderBasicImplementation
    container.graphics_object = d_graphics
    container.item_brush = New SolidBrush(item_color)
    container.item_font = item_font
    container.item_format = item_format

    RenderItems(destination, scroll_ratio, AddressOf container.RenderItem)

    container.item_brush.Dispose()
  End Sub

  Public Delegate Sub RenderItem(ByVal item As T, ByVal target As Rectangle)
  ''' <summary>
  ''' Reads BoundingBox and each item's cached Size, so BuildCache must have run. The cached X is
  ''' shifted by the destination's left edge, the cached Y is replaced by the running position, and
  ''' the cached width and height are kept.
  ''' </summary>
  Public Sub RenderItems(ByVal destination As Rectangle, _
                         ByVal scroll_ratio As Double, _
                         ByVal dlg As RenderItem)

    Dim top As Integer = destination.Top
    Dim bottom As Integer = destination.Bottom
    Dim left As Integer = destination.Left
    Dim right As Integer = destination.Right

    Dim lines_area As Integer = bottom - top


    'calculate the visible range.
    Dim j, k, m, runner, range As Integer
    ' range is how far the content can scroll: its height beyond the visible area, or zero when it
    ' fits. scroll_ratio from 0 to 1 maps over that range. Example: an area from 100 to 200 with
    ' content 300 high gives a range of 200, and a ratio of 0.5 gives an offset of 100, so the
    ' first row starts at Y 0.
    k = BoundingBox.Height
    range = Math.Max( _
      k - lines_area, _
      0 _
      )
    m = Convert.ToInt32(scroll_ratio * range)
    runner = top - m
    ' Alignment applies only when everything fits, since the offset is then zero. Example: an area
    ' from 100 to 200 with content 40 high puts the first row at 130 for Center and 160 for Far.
    ' Near keeps it at 100.
    If (lines_area > k) Then
      Select Case StackAlignment
        Case StringAlignment.Center
          runner = Convert.ToInt32(0.5 * (top + bottom) - 0.5 * k)
        Case StringAlignment.Far
          runner = bottom - k
      End Select
    End If

    'Step 1: Advance towards the beginning of the visible text.
    Dim current_box As Rectangle

    For j = 0 To m_items.Count - 1

      ' Once the running position passes the bottom edge, no later row can be visible, so the loop
      ' stops.
      If (runner > bottom) Then Exit For

      current_box = Size(j)
      current_box.X += left
      current_box.Y = runner
      runner += current_box.Height


      ' runner now holds this row's bottom edge, and the row is drawn only if that edge reaches
      ' top. Rows scrolled fully above the area are skipped but still advance the position.
      If (runner >= top) Then dlg.Invoke(m_items.Item(j), current_box)

    Next
  End Sub

  ''' <summary>
  ''' Holds the drawing state for one RenderItems call. RenderItem uses it to draw an item's text
  ''' into its target rectangle.
  ''' </summary>
  Private Class EH_ItemRenderBasicImplementation
    Public item_font As Font
    Public item_brush As Brush
    Public item_format As Drawing.StringFormat
    Public graphics_object As Graphics

    Public Sub RenderItem(ByVal item As T, ByVal target As Rectangle)
      graphics_object.DrawString(item.Text, item_font, item_brush, target, item_format)
    End Sub
  End Class
#End Region

End Class

End Namespace
