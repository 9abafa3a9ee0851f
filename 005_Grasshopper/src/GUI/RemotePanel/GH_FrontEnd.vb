' Shows a document's remote-panel proxy as a vertical stack of collapsible groups, each holding
' nodes published by document objects, and writes the layout back to the document. Loading
' rebuilds the groups from the proxy. Layout methods set target rectangles on m_stack, whose
' Stack_Update callback copies in-between rectangles into the groups, and Stack_Complete saves the
' proxy. Mouse handlers move every Y coordinate into content space using the scroll bar offset,
' then run one of three drags (group reorder, node move, right-button scroll) or pass the event on
' to groups and nodes. m_groups and m_stack are parallel lists that must stay in the same order
' and length.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Layout
Imports Grasshopper.GUI.Stacks
Imports Grasshopper.Kernel
Namespace Grasshopper.GUI.RemotePanel
  Partial Public Class GH_FrontEnd
    Inherits GH_DoubleBufferedPanel
    Implements IGH_ParentControl

    ''' <summary>
    ''' Docked on the right in HandleCreated. Its ImpliedVerticalOffset moves mouse Y into content
    ''' space and also shifts the paint transform.
    ''' </summary>
    Private m_scroll As New GH_VerticalScrollBar
    Private m_document As GH_Document
    Private m_canvas As GH_Canvas

    ''' <summary>
    ''' Only when this is True can a left-button press start a group or node drag. It is toggled by
    ''' a Ctrl+left double-click.
    ''' </summary>
    Private m_edit_mode As Boolean = False
    ''' <summary>
    ''' Index i here always matches element i in m_stack. AddGroup, RemoveGroup and ClearGroups
    ''' update both lists, and the layout methods read both with the same index.
    ''' </summary>
    Private m_groups As New List(Of GH_Group)
    Private Delegate Sub delegate_template()
    ''' <summary>
    ''' Holds Invalidate as a parameterless delegate.
    ''' </summary>
    Private delegate_refresh As delegate_template = AddressOf Me.Invalidate

    ''' <summary>
    ''' Holds one rectangle per group. SetOwner in HandleCreated wires it to Stack_Update for
    ''' in-between rectangles and to Stack_Complete when a move finishes.
    ''' </summary>
    Private WithEvents m_stack As New GH_Stack(20, 200)

    ''' <summary>
    ''' A mouse down sets a predrag value, and the first mouse move promotes it to the matching
    ''' active value. A mouse up while still in predrag is treated as a possible click.
    ''' </summary>
    Private Enum GH_DragMode
      none = 0
      content_predrag = 1
      content = 2
      container_predrag = 10
      container = 11
      node_predrag = 20
      node = 21
    End Enum
    ''' <summary>
    ''' Created on every mouse down and fed each move. On mouse up, a Deviation below 2 marks the
    ''' gesture as a click and not a drag.
    ''' </summary>
    Private m_drag_info As GH_MouseTracker
    Private m_drag_mode As GH_DragMode = GH_DragMode.none
    ''' <summary>
    ''' Set only for a group drag. An index of -1 means no group is being dragged, which
    ''' Layout_ByPosition and painting both check.
    ''' </summary>
    Private m_drag_group_info As GH_DragInfo
    Private m_drag_group_index As Integer = -1
    ''' <summary>
    ''' Screen cursor position and scroll offset at the start of a right-button scroll; each move
    ''' adds the screen Y delta to the offset.
    ''' </summary>
    Private m_drag_content_start As Point
    Private m_drag_content_offset As Integer
    ''' <summary>
    ''' Node-drag state. The preview bitmap belongs to this control and WipeAllDragData disposes it;
    ''' the placeholder keeps the drop slot in the target group.
    ''' </summary>
    Private m_drag_node As GH_Node
    Private m_drag_node_offset As Size
    Private m_drag_node_preview As Bitmap
    Private m_drag_node_placeholder As GH_PlaceHolder

    ''' <summary>
    ''' The element that captured the mouse. It gets every forwarded event, even outside its bounds,
    ''' until it answers Release.
    ''' </summary>
    Private m_active_object As GH_Element

#Region "Constructor and disposal"
    Public Sub New()
      MyBase.New()
    End Sub
    ''' <summary>
    ''' Setup waits for the window handle. ScreenHeight starts as the full control height, and
    ''' SizeChanged later narrows it to GroupBounds.
    ''' </summary>
    Private Sub GH_FrontEnd_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
      'Init scroll bar
      m_scroll.Dock = DockStyle.Right
      m_scroll.Width = 16
      m_scroll.Padding = New Padding(3, 2, 2, 2)
      m_scroll.ForeColor = SystemColors.ControlDark
      m_scroll.ScreenHeight = Me.Height
      Me.Controls.Add(m_scroll)

      'Subscribe to scroll change event
      AddHandler m_scroll.ScrollRatioChanged, AddressOf Scroll_RatioChanged

      'Init stack
      m_stack.SetOwner(Me, AddressOf Me.Stack_Update, AddressOf Me.Stack_Complete)
    End Sub
    ''' <summary>
    ''' Any scroll change repaints right away, because painting applies the offset.
    ''' </summary>
    Private Sub Scroll_RatioChanged(ByVal sender As GH_VerticalScrollBar, ByVal ratio As Double)
      Me.Refresh()
    End Sub
#End Region

#Region "Document Access"
    ''' <summary>
    ''' Setting the same document does nothing. The outgoing document is unhooked and its groups are
    ''' saved into its proxy before the switch. Loading then runs even for Nothing, which clears the
    ''' panel.
    ''' </summary>
    Public Property Document() As GH_Document Implements IGH_ParentControl.Document
      Get
        Return m_document
      End Get
      Set(ByVal value As GH_Document)
        If m_document Is value Then Return

        If m_document IsNot Nothing Then
          RemoveHandler m_document.SolutionStart, AddressOf OnDocumentSolutionStart
          SaveRCPProxyToDocument()
          m_document = Nothing
        End If

        m_document = value
        If m_document IsNot Nothing Then AddHandler m_document.SolutionStart, AddressOf OnDocumentSolutionStart

        LoadRCPProxyFromDocument()
        Me.Invalidate()
      End Set
    End Property
    ''' <summary>
    ''' Repaints at each solution start so nodes can show new state.
    ''' </summary>
    Private Sub OnDocumentSolutionStart(sender As Object, e As GH_SolutionEventArgs)
      Me.Invalidate()
    End Sub
#End Region

#Region "I/O"
    ''' <summary>
    ''' Clears the groups first, so a missing document or proxy leaves the panel empty. Item ids
    ''' that can't be found, objects that aren't IGH_RCP_Aware, and Publish results of Nothing are
    ''' skipped, so a saved group may come back with fewer nodes. Collapse state is applied after
    ''' the nodes are appended. The closing Layout_ByPosition sets the stack targets.
    ''' </summary>
    Public Sub LoadRCPProxyFromDocument()

      'Clear the active group set.
      Me.ClearGroups()

      'Get the document and the proxy.
      If m_document Is Nothing Then Return
      Dim proxy As GH_RcpProxy = m_document.RemotePanelProxy
      If proxy Is Nothing Then Return

      'Translate the Proxy data into 'visual' data.
      For Each g As GH_RcpGroup In proxy.Groups
        Dim par As New GH_Group(Me)
        par.Area = g.Bounds
        par.Colour = g.Colour
        par.Name = g.Name
        For Each element_id As Guid In g.Items
          Dim element_obj As IGH_DocumentObject = m_document.FindObject(element_id, True)
          ' This empty branch skips ids that no longer resolve in the document.
          If element_obj Is Nothing Then
          ElseIf TypeOf (element_obj) Is IGH_RCP_Aware Then
            Dim rcp_element As IGH_RCP_Aware = TryCast(element_obj, IGH_RCP_Aware)
            Dim node As GH_Node = rcp_element.Publish(Me)
            If node Is Nothing Then Continue For
            par.AppendObject(node)
          End If
        Next
        If g.Collapsed Then
          par.Collapse()
        Else
          par.Expand()
        End If
        Me.AddGroup(par)
      Next

      Me.Layout_ByPosition()
    End Sub
    ''' <summary>
    ''' Builds a fresh proxy that replaces the document's old one. Each node is stored by its
    ''' OwnerID, the id that LoadRCPProxyFromDocument resolves again through FindObject.
    ''' </summary>
    Public Sub SaveRCPProxyToDocument()

      'Bail if we have no document target.
      If m_document Is Nothing Then Return

      'Start a new GH_RcpProxy object.
      Dim proxy As New GH_RcpProxy

      'Iterate over our physical groups and write data to the proxy.
      For Each G As GH_Group In Groups
        Dim headless_group As New GH_RcpGroup(G.Name, G.Colour, G.Collapsed, G.Area)
        proxy.Groups.Add(headless_group)
        For Each O As GH_Node In G.Objects
          headless_group.Items.Add(O.OwnerID)
        Next
      Next

      'Assign the proxy to the current document.
      m_document.RemotePanelProxy = proxy

    End Sub
#End Region

#Region "Groups"
    ''' <summary>
    ''' Setting this doesn't repaint; the double-click toggle calls Refresh itself.
    ''' </summary>
    Public Property EditMode() As Boolean Implements IGH_ParentControl.EditMode
      Get
        Return m_edit_mode
      End Get
      Set(ByVal value As Boolean)
        m_edit_mode = value
      End Set
    End Property
    ''' <summary>
    ''' Returns the live list. Adding or removing groups through it skips the handlers and m_stack,
    ''' which breaks index matching.
    ''' </summary>
    Public ReadOnly Property Groups() As List(Of GH_Group) Implements IGH_ParentControl.Groups
      Get
        Return m_groups
      End Get
    End Property

    ''' <summary>
    ''' The starting rectangle is full client width and 10 high, with Y at 10 × the current group
    ''' count. For example, with two groups already present the new one starts at Y 20; the layout
    ''' then moves it.
    ''' </summary>
    Public Overloads Sub AddGroup(ByVal group_name As String)
      Dim grp As New GH_Group(Me, group_name, New Rectangle(Me.ClientRectangle.X, 10 * m_groups.Count, Me.ClientRectangle.Width, 10))
      Me.AddGroup(grp)
    End Sub
    ''' <summary>
    ''' The stack element is appended at the same index as the group, which keeps the two lists
    ''' parallel.
    ''' </summary>
    Public Overloads Sub AddGroup(ByVal group As GH_Group)
      AddHandler group.LayoutExpired, AddressOf Group_LayoutExpired
      AddHandler group.DisplayExpired, AddressOf Group_DisplayExpired
      m_groups.Add(group)
      m_stack.AddElement(group.Area)
    End Sub
    ''' <summary>
    ''' A group not in the list is ignored; removal by index throws instead.
    ''' </summary>
    Public Overloads Sub RemoveGroup(ByVal group As GH_Group)
      Dim index As Integer = m_groups.IndexOf(group)
      If index < 0 Then Return
      Me.RemoveGroup(index)
    End Sub
    ''' <summary>
    ''' Removes the stack element at the same index so later indices still match.
    ''' </summary>
    Public Overloads Sub RemoveGroup(ByVal index As Integer)
      If index < 0 Then Throw New ArgumentOutOfRangeException("index")
      If index >= m_groups.Count Then Throw New ArgumentOutOfRangeException("index")
      RemoveHandler m_groups(index).LayoutExpired, AddressOf Group_LayoutExpired
      RemoveHandler m_groups(index).DisplayExpired, AddressOf Group_DisplayExpired
      m_groups.RemoveAt(index)
      m_stack.RemoveElement(index)
    End Sub
    ''' <summary>
    ''' Handlers are detached before the lists are emptied so cleared groups no longer call back
    ''' into this panel.
    ''' </summary>
    Public Sub ClearGroups()
      For Each g As GH_Group In m_groups
        RemoveHandler g.LayoutExpired, AddressOf Group_LayoutExpired
        RemoveHandler g.DisplayExpired, AddressOf Group_DisplayExpired
      Next
      m_stack.Clear()
      m_groups.Clear()
    End Sub

    Private Sub Group_DisplayExpired(ByVal sender As GH_Element)
      Me.Invalidate()
    End Sub
    ''' <summary>
    ''' A group whose desired size changed sets off a full re-layout.
    ''' </summary>
    Private Sub Group_LayoutExpired(ByVal sender As GH_Element)
      Me.Layout_ByPosition()
    End Sub
#End Region

#Region "Layout"
    ''' <summary>
    ''' Copies the stack's in-between rectangle i into group i and redraws at once. It relies on the
    ''' stack and group counts being equal.
    ''' </summary>
    Private Sub Stack_Update(ByVal sender As GH_Stack)
      For i As Integer = 0 To m_groups.Count - 1
        Dim element_position As Rectangle = sender.Element_Intermediate(i)
        m_groups(i).Area = element_position
      Next
      Me.Refresh()
    End Sub
    ''' <summary>
    ''' Saves after each finished stack move, so reorders, collapses and resizes reach the
    ''' document's proxy.
    ''' </summary>
    Private Sub Stack_Complete(ByVal sender As GH_Stack)
      Me.SaveRCPProxyToDocument()
    End Sub

    ''' <summary>
    ''' Client area less the scroll bar. For example, a client 300 wide gives groups 284.
    ''' </summary>
    Private ReadOnly Property GroupBounds() As Rectangle
      Get
        Dim bounds As Rectangle = Me.ClientRectangle
        bounds.Width = bounds.Width - m_scroll.Width
        Return bounds
      End Get
    End Property
    ''' <summary>
    ''' Keeps each group's current stack rectangle but swaps in its DesiredHeight, then lets
    ''' GH_GenericLayout stack them by list index. The last SetNewTarget argument is False for every
    ''' element.
    ''' </summary>
    Public Sub Layout_ByIndex()
      If m_groups Is Nothing Then Return
      If m_groups.Count = 0 Then Return

      Dim element_size As New List(Of Rectangle)(m_stack.Count)
      For i As Integer = 0 To m_stack.Count - 1
        Dim ebox As Rectangle = m_stack.Element_Intermediate(i)
        ebox.Height = m_groups(i).DesiredHeight
        element_size.Add(ebox)
      Next
      element_size = GH_GenericLayout.Vertical_ByIndex(Me.GroupBounds, element_size, True)

      For i As Integer = 0 To m_stack.Count - 1
        m_stack.SetNewTarget(i, element_size(i), False)
      Next
    End Sub
    ''' <summary>
    ''' Same height swap as Layout_ByIndex, but GH_GenericLayout arranges by current position and is
    ''' told which group is dragged. The dragged group's Y is then replaced by the drag box Y so it
    ''' follows the mouse. It is also the only element given False as the last SetNewTarget
    ''' argument.
    ''' </summary>
    Public Sub Layout_ByPosition()
      If m_groups Is Nothing Then Return
      If m_groups.Count = 0 Then Return

      Dim element_size As New List(Of Rectangle)(m_stack.Count)
      For i As Integer = 0 To m_stack.Count - 1
        Dim ebox As Rectangle = m_stack.Element_Intermediate(i)
        ebox.Height = m_groups(i).DesiredHeight
        element_size.Add(ebox)
      Next
      element_size = GH_GenericLayout.Vertical_ByPosition(Me.GroupBounds, element_size, True, m_drag_group_index)
      If (m_drag_group_index >= 0) AndAlso (m_drag_group_info Is Nothing = False) Then
        Dim ebox As Rectangle = element_size(m_drag_group_index)
        ebox.Y = m_drag_group_info.Box_Drag.Y
        element_size(m_drag_group_index) = ebox
      End If

      For i As Integer = 0 To m_stack.Count - 1
        m_stack.SetNewTarget(i, element_size(i), i <> m_drag_group_index)
      Next
    End Sub
#End Region

#Region "Event handling + SubObject handling"

    ''' <summary>
    ''' Resizes the stack container to the new group area and keeps the scroll bar's visible height
    ''' equal to it.
    ''' </summary>
    Private Sub GH_RcpFrontEnd_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
      m_stack.ResizeContainer(Me.GroupBounds, True, False)
      m_scroll.ScreenHeight = Me.GroupBounds.Height
    End Sub

#Region "Mouse and Drag Event Handling"
    ''' <summary>
    ''' Resets every drag field to its idle value and disposes the preview bitmap. It runs at the
    ''' start of every mouse down and on every mouse up path.
    ''' </summary>
    Private Sub WipeAllDragData()


      'Remove drag information.
      m_drag_mode = GH_DragMode.none
      m_drag_info = Nothing
      m_drag_node = Nothing
      m_drag_node_placeholder = Nothing
      If m_drag_node_preview IsNot Nothing Then
        m_drag_node_preview.Dispose()
        m_drag_node_preview = Nothing
      End If
      m_drag_group_info = Nothing
      m_drag_group_index = -1
      m_drag_content_start = Point.Empty
      m_drag_content_offset = 0

    End Sub
    ''' <summary>
    ''' Subtracting the scroll offset undoes the paint translation. For example, with offset 40 a
    ''' press at client Y 100 becomes content Y 60. Order matters: in edit mode a group bar grip
    ''' wins over a node under the pointer. With the right button, groups and nodes get the first
    ''' chance, and only if none handles it does a scroll predrag start. Outside edit mode a left
    ''' press starts no drag.
    ''' </summary>
    Private Sub GH_RCP_UI_FrontEnd_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

      'Immediately acknowlege mouse deltas in Y axis.
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - m_scroll.ImpliedVerticalOffset, e.Delta)

      'Initialize
      WipeAllDragData()
      m_drag_info = New GH_MouseTracker(e.Location)

      'Try edit first
      If Me.EditMode AndAlso e.Button = Windows.Forms.MouseButtons.Left AndAlso Me.BeginGroupDrag(e.Location) Then Return
      If Me.EditMode AndAlso e.Button = Windows.Forms.MouseButtons.Left AndAlso Me.BeginNodeDrag(e.Location) Then Return

      'Try content other
      If e.Button = Windows.Forms.MouseButtons.Right Then
        If Me.SubObjectMouseDown(e) Then Return
        m_drag_mode = GH_DragMode.content_predrag
        m_drag_content_start = Cursor.Position
        m_drag_content_offset = m_scroll.ImpliedVerticalOffset
      End If

    End Sub
    ''' <summary>
    ''' Every move is recorded before dispatch. In edit mode a group drag moves the drag box and
    ''' re-lays out. A node predrag is handed to InitNodeDrag, and a node drag then shows a
    ''' placeholder at the nearest slot. A scroll drag sets the offset to the start offset plus the
    ''' screen Y delta; for example, start offset 0 and a cursor 30 pixels lower gives 30. Scrolling
    ''' is checked after the edit-mode branches, so right-drag scrolling also works in edit mode.
    ''' </summary>
    Private Sub GH_RCP_UI_FrontEnd_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

      'Immediately acknowlege mouse deltas in Y axis.
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - m_scroll.ImpliedVerticalOffset, e.Delta)

      'Record mouse trace.
      If m_drag_info IsNot Nothing Then m_drag_info.Record(e.Location)

      'Behaviour depends on drag mode.
      If Me.EditMode Then

        'Elevate predrag to drag.

        If m_drag_mode = GH_DragMode.container_predrag Then m_drag_mode = GH_DragMode.container
        If m_drag_mode = GH_DragMode.container Then
          'Re-order groups.
          m_drag_group_info.Drag(e.Location)
          Me.Layout_ByPosition()
          Return
        ElseIf m_drag_mode = GH_DragMode.node_predrag Then
          InitNodeDrag(e.Location)
        End If

        If m_drag_mode = GH_DragMode.node Then

          'Find drop target.
          Dim group_index As Integer
          Dim node_index As Integer
          ' Placeholders are removed from every group before one is inserted again, so exactly one
          ' slot shows at a time.
          Me.RemoveAllPlaceHolders()
          If Me.NodeInsertionData(e.Location, group_index, node_index) Then
            ' A placeholder is reused only if its height still matches the dragged node's height;
            ' otherwise a new one is made.
            If (m_drag_node_placeholder Is Nothing = False) AndAlso (m_drag_node_placeholder.DesiredHeight <> m_drag_node.DesiredHeight) Then
              m_drag_node_placeholder = Nothing
            End If
            If m_drag_node_placeholder Is Nothing Then m_drag_node_placeholder = New GH_PlaceHolder(Me, m_drag_node.DesiredHeight)
            m_groups(group_index).InsertObject(m_drag_node_placeholder, node_index)
            m_groups(group_index).LayoutObjects()
          End If

          ', and change the layout.
          Me.Layout_ByPosition()
          Me.Refresh()

          Return
        End If

      End If

      If m_drag_mode = GH_DragMode.content_predrag Then m_drag_mode = GH_DragMode.content
      If m_drag_mode = GH_DragMode.content Then

        'Perform scroll.
        Dim delta As Integer = Cursor.Position.Y - m_drag_content_start.Y
        m_scroll.ImpliedVerticalOffset = m_drag_content_offset + delta
        Return

      End If

      'Immediately pass to subobject.
      Me.SubObjectMouseMove(e)

    End Sub
    ''' <summary>
    ''' Finished group or scroll drags just clear state and re-lay out. A node drag inserts the node
    ''' at the slot found again at the release point. Predrag and idle states fall through to the
    ''' click test, where a Deviation under 2 passes the release to groups and nodes.
    ''' </summary>
    Private Sub GH_RCP_UI_FrontEnd_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

      'Immediately acknowlege mouse deltas in Y axis.
      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - m_scroll.ImpliedVerticalOffset, e.Delta)

      'Behaviour depends on drag mode.
      Select Case m_drag_mode

        Case GH_DragMode.content, GH_DragMode.container
          'Apply dragged value.
          WipeAllDragData()
          Me.Layout_ByPosition()
          Me.Refresh()
          Return

        Case GH_DragMode.node

          'Find drop target.
          Dim group_index As Integer
          Dim node_index As Integer
          Me.RemoveAllPlaceHolders()
          If Me.NodeInsertionData(e.Location, group_index, node_index) Then
            m_groups(group_index).InsertObject(m_drag_node, node_index)
            m_groups(group_index).LayoutObjects()
          End If

          'Clean up and change the layout.
          WipeAllDragData()
          Me.Layout_ByPosition()
          Me.Refresh()
          Return

      End Select

      'No drag performed, this is a regular mouse click.
      If m_drag_info.Deviation < 2 Then
        WipeAllDragData()
        Me.SubObjectMouseUp(e)
      Else
        WipeAllDragData()
      End If

    End Sub
    ''' <summary>
    ''' While a drag mode is active, the click isn't passed to groups or nodes.
    ''' </summary>
    Private Sub GH_RCP_UI_FrontEnd_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseClick

      'It's difficult to pass a click event to an object.
      Select Case m_drag_mode

        Case GH_DragMode.content, GH_DragMode.container
          'Nop
          Return

        Case GH_DragMode.node
          'Already handled
          Return

      End Select

      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - m_scroll.ImpliedVerticalOffset, e.Delta)
      Me.SubObjectMouseClick(e)

    End Sub
    ''' <summary>
    ''' Ctrl must be the only modifier held. In that case the double-click toggles edit mode and is
    ''' not passed on.
    ''' </summary>
    Private Sub GH_RCP_UI_FrontEnd_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick

      If e.Button = Windows.Forms.MouseButtons.Left AndAlso Control.ModifierKeys = Keys.Control Then
        Me.EditMode = Not Me.EditMode
        Me.Refresh()
        Return
      End If

      e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y - m_scroll.ImpliedVerticalOffset, e.Delta)
      Me.SubObjectMouseDoubleClick(e)
    End Sub

#End Region

#Region "Drag and Drop"
    ''' <summary>
    ''' The first group whose bar text area contains the point is taken. The drag box starts as that
    ''' group's bar area, is kept vertical, and spans the full width with no height limit.
    ''' </summary>
    Private Function BeginGroupDrag(ByVal pt As Point) As Boolean

      'Find group under mouse.
      For i As Integer = 0 To m_groups.Count - 1

        'Check bar area.
        Dim grip_area As Rectangle = m_groups(i).BarTextArea
        If grip_area.Contains(pt) = False Then Continue For

        'We have our grip!
        m_drag_mode = GH_DragMode.container_predrag
        m_drag_group_index = i
        m_drag_group_info = New GH_DragInfo(pt, m_groups(i).BarArea)
        m_drag_group_info.Constraint = GH_Constraint.Vertical
        m_drag_group_info.Region = New Rectangle(0, 0, Me.Width, Integer.MaxValue)
        Return True
      Next

      Return False

    End Function
    ''' <summary>
    ''' Only reports that some group has a node under the point and sets node predrag. Which node is
    ''' picked is left to InitNodeDrag on the first move.
    ''' </summary>
    Private Function BeginNodeDrag(ByVal pt As Point) As Boolean

      For g As Integer = 0 To m_groups.Count - 1
        Dim item As Integer = m_groups(g).IndexAt(pt)
        If item < 0 Then Continue For
        m_drag_mode = GH_DragMode.node_predrag
        Return True
      Next

      Return False

    End Function

    ''' <summary>
    ''' A distance below 0.001 counts as a direct hit and returns at once. Otherwise the closest
    ''' slot over all groups wins, and on equal distances the earlier group is kept. It returns
    ''' False when no group reports a slot.
    ''' </summary>
    Private Function NodeInsertionData(ByVal pt As Point, ByRef container_index As Integer, ByRef node_index As Integer) As Boolean
      container_index = -1
      node_index = -1

      Dim found_dist As Double = Double.MaxValue

      For g As Integer = 0 To m_groups.Count - 1
        Dim dist As Double
        Dim item As Integer
        If m_groups(g).ObjectProximity(pt, dist, item) Then

          If dist < 0.001 Then
            container_index = g
            node_index = item
            Return True
          ElseIf dist < found_dist Then
            found_dist = dist
            container_index = g
            node_index = item
          End If
        End If
      Next

      Return (node_index >= 0)
    End Function
    Private Sub RemoveAllPlaceHolders()
      For g As Integer = 0 To m_groups.Count - 1
        m_groups(g).RemovePlaceHolders()
      Next
    End Sub

#End Region

#Region "SubObject handling"
    ''' <summary>
    ''' An active object takes the event and the result is True whatever it answers. Otherwise each
    ''' group is tried before its own nodes, in list order, and the first to handle it stops the
    ''' search. The four dispatchers below follow the same pattern.
    ''' </summary>
    Private Function SubObjectMouseDown(ByVal e As MouseEventArgs) As Boolean
      'If we have an active object, let it have this event.
      If m_active_object IsNot Nothing Then
        Me.SubObjectMouseDown(m_active_object, e)
        Return True
      End If

      'Iterate over all groups and all objects and forward mouse down.
      For Each g As GH_Group In m_groups
        If Me.SubObjectMouseDown(g, e) Then Return True
        For Each c As GH_Node In g.Objects
          If Me.SubObjectMouseDown(c, e) Then Return True
        Next
      Next

      'Not a single interested object.
      Return False
    End Function
    Private Function SubObjectMouseMove(ByVal e As MouseEventArgs) As Boolean
      'If we have an active object, let it have this event.
      If m_active_object IsNot Nothing Then
        Me.SubObjectMouseMove(m_active_object, e)
        Return True
      End If

      'Iterate over all groups and all objects and forward mouse move.
      For Each g As GH_Group In m_groups
        If Me.SubObjectMouseMove(g, e) Then Return True
        For Each c As GH_Node In g.Objects
          If Me.SubObjectMouseMove(c, e) Then Return True
        Next
      Next

      'Not a single interested object.
      Return False
    End Function
    Private Function SubObjectMouseUp(ByVal e As MouseEventArgs) As Boolean
      'If we have an active object, let it have this event.
      If m_active_object IsNot Nothing Then
        Me.SubObjectMouseUp(m_active_object, e)
        Return True
      End If

      'Iterate over all groups and all objects and forward mouse up.
      For Each g As GH_Group In m_groups
        If Me.SubObjectMouseUp(g, e) Then Return True
        For Each c As GH_Node In g.Objects
          If Me.SubObjectMouseUp(c, e) Then Return True
        Next
      Next

      'Not a single interested object.
      Return False
    End Function
    Private Function SubObjectMouseClick(ByVal e As MouseEventArgs) As Boolean
      'If we have an active object, let it have this event.
      If m_active_object IsNot Nothing Then
        Me.SubObjectMouseClick(m_active_object, e)
        Return True
      End If

      'Iterate over all groups and all objects and forward mouse click.
      For Each g As GH_Group In m_groups
        If Me.SubObjectMouseClick(g, e) Then Return True
        For Each c As GH_Node In g.Objects
          If Me.SubObjectMouseClick(c, e) Then Return True
        Next
      Next

      'Not a single interested object.
      Return False
    End Function
    Private Function SubObjectMouseDoubleClick(ByVal e As MouseEventArgs) As Boolean
      'If we have an active object, let it have this event.
      If m_active_object IsNot Nothing Then
        Me.SubObjectMouseDoubleClick(m_active_object, e)
        Return True
      End If

      'Iterate over all groups and all objects and forward mouse double click.
      For Each g As GH_Group In m_groups
        If Me.SubObjectMouseDoubleClick(g, e) Then Return True
        For Each c As GH_Node In g.Objects
          If Me.SubObjectMouseDoubleClick(c, e) Then Return True
        Next
      Next

      'Not a single interested object.
      Return False
    End Function

    ''' <summary>
    ''' The active object skips the hit test. Capture makes obj active and Release clears it, and
    ''' both count as handled; unknown responses count as ignored. The per-object handlers below map
    ''' responses the same way.
    ''' </summary>
    Private Function SubObjectMouseDown(ByVal obj As GH_Element, ByVal e As MouseEventArgs) As Boolean
      If obj Is Nothing Then Return False
      If obj IsNot m_active_object AndAlso obj.Contains(e.Location) = False Then Return False
      Select Case obj.RespondToMouseDown(e)
        Case GH_ObjectResponse.Ignore : Return False
        Case GH_ObjectResponse.Capture : m_active_object = obj : Return True
        Case GH_ObjectResponse.Release : m_active_object = Nothing : Return True
        Case GH_ObjectResponse.Handled : Return True
        Case Else : Return False
      End Select
    End Function
    Private Function SubObjectMouseMove(ByVal obj As GH_Element, ByVal e As MouseEventArgs) As Boolean
      If obj Is Nothing Then Return False
      If obj IsNot m_active_object AndAlso obj.Contains(e.Location) = False Then Return False
      Select Case obj.RespondToMouseMove(e)
        Case GH_ObjectResponse.Ignore : Return False
        Case GH_ObjectResponse.Capture : m_active_object = obj : Return True
        Case GH_ObjectResponse.Release : m_active_object = Nothing : Return True
        Case GH_ObjectResponse.Handled : Return True
        Case Else : Return False
      End Select
    End Function
    Private Function SubObjectMouseUp(ByVal obj As GH_Element, ByVal e As MouseEventArgs) As Boolean
      If obj Is Nothing Then Return False
      If obj IsNot m_active_object AndAlso obj.Contains(e.Location) = False Then Return False
      Select Case obj.RespondToMouseUp(e)
        Case GH_ObjectResponse.Ignore : Return False
        Case GH_ObjectResponse.Capture : m_active_object = obj : Return True
        Case GH_ObjectResponse.Release : m_active_object = Nothing : Return True
        Case GH_ObjectResponse.Handled : Return True
        Case Else : Return False
      End Select
    End Function
    Private Function SubObjectMouseClick(ByVal obj As GH_Element, ByVal e As MouseEventArgs) As Boolean
      If obj Is Nothing Then Return False
      If obj IsNot m_active_object AndAlso obj.Contains(e.Location) = False Then Return False
      Select Case obj.RespondToMouseClick(e)
        Case GH_ObjectResponse.Ignore : Return False
        Case GH_ObjectResponse.Capture : m_active_object = obj : Return True
        Case GH_ObjectResponse.Release : m_active_object = Nothing : Return True
        Case GH_ObjectResponse.Handled : Return True
        Case Else : Return False
      End Select
    End Function
    Private Function SubObjectMouseDoubleClick(ByVal obj As GH_Element, ByVal e As MouseEventArgs) As Boolean
      If obj Is Nothing Then Return False
      If obj IsNot m_active_object AndAlso obj.Contains(e.Location) = False Then Return False
      Select Case obj.RespondToMouseDoubleClick(e)
        Case GH_ObjectResponse.Ignore : Return False
        Case GH_ObjectResponse.Capture : m_active_object = obj : Return True
        Case GH_ObjectResponse.Release : m_active_object = Nothing : Return True
        Case GH_ObjectResponse.Handled : Return True
        Case Else : Return False
      End Select
    End Function

#End Region

#End Region

#Region "Painting"

    ''' <summary>
    ''' Renders the node into a bitmap of its own size. The transform moves the node's corner to the
    ''' origin, its client area is filled white, and a black border is drawn inset by its margin.
    ''' The bitmap is then padded by 5 on each side, given a drop shadow and an alpha multiply of
    ''' 0.8. The cursor offset grows by 5 on each axis to allow for the padding. The caller owns the
    ''' padded result.
    ''' </summary>
    Private Function CreateDragNodeThumb() As Bitmap

      'Return null if no active container.
      If m_drag_node Is Nothing Then Return Nothing

      'Render the Node into a bitmap.
      Dim bmp As New Bitmap(m_drag_node.Width, m_drag_node.Height, Imaging.PixelFormat.Format32bppArgb)
      Dim g As Graphics = Graphics.FromImage(bmp)
      g.Clear(Color.Transparent)
      Dim xform As Drawing2D.Matrix = g.Transform
      xform.Translate(-1 * m_drag_node.X, -1 * m_drag_node.Y)
      g.Transform = xform
      g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
      g.FillRectangle(Brushes.White, m_drag_node.ClientArea)
      m_drag_node.Render(g)
      g.ResetTransform()
      g.DrawRectangle(Pens.Black, New Rectangle(m_drag_node.Margin.Left, m_drag_node.Margin.Top, m_drag_node.Width - m_drag_node.Margin.Horizontal, m_drag_node.Height - m_drag_node.Margin.Vertical))
      m_drag_node_offset.Width = m_drag_node_offset.Width + 5
      m_drag_node_offset.Height = m_drag_node_offset.Height + 5

      Dim padded As Bitmap = Kernel.GH_MemoryBitmap.PadBitmap(bmp, New Padding(5), Color.FromArgb(0, 255, 255, 255))
      Dim memory As New Kernel.GH_MemoryBitmap(padded)
      memory.Filter_DropShadow(New Size(2, 2), 5, 0.8)
      memory.Filter_Multiply(Kernel.GH_BitmapChannel.A, 0.8)
      memory.Release(True)

      g.Dispose()
      bmp.Dispose()
      Return padded

    End Function
    ''' <summary>
    ''' All drawing happens here, translated by the scroll offset. The dragged group, or the last
    ''' group when none is dragged, is drawn last so it sits on top. The summed group heights become
    ''' the scroll bar's TargetHeight. The node preview is placed at the cursor minus its grab
    ''' offset, with the scroll offset taken off first because the transform adds it back.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

      'Clear background.
      e.Graphics.Clear(Me.BackColor)
      Dim xform As Drawing2D.Matrix = e.Graphics.Transform
      xform.Translate(0, m_scroll.ImpliedVerticalOffset)
      e.Graphics.Transform = xform

      Dim drag_offset As Integer = 0

      If m_groups Is Nothing = False AndAlso m_groups.Count > 0 Then
        Dim drag_index As Integer = m_groups.Count - 1
        If m_drag_group_index >= 0 Then drag_index = m_drag_group_index
        For i As Integer = 0 To m_groups.Count - 1
          drag_offset += m_groups(i).Height
          If i <> drag_index Then m_groups(i).Render(e.Graphics)
        Next
        m_groups(drag_index).Render(e.Graphics)
      End If

      If m_drag_mode = GH_DragMode.node AndAlso m_drag_node_preview Is Nothing = False Then
        'Render dragged node.
        Dim drop_point As Point = Me.PointToClient(Cursor.Position)
        drop_point.Y = drop_point.Y - m_scroll.ImpliedVerticalOffset
        e.Graphics.DrawImage(m_drag_node_preview, drop_point.X - m_drag_node_offset.Width, drop_point.Y - m_drag_node_offset.Height, m_drag_node_preview.Width, m_drag_node_preview.Height)
      End If

      e.Graphics.ResetTransform()

      m_scroll.TargetHeight = drag_offset

    End Sub

    ''' <summary>
    ''' Left empty so that only OnPaintBackground draws.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    End Sub
#End Region

  End Class
End Namespace
