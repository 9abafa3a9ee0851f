' A text box that shows a faint default message over itself while it is empty and unfocused. The
' Panel covers the whole client area and paints that message, and FixUI shows or hides it on load,
' when Text is set and when the inner TextBox gains or loses focus. A click on the panel moves
' focus into the TextBox, which hides the panel. Resizing re-centres the TextBox vertically. Each
' change to the inner text is re-raised as TextChanged with a GH_InfoTextBoxEventArgs.
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI

Namespace Grasshopper.GUI
Public Class GH_InfoTextBox

    ''' <summary>
    ''' Backing field for DefaultMessage. When it is Nothing or empty, the panel paints only the
    ''' background colour.
    ''' </summary>
    Private m_default As String = "unset"

    Public Property DefaultMessage As String
        Get
            Return m_default
        End Get
        Set(value As String)
            m_default = value
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            Return Me.TextBox.Text
        End Get
        Set(value As String)
            Me.TextBox.Text = value
            ' Setting Text from code refreshes the panel at once, because no focus event fires in
            ' that case.
            FixUI()
        End Set
    End Property

    Private Sub GH_TextBoxWithDefault_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        FixUI()
    End Sub

    Private Sub FixUI()

        ' The default message shows only when both tests pass: there is no text and the TextBox
        ' does not have focus.
        Dim showDefault = True
        If (Me.TextBox.TextLength > 0) Then showDefault = False
        If (Me.TextBox.Focused) Then showDefault = False

        If (showDefault) Then
            Panel.Visible = True
        Else
            Panel.Visible = False
        End If

    End Sub

    Private Sub GH_InfoTextBox_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged

        'Get the ClientRectangle, after that, move the Text/InputBox to the middle of the Control
        Panel.Bounds = Me.ClientRectangle

        If TextBox.Multiline Then
            TextBox.Height = Me.ClientRectangle.Height
        Else
            ' A single-line box keeps a fixed 16 px height scaled by UiScale. For example, a
            ' UiScale of 1.5 gives CInt(24) = 24.
            TextBox.Height = CInt(16 * GH_GraphicsUtil.UiScale)
        End If

        TextBox.Left = Me.ClientRectangle.Left + 1
        ' Centres the box vertically. With a client height of 30 and a box height of 16, Top = Y +
        ' 15 - 8 = Y + 7.
        TextBox.Top = CInt(Me.ClientRectangle.Y + 0.5 * Me.ClientRectangle.Height - 0.5 * TextBox.Height)
        TextBox.Width = Me.ClientRectangle.Width - 2
    End Sub

    Private Sub pnlDefault_MouseDown(sender As Object, e As MouseEventArgs) Handles Panel.MouseDown
        ' Select raises GotFocus, which also calls FixUI. After this the TextBox is focused, so
        ' the panel is hidden.
        TextBox.Select()
        FixUI()
    End Sub

    Private Sub DefaultMessage_Paint(sender As Object, e As PaintEventArgs) Handles Panel.Paint
        ' Clearing to the TextBox background makes the panel look like the empty text box beneath
        ' the message.
        e.Graphics.Clear(TextBox.BackColor)
        If (m_default Is Nothing OrElse m_default.Length = 0) Then Exit Sub
        ' Alpha 80 of 255 black gives a translucent grey over the cleared background.
        Dim brush As New SolidBrush(Color.FromArgb(80, 0, 0, 0))
        Dim format As New StringFormat
        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center
        format.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        e.Graphics.DrawString(m_default, TextBox.Font, brush, Panel.ClientRectangle, format)

        brush.Dispose()
        format.Dispose()
    End Sub

    Private Sub TextBox_GotFocus(sender As Object, e As EventArgs) Handles TextBox.GotFocus
        FixUI()
    End Sub

    Private Sub TextBox_LostFocus(sender As Object, e As EventArgs) Handles TextBox.LostFocus
        FixUI()
    End Sub

    ''' <summary>
    ''' Raised on every change of the inner text, including changes made through the Text setter.
    ''' </summary>
    Public Event TextChanged(sender As Object, e As GH_InfoTextBoxEventArgs)

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TextBox.TextChanged
      RaiseEvent TextChanged(Me, New GH_InfoTextBoxEventArgs(Me))
    End Sub

End Class

Public Class GH_InfoTextBoxEventArgs : Inherits EventArgs

  Private m_control As GH_InfoTextBox
  Private m_text As String

  Public Sub New(control As GH_InfoTextBox)
    m_control = control
    ' The text is copied when the args are built, so Text keeps that value while TextBox returns
    ' the live control.
    m_text = control.TextBox.Text
  End Sub

  Public ReadOnly Property Control As GH_InfoTextBox
    Get
      Return m_control
    End Get
  End Property
  Public ReadOnly Property TextBox As System.Windows.Forms.TextBox
    Get
      Return m_control.TextBox
    End Get
  End Property

  Public ReadOnly Property Text As String
    Get
      Return m_text
    End Get
  End Property
End Class
End Namespace
