' A user control that lays a placeholder panel over its inner text box and shows a faint default
' message while the box is empty and unfocused. FixUI alone decides whether the panel is visible.
' It runs again on load, when Text is set, when the box gains or loses focus, and when the panel
' is clicked. Clicking the panel moves focus into the text box, so the placeholder hides before
' typing starts.
Namespace Grasshopper.GUI
Partial Public Class GH_TextBoxWithDefault
  Inherits System.Windows.Forms.UserControl

  ''' <summary>
  ''' Placeholder painted on pnlDefault; when null or empty the panel is still cleared but no text
  ''' is drawn.
  ''' </summary>
  Private m_default As String = "unset"

  Public Sub New()
    Me.InitializeComponent()
  End Sub

  Public Property DefaultMessage() As String
    Get
      Return m_default
    End Get
    Set(ByVal value As String)
      m_default = value
    End Set
  End Property

  Public Overrides Property Text() As String
    Get
      Return Me.TextBox.Text
    End Get
    Set(ByVal value As String)
      Me.TextBox.Text = value
      ' Setting Text from code does not move focus, so the overlay must be checked again here or
      ' it could cover new text.
      Me.FixUI()
    End Set
  End Property

  Private Sub GH_TextBoxWithDefault_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' Docking with Fill stretches the overlay across the whole client area of the control.
    Me.pnlDefault.Dock = DockStyle.Fill
    Me.FixUI()
  End Sub

  Private Sub FixUI()
    Dim hasDefault As Boolean = True

    If (Me.TextBox.TextLength > 0) Then hasDefault = False
    ' A focused box never shows the placeholder, even when it is empty.
    If (TextBox.Focused) Then hasDefault = False

    If (hasDefault) Then
      Me.pnlDefault.Visible = True
    Else
      Me.pnlDefault.Visible = False
    End If
  End Sub

  Private Sub pnlDefault_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlDefault.MouseDown
    ' Select gives the text box focus, so the FixUI call that follows sees Focused as True and
    ' hides the overlay.
    Me.TextBox.Select()
    Me.FixUI()
  End Sub
  Private Sub DefaultMessage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlDefault.Paint
    ' Clearing to the text box's back color makes the overlay blend with the box behind it.
    e.Graphics.Clear(TextBox.BackColor)
    If (m_default Is Nothing) Then Return
    If (m_default.Length = 0) Then Return

    ' Black at alpha 80 of 255 draws the message as a faint gray over that background.
    Dim bb As New SolidBrush(Color.FromArgb(80, 0, 0, 0))
    Dim sf As New StringFormat()
    sf.Alignment = StringAlignment.Center
    sf.LineAlignment = StringAlignment.Center
    sf.Trimming = StringTrimming.EllipsisCharacter

    e.Graphics.DrawString(m_default, TextBox.Font, bb, Me.pnlDefault.ClientRectangle, sf)

    bb.Dispose()
    sf.Dispose()
  End Sub

#Region "Textbox events"
  Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox.GotFocus
    Me.FixUI()
  End Sub

  Private Sub TextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox.LostFocus
    Me.FixUI()
  End Sub
#End Region

End Class
End Namespace
