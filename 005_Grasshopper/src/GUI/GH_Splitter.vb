' Provides a docked strip that the user drags to resize the sibling control lying against its
' edge, and shows a hatched highlight that fades in while the mouse is over it. FindNeighbour
' chooses that sibling from the Dock side and exact edge alignment, and it runs again whenever
' dock, location or size change outside a drag. A left-button press records the screen cursor
' position and the neighbour's size. Each later mouse move turns the cursor offset into a new
' size, which LimitGrip_Horizontal or LimitGrip_Vertical clamps to MinSize and MaxSize before
' applying it. A timer started on mouse enter drives the fade by repeatedly invalidating the
' background.
Imports System.Drawing.Drawing2D
Namespace Grasshopper.GUI

    Public Class GH_Splitter
        Inherits UserControl

        ''' <summary>
        ''' The sibling resized by dragging; it is Nothing when Dock is not a side or no sibling
        ''' edge lines up, and mouse down then never starts a drag.
        ''' </summary>
        Protected m_neighbour As Control
        Protected m_minsize As Integer = 0
        Protected m_maxsize As Integer = Integer.MaxValue

        ''' <summary>
        ''' Screen cursor position and neighbour size captured on mouse down; every move computes
        ''' the size from these rather than from the previous move, so clamping on one move does not
        ''' carry into the next.
        ''' </summary>
        Protected m_mousedown As Point
        Protected m_startsize As Integer
        ''' <summary>
        ''' True from a left-button press until release or cancel; while set, layout events skip
        ''' FindNeighbour.
        ''' </summary>
        Protected m_dragging As Boolean = False

        Public Sub New()

            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
            ' Double buffering with all painting done in WM_PAINT keeps the 30 ms fade repaints
            ' from flickering.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        End Sub

        Private Sub GH_Splitter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            FindNeighbour()
        End Sub

#Region "Finding the Neighbour"
        Private Sub GH_Splitter_DockChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.DockChanged
            ' FindNeighbour clears m_neighbour before searching, and resizing the neighbour can
            ' move or resize this docked splitter, so skipping the lookup mid-drag keeps the drag
            ' target from being lost.
            If (Not m_dragging) Then
                FindNeighbour()
            End If
        End Sub
        Private Sub GH_Splitter_LocationChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.LocationChanged
            If (Not m_dragging) Then
                FindNeighbour()
            End If
        End Sub
        Private Sub GH_Splitter_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
            If (Not m_dragging) Then
                FindNeighbour()
            End If
        End Sub
#End Region

        <ComponentModel.Category("Layout"), _
         ComponentModel.Description("Minimum allowed neighbour size in pixels")> _
        Public Property MinSize() As Integer
            Get
                Return m_minsize
            End Get
            Set(ByVal value As Integer)
                m_minsize = value
                ' Applies the new limit to the current neighbour at once; if no neighbour has been
                ' found yet, nothing changes until a drag or AdjustNeighbour.
                HardFix()
            End Set
        End Property
        <ComponentModel.Category("Layout"), _
         ComponentModel.Description("Maximum allowed neighbour size in pixels")> _
        Public Property MaxSize() As Integer
            Get
                Return m_maxsize
            End Get
            Set(ByVal value As Integer)
                m_maxsize = value
                HardFix()
            End Set
        End Property
        <ComponentModel.Category("Layout"), _
         ComponentModel.Description("name of neighbour control")> _
        Public ReadOnly Property Neighbour() As String
            Get
                ' Reading this property, for example from the property grid, can run a lookup and
                ' so change m_neighbour.
                If m_neighbour Is Nothing Then
                    FindNeighbour()
                End If

                If (m_neighbour Is Nothing) Then
                    Return "No neighbour"
                Else
                    Return String.Format("{0}::{1}", m_neighbour.Name, m_neighbour.Text)
                End If
            End Get
        End Property
        Public Sub FindNeighbour()
            '// first, reset neighbour
            m_neighbour = Nothing

            '// set appropriate cursor
            Select Case Me.Dock
                Case DockStyle.Top, DockStyle.Bottom
                    Me.Cursor = Cursors.HSplit
                Case DockStyle.Left, DockStyle.Right
                    Me.Cursor = Cursors.VSplit
                Case Else
                    Me.Cursor = Cursors.Default
                    Exit Sub
            End Select

            '// now find neighbour, if any
            Dim host As Control = Me.Parent
            If host Is Nothing Then Return
            Select Case Me.Dock
                ' The neighbour is the first sibling, in Controls order, whose facing edge touches
                ' the splitter and whose perpendicular extent matches exactly; for Left dock that
                ' is the control whose Right equals this Left, with the same Top and Bottom.
                Case DockStyle.Left
                    For Each c As Control In host.Controls
                        If (Not c Is Me) Then
                            If ((c.Right = Me.Left) AndAlso (c.Top = Me.Top) AndAlso (c.Bottom = Me.Bottom)) Then
                                m_neighbour = c
                                Return
                            End If
                        End If
                    Next
                Case DockStyle.Right
                    For Each c As Control In host.Controls
                        If (Not c Is Me) Then
                            If ((c.Left = Me.Right) AndAlso (c.Top = Me.Top) AndAlso (c.Bottom = Me.Bottom)) Then
                                m_neighbour = c
                                Return
                            End If
                        End If
                    Next
                Case DockStyle.Top
                    For Each c As Control In host.Controls
                        If (Not c Is Me) Then
                            If ((c.Bottom = Me.Top) AndAlso (c.Left = Me.Left) AndAlso (c.Right = Me.Right)) Then
                                m_neighbour = c
                                Return
                            End If
                        End If
                    Next
                Case DockStyle.Bottom
                    For Each c As Control In host.Controls
                        If (Not c Is Me) Then
                            If ((c.Top = Me.Bottom) AndAlso (c.Left = Me.Left) AndAlso (c.Right = Me.Right)) Then
                                m_neighbour = c
                                Return
                            End If
                        End If
                    Next
            End Select
        End Sub
        Protected Sub HardFix()
            If (Not m_neighbour Is Nothing) Then
                ' The minimum is applied before the maximum, so if MinSize exceeds MaxSize the
                ' neighbour ends at MaxSize; the LimitGrip methods keep the same order.
                Select Case Me.Dock
                    Case DockStyle.Left, DockStyle.Right
                        If (m_neighbour.Width < m_minsize) Then m_neighbour.Width = m_minsize
                        If (m_neighbour.Width > m_maxsize) Then m_neighbour.Width = m_maxsize
                    Case DockStyle.Bottom, DockStyle.Top
                        If (m_neighbour.Height < m_minsize) Then m_neighbour.Height = m_minsize
                        If (m_neighbour.Height > m_maxsize) Then m_neighbour.Height = m_maxsize
                End Select
            End If
        End Sub

        Public Sub AdjustNeighbour()
            ' Feeds the neighbour's current size through the drag clamping and snapping; for a
            ' plain control 350 wide with MaxSize 300, the width becomes 300 and the control is
            ' refreshed.
            If (m_neighbour Is Nothing) Then FindNeighbour()

            If (Not m_neighbour Is Nothing) Then
                Select Case Me.Dock
                    Case DockStyle.Left, DockStyle.Right
                        LimitGrip_Horizontal(m_neighbour.Width)
                    Case DockStyle.Bottom, DockStyle.Top
                        LimitGrip_Vertical(m_neighbour.Height)
                End Select
            End If
        End Sub

#Region "Mouse-based adjustments"
        Private Sub LimitGrip_Horizontal(ByVal new_width As Integer)
            new_width = Math.Max(new_width, m_minsize)
            new_width = Math.Min(new_width, m_maxsize)

            ' A fixed-size neighbour may snap the clamped width to a value of its own choosing,
            ' and that value is applied as returned, without clamping again.
            If (TypeOf (m_neighbour) Is IGH_FixedSizeControl) Then
                new_width = (CType(m_neighbour, IGH_FixedSizeControl)).NearestWidth(new_width)
            End If

            ' Width is set and Refresh called only on an actual change, which avoids a synchronous
            ' repaint on every mouse move that leaves the size unchanged.
            If (Not m_neighbour.Width = new_width) Then
                m_neighbour.Width = new_width
                m_neighbour.Refresh()
            End If

        End Sub
        Private Sub LimitGrip_Vertical(ByVal new_height As Integer)
            new_height = Math.Max(new_height, m_minsize)
            new_height = Math.Min(new_height, m_maxsize)

            If (TypeOf (m_neighbour) Is IGH_FixedSizeControl) Then
                new_height = CType(m_neighbour, IGH_FixedSizeControl).NearestHeight(new_height)
            End If

            If (Not m_neighbour.Height = new_height) Then
                m_neighbour.Height = new_height
                m_neighbour.Refresh()
            End If

        End Sub
        Private Sub GH_Splitter_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
            If (Not m_neighbour Is Nothing) Then
                Select Case e.Button
                    Case MouseButtons.Left
                        ' Cursor.Position is in screen coordinates, so the later offset does not
                        ' depend on where the splitter itself moves as its neighbour resizes.
                        m_mousedown = Cursor.Position
                        m_dragging = True
                        Select Case Me.Dock
                            Case DockStyle.Left, DockStyle.Right
                                m_startsize = m_neighbour.Width
                            Case DockStyle.Bottom, DockStyle.Top
                                m_startsize = m_neighbour.Height
                        End Select
                    Case Else
                        m_mousedown = Point.Empty
                        m_dragging = False
                End Select
            End If
        End Sub
        Private Sub GH_Splitter_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
            If m_dragging Then
                If (Not m_neighbour Is Nothing) Then
                    Select Case e.Button
                        Case MouseButtons.Left
                            Dim npoint As Point = Cursor.Position
                            Select Case Me.Dock
                                ' The signs make the edge follow the mouse. With Left dock and a
                                ' start width of 200, moving right by 30 gives dx = -30 and a
                                ' width of 230. With Right dock the neighbour lies to the right,
                                ' so the same move gives dx = 30 and a width of 170.
                                Case DockStyle.Left
                                    Dim dx As Integer = (m_mousedown.X - npoint.X)
                                    LimitGrip_Horizontal(m_startsize - dx)
                                Case DockStyle.Right
                                    Dim dx As Integer = (npoint.X - m_mousedown.X)
                                    LimitGrip_Horizontal(m_startsize - dx)
                                Case DockStyle.Top
                                    Dim dy As Integer = (m_mousedown.Y - npoint.Y)
                                    LimitGrip_Vertical(m_startsize - dy)
                                Case DockStyle.Bottom
                                    Dim dy As Integer = (npoint.Y - m_mousedown.Y)
                                    LimitGrip_Vertical(m_startsize - dy)
                            End Select
                        ' A move that no longer reports the left button as held ends the drag.
                        Case Else
                            m_mousedown = Point.Empty
                            m_dragging = False
                    End Select
                End If
            End If
        End Sub
        Private Sub GH_Splitter_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
            m_mousedown = Point.Empty
            m_dragging = False
        End Sub
#End Region

#Region "Drawing the grip"
        ''' <summary>
        ''' Fade state: the start time of the current hover and the alpha values for the hatch's
        ''' foreground (alpha0) and background (alpha1) colours.
        ''' </summary>
        Private m_fade_start As DateTime
        Private m_fade_alpha0 As Integer = 0
        Private m_fade_alpha1 As Integer = 0
        Private WithEvents m_fade_timer As New Timer()

        Private Sub GH_Splitter_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
            m_fade_start = DateTime.Now
            m_fade_timer.Interval = 30
            ' Each hover restarts the fade from its own start time, and the ticks measure elapsed
            ' wall-clock time rather than counting, so late ticks do not slow the fade.
            m_fade_timer.Start()
        End Sub
        Private Sub GH_Splitter_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
            m_fade_timer.Stop()
            ' Zeroing both alphas makes OnPaintBackground skip the hatch on the next repaint, so
            ' the highlight disappears at once instead of fading out.
            m_fade_alpha0 = 0
            m_fade_alpha1 = 0
            Me.Invalidate()
        End Sub

        Private Sub FadeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_fade_timer.Tick
            Dim delta As TimeSpan = DateTime.Now - m_fade_start
            Dim t As Double = delta.TotalMilliseconds
            m_fade_alpha0 = GH_GraphicsUtil.BlendInteger(200.0, 500.0, 0, 100, t)
            m_fade_alpha1 = GH_GraphicsUtil.BlendInteger(400.0, 700.0, 0, 100, t)

            ' The timer stops once alpha1 reaches 100, and the final values stay until the mouse
            ' leaves.
            If (m_fade_alpha1 >= 100) Then m_fade_timer.Stop()

            Me.Invalidate()
        End Sub
        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            e.Graphics.Clear(Me.BackColor)

            ' Only alpha0 decides whether the hatch is drawn; both colours come from
            ' ForegroundColour of BackColor, each with its own alpha.
            If m_fade_alpha0 > 0 Then
                Dim c0 As Color = Color.FromArgb(m_fade_alpha0, GH_GraphicsUtil.ForegroundColour(Me.BackColor, 255))
                Dim c1 As Color = Color.FromArgb(m_fade_alpha1, GH_GraphicsUtil.ForegroundColour(Me.BackColor, 255))

                Dim B As New HatchBrush(System.Drawing.Drawing2D.HatchStyle.DarkDownwardDiagonal, c0, c1)
                Dim R As Rectangle = Me.ClientRectangle
                ' One pixel is taken off the height, so the bottom row shows only the cleared
                ' BackColor.
                R.Height = R.Height - 1
                e.Graphics.FillRectangle(B, R)
                B.Dispose()
            End If
        End Sub
        ''' <summary>
        ''' The empty override skips MyBase.OnPaint, so Paint event handlers are not raised, and all
        ''' drawing is done in OnPaintBackground.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        End Sub
#End Region

    End Class

End Namespace
