' Shows the groups of an RcpLayout as a vertical stack in a panel scrolled by a docked vertical
' scroll bar, and handles the mouse in two modes. In normal mode, mouse events are routed to the
' items inside the groups. In edit mode, which Ctrl+double-click toggles, groups and items can be
' dragged to reorder them, dropped off the panel to delete them, or renamed from a right-click
' menu. Every mouse handler first moves Y into content space by subtracting the scroll offset, and
' painting applies the same offset as a transform, so hit tests and drawing share one coordinate
' system. A drag is armed on mouse down, starts on the first move and is committed or discarded on
' mouse up, after which WipeAllDragData resets it. LayoutGroups restacks the groups by their
' current vertical centres, so a group being dragged makes the others close up around a gap, and
' each paint pass reports the total content height back to the scroll bar.
Option Strict On
Option Explicit On
Imports Rhino.ApplicationSettings
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas


Namespace Grasshopper.GUI.RemotePanel
  Public Class RcpLayoutControl : Inherits GH_DoubleBufferedPanel
    ''' <summary>
    ''' Added as a child control once the handle exists. Its ImpliedVerticalOffset shifts both mouse
    ''' coordinates and the paint transform, and its width is taken out of GroupBounds.
    ''' </summary>
    Private ReadOnly _scroll As New GH_VerticalScrollBar
    Private _editmode As Boolean = False
    Public Event EditModeChanged(sender As Object, e As EventArgs)
    Private _layout As RcpLayout
#Region "DragData"
    ''' <summary>
    ''' _dragItem is a whole RcpGroup during group drags and a single item during item drags.
    ''' _dragOffset is the cursor position minus the item's top-left at mouse down, so the item
    ''' keeps its grip point instead of jumping to the cursor.
    ''' </summary>
    Private _dragMode As DragMode = DragMode.None
    Private _dragItem As IRcpItem
    Private _dragOffset As Size
    ''' <summary>
    ''' Target group and item slot for an item drop, recomputed on every move while an item is
    ''' dragged.
    ''' </summary>
    Private _dragInsert As RcpIndex = Nothing
    ''' <summary>
    ''' Gap reserved for a dragged group. Only LayoutGroups sets it, and painting draws it.
    ''' </summary>
    Private _dragHint As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Item that answered Capture in normal mode. It receives every later mouse event on its own
    ''' until it answers Release.
    ''' </summary>
    Private _activeItem As IRcpItem = Nothing
#End Region
    ''' <summary>
    ''' Group or label that a right-click menu edits. Each menu callback TryCasts it, so a callback
    ''' meant for the other kind does nothing.
    ''' </summary>
    Private _menuTarget As Object
    Private Shared ReadOnly GroupPadding As Int32 = Global_Proc.UiAdjust(4)
    Private Shared ReadOnly GroupInsertSpace As Int32 = Global_Proc.UiAdjust(16)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only repaints, because the scroll offset is read at paint time.
    ''' </summary>
    Private Sub Scroll_RatioChanged(sender As GH_VerticalScrollBar, ratio As Double)
      Invalidate()
    End Sub

    Private Sub RcpLayoutControl_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
      _scroll.Dock = DockStyle.Right
      _scroll.Width = 12
      _scroll.Padding = New Padding(0, 1, 1, 1)
      _scroll.ForeColor = SystemColors.ControlDark
      _scroll.ScreenHeight = Height
      Controls.Add(_scroll)
      AddHandler _scroll.ScrollRatioChanged, AddressOf Scroll_RatioChanged
    End Sub

    Private Sub RcpLayoutControl_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed

    End Sub

    Public ReadOnly Property ScrollBar As GH_VerticalScrollBar
      Get
        Return _scroll
      End Get
    End Property

    ''' <summary>
    ''' Acts only on a real change. Listeners are notified before the background colour switches to
    ''' show the mode.
    ''' </summary>
    Public Property EditMode As Boolean
      Get
        Return _editmode
      End Get
      Set(value As Boolean)
        If _editmode <> value Then
          _editmode = value
          RaiseEvent EditModeChanged(Me, New EventArgs)

          If _editmode Then
            BackColor = Color.Orange
          Else
            BackColor = SystemColors.Control
          End If
          _scroll.BackColor = BackColor

          Invalidate()
        End If
      End Set
    End Property
    ''' <summary>
    ''' Detaches from the old layout and its document before attaching to the new one, so the old
    ''' layout can no longer trigger repaints of this control, and then restacks the groups.
    ''' </summary>
    Public Property RcpLayout As RcpLayout
      Get
        Return _layout
      End Get
      Set(value As RcpLayout)
        If _layout IsNot value Then
          If _layout IsNot Nothing Then
            RemoveHandler _layout.LayoutChanged, AddressOf Me.LayoutChanged
            If _layout.Document IsNot Nothing Then RemoveHandler _layout.Document.SolutionStart, AddressOf Me.SolutionStart
            _layout = Nothing
          End If

          _layout = value

          If _layout IsNot Nothing Then
            AddHandler _layout.LayoutChanged, AddressOf Me.LayoutChanged
            If _layout.Document IsNot Nothing Then AddHandler _layout.Document.SolutionStart, AddressOf Me.SolutionStart
          End If

          LayoutGroups()
        End If
      End Set
    End Property
    ''' <summary>
    ''' Raised by the layout when its contents change, so the groups are restacked before the
    ''' repaint.
    ''' </summary>
    Private Sub LayoutChanged(sender As Object, e As RcpLayoutEventArgs)
      LayoutGroups()
      Invalidate()
    End Sub
    Private Sub SolutionStart(sender As Object, e As GH_SolutionEventArgs)
      Invalidate()
    End Sub

    ''' <summary>
    ''' Picks the group with the largest Bounds.Bottom. On a tie the earlier group is kept, and an
    ''' empty layout gives Nothing.
    ''' </summary>
    Public ReadOnly Property BottomMostGroup As RcpGroup
      Get
        If RcpLayout Is Nothing Then Return Nothing

        Dim out_group As RcpGroup = Nothing
        Dim lowest_y As Int32 = Int32.MinValue
        For Each group As RcpGroup In RcpLayout
          Dim group_y As Int32 = group.Bounds.Bottom
          If group_y > lowest_y Then
            lowest_y = group_y
            out_group = group
          End If
        Next

        Return out_group
      End Get
    End Property
    ''' <summary>
    ''' Client area minus the scroll bar, inset by GroupPadding on every side. For example, a
    ''' 300x500 client with a 12 px bar and a padding of 4 gives X=4, Y=4, width 280, height 492.
    ''' </summary>
    Private ReadOnly Property GroupBounds As Rectangle
      Get
        Dim bounds As Rectangle = ClientRectangle
        bounds.Width -= _scroll.Width

        bounds.Inflate(-GroupPadding, -GroupPadding)
        Return bounds
      End Get
    End Property
    ''' <summary>
    ''' Groups are stacked in the order of their current vertical centres, not their list order.
    ''' While a group is dragged, its cursor-driven bounds decide where it sorts, and the others are
    ''' placed above and below the gap. The hint is cleared first so a stale gap is never drawn.
    ''' </summary>
    Public Sub LayoutGroups()
      _dragHint = Rectangle.Empty
      If _layout Is Nothing Then Return
      If _layout.Count = 0 Then Return

      Dim bounds As Rectangle = GroupBounds
      Dim cu_bottom As Int32 = bounds.Top
      Dim nx_bottom As Int32 = bounds.Top
      Dim cu_left As Int32 = bounds.Left
      Dim cu_right As Int32 = bounds.Right

      ' The key is Y plus half the height, for example Y=100 and height 40 give 120. Array.Sort
      ' reorders the index array to match the sorted keys.
      Dim all_indices(0 To _layout.Count - 1) As Int32
      Dim all_keys(0 To _layout.Count - 1) As Int32
      For i As Int32 = 0 To _layout.Count - 1
        all_indices(i) = i
        all_keys(i) = _layout(i).Bounds.Y + Convert.ToInt32(0.5 * _layout(i).Bounds.Height)
      Next
      Array.Sort(all_keys, all_indices)

      For Each index As Int32 In all_indices
        Dim group = _layout(index)
        ' Width is applied before DesiredHeight is read. The group is then placed at the running
        ' bottom, its items are laid out, and GroupPadding is added below it.
        If Not group Is _dragItem Then
          Dim test_bounds = group.Bounds
          test_bounds.Width = bounds.Width
          group.Bounds = test_bounds

          nx_bottom = cu_bottom + group.DesiredHeight
          group.Bounds = Rectangle.FromLTRB(cu_left, cu_bottom, cu_right, nx_bottom)
          group.LayoutItems()
          nx_bottom += GroupPadding
          cu_bottom = nx_bottom

        ElseIf IsDeleteImplied() = False Then
          nx_bottom = cu_bottom + GroupInsertSpace
          _dragHint = Rectangle.FromLTRB(cu_left, cu_bottom, cu_right, nx_bottom - 2)
          cu_bottom = nx_bottom

        End If
      Next

      Invalidate()
    End Sub

    ''' <summary>
    ''' The test rectangle keeps the client width but runs from Y=-100 down to TargetHeight+100 in
    ''' content coordinates. A dragged thing means deletion only when its bounds miss that band
    ''' entirely. For example, in a 300 px wide panel an item whose left edge is dragged to X=310
    ''' counts as deleted.
    ''' </summary>
    Private Function IsDeleteImplied() As Boolean
      Dim client_rec = ClientRectangle
      client_rec.Y = -100
      client_rec.Height = _scroll.TargetHeight + 200

      If _dragMode = DragMode.GroupDragging AndAlso _dragItem IsNot Nothing Then
        Dim item_rec = _dragItem.Bounds
        Return Not client_rec.IntersectsWith(item_rec)

      ElseIf _dragMode = DragMode.ItemDragging AndAlso _dragItem IsNot Nothing Then
        Dim item_rec = _dragItem.Bounds
        Return Not client_rec.IntersectsWith(item_rec)

      Else
        Return False
      End If
    End Function
    Private Sub RcpGroupListControl_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
      LayoutGroups()
    End Sub

    ''' <summary>
    ''' Also strips placeholders from all groups, which may raise an ItemRemoved layout change.
    ''' </summary>
    Private Sub WipeAllDragData()
      _dragMode = DragMode.None
      _dragItem = Nothing
      _dragOffset = New Size(0, 0)
      _dragInsert = Nothing
      _dragHint = Rectangle.Empty
      RemoveAllPlaceHolders()
    End Sub
    ''' <summary>
    ''' Each press starts by clearing any earlier drag state. In edit mode a left press on a group
    ''' title arms a group drag before an item drag is tried. In normal mode a captured item gets
    ''' the event alone. Otherwise each item in the groups under the cursor is offered the event in
    ''' turn: Ignore passes it to the next item, Capture stores the item, and Handled or Release
    ''' stops the search.
    ''' </summary>
    Private Sub RcpGroupListControl_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
      'Negotiate transform
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - _scroll.ImpliedVerticalOffset, e.Delta)
      WipeAllDragData()

      If EditMode Then
        If e.Button = MouseButtons.Left Then
          If TryBeginGroupDrag(e.Location) Then Return
          If TryBeginItemDrag(e.Location) Then Return
        End If

      Else
        If _activeItem IsNot Nothing Then
          Dim response = _activeItem.MouseDown(e)
          If response = GH_ObjectResponse.Release Then _activeItem = Nothing
          Return
        End If

        If RcpLayout IsNot Nothing Then
          For Each group In RcpLayout
            If group.Bounds.Contains(e.Location) = False Then Continue For
            For Each item In group.Items
              Dim response = item.MouseDown(e)
              Select Case response
                Case GH_ObjectResponse.Ignore
                  Continue For
                Case GH_ObjectResponse.Capture
                  _activeItem = item
                  Return
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                  Return
              End Select
            Next
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' Only the title rectangle starts a group drag. It only arms the drag, so a plain click does
    ''' not move anything.
    ''' </summary>
    Private Function TryBeginGroupDrag(pt As Point) As Boolean
      If RcpLayout Is Nothing Then Return False

      For i As Int32 = 0 To _layout.Count - 1
        If _layout(i).TitleRectangle.Contains(pt) Then
          _dragMode = DragMode.GroupCanDrag
          _dragItem = _layout(i)
          _dragOffset = New Size(pt.X - _dragItem.Bounds.X, pt.Y - _dragItem.Bounds.Y)
          Return True
        End If
      Next

      Return False
    End Function
    Private Function TryBeginItemDrag(pt As Point) As Boolean
      If RcpLayout Is Nothing Then Return False

      For i As Int32 = 0 To _layout.Count - 1
        If _layout(i).Bounds.Contains(pt) Then
          Dim item = _layout(i).ItemAt(pt)
          If item IsNot Nothing Then
            _dragMode = DragMode.ItemCanDrag
            _dragItem = item
            _dragOffset = New Size(pt.X - _dragItem.Bounds.X, pt.Y - _dragItem.Bounds.Y)
            Return True
          End If
        End If
      Next

      Return False
    End Function
    ''' <summary>
    ''' The first move turns an armed drag into a real one. Outside edit mode, the same routing as
    ''' in MouseDown applies.
    ''' </summary>
    Private Sub RcpGroupListControl_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
      'Negotiate transform
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - _scroll.ImpliedVerticalOffset, e.Delta)

      If EditMode Then
        If _dragMode = DragMode.GroupCanDrag Then
          _dragMode = DragMode.GroupDragging
        End If

        If _dragMode = DragMode.GroupDragging Then
          ' The group follows the cursor minus the grip offset. Then LayoutGroups restacks the
          ' other groups around it. The bounds are applied again and the group's own items are
          ' laid out, because LayoutGroups skips the dragged group.
          Dim group_bounds = _dragItem.Bounds
          group_bounds.X = e.X - _dragOffset.Width
          group_bounds.Y = e.Y - _dragOffset.Height
          _dragItem.Bounds = group_bounds

          LayoutGroups()

          _dragItem.Bounds = group_bounds
          CType(_dragItem, RcpGroup).LayoutItems()
          Invalidate()
          Return
        End If

        ' On the first move of an item drag, the dragged item is passed to ReplaceItem in every
        ' group before dragging proper begins. Whatever placeholders this leaves are stripped
        ' later by RemoveAllPlaceHolders.
        If _dragMode = DragMode.ItemCanDrag Then
          For Each group In _layout
            group.ReplaceItem(_dragItem)
          Next
          _dragMode = DragMode.ItemDragging
          Invalidate()
        End If

        If _dragMode = DragMode.ItemDragging Then
          ' The item follows the cursor, and the drop target is recomputed for the new position.
          Dim item_bounds = _dragItem.Bounds
          item_bounds.X = e.X - _dragOffset.Width
          item_bounds.Y = e.Y - _dragOffset.Height
          _dragItem.Bounds = item_bounds

          _dragInsert = FindDragInsertIndex(e.Location)

          Invalidate()
          Return
        End If

      Else
        If _activeItem IsNot Nothing Then
          Dim response = _activeItem.MouseMove(e)
          If response = GH_ObjectResponse.Release Then _activeItem = Nothing
          Return
        End If

        If RcpLayout IsNot Nothing Then
          For Each group In RcpLayout
            If group.Bounds.Contains(e.Location) = False Then Continue For
            For Each item In group.Items
              Dim response = item.MouseMove(e)
              Select Case response
                Case GH_ObjectResponse.Ignore
                  Continue For
                Case GH_ObjectResponse.Capture
                  _activeItem = item
                  Return
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                  Return
              End Select
            Next
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' Each group reports whether it accepts the point, how far away it is, and the slot to use,
    ''' and the nearest group wins. Because the test is strictly less-than, ties go to the earlier
    ''' group. For example, group 0 at distance 30 with slot 2 and group 1 at distance 12 with slot
    ''' 0 give (1, 0). If no group accepts, the result is Nothing.
    ''' </summary>
    Private Function FindDragInsertIndex(pt As Point) As RcpIndex
      If RcpLayout Is Nothing Then Return Nothing

      Dim group_index As Int32 = -1
      Dim insert_index As Int32 = -1
      Dim group_distance As Double = Double.MaxValue
      For i As Int32 = 0 To _layout.Count - 1
        Dim this_distance As Double = 0.0
        Dim this_index As Int32 = -1
        If _layout(i).ImpliedInsertionIndex(pt, this_distance, this_index) = True Then
          If this_distance < group_distance Then
            group_distance = this_distance
            group_index = i
            insert_index = this_index
          End If
        End If
      Next

      If group_index < 0 Then Return Nothing
      If insert_index < 0 Then Return Nothing

      Return New RcpIndex(group_index, insert_index)
    End Function

    ''' <summary>
    ''' An item dropped off the panel is deleted. Otherwise it is inserted at the computed slot. A
    ''' group dropped off the panel is deleted and removed from the layout. Any other group drop
    ''' needs no extra step, because once _dragItem is cleared LayoutGroups sorts that group by
    ''' where it was dropped. Armed drags that never moved fall through to the final wipe.
    ''' </summary>
    Private Sub RcpGroupListControl_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
      'Negotiate transform
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - _scroll.ImpliedVerticalOffset, e.Delta)

      If EditMode Then
        Select Case _dragMode
          Case DragMode.ItemDragging
            If IsDeleteImplied() Then
              _dragItem.OnDelete()
              RemoveAllPlaceHolders()
            Else
              InsertDragItem()
            End If

            WipeAllDragData()
            LayoutGroups()
            Invalidate()

          Case DragMode.GroupDragging
            If IsDeleteImplied() Then
              _dragItem.OnDelete()
              _layout.Remove(CType(_dragItem, RcpGroup))
              _layout.OnLayoutChanged(RcpLayoutKind.GroupRemoved)
            End If

            WipeAllDragData()
            LayoutGroups()
            Invalidate()
        End Select
        WipeAllDragData()

      Else
        ' A captured item's release is always followed by a repaint, even if the item keeps the
        ' capture.
        If _activeItem IsNot Nothing Then
          Dim response = _activeItem.MouseUp(e)
          If response = GH_ObjectResponse.Release Then _activeItem = Nothing
          Invalidate()
          Return
        End If

        If RcpLayout IsNot Nothing Then
          For Each group In RcpLayout
            If group.Bounds.Contains(e.Location) = False Then Continue For
            For Each item In group.Items
              Dim response = item.MouseUp(e)
              Select Case response
                Case GH_ObjectResponse.Ignore
                  Continue For
                Case GH_ObjectResponse.Capture
                  _activeItem = item
                  Return
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                  Return
              End Select
            Next
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' A left click on a group icon toggles that group in either mode. A right click in edit mode
    ''' builds a menu for a group title (name box and colour picker) or for a label item (text box).
    ''' The menu is only shown if something was added to it.
    ''' </summary>
    Private Sub RcpGroupListControl_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
      'Negotiate transform
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - _scroll.ImpliedVerticalOffset, e.Delta)

      If RcpLayout IsNot Nothing Then
        If e.Button = MouseButtons.Left Then
          For Each group In RcpLayout
            If group.IconRectangle.Contains(e.Location) Then
              WipeAllDragData()
              group.Toggle()
              LayoutGroups()
              Return
            End If
          Next
        End If

        'Rename?
        If EditMode AndAlso e.Button = MouseButtons.Right Then
          _menuTarget = Nothing

          Dim menu As New ToolStripDropDownMenu
          For Each group In RcpLayout
            If group.TitleRectangle.Contains(e.Location) Then
              _menuTarget = group
              GH_DocumentObject.Menu_AppendTextItem(menu, group.Name, AddressOf GroupNameKeyDown, AddressOf GroupNameTextChanged, False)
              GH_DocumentObject.Menu_AppendColourPicker(menu, group.Colour, AddressOf GroupColourChanged)
              Exit For
            ElseIf group.ContentRectangle.Contains(e.Location) Then
              For Each item In group.Items
                If item.Bounds.Contains(e.Location) = False Then Continue For
                If TypeOf (item) Is RcpLabelItem Then
                  Dim lbl = CType(item, RcpLabelItem)
                  _menuTarget = lbl
                  GH_DocumentObject.Menu_AppendTextItem(menu, lbl.Text, AddressOf LabelTextKeyDown, AddressOf LabelTextChanged, False)
                  Exit For
                End If
              Next
            End If
          Next
          If menu.Items.Count > 0 Then menu.Show(Cursor.Position)
          Return
        End If
      End If

      ' In edit mode, clicks are not routed to items.
      If EditMode Then Return

      If _activeItem IsNot Nothing Then
        Dim response = _activeItem.MouseClick(e)
        If response = GH_ObjectResponse.Release Then _activeItem = Nothing
        Return
      End If

      If RcpLayout IsNot Nothing Then
        For Each group In RcpLayout
          If group.Bounds.Contains(e.Location) = False Then Continue For
          For Each item In group.Items
            Dim response = item.MouseClick(e)
            Select Case response
              Case GH_ObjectResponse.Ignore
                Continue For
              Case GH_ObjectResponse.Capture
                _activeItem = item
                Return
              Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                Return
            End Select
          Next
        Next
      End If
    End Sub

    ''' <summary>
    ''' The name has already been updated on every keystroke. Enter just closes the menu, while
    ''' Escape restores the text the box opened with.
    ''' </summary>
    Private Sub GroupNameKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Dim group = TryCast(_menuTarget, RcpGroup)
      If group Is Nothing Then Return

      If e.KeyCode = Keys.Enter Then
        sender.CloseEntireMenuStructure()
        Invalidate()
      ElseIf e.KeyCode = Keys.Escape Then
        group.Name = sender.OriginalText
        sender.CloseEntireMenuStructure()
        Invalidate()
      End If
    End Sub

    Private Sub GroupNameTextChanged(sender As GH_MenuTextBox, text As String)
      Dim group = TryCast(_menuTarget, RcpGroup)
      If group Is Nothing Then Return

      group.Name = text
      Invalidate()
    End Sub

    Private Sub GroupColourChanged(sender As GH_ColourPicker, e As Base.GH_ColourPickerEventArgs)
      Dim group = TryCast(_menuTarget, RcpGroup)
      If group Is Nothing Then Return

      group.Colour = e.Colour
      Invalidate()
    End Sub

    ''' <summary>
    ''' On Escape, the restored label text is announced through OnLayoutChanged rather than a plain
    ''' repaint, so the layout's change notification drives the relayout.
    ''' </summary>
    Private Sub LabelTextKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Dim lbl = TryCast(_menuTarget, RcpLabelItem)
      If lbl Is Nothing Then Return

      If e.KeyCode = Keys.Enter Then
        sender.CloseEntireMenuStructure()
        Invalidate()
      ElseIf e.KeyCode = Keys.Escape Then
        lbl.Text = sender.OriginalText
        sender.CloseEntireMenuStructure()
        RcpLayout.OnLayoutChanged()
      End If
    End Sub
    ''' <summary>
    ''' Takes the text from the box itself, not from the text argument, and announces a layout
    ''' change after every edit.
    ''' </summary>
    Private Sub LabelTextChanged(sender As GH_MenuTextBox, text As String)
      Dim lbl = TryCast(_menuTarget, RcpLabelItem)
      If lbl Is Nothing Then Return

      lbl.Text = sender.Text
      RcpLayout.OnLayoutChanged()
    End Sub

    ''' <summary>
    ''' Ctrl+left double-click switches edit mode wherever it lands, so it is checked before the
    ''' coordinate shift. A double-click on a group name toggles that group in either mode.
    ''' </summary>
    Private Sub RcpGroupListControl_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
      If e.Button = MouseButtons.Left AndAlso Control.ModifierKeys = Keys.Control Then
        EditMode = Not EditMode

        Invalidate()
        Return
      End If

      'Negotiate transform
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - _scroll.ImpliedVerticalOffset, e.Delta)

      'Toggle?
      If RcpLayout IsNot Nothing Then
        For Each group In RcpLayout
          If group.NameRectangle.Contains(e.Location) Then
            WipeAllDragData()
            group.Toggle()
            LayoutGroups()
            Return
          End If
        Next
      End If

      If EditMode Then Return

      If _activeItem IsNot Nothing Then
        Dim response = _activeItem.MouseDoubleClick(e)
        If response = GH_ObjectResponse.Release Then _activeItem = Nothing
        Return
      End If

      If RcpLayout IsNot Nothing Then
        For Each group In RcpLayout
          If group.Bounds.Contains(e.Location) = False Then Continue For
          For Each item In group.Items
            Dim response = item.MouseDoubleClick(e)
            Select Case response
              Case GH_ObjectResponse.Ignore
                Continue For
              Case GH_ObjectResponse.Capture
                _activeItem = item
                Return
              Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                Return
            End Select
          Next
        Next
      End If
    End Sub

    ''' <summary>
    ''' Compares each group's item count before and after stripping placeholders, and raises one
    ''' ItemRemoved change only if at least one group lost an item.
    ''' </summary>
    Private Sub RemoveAllPlaceHolders()
      If _layout Is Nothing Then Return

      Dim removed As Boolean = False
      For i As Int32 = 0 To _layout.Count - 1
        Dim count_b = _layout(i).ItemCount
        _layout(i).RemovePlaceHolders()
        Dim count_a = _layout(i).ItemCount

        If count_a <> count_b Then removed = True
      Next
      If removed Then _layout.OnLayoutChanged(RcpLayoutKind.ItemRemoved)
    End Sub

#Region "Painting"
    ''' <summary>
    ''' Because the base method is not called, Paint event handlers are not run. All drawing happens
    ''' in OnPaintBackground.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
      'Prevent double painting.
    End Sub
    ''' <summary>
    ''' Draws in layers: the resting groups, then the insertion hints, then the dragged group with a
    ''' rounded shadow on top, then a dragged item on a white card with a shadow and a black frame.
    ''' Without a layout, or with an empty one, only a centred message is drawn.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
      e.Graphics.Clear(RcpItem.RhinoColour(PaintColor.PanelBackground))

      If _layout Is Nothing Then
        Dim brush As New SolidBrush(GH_GraphicsUtil.OffsetColour(BackColor, -100))
        e.Graphics.DrawString("No document loaded", Font, brush, ClientRectangle, GH_TextRenderingConstants.CenterCenter)
        brush.Dispose()
        Return
      End If
      If _layout.Count = 0 Then
        Dim brush As New SolidBrush(GH_GraphicsUtil.OffsetColour(BackColor, -100))
        e.Graphics.DrawString("No RCP layout", Font, brush, ClientRectangle, GH_TextRenderingConstants.CenterCenter)
        brush.Dispose()
        Return
      End If

      ' Shifting the transform by the scroll offset lines drawing up with the shifted mouse
      ' coordinates used by the handlers.
      Dim t As Drawing2D.Matrix = e.Graphics.Transform
      t.Translate(0, _scroll.ImpliedVerticalOffset)
      e.Graphics.Transform = t

      'Calculate total height
      Dim height As Int32 = 0
      If _layout.Count > 0 Then
        For i As Int32 = 0 To _layout.Count - 1
          height += _layout(i).Bounds.Height
          height += GroupPadding
        Next
        For i As Int32 = 0 To _layout.Count - 1
          If _dragItem IsNot _layout(i) Then
            _layout(i).Render(e.Graphics)
          End If
        Next

        'Obtain insertion hint
        If _dragMode = DragMode.ItemDragging AndAlso _dragInsert IsNot Nothing AndAlso IsDeleteImplied() = False Then
          DrawHint(e.Graphics, ItemInsertHint())
        End If
        If _dragHint.IsEmpty = False Then DrawHint(e.Graphics, _dragHint)

        For i As Int32 = 0 To _layout.Count - 1
          If _dragItem Is _layout(i) Then
            DrawShadow(e.Graphics, _dragItem.Bounds, 3)
            _layout(i).Render(e.Graphics)
            Exit For
          End If
        Next
        If _dragMode = DragMode.ItemDragging AndAlso _dragItem IsNot Nothing Then
          DrawShadow(e.Graphics, _dragItem.Bounds, 0)
          e.Graphics.FillRectangle(Brushes.White, _dragItem.Bounds)
          _dragItem.Render(e.Graphics)
          e.Graphics.DrawRectangle(Pens.Black, _dragItem.Bounds)
        End If
      End If

      e.Graphics.ResetTransform()

      _scroll.ScreenHeight = GroupBounds.Height
      _scroll.TargetHeight = height
    End Sub
    ''' <summary>
    ''' The texture brush is moved to the rectangle's corner so the tiled bands start at the hint's
    ''' top-left rather than at the origin.
    ''' </summary>
    Private Sub DrawHint(graphics As Graphics, rec As Rectangle)
      If rec.IsEmpty Then Return

      Dim tex As Bitmap = My.Resources.Res_CanvasToolbar.BlackYellowBands_16x16
      Dim brush As New TextureBrush(tex, Drawing2D.WrapMode.Tile)
      brush.TranslateTransform(rec.X, rec.Y)

      graphics.FillRectangle(brush, rec)
      graphics.DrawRectangle(Pens.Black, rec)

      brush.Dispose()
      tex.Dispose()
    End Sub
    ''' <summary>
    ''' The outline is shifted 1 px right and down and stroked repeatedly with widening, mostly
    ''' transparent black pens. The overlapping strokes build up darker nearer the outline and fade
    ''' outwards.
    ''' </summary>
    Private Sub DrawShadow(graphics As Graphics, rec As Rectangle, radius As Int32)
      rec.Offset(1, 1)

      Dim path As Drawing2D.GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(rec, radius)
      For i As Int32 = Global_Proc.UiAdjust(1) To Global_Proc.UiAdjust(8) Step Global_Proc.UiAdjust(1)
        Dim pen As New Pen(Color.FromArgb(15, Color.Black), i)
        pen.LineJoin = Drawing2D.LineJoin.Round
        graphics.DrawPath(pen, path)
        pen.Dispose()
      Next

      path.Dispose()
    End Sub
    ''' <summary>
    ''' Returns the rectangle marking where a dropped item would go. The slot may equal ItemCount,
    ''' which means appending. An empty group marks its whole content area, and a placeholder marks
    ''' its own bounds. Slot 0 gives an ItemPadding-high strip above the first item, and the last
    ''' slot gives a strip below the last item (Math.Min keeps the lookup in range). Any other slot
    ''' gives the gap between items, for example a previous bottom of 80 and a next top of 88 give
    ''' Y=80 with height 8.
    ''' </summary>
    Private Function ItemInsertHint() As Rectangle
      If _dragMode <> DragMode.ItemDragging Then Return Rectangle.Empty
      If _layout Is Nothing Then Return Rectangle.Empty
      If _dragInsert Is Nothing Then Return Rectangle.Empty
      If _dragInsert.Group < 0 Then Return Rectangle.Empty
      If _dragInsert.Group >= _layout.Count Then Return Rectangle.Empty

      Dim group = _layout(_dragInsert.Group)
      If group Is Nothing Then Return Rectangle.Empty

      If _dragInsert.Item < 0 Then Return Rectangle.Empty
      If _dragInsert.Item > group.ItemCount Then Return Rectangle.Empty

      If group.ItemCount = 0 Then Return group.ContentRectangle

      Dim this_item = group.Items.ElementAt(Math.Min(_dragInsert.Item, group.ItemCount - 1))
      Dim this_rec = this_item.Bounds
      If TypeOf (this_item) Is RcpPlaceHolder Then Return this_rec

      If _dragInsert.Item = 0 Then
        this_rec.Height = RcpGroup.ItemPadding
        this_rec.Y -= RcpGroup.ItemPadding
        Return this_rec

      ElseIf _dragInsert.Item = group.ItemCount Then
        this_rec.Y = this_rec.Bottom
        this_rec.Height = RcpGroup.ItemPadding
        Return this_rec

      Else
        Dim prev_item = group.Items.ElementAt(_dragInsert.Item - 1)
        Dim prev_rec = prev_item.Bounds
        If TypeOf (prev_item) Is RcpPlaceHolder Then Return prev_rec

        this_rec.Height = this_rec.Y - prev_rec.Bottom
        this_rec.Y = prev_rec.Bottom
        Return this_rec
      End If
    End Function
    ''' <summary>
    ''' Applies the same range checks as ItemInsertHint. An empty group gets the item appended
    ''' without a slot. Leftover placeholders are still removed when MouseUp wipes the drag data.
    ''' </summary>
    Private Function InsertDragItem() As Boolean
      If _layout Is Nothing Then Return False
      If _dragInsert Is Nothing Then Return False
      If _dragInsert Is Nothing Then Return False
      If _dragInsert.Group < 0 Then Return False
      If _dragInsert.Group >= _layout.Count Then Return False

      Dim group = _layout(_dragInsert.Group)
      If group Is Nothing Then Return False

      If _dragInsert.Item < 0 Then Return False
      If _dragInsert.Item > group.ItemCount Then Return False

      If group.ItemCount = 0 Then
        group.AddItem(_dragItem)
        Return True
      End If

      group.AddItem(_dragItem, _dragInsert.Item)
      RemoveAllPlaceHolders()
      Return True
    End Function
#End Region

#Region "Drag State Machine"
    ''' <summary>
    ''' The CanDrag states are set on mouse down and become the Dragging states on the first mouse
    ''' move. Item values and group values are kept in separate ranges.
    ''' </summary>
    Private Enum DragMode
      None = 0
      ItemCanDrag = 1
      ItemDragging = 2

      GroupCanDrag = 10
      GroupDragging = 11
    End Enum
#End Region
  End Class
End Namespace
