' Declares the state of the Grasshopper document editor form: designer-style menu items, a ribbon
' and panels, along with flags and sizes kept by the editor itself. Every control field is
' declared WithEvents, so handler methods can bind to their events by Handles clauses, and
' assigning a new instance moves those bindings to it. Some fields are Shared and therefore one
' value is common to every editor instance in the process. The class ends with a native Desktop
' Window Manager entry point, which gives the editor access to window attributes that Windows
' Forms does not expose.
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing

Imports GH_IO
Imports GH_IO.Serialization

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas.Graph
Imports Grasshopper.GUI.Ribbon
Imports Grasshopper.GUI.History
Imports Grasshopper.GUI.Undo
Imports GH_Util
Imports System.Runtime.InteropServices
Imports Grasshopper.GUI.Script

Namespace Grasshopper.GUI
''' <summary>
''' Provides an environment in which to edit, inspect, maintain and generally babysit
''' <see cref="F:Grasshopper.GUI.GH_DocumentEditor.Document" />
''' inside the Rhino process.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class GH_DocumentEditor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Component container in the designer pattern; it stays Nothing until something assigns it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Designer fields are Friend, so any code in the same assembly can reach these controls
    ''' directly.
    ''' </summary>
    Friend WithEvents mnuOpenGLSprites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents mnuObjectBrowser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusUpperLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusUpperRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuZoomExtents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusLowerLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusLowerRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNoPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShadedPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowCanvasToolbar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBlankWidgetItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCategoryPanels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoteControlPanel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NoNamedViewsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArrange As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBringToFront As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveForwards As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveBackwards As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPutToBack As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAlignSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sepFps As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPreviewOn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPreviewOff As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDrawIcons As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Custom ribbon control; being WithEvents, replacing it detaches Handles-bound handlers from
    ''' the old ribbon and attaches them to the new one.
    ''' </summary>
    Friend WithEvents Ribbon As GH_Ribbon
    Friend WithEvents mnuGrasshopperGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLearnGrasshopper As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecentFiles As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A standalone ContextMenuStrip rather than a menu item, so it can be shown as a popup on its
    ''' own.
    ''' </summary>
    Friend WithEvents MRUMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPlaneRadius As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuClearIgnoreList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDrawFancyWires As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDisableSolver As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExportHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator28 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSaveState As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRestoreState As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuZoomSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExportHiRes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCanvasFps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDocuments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator25 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuResetCanvas As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator18 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuUngroupSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDocumentInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BumpPreviewButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExportQuick As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTutorialFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuComponentReference As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGumballs As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripButton, unlike the surrounding fields, so it lives directly on a tool strip
    ''' instead of inside a drop-down menu.
    ''' </summary>
    Friend WithEvents PreviewBoundaryButton As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' Uses the short type name, which resolves through the Imports of System.Windows.Forms to the
    ''' same type as the fully qualified declarations above.
    ''' </summary>
    Friend WithEvents mnuPreviewBoundary As ToolStripMenuItem

#Region " Members "

    ''' <summary>
    ''' Starts False, as every Boolean field does until assigned.
    ''' </summary>
    Private _tutorialsShown As Boolean

    ''' <summary>
    ''' ReadOnly, so it can only be set in its declaration or a constructor, and the reference
    ''' cannot change afterwards.
    ''' </summary>
    Private ReadOnly m_shepard As GH_FormShepard
    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Private m_closeForReal As Boolean

    ''' <summary>
    ''' Shared event, so one subscriber list serves all editor instances; handlers added here are
    ''' held by the class itself and remain reachable until removed.
    ''' </summary>
    Public Shared Event AggregateShortcutMenuItems As AggregateShortcutMenuItemsEventHandler

#End Region

#Region " Properites: Foldable Editor "

    ''' <summary>
    ''' Per-instance event, unlike the shared one above, so each editor has its own subscribers.
    ''' </summary>
    Public Event EditorFoldStateChanged As EditorFoldStateChangedEventHandler
    Private m_collapsed As Boolean
    ''' <summary>
    ''' Both heights start at zero until assigned, so they carry no meaningful size before that.
    ''' </summary>
    Private m_expandedheight As Integer
    Private m_collapsedHeight As Integer

#End Region

    ''' <summary>
    ''' Shared, so one value is common to every editor in the process rather than one per form.
    ''' </summary>
    Private Shared m_settingsGUI As GH_SettingsGUI
    ''' <summary>
    ''' Per-instance reference, Nothing until assigned.
    ''' </summary>
    Private m_undoBrowser As GH_UndoServerBrowser

#Region " Edit Menu "

    ''' <summary>
    ''' A Size structure, so it starts as 0 by 0 rather than Nothing.
    ''' </summary>
    Private m_pasteoffset As Size

#End Region

#Region " Grasshopper Menu "

    ''' <summary>
    ''' Typed as the ToolStripItem base class, so it can hold a menu item, button, separator or any
    ''' other strip item.
    ''' </summary>
    Private _appearanceItem As ToolStripItem

#End Region

#Region " Status Bar "

    ''' <summary>
    ''' The partial name Kernel resolves against the enclosing Grasshopper namespace to
    ''' Grasshopper.Kernel.
    ''' </summary>
    Private m_statusbar_message As Kernel.GH_RuntimeMessage

#End Region

#Region " Window Chrome Colour "

    ''' <summary>
    ''' Native call into dwmapi.dll, which exists only on Windows; attrValue is passed ByRef so a
    ''' pointer to the Integer reaches the API, attrSize should be its byte size (4), and the
    ''' returned HRESULT is 0 on success.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hWnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
    End Function

#End Region

End Class
End Namespace
