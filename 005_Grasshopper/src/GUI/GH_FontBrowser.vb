' A dialog that shows a font name and lets the user pick a substitute font family. Enter and
' Escape press the OK and Cancel buttons. Both properties read and write the label texts directly,
' so the substitution returned is whatever the link label shows when the dialog closes.
Imports System.Windows.Forms
Imports Grasshopper.GUI


Namespace Grasshopper.GUI
Partial Public Class GH_FontBrowser
  Private Sub GH_FontBrowser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

  End Sub
  Private Sub GH_FontBrowser_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    Select Case e.KeyCode
      Case Keys.Return, Keys.Return
        btnOK.PerformClick()
      Case Keys.Escape, Keys.Cancel
        btnCancel.PerformClick()
    End Select

  End Sub
  Private Sub lnkSubstitution_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkSubstitution.LinkClicked

    Dim fontBrowser As New FontDialog
    fontBrowser.ShowEffects = False
    fontBrowser.ShowColor = False
    fontBrowser.ShowApply = False
    fontBrowser.FontMustExist = True
    fontBrowser.AllowVerticalFonts = False

    ' Only an OK result changes the substitution, and cancelling keeps the previous text. Only the
    ' family name is kept, so the size and style chosen in the dialog are dropped.
    If (fontBrowser.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
      lnkSubstitution.Text = fontBrowser.Font.FontFamily.Name
    End If

  End Sub

  Public Property OriginalFont() As String
    Get
      Return lblFont.Text
    End Get
    Set(ByVal value As String)
      lblFont.Text = value
    End Set
  End Property
  Public Property Substitution() As String
    Get
      Return lnkSubstitution.Text
    End Get
    Set(ByVal value As String)
      lnkSubstitution.Text = value
    End Set
  End Property
End Class
End Namespace
