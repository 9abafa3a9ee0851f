' Menu handlers for the main editor form cover the File, Edit and View menus: exporting the canvas
' as image tiles, opening and merging definition files, clipboard cut and paste, selection
' changes, and view navigation. Nearly every handler works on the active definition held by
' EH_InstanceServer.DefinitionServer, and most return at once when no definition is active. After
' changing the definition or display settings, a handler asks EH_InstanceServer to redraw, through
' RegenCanvas or RegenAll. Cut and Paste share the m_PasteOffset field, so a Cut changes where the
' following Paste lands.
Imports Grasshopper.Kernel

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.MRU
Imports Grasshopper.GUI.Script
Imports Grasshopper.Display
Imports Grasshopper.Plugin
Imports Grasshopper.Utility

Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Media
Imports System.Runtime.InteropServices

Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports RMA.UI

Namespace Grasshopper.GUI
  Partial Public Class EH_DefinitionEditor
    Inherits System.Windows.Forms.Form

#Region " File Menu Handlers "

    ''' <summary>
    ''' Asks for export settings, renders the active definition as one or more image tiles, and
    ''' writes each tile to disk. Nothing happens if no definition is active, the definition has no
    ''' objects, the dialog is not confirmed with OK, or no tiles are produced.
    ''' </summary>
    Private Sub mnuExportHiRes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExportHiRes.Click

      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      If EH_InstanceServer.DefinitionServer.ActiveDefinition.ObjectCount = 0 Then Return

      Dim dlg_export As New EH_HiResExportForm
      Dim rc_dlg As DialogResult = dlg_export.ShowDialog
      If (rc_dlg <> Windows.Forms.DialogResult.OK) Then Return
      ' Settings are stored only after OK, so a cancelled dialog leaves the stored export settings
      ' unchanged.
      dlg_export.StorePersistentSettings()

      Dim bmp As List(Of EH_Canvas.EH_ImageTile) = Canvas.GenerateHiResImage(EH_InstanceServer.DefinitionServer.ActiveDefinition, dlg_export.ZoomFactor, dlg_export.BGColor, dlg_export.TileSize)

      If (bmp Is Nothing) Then Return
      If (bmp.Count = 0) Then Return

      Try

      ' A single tile is saved under the exact path the user chose. When there are several, each
      ' one gets its own name.
      If (bmp.Count = 1) Then
        bmp(0).image.Save(dlg_export.FilePath)
      Else
        For i As Integer = 0 To bmp.Count - 1
          ' Each tile name is built from the chosen folder and base name plus the tile coordinate,
          ' keeping the original extension. For example, C:\out\def.png with a tile at coordinate
          ' (1, 2) becomes C:\out\def (1x2).png.
          Dim buf As String = String.Format("{0}\{1} ({2}x{3}){4}", _
                                            IO.Path.GetDirectoryName(dlg_export.FilePath), _
                                            IO.Path.GetFileNameWithoutExtension(dlg_export.FilePath), _
                                            bmp(i).coordinate.X, _
                                            bmp(i).coordinate.Y, _
                                            IO.Path.GetExtension(dlg_export.FilePath))
          bmp(i).image.Save(buf)
        Next
      End If
      Finally
        ' This runs in the Finally block, so every tile bitmap is disposed even if a Save call
        ' throws partway through the list.
        For Each tile As EH_Canvas.EH_ImageTile In bmp
          If tile.image IsNot Nothing Then tile.image.Dispose()
        Next
      End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the recent-files dropdown each time it opens, filling it with a single timeline
    ''' control. If there are no records, it returns before Clear, so the dropdown keeps whatever
    ''' items it had before.
    ''' </summary>
    Private Sub mnuRecentFiles_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRecentFiles.DropDownOpening

      If EH_InstanceServer.MRU_Server.MRURecordCount = 0 Then Return

      mnuMRU.Items.Clear()
      ' With AutoSize off, the dropdown keeps a fixed 250 by 450 size, and the hosted control is
      ' then sized to fill it.
      mnuMRU.AutoSize = False
      mnuMRU.Width = 250
      mnuMRU.Height = 450
      mnuMRU.AutoClose = True

      Dim itm As ToolStripControlHost
      Dim tline As New EH_MRU_TimeLine
      tline.SetupTimeline()
      ' Each opening creates a new timeline and hooks its file-picked event to
      ' MRU_BrowserFilePicked.
      AddHandler tline.MRU_BrowserFilePicked, AddressOf MRU_BrowserFilePicked
      EH_DefinitionObject.Menu_AppendGenericCustomItem(mnuMRU, tline, True, 250, False)
      ' The hosted timeline is the only item after Clear, so it is at index 0. It is sized two
      ' pixels smaller than the dropdown's display area in each direction.
      itm = mnuMRU.Items(0)
      itm.AutoSize = False
      itm.Width = mnuMRU.DisplayRectangle.Width - 2
      itm.Height = mnuMRU.DisplayRectangle.Height - 2

    End Sub

    ''' <summary>
    ''' Loads the file picked in the timeline and makes it the active definition, replacing the
    ''' previous one.
    ''' </summary>
    Private Sub MRU_BrowserFilePicked(ByVal sender As EH_MRU_TimeLine, ByVal path As String)

      'shut down all menus, because we are loading a file.
      mnuRecentFiles.HideDropDown()
      mnuRecentFiles.DropDown.Close()
      mnuFile.HideDropDown()
      mnuFile.DropDown.Close()
      ' DoEvents lets the menu close and repaint before the file read starts, so the closed menus
      ' do not stay on screen during loading.
      Application.DoEvents()

      'File picked... lets load it.
      Dim dRIO As New EH_DefinitionIOWrapper(False)
      ' If the read fails, the File dropdown is closed again with an AppClicked reason and the
      ' current definition stays active.
      If Not (dRIO.ReadFromFile(path)) Then
        mnuFile.DropDown.Close(ToolStripDropDownCloseReason.AppClicked)
        Return
      End If
      EH_InstanceServer.DefinitionServer.ActiveDefinition = dRIO.Definition
      EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
      ' The wrapper's reference to the definition is dropped once the definition server owns it.
      dRIO.Definition = Nothing
      dRIO = Nothing

      'Clean up the GUI.
      EH_InstanceServer.RegenCanvas()
      EH_InstanceServer.ActiveCanvas.Select()

      ' The modified flag is cleared last, after the new solution and the redraw, so the freshly
      ' loaded file starts out unmodified.
      EH_InstanceServer.ActiveDefinition.IsModified = False

    End Sub

    ''' <summary>
    ''' Reads a definition from a file and either adopts it as the active definition or merges it
    ''' into the active one. If the read fails, the handler returns.
    ''' </summary>
    Private Sub mnuMergeDefinition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMergeDefinition.Click

      Dim dRIO As New EH_DefinitionIOWrapper(False)
      If Not (dRIO.ReadFromFile) Then Return
      Application.DoEvents()

      ' The incoming definition's solution is expired before either branch, so it is re-solved in
      ' its new context.
      dRIO.Definition.ExpireSolution()

      ' With no active definition there is nothing to merge into. The loaded file simply becomes
      ' active and unmodified, as in a normal open.
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then

        EH_InstanceServer.DefinitionServer.ActiveDefinition = dRIO.Definition
        EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(True)
        EH_InstanceServer.ActiveDefinition.IsModified = False

      Else

        ' Deselecting the existing objects and then selecting all incoming ones leaves only the
        ' merged objects selected after MergeDefinition.
        EH_InstanceServer.DefinitionServer.ActiveDefinition.DeselectAll()
        dRIO.Definition.SelectAll()
        EH_InstanceServer.DefinitionServer.ActiveDefinition.MergeDefinition(dRIO.Definition, True)
        EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(False)
        ' Unlike the open branch, a merge marks the active definition as modified.
        EH_InstanceServer.DefinitionServer.ActiveDefinition.Modified()

      End If

      dRIO.Definition = Nothing
      dRIO = Nothing

      EH_InstanceServer.RegenCanvas()

    End Sub


    Private Sub EmbedDefinitionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEmbedDefinition.Click
      MsgBox("Embed the definition data into the Rhino document.", MsgBoxStyle.OkOnly, "Planned feature")
    End Sub

    Private Sub DefinitionPropertiesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDefinitionProperties.Click

      If EH_InstanceServer.ActiveDefinition Is Nothing Then Return
      EH_InstanceServer.ActiveDefinition.Properties.DisplayProperties()

    End Sub

    ''' <summary>
    ''' Closes the active definition, offering to save first if it has unsaved changes.
    ''' </summary>
    Private Sub CloseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClose.Click

      If EH_InstanceServer.DefinitionServer.IsActiveDefinition Then

        If EH_InstanceServer.DefinitionServer.ActiveDefinition.IsModified Then
          ' OkCancel (1) combined with AbortRetryIgnore (2) gives 3, which is the value of
          ' YesNoCancel, so the box shows Yes, No and Cancel. Question only adds the icon.
          Select Case (MsgBox(String.Format("The definition {0} has been modified.", EH_InstanceServer.DefinitionServer.ActiveDefinition.FileNameProxy) & lf & "Do you want to save the changes?", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, "Grasshopper"))
            Case MsgBoxResult.Yes
              Dim dRIO As New EH_DefinitionIOWrapper(True)
              ' If the save fails or is cancelled, the definition stays open.
              If Not (dRIO.SaveToFile()) Then Return
            ' Answering No falls through to removal without saving.
            Case MsgBoxResult.No
            Case MsgBoxResult.Cancel
              Return
          End Select
        End If

        ' Removal happens only after a successful save, a No answer, or when there were no
        ' changes.
        EH_InstanceServer.DefinitionServer.RemoveDefinition(EH_InstanceServer.DefinitionServer.ActiveDefinition)

        EH_InstanceServer.RegenAll()
      End If

    End Sub

#End Region

#Region " Edit Menu handlers "

    ''' <summary>
    ''' The Undo and Redo items are disabled while the Edit menu is open and re-enabled once it
    ''' closes.
    ''' </summary>
    Private Sub mnuEdit_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.DropDownClosed
      mnuUndo.Enabled = True
      mnuRedo.Enabled = True
    End Sub

    Private Sub mnuEdit_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.DropDownOpening

      mnuUndo.Enabled = False
      mnuRedo.Enabled = False

      mnuUndoMarker.Visible = False
      mnuUndoServerRecords.Visible = False

    End Sub

    Private Sub mnuUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUndo.Click
    End Sub

    Private Sub mnuRedo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRedo.Click
    End Sub

    Private Sub mnuUndoMarker_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUndoMarker.Click
    End Sub

    Private Sub mnuUndoServerRecords_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUndoServerRecords.Click
    End Sub

    ''' <summary>
    ''' Copies the selection to the clipboard and then deletes it from the active definition.
    ''' Nothing is deleted if the copy fails.
    ''' </summary>
    Private Sub mnuCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCut.Click

      If EH_InstanceServer.ActiveDefinition Is Nothing Then Return

      Dim dRIO As New EH_DefinitionIOWrapper(True)
      If Not (dRIO.CopyToClipboard(True)) Then Return
      dRIO.Definition.RemoveSelection(False)
      dRIO.Definition.NewSolution(False)

      ' The paste offset is set to the negative of the configured step. The next Paste adds one
      ' step, so the first paste after a Cut lands at the objects' original position. With the
      ' default (10, 10), the offset becomes (-10, -10), then (0, 0) on the first paste and (10,
      ' 10) on the second.
      m_PasteOffset = EH_InstanceServer.SettingsServer.GetValue("PasteOffset", New Size(10, 10))
      m_PasteOffset.Width *= -1
      m_PasteOffset.Height *= -1

    End Sub

    ''' <summary>
    ''' Reads definition objects from the clipboard and merges them into the active definition,
    ''' creating an empty one first if none exists.
    ''' </summary>
    Private Sub mnuPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPaste.Click

      Dim dRIO As New EH_DefinitionIOWrapper(False)
      If Not (dRIO.PasteFromClipboard) Then Return
      If EH_InstanceServer.ActiveDefinition Is Nothing Then EH_InstanceServer.DefinitionServer.CreateNewActiveDefinition()

      ' The offset grows by one step on each paste, so repeated pastes are staggered instead of
      ' stacking on the same spot.
      m_PasteOffset += EH_InstanceServer.SettingsServer.GetValue("PasteOffset", New Size(10, 10))

      dRIO.Definition.TranslateObjects(m_PasteOffset, False)
      ' The pasted objects are selected and the existing ones deselected, so only the new copies
      ' end up selected.
      dRIO.Definition.SelectAll()
      dRIO.Definition.ExpireSolution()
      ' New IDs are assigned before merging, so pasted copies cannot share IDs with the objects
      ' they were copied from.
      dRIO.Definition.MutateAllUUIDs()
      EH_InstanceServer.ActiveDefinition.DeselectAll()
      EH_InstanceServer.ActiveDefinition.MergeDefinition(dRIO.Definition, True)
      EH_InstanceServer.ActiveDefinition.ClearProxySources()

      EH_InstanceServer.ActiveDefinition.NewSolution(False)

      EH_InstanceServer.RegenCanvas()

    End Sub

    ''' <summary>
    ''' Deletes the selected objects from the active definition.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click

      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return

      EH_InstanceServer.DefinitionServer.ActiveDefinition.RemoveSelection(False)

      ' A full new solution is started only when the solution state is PreProcess. In any other
      ' state the canvas is just redrawn.
      Select Case EH_InstanceServer.DefinitionServer.ActiveDefinition.SolutionState

        Case EH_ProcessStep.PreProcess
          EH_InstanceServer.DefinitionServer.ActiveDefinition.NewSolution(False)

        Case Else
          EH_InstanceServer.RegenCanvas()

      End Select

    End Sub

    Private Sub mnuSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.SelectAll()
      EH_InstanceServer.RegenAll()
    End Sub

    Private Sub mnuDeselectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeselectAll.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.DeselectAll()
      EH_InstanceServer.RegenAll()
    End Sub

    Private Sub mnuInvert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuInvertSelection.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.InvertSelection()
      EH_InstanceServer.RegenAll()
    End Sub

    ''' <summary>
    ''' The three Grow handlers pass True as the third argument to GrowSelection, and the two Shift
    ''' handlers pass False. That argument alone separates growing from shifting. The first two
    ''' arguments choose upstream and downstream, respectively.
    ''' </summary>
    Private Sub mnuGrowSelection_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGrowSelection.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.GrowSelection(True, True, True)
      EH_InstanceServer.RegenAll()
    End Sub

    Private Sub mnuGrowUpstream_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGrowUpstream.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.GrowSelection(True, False, True)
      EH_InstanceServer.RegenAll()
    End Sub

    Private Sub mnuGrowDownstream_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGrowDownstream.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.GrowSelection(False, True, True)
      EH_InstanceServer.RegenAll()
    End Sub

    Private Sub mnuShiftUpstream_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShiftUpstream.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.GrowSelection(True, False, False)
      EH_InstanceServer.RegenAll()
    End Sub

    Private Sub mnuShiftDownstream_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShiftDownstream.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      EH_InstanceServer.DefinitionServer.ActiveDefinition.GrowSelection(False, True, False)
      EH_InstanceServer.RegenAll()
    End Sub

#End Region

#Region " View Menu handling "

    ''' <summary>
    ''' Syncs the View menu's check marks and enabled states with the current settings, and rebuilds
    ''' the Restore View submenu each time the menu opens.
    ''' </summary>
    Private Sub ViewToolStripMenuItem_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuView.DropDownOpening

      mnuOpenGLSprites.Checked = EH_InstanceServer.SettingsServer.GetValue("UseOpenGLExtensions", True)
      mnuDeferredRedraw.Checked = EH_InstanceServer.SettingsServer.GetValue("DeferredRedraw", False)

      ' The submenu is cleared and refilled on every opening, so it always matches the active
      ' definition's current view list.
      mnuRestoreView.DropDownItems.Clear()
      Dim active_doc As EH_Definition = EH_InstanceServer.ActiveDefinition
      If active_doc Is Nothing Then

        mnuStoreCurrentView.Enabled = False
        mnuRestoreView.Enabled = False

      Else
        mnuStoreCurrentView.Enabled = True
        If active_doc.Properties.ViewList.Count = 0 Then
          mnuRestoreView.Enabled = False
        Else
          mnuRestoreView.Enabled = True
          For Each nView As EH_NamedView In EH_InstanceServer.DefinitionServer.ActiveDefinition.Properties.ViewList
            ' Each item carries its EH_NamedView in Tag, so ItemRestoreView_Click can tell which
            ' view was picked.
            Dim itm As ToolStripItem = mnuRestoreView.DropDownItems.Add(nView.Name)
            itm.Tag = nView
            AddHandler itm.Click, AddressOf ItemRestoreView_Click
          Next
        End If
      End If

      mnuRemoteControlPanel.Checked = MRhinoDockBarManager.IsDockBarVisible(EH_RemoteCanvasDockBar.BarID)
      mnuCategoryPanels.Checked = rbnCategories.Visible
      mnuShowCanvasToolbar.Checked = CanvasToolbar.Visible

      mnuDrawIcons.Checked = EH_DefinitionObject.DrawObjectIcons
      mnuDrawFancyWires.Checked = EH_Painter.SpecialWires

      ' The plane-radius textbox shows twice the stored grid spacing. Menu_PlaneRadiusKeyDown
      ' halves the entered value before storing it, so what the user sees and what is stored stay
      ' consistent.
      mnuPlaneRadius.DropDown.Items.Clear()
      EH_DefinitionObject.Menu_AppendGenericTextItem(mnuPlaneRadius.DropDown, _
                                                             EH_Format.FormatDouble(EH_Conduit.m_plane_grid_spacing * 2), AddressOf Menu_PlaneRadiusKeyDown, Nothing, True, -1, False)

    End Sub

    ''' <summary>
    ''' Toggles the remote control dock bar based on its current visibility, then returns focus to
    ''' this form.
    ''' </summary>
    Private Sub mnuRemoteControlPanel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRemoteControlPanel.Click
      Dim b As Boolean = MRhinoDockBarManager.IsDockBarVisible(EH_RemoteCanvasDockBar.BarID)
      MRhinoDockBarManager.ShowDockBar(EH_RemoteCanvasDockBar.BarID, Not (b), False)
      Me.Select()
    End Sub

    Private Sub mnuCategoryPanels_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCategoryPanels.Click
      rbnCategories.Visible = Not (rbnCategories.Visible)
      ' The splitter is shown only while the category panels are visible.
      CanvasSplitter.Visible = rbnCategories.Visible
    End Sub

    Private Sub mnuShowCanvasToolbar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShowCanvasToolbar.Click
      CanvasToolbar.Visible = Not (CanvasToolbar.Visible)
    End Sub

    Private Sub mnuErrorLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEventLog.Click
      RhUtil.RhinoApp.RunScript("_GrasshopperLog", 0)
    End Sub

    Private Sub mnuSketch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSketch.Click
      ' Puts the canvas into sketch mode by making a new markup interaction its active
      ' interaction.
      Dim mi As New EH_MarkupInteraction(Canvas)
      Canvas.ActiveInteraction = mi
    End Sub

    ''' <summary>
    ''' Flips the OpenGL setting, then has the conduit of every definition re-read its settings
    ''' before the Rhino document is redrawn, so the change takes effect at once.
    ''' </summary>
    Private Sub mnuOpenGLSprites_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpenGLSprites.Click

      Dim b As Boolean = EH_InstanceServer.SettingsServer.GetValue("UseOpenGLExtensions", True)
      EH_InstanceServer.SettingsServer.SetValue("UseOpenGLExtensions", Not (b))

      For Each definition As EH_Definition In EH_InstanceServer.DefinitionServer.Definitions
        If definition.Conduit IsNot Nothing Then definition.Conduit.ReEvaluateStickySettings()
      Next
      RhUtil.RhinoApp.ActiveDoc.Regen()

    End Sub

    Private Sub mnuDeferredRedraw_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeferredRedraw.Click
      Dim b As Boolean = EH_InstanceServer.SettingsServer.GetValue("DeferredRedraw", False)
      EH_InstanceServer.SettingsServer.SetValue("DeferredRedraw", Not (b))
    End Sub

    ''' <summary>
    ''' Toggling icons changes how objects are laid out, so every object's layout is expired and
    ''' then rebuilt on the redraw.
    ''' </summary>
    Private Sub mnuDrawIcons_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDrawIcons.Click
      EH_DefinitionObject.DrawObjectIcons = Not (EH_DefinitionObject.DrawObjectIcons)
      If (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then
        For Each obj As IEH_DefinitionObject In EH_InstanceServer.DefinitionServer.ActiveDefinition.Objects
          obj.Attributes.ExpireLayout()
        Next
      End If
      EH_InstanceServer.RegenCanvas()
    End Sub

    Private Sub mnuDrawFancyWires_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDrawFancyWires.Click
      EH_Painter.SpecialWires = Not (EH_Painter.SpecialWires)
      EH_InstanceServer.RegenCanvas()
    End Sub

    ''' <summary>
    ''' Captures the current canvas view into a new named view and lets the user edit it. The view
    ''' is added to the active definition only if the dialog returns OK.
    ''' </summary>
    Private Sub mnuStoreCurrentView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStoreCurrentView.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return

      Dim nView As New EH_NamedView
      nView.LoadViewFromViewport(EH_InstanceServer.ActiveCanvas.Viewport, False)

      Dim dlg As New EH_NamedViewEditor
      dlg.LoadNamedView(nView)
      ' While the dialog is open, each edit is previewed on the canvas through
      ' NamedViewEditor_NamedViewChanged. The handler is removed afterwards, whatever the dialog
      ' result.
      AddHandler dlg.NamedViewChanged, AddressOf NamedViewEditor_NamedViewChanged

      EH_WindowsFormUtil.CenterFormOnCursor(dlg, True)
      Dim rc As DialogResult = dlg.ShowDialog(EH_InstanceServer.DefinitionEditor)

      If (rc = Windows.Forms.DialogResult.OK) Then
        EH_InstanceServer.ActiveDefinition.Properties.ViewList.Add(nView)
      End If

      RemoveHandler dlg.NamedViewChanged, AddressOf NamedViewEditor_NamedViewChanged

    End Sub

    Private Sub NamedViewEditor_NamedViewChanged(ByVal sender As EH_NamedViewEditor, ByVal nView As EH_NamedView)
      ' Moves the canvas smoothly to the edited view, passing 500 as the duration argument.
      nView.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)
    End Sub

#Region " Zoom selected/extents "

    ''' <summary>
    ''' Zooms the canvas to fit the union of the bounding boxes of all selected objects. If nothing
    ''' is selected, the union stays empty and the handler returns.
    ''' </summary>
    Private Sub mnuZoomSelected_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuZoomSelected.Click

      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return

      Dim region As RectangleF = RectangleF.Empty
      For i As Integer = 0 To EH_InstanceServer.DefinitionServer.ActiveDefinition.ObjectCount - 1
        Dim obj As IEH_DefinitionObject = EH_InstanceServer.DefinitionServer.ActiveDefinition.Objects(i)
        Dim attrib As IEH_Attributes = obj.Attributes
        If (Not (attrib.Selected)) Then Continue For

        ' The first selected box starts the union, because a union with an empty rectangle would
        ' still include its origin.
        If region.IsEmpty Then
          region = attrib.BoundingBox
        Else
          region = RectangleF.Union(region, attrib.BoundingBox)
        End If
      Next

      If (region.IsEmpty) Then Return
      ' The region gets a 10-unit margin on each side, and the screen is shrunk by 10 pixels on
      ' each side. The zoom is then the smaller of the two fit ratios, capped at 1 so it never
      ' enlarges past 100%. For example, a 780 by 580 screen and a 1560 by 290 region give ratios
      ' 0.5 and 2, so the zoom is 0.5.
      region.Inflate(10, 10)

      Dim center As New PointF(0.5 * (region.Left + region.Right), 0.5 * (region.Top + region.Bottom))
      Dim screen As RectangleF = EH_InstanceServer.ActiveCanvas.Viewport.ScreenPort
      screen.Inflate(-10, -10)
      Dim f_x As Single = screen.Width / region.Width
      Dim f_y As Single = screen.Height / region.Height
      Dim zoom As Single = Math.Min(f_x, f_y)
      If (zoom > 1) Then zoom = 1

      Dim zoom_sel As New EH_NamedView("", center, zoom, False)
      zoom_sel.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)

    End Sub


    ''' <summary>
    ''' Works the same way as zoom-to-selection, but uses the bounding box of the whole definition.
    ''' </summary>
    Private Sub mnuZoomExtents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuZoomExtents.Click

      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return

      Dim region As RectangleF = EH_InstanceServer.DefinitionServer.ActiveDefinition.BoundingBox(False)
      region.Inflate(10, 10)

      Dim center As New PointF(0.5F * (region.Left + region.Right), 0.5F * (region.Top + region.Bottom))
      Dim screen As RectangleF = EH_InstanceServer.ActiveCanvas.Viewport.ScreenPort
      screen.Inflate(-10, -10)
      Dim f_x As Single = screen.Width / region.Width
      Dim f_y As Single = screen.Height / region.Height
      Dim zoom As Single = Math.Min(f_x, f_y)
      If (zoom > 1) Then zoom = 1

      Dim zoom_all As New EH_NamedView("", center, zoom, False)
      zoom_all.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)

    End Sub

#End Region

#Region " Focus to corners "

    ''' <summary>
    ''' Keeps the current zoom and centres the view 0.45 visible-widths and 0.45 visible-heights
    ''' inside the definition's upper-left corner. Half the view spans 0.5, so the corner ends up 5%
    ''' of the view inside the top-left edge. The other three corner handlers mirror the signs.
    ''' </summary>
    Private Sub mnuFocusUpperLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFocusUpperLeft.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      Dim region As RectangleF = EH_InstanceServer.DefinitionServer.ActiveDefinition.BoundingBox(False)
      Dim pt As PointF = New PointF(region.Left, region.Top)
      pt.X += 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Width
      pt.Y += 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Height
      Dim zoom_corner As New EH_NamedView("", pt, EH_InstanceServer.ActiveCanvas.Viewport.Zoom, False)
      zoom_corner.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)
    End Sub

    Private Sub mnuFocusUpperRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFocusUpperRight.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      Dim region As RectangleF = EH_InstanceServer.DefinitionServer.ActiveDefinition.BoundingBox(False)
      Dim pt As PointF = New PointF(region.Right, region.Top)
      pt.X -= 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Width
      pt.Y += 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Height
      Dim zoom_corner As New EH_NamedView("", pt, EH_InstanceServer.ActiveCanvas.Viewport.Zoom, False)
      zoom_corner.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)
    End Sub

    Private Sub mnuFocusLowerLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFocusLowerLeft.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      Dim region As RectangleF = EH_InstanceServer.DefinitionServer.ActiveDefinition.BoundingBox(False)
      Dim pt As PointF = New PointF(region.Left, region.Bottom)
      pt.X += 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Width
      pt.Y -= 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Height
      Dim zoom_corner As New EH_NamedView("", pt, EH_InstanceServer.ActiveCanvas.Viewport.Zoom, False)
      zoom_corner.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)
    End Sub

    Private Sub mnuFocusLowerRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFocusLowerRight.Click
      If Not (EH_InstanceServer.DefinitionServer.IsActiveDefinition) Then Return
      Dim region As RectangleF = EH_InstanceServer.DefinitionServer.ActiveDefinition.BoundingBox(False)
      Dim pt As PointF = New PointF(region.Right, region.Bottom)
      pt.X -= 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Width
      pt.Y -= 0.45F * EH_InstanceServer.ActiveCanvas.Viewport.VisibleRegion.Height
      Dim zoom_corner As New EH_NamedView("", pt, EH_InstanceServer.ActiveCanvas.Viewport.Zoom, False)
      zoom_corner.SetToViewportSmooth(EH_InstanceServer.ActiveCanvas, 500)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Applies the plane-radius textbox value when Enter is pressed. Text that does not convert to
    ''' a number is ignored.
    ''' </summary>
    Private Sub Menu_PlaneRadiusKeyDown(ByVal sender As EH_MenuTextBoxCollection, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim value As Double
          If (EH_Convert.ToDouble(sender.Text, value, EH_Conversion.Both)) Then
            ' The entered value is treated as a diameter and halved before it is stored as the
            ' grid spacing. For example, entering 20 stores 10, and the menu shows 20 again the
            ' next time it opens.
            EH_Conduit.m_plane_grid_spacing = value * 0.5
            EH_InstanceServer.RegenAll()
          End If
      End Select
    End Sub


  End Class
End Namespace
