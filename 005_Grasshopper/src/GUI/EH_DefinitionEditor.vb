' Declares part of a Windows Forms editor window: designer-style cleanup of its component
' container, toolbar and menu items held WithEvents, and fields for collapse state, heights, a
' paste offset, a last-used definition and a status bar message. Dispose is the only method in
' this part.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.RibbonControl
Imports System.ComponentModel

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
<CompilerServices.DesignerGenerated()> _
Partial Public Class EH_DefinitionEditor
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    ' Try/Finally makes sure the base form's Dispose still runs even if disposing the component
    ' container throws.
    Try
      ' The container is released only on an explicit dispose call, and a container that was never
      ' created is skipped.
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  ''' <summary>
  ''' WithEvents lets handler methods attach to these items' events through Handles clauses.
  ''' </summary>
  Friend WithEvents mnuDisableSolver As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuExportHelp As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator28 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents btnDisableSolver As System.Windows.Forms.ToolStripButton
  Friend WithEvents mnuSaveState As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuRestoreState As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator29 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents btnCloseCanvasToolbar As System.Windows.Forms.ToolStripLabel
  Friend WithEvents btnZoomSelected As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuZoomSelected As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuExportHiRes As System.Windows.Forms.ToolStripMenuItem

#Region " Attributes "
  Private m_force_close As Boolean

  Protected m_Collapsed As Boolean
  Protected m_ExpandedHeight As Integer
  Protected m_CollapsedHeight As Integer

  Private m_last_used_def As EH_Definition
  Private m_PasteOffset As Size

  Protected m_statusbar_message As EH_RuntimeMessage

#End Region

End Class
End Namespace
