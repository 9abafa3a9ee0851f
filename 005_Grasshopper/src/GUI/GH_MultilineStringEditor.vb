' Edits a list of IGH_GooProxy values as lines of text, one line per item, with a gutter panel
' beside the text box that draws a status icon per line and lets the user drag items to reorder or
' delete them. SetTargetType must run first: it stores m_type, which BoxToList duplicates for each
' typed line, and decides whether the box is editable. SetProxyList and the list tools write
' m_values into the box through ListToBox; the resulting TextChanged runs BoxToList, which
' rebuilds m_values from the text when the type is parsable. Two timers poll the selection and
' scroll position, raise SelectionChanged and repaint the gutter so icons stay aligned with the
' lines.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports System.Runtime.InteropServices

Namespace Grasshopper.GUI
Public Class GH_MultilineStringEditor

#Region " Class Members "

  ''' <summary>
  ''' Prototype value; every proxy built from typed text comes from a duplicate of it.
  ''' </summary>
  Private m_type As IGH_Goo
  ''' <summary>
  ''' True when the type's proxy can parse strings; this makes the text box editable and lets
  ''' BoxToList rebuild the list from text.
  ''' </summary>
  Private m_parsable As Boolean = False
  ''' <summary>
  ''' One entry per text line; a Nothing entry stands for an empty line.
  ''' </summary>
  Private m_values As New List(Of IGH_GooProxy)
  ''' <summary>
  ''' Gutter rectangles rebuilt on every paint, so m_grips(i) always belongs to m_values(i).
  ''' </summary>
  Private m_grips As New List(Of Rectangle)
#End Region

#Region " Events "

  Public Event EditorGotBusted(ByVal sender As GH_MultilineStringEditor)
  Private Sub OnBusted()
    RaiseEvent EditorGotBusted(Me)
  End Sub

  Public Event SelectionChanged(ByVal sender As GH_MultilineStringEditor, ByVal value As IGH_GooProxy)

  ''' <summary>
  ''' Proxy reported by the last SelectionChanged, so the event only fires when the selected item
  ''' actually changes.
  ''' </summary>
  Private m_last_event_object As IGH_GooProxy = Nothing
  Public Sub OnSelectionChanged()
    If (m_values.Count = 0) Then RaiseEvent SelectionChanged(Me, Nothing) : Exit Sub

    Dim index_start As Integer = txtLines.SelectionStart
    Dim index_end As Integer = index_start + txtLines.SelectionLength

    Dim line_start As Integer = LineFromCharIndex(index_start)
    Dim line_end As Integer = LineFromCharIndex(index_end)

    ' A selection that spans lines, or that lies past the last item, reports Nothing once and then
    ' stays quiet until a single valid line is selected again.
    If (line_start <> line_end) OrElse (line_end < 0) OrElse (line_start >= m_values.Count) Then
      If (m_last_event_object Is Nothing) Then Exit Sub
      m_last_event_object = Nothing
      RaiseEvent SelectionChanged(Me, Nothing)
      Exit Sub
    End If

    If (line_start < 0) Then _
    ASSERT(New Guid("{E350F3A2-9F6B-436b-80D5-86816F189A9E}"), "Selection index value too low")
    If (line_start >= m_values.Count) Then _
    ASSERT(New Guid("{19EC138C-0F42-4c4d-BDB3-47A3AE5B3995}"), "Selection index value too high")

    ' Example: a caret on the third line gives line_start = line_end = 2, so m_values(2) is
    ' reported unless it was already the last reported proxy.
    Dim prox As IGH_GooProxy = m_values(line_start)
    If (m_last_event_object Is prox) Then Exit Sub

    m_last_event_object = prox
    RaiseEvent SelectionChanged(Me, prox)
  End Sub

#End Region

#Region " Load/Read Targets "

  Public Sub SetTargetType(ByVal type As IGH_Goo)
    ' A null type or a type without a proxy raises EditorGotBusted instead of leaving the editor
    ' half set up.
    If (type Is Nothing) Then ASSERT(New Guid("{00431BED-DEDD-4476-B275-623E4260137F}"), "GH_MultilineStringEditor.SetTargetType() cannot be called with a null reference.")
    If (type Is Nothing) Then OnBusted() : Exit Sub
    m_type = type

    Dim prox As IGH_GooProxy = type.EmitProxy
    If (prox Is Nothing) Then OnBusted() : Exit Sub
    m_parsable = prox.IsParsable

    ' Non-parsable types are shown read-only, and only then does the whole-line selection timer
    ' run.
    txtLines.ReadOnly = Not m_parsable
    tmrSelection.Enabled = (Not m_parsable)

  End Sub
  ''' <summary>
  ''' Setting the text in ListToBox raises TextChanged, so for a parsable type the copied proxies
  ''' are immediately replaced by ones parsed from their own strings.
  ''' </summary>
  Public Sub SetProxyList(ByVal list As List(Of IGH_GooProxy))
    If (list Is Nothing) Then ASSERT(New Guid("{3075EE2C-9A4B-4b47-9CC7-869732AFA081}"), "MultiLineStringEditor cannot be loaded with a null proxy list") : OnBusted() : Exit Sub
    m_values.Clear()
    m_values.AddRange(list)
    ListToBox()
  End Sub
  ''' <summary>
  ''' Returns the editor's own list, so later edits in the box change what the caller holds.
  ''' </summary>
  Public Function GetProxyList() As List(Of IGH_GooProxy)
    Return m_values
  End Function

  Public Sub ListToBox()
    Dim txt As String = String.Empty
    For i As Integer = 0 To m_values.Count - 1
      If (m_values(i) Is Nothing) Then
        txt &= LF
      Else
        txt &= m_values(i).UserString & LF
      End If
    Next
    ' TrimEnd drops trailing empty lines, so trailing Nothing entries do not appear in the text:
    ' [a, Nothing, Nothing] becomes "a" with one line.
    txt = txt.TrimEnd

    txtLines.Text = txt
    pnlIcons.Refresh()
  End Sub
  Public Sub BoxToList()
    ' Read-only editors keep their loaded proxies; the text is only a view of them.
    If (m_parsable = False) Then Exit Sub
    m_values.Clear()

    Dim lines As String() = txtLines.Lines
    If (lines Is Nothing) Then Exit Sub

    For i As Integer = 0 To lines.Length - 1
      Dim text As String = lines(i)

      If (text.Length = 0) Then
        m_values.Add(Nothing) : Continue For
      End If

      ' Each non-empty line gets a fresh proxy from a duplicate of m_type, with UserString set
      ' before FromString so the typed text is kept as entered.
      Dim prox As IGH_GooProxy = m_type.Duplicate.EmitProxy
      prox.UserString = lines(i)
      prox.FromString(lines(i))
      m_values.Add(prox)
    Next

    pnlIcons.Refresh()
  End Sub
  Private Sub txtLines_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLines.Enter
    Me.InvokeGotFocus(Me, e)
  End Sub
  Private Sub txtLines_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLines.TextChanged
    BoxToList()
  End Sub

#End Region

#Region " List Manipulation "

  ''' <summary>
  ''' Swaps two entries; equal or negative indices are ignored.
  ''' </summary>
  Private Sub SwitchProxies(ByVal prox_a As Integer, ByVal prox_b As Integer)
    If (prox_a = prox_b) Then Exit Sub
    If (prox_a < 0 Or prox_b < 0) Then Exit Sub

    Dim o As IGH_GooProxy = m_values(prox_a)

    m_values(prox_a) = m_values(prox_b)
    m_values(prox_b) = o
  End Sub
  ''' <summary>
  ''' Moves an entry to just after the item currently at new_index. Example with [A,B,C,D]:
  ''' ShuffleProxy(0, 2) gives [B,C,A,D]; ShuffleProxy(3, -1) puts D first, giving [D,A,B,C].
  ''' </summary>
  Private Sub ShuffleProxy(ByVal prox_index As Integer, ByVal new_index As Integer)
    If (prox_index = new_index) Then Exit Sub

    Dim obj As IGH_GooProxy = m_values(prox_index)
    Dim prox_lower As New List(Of IGH_GooProxy)
    Dim prox_upper As New List(Of IGH_GooProxy)

    For i As Integer = 0 To new_index
      If (i <> prox_index) Then prox_lower.Add(m_values(i))
    Next
    For i As Integer = new_index + 1 To m_values.Count - 1
      If (i <> prox_index) Then prox_upper.Add(m_values(i))
    Next

    m_values.Clear()
    m_values.AddRange(prox_lower)
    m_values.Add(obj)
    m_values.AddRange(prox_upper)

  End Sub

#End Region

#Region " Watchful Eye "

  ''' <summary>
  ''' Last selection seen by tmrSelection_Tick, used to skip ticks where nothing changed.
  ''' </summary>
  Protected m_selindex As Integer = 0
  Protected m_sellength As Integer = 0

  ''' <summary>
  ''' In read-only mode, snaps a bare caret to a selection of its whole line; a selection the user
  ''' already extended is left alone.
  ''' </summary>
  Private Sub tmrSelection_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrSelection.Tick

    Dim ss As Integer = txtLines.SelectionStart
    Dim sl As Integer = txtLines.SelectionLength

    If (ss = m_selindex) AndAlso (sl = m_sellength) Then Exit Sub
    If (txtLines.TextLength = 0) Then Exit Sub

    m_selindex = Math.Max(ss, 0)
    m_sellength = Math.Max(sl, 0)

    If (m_sellength > 0) Then Exit Sub

    Dim lineindex As Integer = LineFromCharIndex(m_selindex)
    lineindex = Math.Max(lineindex, 0)

    m_selindex = txtLines.GetFirstCharIndexFromLine(lineindex)
    m_sellength = txtLines.Lines(lineindex).Length

    txtLines.SelectionStart = m_selindex
    txtLines.SelectionLength = m_sellength

  End Sub

  ''' <summary>
  ''' Selection start, length and first visible line last seen by tmlSelChecked_Tick; starting at -1
  ''' forces a refresh on the first tick.
  ''' </summary>
  Private m_sel_start As Integer = -1
  Private m_sel_length As Integer = -1
  Private m_scr_offset As Integer = 0

  Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

  ''' <summary>
  ''' The line of the character at the box's top-left corner tracks scrolling, so any change in
  ''' selection start, length or scroll triggers a gutter repaint and a selection check.
  ''' </summary>
  Private Sub tmlSelChecked_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmlSelChecked.Tick

    Dim ss As Integer = txtLines.SelectionStart
    Dim sl As Integer = txtLines.SelectionLength

    Dim sline As Integer = LineFromCharIndex(txtLines.GetCharIndexFromPosition(Point.Empty))

    If (m_sel_start <> ss) Then m_sel_start = ss : m_sel_length = sl : m_scr_offset = sline : TextBoxUIChanged() : Exit Sub
    If (m_scr_offset <> sline) Then m_sel_start = ss : m_sel_length = sl : m_scr_offset = sline : TextBoxUIChanged() : Exit Sub
    If (m_sel_length <> sl) Then m_sel_start = ss : m_sel_length = sl : m_scr_offset = sline : TextBoxUIChanged() : Exit Sub

  End Sub

  Private Sub TextBoxUIChanged()

    OnSelectionChanged()

    pnlIcons.Refresh()

  End Sub

#End Region

#Region " Drawing on the icon panel "

  Private Sub DrawPanelBackground(ByVal g As Graphics)
    Dim rec As Rectangle = pnlIcons.ClientRectangle

    Dim p As Pen

    g.Clear(txtLines.BackColor)

    p = New Pen(SystemColors.ControlDarkDark, 1.0F)
    p.DashStyle = Drawing2D.DashStyle.Dot

    ' Dotted divider 5 pixels from the right edge; drag bars end at Width - 6, just left of it.
    g.DrawLine(p, rec.Right - 5, 0, rec.Right - 5, rec.Bottom)
    p.Dispose() : p = Nothing

  End Sub

  Private m_dragbar As GraphicsPath
  Private Sub DrawDragBar(ByVal g As Graphics)
    If (m_dragbar Is Nothing) Then Exit Sub

    Dim p As New Pen(Color.Black, 2.0F)

    g.SmoothingMode = SmoothingMode.HighSpeed
    g.DrawPath(p, m_dragbar)

    p.Dispose() : p = Nothing
  End Sub

  ''' <summary>
  ''' With no items a single warning icon is drawn at the top; it is not added to m_grips, so it
  ''' cannot be grabbed.
  ''' </summary>
  Private Sub pnlIcons_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlIcons.Paint

    DrawPanelBackground(e.Graphics)
    m_grips.Clear()

    If (m_values.Count = 0) Then DrawGutterIcon(e.Graphics, Integer.MaxValue, New Rectangle(3, 2, 10, 10)) : Exit Sub

    Dim prox_index As Integer = 0
    Dim prox_pos_y As Integer = txtLines.GetPositionFromCharIndex(prox_index).Y + 2
    Dim prox_old As Integer = prox_pos_y

    Dim rec As New Rectangle(3, prox_pos_y, 10, 10)
    m_grips.Add(rec)
    DrawGutterIcon(e.Graphics, 0, rec)

    If (m_values.Count > 1) Then
      For i As Integer = 1 To m_values.Count - 1
        prox_index = txtLines.GetFirstCharIndexFromLine(i)
        prox_pos_y = txtLines.GetPositionFromCharIndex(prox_index).Y + 2

        If (i = 1) Then
          prox_old = prox_pos_y - prox_old
          If (prox_old = 0) Then prox_old = 12
        End If

        ' A later line that reports the top position is stacked one line height below the previous
        ' grip instead of drawing over the first icon.
        If (prox_pos_y = 2) Then
          prox_pos_y = m_grips(i - 1).Y + prox_old
        End If

        rec = New Rectangle(3, prox_pos_y, 10, 10)
        m_grips.Add(rec)
        DrawGutterIcon(e.Graphics, i, rec)

      Next
    End If

    DrawDragBar(e.Graphics)
  End Sub

  ''' <summary>
  ''' Warning icon for missing or empty items, OK icon for valid proxies, error icon otherwise.
  ''' </summary>
  Private Sub DrawGutterIcon(ByVal G As Graphics, ByVal index As Integer, ByVal grip As Rectangle)

    If (index >= m_values.Count) Then
      G.DrawImage(My.Resources.Res_SignalIcons.Warning_12x12, grip) : Exit Sub
    End If

    If (m_values(index) Is Nothing) Then
      G.DrawImage(My.Resources.Res_SignalIcons.Warning_12x12, grip) : Exit Sub
    End If

    If (m_values(index).Valid) Then
      G.DrawImage(My.Resources.Res_SignalIcons.OK_12x12, grip)
    Else
      G.DrawImage(My.Resources.Res_SignalIcons.Error_12x12, grip)
    End If

  End Sub

#End Region

#Region " Properties "

  Public Property SelectedIndex() As Integer
    Get
      ' Line of the caret, or -1 if the text box throws.
      Try

        Dim sel As Integer = txtLines.SelectionStart
        Return LineFromCharIndex(sel)
      Catch ex As Exception
        Return -1
      End Try

    End Get
    Set(ByVal index As Integer)

      Try
        ' An out-of-range index clears the selection to the start; a valid one selects the whole
        ' line, and a line missing from the text falls into the Catch and clears too.
        If (index < 0) OrElse (index >= m_values.Count) Then
          txtLines.SelectionStart = 0 : txtLines.SelectionLength = 0 : Exit Property
        End If

        Dim start_index As Integer = txtLines.GetFirstCharIndexFromLine(index)

        txtLines.SelectionStart = Math.Max(start_index, 0)
        txtLines.SelectionLength = txtLines.Lines(index).Length

      Catch ex As Exception
        txtLines.SelectionStart = 0
        txtLines.SelectionLength = 0
      End Try

    End Set
  End Property

  ''' <summary>
  ''' The line of a character index, counted from 0 as GetFirstCharIndexFromLine counts. The text
  ''' box's own count starts at the line of the first character, which is 1 under Mono.
  ''' </summary>
  Private Function LineFromCharIndex(ByVal index As Integer) As Integer
    Return txtLines.GetLineFromCharIndex(index) - txtLines.GetLineFromCharIndex(0)
  End Function

#End Region

#Region " List Tools "

  ''' <summary>
  ''' Removes an item and rewrites the box between a store and restore of the scroll position so the
  ''' view does not jump.
  ''' </summary>
  Public Sub DeleteItem(ByVal index As Integer)
    If (index < 0) Then Exit Sub
    If (index >= m_values.Count) Then Exit Sub

    m_values.RemoveAt(index)

    ScrollState(GH_StateAction.Store)
    ListToBox()
    ScrollState(GH_StateAction.Restore)
  End Sub
  Public Sub AddItem(ByVal bSelect As Boolean)
    If (m_type Is Nothing) Then Exit Sub
    Try

      ' Builds a default value of m_type's runtime type through its parameterless constructor; any
      ' failure is swallowed and nothing is added.
      Dim default_goo As IGH_Goo = System.Activator.CreateInstance(m_type.GetType)
      If (default_goo Is Nothing) Then Exit Sub

      Dim proxy As IGH_GooProxy = default_goo.EmitProxy
      If (proxy Is Nothing) Then Exit Sub

      m_values.Add(proxy)
      ListToBox()
      If bSelect Then SelectedIndex = m_values.Count - 1
    Catch ex As Exception

    End Try
  End Sub

#End Region

#Region " Grip Interaction "

  ''' <summary>
  ''' Drag state: press location, pressed grip index, armed by a press on a grip, and set once the
  ''' mouse has moved far enough to count as a drag.
  ''' </summary>
  Private m_dragdown As Point = Point.Empty
  Private m_dragindex As Integer = -1
  Private m_draginit As Boolean = False
  Private m_dragging As Boolean = False

  Public Enum GH_GripSide As Integer
    unset = 0
    above = 1
    below = 2
  End Enum

  ''' <summary>
  ''' Accepts only points within 5 pixels of a grip centre, or inside a grip's vertical band.
  ''' </summary>
  Private Function GripIndexFromPoint(ByVal pt As Point, Optional ByRef side As GH_GripSide = GH_GripSide.unset) As Integer

    Dim dst As Integer
    Dim index As Integer = NearestGripIndexFromPoint(pt, dst, side)

    If (index < 0) Then Return -1
    If (dst > 5) Then Return -1
    Return index
  End Function
  ''' <summary>
  ''' Considers grips whose centres lie within 50 pixels. A point inside a grip's vertical band
  ''' returns at once with distance 0 and the side of its nearer edge; otherwise the closest grip
  ''' wins, earlier grips winning ties. Example: grip from y 20 to 30 centred at (8,25) and point
  ''' (8,40) give side below and distance 15. With no grip in reach it returns -1 and dist stays
  ''' Integer.MaxValue.
  ''' </summary>
  Private Function NearestGripIndexFromPoint(ByVal pt As Point, Optional ByRef dist As Integer = 0, Optional ByRef side As GH_GripSide = GH_GripSide.unset) As Integer
    If (m_grips.Count = 0) Then Return -1

    Dim d_max As Integer = 50
    Dim d_min As Integer = Integer.MaxValue
    Dim index As Integer = -1

    For i As Integer = 0 To m_grips.Count - 1
      Dim g_rec As Rectangle = m_grips(i)
      Dim c_dist As Integer = Distance(pt, New Point((g_rec.Left + g_rec.Right) \ 2, (g_rec.Top + g_rec.Bottom) \ 2))

      If (c_dist <= d_max) Then
        If (pt.Y < m_grips(i).Top) Then
          If (c_dist < d_min) Then d_min = c_dist : index = i : side = GH_GripSide.above
        ElseIf (pt.Y > m_grips(i).Bottom) Then
          If (c_dist < d_min) Then d_min = c_dist : index = i : side = GH_GripSide.below
        Else
          If (Math.Abs(pt.Y - m_grips(i).Top) < Math.Abs(pt.Y - m_grips(i).Bottom)) Then side = GH_GripSide.above Else side = GH_GripSide.below
          dist = 0 : Return i
        End If

      End If

    Next
    dist = d_min
    Return index
  End Function
  ''' <summary>
  ''' Euclidean distance rounded to the nearest integer; (0,0) to (3,4) gives 5.
  ''' </summary>
  Private Function Distance(ByVal A As Point, ByVal B As Point) As Integer
    Dim d As Double = (A.X - B.X) ^ 2 + (A.Y - B.Y) ^ 2
    d = Math.Sqrt(d)
    Return CType(d, Integer)
  End Function
  ''' <summary>
  ''' Always drops the old path first, so passing equal points clears the bar. Otherwise it draws a
  ''' line from A to B with a 6-pixel vertical tick just inside each end.
  ''' </summary>
  Private Sub CreateDragBar(ByVal A As Point, ByVal B As Point)
    If (Not m_dragbar Is Nothing) Then
      m_dragbar.Dispose() : m_dragbar = Nothing
    End If

    If (A = B) Then Exit Sub

    Dim P As New GraphicsPath
    P.AddLine(A, B)
    P.StartFigure()
    P.AddLine(A.X + 1, A.Y - 3, A.X + 1, A.Y + 3)
    P.StartFigure()
    P.AddLine(B.X - 1, B.Y - 3, B.X - 1, B.Y + 3)

    m_dragbar = P
  End Sub

  Private Sub pnlIcons_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlIcons.MouseDown
    Me.InvokeGotFocus(Me, New EventArgs)

    Select Case e.Button
      Case MouseButtons.Left
        ' Only a press on a grip selects its line and arms a drag; presses elsewhere and right
        ' clicks do nothing.
        Dim gr_index As Integer = GripIndexFromPoint(e.Location)
        If (gr_index < 0) Then Exit Sub

        SelectedIndex = gr_index
        m_dragdown = e.Location
        m_dragindex = gr_index
        m_draginit = True
        m_dragging = False

      Case MouseButtons.Right

    End Select

  End Sub

  Private Sub pnlIcons_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlIcons.MouseMove
    Select Case e.Button
      Case MouseButtons.Left

        If (Not m_draginit) Then GoTo DontDoAnything

        ' The drag starts only after the mouse moves 5 pixels or more on either axis, so a plain
        ' click just selects.
        If (Not m_dragging) AndAlso _
           (Math.Abs(e.Y - m_dragdown.Y) < 5) AndAlso _
           (Math.Abs(e.X - m_dragdown.X) < 5) Then _
         Exit Sub

        m_dragging = True

        Dim side As GH_GripSide = GH_GripSide.unset
        Dim index As Integer = NearestGripIndexFromPoint(e.Location, 0, side)

        ' Beyond 50 pixels of every grip the bar disappears and the delete cursor shows, matching
        ' MouseUp, which deletes the item when it is released there.
        If (index < 0) Then
          CreateDragBar(Point.Empty, Point.Empty)
          Dim custom_cursor As Cursor = GH_InstanceServer.CursorServer.Cursor("GH_DeleteItem")
          If (custom_cursor IsNot Nothing) Then Windows.Forms.Cursor.Current = custom_cursor
          GoTo DontDoAnything
        End If

        Windows.Forms.Cursor.Current = Cursors.Default
        Dim grip As Rectangle = m_grips(index)

        Select Case side
          Case GH_GripSide.above
            Me.CreateDragBar(New Point(0, grip.Top - 2), New Point(pnlIcons.Width - 6, grip.Top - 2))
          Case GH_GripSide.below
            Me.CreateDragBar(New Point(0, grip.Bottom + 2), New Point(pnlIcons.Width - 6, grip.Bottom + 2))
          Case Else
            ASSERT(New Guid("{B64BFAA4-0AC9-490a-B1E7-89A70502AD2B}"), "IGH_ValueProxy grip out of range")
        End Select

DontDoAnything:

        pnlIcons.Refresh()

    End Select
  End Sub

  Private Sub pnlIcons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlIcons.MouseUp
    Select Case e.Button
      Case MouseButtons.Left

        If (m_dragging) AndAlso (m_dragindex >= 0) Then

          Dim side As GH_GripSide = GH_GripSide.unset
          Dim index As Integer = NearestGripIndexFromPoint(e.Location, 0, side)

          ' Releasing out of reach removes the dragged item and selects the item now at its place,
          ' or the last one if it was at the end.
          If (index < 0) Then
            If (m_dragindex < m_values.Count) Then
              m_values.RemoveAt(m_dragindex)

              ScrollState(GH_StateAction.Store)
              ListToBox()
              ScrollState(GH_StateAction.Restore)
            End If

            m_dragindex = Math.Min(m_dragindex, m_values.Count - 1)
            SelectedIndex = m_dragindex
            GoTo EndOfDragDrop
          End If

          Select Case side
            ' Dropping above a grip targets the item before it, because ShuffleProxy inserts after
            ' its target index.
            Case GH_GripSide.above : index -= 1
              ShuffleProxy(m_dragindex, index)
            Case GH_GripSide.below
              ShuffleProxy(m_dragindex, index)
            Case Else
              ASSERT(New Guid("{380DF5E4-63CF-4f90-8506-00F3F9132714}"), "IGH_ValueProxy grip out of reach")
          End Select

          ScrollState(GH_StateAction.Store)
          ListToBox()
          ScrollState(GH_StateAction.Restore)

          ' Converts the target into the moved item's new position. Example: dragging item 3 above
          ' grip 1 gives target 0, the list becomes [A,D,B,C], and index 1 is selected; dragging
          ' item 0 below grip 2 gives [B,C,A,D] with index 2 selected.
          If (index < m_dragindex) Then index += 1
          index = Math.Max(index, 0)
          index = Math.Min(index, m_values.Count - 1)

          SelectedIndex = index

EndOfDragDrop:

        End If

        ' Drag state is reset after every left release, whether or not a drop happened.
        m_dragdown = Point.Empty
        m_dragindex = -1
        m_draginit = False
        m_dragging = False
        CreateDragBar(Point.Empty, Point.Empty)
        pnlIcons.Refresh()

    End Select
  End Sub

  Private Sub pnlIcons_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlIcons.MouseClick

  End Sub

  Private Sub pnlIcons_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlIcons.MouseDoubleClick

  End Sub

#End Region

#Region " Scroll and Selection State "

  Public Enum GH_StateAction As Integer
    Store = 0
    Restore = 1
  End Enum

  ''' <summary>
  ''' Store saves the value returned by message 206 in a per-instance static; Restore sends message
  ''' 182 with the difference between that saved value and the current one. The two calls bracket
  ''' ListToBox so rewriting the text keeps the view in place.
  ''' </summary>
  Public Sub ScrollState(ByVal action As GH_StateAction)
    Static m_TextScrollOffset As Integer = 0

    Select Case action
      Case GH_StateAction.Store
        m_TextScrollOffset = SendMessage(txtLines.Handle, 206, 0, 0)
      Case GH_StateAction.Restore

        Dim scroll As Integer = SendMessage(txtLines.Handle, 206, 0, 0)
        SendMessage(txtLines.Handle, 182, 0, m_TextScrollOffset - scroll)

    End Select

  End Sub

  ''' <summary>
  ''' Restore reselects by line when the stored line still exists, clipping the length to that
  ''' line's length; otherwise it falls back to the raw stored character offsets.
  ''' </summary>
  Public Sub SelectionState(ByVal action As GH_StateAction)
    Static m_TextSelectionStart As Integer = 0
    Static m_TextSelectionLength As Integer = 0
    Static m_TextSelectionLine As Integer = 0

    Select Case action
      Case GH_StateAction.Store
        m_TextSelectionStart = txtLines.SelectionStart
        m_TextSelectionLength = txtLines.SelectionLength
        m_TextSelectionLine = LineFromCharIndex(m_TextSelectionStart)
      Case GH_StateAction.Restore
        If (m_TextSelectionLine >= txtLines.Lines.Length) Then
          txtLines.SelectionStart = m_TextSelectionStart
          txtLines.SelectionLength = m_TextSelectionLength

        Else
          txtLines.SelectionStart = txtLines.GetFirstCharIndexFromLine(m_TextSelectionLine)
          txtLines.SelectionLength = Math.Min(m_TextSelectionLength, txtLines.Lines(m_TextSelectionLine).Length)

        End If

    End Select

  End Sub

#End Region

End Class
End Namespace
