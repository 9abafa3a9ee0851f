' Dialog that asks how to handle an auto-saved recovery file and lets the user toggle the solver
' while deciding. Each button handler stores a GH_FileRecoveryAction and closes the form with OK,
' so callers must read RecoveryAction to tell the choices apart. The solver checkbox and the
' shared GH_Document.EnableSolutions flag stay in sync both ways through an event subscription
' added on load and removed when the handle is destroyed.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_AutoSaveLastChanceForm
  ''' <summary>
  ''' Stays None unless a button handler sets it, so closing the form any other way reports no
  ''' action.
  ''' </summary>
  Private m_action As GH_FileRecoveryAction = GH_FileRecoveryAction.None

  Private Sub GH_AutoSaveLastChanceForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

    Me.EnableSolver.Checked = GH_Document.EnableSolutions
    Me.EnableSolver.Image = If(Me.EnableSolver.Checked, My.Resources.Res_GUI.Unlocked_20x20, My.Resources.Res_GUI.Locked_20x20)
    ' Shared event, so it holds a reference to this form until HandleDestroyed removes it.
    AddHandler GH_Document.EnableSolutionsChanged, AddressOf EnableSolutionsChanged
  End Sub

  Private Sub GH_AutoSaveLastChanceForm_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
    RemoveHandler GH_Document.EnableSolutionsChanged, AddressOf EnableSolutionsChanged
  End Sub

  Private Sub EnableSolutionsChanged(state As Boolean)
    ' Setting Checked raises EnableSolver_CheckedChanged, which refreshes the icon and writes the
    ' value back.
    Me.EnableSolver.Checked = state
  End Sub


  Public ReadOnly Property RecoveryAction() As GH_FileRecoveryAction
    Get
      Return Me.m_action
    End Get
  End Property


  Private Sub ButtonOpenRecovery_Click(sender As Object, e As EventArgs) Handles ButtonOpenRecovery.Click

    Me.m_action = GH_FileRecoveryAction.OpenRecoveryFile
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub ButtonSaveRecovery_Click(sender As Object, e As EventArgs) Handles ButtonSaveRecovery.Click

    Me.m_action = GH_FileRecoveryAction.SaveRecoveryFile
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub ButtonIgnoreRecovery_Click(sender As Object, e As EventArgs) Handles ButtonIgnoreRecovery.Click

    Me.m_action = GH_FileRecoveryAction.DeleteRecoveryFile
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub ButtonCompareFiles_Click(sender As Object, e As EventArgs)

    Me.m_action = GH_FileRecoveryAction.None
    Me.DialogResult = Windows.Forms.DialogResult.OK
  End Sub

  Private Sub EnableSolver_CheckedChanged(sender As Object, e As EventArgs) Handles EnableSolver.CheckedChanged
    If (Me.EnableSolver.Checked) Then
      Me.EnableSolver.Image = My.Resources.Res_GUI.Unlocked_20x20
    Else
      Me.EnableSolver.Image = My.Resources.Res_GUI.Locked_20x20
    End If
    ' A Shared flag, so the change is not limited to this form.
    GH_Document.EnableSolutions = Me.EnableSolver.Checked
  End Sub
End Class
End Namespace
