Option Strict On
Imports Grasshopper.GUI.Canvas

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.RemotePanel
  ''' <summary>
  ''' A named, coloured and foldable group of items in a remote control panel layout. The title
  ''' bar holds the fold icon and the name; the items stack below it at their desired heights.
  ''' </summary>
  Public Class RcpGroup
    Inherits RcpItem

    Private ReadOnly _items As New List(Of IRcpItem)
    Private _name As String = "Group"
    Private _colour As Color = SystemColors.ControlDark
    Private _expanded As Boolean = True

    ''' <summary>Space between the title bar, the items and the group edges.</summary>
    Public Shared ReadOnly ItemPadding As Int32 = Global_Proc.UiAdjust(4)
    ''' <summary>Height of the title bar.</summary>
    Public Shared ReadOnly TitleHeight As Int32 = Global_Proc.UiAdjust(20)

#Region "Properties"
    Public Property Name As String
      Get
        Return _name
      End Get
      Set(value As String)
        _name = value
      End Set
    End Property
    Public Property Colour As Color
      Get
        Return _colour
      End Get
      Set(value As Color)
        _colour = value
      End Set
    End Property

    Public ReadOnly Property Expanded As Boolean
      Get
        Return _expanded
      End Get
    End Property
    Public Sub Expand()
      _expanded = True
    End Sub
    Public Sub Collapse()
      _expanded = False
    End Sub
    Public Sub Toggle()
      _expanded = Not _expanded
    End Sub
#End Region

#Region "Items"
    Public ReadOnly Property Items As IEnumerable(Of IRcpItem)
      Get
        Return _items
      End Get
    End Property
    Public ReadOnly Property ItemCount As Int32
      Get
        Return _items.Count
      End Get
    End Property

    Public Sub AddItem(item As IRcpItem)
      If item Is Nothing Then Return
      _items.Add(item)
    End Sub
    Public Sub AddItem(item As IRcpItem, index As Int32)
      If item Is Nothing Then Return
      _items.Insert(Math.Max(0, Math.Min(index, _items.Count)), item)
    End Sub
    Public Function RemoveItem(item As IRcpItem) As Boolean
      Return _items.Remove(item)
    End Function

    ''' <summary>
    ''' Puts a place holder of the same size where the item sits, so the item can be dragged
    ''' away while the other items keep their places.
    ''' </summary>
    Public Sub ReplaceItem(item As IRcpItem)
      Dim index As Int32 = _items.IndexOf(item)
      If index < 0 Then Return
      _items(index) = New RcpPlaceHolder(item.Bounds)
    End Sub
    Public Sub RemovePlaceHolders()
      _items.RemoveAll(Function(item) TypeOf item Is RcpPlaceHolder)
    End Sub

    ''' <summary>
    ''' Gets the item under a point, or Nothing. A folded group shows no items.
    ''' </summary>
    Public Function ItemAt(pt As Point) As IRcpItem
      If Not _expanded Then Return Nothing
      For Each item In _items
        If item.Bounds.Contains(pt) Then Return item
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Finds where an item dropped at a point would go. Index equals ItemCount when it would go
    ''' after the last item. A folded group takes no items.
    ''' </summary>
    Public Function ImpliedInsertionIndex(pt As Point, ByRef distance As Double, ByRef index As Int32) As Boolean
      If Not _expanded Then Return False
      distance = Double.MaxValue
      index = -1

      If _items.Count = 0 Then
        distance = PointDistance(pt, ContentRectangle)
        index = 0
        Return True
      End If

      For i As Int32 = 0 To _items.Count - 1
        Dim d As Double = PointDistance(pt, _items(i).Bounds)
        If d < distance Then
          distance = d
          index = i
        End If
      Next
      ' Below the middle of the nearest item the drop goes after it.
      Dim box As Rectangle = _items(index).Bounds
      If pt.Y > box.Y + box.Height \ 2 Then index += 1
      Return True
    End Function
    Private Shared Function PointDistance(pt As Point, box As Rectangle) As Double
      Dim closest As Point = GH_GraphicsUtil.BoxClosestPoint(pt, box)
      Dim dx As Double = closest.X - pt.X
      Dim dy As Double = closest.Y - pt.Y
      Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Public Overrides Sub OnDelete()
      For Each item In _items
        item.OnDelete()
      Next
    End Sub
#End Region

#Region "Layout"
    Public ReadOnly Property TitleRectangle As Rectangle
      Get
        Return New Rectangle(Bounds.X, Bounds.Y, Bounds.Width, TitleHeight)
      End Get
    End Property
    Public ReadOnly Property IconRectangle As Rectangle
      Get
        Return New Rectangle(Bounds.X, Bounds.Y, TitleHeight, TitleHeight)
      End Get
    End Property
    Public ReadOnly Property NameRectangle As Rectangle
      Get
        Return New Rectangle(Bounds.X + TitleHeight, Bounds.Y, Math.Max(0, Bounds.Width - TitleHeight), TitleHeight)
      End Get
    End Property
    ''' <summary>
    ''' The area below the title bar that holds the items; empty while the group is folded.
    ''' </summary>
    Public ReadOnly Property ContentRectangle As Rectangle
      Get
        If Not _expanded Then Return New Rectangle(Bounds.X, Bounds.Y + TitleHeight, Bounds.Width, 0)
        Return Rectangle.FromLTRB(Bounds.Left + ItemPadding, Bounds.Top + TitleHeight + ItemPadding, Bounds.Right - ItemPadding, Math.Max(Bounds.Top + TitleHeight + ItemPadding, Bounds.Bottom - ItemPadding))
      End Get
    End Property

    Public Overrides ReadOnly Property DesiredHeight As Integer
      Get
        If Not _expanded Then Return TitleHeight
        Dim height As Int32 = TitleHeight + 2 * ItemPadding
        ' An empty group keeps room for a drop.
        If _items.Count = 0 Then Return height + Global_Proc.UiAdjust(12)
        For Each item In _items
          height += DesiredItemHeight(item)
        Next
        Return height
      End Get
    End Property
    Private Shared Function DesiredItemHeight(item As IRcpItem) As Int32
      Dim rcp = TryCast(item, RcpItem)
      If rcp Is Nothing Then Return item.Bounds.Height
      Return rcp.DesiredHeight
    End Function

    ''' <summary>
    ''' Stacks the items inside the content rectangle at their desired heights.
    ''' </summary>
    Public Sub LayoutItems()
      Dim content As Rectangle = ContentRectangle
      Dim y As Int32 = content.Top
      For Each item In _items
        Dim h As Int32 = DesiredItemHeight(item)
        item.Bounds = New Rectangle(content.X, y, content.Width, h)
        y += h
      Next
    End Sub
#End Region

#Region "Rendering"
    Public Overrides Sub Render(graphics As Graphics)
      Dim fill As New SolidBrush(_colour)
      graphics.FillRectangle(fill, Bounds)
      fill.Dispose()

      If _expanded Then
        Dim content As Rectangle = ContentRectangle
        Dim back As New SolidBrush(NormalFill)
        graphics.FillRectangle(back, content)
        back.Dispose()
        Dim clip As Region = graphics.Clip
        graphics.SetClip(content)
        For Each item In _items
          item.Render(graphics)
        Next
        graphics.Clip = clip
        graphics.DrawRectangle(Pens.Black, content)
      End If

      Dim icon As Bitmap
      If _expanded Then
        icon = My.Resources.Res_GUI.Expanded_11x11
      Else
        icon = My.Resources.Res_GUI.Collapsed_11x11
      End If
      GH_GraphicsUtil.RenderCenteredIcon(graphics, IconRectangle, icon)
      icon.Dispose()

      Dim text As Brush = If(_colour.GetBrightness() > 0.5, Brushes.Black, Brushes.White)
      graphics.DrawString(_name, GH_FontServer.StandardBold, text, NameRectangle, GH_TextRenderingConstants.NearCenter)
      graphics.DrawRectangle(Pens.Black, Bounds)
    End Sub
#End Region
  End Class
End Namespace
