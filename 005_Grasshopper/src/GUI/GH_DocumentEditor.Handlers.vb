' Partial part of the document editor form that handles its menus, toolbar buttons and status bar,
' turning clicks into changes on the document shown by the canvas. Most handlers first check
' Canvas.IsDocument, change a document setting, then redraw; toolbar buttons mostly delegate to a
' menu item through PerformClick, so each action has a single implementation. Status bar messages
' go through one timer: SetStatusBarEvent stores the message and each tick redraws its age and
' reschedules itself until the message is too old. Zoom is kept in step in both directions between
' the zoom combo box text and the canvas viewport.
Imports System.IO
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI.Script
Imports Grasshopper.GUI.Theme
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI
  Partial Public Class GH_DocumentEditor

#Region "Context Menu Input"

    ''' <summary>
    ''' The menu item's Tag holds the index of a saved state. The index is checked against the state
    ''' server's count before restoring, so a stale menu item does nothing. RestoreState reports
    ''' changed and failed object counts through its ByRef arguments, and only failures reach the
    ''' status bar.
    ''' </summary>
    Private Sub RestoreStateItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      If Canvas.IsDocument = False Then Return

      Dim iStateId As Integer = DirectCast(DirectCast(sender, ToolStripMenuItem).Tag, Integer)
      If iStateId >= 0 AndAlso iStateId < Canvas.Document.StateServer.Count Then
        Dim iChanged As Integer
        Dim iFailed As Integer
        Canvas.Document.StateServer.RestoreState(iStateId, iChanged, iFailed)
        If iFailed > 0 Then
          SetStatusBarEvent(New GH_RuntimeMessage(String.Format("{0} objects could not be restored", iFailed), GH_RuntimeMessageLevel.Error, "State server"))
        End If
      End If
    End Sub

    ''' <summary>
    ''' Removes the saved state whose index is stored in the clicked item's Tag.
    ''' </summary>
    Private Sub DeleteStateItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      If Canvas.IsDocument = False Then Return
      Dim itm As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
      Canvas.Document.StateServer.RemoveState(CType(itm.Tag, Integer))
    End Sub

    Private Sub MnuBakeSelectedClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBakeSelected.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      ' Baking goes through a Rhino command, so it is refused while another command is running and
      ' an error is shown in the status bar instead.
      If Rhino.Commands.Command.InCommand Then
        SetStatusBarEvent(New GH_RuntimeMessage("Cannot bake while a command is running", GH_RuntimeMessageLevel.Error, Nothing))
        Return
      End If
      ' The document must be put in the shared BakeDocument slot before the script runs, because
      ' the command reads it from there.
      Plugin.Commands.BakeDocument = Canvas.Document
      Rhino.RhinoApp.RunScript("_GrasshopperBake", False)
    End Sub

    ''' <summary>
    ''' Selection preview handlers only redraw, since preview flags do not change the solution; each
    ''' needs at least one selected object.
    ''' </summary>
    Private Sub MnuPreviewOnClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPreviewOn.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Canvas.Document.SetPreviewFlags(True)
      RedrawAll()
    End Sub

    Private Sub MnuPreviewOffClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPreviewOff.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Canvas.Document.SetPreviewFlags(False)
      RedrawAll()
    End Sub

    Private Sub MnuTogglePreviewClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTogglePreview.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Canvas.Document.TogglePreviewFlags()
      RedrawAll()
    End Sub

    ''' <summary>
    ''' Enabling or disabling objects changes what gets computed, so unlike the preview handlers
    ''' these start a new solution instead of just redrawing.
    ''' </summary>
    Private Sub MnuEnableSelectionClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEnableSelection.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Canvas.Document.SetEnabledFlags(True)
      Canvas.Document.NewSolution(False)
    End Sub

    Private Sub MnuDisableSelectionClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDisableSelection.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Canvas.Document.SetEnabledFlags(False)
      Canvas.Document.NewSolution(False)
    End Sub

    Private Sub MnuToggleEnableSelectionClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuToggleEnableSelection.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Canvas.Document.ToggleEnabledFlags()
      Canvas.Document.NewSolution(False)
    End Sub

    Private Sub MnuPreviewSettingsClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPreviewSettings.Click
      If Not Canvas.IsDocument Then Return
      Canvas.Document.ShowPreviewSettings()
    End Sub

    Private Sub MnuNoPreviewClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNoPreview.Click
      If Not Canvas.IsDocument Then Return
      Canvas.Document.PreviewMode = GH_PreviewMode.Disabled
      RedrawAll()
    End Sub

    Private Sub MnuWireframePreviewClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWireframePreview.Click
      If Not Canvas.IsDocument Then Return
      Canvas.Document.PreviewMode = GH_PreviewMode.Wireframe
      RedrawAll()
    End Sub

    Private Sub MnuShadedPreviewClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShadedPreview.Click
      If Not Canvas.IsDocument Then Return
      Canvas.Document.PreviewMode = GH_PreviewMode.Shaded
      RedrawAll()
    End Sub

    ''' <summary>
    ''' Sets the canvas flag that asks it to record the preview boundary, then invalidates so the
    ''' canvas repaints.
    ''' </summary>
    Private Sub MnuPreviewBoundaryClick(ByVal sender As Object, ByVal e As EventArgs)
      If Not Canvas.IsDocument Then Return
      Canvas.RecordPreviewBoundary = True
      Canvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Flips between the two preview filters. Any other filter value is left as it is, but the
    ''' views are still redrawn.
    ''' </summary>
    Private Sub MnuSelectedOnlyPreviewClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectedOnlyPreview.Click
      If Not Canvas.IsDocument Then Return

      Select Case Canvas.Document.PreviewFilter
        Case GH_PreviewFilter.None
          Canvas.Document.PreviewFilter = GH_PreviewFilter.Selected
        Case GH_PreviewFilter.Selected
          Canvas.Document.PreviewFilter = GH_PreviewFilter.None
      End Select

      RedrawAll()
    End Sub

    ''' <summary>
    ''' The meshing handlers act only when the mesh type actually changes, which avoids needless
    ''' toolbar updates and redraws. FixCanvasToolbarState keeps the toolbar check marks in step
    ''' with the new type.
    ''' </summary>
    Private Sub MnuDisablePreviewMeshingClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDisablePreviewMeshing.Click
      If Not Canvas.IsDocument Then Return
      If Not Canvas.Document.PreviewMeshType = GH_PreviewMesh.None Then
        Canvas.Document.PreviewMeshType = GH_PreviewMesh.None
        FixCanvasToolbarState()
        RedrawAll()
      End If
    End Sub

    Private Sub MnuLowQualityMeshingClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLowQualityMeshing.Click
      If Not Canvas.IsDocument Then Return
      If Canvas.Document.PreviewMeshType <> GH_PreviewMesh.LowQuality Then
        Canvas.Document.PreviewMeshType = GH_PreviewMesh.LowQuality
        FixCanvasToolbarState()
        RedrawAll()
      End If
    End Sub

    Private Sub MnuHighQualityMeshingClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuHighQualityMeshing.Click
      If Not Canvas.IsDocument Then Return
      If Canvas.Document.PreviewMeshType <> GH_PreviewMesh.HighQuality Then
        Canvas.Document.PreviewMeshType = GH_PreviewMesh.HighQuality
        FixCanvasToolbarState()
        RedrawAll()
      End If
    End Sub

    Private Sub MnuDocumentMeshQualityClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDocumentMeshQuality.Click
      If Not Canvas.IsDocument Then Return
      If Canvas.Document.PreviewMeshType <> GH_PreviewMesh.Document Then
        Canvas.Document.PreviewMeshType = GH_PreviewMesh.Document
        FixCanvasToolbarState()
        RedrawAll()
      End If
    End Sub

    Private Sub MnuCustomMeshQualityClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCustomMeshQuality.Click
      If Not Canvas.IsDocument Then Return
      ' Switching to custom quality with no custom parameters yet opens the edit dialog, which
      ' redraws on OK. If parameters already exist, the views are redrawn right away.
      If Not Canvas.Document.PreviewMeshType = GH_PreviewMesh.Custom Then
        Canvas.Document.PreviewMeshType = GH_PreviewMesh.Custom
        FixCanvasToolbarState()

        If Canvas.Document.PreviewCustomMeshParameters Is Nothing Then
          mnuEditCustomMeshQuality.PerformClick()
        Else
          RedrawAll()
        End If
      End If
    End Sub

    ''' <summary>
    ''' Starts from the document's custom meshing parameters, or the defaults when none are set. The
    ''' parameters are run through GH_MeshingParameters.DuplicateMesherSettings, and that result is
    ''' handed to the dialog.
    ''' </summary>
    Private Sub MnuEditCustomMeshQualityClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEditCustomMeshQuality.Click
      Dim doc As GH_Document = Canvas.Document
      If doc Is Nothing Then Return

      Dim param As Rhino.Geometry.MeshingParameters = doc.PreviewCustomMeshParameters
      If param Is Nothing Then param = GH_Document.DefaultMeshingParameters

      Dim gh_param As GH_MeshingParameters = New GH_MeshingParameters(param)
      param = gh_param.DuplicateMesherSettings().Value

      Dim dialog As GH_MeshingParameterDialog = New GH_MeshingParameterDialog()
      dialog.MeshingParameters.Parameters = param

      GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
      ' On OK the document stores the same instance that was given to the dialog. The cached
      ' preview meshes are then destroyed so that previews are meshed again with the new settings.
      If dialog.ShowDialog(Me) = DialogResult.OK Then
        doc.PreviewCustomMeshParameters = param
        doc.DestroyPreviewMeshes()
        RedrawAll()
      End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tutorial submenu every time Help opens, so files added or removed on disk show
    ''' up. When there are no tutorial files the submenu is hidden as well as disabled.
    ''' </summary>
    Private Sub mnuHelp_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuHelp.DropDownOpening

      mnuTutorialFiles.DropDownItems.Clear()
      Dim tutorialFiles As String() = Folders.TutorialFiles
      If tutorialFiles Is Nothing OrElse tutorialFiles.Length = 0 Then
        mnuTutorialFiles.Enabled = False
        mnuTutorialFiles.Visible = False

      Else
        mnuTutorialFiles.Enabled = True
        mnuTutorialFiles.Visible = True

        For Each tutorialFile As String In tutorialFiles

          ' The menu shows the file name without its extension, for example "Intro.gh" appears as
          ' "Intro". The full path is kept in the item's Tag for the click handler.
          Dim tutorialName As String = Path.GetFileNameWithoutExtension(tutorialFile)
          Dim tsi As ToolStripMenuItem = New ToolStripMenuItem(tutorialName)
          tsi.Tag = tutorialFile
          AddHandler tsi.Click, AddressOf Menu_OpenTutorialFile
          mnuTutorialFiles.DropDownItems.Add(tsi)

        Next
      End If

      ' Version history is only available when a path is configured and the file exists at that
      ' path.
      Dim verfile As String = Folders.VersionHistoryFile
      If String.IsNullOrWhiteSpace(verfile) Then

        mnuVersionHistory.Enabled = False
      Else

        If File.Exists(verfile) Then

          mnuVersionHistory.Enabled = True
        Else

          mnuVersionHistory.Enabled = False
        End If

      End If

    End Sub

    ''' <summary>
    ''' Reads the path back from the Tag that the Help drop-down set. Senders or tags of any other
    ''' type are ignored.
    ''' </summary>
    Private Sub Menu_OpenTutorialFile(ByVal sender As Object, ByVal e As EventArgs)
      Dim tsi As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
      If tsi IsNot Nothing Then

        Dim path As String = TryCast(tsi.Tag, String)
        If path IsNot Nothing Then
          ScriptAccess_OpenDocument(path)
        End If
      End If
    End Sub

    Private Sub MnuComponentReferenceClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuComponentReference.Click

      ' UseShellExecute is required so that a URL is opened by the system's default handler rather
      ' than started as an executable. Any failure to launch is swallowed, so the editor carries
      ' on.
      Try
        Dim url As String = "https://www.modeler.example/docs/grasshopper/"
        Dim psi As ProcessStartInfo = New ProcessStartInfo(url)
        psi.UseShellExecute = True
        Process.Start(psi)
      Catch ex As Exception

      End Try

    End Sub

    Private Sub MnuGrasshopperGroupClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGrasshopperGroup.Click
      Try
        Dim url As String = "https://forum.modeler.example/c/grasshopper"
        Dim psi As ProcessStartInfo = New ProcessStartInfo(url)
        psi.UseShellExecute = True
        Process.Start(psi)
      Catch ex As Exception

      End Try
    End Sub

    Private Sub MnuLearnGrasshopperClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLearnGrasshopper.Click
      Try
        Dim url As String = "https://www.modeler.example/learn/?query=kind:grasshopper"
        Dim psi As ProcessStartInfo = New ProcessStartInfo(url)
        psi.UseShellExecute = True
        Process.Start(psi)
      Catch ex As Exception

      End Try
    End Sub

    Private Sub MnuExportHelpClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExportHelp.Click
      ' In a Rhino script a leading "!" cancels any running command before this one starts. The
      ' False argument keeps the script from being echoed to the command line.
      Rhino.RhinoApp.RunScript("! _GrasshopperExportHelp", False)
    End Sub

    Private Sub MnuDownloadSdkDocsClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDownloadSDKDocs.Click
      Rhino.RhinoApp.RunScript("! _GrasshopperGetSDKDocumentation", False)
    End Sub

    ''' <summary>
    ''' The about banner is shown modally and centred on the screen, without library icons.
    ''' </summary>
    Private Sub AboutToolStripMenuItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAbout.Click
      Dim banner As GH_Banner = New GH_Banner()
      banner.ShowLibraryIcons = False
      banner.AddAllAssemblyInfo()
      GH_WindowsFormUtil.CenterFormOnScreen(banner, True)
      banner.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' The history form is modeless and owned by the document editor, so it can stay open while the
    ''' user works.
    ''' </summary>
    Private Sub MnuVersionHistoryClick(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVersionHistory.Click
      Dim history As GH_VersionHistoryForm = New GH_VersionHistoryForm()
      GH_WindowsFormUtil.CenterFormOnScreen(history, True)
      history.Show(Instances.DocumentEditor)
    End Sub

    ''' <summary>
    ''' After closing, the list is replaced with one placeholder item, so the menu still has a
    ''' drop-down to open next time. The opening handler clears it before building the real list.
    ''' </summary>
    Private Sub MenuDocumentsDropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDocuments.DropDownClosed
      mnuDocuments.DropDownItems.Clear()
      mnuDocuments.DropDownItems.Add("blank")
    End Sub

    Private Sub MenuDocumentsDropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDocuments.DropDownOpening
      ' The list holds custom controls, so the image and check margins are hidden to let them fill
      ' the width.
      Dim ts As ToolStripDropDownMenu = TryCast(mnuDocuments.DropDown, ToolStripDropDownMenu)
      If ts IsNot Nothing Then
        ts.ShowImageMargin = False
        ts.ShowCheckMargin = False
      End If

      mnuDocuments.DropDownItems.Clear()

      ' Refreshes the current document's preview before the list is built from it.
      Canvas.UpdateDocumentPreview()

      ' Adds one custom item per open document, in document server order. Each item is sized to
      ' its own desired height and width.
      For i As Integer = 0 To Instances.DocumentServer.DocumentCount - 1

        Dim model_item As New GH_DocumentMdiItem()
        model_item.BackColor = GH_ThemeRenderer.Instance.ColorTable.ToolStripDropDownBackground
        model_item.ForeColor = mnuDocuments.ForeColor
        model_item.Document = Instances.DocumentServer(i)
        model_item.Dock = DockStyle.Top
        model_item.Height = model_item.DesiredHeight
        model_item.Width = model_item.DesiredWidth

        AddHandler model_item.MouseClick, AddressOf MenuDocumentMdiItemClicked
        GH_DocumentObject.Menu_AppendCustomItem(mnuDocuments.DropDown, model_item, Nothing, True, model_item.Width, False)
      Next

    End Sub

    Private Sub MenuDocumentMdiItemClicked(ByVal sender As Object, ByVal e As MouseEventArgs)
      Dim item As GH_DocumentMdiItem = TryCast(sender, GH_DocumentMdiItem)
      If item Is Nothing OrElse item.Document Is Nothing Then Return

      ' A click in an item's close area removes that document instead of switching to it. Rather
      ' than rebuilding the open list, items whose documents are no longer on the server are
      ' simply hidden. The drop-down closes once no documents remain.
      If item.CloseArea.Contains(e.Location) Then
        Instances.DocumentServer.SafeRemoveDocument(item.Document)
        If Instances.DocumentServer.DocumentCount = 0 Then
          mnuDocuments.DropDown.Close()
        Else
          For Each tsi As ToolStripItem In mnuDocuments.DropDownItems
            If tsi.Visible Then
              Dim tsch As ToolStripControlHost = TryCast(tsi, ToolStripControlHost)
              If tsch IsNot Nothing Then
                Dim mi As GH_DocumentMdiItem = TryCast(tsch.Control, GH_DocumentMdiItem)
                If mi IsNot Nothing Then
                  If Not Instances.DocumentServer.Contains(mi.Document) Then
                    tsch.Visible = False
                  End If
                End If
              End If
            End If
          Next
        End If
      Else
        ' Any other click switches the canvas to that document and starts a solution for it.
        mnuDocuments.DropDown.Close()
        Canvas.Document = item.Document
        If Canvas.IsDocument Then Canvas.Document.NewSolution(False)
      End If
    End Sub

#End Region

#Region "Title & status bar notifications"

    ''' <summary>
    ''' Drives the status bar message. Each tick redraws the message age and sets the interval for
    ''' the next tick.
    ''' </summary>
    Private WithEvents m_statusbar_timer As Timer

    ''' <summary>
    ''' Passing Nothing clears the bar. Otherwise the message is stored and the timer restarted with
    ''' a 1 ms interval, so the first tick shows it almost at once.
    ''' </summary>
    Public Sub SetStatusBarEvent(ByVal [event] As GH_RuntimeMessage)
      m_statusbar_timer.Stop()
      If [event] Is Nothing Then
        ClearStatusBar()
        Return
      End If
      m_statusbar_message = [event]
      m_statusbar_timer.Interval = 1
      m_statusbar_timer.Start()
    End Sub

    ''' <summary>
    ''' Stops the timer, so no further ticks bring back a cleared message.
    ''' </summary>
    Public Sub ClearStatusBar()
      m_statusbar_timer.Stop()
      m_statusbar_message = Nothing
      lblMessage.Image = Nothing
      lblMessage.Text = "…"
      StatusBar.Refresh()
    End Sub
    ''' <summary>
    ''' The timer is stopped at the start of every tick and started again only when the message
    ''' should stay, so ticks never pile up.
    ''' </summary>
    Private Sub EventTimerExpired(ByVal sender As Object, ByVal e As EventArgs) Handles m_statusbar_timer.Tick
      m_statusbar_timer.Stop()

      Dim [event] As GH_RuntimeMessage = m_statusbar_message
      If [event] Is Nothing Then
        ClearStatusBar()
        Return
      End If

      Dim span As TimeSpan = (Date.Now - [event].Event)

      ' The age is rounded to whole seconds. Up to 60 s the label updates every second with the
      ' exact age. Up to 300 s it updates every 10 s and shows the age rounded to tens, for
      ' example 137 s becomes 13.7, then 14, and is shown as 140. Convert.ToInt32 rounds halves to
      ' even, so 125 s is shown as 120. Anything older is cleared.
      Dim secs As Integer = Convert.ToInt32(span.TotalSeconds)
      Dim tmr As Integer = -1
      Select Case secs
        Case Is <= 60
          tmr = 1000
        Case Is <= 300
          tmr = 10000
          secs = 10 * Convert.ToInt32(secs / 10)
        Case Else
          ClearStatusBar()
          Return
      End Select

      Try
        lblMessage.Text = String.Format("{0} ({1} seconds ago)", [event].Message, secs)
      Catch ex As Exception
        lblMessage.Image = Nothing
        lblMessage.Text = String.Empty
        StatusBar.Invalidate()
        Return
      End Try

      ' The icon follows the message level, and every level other than warning or error gets the
      ' info icon.
      Select Case [event].Type
        Case GH_RuntimeMessageLevel.Warning
          lblMessage.Image = My.Resources.Res_SignalIcons.Warning_16x16
        Case GH_RuntimeMessageLevel.Error
          lblMessage.Image = My.Resources.Res_SignalIcons.Error_16x16
        Case Else
          lblMessage.Image = My.Resources.Res_SignalIcons.Info_16x16
      End Select
      StatusBar.Invalidate()

      m_statusbar_timer.Interval = tmr
      m_statusbar_timer.Start()
    End Sub

    Private Sub lblMessage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lblMessage.Click
      SetStatusBarEvent(Nothing)
    End Sub

    ''' <summary>
    ''' Both redraw helpers do nothing before the canvas exists. RedrawAll delegates to the canvas's
    ''' own RedrawAll, while RedrawCanvas uses Control.Refresh, which repaints the canvas control
    ''' immediately.
    ''' </summary>
    Private Sub RedrawAll()
      If Canvas Is Nothing Then Return
      Canvas.RedrawAll()
    End Sub

    Private Sub RedrawCanvas()
      If Canvas Is Nothing Then Return
      Canvas.Refresh()
    End Sub

    ''' <summary>
    ''' The title is rebuilt from the document's DisplayName, and it is called again whenever the
    ''' modified state changes.
    ''' </summary>
    Private Sub UpdateTitleText()
      If Not Canvas.IsDocument Then
        Me.Text = "Grasshopper - No document…"
        Return
      End If

      Me.Text = "Grasshopper - " + Canvas.Document.DisplayName
    End Sub

    ''' <summary>
    ''' The documents menu is labelled with the current document's name and hidden entirely when no
    ''' document is loaded.
    ''' </summary>
    Private Sub UpdateMDI_Menu()
      If Canvas.IsDocument Then
        mnuDocuments.Text = Canvas.Document.DisplayName
        mnuDocuments.Visible = True
      Else
        mnuDocuments.Text = String.Empty
        mnuDocuments.Visible = False
      End If
    End Sub

    ''' <summary>
    ''' Document setting changes can affect preview mode and mesh type, so the toolbar check states
    ''' are synced again.
    ''' </summary>
    Private Sub CanvasDocumentSettingsChanged(ByVal sender As GH_Document, ByVal e As GH_DocSettingsEventArgs) Handles Canvas.Document_SettingsChanged
      FixCanvasToolbarState()
    End Sub

    ''' <summary>
    ''' A document switch refreshes zoom, menu, title and toolbar, then redraws previews for the new
    ''' document. The document shown is enabled and solved; the one it leaves is disabled.
    ''' </summary>
    Private Sub CanvasDocumentChanged(ByVal sender As GH_Canvas, ByVal e As GH_CanvasDocumentChangedEventArgs) Handles Canvas.DocumentChanged
      SetZoomGUI_From_Canvas()
      UpdateMDI_Menu()
      UpdateTitleText()
      FixCanvasToolbarState()
      Canvas.Invalidate()
      If e.OldDocument IsNot Nothing Then e.OldDocument.Enabled = False
      If Canvas.Document IsNot Nothing Then
        Canvas.Document.Enabled = True
        Canvas.Document.NewSolution(False)
        Canvas.Document.RedrawPreviews(False)
      End If
    End Sub

    Private Sub Canvas_DocumentModifiedChanged(ByVal sender As GH_Document, ByVal e As GH_DocModifiedEventArgs) Handles Canvas.Document_ModifiedChanged
      UpdateTitleText()
    End Sub

    Private Sub Canvas_ViewportChanged(ByVal sender As Object, ByVal e As GH_CanvasViewportChangedEventArgs) Handles Canvas.ViewportChanged
      SetZoomGUI_From_Canvas()
    End Sub

    Private Sub Canvas_ModifiersChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Canvas.ModifiersChanged
      FixCanvasToolbarState()
    End Sub

#End Region

#Region "Canvas Toolbar"

    ''' <summary>
    ''' Open and Save toolbar buttons reuse the menu items' click handlers.
    ''' </summary>
    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenButton.Click
      mnuOpenDocument.PerformClick()
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click
      mnuSaveDocument.PerformClick()
    End Sub

    ''' <summary>
    ''' Enter commits the typed zoom, and Escape or Cancel puts back the canvas's current zoom.
    ''' Marking these keys as handled stops default key processing; all other keys pass through.
    ''' </summary>
    Private Sub cmbZoom_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ZoomComboBox.KeyDown
      Select Case e.KeyCode
        Case Keys.Enter
          SetCanvasZoom_From_GUI()
          e.Handled = True
        Case Keys.Escape, Keys.Cancel
          SetZoomGUI_From_Canvas()
          e.Handled = True
        Case Else
          e.Handled = False
      End Select
    End Sub

    ''' <summary>
    ''' Leaving the combo box commits whatever was typed, just as Enter does.
    ''' </summary>
    Private Sub cmbZoom_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles ZoomComboBox.LostFocus
      SetCanvasZoom_From_GUI()
    End Sub

    Private Sub cmbZoom_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
      SetCanvasZoom_From_GUI()
    End Sub

    Private Sub SetCanvasZoom_From_GUI()
      ' Spaces and percent signs are removed before parsing, so "150 %" is read as 150. Text that
      ' cannot be parsed is replaced by the canvas's current zoom.
      Dim input As String = ZoomComboBox.Text.Replace("%", String.Empty).Replace(" ", String.Empty)

      Dim zoomPercent As Single = Single.NaN
      If Single.TryParse(input, zoomPercent) = False Or Single.IsNaN(zoomPercent) Then
        SetZoomGUI_From_Canvas()
        Return
      End If

      ' Converts the percentage to a factor and clamps it to the viewport's range, for example 150
      ' becomes 1.5.
      zoomPercent *= 0.01F
      zoomPercent = Math.Max(zoomPercent, GH_Viewport.ZoomMinimum)
      zoomPercent = Math.Min(zoomPercent, GH_Viewport.ZoomMaximum)

      ' A centred named view at the current midpoint applies the new zoom without moving the
      ' view's centre. The resulting zoom and target are written to the document properties so
      ' they are saved with the document. Finally the text is normalised, for example "150 %"
      ' becomes "150%".
      If Canvas.Viewport.Zoom.Equals(zoomPercent) = False Then
        Dim nv As GH_NamedView = New GH_NamedView(String.Empty, Canvas.Viewport.MidPoint, zoomPercent, GH_NamedViewType.center)
        nv.SetToViewport(Canvas)
        If Canvas.IsDocument Then
          Canvas.Document.Properties.ZoomFactor = Canvas.Viewport.Zoom
          Canvas.Document.Properties.ViewTarget = Canvas.Viewport.Target
        End If
        SetZoomGUI_From_Canvas()
      End If
    End Sub
    ''' <summary>
    ''' Formats the zoom as a whole percentage, for example 0.754 becomes "75%". The text is only
    ''' written when it differs, which avoids needless refreshes. The disposed check guards calls
    ''' made while the form is closing.
    ''' </summary>
    Private Sub SetZoomGUI_From_Canvas()
      If ZoomComboBox IsNot Nothing AndAlso ZoomComboBox.IsDisposed = False Then
        Dim current As Double = Canvas.Viewport.Zoom * 100.0F
        Dim guiData As String = String.Format("{0:0}%", current)
        If guiData <> ZoomComboBox.Text Then
          ZoomComboBox.Text = guiData
          ZoomComboBox.Control.Refresh()
        End If
      End If
    End Sub

    ''' <summary>
    ''' Rebuilds the named view list on every opening, giving each view a fixed 200 × 22 item tied
    ''' to this canvas and document.
    ''' </summary>
    Private Sub NamedViewsButton_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles NamedViewsButton.DropDownOpening
      Dim dr As ToolStripDropDown = NamedViewsButton.DropDown
      dr.Items.Clear()
      If TypeOf mnuDocuments.DropDown Is ToolStripDropDownMenu Then
        DirectCast(dr, ToolStripDropDownMenu).ShowImageMargin = False
      End If

      If Canvas.IsDocument AndAlso Canvas.Document.Properties.ViewList.Count > 0 Then
        For Each view As GH_NamedView In Canvas.Document.Properties.ViewList
          Dim item As New GH_NamedViewMenuItem()
          item.Canvas = Canvas
          item.Document = Canvas.Document
          item.View = view
          item.BackColor = SystemColors.Window
          item.Height = 22
          item.Width = 200
          GH_DocumentObject.Menu_AppendCustomItem(dr, item, Nothing, True, 200, False)
        Next

      End If
    End Sub

    Private Sub NamedViewsButton_ButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles NamedViewsButton.ButtonClick
      mnuStoreCurrentView.PerformClick()
    End Sub

    ''' <summary>
    ''' Corner focus needs at least one object, while zoom-selected and zoom-on-preview need a
    ''' selection. The selection count is only read once a document with objects is known to exist.
    ''' </summary>
    Private Sub btnZoomExtents_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles ZoomExtentsButton.DropDownOpening
      Dim canZoomSelected As Boolean = False
      If Canvas.IsDocument Then canZoomSelected = (Canvas.Document.ObjectCount > 0)

      Dim hasSelection As Boolean = False
      If canZoomSelected Then hasSelection = (Canvas.Document.SelectedCount > 0)

      btnZoomSelected.Enabled = hasSelection
      btnZoomLowerLeft.Enabled = canZoomSelected
      btnZoomLowerRight.Enabled = canZoomSelected
      btnZoomUpperLeft.Enabled = canZoomSelected
      btnZoomUpperRight.Enabled = canZoomSelected
      btnZoomOnPreview.Enabled = hasSelection
    End Sub

    Private Sub btnZoomExtents_ButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles ZoomExtentsButton.ButtonClick
      mnuZoomExtents.PerformClick()
    End Sub

    Private Sub btnZoomSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomSelected.Click
      mnuZoomSelected.PerformClick()
    End Sub

    Private Sub btnZoomUpperLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomUpperLeft.Click
      mnuFocusUpperLeft.PerformClick()
    End Sub

    Private Sub btnZoomUpperRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomUpperRight.Click
      mnuFocusUpperRight.PerformClick()
    End Sub

    Private Sub btnZoomLowerLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomLowerLeft.Click
      mnuFocusLowerLeft.PerformClick()
    End Sub

    Private Sub btnZoomLowerRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomLowerRight.Click
      mnuFocusLowerRight.PerformClick()
    End Sub

    Private Sub btnZoomOnPreview_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnZoomOnPreview.Click
      mnuRhinoZoomSelected.PerformClick()
    End Sub

    ''' <summary>
    ''' Sketching needs a document, so one is created if none is loaded. The button is disabled
    ''' while the sketch interaction is active.
    ''' </summary>
    Private Sub SketchButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SketchButton.Click
      If Canvas.IsDocument = False Then ScriptAccess_NewDocument()
      Canvas.ActiveInteraction = New GH_SketchInteraction(Canvas)
      SketchButton.Enabled = False
    End Sub

    ''' <summary>
    ''' The preview mode buttons return early when already checked, and otherwise act only when the
    ''' mode really changes.
    ''' </summary>
    Private Sub PreviewOffButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewOffButton.Click
      If PreviewOffButton.Checked Then Return
      If Not Canvas.IsDocument Then Return
      If Canvas.Document.PreviewMode <> GH_PreviewMode.Disabled Then
        Canvas.Document.PreviewMode = GH_PreviewMode.Disabled
        RedrawAll()
      End If
    End Sub

    Private Sub WireframeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles WireframeButton.Click
      If WireframeButton.Checked Then Return
      If Not Canvas.IsDocument Then Return
      If Canvas.Document.PreviewMode <> GH_PreviewMode.Wireframe Then
        Canvas.Document.PreviewMode = GH_PreviewMode.Wireframe
        RedrawAll()
      End If
    End Sub

    Private Sub ShadedButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShadedButton.Click
      If ShadedButton.Checked Then Return
      If Not Canvas.IsDocument Then Return
      If Canvas.Document.PreviewMode <> GH_PreviewMode.Shaded Then
        Canvas.Document.PreviewMode = GH_PreviewMode.Shaded
        RedrawAll()
      End If
    End Sub

    Private Sub PreviewBoundaryButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      Canvas.RecordPreviewBoundary = True
    End Sub

    ''' <summary>
    ''' Same filter toggle as the Selected Only menu item: None and Selected swap, and the views are
    ''' redrawn.
    ''' </summary>
    Private Sub SelectedPreviewButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SelectedPreviewButton.Click
      If Not Canvas.IsDocument Then Return

      Select Case Canvas.Document.PreviewFilter
        Case GH_PreviewFilter.None
          Canvas.Document.PreviewFilter = GH_PreviewFilter.Selected
        Case GH_PreviewFilter.Selected
          Canvas.Document.PreviewFilter = GH_PreviewFilter.None
      End Select

      RedrawAll()
    End Sub

    ''' <summary>
    ''' Flips the global mesh-edge preview setting; the document itself is not touched.
    ''' </summary>
    Private Sub PreviewMeshEdgesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      CentralSettings.PreviewMeshEdges = Not CentralSettings.PreviewMeshEdges
    End Sub

    Private Sub btnDocumentPreviewSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewSettingsButton.Click
      mnuPreviewSettings.PerformClick()
    End Sub

    ''' <summary>
    ''' Check marks are synced from the document's mesh type each time the drop-down opens, so
    ''' exactly one is checked while a document is loaded and none without one. The bump button's
    ''' check state is synced, but the button and its separator are always hidden.
    ''' </summary>
    Private Sub PreviewMeshButton_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewMeshButton.DropDownOpening
      If Canvas.IsDocument Then
        PreviewNoMeshingButton.Checked = Canvas.Document.PreviewMeshType = GH_PreviewMesh.None
        PreviewLowQualityButton.Checked = Canvas.Document.PreviewMeshType = GH_PreviewMesh.LowQuality
        PreviewHighQualityButton.Checked = Canvas.Document.PreviewMeshType = GH_PreviewMesh.HighQuality
        PreviewDocumentQualityButton.Checked = Canvas.Document.PreviewMeshType = GH_PreviewMesh.Document
        PreviewCustomQualityButton.Checked = Canvas.Document.PreviewMeshType = GH_PreviewMesh.Custom
      Else
        PreviewNoMeshingButton.Checked = False
        PreviewLowQualityButton.Checked = False
        PreviewHighQualityButton.Checked = False
        PreviewDocumentQualityButton.Checked = False
        PreviewCustomQualityButton.Checked = False
      End If

      BumpPreviewButton.Checked = CentralSettings.PreviewBumpZBuffer
      BumpPreviewButton.Visible = False
      ToolStripSeparator17.Visible = False
    End Sub

    Private Sub PreviewNoMeshingButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewNoMeshingButton.Click
      mnuDisablePreviewMeshing.PerformClick()
    End Sub

    Private Sub PreviewLowQualityButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewLowQualityButton.Click
      mnuLowQualityMeshing.PerformClick()
    End Sub

    Private Sub PreviewHighQualityButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewHighQualityButton.Click
      mnuHighQualityMeshing.PerformClick()
    End Sub

    Private Sub PreviewDocumentQualityButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewDocumentQualityButton.Click
      mnuDocumentMeshQuality.PerformClick()
    End Sub

    Private Sub PreviewCustomQualityButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PreviewCustomQualityButton.Click
      mnuCustomMeshQuality.PerformClick()
    End Sub

    Private Sub EditCustomQualityButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditCustomQualityButton.Click
      mnuEditCustomMeshQuality.PerformClick()
    End Sub

    ''' <summary>
    ''' Flips the global z-buffer bump setting used for previews.
    ''' </summary>
    Private Sub BumpPreviewButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      CentralSettings.PreviewBumpZBuffer = Not CentralSettings.PreviewBumpZBuffer
    End Sub

#End Region

  End Class
End Namespace
