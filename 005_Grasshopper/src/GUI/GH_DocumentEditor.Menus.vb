Imports Grasshopper
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.GUI

  Partial Public Class GH_DocumentEditor

#Region "Window"
    ''' <summary>
    ''' Runs the editor window's menus: showing and hiding the window, and the file, edit, view,
    ''' display and solution commands, all acting on the document shown by Canvas. Each drop-down's
    ''' opening handler enables, checks or rebuilds its items from the current document or
    ''' CentralSettings, and one shared closing handler enables them all again afterwards. Commands
    ''' that change the document mostly follow one order: check Canvas.IsDocument, change objects,
    ''' record undo, start a new solution, then refresh the canvas. Paste, insert and clustering
    ''' load objects into a separate GH_DocumentIO document that is then merged or wrapped into the
    ''' active one, and copy, cut and paste share the m_pasteoffset field. The window's state and
    ''' bounds are kept in Instances.Settings between the load and closing handlers.
    ''' </summary>
    Private Sub DocumentEditorLoad(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
      Ribbon.PopulateRibbon()
      RestoreDialogPositionData()
      lblVersion.Text = Versioning.VersionString
      UpdateMDI_Menu()
      UpdateTitleText()
    End Sub
    ''' <summary>
    ''' Closing the window only hides it, unless the owner, the application or the system closes it
    ''' (or a real close was asked for). The window position is stored either way.
    ''' </summary>
    Public Sub DocumentEditorFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
      ' The position is saved before deciding whether to close or hide, so a hidden window and a
      ' really closed one both reopen in the same place.
      StoreDialogPositionData()
      ' Only a CloseForReal call, an application exit, the owner closing or a system shutdown let
      ' the close go ahead. Every other reason, such as the user clicking the close box, falls
      ' through to cancel and hide.
      If m_closeForReal OrElse e.CloseReason = CloseReason.ApplicationExitCall OrElse e.CloseReason = CloseReason.FormOwnerClosing OrElse e.CloseReason = CloseReason.WindowsShutDown Then Return
      ' Cancelling keeps the form and its state alive, so the next show costs no rebuild. Focus
      ' then goes back to the host application.
      e.Cancel = True
      Hide()
      Plugin.GH_PluginUtil.FocusOnRhino()
    End Sub
    ''' <summary>
    ''' Closes the window for real instead of hiding it.
    ''' </summary>
    Public Sub CloseForReal()
      m_closeForReal = True
      Close()
    End Sub
    Public Sub StoreDialogPositionData()
      ' A minimised state is stored as Normal, so the editor never comes back minimised.
      Instances.Settings.SetValue("Editor:State", CInt(If(WindowState = FormWindowState.Minimized, FormWindowState.Normal, WindowState)))
      ' When maximised or minimised, Bounds would be the current size on screen, so RestoreBounds
      ' is stored instead. This keeps the normal-size rectangle to return to.
      Instances.Settings.SetValue("Editor:Bounds", If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds))
    End Sub
    Public Sub RestoreDialogPositionData()
      ' Rectangle.Empty is the default when nothing is stored yet. Its zero size fails the size
      ' test below, so the form keeps its designer start position.
      Dim box As Rectangle = Instances.Settings.GetValue("Editor:Bounds", Rectangle.Empty)
      ' Stored bounds are used only if both sides exceed 100 pixels and the rectangle still
      ' overlaps the working area of a connected screen. For example, a box saved on a second
      ' monitor that has since been unplugged touches no working area and is ignored.
      If box.Width > 100 AndAlso box.Height > 100 AndAlso Screen.AllScreens.Any(Function(sc) sc.WorkingArea.IntersectsWith(box)) Then
        ' Manual start position is needed, or the form would overrule the Bounds set next.
        StartPosition = FormStartPosition.Manual
        Bounds = box
      End If
      ' The state is applied after the bounds. A maximised window then still has the stored normal
      ' bounds to fall back to.
      WindowState = CType(Instances.Settings.GetValue("Editor:State", CInt(FormWindowState.Normal)), FormWindowState)
    End Sub
#End Region

#Region "File menu"
    Private Sub mnuFile_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFile.DropDownOpening
      ' Document-dependent items are enabled only while the canvas shows a document. The closing
      ' handler turns them all back on afterwards.
      Dim isDoc As Boolean = Canvas.IsDocument
      For Each item As ToolStripItem In New ToolStripItem() {mnuSaveDocument, mnuSaveDocumentAs, mnuSaveCopy, mnuInsertCluster, mnuDocumentProperties, mnuCreateUserObject, mnuExportQuick, mnuExportHiRes, mnuDocumentFolder, mnuClose}
        item.Enabled = isDoc
      Next
      ' Opening the document folder also needs a saved file path, so an unsaved document leaves
      ' this item disabled even though other items are on.
      mnuDocumentFolder.Enabled = isDoc AndAlso Canvas.Document.IsFilePathDefined
      mnuClose.Text = If(isDoc, String.Format("Close {0}", Canvas.Document.DisplayName), "Close")
      ' Recent files stays disabled when there is no MRU server or it holds zero records.
      mnuRecentFiles.Enabled = Instances.MruServer IsNot Nothing AndAlso Instances.MruServer.RecordCount > 0
    End Sub
    ''' <summary>
    ''' Items disabled while the menu was open are enabled again, so their shortcut keys work
    ''' (each handler checks for itself whether there is a document).
    ''' </summary>
    Private Sub mnuAnyMenu_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFile.DropDownClosed, mnuEdit.DropDownClosed, mnuView.DropDownClosed, mnuDisplay.DropDownClosed, mnuSolution.DropDownClosed, mnuArrange.DropDownClosed
      ' sender is the top menu whose drop-down closed. Only its direct items are re-enabled;
      ' nested sub-menu items keep their state.
      For Each item As ToolStripItem In DirectCast(sender, ToolStripMenuItem).DropDownItems
        item.Enabled = True
      Next
    End Sub

    Private Sub mnuNewDocument_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNewDocument.Click
      ScriptAccess_NewDocument()
    End Sub
    Private Sub mnuOpenDocument_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOpenDocument.Click
      Dim path As String = New GH_DocumentIO().OpenDocumentDialog()
      ' An empty or null path means the dialog was cancelled, so nothing is opened.
      If Not String.IsNullOrEmpty(path) Then ScriptAccess_OpenDocument(path)
    End Sub
    Private Sub mnuSaveDocument_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveDocument.Click
      ' The status message and title update happen only when the save reports success. A cancelled
      ' or failed save leaves both untouched.
      If ScriptAccess_SaveDocument() Then
        SetStatusBarEvent(New GH_RuntimeMessage("Save successfully completed...", GH_RuntimeMessageLevel.Remark, "Editor"))
        UpdateTitleText()
      End If
    End Sub
    Private Sub mnuSaveDocumentAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveDocumentAs.Click
      If Not Canvas.IsDocument Then Return
      Dim io As New GH_DocumentIO(Canvas.Document)
      ' SaveAs returning False means the user cancelled or the write failed, so autosave files and
      ' menus stay as they are.
      If Not io.SaveAs() Then Return
      ' After a successful save-as the document has a new file, so its autosave files are removed.
      ' The MDI menu and title are rebuilt because the display name may have changed.
      io.Document.DestroyAutoSaveFiles()
      UpdateMDI_Menu()
      UpdateTitleText()
    End Sub
    Private Sub mnuSaveCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveCopy.Click
      If Not Canvas.IsDocument Then Return
      ' A copy is written elsewhere but the canvas document keeps its own path, so menus and title
      ' need no update.
      Call New GH_DocumentIO(Canvas.Document).SaveCopy()
    End Sub
    Private Sub mnuRecentFiles_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRecentFiles.DropDownOpening
      ' The list is rebuilt on every opening, so it always reflects the current MRU records.
      ' Handlers on the old items go away with the cleared items.
      mnuRecentFiles.DropDownItems.Clear()
      If Instances.MruServer Is Nothing Then Return
      For Each record As MRU.GH_MRU_Entry In Instances.MruServer.Records
        Dim item As ToolStripItem = mnuRecentFiles.DropDownItems.Add(IO.Path.GetFileName(record.FilePath))
        item.ToolTipText = record.FilePath
        ' The full path is kept in Tag, because the item text is only the file name. Two files
        ' with the same name in different folders still open correctly.
        item.Tag = record.FilePath
        AddHandler item.Click, AddressOf RecentFileItemClicked
      Next
    End Sub
    Private Sub RecentFileItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      ScriptAccess_OpenDocument(CStr(DirectCast(sender, ToolStripItem).Tag))
    End Sub
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuClose.Click
      If Not Canvas.IsDocument Then Return
      ' An unmodified document closes without asking.
      If Canvas.Document.IsModified Then
        Select Case MessageBox.Show(Me, String.Format("The document {0} has been modified.{1}Do you want to save the changes?", Canvas.Document.DisplayName, Environment.NewLine), "Close document", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
          Case DialogResult.Yes
            ' Yes saves first, and the close is abandoned if that save fails, so unsaved work is
            ' not thrown away. No skips saving and closes; Cancel returns without closing.
            If Not ScriptAccess_SaveDocument() Then Return
          Case DialogResult.Cancel
            Return
        End Select
      End If
      ScriptAccess_CloseDocument()
      UpdateMDI_Menu()
      UpdateTitleText()
    End Sub
    Private Sub mnuDocumentProperties_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDocumentProperties.Click
      If Canvas.IsDocument Then Canvas.Document.Properties.DisplayProperties()
    End Sub
    ''' <summary>
    ''' Adds the content of another file to the current document (or opens it when there is none).
    ''' </summary>
    Private Sub mnuInsertCluster_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuInsertCluster.Click
      Dim io As New GH_DocumentIO
      ' The file is loaded into io's own document first. Nothing touches the canvas until the load
      ' succeeds.
      Dim path As String = io.OpenDocumentDialog(Nothing, "Insert…")
      If String.IsNullOrEmpty(path) OrElse Not io.Open(path) Then Return
      ' With no open document the file is simply opened as a new document instead of merged.
      If Not Canvas.IsDocument Then
        ScriptAccess_OpenDocument(path)
        Return
      End If
      ' The current objects are deselected and the inserted ones selected, so after the merge only
      ' the inserted content is selected and can be moved at once.
      SelectAll(Canvas.Document, False)
      SelectAll(io.Document, True)
      ' The inserted objects get new ids before merging, so they do not share ids with objects
      ' already in the target document. This matters when the same file is inserted twice.
      io.Document.MutateAllIds()
      Canvas.Document.MergeDocument(io.Document)
      ' The merge adds new objects, so a new solution is started to compute them.
      Canvas.Document.NewSolution(False)
      Canvas.Refresh()
    End Sub
    Private Sub mnuCreateUserObject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCreateUserObject.Click
      If Not Canvas.IsDocument Then Return
      Dim selected As List(Of IGH_DocumentObject) = Canvas.Document.SelectedObjects()
      ' A user object is made from exactly one object. Zero or several selected objects show a
      ' message instead.
      If selected.Count <> 1 Then
        MessageBox.Show(Me, "Select a single object to create a User Object from.", "User Object", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return
      End If
      GH_ComponentServer.NewUserObject(selected(0))
    End Sub
    Private Sub mnuExportQuick_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExportQuick.Click
      If Not Canvas.IsDocument Then Return
      ' The bitmap has the canvas's current pixel size, so the quick export holds just what is
      ' visible now.
      Dim image As New Bitmap(Canvas.Width, Canvas.Height)
      Canvas.DrawToBitmap(image, Canvas.ClientRectangle)
      ' The Using block disposes the dialog once it closes.
      Using dlg As New GH_QuickImageEditor With {.CanvasImage = image}
        dlg.ShowDialog(Me)
      End Using
    End Sub
    Private Sub mnuExportHiRes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExportHiRes.Click
      ' An empty document has nothing to render, so the dialog is not even shown.
      If Not Canvas.IsDocument OrElse Canvas.Document.ObjectCount = 0 Then Return
      Dim dlg As New GH_HiResExportForm
      If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
      ' Dialog settings are stored only after OK, so a cancelled dialog does not overwrite the
      ' remembered choices.
      dlg.StorePersistentSettings()
      ExportHiResImage(dlg.FilePath, dlg.ZoomFactor, dlg.CanvasColor)
    End Sub
    ''' <summary>
    ''' Renders the whole document at the given zoom and saves it; large images are cut into tiles
    ''' saved next to each other as "name (x,y).ext".
    ''' </summary>
    Public Function ExportHiResImage(ByVal filePath As String, ByVal zoom As Single, ByVal colour As Color) As List(Of String)
      Dim files As New List(Of String)
      If Not Canvas.IsDocument Then Return files
      ' The canvas renders the document into tiles of at most 5000 by 5000 pixels. Larger renders
      ' come back as several tiles, each with a grid coordinate.
      Dim tiles As List(Of Global.Grasshopper.GUI.Canvas.GH_Canvas.GH_ImageTile) = Canvas.GenerateHiResImage(Canvas.Document, zoom, colour, New Size(5000, 5000))
      ' With no document or no tiles, the returned list is empty and no file is written.
      If tiles Is Nothing OrElse tiles.Count = 0 Then Return files
      If tiles.Count = 1 Then
        ' A single tile goes straight to the requested path.
        tiles(0).image.Save(filePath)
        files.Add(filePath)
      Else
        For Each tile As Global.Grasshopper.GUI.Canvas.GH_Canvas.GH_ImageTile In tiles
          ' Several tiles are saved in the same folder as filePath, named after it with the tile
          ' coordinate added. For example, filePath "out/pic.png" with tile coordinate (1, 0)
          ' gives "out/pic (1x0).png".
          Dim name As String = IO.Path.Combine(IO.Path.GetDirectoryName(filePath), String.Format("{0} ({1}x{2}){3}", IO.Path.GetFileNameWithoutExtension(filePath), tile.coordinate.X, tile.coordinate.Y, IO.Path.GetExtension(filePath)))
          tile.image.Save(name)
          files.Add(name)
        Next
      End If
      ' The tile bitmaps are disposed after every file is written, so the images are not held in
      ' memory once exported.
      For Each tile As Global.Grasshopper.GUI.Canvas.GH_Canvas.GH_ImageTile In tiles
        tile.image.Dispose()
      Next
      ' The caller gets the paths in the order they were written.
      Return files
    End Function
    Private Sub mnuPreferences_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPreferences.Click
      ' One settings window is reused. A new one is made only if none exists yet or the user
      ' closed and so disposed the last one.
      If m_settingsGUI Is Nothing OrElse m_settingsGUI.IsDisposed Then m_settingsGUI = New GH_SettingsGUI
      ' An already visible window is brought to the front instead of being shown a second time.
      If m_settingsGUI.Visible Then
        m_settingsGUI.Activate()
      Else
        m_settingsGUI.Show(Me)
      End If
    End Sub

    ''' <summary>
    ''' Opens a folder in the file browser, creating it first if needed. Returns the folder.
    ''' </summary>
    Public Shared Function OpenFolder(ByVal folder As String) As String
      ' A null or empty folder returns Nothing and creates nothing.
      If String.IsNullOrEmpty(folder) Then Return Nothing
      ' CreateDirectory does nothing when the folder already exists, so it can be called every
      ' time.
      IO.Directory.CreateDirectory(folder)
      Try
        ' If the file browser cannot be opened, the path is written to the Rhino command line
        ' instead. The folder is returned either way.
        Folders.ShowFolderInExplorer(folder)
      Catch ex As Exception
        Rhino.RhinoApp.WriteLine("Folder: {0}", folder)
      End Try
      Return folder
    End Function
    Private Sub mnuSettingsFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSettingsFolder.Click
      OpenFolder(Folders.SettingsFolder)
    End Sub
    Private Sub mnuGHAFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGHAFolder.Click
      OpenFolder(Folders.DefaultAssemblyFolder)
    End Sub
    Private Sub mnuUserObjectFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUserObjectFolder.Click
      OpenFolder(Folders.DefaultUserObjectFolder)
    End Sub
    Private Sub mnuAutoSaveFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAutoSaveFolder.Click
      OpenFolder(Folders.AutoSaveFolder)
    End Sub
    Private Sub mnuDocumentFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDocumentFolder.Click
      ' The folder of the document file is shown. An unsaved document has no path, so nothing
      ' happens.
      If Canvas.IsDocument AndAlso Canvas.Document.IsFilePathDefined Then OpenFolder(IO.Path.GetDirectoryName(Canvas.Document.FilePath))
    End Sub
#End Region

#Region "Edit menu"
    Private Sub mnuEdit_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEdit.DropDownOpening
      Dim doc As GH_Document = Canvas.Document
      ' Undo and redo are enabled only when the document's undo server holds at least one record
      ' in that direction. With no document both are off.
      mnuUndo.Enabled = doc IsNot Nothing AndAlso doc.UndoServer.UndoCount > 0
      mnuRedo.Enabled = doc IsNot Nothing AndAlso doc.UndoServer.RedoCount > 0
      Dim hasSelection As Boolean = doc IsNot Nothing AndAlso doc.SelectedCount > 0
      ' These items act on the selection, so they are enabled only while at least one object is
      ' selected.
      For Each item As ToolStripItem In New ToolStripItem() {mnuCut, mnuCopy, mnuDelete, mnuGroupSelection, mnuClusterSelection, mnuArrange}
        item.Enabled = hasSelection
      Next
    End Sub
    Private Sub mnuUndo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUndo.Click
      If Not Canvas.IsDocument Then Return
      Canvas.Document.Undo()
      Canvas.Refresh()
    End Sub
    Private Sub mnuRedo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRedo.Click
      If Not Canvas.IsDocument Then Return
      Canvas.Document.Redo()
      Canvas.Refresh()
    End Sub
    Private Sub mnuUndoServer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUndoServer.Click
      ' One undo browser is reused, made again only after it has been disposed. It is bound to
      ' this editor's canvas when created.
      If m_undoBrowser Is Nothing OrElse m_undoBrowser.IsDisposed Then
        m_undoBrowser = New GH_UndoServerBrowser()
        m_undoBrowser.Canvas = Canvas
      End If
      If Not m_undoBrowser.Visible Then m_undoBrowser.Show(Me)
    End Sub
    Private Sub mnuCut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCut.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      ' The selection is removed only after the copy to the system clipboard succeeds. A failed
      ' copy can never lose objects.
      If Not New GH_DocumentIO(Canvas.Document).Copy(GH_ClipboardType.System, True) Then Return
      DeleteSelection()
      ' The next paste lands where the cut objects were.
      m_pasteoffset = New Size(-PasteStep.Width, -PasteStep.Height)
    End Sub
    Private Sub mnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopy.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      ' A fresh copy resets the offset. The first paste after it lands one PasteStep away from the
      ' originals.
      If New GH_DocumentIO(Canvas.Document).Copy(GH_ClipboardType.System, True) Then m_pasteoffset = Size.Empty
    End Sub
    Private Sub mnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPaste.Click
      ' Each plain paste moves one more step. After a copy the offset goes (0,0) → (10,10) →
      ' (20,20), so repeated pastes fan out. After a cut it goes (-10,-10) → (0,0), so the first
      ' paste lands in the original place.
      m_pasteoffset += PasteStep
      PasteFromClipboard(m_pasteoffset, False)
    End Sub
    Private Sub mnuPasteInPlace_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPasteInPlace.Click
      PasteFromClipboard(Size.Empty, False)
    End Sub
    Private Sub mnuPasteInCenter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPasteInCenter.Click
      PasteFromClipboard(Size.Empty, True)
    End Sub
    Private Shared ReadOnly Property PasteStep As Size
      Get
        ' The fixed shift in canvas units between successive plain pastes.
        Return New Size(10, 10)
      End Get
    End Property
    ''' <summary>
    ''' Pastes the clipboard objects into the document, moved by offset or centred on the view,
    ''' and leaves only them selected. Returns the pasted objects.
    ''' </summary>
    Public Function PasteFromClipboard(ByVal offset As Size, ByVal centre As Boolean) As List(Of IGH_DocumentObject)
      Dim io As New GH_DocumentIO
      ' Nothing is returned when the system clipboard holds no pasteable content. A document is
      ' created only after that, so a failed paste never opens a new document.
      If Not io.Paste(GH_ClipboardType.System) Then Return Nothing
      If Not Canvas.IsDocument Then ScriptAccess_NewDocument()
      Dim pasted As GH_Document = io.Document
      ' Without centring, every pasted object moves by the given offset. Size.Empty keeps them
      ' exactly where they were copied.
      Dim shift As New SizeF(offset.Width, offset.Height)
      If centre Then
        Dim box As RectangleF = pasted.BoundingBox(False)
        Dim view As RectangleF = Canvas.Viewport.VisibleRegion
        ' The shift moves the centre of the pasted objects' bounding box onto the centre of the
        ' visible region. For example, a view with X 0 and width 1000 has its centre at 500; a box
        ' with X 100 and width 200 has its centre at 200; the x shift is 300.
        shift = New SizeF(view.X + 0.5F * view.Width - (box.X + 0.5F * box.Width), view.Y + 0.5F * view.Height - (box.Y + 0.5F * box.Height))
      End If
      ' The object list is taken before the merge. The returned list and the undo record then hold
      ' just the pasted objects.
      Dim objects As New List(Of IGH_DocumentObject)(pasted.Objects)
      For Each obj As IGH_DocumentObject In objects
        obj.Attributes.Pivot = PointF.Add(obj.Attributes.Pivot, shift)
        ' Moving the pivot changes where each object is drawn, so its layout is expired to be
        ' rebuilt at the new place.
        obj.Attributes.ExpireLayout()
      Next
      ' Ids are changed before merging, so pasting the same clipboard content twice does not give
      ' two objects the same id.
      pasted.MutateAllIds()
      ' After the merge only the newly pasted objects are selected, ready to be dragged.
      SelectAll(Canvas.Document, False)
      SelectAll(pasted, True)
      Canvas.Document.MergeDocument(pasted)
      ' The add is recorded after the merge, so undoing the paste removes exactly these objects.
      Canvas.Document.UndoUtil.RecordAddObjectEvent("Paste", objects)
      Canvas.Document.NewSolution(False)
      Canvas.Refresh()
      Return objects
    End Function
    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDelete.Click
      DeleteSelection()
    End Sub
    Private Sub DeleteSelection()
      If Not Canvas.IsDocument Then Return
      Dim selected As List(Of IGH_DocumentObject) = Canvas.Document.SelectedObjects()
      ' Nothing is recorded or solved when the selection is empty.
      If selected.Count = 0 Then Return
      ' The removal is recorded before the objects are removed, so undo can put them back.
      Canvas.Document.UndoUtil.RecordRemoveObjectEvent("Delete", selected)
      Canvas.Document.RemoveObjects(selected, False)
      Canvas.Document.NewSolution(False)
      Canvas.Refresh()
    End Sub

    ''' <summary>
    ''' Sets the same selection flag on every object of doc. The canvas is not refreshed here;
    ''' callers do that.
    ''' </summary>
    Private Shared Sub SelectAll(ByVal doc As GH_Document, ByVal selected As Boolean)
      For Each obj As IGH_DocumentObject In doc.Objects
        obj.Attributes.Selected = selected
      Next
    End Sub
    Private Sub mnuSelectAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSelectAll.Click
      If Not Canvas.IsDocument Then Return
      SelectAll(Canvas.Document, True)
      Canvas.Refresh()
    End Sub
    Private Sub mnuDeselectAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDeselectAll.Click
      If Not Canvas.IsDocument Then Return
      SelectAll(Canvas.Document, False)
      Canvas.Refresh()
    End Sub
    Private Sub mnuInvertSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuInvertSelection.Click
      If Not Canvas.IsDocument Then Return
      For Each obj As IGH_DocumentObject In Canvas.Document.Objects
        ' Each object's flag is flipped, so selected ones become deselected and the others
        ' selected.
        obj.Attributes.Selected = Not obj.Attributes.Selected
      Next
      Canvas.Refresh()
    End Sub

    ''' <summary>
    ''' The objects wired to obj on its input side (upstream) and/or its output side (downstream).
    ''' </summary>
    Private Shared Function WiredObjects(ByVal obj As IGH_DocumentObject, ByVal upstream As Boolean, ByVal downstream As Boolean) As List(Of IGH_DocumentObject)
      Dim inputs As New List(Of IGH_Param)
      Dim outputs As New List(Of IGH_Param)
      ' A free parameter counts as both its own input and output. A component uses its input and
      ' output params. Any other object yields an empty list.
      If TypeOf obj Is IGH_Param Then
        inputs.Add(DirectCast(obj, IGH_Param))
        outputs.Add(DirectCast(obj, IGH_Param))
      ElseIf TypeOf obj Is IGH_Component Then
        inputs.AddRange(DirectCast(obj, IGH_Component).Params.Input)
        outputs.AddRange(DirectCast(obj, IGH_Component).Params.Output)
      End If
      Dim result As New List(Of IGH_DocumentObject)
      If upstream Then
        For Each param As IGH_Param In inputs
          For Each source As IGH_Param In param.Sources
            ' GetTopLevel maps a param that belongs to a component onto that component, so the
            ' whole component is returned, not the param. An object can appear more than once when
            ' several wires come from it.
            result.Add(source.Attributes.GetTopLevel.DocObject)
          Next
        Next
      End If
      If downstream Then
        For Each param As IGH_Param In outputs
          For Each recipient As IGH_Param In param.Recipients
            result.Add(recipient.Attributes.GetTopLevel.DocObject)
          Next
        Next
      End If
      Return result
    End Function
    ''' <summary>
    ''' Grows the selection by the objects wired to it, or (shift) moves it onto them.
    ''' </summary>
    Public Sub GrowSelection(ByVal upstream As Boolean, ByVal downstream As Boolean, ByVal keep As Boolean)
      If Not Canvas.IsDocument Then Return
      Dim selected As List(Of IGH_DocumentObject) = Canvas.Document.SelectedObjects()
      If selected.Count = 0 Then Return
      Dim wired As New List(Of IGH_DocumentObject)
      For Each obj As IGH_DocumentObject In selected
        ' The wired objects of every selected object are gathered before any flag changes. This
        ' way the new selection does not feed into the search.
        wired.AddRange(WiredObjects(obj, upstream, downstream))
      Next
      ' With keep False the old selection is cleared first and the wired objects selected after. A
      ' selected object that is also wired to another selected one stays selected.
      If Not keep Then
        For Each obj As IGH_DocumentObject In selected
          obj.Attributes.Selected = False
        Next
      End If
      For Each obj As IGH_DocumentObject In wired
        obj.Attributes.Selected = True
      Next
      Canvas.Refresh()
    End Sub
    Private Sub mnuGrowSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGrowSelection.Click
      GrowSelection(True, True, True)
    End Sub
    Private Sub mnuGrowUpstream_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGrowUpstream.Click
      GrowSelection(True, False, True)
    End Sub
    Private Sub mnuGrowDownstream_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGrowDownstream.Click
      GrowSelection(False, True, True)
    End Sub
    Private Sub mnuShiftUpstream_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShiftUpstream.Click
      GrowSelection(True, False, False)
    End Sub
    Private Sub mnuShiftDownstream_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShiftDownstream.Click
      GrowSelection(False, True, False)
    End Sub

    Private Sub mnuGroupSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGroupSelection.Click
      ' A group needs at least one selected object.
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Dim group As New GH_Group()
      group.CreateAttributes()
      For Each obj As IGH_DocumentObject In Canvas.Document.SelectedObjects()
        ' The group stores members by InstanceGuid, not by reference.
        group.AddObject(obj.InstanceGuid)
      Next
      Canvas.Document.AddObject(group, False, 0)
      ' The group is added to the document before its undo record is made.
      Canvas.Document.UndoUtil.RecordAddObjectEvent("Group", group)
      Canvas.Refresh()
    End Sub
    ''' <summary>
    ''' Replaces the selection by one cluster object that holds a copy of it. Each param inside
    ''' wired across the selection's edge gets a hook, and those wires run through the cluster.
    ''' </summary>
    Private Sub mnuClusterSelection_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuClusterSelection.Click
      If Not Canvas.IsDocument OrElse Canvas.Document.SelectedCount = 0 Then Return
      Dim doc As GH_Document = Canvas.Document
      Dim io As New GH_DocumentIO(doc)
      ' A copy of the selection goes to the local clipboard and straight back out, giving an inner
      ' document with the selected objects but not the rest of doc. Either step failing leaves the
      ' document unchanged.
      If Not io.Copy(GH_ClipboardType.Local, True) OrElse Not io.Paste(GH_ClipboardType.Local) Then Return
      Dim inner As GH_Document = io.Document
      ' Sources in the copy that point at params outside it are removed. The wires crossing the
      ' edge are rebuilt below through hooks and the cluster's own params.
      inner.DestroyProxySources()
      ' The outside params of each new hook: its sources (input hook) or recipients (output hook).
      Dim outside As New Dictionary(Of Guid, List(Of IGH_Param))
      ' The two connectivity diagrams are compared. SubNodes then gives the params of the copy
      ' that had wires to objects outside the selection.
      Dim edge As New GH_ConnectivityDisparity(doc.CreateConnectivityDiagram(), inner.CreateConnectivityDiagram())
      For Each id As Guid In edge.SubNodes
        Dim param As IGH_Param = inner.FindParameter(id)
        ' ExternalInputs gives the ids of outside params feeding this param. They are looked up in
        ' doc, the outer document, and kept under the new input hook's id.
        Dim sources As List(Of Guid) = edge.ExternalInputs(id)
        If sources.Count > 0 Then
          Dim hook As New GH_ClusterInputHook(param)
          inner.AddObject(hook, False, Integer.MaxValue)
          outside(hook.InstanceGuid) = sources.Select(Function(s) doc.FindParameter(s)).ToList()
        End If
        ' The same is done for the outside params that read from this param, under a new output
        ' hook. A param wired both ways gets both hooks.
        Dim recipients As List(Of Guid) = edge.ExternalOutputs(id)
        If recipients.Count > 0 Then
          Dim hook As New GH_ClusterOutputHook(param)
          inner.AddObject(hook, False, Integer.MaxValue)
          outside(hook.InstanceGuid) = recipients.Select(Function(r) doc.FindParameter(r)).ToList()
        End If
      Next
      ' Automatic hooks may be added here as well. They have no entry in outside and so get no
      ' outer wiring below.
      inner.CreateAutomaticClusterHooks()
      Dim box As RectangleF = doc.BoundingBox(True)
      Dim cluster As New GH_Cluster()
      cluster.SetInternalDocument(inner)
      ' BoundingBox(True) spans the selected objects, so the cluster is placed at the centre of
      ' the area it replaces.
      cluster.Attributes.Pivot = New PointF(box.X + 0.5F * box.Width, box.Y + 0.5F * box.Height)
      ' If the inner document reports no hooks, an empty array is used and the loop runs zero
      ' times.
      Dim hooks As IGH_Param() = If(inner.ClusterInputHooks(), {})
      For i As Integer = 0 To hooks.Length - 1
        ' The index i of a hook in ClusterInputHooks is used as the index of the cluster input
        ' that stands for it. The wire from each outside source is attached to that input.
        If Not outside.ContainsKey(hooks(i).InstanceGuid) Then Continue For
        For Each source As IGH_Param In outside(hooks(i).InstanceGuid)
          cluster.Params.Input(i).AddSource(source)
        Next
      Next
      hooks = If(inner.ClusterOutputHooks(), {})
      For i As Integer = 0 To hooks.Length - 1
        If Not outside.ContainsKey(hooks(i).InstanceGuid) Then Continue For
        For Each recipient As IGH_Param In outside(hooks(i).InstanceGuid)
          ' Each outside recipient is rewired from the inner param it used to read from, which is
          ' the output hook's first source, to the matching cluster output. This keeps the
          ' downstream wiring in place.
          recipient.ReplaceSource(hooks(i).Sources(0).InstanceGuid, cluster.Params.Output(i))
        Next
      Next
      ' The originals are deleted only after every wire has been moved to the cluster. This
      ' deletion is recorded for undo through DeleteSelection.
      DeleteSelection()
      doc.AddObject(cluster, False)
      doc.NewSolution(False)
      Canvas.Refresh()
    End Sub

    Private Sub mnuArrange_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuArrange.DropDownOpening
      ' Only ToolStripMenuItem entries are switched, so separators in this menu are left alone.
      Dim hasSelection As Boolean = Canvas.IsDocument AndAlso Canvas.Document.SelectedCount > 0
      For Each item As ToolStripItem In mnuArrange.DropDownItems
        If TypeOf item Is ToolStripMenuItem Then item.Enabled = hasSelection
      Next
    End Sub
    ''' <summary>
    ''' Moves the selected objects in the drawing order: 2 = to the front, 1 = one step forwards,
    ''' -1 = one step backwards, -2 = to the back. Later objects are drawn on top.
    ''' </summary>
    Public Sub ArrangeSelection(ByVal motion As Integer)
      If Not Canvas.IsDocument Then Return
      ' Order in this list is draw order; objects later in it are drawn on top. The moves below
      ' change the document's order through this IList.
      Dim list As IList(Of IGH_DocumentObject) = Canvas.Document.Objects
      Dim selected As List(Of IGH_DocumentObject) = Canvas.Document.SelectedObjects()
      If selected.Count = 0 Then Return
      Select Case motion
        Case 2
          ' Each selected object is moved to the end in turn, so the selected objects keep their
          ' order among themselves while rising above all others.
          For Each obj As IGH_DocumentObject In selected
            list.Remove(obj)
            list.Add(obj)
          Next
        Case -2
          ' Selected objects are inserted at the front from last to first, so the one first in the
          ' selected list ends up first in the document.
          For i As Integer = selected.Count - 1 To 0 Step -1
            list.Remove(selected(i))
            list.Insert(0, selected(i))
          Next
        Case 1
          ' The scan runs from the back. Every selected object whose next neighbour is unselected
          ' swaps one place forward. For example, [A,B,C] with A and B selected: i=1 swaps B and C
          ' into [A,C,B], then i=0 swaps A and C into [C,A,B].
          For i As Integer = list.Count - 2 To 0 Step -1
            If selected.Contains(list(i)) AndAlso Not selected.Contains(list(i + 1)) Then SwapObjects(list, i, i + 1)
          Next
        Case -1
          ' This mirrors the forwards case from the front. For example, [A,B,C] with B and C
          ' selected: i=1 gives [B,A,C], then i=2 gives [B,C,A].
          For i As Integer = 1 To list.Count - 1
            If selected.Contains(list(i)) AndAlso Not selected.Contains(list(i - 1)) Then SwapObjects(list, i, i - 1)
          Next
      End Select
      ' After any reorder the object table is dropped and the document is marked modified. Any
      ' other motion value moves nothing but still reaches these calls.
      Canvas.Document.DestroyObjectTable()
      Canvas.Document.Modified()
      Canvas.Refresh()
    End Sub
    ''' <summary>
    ''' Swaps the items at indices a and b through the indexer, without removing either.
    ''' </summary>
    Private Shared Sub SwapObjects(ByVal list As IList(Of IGH_DocumentObject), ByVal a As Integer, ByVal b As Integer)
      Dim temp As IGH_DocumentObject = list(a)
      list(a) = list(b)
      list(b) = temp
    End Sub
    Private Sub mnuBringToFront_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBringToFront.Click
      ArrangeSelection(2)
    End Sub
    Private Sub mnuMoveForwards_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMoveForwards.Click
      ArrangeSelection(1)
    End Sub
    Private Sub mnuMoveBackwards_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMoveBackwards.Click
      ArrangeSelection(-1)
    End Sub
    Private Sub mnuPutToBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPutToBack.Click
      ArrangeSelection(-2)
    End Sub

    ''' <summary>
    ''' Selects the objects whose name or nickname contains the text, and zooms to them. Returns
    ''' how many were found.
    ''' </summary>
    Public Function FindObjects(ByVal text As String) As Integer
      ' A null, empty or whitespace-only search returns 0 and leaves the selection as it was.
      If Not Canvas.IsDocument OrElse String.IsNullOrWhiteSpace(text) Then Return 0
      Dim count As Integer = 0
      For Each obj As IGH_DocumentObject In Canvas.Document.Objects
        ' The match is a case-insensitive substring test on either Name or NickName. For example,
        ' "add" matches an object named "Addition".
        Dim hit As Boolean = obj.Name.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 OrElse obj.NickName.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0
        ' Every object's selection is overwritten, so objects that do not match are deselected.
        obj.Attributes.Selected = hit
        If hit Then count += 1
      Next
      ' Zooming goes through the Zoom Selected menu item, which fits the view to the new
      ' selection.
      If count > 0 Then mnuZoomSelected.PerformClick()
      Canvas.Refresh()
      Return count
    End Function
    Private Sub mnuFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFind.Click
      Dim text As String = Microsoft.VisualBasic.Interaction.InputBox("Find objects by name:", "Find")
      ' InputBox returns an empty string on cancel, so cancelling shows no warning. Text that
      ' matches nothing, including whitespace only, does show one.
      If FindObjects(text) = 0 AndAlso Not String.IsNullOrEmpty(text) Then SetStatusBarEvent(New GH_RuntimeMessage(String.Format("No objects match '{0}'", text), GH_RuntimeMessageLevel.Warning, "Find"))
    End Sub
    ''' <summary>
    ''' Places the best match for the search text in the middle of the view. Returns the new object.
    ''' </summary>
    Public Function CreateObject(ByVal text As String) As IGH_DocumentObject
      If String.IsNullOrWhiteSpace(text) OrElse Instances.ComponentServer Is Nothing Then Return Nothing
      Dim results As IGH_ObjectProxy() = Nothing
      Dim weights As Double() = Nothing
      ' The search text is split on spaces into terms and one result is asked for. Zero results
      ' return Nothing before any document is created.
      If Instances.ComponentServer.FindObjects(text.Split(" "c), 1, results, weights) = 0 Then Return Nothing
      If Not Canvas.IsDocument Then ScriptAccess_NewDocument()
      Dim view As RectangleF = Canvas.Viewport.VisibleRegion
      Dim obj As IGH_DocumentObject = results(0).CreateInstance()
      ' The instance is placed at the centre of the visible region. Nothing is returned if the
      ' canvas refuses to add it.
      If Not Canvas.InstantiateNewObject(obj, New PointF(view.X + 0.5F * view.Width, view.Y + 0.5F * view.Height), True) Then Return Nothing
      Return obj
    End Function
    Private Sub mnuCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCreate.Click
      CreateObject(Microsoft.VisualBasic.Interaction.InputBox("Component name:", "Create"))
    End Sub
#End Region

#Region "View and Display menus"
    Private Sub mnuView_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuView.DropDownOpening
      ' Check marks are read from the current settings and panel state every time the menu opens,
      ' so changes made elsewhere show up.
      mnuRemoteControlPanel.Checked = Rhino.UI.Panels.IsPanelVisible(GetType(RemotePanel.RemoteControlPanel).GUID)
      mnuRibbonTabIcons.Checked = CentralSettings.RibbonDrawTabIcons
      mnuShowCanvasToolbar.Checked = CentralSettings.CanvasToolbar
      mnuCategoryPanels.Checked = CentralSettings.RibbonVisible
      mnuDrawSeparators.Checked = CentralSettings.RibbonSeparators
      mnuDrawAllComponents.Checked = CentralSettings.RibbonShowObscure
      mnuShowTooltip.Checked = CentralSettings.TooltipVisible
      mnuStoreCurrentView.Enabled = Canvas.IsDocument
    End Sub
    Private Sub mnuResetCanvas_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuResetCanvas.Click
      ' Any interaction in progress is dropped and the canvas re-enabled. This lets the user
      ' recover when the canvas is stuck in a half-finished interaction.
      Canvas.ActiveInteraction = Nothing
      Canvas.Enabled = True
      Canvas.Refresh()
    End Sub
    Private Sub mnuRemoteControlPanel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemoteControlPanel.Click
      Dim id As Guid = GetType(RemotePanel.RemoteControlPanel).GUID
      ' The item toggles the remote control panel. It opens when hidden and closes when visible.
      If Rhino.UI.Panels.IsPanelVisible(id) Then
        Rhino.UI.Panels.ClosePanel(id)
      Else
        Rhino.UI.Panels.OpenPanel(id)
      End If
    End Sub
    Private Sub mnuRibbonTabIcons_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRibbonTabIcons.Click
      CentralSettings.RibbonDrawTabIcons = Not CentralSettings.RibbonDrawTabIcons
    End Sub
    Private Sub mnuShowCanvasToolbar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShowCanvasToolbar.Click
      CentralSettings.CanvasToolbar = Not CentralSettings.CanvasToolbar
      ' Each toggle writes the setting first, then sets the control's visibility from it, so the
      ' two cannot differ.
      CanvasToolbar.Visible = CentralSettings.CanvasToolbar
    End Sub
    Private Sub mnuCategoryPanels_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCategoryPanels.Click
      CentralSettings.RibbonVisible = Not CentralSettings.RibbonVisible
      Ribbon.Visible = CentralSettings.RibbonVisible
      ' The splitter beside the ribbon is hidden and shown along with it.
      CanvasSplitter.Visible = CentralSettings.RibbonVisible
    End Sub
    Private Sub mnuDrawSeparators_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDrawSeparators.Click
      CentralSettings.RibbonSeparators = Not CentralSettings.RibbonSeparators
    End Sub
    Private Sub mnuDrawAllComponents_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDrawAllComponents.Click
      CentralSettings.RibbonShowObscure = Not CentralSettings.RibbonShowObscure
    End Sub
    Private Sub mnuShowTooltip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShowTooltip.Click
      CentralSettings.TooltipVisible = Not CentralSettings.TooltipVisible
    End Sub
    Private Sub mnuDataViewer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDataViewer.Click
      ' The viewer opened from the menu loads the parameter picked on the canvas.
      Dim viewer As New GH_ParamViewerForm With {.AutoUpdateOnPick = True}
      ' A new viewer is made on every click and bound to this canvas, so several can be open at
      ' once.
      viewer.Canvas = Canvas
      viewer.Show(Me)
    End Sub
    Private Sub mnuStoreCurrentView_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStoreCurrentView.Click
      If Not Canvas.IsDocument Then Return
      ' The default name numbers views after those already stored. For example, two stored views
      ' give "View 3". The view keeps the current centre point and zoom.
      Dim view As New Global.Grasshopper.GUI.Canvas.GH_NamedView("View " & (Canvas.Document.Properties.ViewList.Count + 1), Canvas.Viewport.MidPoint, Canvas.Viewport.Zoom, Global.Grasshopper.GUI.Canvas.GH_NamedViewType.center)
      Dim dlg As New Global.Grasshopper.GUI.Canvas.GH_NamedViewEditor
      dlg.LoadNamedView(view)
      ' The view is added to the document only when the editor dialog returns OK.
      If dlg.ShowDialog(Me) = DialogResult.OK Then Canvas.Document.Properties.ViewList.Add(view)
    End Sub
    ''' <summary>
    ''' Redraws the canvas a number of times and reports the frames per second.
    ''' </summary>
    Public Function MeasureCanvasFrameRate(ByVal frames As Integer) As Double
      Dim watch As Stopwatch = Stopwatch.StartNew()
      ' Each Refresh redraws the canvas at once, so the loop times frames full redraws.
      For i As Integer = 1 To frames
        Canvas.Refresh()
      Next
      watch.Stop()
      ' The elapsed time is floored at 0.001 seconds to avoid dividing by zero. For example, 50
      ' frames in 2 seconds gives 25. Zero frames give 0.
      Return frames / Math.Max(0.001, watch.Elapsed.TotalSeconds)
    End Function
    Private Sub mnuCanvasFps_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCanvasFps.Click
      Dim fps As Double = MeasureCanvasFrameRate(50)
      SetStatusBarEvent(New GH_RuntimeMessage(String.Format("Canvas redraw speed: {0:0.0} frames/second", fps), GH_RuntimeMessageLevel.Remark, "Canvas"))
    End Sub

    ''' <summary>
    ''' Moves the view smoothly to show region (canvas coordinates), at most at 100%.
    ''' </summary>
    Private Sub ZoomToRegion(ByVal region As RectangleF)
      ' An empty region, such as an empty document or no selection, leaves the view where it is.
      If region.IsEmpty Then Return
      ' A 10-unit margin is added around the region and the screen port shrunk by 10, so content
      ' does not touch the window edge.
      region.Inflate(10, 10)
      Dim screen As RectangleF = Canvas.Viewport.ScreenPort
      screen.Inflate(-10, -10)
      ' The zoom that fits both width and height is used, capped at 1. For example, a 1000 by 500
      ' region on an 800 by 600 port gives min(0.8, 1.2) = 0.8, while a small region would give 1
      ' instead of enlarging.
      Dim zoom As Single = Math.Min(1.0F, Math.Min(screen.Width / region.Width, screen.Height / region.Height))
      ' A named view centred on the region carries the target centre and zoom. SetToViewport then
      ' moves the canvas there in an animated step.
      Dim view As New Global.Grasshopper.GUI.Canvas.GH_NamedView(String.Empty, New PointF(region.X + 0.5F * region.Width, region.Y + 0.5F * region.Height), zoom, Global.Grasshopper.GUI.Canvas.GH_NamedViewType.center)
      view.SetToViewport(Canvas, 300)
    End Sub
    Private Sub mnuZoomExtents_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuZoomExtents.Click
      If Canvas.IsDocument Then ZoomToRegion(Canvas.Document.BoundingBox(False))
    End Sub
    Private Sub mnuZoomSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuZoomSelected.Click
      If Canvas.IsDocument AndAlso Canvas.Document.SelectedCount > 0 Then ZoomToRegion(Canvas.Document.BoundingBox(True))
    End Sub
    ''' <summary>
    ''' Keeps the zoom and moves the view onto a corner of the document: x and y are -1 (left, top)
    ''' or 1 (right, bottom).
    ''' </summary>
    Private Sub FocusCorner(ByVal x As Integer, ByVal y As Integer)
      If Not Canvas.IsDocument Then Return
      Dim region As RectangleF = Canvas.Document.BoundingBox(False)
      Dim visible As RectangleF = Canvas.Viewport.VisibleRegion
      ' The view centre is placed 45% of the visible width or height inside the chosen corner, so
      ' the document corner sits 5% inside the view edge. For example, with a visible width of
      ' 1000 and x = -1, the centre is at region.Left + 450, putting the left edge 50 units inside
      ' the view.
      Dim pt As New PointF(If(x < 0, region.Left + 0.45F * visible.Width, region.Right - 0.45F * visible.Width), If(y < 0, region.Top + 0.45F * visible.Height, region.Bottom - 0.45F * visible.Height))
      Dim view As New Global.Grasshopper.GUI.Canvas.GH_NamedView(String.Empty, pt, Canvas.Viewport.Zoom, Global.Grasshopper.GUI.Canvas.GH_NamedViewType.center)
      view.SetToViewport(Canvas, 300)
    End Sub
    Private Sub mnuFocusUpperLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFocusUpperLeft.Click
      FocusCorner(-1, -1)
    End Sub
    Private Sub mnuFocusUpperRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFocusUpperRight.Click
      FocusCorner(1, -1)
    End Sub
    Private Sub mnuFocusLowerLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFocusLowerLeft.Click
      FocusCorner(-1, 1)
    End Sub
    Private Sub mnuFocusLowerRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFocusLowerRight.Click
      FocusCorner(1, 1)
    End Sub
    ''' <summary>
    ''' Zooms the active host viewport onto the preview geometry of the selected objects.
    ''' </summary>
    Private Sub mnuRhinoZoomSelected_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRhinoZoomSelected.Click
      If Not Canvas.IsDocument Then Return
      Dim box As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
      For Each obj As IGH_DocumentObject In Canvas.Document.SelectedObjects()
        Dim preview As IGH_PreviewObject = TryCast(obj, IGH_PreviewObject)
        ' Only visible preview objects add to the box. Objects that do not preview, or whose
        ' preview is hidden, are skipped.
        If preview IsNot Nothing AndAlso Not preview.Hidden Then box.Union(preview.ClippingBox)
      Next
      Dim rhinoDoc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
      ' An invalid box means nothing contributed geometry. It returns, as does having no active
      ' Rhino document or view.
      If Not box.IsValid OrElse rhinoDoc Is Nothing OrElse rhinoDoc.Views.ActiveView Is Nothing Then Return
      rhinoDoc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(box)
      rhinoDoc.Views.Redraw()
    End Sub

    Private Sub mnuDisplay_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDisplay.DropDownOpening
      ' Check marks are refreshed from CentralSettings on each opening.
      mnuDrawIcons.Checked = CentralSettings.CanvasObjectIcons
      mnuDrawFancyWires.Checked = CentralSettings.CanvasFancyWires
      mnuFullNames.Checked = CentralSettings.CanvasFullNames
      mnuDrawMeshEdges.Checked = CentralSettings.PreviewMeshEdges
    End Sub
    Private Sub mnuDrawIcons_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDrawIcons.Click
      CentralSettings.CanvasObjectIcons = Not CentralSettings.CanvasObjectIcons
      ' Icons and full names change the size of each object's box, so every layout is expired
      ' before redrawing.
      ExpireLayouts()
    End Sub
    Private Sub mnuFullNames_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFullNames.Click
      CentralSettings.CanvasFullNames = Not CentralSettings.CanvasFullNames
      ExpireLayouts()
    End Sub
    Private Sub ExpireLayouts()
      If Canvas.IsDocument Then
        For Each obj As IGH_DocumentObject In Canvas.Document.Objects
          obj.Attributes.ExpireLayout()
        Next
      End If
      Canvas.Refresh()
    End Sub
    Private Sub mnuDrawFancyWires_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDrawFancyWires.Click
      CentralSettings.CanvasFancyWires = Not CentralSettings.CanvasFancyWires
      ' Wire style affects only drawing, so a repaint is enough without expiring layouts.
      Canvas.Refresh()
    End Sub
    Private Sub mnuDrawMeshEdges_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDrawMeshEdges.Click
      CentralSettings.PreviewMeshEdges = Not CentralSettings.PreviewMeshEdges
      ' Mesh edges belong to the Rhino viewport previews, not the canvas, so all views are
      ' redrawn.
      Instances.RedrawAll()
    End Sub
    Private Sub mnuPreviewPointFlavour_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPreviewPointFlavour.DropDownOpening
      ' Exactly one of the three items is checked when the setting matches one of these styles.
      ' Any other style leaves all three unchecked.
      mnuPointStyleSimple.Checked = CentralSettings.PreviewPointStyle = Rhino.Display.PointStyle.Simple
      mnuPointStyleCircle.Checked = CentralSettings.PreviewPointStyle = Rhino.Display.PointStyle.ControlPoint
      mnuPointStyleX.Checked = CentralSettings.PreviewPointStyle = Rhino.Display.PointStyle.X
    End Sub
    Private Sub mnuPointStyleSimple_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPointStyleSimple.Click
      CentralSettings.PreviewPointStyle = Rhino.Display.PointStyle.Simple
    End Sub
    Private Sub mnuPointStyleCircle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPointStyleCircle.Click
      CentralSettings.PreviewPointStyle = Rhino.Display.PointStyle.ControlPoint
    End Sub
    Private Sub mnuPointStyleX_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPointStyleX.Click
      CentralSettings.PreviewPointStyle = Rhino.Display.PointStyle.X
    End Sub
    Private Sub mnuWidgets_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWidgets.DropDownOpening
      ' The list is rebuilt on each opening from the canvas's current widgets. Each item is
      ' checked by its widget's visibility.
      mnuWidgets.DropDownItems.Clear()
      For Each widget As Widgets.IGH_Widget In Canvas.Widgets
        Dim item As New ToolStripMenuItem(widget.Name) With {.Tag = widget, .Checked = widget.Visible}
        AddHandler item.Click, AddressOf WidgetItemClicked
        mnuWidgets.DropDownItems.Add(item)
      Next
    End Sub
    Private Sub WidgetItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The widget travels in Tag, so one handler serves every item.
      Dim widget As Widgets.IGH_Widget = DirectCast(DirectCast(sender, ToolStripItem).Tag, Widgets.IGH_Widget)
      widget.Visible = Not widget.Visible
      Canvas.Refresh()
    End Sub
#End Region

#Region "Solution menu"
    Private Sub mnuSolution_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSolution.DropDownOpening
      Dim isDoc As Boolean = Canvas.IsDocument
      ' These commands need a document, so they are disabled when there is none.
      For Each item As ToolStripItem In New ToolStripItem() {mnuRecompute, mnuUpgradeComponents, mnuSaveState, mnuBakeSelected}
        item.Enabled = isDoc
      Next
      ' The item is checked while solutions are globally disabled.
      mnuDisableSolver.Checked = Not GH_Document.EnableSolutions
      ' One item per saved state (tagged by its index) in the restore and delete menus.
      mnuRestoreState.DropDownItems.Clear()
      mnuDeleteState.DropDownItems.Clear()
      If isDoc Then
        For i As Integer = 0 To Canvas.Document.StateServer.Count - 1
          ' The index is stored in Tag so the restore and delete handlers can find the state.
          mnuRestoreState.DropDownItems.Add(New ToolStripMenuItem(Canvas.Document.StateServer(i).Name, Nothing, AddressOf RestoreStateItemClicked) With {.Tag = i})
          mnuDeleteState.DropDownItems.Add(New ToolStripMenuItem(Canvas.Document.StateServer(i).Name, Nothing, AddressOf DeleteStateItemClicked) With {.Tag = i})
        Next
      End If
      ' The restore and delete menus are enabled only when at least one state exists. With no
      ' document both stay empty and disabled.
      mnuRestoreState.Enabled = mnuRestoreState.DropDownItems.Count > 0
      mnuDeleteState.Enabled = mnuDeleteState.DropDownItems.Count > 0
    End Sub
    Private Sub mnuRecompute_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRecompute.Click
      ' True is passed here, unlike the False used after edits elsewhere in this editor.
      If Canvas.IsDocument Then Canvas.Document.NewSolution(True)
    End Sub
    Private Sub mnuDisableSolver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDisableSolver.Click
      GH_Document.EnableSolutions = Not GH_Document.EnableSolutions
      ' Switching solutions back on starts a solution at once, so the document catches up with
      ' changes made while disabled. Switching off computes nothing. Either way the toolbar is
      ' updated to show the new state.
      If GH_Document.EnableSolutions AndAlso Canvas.IsDocument Then Canvas.Document.NewSolution(False)
      FixCanvasToolbarState()
    End Sub
    ''' <summary>
    ''' Re-enables the exception messages the user chose to ignore.
    ''' </summary>
    Private Sub mnuClearIgnoreList_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuClearIgnoreList.Click
      ' Deleting the stored list clears every ignored entry at once.
      Instances.Settings.DeleteValue("IgnoredExceptions")
    End Sub
    Private Sub mnuSaveState_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSaveState.Click
      If Not Canvas.IsDocument Then Return
      ' The state server asks for the name and the objects itself.
      Canvas.Document.StateServer.NewStateFromDocument()
    End Sub
    ''' <summary>
    ''' Replaces every object that has a newer version by that version. Returns how many were
    ''' replaced.
    ''' </summary>
    Public Function UpgradeComponents() As Integer
      ' With no document or no component server there is nothing to upgrade, so 0 is returned.
      If Not Canvas.IsDocument OrElse Instances.ComponentServer Is Nothing Then Return 0
      Dim doc As GH_Document = Canvas.Document
      Dim count As Integer = 0
      ' The object list is copied first, because upgrading replaces objects in doc while the loop
      ' still runs.
      For Each obj As IGH_DocumentObject In New List(Of IGH_DocumentObject)(doc.Objects)
        ' Objects with no upgrader registered for their ComponentGuid are skipped.
        Dim upgrader As IGH_UpgradeObject = Instances.ComponentServer.FindUpgrader(obj.ComponentGuid)
        If upgrader Is Nothing Then Continue For
        ' Only upgrades that return a new object are counted.
        If upgrader.Upgrade(obj, doc) IsNot Nothing Then count += 1
      Next
      ' A solution runs only when something was upgraded. The canvas is refreshed either way.
      If count > 0 Then doc.NewSolution(False)
      Canvas.Refresh()
      Return count
    End Function
    Private Sub mnuUpgradeComponents_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUpgradeComponents.Click
      Dim count As Integer = UpgradeComponents()
      ' The count is always reported, including "0 components upgraded".
      SetStatusBarEvent(New GH_RuntimeMessage(String.Format("{0} components upgraded", count), GH_RuntimeMessageLevel.Remark, "Upgrade"))
    End Sub
#End Region
  End Class


End Namespace
