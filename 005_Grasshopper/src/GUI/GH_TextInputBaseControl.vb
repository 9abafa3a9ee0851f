' A base control that lets the user edit its value in place through an overlay panel, with a text
' box and OK and cancel panels. Subclasses hook in through Input_Supply for the starting text,
' Input_Parse to check the text and Input_Assign to commit it. While inactive, the overlay sits
' off-screen, so its text box can still hold focus and receive keystrokes. Typing (when
' ShowTextInputOnKeyDown is set) or a left double-click activates it. Enter, the OK panel or the
' text box losing focus commits the text. Escape or the cancel panel discards it. ShowTextInput
' and HideTextInput swap BorderStyle with a cached value and call FixInputPanelLayout.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Grasshopper.GUI
Public Class GH_TextInputBaseControl

    'A textbox to input text values of any kind

    Private Shared m_iconOK As Bitmap = My.Resources.Res_SignalIcons.OK_16x16
    ''' <summary>
    ''' Shared icons, loaded once for all instances and drawn on the OK and cancel panels.
    ''' </summary>
    Private Shared m_iconCC As Bitmap = My.Resources.Res_SignalIcons.Error_16x16

    ''' <summary>
    ''' Holds the border style while input is active, when the border is set to None. It is restored
    ''' on hide.
    ''' </summary>
    Private m_borderStyleCache As BorderStyle
    Private m_activeTextInput As Boolean = False
    Private m_showOnKeyDown As Boolean = True
    Private m_showOnDoubleClick As Boolean = True

    Public Sub New()

        InitializeComponent()

        ' Selectable lets the control take focus. The Enter handler then passes focus on to the
        ' hidden text box.
        Me.SetStyle(ControlStyles.Selectable, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)

        ' Parks the input panel off-screen at x = -100 with a width of 10. FixInputPanelLayout
        ' restores the same values on hide.
        panelInput.Left = -100
        panelInput.Width = 10
    End Sub

    Private Sub GH_TextInputBaseControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        m_borderStyleCache = BorderStyle
    End Sub

    <Browsable(False)> _
    Public ReadOnly Property IsTextInputActive As Boolean
        Get
            Return m_activeTextInput
        End Get
    End Property
    <Category("Text Input"), DisplayName("Show on KeyDown"), Description("Show the text input override on keydown events")> _
    Public Property ShowTextInputOnKeyDown As Boolean
        Get
            Return m_showOnKeyDown
        End Get
        Set(value As Boolean)
            m_showOnKeyDown = value
        End Set
    End Property

    <Category("Text Input"), DisplayName("Show on DoubleClick"), Description("Show the text input override on double click events")> _
    Public Property ShowTextInputOnDoubleClick As Boolean
        Get
            Return m_showOnDoubleClick
        End Get
        Set(value As Boolean)
            m_showOnDoubleClick = value
        End Set
    End Property

    ''' <summary>
    ''' Receives the raw text on every commit path. The base does nothing with it.
    ''' </summary>
    Protected Overridable Sub Input_Assign(text As String)
    End Sub

    ''' <summary>
    ''' Called on each non-empty text change while input is active. A False result only colours the
    ''' text red and does not block a commit.
    ''' </summary>
    Protected Overridable Function Input_Parse(text As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Supplies the starting text on a double-click. The base returns an empty string.
    ''' </summary>
    Protected Overridable Function Input_Supply() As String
        Return String.Empty
    End Function

    Private Sub FixInputPanelLayout()

        If (Me.IsTextInputActive) Then
            Dim r As Rectangle = Me.ClientRectangle
            panelInput.SetBounds(r.X, r.Y, r.Width, r.Height)

            Me.panelOK.Width = 20
            Me.panelCancel.Width = 20
            r = Me.panelInput.ClientRectangle
            Me.textboxInput.Left = r.Left
            ' The text box runs from the panel's left edge to the OK panel's left edge.
            Me.textboxInput.Width = Me.panelOK.Left - r.Left
            Me.textboxInput.Height = r.Height
            ' If the box keeps its own height instead, it is still centred. For example, r.Height
            ' = 20 and a box height of 16 give Top = Floor(0 + 10 - 8) = 2.
            Me.textboxInput.Top = Convert.ToInt32(Math.Floor(r.Top + 0.5 * r.Height - (Me.textboxInput.Height * 0.5)))

        Else
            panelInput.Width = 10
            panelInput.Left = -100
            ' Clearing raises TextChanged, but that handler exits on empty text, so hiding does
            ' not reactivate input.
            Me.textboxInput.Clear()
        End If

        Me.Invalidate()
    End Sub

    Protected Sub ShowTextInput()
        ' This guard stops a second call from caching None as the border style to restore.
        If (Me.IsTextInputActive) Then Exit Sub

        m_activeTextInput = True
        ' The border is cached here, not just on Load, so any border change made after loading is
        ' restored.
        m_borderStyleCache = BorderStyle
        BorderStyle = BorderStyle.None
        FixInputPanelLayout()
    End Sub

    Protected Sub HideTextInput()
        If (Not Me.IsTextInputActive) Then Exit Sub

        m_activeTextInput = False
        BorderStyle = m_borderStyleCache
        FixInputPanelLayout()
    End Sub

    Private Sub GH_TextInputBaseControl_ClientSizeChanged(sender As Object, e As EventArgs) Handles Me.ClientSizeChanged
        FixInputPanelLayout()
    End Sub

    Private Sub panelOK_Paint(sender As Object, e As PaintEventArgs) Handles panelOK.Paint
        If (Not Me.IsTextInputActive) Then Exit Sub

        Dim r As Rectangle = Me.panelOK.ClientRectangle
        r.Width -= 1
        r.Height -= 1

        ' The hover state is read from the cursor position because these panels are repainted by
        ' their MouseEnter and MouseLeave handlers.
        Dim mouse_pt As Point = Me.panelOK.PointToClient(Cursor.Position)
        If (Me.panelOK.ClientRectangle.Contains(mouse_pt)) Then
            Dim pen As Pen = GH_GraphicsUtil.HighlightPen()
            Dim brush As Brush = GH_GraphicsUtil.HighlightBrush()
            e.Graphics.FillRectangle(brush, r)
            e.Graphics.DrawRectangle(pen, r)
            pen.Dispose()
            brush.Dispose()
        Else
            ' Without hover, the panel is cleared to the input panel's colour so that it blends in
            ' behind the icon.
            e.Graphics.Clear(Me.panelInput.BackColor)
        End If

        GH_GraphicsUtil.RenderIcon(e.Graphics, Me.panelOK.ClientRectangle, m_iconOK)
    End Sub

    Private Sub panelCancel_Paint(sender As Object, e As PaintEventArgs) Handles panelCancel.Paint
        If (Not IsTextInputActive) Then Exit Sub

        Dim r As Rectangle = Me.panelCancel.ClientRectangle
        r.Width -= 1
        r.Height -= 1

        Dim mouse_pt As Point = Me.panelCancel.PointToClient(Cursor.Position)
        If (Me.panelCancel.ClientRectangle.Contains(mouse_pt)) Then
            Dim pen As Pen = GH_GraphicsUtil.HighlightPen()
            Dim brush As Brush = GH_GraphicsUtil.HighlightBrush()
            e.Graphics.FillRectangle(brush, r)
            e.Graphics.DrawRectangle(pen, r)
            pen.Dispose()
            brush.Dispose()
        Else
            e.Graphics.Clear(Me.panelInput.BackColor)
        End If

        GH_GraphicsUtil.RenderIcon(e.Graphics, Me.panelCancel.ClientRectangle, m_iconCC)
    End Sub

    Private Sub textboxInput_GotFocus(sender As Object, e As EventArgs) Handles textboxInput.GotFocus
        Me.Invalidate()
    End Sub
    Private Sub textboxInput_LostFocus(sender As Object, e As EventArgs) Handles textboxInput.LostFocus
        Me.Invalidate()
    End Sub

    Private Sub GH_TextInputBaseControl_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged
        Me.textboxInput.Enabled = Me.Enabled
    End Sub

    Private Sub GH_TextInputBaseControl_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
        If (Me.Enabled AndAlso Not Me.IsTextInputActive AndAlso Me.ShowTextInputOnDoubleClick) Then
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                ' The text is set and selected before activating, so typing replaces it. If
                ' Input_Supply returns empty, TextChanged exits early and ShowTextInput below does
                ' the activation.
                Me.textboxInput.Text = Input_Supply()
                Me.textboxInput.SelectAll()
                ShowTextInput()
            End If
        End If
    End Sub
    Private Sub GH_TextInputBaseControl_Enter(sender As Object, e As EventArgs) Handles Me.Enter
        ' Focus always goes to the text box, even when it is off-screen, so the next keystroke
        ' reaches textboxInput_TextChanged.
        Me.textboxInput.Focus()
    End Sub
    Private Sub GH_TextInputBaseControl_Leave(sender As Object, e As EventArgs) Handles Me.Leave
        HideTextInput()
    End Sub

    Private Sub textboxInput_Leave(sender As Object, e As EventArgs) Handles textboxInput.Leave
        If (Me.IsTextInputActive) Then
            ' Losing focus while active, for example when clicking elsewhere, commits the text
            ' rather than discarding it.
            Input_Assign(textboxInput.Text)
            HideTextInput()
        End If
    End Sub

    Private Sub panelOK_MouseDown(sender As Object, e As MouseEventArgs) Handles panelOK.MouseDown
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' A left click on OK commits the text and closes the editor. Other buttons are
            ' ignored.
            Input_Assign(textboxInput.Text)
            HideTextInput()
        End If
    End Sub
    Private Sub panelOK_MouseEnter(sender As Object, e As EventArgs) Handles panelOK.MouseEnter
        Me.panelOK.Invalidate()
    End Sub
    Private Sub panelOK_MouseLeave(sender As Object, e As EventArgs) Handles panelOK.MouseLeave
        Me.panelOK.Invalidate()
    End Sub

    Private Sub panelCancel_MouseDown(sender As Object, e As MouseEventArgs) Handles panelCancel.MouseDown
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' Cancel hides the editor without calling Input_Assign. Hiding clears the typed text.
            HideTextInput()
        End If
    End Sub
    Private Sub panelCancel_MouseEnter(sender As Object, e As EventArgs) Handles panelCancel.MouseEnter
        Me.panelCancel.Invalidate()
    End Sub
    Private Sub panelCancel_MouseLeave(sender As Object, e As EventArgs) Handles panelCancel.MouseLeave
        Me.panelCancel.Invalidate()
    End Sub

    Private Sub textboxInput_TextChanged(sender As Object, e As EventArgs) Handles textboxInput.TextChanged
        ' When key-down activation is off, typing into the hidden box does nothing until input is
        ' opened another way.
        If Me.ShowTextInputOnKeyDown = False AndAlso Not Me.IsTextInputActive Then Exit Sub

        ' Don't change text input on empty inputs
        If Me.textboxInput.TextLength = 0 Then Exit Sub

        If Not Me.IsTextInputActive Then
            ShowTextInput()
        End If

        If (Input_Parse(Me.textboxInput.Text)) Then
            Me.textboxInput.ForeColor = Me.ForeColor
        Else
            ' Text that fails Input_Parse is drawn in dark red as feedback only.
            Me.textboxInput.ForeColor = Color.FromArgb(200, 0, 0)
        End If
    End Sub
    Private Sub textboxInput_KeyDown(sender As Object, e As KeyEventArgs) Handles textboxInput.KeyDown
        ' Enter and Escape are handled only while input is active. Other keys pass through to the
        ' text box unchanged.
        If (Me.IsTextInputActive) Then
            Select Case e.KeyCode
                Case Keys.Enter
                    Input_Assign(textboxInput.Text)
                    HideTextInput()
                Case Keys.Escape
                    HideTextInput()
                Case Else

            End Select
        End If
    End Sub

End Class
End Namespace
