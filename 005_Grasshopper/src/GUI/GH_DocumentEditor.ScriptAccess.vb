' Adds script-callable document commands to the editor form (new, open, save, save as, close,
' close all), plus toolbar state syncing and two small helper controls. Every command works on the
' canvas's current document through the shared document server. Opening a file first looks for an
' autosave recovery file and lets the user discard it, open it or save a copy before the file
' itself loads; tutorial files skip this check and are loaded without a file path. Save As stores
' the new path and then reuses Save, and the tutorial panel sends its clicks back into the open
' command.
Imports Grasshopper.Kernel.Special

Imports Rhino.Input
Imports Rhino.Input.Custom

Imports System
Imports System.ComponentModel
Imports System.IO
Imports GH_IO.Serialization
Imports Microsoft.VisualBasic.FileIO

Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.SmartTags
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.GUI
Partial Public Class GH_DocumentEditor
  Inherits System.Windows.Forms.Form

#Region "Toolbar declaration"

#End Region

  Public Delegate Sub AggregateShortcutMenuItemsEventHandler(ByVal sender As Object, ByVal e As GH_MenuShortcutEventArgs)
  Public Delegate Sub EditorFoldStateChangedEventHandler(ByVal sender As GH_DocumentEditor, ByVal e As EventArgs)

#Region "Edit menu"

  ''' <summary>
  ''' A clickable tile for one tutorial file, with its thumbnail above and its file name below;
  ''' clicking the thumbnail closes the hosting form and opens the file in the main editor.
  ''' </summary>
  Private Class TutorialPanel
    Inherits Panel

    Private _FilePath As String
    Private _Thumbnail As Bitmap

    Public Sub New(ByVal file As String)
      MyBase.New()

      _FilePath = file
      _Thumbnail = GH_DocumentIO.GetDocumentThumbnail(file)

      ' A file without a readable thumbnail stops construction, and the exception passes to
      ' whoever creates the panel.
      If _Thumbnail Is Nothing Then Throw New IO.FileLoadException("Tutorial file thumbnail could not be loaded.")

      ' The thumbnail area is three quarters of the UI-scaled canvas thumbnail size; assigning the
      ' Double product to an Integer rounds it.
      Dim tw As Integer = 0.75 * (Global_Proc.UiAdjust(GH_Canvas.ThumbnailWidth))
      Dim th As Integer = 0.75 * (Global_Proc.UiAdjust(GH_Canvas.ThumbnailHeight))
      Dim th_txt As Integer = Global_Proc.UiAdjust(24)

      Me.Width = tw
      ' The total height leaves room for the label row plus a scaled 8-unit margin.
      Me.Height = th + th_txt + Global_Proc.UiAdjust(8)

      Dim thumbnailPanel As New Panel
      thumbnailPanel.Dock = DockStyle.Top
      thumbnailPanel.Height = th
      thumbnailPanel.BackgroundImage = Thumbnail
      thumbnailPanel.BackgroundImageLayout = ImageLayout.Zoom
      thumbnailPanel.Cursor = Cursors.Hand

      Dim lbl As New Label
      lbl.Height = th_txt
      lbl.Dock = DockStyle.Top
      lbl.Text = IO.Path.GetFileNameWithoutExtension(file)
      lbl.TextAlign = ContentAlignment.TopCenter

      ' Both children dock to the top, and the one added last docks first, so the thumbnail sits
      ' above the label.
      Me.Controls.Add(lbl)
      Me.Controls.Add(thumbnailPanel)

      AddHandler thumbnailPanel.Click, AddressOf PanelClick
    End Sub

    Public ReadOnly Property FilePath As String
      Get
        Return _FilePath
      End Get
    End Property
    Public ReadOnly Property Thumbnail As Bitmap
      Get
        Return _Thumbnail
      End Get
    End Property

    Private Sub PanelClick(ByVal sender As Object, ByVal e As EventArgs)
      ' The containing form is closed before the open starts, so the chooser is gone when the
      ' document loads.
      Dim frm As Form = Me.FindForm
      If (frm IsNot Nothing) Then frm.Close()
      Dim doc_ed As GH_DocumentEditor = Instances.DocumentEditor
      If (doc_ed IsNot Nothing) Then doc_ed.ScriptAccess_OpenDocument(Me.FilePath)
    End Sub
  End Class


#End Region

  ''' <summary>
  ''' Rebuilds the enabled and checked state of the canvas toolbar from the current document; with
  ''' no document, each document-dependent button is disabled and unchecked, and the mesh button
  ''' shows the "none" image.
  ''' </summary>
  Public Sub FixCanvasToolbarState()
    Dim document = Me.Canvas.Document
    Dim has_doc = (document IsNot Nothing)

    ' Open and sketch depend only on whether canvas modifiers are enabled, not on having a
    ' document.
    OpenButton.Enabled = Me.Canvas.ModifiersEnabled
    SaveButton.Enabled = has_doc
    ZoomExtentsButton.Enabled = has_doc
    NamedViewsButton.Enabled = has_doc
    PreviewSettingsButton.Enabled = has_doc AndAlso Me.Canvas.ModifiersEnabled

    btnZoomLowerLeft.Enabled = has_doc
    btnZoomUpperLeft.Enabled = has_doc
    btnZoomLowerRight.Enabled = has_doc
    btnZoomUpperRight.Enabled = has_doc

    SketchButton.Enabled = Me.Canvas.ModifiersEnabled

    PreviewBoundaryButton.Enabled = has_doc
    SelectedPreviewButton.Enabled = has_doc
    PreviewOffButton.Enabled = has_doc
    WireframeButton.Enabled = has_doc
    ShadedButton.Enabled = has_doc

    If has_doc Then
      SelectedPreviewButton.Checked = (document.PreviewFilter = GH_PreviewFilter.Selected)
      PreviewOffButton.Checked = (document.PreviewMode = GH_PreviewMode.Disabled)
      WireframeButton.Checked = (document.PreviewMode = GH_PreviewMode.Wireframe)
      ShadedButton.Checked = (document.PreviewMode = GH_PreviewMode.Shaded)
    Else
      SelectedPreviewButton.Checked = False
      PreviewOffButton.Checked = False
      WireframeButton.Checked = False
      ShadedButton.Checked = False
    End If

    PreviewMeshButton.Enabled = has_doc

    If (has_doc) Then
      ' A mesh type not listed here leaves the previous image in place.
      Select Case Me.Canvas.Document.PreviewMeshType
        Case GH_PreviewMesh.None
          PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshNone_24x24
        Case GH_PreviewMesh.LowQuality
          PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCoarse_24x24
        Case GH_PreviewMesh.HighQuality
          PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshSmooth_24x24
        Case GH_PreviewMesh.Document
          PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshDocument_24x24
        Case GH_PreviewMesh.Custom
          PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCustom_24x24
      End Select
    Else
      PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshNone_24x24
    End If
  End Sub


#Region "Script Access Functions"

  ''' <summary>
  ''' Check if active document is valid.
  ''' </summary>
  Public Function ScriptAccess_IsDocument() As Boolean
    Return Me.Canvas.IsDocument
  End Function

  ''' <summary>
  ''' Check whether active document is modified.
  ''' </summary>
  Public Function ScriptAccess_IsDocumentModified() As Boolean
    ' Having no document counts as unmodified.
    If (Me.Canvas.IsDocument = False) Then Return False

    Return Me.Canvas.Document.IsModified
  End Function

  ''' <summary>
  ''' Invokes the New Document command.
  ''' </summary>
  Public Function ScriptAccess_NewDocument() As Boolean
    ' Replaces the canvas document with a new one from the server and always reports success.
    Me.Canvas.Document = Instances.DocumentServer.AddNewDocument
    Return True
  End Function

  ''' <summary>
  ''' Invokes the Open Document command.
  ''' </summary>
  Public Function ScriptAccess_OpenDocument() As Boolean
    Dim gs = New GetString
    gs.SetCommandPrompt("Grasshopper file")
    gs.AddOption("Browse")

    Dim path As String = Nothing
    ' Browse opens a file dialog, typed text is taken as the path, and cancelling or any other
    ' result aborts.
    Select Case gs.GetLiteralString()
      Case GetResult.Option
        Dim gio = New GH_DocumentIO
        path = gio.OpenDocumentDialog(Nothing, "Open…")

      Case GetResult.String
        path = gs.StringResult()

      Case Else
        Return False

    End Select

    ' The path is Nothing after a cancelled dialog; File.Exists returns False for it, so the
    ' message is printed and the method returns False.
    Try
      If Not File.Exists(path) Then
        Rhino.RhinoApp.WriteLine("{0} is not a valid file path.", path)
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try

    Return Me.ScriptAccess_OpenDocument(path)
  End Function

  ''' <summary>
  ''' Invokes the Open Document command with the given file.
  ''' </summary>
  Public Function ScriptAccess_OpenDocument(ByVal filename As String) As Boolean
    If String.IsNullOrEmpty(filename) Then Return False
    If Not File.Exists(filename) Then Return False

    ' Tutorial files are recognised by a case-insensitive path prefix, and they skip autosave
    ' recovery.
    Dim isTutorial = filename.StartsWith(Folders.TutorialFolder, StringComparison.OrdinalIgnoreCase)

    Try
      ' Called with False before the recovery check and with True before the normal load,
      ' bracketing the recovery prompts.
      Plugin.Commands.ShowGrasshopperEditor(False, False)

      ' Recovery is only considered for a file that is not already open in the document server.
      If Instances.DocumentServer.IndexOf(filename) < 0 AndAlso Not isTutorial Then
        ' The autosave name comes from the file name and is looked up inside the autosave folder.
        Dim autosaveFile = GH_Document.AutoSaveFileName(filename)
        autosaveFile = String.Format("{0}{1}", Folders.AutoSaveFolder, autosaveFile)

        If File.Exists(autosaveFile) Then
          Dim lastChanceForm = New GH_AutoSaveLastChanceForm()
          GH_WindowsFormUtil.CenterFormOnEditor(lastChanceForm, True)
          If lastChanceForm.ShowDialog(Me) = DialogResult.OK Then

            Select Case lastChanceForm.RecoveryAction
              Case GH_FileRecoveryAction.None, GH_FileRecoveryAction.DeleteRecoveryFile
                ' Renames the autosave to the original base name with the autosave's extension, in
                ' the autosave folder, and then sends that renamed file to the recycle bin.
                Dim originalFileName = String.Format("{0}\{1}{2}", Path.GetDirectoryName(autosaveFile), Path.GetFileNameWithoutExtension(filename), Path.GetExtension(autosaveFile))

                'the user may not want to keep the recovery file - delete it
                FileSystem.RenameFile(autosaveFile, Path.GetFileName(originalFileName))
                FileSystem.DeleteFile(originalFileName, UIOption.OnlyErrorDialogs, RecycleOption.SendToRecycleBin)

              Case GH_FileRecoveryAction.OpenRecoveryFile
                Dim io = New GH_DocumentIO
                Call io.Open(autosaveFile)
                If (io.Document IsNot Nothing) Then

                  ' The recovered document takes the original path, so later saves go to the
                  ' original file; it is marked modified and re-solved, and returning here skips
                  ' the normal load.
                  Instances.MruServer.AppendRecentFileRecord(DateTime.Now, filename)
                  io.Document.FilePath = filename

                  Instances.DocumentServer.AddDocument(io.Document)
                  Me.Canvas.Document = io.Document

                  io.Document.Modified()
                  io.Document.NewSolution(True)

                  Me.Canvas.Select()

                  Return True
                End If

              Case GH_FileRecoveryAction.SaveRecoveryFile
                ' the user wants to save the recovery file. 
                Dim io = New GH_DocumentIO

                'open the recovery file and save it to the previous location
                If io.Open(autosaveFile) Then
                  ' Writes a copy next to the original, e.g. C:\p\a.gh becomes C:\p\a_autosave.gh;
                  ' Using disposes the temporary document, a failed save aborts the open, and a
                  ' successful one falls through to loading the original.
                  Using (io.Document)
                    io.Document.FilePath = String.Format("{0}\{1}_autosave{2}", Path.GetDirectoryName(filename), Path.GetFileNameWithoutExtension(filename), Path.GetExtension(filename))
                    If (Not io.SaveAs()) Then Return False
                  End Using
                End If

            End Select
          End If
        End If
      End If
    Catch ex As Exception
      'Errors can occur trying to resolve saving that recovery file, ignore it.
    End Try

    Plugin.Commands.ShowGrasshopperEditor(True, False)


    ' Normal load, also reached after the recovery file is discarded or saved, or when opening it
    ' produced no document.
    Dim doc = Instances.DocumentServer.AddDocument(filename, True)
    If (doc IsNot Nothing) Then
      ' Tutorial documents lose their file path, so they are no longer tied to the tutorial file
      ' on disk; the title and window menu are refreshed to match.
      If (isTutorial) Then
        'Lets mess with this document a bit
        doc.FilePath = Nothing
        UpdateTitleText()
        UpdateMDI_Menu()
      End If
    End If

    Me.Canvas.Select()
    ' Returns True even when the document server gave back no document.
    Return True
  End Function

  ''' <summary>
  ''' Invokes the Save Document command.
  ''' </summary>
  Public Function ScriptAccess_SaveDocument() As Boolean
    If (Me.Canvas.IsDocument = False) Then Return False

    ' Saves to the path already stored on the document; on success the document's autosave files
    ' are removed and the window menu is refreshed.
    Dim io = New GH_DocumentIO(Me.Canvas.Document)
    If io.Save Then
      io.Document.DestroyAutoSaveFiles()
      UpdateMDI_Menu()
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Invokes the Save Document As command.
  ''' </summary>
  Public Function ScriptAccess_SaveDocumentAs() As Boolean
    Dim gs = New GetString
    gs.SetCommandPrompt("Grasshopper file path")
    gs.AddOption("Browse")

    Dim path As String = Nothing
    ' Browse, typed text and cancel are handled as in the open prompt, but here only an empty path
    ' is rejected, with no check that the file exists.
    Select Case gs.Get
      Case GetResult.Option
        Dim gio = New GH_DocumentIO
        path = gio.SaveDocumentDialog(Nothing, "Save…")

      Case GetResult.String
        path = gs.StringResult()

      Case Else
        Return False

    End Select

    If String.IsNullOrEmpty(path) Then
      Return False
    End If

    Return ScriptAccess_SaveDocumentAs(path)
  End Function

  ''' <summary>
  ''' Invokes the Save Document As Command with the given path.
  ''' </summary>
  Public Function ScriptAccess_SaveDocumentAs(ByVal path As String) As Boolean
    If (Me.Canvas.IsDocument = False) Then Return False

    ' A null path becomes an empty string before it is stored, and the save then works with that
    ' path.
    If String.IsNullOrEmpty(path) Then path = String.Empty

    Me.Canvas.Document.FilePath = path
    Return Me.ScriptAccess_SaveDocument()
  End Function


  ''' <summary>
  ''' Invokes the Close Document command.
  ''' </summary>
  Public Function ScriptAccess_CloseDocument() As Boolean
    If (Me.Canvas.IsDocument = False) Then Return False

    Dim doc = Me.Canvas.Document

    ' The document is removed from the server before its autosave files are deleted; if the canvas
    ' still shows a document afterwards, that document is re-solved.
    Instances.DocumentServer.RemoveDocument(doc)
    Me.Canvas.Invalidate()
    doc.DestroyAutoSaveFiles()

    If (Me.Canvas.IsDocument) Then Me.Canvas.Document.NewSolution(False)

    Return True
  End Function

  ''' <summary>
  ''' Invokes the Close All Documents command.
  ''' </summary>
  Public Function ScriptAccess_CloseAllDocuments() As Boolean
    ' The canvas is detached first, so it holds no document when the server is cleared.
    Me.Canvas.Document = Nothing
    Instances.DocumentServer.RemoveAllDocuments()

    Return True
  End Function

#End Region

End Class

#Region "Simple custom controls"

Partial Class GH_DocumentEditor
  ''' <summary>
  ''' A small tool window with a fixed message that does not take focus and closes itself eight
  ''' seconds after it is shown.
  ''' </summary>
  Private Class RadialMessageForm
    Inherits Form


    Public Sub New()
      Me.Text = "Space and Radial Menu changes"
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
      Me.StartPosition = FormStartPosition.Manual
      Me.ShowInTaskbar = False
      Me.Width = Global_Proc.UiAdjust(300)
      Me.Height = Global_Proc.UiAdjust(150)
      Dim lbl = New Label
      lbl.Padding = New Padding(Global_Proc.UiAdjust(10))
      lbl.Dock = DockStyle.Fill
      lbl.Font = GH_FontServer.Large
      lbl.Text = "Space used to show the radial menu rather than the search box. You can still get the radial menu via the Middle Mouse-Button or by pressing Control+Space."
      Me.Controls.Add(lbl)

    End Sub

    Public Sub ShowMessageForm(ByVal showOwner As IWin32Window)
      Me.Show(showOwner)
      ' Assigning the WithEvents field moves the Tick handler to this new timer, which fires after
      ' 8000 ms.
      _timer = New Timer With {
        .Interval = 8000,
        .Enabled = True
      }
      _timer.Start()

    End Sub

    ''' <summary>
    ''' Showing without activation keeps keyboard focus on the owner window.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
      Get
        Return True
      End Get
    End Property

    Private WithEvents _timer As New Timer

    Private Sub TimerTick(sender As Object, e As EventArgs) Handles _timer.Tick
      ' The timer is stopped and disposed before closing, so the tick runs only once.
      _timer.Stop()
      _timer.Dispose()
      Me.Close()
    End Sub
  End Class

End Class

#End Region


End Namespace
