' A control that shows its current Font as a clickable label and lets the user pick a new font in
' a modal dialog. Three flags (family, style, size) decide what the label shows, whether it acts
' as a link, and which picker controls are enabled. Setting a flag or changing Font rebuilds the
' label text. Accepting the dialog assigns the picked font to Font, which refreshes the label
' through the FontChanged handler. A scroller gets a shadow and a top line drawn after its own
' painting.
Imports System.Windows.Forms
Imports System.Drawing

Namespace Grasshopper.GUI
Public Class GH_FontControl

  '''<summary>
  '''  Allow the user to change the Font FontFamily.
  '''</summary>
  Public Property AllowFamilyOverride() As Boolean
    Get
      Return Me.m_allowFamily
    End Get
    Set(ByVal value As Boolean)
      Me.m_allowFamily = value
      UpdateLabel()
    End Set
  End Property

  '''<summary>
  '''  Allow the user to change the FontStyle.
  '''</summary>
  Public Property AllowStyleOverride() As Boolean
    Get
      Return Me.m_allowStyle
    End Get
    Set(ByVal value As Boolean)
      Me.m_allowStyle = value
      UpdateLabel()
    End Set
  End Property

  '''<summary>
  '''  Allow the user to change the Font size.
  '''</summary>
  Public Property AllowSizeOverride() As Boolean
    Get
      Return Me.m_allowSize
    End Get
    Set(ByVal value As Boolean)
      Me.m_allowSize = value
      UpdateLabel()
    End Set
  End Property

  ''' <summary>
  ''' The label is given the system default font so that it does not take on the font it describes.
  ''' </summary>
  Private Sub GH_FontControl_Load(ByVal sender As System.Object, ByVal e As EventArgs) Handles MyBase.Load
    Me.FontScroller.PostPaintDelegate = AddressOf Me.ScrollerPostPaint
    Me.FontLabel.Font = SystemFonts.DefaultFont
  End Sub
  ''' <summary>
  ''' Runs after the scroller has painted. It draws a 10-pixel shadow downward from the scroller's
  ''' top edge and a dark line along that edge.
  ''' </summary>
  Private Sub ScrollerPostPaint(ByVal graphics As Graphics)
    Dim r As Rectangle = Me.FontScroller.ClientRectangle
    GH_GraphicsUtil.ShadowHorizontal(graphics, r.Left, r.Right, r.Top, 10, True, 50)
    graphics.DrawLine(System.Drawing.SystemPens.ControlDarkDark, r.Left, r.Top, r.Right, r.Top)
  End Sub

  #Region " Sizing "
  ''' <summary>
  ''' The label height is set before the base layout runs, so the layout pass uses the 30-pixel
  ''' height.
  ''' </summary>
  Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
    Me.FontLabel.Height = 30
    MyBase.OnLayout(e)
  End Sub
  #End Region

  ''' <summary>
  ''' This also fires when the dialog's result is assigned to Font, so the scroller and label follow
  ''' every change.
  ''' </summary>
  Private Sub GH_FontControl_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
    Me.FontScroller.Font = Me.Font

    UpdateLabel()
  End Sub
  ''' <summary>
  ''' Example: Arial, 12pt, bold and underlined, with size and style allowed, gives "Arial  12pt
  ''' bold". Underline and strikeout are masked out so they cannot stop a bold or italic match. A
  ''' regular style adds nothing.
  ''' </summary>
  Private Sub UpdateLabel()
    Dim txt As String = String.Format("{0}", Me.Font.FontFamily.Name)
    If Me.AllowSizeOverride Then txt &= String.Format("  {0}pt", Me.Font.SizeInPoints)
    If Me.AllowStyleOverride Then
      Dim temp As FontStyle = Me.Font.Style
      temp = temp And (Not FontStyle.Underline)

      Select Case (temp And (Not FontStyle.Strikeout))
        Case FontStyle.Bold
          txt &= " bold"
        Case FontStyle.Italic
          txt &= " italic"
        Case (FontStyle.Bold Or FontStyle.Italic)
          txt &= " bold+italic"
        Case Else
          ' No action.
      End Select
    End If

    Me.FontLabel.Text = txt

    ' With every flag False, the links are removed so the label reads as plain text. Otherwise a
    ' link is created only if none exists, so the existing link is not added twice.
    If (Me.AllowFamilyOverride = False) AndAlso (Me.AllowSizeOverride = False) AndAlso (Me.AllowStyleOverride = False) Then
      Me.FontLabel.Links.Clear()
    ElseIf Me.FontLabel.Links.Count = 0 Then
      Me.FontLabel.LinkArea = New LinkArea(0, -1)
    End If
  End Sub

  Private Sub FontLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles FontLabel.LinkClicked

    ' Uses the same all-False test as the label, so a click does nothing when no override is
    ' allowed.
    If (Me.AllowFamilyOverride = False) AndAlso (Me.AllowSizeOverride = False) AndAlso (Me.AllowStyleOverride = False) Then Return

    '' We'll need a little window...!
    Dim dialog As New System.Windows.Forms.Form
    dialog.ShowInTaskbar = False
    dialog.ShowIcon = False
    dialog.StartPosition = FormStartPosition.Manual
    ' Sizes go through UiAdjust so that the dialog and its buttons scale together.
    dialog.Size = New System.Drawing.Size(UiAdjust(300), UiAdjust(600))
    dialog.SizeGripStyle = Windows.Forms.SizeGripStyle.Hide
    dialog.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow

    Dim p_buttons As New Panel
    p_buttons.Height = UiAdjust(32)
    p_buttons.Dock = DockStyle.Bottom
    p_buttons.Padding = New Padding(0, UiAdjust(8), 0, 0)

    dialog.Controls.Add(p_buttons)

    Dim B_Ok As New System.Windows.Forms.Button
    B_Ok.AutoSize = True
    B_Ok.Text = "OK"
    B_Ok.DialogResult = Windows.Forms.DialogResult.OK
    B_Ok.Dock = DockStyle.Right
    B_Ok.Width = UiAdjust(80)
    p_buttons.Controls.Add(B_Ok)

    Dim B_Cancel As New System.Windows.Forms.Button
    B_Cancel.AutoSize = True
    B_Cancel.Text = "Cancel"
    B_Cancel.DialogResult = Windows.Forms.DialogResult.Cancel
    B_Cancel.Dock = DockStyle.Right
    B_Cancel.Width = UiAdjust(80)
    p_buttons.Controls.Add(B_Cancel)

    ' The picker starts from the current font. Each part of the picker is enabled only when its
    ' matching flag allows it.
    Dim picker As New GH_FontPicker
    picker.SelectedFont = Me.Font
    picker.Dock = DockStyle.Fill
    picker.FontList.Enabled = Me.AllowFamilyOverride
    picker.BoldCheck.Enabled = Me.AllowStyleOverride
    picker.ItalicCheck.Enabled = Me.AllowStyleOverride
    picker.SizeScroller.Enabled = Me.AllowSizeOverride

    dialog.Controls.Add(picker)
    dialog.Controls.Add(p_buttons)

    GH_WindowsControlUtil.FixTextRenderingDefault(dialog.Controls)
    GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)


    ' The dialog is modal and owned by the form that contains this control. Only OK writes the
    ' picked font back. The dialog is disposed explicitly after it closes.
    Dim rc As DialogResult = dialog.ShowDialog(Me.FindForm)
    If rc = Windows.Forms.DialogResult.OK Then
      Me.Font = picker.SelectedFont
    End If
    dialog.Dispose()


  End Sub

  ''' <summary>
  ''' All three overrides start as True, so by default the label is a link and every part of the
  ''' picker is enabled.
  ''' </summary>
  Private m_allowSize As Boolean = True
  Private m_allowStyle As Boolean = True
  Private m_allowFamily As Boolean = True

End Class
End Namespace
