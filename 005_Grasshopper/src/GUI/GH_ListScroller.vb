' A user control that draws a vertical list of text items and lets the user scroll it by dragging
' with the left mouse button. Items are stacked in rows of ItemHeight pixels. Their rectangles are
' rebuilt on every background paint and drawn shifted by the current offset. Mouse down arms a
' drag, and mouse move turns it into scrolling once the pointer has moved more than 10 pixels,
' adding the vertical movement to the offset cached at that moment. OnSelectedItemChanged raises
' SelectedIndexChanged with the current item's name and index packed in
' GH_ListScrollerChangedEventArgs.
Namespace Grasshopper.GUI
Public Class GH_ListScroller
  Inherits UserControl

#Region "Private chunks"
  ''' <summary>
  ''' Holds an item's display text and the rectangle it occupies; the rectangle starts empty and is
  ''' filled in by RebuildItemRegions.
  ''' </summary>
  Protected Class GH_ListItem
    Public Sub New()
      m_region = Rectangle.Empty
    End Sub
    Public m_name As String
    Public m_region As Rectangle
  End Class

#End Region

#Region "Member variables"
  Protected m_Items As List(Of GH_ListItem) = New List(Of GH_ListItem)
  ''' <summary>
  ''' Zero-based index into m_Items of the selected item; OnSelectedItemChanged reads
  ''' m_Items(m_Index), so it must point at an existing item whenever that is called.
  ''' </summary>
  Protected m_Index As Integer
  Protected m_AllowWrap As Boolean = False
  ''' <summary>
  ''' -1 means not measured yet; the ItemHeight getter replaces any value of zero or less with a
  ''' measured height on first read.
  ''' </summary>
  Protected m_ItemHeight As Integer = -1
#End Region

#Region "Events"
  Public Event SelectedIndexChanged(ByVal sender As GH_ListScroller, ByVal e As GH_ListScrollerChangedEventArgs)
#End Region

#Region "Event Callers"
  ''' <summary>
  ''' The item name and index are read at call time, and bIntermediate is passed through unchanged
  ''' as the event's Intermediate flag.
  ''' </summary>
  Public Sub OnSelectedItemChanged(ByVal bIntermediate As Boolean)
    Dim ev As GH_ListScrollerChangedEventArgs = New GH_ListScrollerChangedEventArgs(m_Items(m_Index).m_name, m_Index, bIntermediate)
    RaiseEvent SelectedIndexChanged(Me, ev)
  End Sub
#End Region

#Region "Item Management"
  Public Sub AddItem(ByVal sItem As String)
    Dim itm As GH_ListItem = New GH_ListItem
    itm.m_name = sItem
    m_Items.Add(itm)
  End Sub
  ''' <summary>
  ''' Reads True only when the first item is named exactly "Item I". Setting either value clears all
  ''' items first, and True then fills in ten sample entries.
  ''' </summary>
  Public Property DebugItems() As Boolean
    Get
      If m_Items.Count = 0 Then Return False
      If m_Items(0).m_name = "Item I" Then Return True
      Return False
    End Get
    Set(ByVal value As Boolean)
      m_Items.Clear()
      If value = True Then
        AddItem("Item I")
        AddItem("Item II")
        AddItem("Item III")
        AddItem("Item IV")
        AddItem("Item V")
        AddItem("Item VI")
        AddItem("Item VII")
        AddItem("Item VIII")
        AddItem("Item IX")
        AddItem("Item X")
      End If
    End Set
  End Property
  Protected Sub RebuildItemRegions()
    For i As Integer = 0 To m_Items.Count - 1
      ' Rows are stacked from y = 0 and span the full control width; with ItemHeight 15 the item
      ' at index 3 gets the rectangle (0, 45, Width, 15).
      m_Items(i).m_region = New Rectangle(0, ItemHeight * i, Width, ItemHeight)
    Next
  End Sub
  <System.ComponentModel.Category("Appearance")> _
       <System.ComponentModel.Description("Index of currently selected item")> _
       <System.ComponentModel.RefreshProperties(System.ComponentModel.RefreshProperties.All)> _
  Public Property SelectedIndex() As Integer

    Get
      Return m_Index
    End Get
    Set(ByVal value As Integer)
      ' Clamps into 0..Count-1, so 12 becomes 9 with ten items; on an empty list the Min step
      ' leaves -1. Only a repaint follows, no event is raised here.
      value = Math.Max(value, 0)
      value = Math.Min(value, m_Items.Count - 1)
      m_Index = value
      Refresh()
    End Set
  End Property
  <System.ComponentModel.Category("Appearance")> _
       <System.ComponentModel.Description("Allow wrapping of the item list.")> _
  Public Property WrapItems() As Boolean
    Get
      Return m_AllowWrap
    End Get
    Set(ByVal value As Boolean)
      m_AllowWrap = value
      Refresh()
    End Set
  End Property
  <System.ComponentModel.Category("Appearance")> _
       <System.ComponentModel.Description("Height (in pixels) of each item")> _
  Public Property ItemHeight() As Integer
    Get
      ' The measured height of a sample string in the control's Font is rounded by Convert.ToInt32
      ' and padded by 2, so a height of 13.4 gives 15; the result is cached for later reads.
      If m_ItemHeight <= 0 Then
        Dim size As SizeF = Kernel.GH_FontServer.MeasureString("ABCDEFGH", Font)
        m_ItemHeight = Convert.ToInt32(size.Height) + 2
      End If
      Return m_ItemHeight
    End Get
    Set(ByVal value As Integer)
      ' A request equal to the stored value is ignored; otherwise it is raised to at least the
      ' measured text height plus 2, so asking for 10 when text measures 13 pixels yields 15.
      If value <> m_ItemHeight Then
        Dim size As SizeF = Kernel.GH_FontServer.MeasureString("ABCDEFGH", Font)
        value = Math.Max(value, Convert.ToInt32(size.Height) + 2)
        m_ItemHeight = value
        Refresh()
      End If
    End Set
  End Property
#End Region

#Region "Offset Management"
  ''' <summary>
  ''' Offset value at the moment dragging began; during a drag the offset is recomputed from this
  ''' value plus the total movement since mouse down, so repeated move events do not accumulate.
  ''' </summary>
  Protected s_offset_cache As Integer = 0
  Protected s_offset As Integer = 0
  Protected m_mousedown As Point
  Protected m_mousemove As Point
  Protected m_mousedrag As GH_DragPhase = GH_DragPhase.None
  ''' <summary>
  ''' Offset is overloaded: this Function reads the scroll offset and the Sub of the same name below
  ''' sets it.
  ''' </summary>
  Protected Function Offset() As Integer
    Return s_offset
  End Function
  Protected Function OffsetCache() As Integer
    Return s_offset_cache
  End Function
  Protected Sub Offset(ByVal nOffset As Integer)
    s_offset = nOffset
  End Sub
  Protected Sub SetOffsetCache()
    s_offset_cache = s_offset
  End Sub
  Protected Enum GH_DragPhase
    None = 0
    DragStart = 1
    Dragging = 2

  End Enum
#End Region

#Region "Rendering"
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    e.Graphics.Clear(BackColor)

    ' Regions are rebuilt on every paint so changes to Width, ItemHeight or the item list show
    ' without further calls; text is drawn in black at x = 10, shifted down by the offset.
    RebuildItemRegions()
    For i As Integer = 0 To m_Items.Count - 1
      e.Graphics.DrawString(m_Items(i).m_name, Font, Brushes.Black, 10, m_Items(i).m_region.Y + Offset())
    Next
  End Sub
  ''' <summary>
  ''' Overriding without calling the base method means the Paint event is not raised; all list
  ''' drawing is done in OnPaintBackground.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

  End Sub
#End Region

#Region "Interactivity"
  Private Sub GH_ListScroller_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    Select Case e.Button
      Case Windows.Forms.MouseButtons.Left
        m_mousedown = e.Location
        ' Only the left button arms a drag; scrolling does not start until MouseMove sees enough
        ' vertical movement.
        m_mousedrag = GH_DragPhase.DragStart
    End Select
  End Sub
  Private Sub GH_ListScroller_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    Dim delta As Integer
    Select Case e.Button
      Case Windows.Forms.MouseButtons.Left
        If m_mousedrag <> GH_DragPhase.None Then
          ' The delta is measured from the press point, not the previous move: pressing at y = 50,
          ' moving to 58 keeps DragStart, while moving to 65 switches to Dragging and sets the
          ' offset to the cached value plus 15.
          delta = e.Y - m_mousedown.Y
          If m_mousedrag = GH_DragPhase.DragStart AndAlso Math.Abs(delta) > 10 Then
            m_mousedrag = GH_DragPhase.Dragging
            ' The current offset is cached once, at the switch to Dragging, as the base for all
            ' later deltas of this drag.
            SetOffsetCache()
          End If
          If m_mousedrag = GH_DragPhase.Dragging Then
            m_mousemove = e.Location
            Offset(OffsetCache() + delta)
            Refresh()
          End If
        End If
    End Select
  End Sub
  Private Sub GH_ListScroller_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp

  End Sub
#End Region

End Class

''' <summary>
''' Carrier for SelectedIndexChanged: the values are fixed by the constructor and exposed only
''' through read-only properties.
''' </summary>
Public Class GH_ListScrollerChangedEventArgs
  Inherits System.EventArgs

  Public ReadOnly Property Item() As String
    Get
      Return m_item
    End Get
  End Property
  Public ReadOnly Property Index() As Integer
    Get
      Return m_index
    End Get
  End Property
  Public ReadOnly Property Intermediate() As Boolean
    Get
      Return m_bIntermediate
    End Get
  End Property
  Sub New(ByVal nItem As String, ByVal nIndex As Integer, ByVal bIntermediate As Boolean)
    m_item = nItem
    m_index = nIndex
    m_bIntermediate = bIntermediate
  End Sub
  Protected m_item As String
  Protected m_index As Integer
  Protected m_bIntermediate As Boolean
End Class
End Namespace
