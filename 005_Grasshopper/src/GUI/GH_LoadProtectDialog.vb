' A dialog that asks whether to load a named assembly. SetAssemblyName stores the name and swaps
' the "<gha>" placeholder in the label and three button captions for it, and each button answers
' by setting DialogResult, which closes a modally shown form.
Namespace Grasshopper.GUI
Public Class GH_LoadProtectDialog

#Region "Private Properties"
  Private m_name As String
#End Region

#Region "Public Properties"
#End Region

#Region "Constructors"
#End Region

#Region "Events"
  Private Sub GH_LoadProtectDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Call before showing the dialog; the placeholder is gone after the first call, so a second call
  ''' changes the stored name but no visible text.
  ''' </summary>
  Sub SetAssemblyName(name As String)
    m_name = name
    InfoLabel.Text = InfoLabel.Text.Replace("<gha>", name)
    ButtonOmit.Text = ButtonOmit.Text.Replace("<gha>", name)
    ButtonLoad.Text = ButtonLoad.Text.Replace("<gha>", name)
    ButtonLoadAlways.Text = ButtonLoadAlways.Text.Replace("<gha>", name)
  End Sub

  Private Sub ButtonOmit_Click(sender As Object, e As EventArgs) Handles ButtonOmit.Click
    DialogResult = DialogResult.No
  End Sub

  Private Sub ButtonLoad_Click(sender As Object, e As EventArgs) Handles ButtonLoad.Click
    DialogResult = DialogResult.Yes
  End Sub

  Private Sub ButtonLoadAlways_Click(sender As Object, e As EventArgs) Handles ButtonLoadAlways.Click
    ' Unlike the plain load button, this also clears the protected flag for the stored name in the
    ' central settings before answering Yes.
    CentralSettings.SetLoadProtected(m_name, False)
    DialogResult = DialogResult.Yes
  End Sub


#End Region

#Region "Private Methods"
#End Region

End Class
End Namespace
