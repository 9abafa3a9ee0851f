' Flows equally sized child controls left to right in rows that wrap at the panel's width, placed
' in a pixel layout. Changes to Items are copied into that layout and trigger a relayout, which is
' skipped until the panel has loaded. OnLoad forces the first pass, and width changes relayout
' only when the column count changes.
Imports System.Collections.ObjectModel
Imports sd = System.Drawing
Imports System.Linq

Namespace Grasshopper.GUI.EtoControls
  Friend Class IconGridLayout
    Inherits Eto.Forms.Panel
    ''' <summary>
    ''' Column count from the last size change, not a pixel width.
    ''' </summary>
    Dim lastWidth As Integer?
    Private layout As New Eto.Forms.PixelLayout
    Private m_ItemSize As Eto.Drawing.Size = New Eto.Drawing.Size(64, 64)
    Private m_ItemPadding As Eto.Drawing.Padding = New Eto.Drawing.Padding(8)

    Public Property ItemSize As Eto.Drawing.Size
      Get
        Return m_ItemSize
      End Get
      Set(ByVal value As Eto.Drawing.Size)
        m_ItemSize = value
      End Set
    End Property

    Public Property ItemPadding As Eto.Drawing.Padding
      Get
        Return m_ItemPadding
      End Get
      Set(ByVal value As Eto.Drawing.Padding)
        m_ItemPadding = value
      End Set
    End Property

    Private _Items As Collection(Of Eto.Forms.Control)
    Public ReadOnly Property Items As Collection(Of Eto.Forms.Control)
      Get
        Return _Items
      End Get
    End Property

    ''' <summary>
    ''' Applies every insert, remove, clear or replace to both the list and the pixel layout, then
    ''' relays out; Parent must be set before the first change.
    ''' </summary>
    Private Class IconCollection
      Inherits Collection(Of Eto.Forms.Control)

      Public Property Parent As IconGridLayout

      Protected Overrides Sub InsertItem(index As Integer, item As Eto.Forms.Control)
        MyBase.InsertItem(index, item)
        Parent.layout.Add(item, 0, 0)
        Parent.PerformLayout(False)
      End Sub

      Protected Overrides Sub RemoveItem(index As Integer)
        Dim oldItem = Me(index)
        MyBase.RemoveItem(index)
        Parent.layout.Remove(oldItem)
        Parent.PerformLayout(False)
      End Sub

      Protected Overrides Sub ClearItems()
        Parent.layout.RemoveAll()
        MyBase.ClearItems()
        Parent.PerformLayout(False)
      End Sub

      Protected Overrides Sub SetItem(index As Integer, item As Eto.Forms.Control)
        Dim oldItem = Me(index)
        Parent.layout.Remove(oldItem)
        MyBase.SetItem(index, item)
        Parent.layout.Add(item, 0, 0)
        Parent.PerformLayout(False)
      End Sub
    End Class

    Public Sub New()
      MyBase.New()

      Content = layout
      _Items = New IconCollection() With {.Parent = Me}
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
      MyBase.OnLoad(e)
      PerformLayout(True)
    End Sub

    Private Sub PerformLayout(force As Boolean)
      ' Item edits made before loading do nothing here; the forced pass from OnLoad places them.
      If Not force AndAlso Not Me.Loaded Then Return
      layout.SuspendLayout()
      Dim location As New Eto.Drawing.Point(0, 0)
      Dim baseSize = ItemSize + ItemPadding.Size
      Dim padLocation As New Eto.Drawing.Point(ItemPadding.Left, ItemPadding.Top)
      Dim clientArea = Me.Size
      For Each item In Items
        item.Size = ItemSize
        ' Wraps only when the row already has an item, so a panel narrower than one cell still
        ' shows one item per row. With 80-pixel cells and width 250, the fourth item would end at
        ' 320, so it wraps.
        If location.X > 0 AndAlso location.X + baseSize.Width > clientArea.Width Then
          location.X = 0 : location.Y += baseSize.Height
        End If
        layout.Move(item, location + padLocation)
        location.X += baseSize.Width
      Next
      ' Adds the last row's height; with no items the minimum height stays zero.
      If Items.Count > 0 Then location.Y += baseSize.Height
      MinimumSize = New Eto.Drawing.Size(MinimumSize.Width, location.Y)
      layout.ResumeLayout()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
      MyBase.OnSizeChanged(e)
      ' Integer division truncates, so 250 / 80 = 3.125 gives 3 columns.
      Dim newWidth = Width \ (ItemSize.Width + ItemPadding.Horizontal)
      If Not lastWidth.HasValue OrElse lastWidth.Value <> newWidth Then
        If Not lastWidth.HasValue Then
          lastWidth = newWidth
          PerformLayout(True)
        Else
          lastWidth = newWidth
          ' After the first size change, relayout is deferred through the application's async
          ' queue rather than run inside the resize event.
          Eto.Forms.Application.Instance.AsyncInvoke(Sub() PerformLayout(True))
        End If
      End If
    End Sub
  End Class
End Namespace
