' Shows file drag-and-drop choices on a form and reports which option control is checked as a
' FileDragDropOption value.
Namespace Grasshopper.GUI
Public Class GH_FileDragDropOptions

  Public Enum FileDragDropOption
    None = 0
    Open = 1
    Merge = 2
    Reference = 3
    Examine = 4
    Explore = 5
  End Enum

  Private Sub GH_FileDragDropOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    ' Reference is disabled on each load, so users cannot pick it here.
    optReference.Enabled = False
  End Sub

  Public ReadOnly Property FileOption As FileDragDropOption
    Get
      ' The checks run in a fixed order, so if several controls are checked the first one wins.
      ' None is returned when no control is checked.
      If (optOpen.Checked) Then Return FileDragDropOption.Open
      If (optMerge.Checked) Then Return FileDragDropOption.Merge
      If (optReference.Checked) Then Return FileDragDropOption.Reference
      If (optExamine.Checked) Then Return FileDragDropOption.Examine
      If (optExplore.Checked) Then Return FileDragDropOption.Explore
      Return FileDragDropOption.None
    End Get
  End Property
End Class
End Namespace
