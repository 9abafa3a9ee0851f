' Defines list items that measure and draw one string, plus a generic list that lays such items
' out as a vertical stack and renders the part visible in a destination rectangle.
' GH_SimpleListItem draws in the console font. GH_FormattedListItem adds a chosen font, ellipsis
' trimming and a fixed single-line height when not wrapping. GH_StringList caches the layout:
' BuildCache asks each item for its size and writes its BoundingBox, RenderItems builds that cache
' on demand and draws only the rows inside the destination, and RenderScrollBar sizes its thumb
' from the cached total box. Appending or clearing items discards the cache.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic

Imports Grasshopper.Kernel
Imports Grasshopper.GUI
Imports Grasshopper.Kernel.Data
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI.StringDisplay
  Public Class GH_SimpleListItem
    Implements IGH_ListItem

    Private m_boundingBox As Rectangle
    Private m_text As String
    Private m_colour As Color
    Private m_alignment As StringAlignment

#Region " properties "

    Public Property BoundingBox() As Rectangle Implements IGH_ListItem.BoundingBox
      Get
        Return m_boundingBox
      End Get
      Set(ByVal value As System.Drawing.Rectangle)
        m_boundingBox = value
      End Set
    End Property
    Public Property Text() As String
      Get
        Return m_text
      End Get
      Set(ByVal value As String)
        m_text = value
      End Set
    End Property
    Public Property Colour() As System.Drawing.Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As System.Drawing.Color)
        m_colour = value
      End Set
    End Property
    Public Property Alignment() As System.Drawing.StringAlignment
      Get
        Return m_alignment
      End Get
      Set(ByVal value As System.Drawing.StringAlignment)
        m_alignment = value
      End Set
    End Property

#End Region

    ''' <summary>
    ''' Returns the size of the text in the console font when wrapped to layoutWidth. The stack
    ''' layout uses only the height and adds one pixel to it.
    ''' </summary>
    Public Overridable Function ComputeSize(ByVal layoutWidth As Integer) As System.Drawing.Size Implements IGH_ListItem.ComputeSize
      Return GH_Convert.ToSize(GH_FontServer.MeasureString(m_text, GH_FontServer.Console, layoutWidth))
    End Function

    Public Overridable Sub RenderItem(ByVal G As System.Drawing.Graphics, ByVal destination As System.Drawing.Rectangle) Implements IGH_ListItem.RenderItem
      ' Nothing or empty text leaves the cell blank.
      If m_text Is Nothing Then Return
      If m_text.Length = 0 Then Return

      Dim br As SolidBrush = New SolidBrush(m_colour)
      Dim sf As StringFormat = New StringFormat()

      sf.Alignment = Me.Alignment
      ' Text sits vertically centred in its cell, which is one pixel taller than the measured
      ' height.
      sf.LineAlignment = StringAlignment.Center

      G.DrawString(m_text, GH_FontServer.Console, br, destination, sf)

      sf.Dispose()
      br.Dispose()
    End Sub
  End Class

  Public Class GH_FormattedListItem
    Inherits GH_SimpleListItem

    Private m_font As Font
    Private m_type As Integer
    Private m_wrap As Boolean

#Region " properties "

    Public Property Font() As Font
      Get
        ' Without an explicit font the console font is used, so measuring and drawing always have
        ' a font.
        If m_font Is Nothing Then
          Return GH_FontServer.Console
        End If
        Return m_font
      End Get
      Set(ByVal value As Font)
        m_font = value
      End Set
    End Property
    ''' <summary>
    ''' This value is only stored; nothing in these classes reads it.
    ''' </summary>
    Public Property Type() As Integer
      Get
        Return m_type
      End Get
      Set(ByVal value As Integer)
        m_type = value
      End Set
    End Property
    Public Property Wrap() As Boolean
      Get
        Return m_wrap
      End Get
      Set(ByVal value As Boolean)
        m_wrap = value
      End Set
    End Property

#End Region

    Public Overrides Function ComputeSize(ByVal layoutWidth As Integer) As System.Drawing.Size
      If Wrap Then
        Return GH_Convert.ToSize(GH_FontServer.MeasureString(Me.Text, Me.Font, layoutWidth))
      Else
        ' Unwrapped rows take the full width and the height of one line of a fixed sample string.
        ' Every unwrapped item with the same font therefore gets the same height, whatever its
        ' text.
        Return New Size(layoutWidth, GH_FontServer.MeasureString("ABCDWMX", Me.Font).Height)
      End If
    End Function

    Public Overrides Sub RenderItem(ByVal G As System.Drawing.Graphics, ByVal destination As System.Drawing.Rectangle)
      If Text Is Nothing Then Return
      If Text.Length = 0 Then Return

      Dim br As SolidBrush = New SolidBrush(Me.Colour)
      Dim sf As StringFormat = New StringFormat()

      sf.Alignment = Me.Alignment
      sf.LineAlignment = StringAlignment.Center
      ' Text that does not fit the cell is shortened with an ellipsis.
      sf.Trimming = StringTrimming.EllipsisCharacter

      G.DrawString(Me.Text, Me.Font, br, destination, sf)

      sf.Dispose()
      br.Dispose()
    End Sub
  End Class

  Partial Public Class GH_StringList(Of T As IGH_ListItem)
    Implements System.Collections.Generic.IEnumerable(Of T)

    ''' <summary>
    ''' m_boundingBox doubles as the cache flag: Rectangle.Empty means the item boxes must be
    ''' rebuilt before the next render.
    ''' </summary>
    Private m_items As New List(Of T)
    Private m_boundingBox As Rectangle = Rectangle.Empty
    Private m_stackAlignment As StringAlignment = StringAlignment.Center

    Public Sub New()

    End Sub
    Public Sub New(ByVal initial_capacity As Integer)
      m_items.Capacity = initial_capacity
    End Sub

#Region " properties "

    Public Overloads Sub AppendItem(ByVal item As T)
      ' Null items are refused, so the layout loop never meets one.
      If item Is Nothing Then Throw New ArgumentNullException("item")
      m_items.Add(item)
      m_boundingBox = Rectangle.Empty
    End Sub
    Public Overloads Sub AppendItems(ByVal items As IEnumerable(Of T))
      If items Is Nothing Then Throw New ArgumentNullException("items")
      ' Every item is checked before any is added, so a Nothing in the sequence leaves the list
      ' unchanged. Note that the sequence is enumerated twice.
      For Each item As T In items
        If item Is Nothing Then Throw New ArgumentNullException("item")
      Next
      m_items.AddRange(items)
      m_boundingBox = Rectangle.Empty
    End Sub

    Default Public ReadOnly Property ListItem(ByVal i As Integer) As T
      Get
        Return m_items(i)
      End Get
    End Property

    Public ReadOnly Property BoundingBox() As Rectangle
      Get
        Return m_boundingBox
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
    Public ReadOnly Property IsCached() As Boolean
      Get
        ' Reports whether a layout is stored. The width used to build it is not kept, so a
        ' destination of a different width reuses the old boxes until an append or ClearItems
        ' clears the cache.
        Return (m_boundingBox.IsEmpty = False)
      End Get
    End Property

    Public Property StackAlignment() As StringAlignment
      Get
        Return m_stackAlignment
      End Get
      Set(ByVal value As StringAlignment)
        m_stackAlignment = value
      End Set
    End Property

#End Region

#Region " methods "

    Public Overloads Sub ClearItems()
      m_items.Clear()
      Me.DestroyCache()
    End Sub

    Private Sub DestroyCache()
      m_boundingBox = Rectangle.Empty
    End Sub

    ''' <summary>
    ''' Stacks the items from y = 0 downwards, each as wide as the destination and one pixel taller
    ''' than the size it computes for that width. Only destination.Width is used. For computed
    ''' heights 14 and 20 the boxes are (0, 0, w, 15) and (0, 15, w, 21), and the total box is 36
    ''' high.
    ''' </summary>
    Private Sub BuildCache(ByVal destination As Rectangle)
      DestroyCache()
      ' Returning here keeps m_boundingBox Empty, so an empty list is laid out again on every
      ' render.
      If m_items.Count = 0 Then Return

      Dim runner As Integer = 0
      Dim width As Integer = destination.Width
      For Each item As T In m_items
        Dim height As Integer = item.ComputeSize(width).Height + 1
        item.BoundingBox = New Rectangle(0, runner, width, height)
        runner += height
      Next

      ' Items are stacked contiguously from y 0, so the union of the first and last boxes spans
      ' all of them.
      m_boundingBox = Rectangle.Union(m_items(0).BoundingBox, m_items(m_items.Count - 1).BoundingBox)
    End Sub

    Public Overloads Sub RenderScrollBar(ByVal G As Graphics, ByVal destination As System.Drawing.Rectangle, ByVal scrollRatio As Double, ByRef scrollRectangle As Rectangle)
      Call RenderScrollBar(G, destination, scrollRatio, Color.FromArgb(100, 0, 0, 0), scrollRectangle)
    End Sub
    Public Overloads Sub RenderScrollBar(ByVal G As Graphics, ByVal destination As System.Drawing.Rectangle, ByVal scrollRatio As Double, ByVal scrollColor As System.Drawing.Color, ByRef scrollRectangle As Rectangle)
      Dim h_0 As Integer = 0
      Dim h_1 As Integer = 0

      ' This reads the cached box, so it must follow RenderItems; without a cache the height is 0
      ' and no bar is drawn. When the list fits, Rectangle.Empty is returned through
      ' scrollRectangle.
      If Me.BoundingBox.Height <= destination.Height Then
        scrollRectangle = Rectangle.Empty
        Return
      End If

      ' Thumb length is the visible fraction of the track, but at least twice the bar width so
      ' both rounded caps fit. A track 200 high and 10 wide over content 800 high gives
      ' 200*200/800 = 50; with scrollRatio 0.5 the thumb sits (200 - 50) * 0.5 = 75 below the top.
      h_0 = CInt((destination.Height * destination.Height) / Me.BoundingBox.Height)
      h_0 = Math.Max(h_0, 2 * destination.Width)

      h_1 = CInt((destination.Height - h_0) * scrollRatio)

      scrollRectangle = New Rectangle(destination.Left, destination.Top + h_1, destination.Width, h_0)

      Dim scrollBrush As SolidBrush = New SolidBrush(scrollColor)
      Dim scrollPath As GraphicsPath = Me.ScrollBarShape(scrollRectangle)
      G.FillPath(scrollBrush, scrollPath)
      scrollBrush.Dispose()
      scrollPath.Dispose()
    End Sub

    Private Function ScrollBarShape(ByVal rec As Rectangle) As GraphicsPath
      Dim gp As GraphicsPath = New GraphicsPath
      ' The caps are half circles whose diameter is the bar width, inset one pixel at top and
      ' bottom. The arcs run clockwise over the top and then the bottom, and closing the figure
      ' joins them into a capsule.
      Dim r As Integer = rec.Width

      gp.AddArc(rec.Left, rec.Top + 1, r, r, 180, 180)
      gp.AddArc(rec.Left, rec.Bottom - (r + 1), r, r, 0, 180)
      gp.CloseAllFigures()

      Return gp
    End Function

#End Region

#Region " rendering "

    Public Delegate Sub RenderItem(ByVal item As T, ByVal destination As Rectangle)
    Public Overloads Sub RenderItems(ByVal graphics As Graphics, ByVal destination As System.Drawing.Rectangle, ByVal scrollRatio As Double)
      Call RenderItems(graphics, destination, scrollRatio, Nothing, Nothing)
    End Sub
    Public Overloads Sub RenderItems(ByVal graphics As Graphics, ByVal destination As System.Drawing.Rectangle, ByVal scrollRatio As Double, ByVal delegatePreRenderItem As RenderItem, ByVal delegatePostRenderItem As RenderItem)
      ' The cache is built against this destination's width on first use only.
      If (m_boundingBox.IsEmpty) Then BuildCache(destination)

      Dim top As Integer = destination.Top
      Dim bottom As Integer = destination.Bottom
      Dim left As Integer = destination.Left

      Dim cellHeight As Integer = bottom - top
      Dim boundHeight As Integer = Me.BoundingBox.Height
      ' boundOffset is how far the content overhangs the cell; scrollRatio 0 shows the top and 1
      ' shows the bottom. For content 300 high in a cell 100 high at ratio 0.5, drawing starts 100
      ' above the top.
      Dim boundOffset As Integer = Math.Max(boundHeight - cellHeight, 0)
      Dim rollOffset As Integer = CInt((scrollRatio * boundOffset))
      Dim location As Integer = top - rollOffset

      ' Scrolling only applies to overflowing content; shorter content is placed by
      ' StackAlignment. With top 10, bottom 110 and content 40 high, Center puts it at floor(60 -
      ' 20) = 40, Far at 70, and Near keeps 10.
      If (cellHeight > boundHeight) Then
        Select Case (Me.StackAlignment)
          Case StringAlignment.Center
            location = CInt(Math.Floor(0.5 * (top + bottom) - 0.5 * boundHeight))
            Exit Select
          Case StringAlignment.Far
            location = bottom - boundHeight
            Exit Select
          Case Else
            Exit Select
        End Select
      End If

      For i As Integer = 0 To m_items.Count - 1

        ' Rows below the destination end the loop and rows ending above it are skipped, so only
        ' visible items are drawn.
        If (location > bottom) Then Exit For

        Dim box As Rectangle = Me.ListItem(i).BoundingBox
        ' The cached X is offset by the destination's left edge, while Y is replaced by the
        ' running scrolled position.
        box.X += left
        box.Y = location
        location = location + box.Height

        If (location < top) Then Continue For

        ' The optional callbacks see the same on-screen box as the item, before and after it
        ' draws.
        If (Not delegatePreRenderItem Is Nothing) Then delegatePreRenderItem(m_items(i), box)
        m_items(i).RenderItem(graphics, box)
        If (Not delegatePostRenderItem Is Nothing) Then delegatePostRenderItem(m_items(i), box)
      Next
    End Sub

#End Region

    ''' <summary>
    ''' Hidden from editor completion. For Each still works through it and enumerates the underlying
    ''' list directly.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
      Return m_items.GetEnumerator
    End Function
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return m_items.GetEnumerator
    End Function

  End Class

End Namespace
