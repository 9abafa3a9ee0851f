' A custom-drawn panel used as a toolbar: instead of child controls it keeps one Rectangle per
' button and hit-tests mouse presses against them. LayoutToolbar rebuilds those rectangles from
' the current ToolbarMode. It clears them all first, then places the reinstate button at the right
' edge before the GA or SA elements, because those elements are kept only when they end left of
' it. A left press raises the event of the first rectangle that contains the point. Changing
' either property, moving the mouse or leaving the control invalidates it so it repaints.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Public Class GalapagosToolbar
    Inherits Panel

#Region "ConstructorAndFields"

    Public Sub New()
        ' UserPaint, AllPaintingInWmPaint and OptimizedDoubleBuffer paint in one double-buffered
        ' pass. ResizeRedraw repaints on every resize, since button positions follow the client
        ' size. Selectable lets the panel take focus.
        SetStyle(ControlStyles.UserPaint Or _
                 ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer Or _
                 ControlStyles.ResizeRedraw Or _
                 ControlStyles.Selectable, True)

    End Sub

    ''' <summary>
    ''' Pixel width of each button slot; the display label uses a fixed 60 instead.
    ''' </summary>
    Const ButtonSize As Integer = 26

    Dim m_mode As ToolbarMode = ToolbarMode.GA_Inactive
    ''' <summary>
    ''' While False, presses on the reinstate rectangle raise nothing even though it is still laid
    ''' out.
    ''' </summary>
    Dim m_enableReinstate As Boolean = False

    'buttons that are common
    Dim m_ButtonReinstate, m_LabelDisplay, m_ButtonDisplay100, m_ButtonDisplay50, m_ButtonDisplay25, m_ButtonDisplay10 As Rectangle

    'buttons for GA mode
    Dim m_ButtonMutate As Rectangle

#End Region

#Region "Properties"

    Public Property ToolbarMode As ToolbarMode
        Get
            Return m_mode
        End Get
        Set(value As ToolbarMode)
            ' The equal-value guard skips a needless repaint.
            If m_mode = value Then Return
            m_mode = value
            Invalidate()
        End Set
    End Property

    Public Property EnableReinstate As Boolean
        Get
            Return m_enableReinstate
        End Get
        Set(value As Boolean)
            If m_enableReinstate = value Then Return
            m_enableReinstate = value
            Invalidate()
        End Set
    End Property

#End Region

#Region "MainEvents"
    
    ''' <summary>
    ''' Step backwards through the cache until we find the initial sliders.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ReinstateGenomeClicked(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Commence a GA seeded with the start_position.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event GA_MutateClicked(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "ViewEventArgs"

    ''' <summary>
    ''' Display every solution
    ''' </summary>
    ''' <remarks></remarks>
    Public Event GA_Display100Clicked(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Display top 50% of solutions
    ''' </summary>
    ''' <remarks></remarks>
    Public Event GA_Display50Clicked(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Display top 25% of solutions
    ''' </summary>
    ''' <remarks></remarks>
    Public Event GA_Display25Clicked(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Display top 10% of solutions
    ''' </summary>
    ''' <remarks></remarks>
    Public Event GA_Display10Clicked(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "SAEvents"

    ''' <summary>
    ''' Press button to do a fixed number of iterations, then pause
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SA_NextTrackClicked(ByVal sender As Object, ByVal e As EventArgs)

#End Region


#Region "LayoutToolbar"

    ''' <summary>
    ''' ClearLayout must run first so that elements of another mode, or ones that no longer fit,
    ''' stay Empty. LayoutReinstateButton must precede the GA and SA layouts, which test against
    ''' m_ButtonReinstate.Left. Mode None leaves every rectangle Empty, so no press raises an event.
    ''' </summary>
    Private Sub LayoutToolbar()
        ClearLayout()

        Select Case ToolbarMode
            Case ToolbarMode.None

            Case ToolbarMode.GA_Active, ToolbarMode.GA_Inactive
                LayoutReinstateButton()
                LayoutGAElements()

            Case ToolbarMode.SA_Active, ToolbarMode.SA_Inactive
                LayoutReinstateButton()
                LayoutSAElements()

        End Select
    End Sub

    ''' <summary>
    ''' An Empty rectangle has zero size, so Contains is false for every point and a cleared button
    ''' can't be hit.
    ''' </summary>
    Private Sub ClearLayout()
        m_ButtonReinstate = Rectangle.Empty

        m_ButtonMutate = Rectangle.Empty
        m_LabelDisplay = Rectangle.Empty

        m_ButtonDisplay100 = Rectangle.Empty
        m_ButtonDisplay50 = Rectangle.Empty
        m_ButtonDisplay25 = Rectangle.Empty
        m_ButtonDisplay10 = Rectangle.Empty

        m_ButtonNextTrack = Rectangle.Empty

    End Sub

    ''' <summary>
    ''' The client area shrunk by 4 pixels per side; a 300 x 34 client gives X=4, Y=4, Width=292,
    ''' Height=26.
    ''' </summary>
    Private ReadOnly Property ButtonBounds() As Rectangle
        Get
            Dim layout = ClientRectangle
            layout.Inflate(-4, -4)

            Return layout
        End Get
    End Property

    ''' <summary>
    ''' Right-aligned at full inner height: with the bounds above, X = 296 - 26 = 270, so the button
    ''' spans 270 to 296.
    ''' </summary>
    Private Sub LayoutReinstateButton()
        Dim layout As Rectangle = ButtonBounds

        layout.X = layout.Right - ButtonSize
        layout.Width = ButtonSize

        m_ButtonReinstate = layout
    End Sub

    ''' <summary>
    ''' Set only by the SA layout; Empty in every other mode.
    ''' </summary>
    Dim m_ButtonNextTrack As Rectangle

    Private Sub LayoutSAElements()
        Dim layout As Rectangle = ButtonBounds

        layout.Width = ButtonSize
        ' Keeps a gap of more than 2 pixels: with bounds X=4 the button's right edge is 30, so it
        ' is kept only when the reinstate Left exceeds 32.
        If layout.Right >= m_ButtonReinstate.Left - 2 Then
            Return
        End If
        m_ButtonNextTrack = layout

    End Sub

    ''' <summary>
    ''' Each element is kept only if its right edge ends more than 2 pixels left of the reinstate
    ''' button. X advances whether or not an element was kept, so a narrow toolbar drops elements
    ''' from the right end first.
    ''' </summary>
    Private Sub LayoutGAElements()
        Dim layout As Rectangle = ButtonBounds

        layout.Width = 60
        If layout.Right < m_ButtonReinstate.Left - 2 Then
            m_LabelDisplay = layout
        End If

        layout.Width = ButtonSize
        ' Each display button starts 2 pixels past the previous right edge; after one at 32 the
        ' next ones start at 60, 88 and 116.
        layout.X = layout.Right + 2
        If layout.Right < m_ButtonReinstate.Left - 2 Then
            m_ButtonDisplay100 = layout
        End If

        layout.X = layout.Right + 2
        If layout.Right < m_ButtonReinstate.Left - 2 Then
            m_ButtonDisplay50 = layout
        End If

        layout.X = layout.Right + 2
        If layout.Right < m_ButtonReinstate.Left - 2 Then
            m_ButtonDisplay25 = layout
        End If

        layout.X = layout.Right + 2
        If layout.Right < m_ButtonReinstate.Left - 2 Then
            m_ButtonDisplay10 = layout
        End If

        ' A wider 10 pixel gap sets mutate apart from the display buttons.
        layout.X = layout.Right + 10
        If layout.Right < m_ButtonReinstate.Left - 2 Then
            m_ButtonMutate = layout
        End If

    End Sub

#End Region

#Region "MouseEvents"

    ''' <summary>
    ''' Only left presses count, and a press exactly at the client origin is ignored. Every other
    ''' rectangle, as laid out, ends left of the reinstate button, so a press on a disabled
    ''' reinstate button raises nothing. At most one event fires per press.
    ''' </summary>
    Private Sub GalapagosToolbar_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        If e.Location = Point.Empty Then Return

        If EnableReinstate AndAlso m_ButtonReinstate.Contains(e.Location) Then
            RaiseEvent ReinstateGenomeClicked(Me, New EventArgs)

        ElseIf m_ButtonDisplay100.Contains(e.Location) Then
            RaiseEvent GA_Display100Clicked(Me, New EventArgs)

        ElseIf m_ButtonDisplay50.Contains(e.Location) Then
            RaiseEvent GA_Display50Clicked(Me, New EventArgs)

        ElseIf m_ButtonDisplay25.Contains(e.Location) Then
            RaiseEvent GA_Display25Clicked(Me, New EventArgs)

        ElseIf m_ButtonDisplay10.Contains(e.Location) Then
            RaiseEvent GA_Display10Clicked(Me, New EventArgs)

        ElseIf m_ButtonMutate.Contains(e.Location) Then
            RaiseEvent GA_MutateClicked(Me, New EventArgs)

        ElseIf m_ButtonNextTrack.Contains(e.Location) Then
            RaiseEvent SA_NextTrackClicked(Me, New EventArgs)

        End If

    End Sub

    ''' <summary>
    ''' A repaint is requested on every mouse move and when the pointer leaves.
    ''' </summary>
    Private Sub GalapagosToolbar_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Invalidate()
    End Sub

    Private Sub GalapagosToolbar_MouseLeave(sender As Object, e As System.EventArgs) Handles Me.MouseLeave
        Invalidate()
    End Sub

#End Region

End Class
