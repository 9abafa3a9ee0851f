' Presents a choice of what to do with a dropped file and reports which option is selected as a
' FileDragDropOption value. Handling the form's Load event adjusts text rendering and disables the
' Reference option before the user can pick one.
#Region "Usings"
Imports System
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports Grasshopper.GUI

#End Region

Namespace Grasshopper.GUI
Public Class EH_FileDragDropOptions

#Region "Methods"
  Private Sub EH_FileDragDropOptions_Load( _
  ByVal sender As System.Object, _
  ByVal e As System.EventArgs _
  ) Handles MyBase.Load
    EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    ' The Reference option is disabled at load, so the user cannot select it here.
    optReference.Enabled = False
  End Sub
#End Region

#Region "Properties"
  Public Enum FileDragDropOption
    None = 0
    Open = 1
    Merge = 2
    Reference = 3
    Examine = 4
  End Enum
  ''' <summary>
  ''' Checks the options in a fixed order (Open, Merge, Reference, Examine) and returns the first
  ''' one that is checked, or None if none is.
  ''' </summary>
  Public ReadOnly Property FileOption() As EH_FileDragDropOptions.FileDragDropOption
    Get
      If Me.optOpen.Checked = True Then Return FileDragDropOption.Open
      If Me.optMerge.Checked = True Then Return FileDragDropOption.Merge
      If Me.optReference.Checked = True Then Return FileDragDropOption.Reference
      If Me.optExamine.Checked = True Then Return FileDragDropOption.Examine
      Return FileDragDropOption.None
    End Get
  End Property
#End Region

End Class
End Namespace
