' Two WinForms helpers for the Grasshopper GUI. GH_FontScroller is a double-buffered panel that
' lays out a shuffled list of sample sentences in its own font as one long horizontal strip and
' scrolls through it. A 50 ms timer advances a pixel offset on the UI thread, a left-button drag
' sets the offset directly, and a small round button in the lower-left corner pauses and resumes
' the timer. Each path that changes the offset through the timer or a drag wraps it back into the
' strip's length, and painting tries three copies of the strip so the wrap seam stays filled.
' GH_FormShepard keeps registered forms anchored to the nearest edges of an owner form: it moves
' them when the owner moves or resizes, re-records their anchors when the user moves them or holds
' Control while moving the owner, and copies the owner's visibility onto them.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Imports System.Threading

Namespace Grasshopper.GUI
  Public Class GH_FontScroller
    Inherits GH_DoubleBufferedPanel

#Region " Font Crawl "

    ''' <summary>
    ''' The timer is created when the window handle appears and destroyed when it goes, so ticks run
    ''' only while the control has a handle.
    ''' </summary>
    Private Shadows Sub GH_FontScroller_HandleCreated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleCreated
      EnsureTimer()
    End Sub
    Private Shadows Sub GH_FontScroller_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleDestroyed
      DestroyTimer()
    End Sub

    ''' <summary>
    ''' True while the user has paused with the corner button; MouseUp checks it so that ending a
    ''' drag does not restart a paused crawl.
    ''' </summary>
    Private m_paused As Boolean = False
    Private m_timer As System.Timers.Timer
    ''' <summary>
    ''' Set while a ThreadSafeTick is queued on the UI thread; ticks that arrive meanwhile are
    ''' dropped rather than piling up more invocations.
    ''' </summary>
    Private m_waiting As Boolean = False

    Private Sub EnsureTimer()
      If (Me.m_timer Is Nothing) Then
        ' Elapsed fires every 50 ms on a thread-pool thread, not the UI thread, which is why
        ' TimerTick hands the work off.
        Me.m_timer = New System.Timers.Timer(50)
        Me.m_timer.AutoReset = True
        Me.m_timer.Start()
        AddHandler Me.m_timer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf TimerTick)
      End If
    End Sub
    Private Sub DestroyTimer()
      If (Me.m_timer IsNot Nothing) Then
        ' A freshly built delegate removes the handler because delegate equality compares target
        ' and method, not instance.
        RemoveHandler Me.m_timer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf TimerTick)
        Me.m_timer.Stop()
        Me.m_timer.Dispose()
        Me.m_timer = Nothing
      End If
    End Sub


    ''' <summary>
    ''' Runs on a timer thread. If the control is already disposed, the timer is torn down instead
    ''' of scheduling any work on the control.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
      If (Me.IsDisposed) Then
        DestroyTimer()
      Else
        If (Not m_waiting) Then
          m_waiting = True
          ' Invoke marshals ThreadSafeTick onto the UI thread, where the offset and Invalidate may
          ' be touched.
          Eto.Forms.Application.Instance.Invoke(AddressOf ThreadSafeTick)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Speed grows with font size: 1 px per tick up to 12 pt, 2 up to 24 pt and 3 above. At 50 ms
    ''' per tick that is about 20, 40 or 60 px per second.
    ''' </summary>
    Private Sub ThreadSafeTick()
      m_waiting = False
      If (Me.Font.SizeInPoints <= 12) Then
        m_offset += 1
      ElseIf (Me.Font.SizeInPoints <= 24) Then
        m_offset += 2
      Else
        m_offset += 3
      End If
      WrapOffset()
      Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Brings m_offset into the range 0 to m_total - 1. With m_total 1000, -30 becomes 970 and 1005
    ''' becomes 5. LayoutPangrams keeps m_total at least 10, so both loops always end.
    ''' </summary>
    Private Sub WrapOffset()
      While (m_offset < 0)
        m_offset += m_total
      End While
      While (m_offset >= m_total)
        m_offset -= m_total
      End While
    End Sub
#End Region

#Region " Generate Text "

    Private Const DefaultPangram As String = "The quick brown fox jumps over the lazy dog."
    ''' <summary>
    ''' Sentences in display order. m_boxes holds their rectangles at the same index, m_total is the
    ''' total strip width, and m_offset is the scroll position along the strip in pixels.
    ''' </summary>
    Private m_pangrams As List(Of String)
    Private m_boxes As List(Of Rectangle)
    Private m_total As Integer = 10
    Private m_offset As Integer = 0
    ''' <summary>
    ''' Client centre as last recorded. SizeChanged reads it before updating it, so the position is
    ''' measured against the old size.
    ''' </summary>
    Private m_centre As Double = 0.0

    ''' <summary>
    ''' Loads the sentences once, on first paint. In the designer, or when the resource text is
    ''' empty or splits into nothing, only DefaultPangram is used.
    ''' </summary>
    Private Sub EnsurePangrams()
      If (m_pangrams Is Nothing) Then
        m_pangrams = New List(Of String)()
        If (Me.DesignMode) Then
          m_pangrams.Add(DefaultPangram)
          LayoutPangrams()
        Else
          Dim p As String = My.Resources.Res_TextData.Pangrams
          If (p Is Nothing OrElse p.Length = 0) Then
            m_pangrams.Add(DefaultPangram)
            LayoutPangrams()
          Else
            ' Splitting on each newline character with empty entries removed copes with both CRLF
            ' and LF line endings.
            Dim s() As String = p.Split(System.Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If (s Is Nothing OrElse s.Length = 0) Then
              m_pangrams.Add(DefaultPangram)
              LayoutPangrams()
            Else
              ' Shuffles the lines: each one gets a random key, and Array.Sort reorders s by those
              ' keys, so each instance crawls in a different order.
              Dim r(s.Length - 1) As Double
              Dim q As New Random()
              For i As Integer = 0 To s.Length - 1
                r(i) = q.NextDouble()
              Next
              System.Array.Sort(r, s)
              For i As Integer = 0 To s.Length - 1
                If (Not String.IsNullOrEmpty(s(i))) Then
                  m_pangrams.Add(s(i))
                End If
              Next
              If (m_pangrams.Count = 0) Then
                m_pangrams.Add(DefaultPangram)
              End If
              LayoutPangrams()
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Lays the sentences end to end from x = 0. Each box spans the full client height and is the
    ''' measured text width plus twice the point size, so a 300 px string at 9 pt gets a 318 px box.
    ''' EnsurePangrams assigns m_pangrams before calling here, so the mutual calls stop after one
    ''' round.
    ''' </summary>
    Private Sub LayoutPangrams()
      EnsurePangrams()
      m_boxes = New List(Of Rectangle)()
      m_total = 0
      For Each p As String In m_pangrams
        Dim w As Integer = GH_FontServer.StringWidth(p, Me.Font)
        w += CInt(Me.Font.SizeInPoints * 2) ' Base padding on font size.
        m_boxes.Add(New Rectangle(m_total, Me.ClientRectangle.Top, w, Me.ClientRectangle.Height))
        m_total += w
      Next
      m_total = Max(m_total, 10) ' Prevent divide-by-zero and other such nastiness.
    End Sub

    ''' <summary>
    ''' Collects the boxes that overlap the client area after shifting by -m_offset. The strip is
    ''' tried one length to the left, in place and one length to the right, so text flows across the
    ''' wrap point. With m_total 1000, m_offset 950 and a client 400 wide, the middle copy spans
    ''' -950..50 and supplies what touches 0..50, and the right copy spans 50..1050 and fills the
    ''' rest.
    ''' </summary>
    Private Sub GetDisplayPangrams(ByRef pangrams As List(Of String), ByRef boxes As List(Of Rectangle))
      pangrams = New List(Of String)()
      boxes = New List(Of Rectangle)()
      ' Before the first layout, or if the two lists fall out of step, a single default sentence
      ' fills the whole client area.
      If (m_pangrams Is Nothing OrElse m_boxes Is Nothing) Then
        pangrams.Add(DefaultPangram)
        boxes.Add(Me.ClientRectangle)
      ElseIf (m_pangrams.Count = 0 OrElse m_boxes.Count = 0 OrElse m_pangrams.Count <> m_boxes.Count) Then
        pangrams.Add(DefaultPangram)
        boxes.Add(Me.ClientRectangle)
      Else
        Dim l As Integer = Me.ClientRectangle.Left
        Dim r As Integer = Me.ClientRectangle.Right
        For i As Integer = 0 To (m_boxes.Count - 1)
          Dim b As Rectangle = m_boxes(i)
          b.Offset(-m_offset, 0)
          b.Offset(-m_total, 0)
          If (b.Right > l AndAlso b.Left < r) Then
            pangrams.Add(m_pangrams(i))
            boxes.Add(b)
          End If
        Next
        For i As Integer = 0 To (m_boxes.Count - 1)
          Dim b As Rectangle = m_boxes(i)
          b.Offset(-m_offset, 0)
          If (b.Right > l AndAlso b.Left < r) Then
            pangrams.Add(m_pangrams(i))
            boxes.Add(b)
          End If
        Next
        For i As Integer = 0 To (m_boxes.Count - 1)
          Dim b As Rectangle = m_boxes(i)
          b.Offset(-m_offset, 0)
          b.Offset(+m_total, 0)
          If (b.Right > l AndAlso b.Left < r) Then
            pangrams.Add(m_pangrams(i))
            boxes.Add(b)
          End If
        Next
      End If
    End Sub

#End Region

#Region " Drag Interface "

    Private m_dragging As Boolean = False
    ''' <summary>
    ''' Mouse X at the start of the drag and the offset at that moment; MouseMove derives the offset
    ''' from these rather than adding up deltas.
    ''' </summary>
    Private m_dragstart As Integer
    Private m_dragfrom As Integer

    ''' <summary>
    ''' A left click on the corner button toggles the pause, and the timer with it. A left click
    ''' anywhere else stops the timer and starts a drag.
    ''' </summary>
    Private Sub GH_FontScroller_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
      Select Case (e.Button)
        Case MouseButtons.Left
          If (Me.PauseRegion.Contains(e.Location)) Then
            m_paused = Not m_paused
            If (m_paused) Then
              DestroyTimer()
            Else
              EnsureTimer()
            End If
            Me.Invalidate()
          Else
            DestroyTimer()
            m_dragging = True
            m_dragfrom = m_offset
            m_dragstart = e.X
          End If
      End Select
    End Sub

    Private Sub GH_FontScroller_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
      Select Case (e.Button)
        Case Windows.Forms.MouseButtons.Left
          If (m_dragging) Then
            ' Moving the mouse right lowers the offset, so the text follows the pointer: starting
            ' at offset 100 with X 200, moving to X 250 gives 50.
            m_offset = m_dragfrom + (m_dragstart - e.X)
            WrapOffset()
            Me.Invalidate()
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Restarts the crawl when the left button is released, unless the user has paused it.
    ''' </summary>
    Private Sub GH_FontScroller_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
      Select Case (e.Button)
        Case Windows.Forms.MouseButtons.Left
          If (m_dragging) Then
            m_dragging = False
          End If
          If Not m_paused Then
            EnsureTimer
          End If
      End Select
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' m_centre is taken from the client area at construction; SizeChanged updates it afterwards.
    ''' The height of 100 is passed through Global_Proc.UiAdjust.
    ''' </summary>
    Public Sub New()
      m_centre = 0.5 * (Me.ClientRectangle.Left + Me.ClientRectangle.Right)
      Me.Height = Global_Proc.UiAdjust(100)
    End Sub

#End Region

#Region " Interface "

    ''' <summary>
    ''' Callback run at the end of OnPaint with the same Graphics, so whatever it draws appears over
    ''' the text and the pause button.
    ''' </summary>
    Public Delegate Sub PostPaint(ByVal graphics As Graphics)

    Private m_postPaintDelegate As PostPaint

    Public Property PostPaintDelegate() As PostPaint
      Get
        Return m_postPaintDelegate
      End Get
      Set(ByVal value As PostPaint)
        m_postPaintDelegate = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Keeps the same point of the strip at the panel centre across a resize. The fraction is read
    ''' using the centre from before the resize, the boxes are laid out again for the new height,
    ''' and the offset is solved again for that fraction.
    ''' </summary>
    Private Shadows Sub GH_FontScroller_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.SizeChanged
      Dim b As Double = (m_centre + m_offset) / m_total
      LayoutPangrams()
      Me.NormalisedOffset = b
      m_centre = 0.5 * (Me.ClientRectangle.Left + Me.ClientRectangle.Right)
      Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Text widths change with the font, so the strip is laid out again and the offset rescaled to
    ''' keep the same fraction of the strip at the centre.
    ''' </summary>
    Private Shadows Sub GH_FontScroller_FontChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.FontChanged
      Dim b As Double = Me.NormalisedOffset
      LayoutPangrams()
      Me.NormalisedOffset = b
      Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Fraction of the strip at the client centre. A client spanning 0..400 with offset 300 and
    ''' m_total 1000 gives (200 + 300) / 1000 = 0.5. Setting 0.5 after m_total grows to 2000 gives
    ''' offset 1000 - 200 = 800.
    ''' </summary>
    Private Property NormalisedOffset() As Double
      Get
        Return (0.5 * (Me.ClientRectangle.Left + Me.ClientRectangle.Right) + m_offset) / m_total
      End Get
      Set(ByVal value As Double)
        Dim s As Double = 0.5 * (Me.ClientRectangle.Left + Me.ClientRectangle.Right)
        Dim t As Double = value * m_total
        m_offset = CInt(t - s)
      End Set
    End Property

    ''' <summary>
    ''' The pause button: a 13 by 13 square placed 3 in from the left and bottom edges, with every
    ''' size passed through Global_Proc.UiAdjust. Both the mouse hit test and painting use it.
    ''' </summary>
    Private ReadOnly Property PauseRegion() As Rectangle
      Get
        Dim p As Rectangle = Me.ClientRectangle
        p.X += Global_Proc.UiAdjust(3 )
        p.Y = p.Bottom - Global_Proc.UiAdjust(3 + 13 )
        p.Width = Global_Proc.UiAdjust(13 )
        p.Height = Global_Proc.UiAdjust(13 )
        Return p
      End Get
    End Property

    ''' <summary>
    ''' Left empty because OnPaint clears the whole surface itself.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
      EnsurePangrams()
      e.Graphics.Clear(Me.BackColor)
      Dim dots As HatchBrush = New HatchBrush(HatchStyle.DottedGrid, Color.FromArgb(30, Me.ForeColor), Color.Transparent)
      e.Graphics.FillRectangle(dots, Me.ClientRectangle)
      dots.Dispose()

      ' The text rendering hint depends on size: crisp up to 12 pt, smooth up to 100 pt,
      ' single-bit above that.
      If (Me.Font.SizeInPoints <= 12) Then
        e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      ElseIf (Me.Font.SizeInPoints <= 100) Then
        e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      Else
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
      End If

      Dim p As List(Of String) = Nothing
      Dim r As List(Of Rectangle) = Nothing
      GetDisplayPangrams(p, r)

      Dim f As StringFormat = GH_TextRenderingConstants.CenterCenter
      Dim shadow As SolidBrush = New SolidBrush(Color.FromArgb(50, Me.ForeColor))
      Dim fore As SolidBrush = New SolidBrush(Me.ForeColor)

      ' Each sentence is drawn twice: first a faint copy moved 2 px down and right as a shadow,
      ' then the solid text on top.
      For i As Integer = 0 To p.Count - 1
        Dim b As Rectangle = r(i)
        b.Offset(2, 2)
        e.Graphics.DrawString(p(i), Me.Font, shadow, b, f)
        e.Graphics.DrawString(p(i), Me.Font, fore, r(i), f)
      Next
      shadow.Dispose()
      fore.Dispose()

      e.Graphics.SmoothingMode = SmoothingMode.HighQuality
      e.Graphics.FillEllipse(SystemBrushes.ControlDarkDark, Me.PauseRegion)

      ' While paused, the button shows a play triangle. While running, it shows two bars drawn
      ' with smoothing off so their edges stay sharp.
      If (m_paused) Then
        Dim p2 As PointF = Me.PauseRegion.Location
        e.Graphics.FillPolygon(Brushes.White, New PointF() {New PointF(p2.X + Global_Proc.UiAdjust(5.0F), p2.Y + Global_Proc.UiAdjust(3.0F)),
          New PointF(p2.X + Global_Proc.UiAdjust(10.0F), p2.Y + Global_Proc.UiAdjust(7.0F)), New PointF(p2.X + Global_Proc.UiAdjust(5.0F), p2.Y + Global_Proc.UiAdjust(11.0F))})
      Else
        Dim adj As Single = Global_Proc.UiAdjust(2.0F)
        Dim p2 As Point = Me.PauseRegion.Location
        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.FillRectangle(Brushes.White, New RectangleF(p2.X + 2.0F * adj, p2.Y + 2.0F * adj, adj, 3.0F * adj))
        e.Graphics.FillRectangle(Brushes.White, New RectangleF(p2.X + 4.0F * adj, p2.Y + 2.0F * adj, adj, 3.0F * adj))
      End If

      If (Me.PostPaintDelegate IsNot Nothing) Then
        Me.PostPaintDelegate.Invoke(e.Graphics)
      End If
    End Sub

#End Region

  End Class


  Public Class GH_FormShepard
    ''' <summary>
    ''' Which edge of a child is tied to which edge of the owner on one axis; Near means left or
    ''' top, and Far means right or bottom.
    ''' </summary>
    Private Enum GH_Relation
      Unset = 0
      ChildNearToParentNear = 1
      ChildNearToParentFar = 2
      ChildFarToParentNear = 3
      ChildFarToParentFar = 4
    End Enum

    Private Class GH_FormAlignment
      Public Sub New()
      End Sub
      ''' <summary>
      ''' For each axis, picks the pair of child and owner edges that are closest and stores their
      ''' signed gap. For an owner with Left 100 and Right 600 and a child with Left 610 and Right
      ''' 810, the gaps are 510, 10, 710 and 210, so the result is ChildNearToParentFar with offset
      ''' 10. Every test is strict, so a tie for the smallest gap falls through to
      ''' ChildFarToParentFar.
      ''' </summary>
      Public Sub New(ByVal parent As Rectangle, ByVal child As Rectangle)
        Dim mx1 As Integer = System.Math.Abs(child.Left - parent.Left)
        Dim mx2 As Integer = System.Math.Abs(child.Left - parent.Right)
        Dim mx3 As Integer = System.Math.Abs(child.Right - parent.Left)
        Dim mx4 As Integer = System.Math.Abs(child.Right - parent.Right)

        If mx1 < mx2 AndAlso mx1 < mx3 AndAlso mx1 < mx4 Then
          Me.horizontal = GH_Relation.ChildNearToParentNear
          Me.horizontal_offset = (child.Left - parent.Left)
        ElseIf mx2 < mx1 AndAlso mx2 < mx3 AndAlso mx2 < mx4 Then
          Me.horizontal = GH_Relation.ChildNearToParentFar
          Me.horizontal_offset = (child.Left - parent.Right)
        ElseIf mx3 < mx1 AndAlso mx3 < mx4 AndAlso mx3 < mx2 Then
          Me.horizontal = GH_Relation.ChildFarToParentNear
          Me.horizontal_offset = (child.Right - parent.Left)
        Else
          Me.horizontal = GH_Relation.ChildFarToParentFar
          Me.horizontal_offset = (child.Right - parent.Right)
        End If

        Dim my1 As Integer = System.Math.Abs(child.Top - parent.Top)
        Dim my2 As Integer = System.Math.Abs(child.Top - parent.Bottom)
        Dim my3 As Integer = System.Math.Abs(child.Bottom - parent.Top)
        Dim my4 As Integer = System.Math.Abs(child.Bottom - parent.Bottom)

        If my1 < my2 AndAlso my1 < my3 AndAlso my1 < my4 Then
          Me.vertical = GH_Relation.ChildNearToParentNear
          Me.vertical_offset = (child.Top - parent.Top)
        ElseIf my2 < my1 AndAlso my2 < my3 AndAlso my2 < my4 Then
          Me.vertical = GH_Relation.ChildNearToParentFar
          Me.vertical_offset = (child.Top - parent.Bottom)
        ElseIf my3 < my2 AndAlso my3 < my1 AndAlso my3 < my4 Then
          Me.vertical = GH_Relation.ChildFarToParentNear
          Me.vertical_offset = (child.Bottom - parent.Top)
        Else
          Me.vertical = GH_Relation.ChildFarToParentFar
          Me.vertical_offset = (child.Bottom - parent.Bottom)
        End If
      End Sub

      Public horizontal As GH_Relation = GH_Relation.Unset
      Public vertical As GH_Relation = GH_Relation.Unset
      Public horizontal_offset As Integer
      Public vertical_offset As Integer
    End Class

    Private m_owner As System.Windows.Forms.Form
    Private m_owner_prev_size As Rectangle
    Private m_owner_new_size As Rectangle
    ''' <summary>
    ''' Parallel lists: m_align(i) is the anchor of m_forms(i), so every add and remove touches both
    ''' lists at the same index.
    ''' </summary>
    Private m_forms As New List(Of Windows.Forms.Form)
    Private m_align As New List(Of GH_FormAlignment)
    ''' <summary>
    ''' True while LayoutSheep moves the children, so their LocationChanged and SizeChanged events
    ''' do not re-record anchors from positions it set, including positions clamped to the screen.
    ''' </summary>
    Private m_ignore_dialog_events As Boolean = False

#Region "Constructor"
    ''' <summary>
    ''' Takes the owner's current bounds as both the previous and the new layout reference, then
    ''' follows its moves, resizes and visibility. A GH_DocumentEditor's fold-state changes go to
    ''' the same visibility handler.
    ''' </summary>
    Public Sub New(ByVal nOwner As Windows.Forms.Form)
      If nOwner Is Nothing Then Throw New ArgumentNullException("nOwner")
      m_owner = nOwner

      m_owner_prev_size = OwnerDimensions()
      m_owner_new_size = OwnerDimensions()

      AddHandler m_owner.LocationChanged, AddressOf Owner_LocationChanged
      AddHandler m_owner.SizeChanged, AddressOf Owner_SizeChanged
      AddHandler m_owner.VisibleChanged, AddressOf Owner_VisibleChanged

      If (TypeOf nOwner Is GH_DocumentEditor) Then
        AddHandler CType(m_owner, GH_DocumentEditor).EditorFoldStateChanged, AddressOf Owner_VisibleChanged
      End If
    End Sub

    Private Function OwnerDimensions() As Rectangle
      Return New Rectangle(m_owner.Location, m_owner.Size)
    End Function

    Private Sub Owner_LocationChanged(ByVal sender As Object, ByVal e As EventArgs)
      CleanUpDisposedChildForms()

      'Control pressed -> Realign children with parent.
      If (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Control) = System.Windows.Forms.Keys.Control Then
        For Each dlg As Windows.Forms.Form In m_forms
          UpdateFormAlignment(dlg)
        Next
      Else
        'Control not pressed -> Move children with parent.
        LayoutSheep()
      End If
    End Sub

    Private Sub Owner_SizeChanged(ByVal sender As Object, ByVal e As EventArgs)
      CleanUpDisposedChildForms()

      'Control pressed -> Realign children with parent.
      If (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Control) = System.Windows.Forms.Keys.Control Then
        For Each dlg As Windows.Forms.Form In m_forms
          UpdateFormAlignment(dlg)
        Next
      Else
        'Control not pressed -> Move children with parent.
        LayoutSheep()
      End If
    End Sub

    ''' <summary>
    ''' Children follow the owner's visibility, and stay hidden while a GH_DocumentEditor owner is
    ''' collapsed, even if the owner itself is visible.
    ''' </summary>
    Private Sub Owner_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs)
      Dim is_visible As Boolean = m_owner.Visible
      'A collapsed GH_DocumentEditor hides its children.
      If (TypeOf m_owner Is GH_DocumentEditor) AndAlso CType(m_owner, GH_DocumentEditor).Collapsed Then
        is_visible = False
      End If

      'First clean up
      CleanUpDisposedChildForms()

      For Each dlg As Windows.Forms.Form In m_forms
        dlg.Visible = is_visible
      Next
    End Sub

    ''' <summary>
    ''' Walks backwards because UnregisterForm removes the entry at the current index.
    ''' </summary>
    Private Sub CleanUpDisposedChildForms()
      For i As Integer = (m_forms.Count - 1) To 0 Step -1
        If (m_forms(i).IsDisposed) Then
          UnregisterForm(m_forms(i))
        End If
      Next
    End Sub

    Private Sub RegisterFormEvents(ByVal dialog As Windows.Forms.Form)
      AddHandler dialog.LocationChanged, AddressOf DialogLocationChanged
      AddHandler dialog.SizeChanged, AddressOf DialogSizeChanged
      AddHandler dialog.FormClosed, AddressOf DialogClosed
    End Sub

    Private Sub UnregisterFormEvents(ByVal dialog As Windows.Forms.Form)
      RemoveHandler dialog.LocationChanged, AddressOf DialogLocationChanged
      RemoveHandler dialog.SizeChanged, AddressOf DialogSizeChanged
      RemoveHandler dialog.FormClosed, AddressOf DialogClosed
    End Sub

    ''' <summary>
    ''' Records the anchor from where the form sits relative to the owner at the time it registers.
    ''' A form that is already present is left unchanged, and null throws.
    ''' </summary>
    Public Sub RegisterForm(ByVal dialog As Windows.Forms.Form)
      If (dialog Is Nothing) Then Throw New System.ArgumentNullException("dialog")

      If Not (m_forms.Contains(dialog)) Then
        m_forms.Add(dialog)
        m_align.Add(New GH_FormAlignment(OwnerDimensions(), New Rectangle(dialog.Location, dialog.Size)))
        RegisterFormEvents(dialog)
      End If
    End Sub
    ''' <summary>
    ''' A form that was never registered is ignored; null throws.
    ''' </summary>
    Public Sub UnregisterForm(ByVal dialog As Windows.Forms.Form)
      If (dialog Is Nothing) Then Throw New System.ArgumentNullException("dialog")

      Dim index As Integer = m_forms.IndexOf(dialog)
      If (index >= 0) Then
        UnregisterFormEvents(dialog)
        m_forms.RemoveAt(index)
        m_align.RemoveAt(index)
      End If
    End Sub
#End Region

#Region "Realignment"

    ''' <summary>
    ''' When the user moves or resizes a child, it is re-anchored against the owner's current
    ''' bounds.
    ''' </summary>
    Private Sub DialogLocationChanged(ByVal sender As Object, ByVal e As EventArgs)
      If (m_ignore_dialog_events = False) Then
        UpdateFormAlignment(CType(sender, Windows.Forms.Form))
      End If
    End Sub

    Private Sub DialogSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
      If (m_ignore_dialog_events = False) Then
        UpdateFormAlignment(CType(sender, Windows.Forms.Form))
      End If
    End Sub

    ''' <summary>
    ''' Closing a form drops both the form and its anchor.
    ''' </summary>
    Private Sub DialogClosed(ByVal sender As Object, ByVal e As EventArgs)
      Dim dlg As Windows.Forms.Form = CType(sender, Windows.Forms.Form)
      UnregisterForm(dlg)
    End Sub

    Private Sub UpdateFormAlignment(ByVal dialog As Windows.Forms.Form)
      Dim index As Integer = m_forms.IndexOf(dialog)
      If (index >= 0) Then
        m_align(index) = New GH_FormAlignment(OwnerDimensions, New Rectangle(dialog.Location, dialog.Size))
      End If
    End Sub
#End Region

#Region "Layouting"

    ''' <summary>
    ''' Returns a copy, so callers can enumerate it even while forms are being unregistered.
    ''' </summary>
    Public ReadOnly Property Sheep() As IEnumerable(Of Windows.Forms.Form)
      Get
        CleanUpDisposedChildForms()
        Return New List(Of Windows.Forms.Form)(m_forms)
      End Get
    End Property

    ''' <summary>
    ''' Puts each child back at its anchor against the owner's current bounds, then pushes it inside
    ''' the working area of the screen it lands on. Does nothing if the owner's bounds equal those
    ''' of the last layout.
    ''' </summary>
    Private Sub LayoutSheep()
      CleanUpDisposedChildForms()
      m_owner_new_size = OwnerDimensions()
      If (m_owner_new_size = m_owner_prev_size) Then Return

      'We're gonna move stuff - ignore resize/reposition events!
      m_ignore_dialog_events = True

      ' Reposition all forms in the i-list.
      For i As Integer = 0 To m_forms.Count - 1

        'original geometry
        Dim child_geometry As New Rectangle(m_forms(i).Location, m_forms(i).Size)
        Dim owner_geometry As Rectangle = OwnerDimensions()

        'Compute parent offset 
        Select Case m_align(i).horizontal
          Case GH_Relation.ChildNearToParentNear
            child_geometry.X = (owner_geometry.X + (m_align(i).horizontal_offset))
          Case GH_Relation.ChildNearToParentFar
            child_geometry.X = (owner_geometry.Right + (m_align(i).horizontal_offset))
          Case GH_Relation.ChildFarToParentNear
            ' For Far relations the offset was measured to the child's right edge, so the width is
            ' subtracted to get X. With the owner's Right at 700, a ChildFarToParentFar offset of
            ' -20 and a width of 200, X is 480.
            child_geometry.X = (owner_geometry.X + (m_align(i).horizontal_offset) - child_geometry.Width)
          Case GH_Relation.ChildFarToParentFar
            child_geometry.X = (owner_geometry.Right + (m_align(i).horizontal_offset) - child_geometry.Width)
        End Select

        Select Case m_align(i).vertical
          Case GH_Relation.ChildNearToParentNear
            child_geometry.Y = (owner_geometry.Y + (m_align(i).vertical_offset))
          Case GH_Relation.ChildNearToParentFar
            child_geometry.Y = (owner_geometry.Bottom + (m_align(i).vertical_offset))
          Case GH_Relation.ChildFarToParentNear
            child_geometry.Y = (owner_geometry.Y + (m_align(i).vertical_offset) - child_geometry.Height)
          Case GH_Relation.ChildFarToParentFar
            child_geometry.Y = (owner_geometry.Bottom + (m_align(i).vertical_offset) - child_geometry.Height)
        End Select

        'Stay on screen
        Dim screen As Rectangle = Windows.Forms.Screen.GetWorkingArea(child_geometry)

        If (child_geometry.X < screen.X) Then
          child_geometry.X = screen.X
        End If

        ' This runs after the left-edge check, so a child wider than the working area ends up
        ' flush with its right side; the bottom check likewise wins over the top check.
        If (child_geometry.Right > screen.Right) Then
          child_geometry.X = (screen.Right - child_geometry.Width)
        End If

        If (child_geometry.Y < screen.Y) Then
          child_geometry.Y = screen.Y
        End If

        If (child_geometry.Bottom > screen.Bottom) Then
          child_geometry.Y = (screen.Bottom - child_geometry.Height)
        End If

        'reapply
        m_forms(i).SetDesktopBounds(child_geometry.X, child_geometry.Y, child_geometry.Width, child_geometry.Height)
      Next

      m_ignore_dialog_events = False
      ' The new bounds become the reference for the next early-exit check.
      m_owner_prev_size = m_owner_new_size
    End Sub
#End Region
  End Class

End Namespace
