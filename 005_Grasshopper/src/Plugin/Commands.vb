Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Commands
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text


Namespace Grasshopper.Plugin
Public Module Commands

#Region "Variables"
  ''' <summary>
  ''' Receives the raw bytes of the SDK documentation download. WebClientDownloadCompleted fills it
  ''' on a successful finish, DownloadSDKDocsViaCommandLine writes it to disk, and its Finally block
  ''' clears it again, so it only holds data while one download is in progress.
  ''' </summary>
  Private m_sdkdocs_data As Byte()
#End Region


#Region "Methods"
  ''' <summary>
  ''' Makes sure the shared document editor exists and leaves it usable. showUponLoad decides
  ''' whether a hidden editor is actually shown or only created. repairPosition pulls a visible
  ''' editor back onto the screen that holds the Rhino main window. It returns False only when the
  ''' component server is missing. Every other path ends by destroying the loading UI and returning
  ''' True.
  ''' </summary>
  Friend Function ShowGrasshopperEditor(ByVal showUponLoad As Boolean, ByVal repairPosition As Boolean) As Boolean
    ' Without a component server, nothing in the editor can be populated, so the command stops
    ' here with a message box.
    If (Instances.ComponentServer Is Nothing) Then
      MsgBox("Component server failed to load." + Environment.NewLine + _
             "The Grasshopper command will not run.", _
             MsgBoxStyle.Exclamation, _
             "Grasshopper Error")
      Return False
    End If

    ' The editor is created lazily, one time per lifetime. The FormClosed handler is attached at
    ' creation so that closing the window clears the shared reference; see EditorCloseHandler.
    If (Instances.IsDocumentEditor = False) Then
      Instances.SetDocumentEditor(New GUI.GH_DocumentEditor)
      AddHandler Instances.DocumentEditor.FormClosed, AddressOf EditorCloseHandler
      Versioning.SyncVersionHistoryData()
    End If

    ' Restores a minimized window first, so the Bounds read during position repair describe the
    ' normal window and not the minimized placeholder.
    If (Instances.DocumentEditor.WindowState = FormWindowState.Minimized) Then
      Instances.DocumentEditor.WindowState = FormWindowState.Normal
    End If

    ' An editor that is already visible only needs its position repaired. A hidden one goes
    ' through the Else branch, which prepares it and then, if showing is requested, jumps back to
    ' this repair step.
    If (Instances.DocumentEditor.Visible) Then
ShowEditorNow:
      If (repairPosition) Then
        Dim bounds As Rectangle = Instances.DocumentEditor.Bounds
        Dim screen As Rectangle = System.Windows.Forms.Screen.FromHandle(RhinoApp.MainWindowHandle()).Bounds

        ' The window is clamped in this order: first the origin is moved inside the screen, then
        ' the size is shrunk to fit, and only then is the far edge pulled back. Example: screen
        ' 0,0 1920x1080, editor X=1500 Width=800. Right is 2300, which exceeds 1920, so X becomes
        ' 1920-800=1120. The width check must come before this step so that the subtraction never
        ' yields an X left of the screen.
        If (bounds.X < screen.X) Then bounds.X = screen.X
        If (bounds.Y < screen.Y) Then bounds.Y = screen.Y
        If (bounds.Width > screen.Width) Then bounds.Width = screen.Width
        If (bounds.Height > screen.Height) Then bounds.Height = screen.Height
        If (bounds.Right > screen.Right) Then bounds.X = screen.Right - bounds.Width
        If (bounds.Bottom > screen.Bottom) Then bounds.Y = screen.Bottom - bounds.Height

        Instances.DocumentEditor.Bounds = bounds
      End If
    Else
      ' Before the editor is shown, the invariant culture is enforced and a loaded canvas document
      ' is re-enabled.
      Instances.EnforceInvariantCulture()

      If (Instances.DocumentEditor.Canvas.IsDocument) Then
        Instances.DocumentEditor.Canvas.Document.Enabled = True
      End If

      If (showUponLoad) Then
        ' Shows the editor modelessly, owned by the Rhino main window. Focus is then handed back
        ' to Rhino, and the GoTo runs the position repair on the freshly shown window as well.
        Instances.DocumentEditor.Show(Win32.MainRhinoWindow)
        RhinoApp.SetFocusToMainWindow()
        GoTo ShowEditorNow
      End If
    End If

    ' Reached on every successful path, including Load (showUponLoad False), so the loading UI is
    ' removed even when the editor stays hidden.
    Instances.ComponentServer.DestroyLoadingUI()

    Return True
  End Function
  ''' <summary>
  ''' Returns True only when a visible editor was actually closed. A missing or already hidden
  ''' editor gives False. Closing raises FormClosed, which in turn clears the shared editor
  ''' reference.
  ''' </summary>
  Friend Function HideGrasshopperEditor() As Boolean
    If (Instances.DocumentEditor Is Nothing) Then Return False

    If (Instances.DocumentEditor.Visible) Then
      Instances.DocumentEditor.Close()
      Return True
    End If

    Return False
  End Function
  ''' <summary>
  ''' Shows the editor when it is missing or hidden, and closes it when it is visible. Showing never
  ''' repairs the window position here.
  ''' </summary>
  Friend Function ToggleGrasshopperEditor() As Boolean
    If (Instances.DocumentEditor Is Nothing) Then
      Return ShowGrasshopperEditor(True, False)
    ElseIf (Instances.DocumentEditor.Visible) Then
      Return HideGrasshopperEditor()
    Else
      Return ShowGrasshopperEditor(True, False)
    End If
  End Function

  ''' <summary>
  ''' Entry point for the interactive command. It turns the banner on, keeps it from auto-hiding,
  ''' and shows the editor with its position repaired.
  ''' </summary>
  Public Function Run_Grasshopper() As Boolean
    Instances.AutoShowBanner = True
    Instances.AutoHideBanner = False

    Return ShowGrasshopperEditor(True, True)
  End Function
  ''' <summary>
  ''' Command-line driven variant for scripts. It repeatedly asks for a top-level section and then
  ''' for an action within that section. The outer loop ends only when the top-level prompt returns
  ''' anything other than an option, such as Enter or Escape. A sub-prompt answered without an
  ''' option just goes back to the top-level prompt. The function always returns True.
  ''' </summary>
  Public Function Run_GrasshopperScripted() As Boolean

    Do
      Dim section As New GetOption()
      section.SetCommandPrompt("Grasshopper option")
      section.AcceptNothing(True)
      section.AddOption("Window")
      section.AddOption("Document")
      section.AddOption("Solver")
      section.AddOption("Banner")

      ' Because AcceptNothing is set, pressing Enter yields GetResult.Nothing, which ends the loop
      ' the same way cancelling does.
      If section.Get() <> GetResult.Option Then Exit Do

      ' Options are matched by their English name, so the matching keeps working when the
      ' displayed option names are localized.
      Select Case section.Option().EnglishName
        Case "Window"
          Dim prompt As New GetOption
          prompt.SetCommandPrompt("Grasshopper Window")
          prompt.AcceptNothing(True)
          prompt.AddOption("Load")
          prompt.AddOption("Show")
          prompt.AddOption("Hide")
          prompt.AddOption("Toggle")

          If (prompt.Get() <> GetResult.Option) Then Continue Do

          Select Case prompt.Option().EnglishName
            Case "Load"
              ' Load creates the editor without showing it, while Show also shows it and repairs
              ' its position.
              ShowGrasshopperEditor(False, False)
            Case "Show"
              ShowGrasshopperEditor(True, True)
            Case "Hide"
              HideGrasshopperEditor()
            Case "Toggle"
              ToggleGrasshopperEditor()
          End Select

        Case "Solver"
          Dim prompt As New GetOption
          prompt.SetCommandPrompt("Grasshopper Solver")
          prompt.AcceptNothing(True)
          prompt.AddOption("Enable")
          prompt.AddOption("Disable")
          prompt.AddOption("Toggle")

          If (prompt.Get() <> GetResult.Option) Then Continue Do

          Select Case prompt.Option().EnglishName
            Case "Enable"
              ' EnableSolutions is a shared flag on GH_Document, so it affects solving in every
              ' document and not only the one that is open.
              GH_Document.EnableSolutions = True
            Case "Disable"
              GH_Document.EnableSolutions = False
            Case "Toggle"
              GH_Document.EnableSolutions = Not GH_Document.EnableSolutions
          End Select

        Case "Document"
          Dim prompt As New GetOption
          prompt.SetCommandPrompt("Grasshopper Document")
          prompt.AcceptNothing(True)
          prompt.AddOption("Open")
          prompt.AddOption("Save")
          prompt.AddOption("SaveAs")
          prompt.AddOption("Close")
          prompt.AddOption("CloseAll")

          If (prompt.Get() <> GetResult.Option) Then Continue Do

          Select Case prompt.Option().EnglishName
            Case "Open"
              ' Open first makes sure an editor exists, kept hidden, because the script-access
              ' methods live on the editor instance. The remaining document actions skip silently
              ' back to the top prompt when no editor exists.
              ShowGrasshopperEditor(False, False)
              Instances.DocumentEditor.ScriptAccess_OpenDocument()
            Case "Close"
              If (Instances.DocumentEditor Is Nothing) Then Continue Do
              Instances.DocumentEditor.ScriptAccess_CloseDocument()
            Case "CloseAll"
              If (Instances.DocumentEditor Is Nothing) Then Continue Do
              Instances.DocumentEditor.ScriptAccess_CloseAllDocuments()
            Case "Save"
              If (Instances.DocumentEditor Is Nothing) Then Continue Do
              Instances.DocumentEditor.ScriptAccess_SaveDocument()
            Case "SaveAs"
              If (Instances.DocumentEditor Is Nothing) Then Continue Do
              Instances.DocumentEditor.ScriptAccess_SaveDocumentAs()
          End Select

        Case "Banner"
          Dim prompt As New GetOption
          prompt.SetCommandPrompt("Grasshopper Banner")
          prompt.AcceptNothing(True)
          prompt.AddOption("Enable")
          prompt.AddOption("Disable")

          ' Unlike the other sections, this one falls through to the next loop iteration on both
          ' answers, because no Continue Do is needed when nothing follows the Select.
          If (prompt.Get() = GetResult.Option) Then
            Select Case prompt.Option().EnglishName
              Case "Enable"
                Instances.AutoShowBanner = True
              Case "Disable"
                Instances.AutoShowBanner = False
            End Select
          End If

      End Select
    Loop

    Return True
  End Function
  ''' <summary>
  ''' Asks for a file path on the command line. Cancelling the prompt returns False before any
  ''' editor work happens.
  ''' </summary>
  Public Function Run_GrasshopperOpen() As Boolean
    Dim path As String = Nothing
    If (RhinoGet.GetString("File to open", False, path) <> Result.Success) Then Return False
    Return Run_GrasshopperOpen(path)
  End Function
  ''' <summary>
  ''' A path that does not exist returns False without creating or showing anything. Otherwise the
  ''' banner settings are applied, the editor is shown without position repair, and the result of
  ''' opening the document is returned.
  ''' </summary>
  Public Function Run_GrasshopperOpen(path As String) As Boolean
    If (Not File.Exists(path)) Then Return False

    Instances.AutoShowBanner = True
    Instances.AutoHideBanner = False

    If (Not ShowGrasshopperEditor(True, False)) Then Return False
    Return Instances.DocumentEditor.ScriptAccess_OpenDocument(path)
  End Function
  ''' <summary>
  ''' Runs when the editor window closes. It detaches itself from the closing instance and clears
  ''' the shared reference, so the Hide, Toggle and Document commands afterwards see Nothing. That
  ''' shared reference has to stay valid until RemoveHandler has run, which is why the two steps
  ''' come in this order.
  ''' </summary>
  Private Sub EditorCloseHandler(ByVal sender As Object, ByVal e As FormClosedEventArgs)
    RemoveHandler Instances.DocumentEditor.FormClosed, AddressOf EditorCloseHandler
    Instances.SetDocumentEditor(Nothing)
  End Sub

  ''' <summary>
  ''' Shows the package store test dialog.
  ''' </summary>
  Public Function Run_GrasshopperAppStore() As Boolean
    ' The dialog is modal and disposed on exit. Its result is ignored, so the command always
    ' reports success.
    Using dlg As New GUI.GH_AppStoreTestDialog()
      dlg.ShowDialog(Win32.MainRhinoWindow)
    End Using
    Return True
  End Function
  ''' <summary>
  ''' Shows the browser of the project-sharing library, when that library is loaded.
  ''' </summary>
  Public Function Run_GrasshopperSwarm() As Boolean
    ' Searches every loaded assembly for the browser type by its full name, without throwing when
    ' it is absent. Only a type that derives from Form is accepted. The first match is created
    ' with its parameterless constructor and shown modelessly, owned by the Rhino window.
    For Each assembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
      Dim browser As Type = assembly.GetType("TheSwarm.SwarmBrowser", False)
      If browser Is Nothing OrElse Not GetType(Form).IsAssignableFrom(browser) Then Continue For
      DirectCast(Activator.CreateInstance(browser), Form).Show(Win32.MainRhinoWindow)
      Return True
    Next
    RhinoApp.WriteLine("The project-sharing library is not loaded.")
    Return False
  End Function
  Public Function Run_GrasshopperDeveloperSettings() As Boolean
    Using dialog As New GUI.GH_DeveloperSettings

      ' The dialog is owned by the editor when one exists and by the Rhino main window otherwise,
      ' so it opens above whichever window is in use. The same owner choice appears in the help
      ' export, the SDK download and the bake dialog.
      Dim owner As IWin32Window = Instances.DocumentEditor
      If (owner Is Nothing) Then owner = Win32.MainRhinoWindow

      Return (dialog.ShowDialog(owner) = DialogResult.OK)
    End Using
  End Function
  ''' <summary>
  ''' Delegates to Instances.UnloadAllObjects and always reports success.
  ''' </summary>
  Public Function Run_GrasshopperUnloadPlugin() As Boolean
    Instances.UnloadAllObjects()
    Return True
  End Function
  ''' <summary>
  ''' Returns whatever list ReloadMemoryAssemblies produces, unchanged.
  ''' </summary>
  Public Function Run_GrasshopperReloadAssemblies() As List(Of String)
    Return Instances.ReloadMemoryAssemblies()
  End Function
  ''' <summary>
  ''' Exports one HTML help page (and icon) per non-hidden component into a folder the user picks,
  ''' then writes a summary page linking them and opens it. The folder is remembered in the
  ''' Help:ExportFolder setting and pre-selected the next time the command runs.
  ''' </summary>
  Public Function Run_GrasshopperExportHelp() As Boolean
    Dim path As String = Instances.Settings.GetValue("Help:ExportFolder", String.Empty)

    Dim dialog As New FolderBrowserDialog
    dialog.ShowNewFolderButton = True
    dialog.SelectedPath = path
    dialog.Description = "Folder for Grasshopper helpfile dump"

    Dim owner As IWin32Window = Instances.DocumentEditor
    If (owner Is Nothing) Then owner = Win32.MainRhinoWindow

    If (dialog.ShowDialog(owner) <> DialogResult.OK) Then Return False
    ' The setting is only updated after the user confirms a folder that really exists, so a
    ' cancelled or invalid choice leaves the previous value in place.
    If (Not Directory.Exists(dialog.SelectedPath)) Then Return False

    Instances.Settings.SetValue("Help:ExportFolder", dialog.SelectedPath)
    path = dialog.SelectedPath

    Dim topics As New List(Of GH_HelpTopic)

    For Each proxy As IGH_ObjectProxy In Instances.ComponentServer.ObjectProxies
      ' Hidden proxies are skipped. Proxies whose instance creation yields Nothing are skipped
      ' too, as are objects whose CreateTopic returns False (no HTML help, or an I/O failure).
      ' None of these cases stop the export.
      If (proxy.Exposure = GH_Exposure.hidden) Then Continue For
      Dim obj As IGH_DocumentObject = proxy.CreateInstance
      If (obj Is Nothing) Then Continue For
      Dim topic As New GH_HelpTopic
      If (topic.CreateTopic(obj, path)) Then topics.Add(topic)
    Next

    Dim summary As New GH_HelpTopicSummary(topics)
    ' A failed summary write is the only failure after folder selection that makes the command
    ' return False.
    If (Not summary.WriteTopicSummary(path)) Then Return False

    Try
      ' Opens the summary page through the shell, so the default handler for .htm files is used.
      ' Any failure to launch is swallowed, and the export still counts as successful because the
      ' files are already written.
      Dim psi As New ProcessStartInfo()
      psi.FileName = summary.SummaryPath
      psi.UseShellExecute = True
      Process.Start(psi)
    Catch ex As Exception
    End Try

    Return True
  End Function
  ''' <summary>
  ''' Does nothing when Rhino forbids internet access. Otherwise it first tries the external
  ''' downloader application, and only when that cannot be started does it fall back to downloading
  ''' on the command line.
  ''' </summary>
  Public Function Run_GrasshopperGetSDKDocumentation() As Boolean
    If (RhinoApp.IsInternetAccessAllowed = False) Then Return False
    If (DownloadSDKDocsViaExternalApp()) Then Return True
    Return DownloadSDKDocsViaCommandLine()
  End Function
  ''' <summary>
  ''' Specifies the document which you want to deploy to platform-specific geometry.
  ''' </summary>
  Private m_bake_doc As GH_Document
  ''' <summary>
  ''' Specifies the object which you want to deploy to platform-specific geometry, as an alternative to
  ''' setting the entire document.
  ''' </summary>
  Private m_bake_obj As IGH_ActiveObject
  ''' <summary>
  ''' Gets or sets the Document object used by the Bake command.
  ''' </summary>
  Public Property BakeDocument() As GH_Document
    Get
      Return m_bake_doc
    End Get
    Set(ByVal value As GH_Document)
      m_bake_doc = value
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the IGH_ActiveObject object used by the Bake command.
  ''' </summary>
  Public Property BakeObject() As IGH_ActiveObject
    Get
      Return m_bake_obj
    End Get
    Set(ByVal value As IGH_ActiveObject)
      m_bake_obj = value
    End Set
  End Property
  ''' <summary>
  ''' Run a Bake command that instructs the component in question to create geometry using the active doc and the current run mode.
  ''' </summary>
  ''' <returns></returns>
  Public Function Run_GrasshopperBake() As Boolean
    ' Uses Rhino's active document and interactive mode, so a single-object bake shows the
    ' attributes dialog.
    Return Run_GrasshopperBake(Instances.ActiveRhinoDoc, RunMode.Interactive)
  End Function
  ''' <summary>
  ''' Run a Bake command that instructs the component in question to create geometry in the given doc with the given run mode.
  ''' </summary>
  ''' <param name="doc">The document in which components should be baked.</param>
  ''' <param name="mode">The run mode for the bake process.</param>
  ''' <returns></returns>
  Public Function Run_GrasshopperBake(ByVal doc As Rhino.RhinoDoc, ByVal mode As RunMode) As Boolean
    ' The document target wins over the object target when both are set. Whatever the branch, both
    ' targets are cleared before returning, apart from a single-object bake that is rejected or
    ' cancelled, so each setting applies to one bake call only.
    If (m_bake_doc IsNot Nothing) Then
      ' Bake entire document.
      For Each obj As IGH_ActiveObject In m_bake_doc.ActiveObjects()
        ' Only selected objects that implement IGH_BakeAwareObject are baked. Each one uses the
        ' overload without attributes, whatever the mode, and the resulting IDs collected in guids
        ' are discarded.
        If (obj.Attributes.Selected = False) Then Continue For
        If (TypeOf obj Is IGH_BakeAwareObject = False) Then Continue For

        Dim bake As IGH_BakeAwareObject = TryCast(obj, IGH_BakeAwareObject)
        Dim guids As New List(Of Guid)
        bake.BakeGeometry(doc, guids)
      Next

      m_bake_doc = Nothing
      m_bake_obj = Nothing

      Return True

    ElseIf (m_bake_obj IsNot Nothing) Then
      ' Bake single object
      If (TypeOf m_bake_obj IsNot IGH_BakeAwareObject) Then Return False

      Dim bake As IGH_BakeAwareObject = TryCast(m_bake_obj, IGH_BakeAwareObject)
      Dim guids As New List(Of Guid)

      ' In interactive mode the user picks object attributes in a dialog centred on the cursor.
      ' Cancelling returns False before the targets are cleared, so the same object stays set for
      ' a later bake.
      If (mode = RunMode.Interactive) Then
        Using dlg As New GH_RhAttributesEditor
          dlg.SetDefaultAttributes()
          GH_WindowsFormUtil.CenterFormOnCursor(dlg, True)

          Dim owner As IWin32Window = Instances.DocumentEditor
          If (owner Is Nothing) Then owner = Win32.MainRhinoWindow

          If (dlg.ShowDialog(owner) <> Windows.Forms.DialogResult.OK) Then Return False

          Dim attribs As Rhino.DocObjects.ObjectAttributes = dlg.GetAttributes()
          bake.BakeGeometry(doc, attribs, guids)
        End Using
      Else
        ' Script mode bakes with the overload that takes no attributes.
        bake.BakeGeometry(doc, guids)
      End If

      m_bake_doc = Nothing
      m_bake_obj = Nothing

      Return True

    Else
      ' Clearing here is a no-op, since both targets are already Nothing. The message on the
      ' command line is the only output.
      m_bake_doc = Nothing
      m_bake_obj = Nothing

      RhinoApp.WriteLine("Neither the document nor the active object have been set. This Bake operation was pointless.")
      Return False

    End If

  End Function

  ''' <summary>
  ''' Open Grasshopper Folders.
  ''' </summary>
  ''' <returns></returns>
  Public Function Run_GrasshopperFolders() As Boolean
    ' Offers four folder choices and opens the chosen one in the file explorer. It returns True
    ' only when one of the four options was picked. Any other result, including cancel, returns
    ' False.
    Dim options As New GetOption
    options.SetCommandPrompt("Select folders to open")

    options.AddOption("Settings")
    options.AddOption("UserObjects")
    options.AddOption("Clusters")
    options.AddOption("Components")

    Dim r As GetResult = options.Get()
    If (r = Rhino.Input.GetResult.Option) Then
      Select Case options.Option.EnglishName
        Case "Settings"
          Grasshopper.Folders.ShowFolderInExplorer(Grasshopper.Folders.SettingsFolder)
          Return True

        Case "UserObjects"
          Grasshopper.Folders.ShowFolderInExplorer(Grasshopper.Folders.DefaultUserObjectFolder)
          Return True

        Case "Clusters"
          Grasshopper.Folders.ShowFolderInExplorer(Grasshopper.Folders.DefaultClusterFolder)
          Return True

        Case "Components"
          Grasshopper.Folders.ShowFolderInExplorer(Grasshopper.Folders.DefaultAssemblyFolder)
          Return True

        Case Else
          Return False
      End Select
    End If
    Return False
  End Function

  ''' <summary>
  ''' Prints the memory and handle figures of the host process on the command line.
  ''' </summary>
  Public Function RunGrasshopperProcessPropertiesCommand() As Boolean
    ' The byte figures use the N0 format, so for example 123456789 prints with digit grouping and
    ' no decimals, using the current culture's separator. The handle count is printed as a plain
    ' number.
    RhinoApp.WriteLine("Process: " & GH_Process.Name)
    RhinoApp.WriteLine(String.Format("  Private bytes: {0:N0}", GH_Process.PrivateBytes))
    RhinoApp.WriteLine(String.Format("  Peak private bytes: {0:N0}", GH_Process.PeakPrivateBytes))
    RhinoApp.WriteLine(String.Format("  Working set: {0:N0}", GH_Process.WorkingSet))
    RhinoApp.WriteLine(String.Format("  Handles: {0}", GH_Process.HandleCount))
    Return True
  End Function
  ''' <summary>
  ''' Shows the patterns the Markov chain has learned of which objects follow each other.
  ''' </summary>
  Public Function RunMarkovChainDescriptionCommand() As Boolean
    ' Shows the Markov chain description in a modal, read-only text dialog.
    Dim dialog As New GH_SimpleTextDialog
    GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
    dialog.txtContent.ReadOnly = True
    ' A read-only TextBox normally takes the greyed control colour, so the window colour is set
    ' back explicitly to keep the text looking like a normal editable page.
    dialog.txtContent.BackColor = System.Drawing.SystemColors.Window
    dialog.txtContent.Text = Instances.MarkovChain.Description()
    ' Clears the selection that setting Text can leave behind, so the dialog opens with nothing
    ' highlighted.
    dialog.txtContent.DeselectAll()

    dialog.ShowDialog(Win32.MainRhinoWindow)
    Return True
  End Function
#End Region

#Region "Private stuff"

#Region "Documentation downloader"
  ''' <summary>
  ''' Percentage shown in the download prompt. It is set to 1 when a download starts, clamped to
  ''' 1..99 by progress events, set to 100 on completion, and reset to 0 afterwards.
  ''' </summary>
  Private m_sdkdocs_progress As Integer = 0
  ''' <summary>
  ''' Lifecycle of one command-line download. The prompt loop polls it and the WebClient completion
  ''' handler sets it, so the two communicate through this shared field.
  ''' </summary>
  Private Enum GH_SDKDocDownloadState
    None
    Downloading
    Completed
    Cancelled
  End Enum
  Private m_sdkdocs_state As GH_SDKDocDownloadState = GH_SDKDocDownloadState.None
  ''' <summary>
  ''' Returns True as soon as the downloader process has been started, without waiting for it. A
  ''' missing executable, or any exception while starting it, returns False so the caller can fall
  ''' back.
  ''' </summary>
  Private Function DownloadSDKDocsViaExternalApp() As Boolean
    Try
      Dim path As String = Folders.SDKDownloaderApplication
      If (Not File.Exists(path)) Then Return False

      Process.Start(path)
    Catch ex As Exception
      Return False
    End Try

    Return True
  End Function
  ''' <summary>
  ''' Downloads the documentation asynchronously while keeping Rhino's command line responsive. The
  ''' user picks a target file first. The download then starts, and a one-second timed prompt is
  ''' redrawn with the current percentage until the completion handler marks the state Completed or
  ''' the user presses Escape. The shared fields are reset both at the start and in Finally, so a
  ''' previous run cannot leak into this one.
  ''' </summary>
  Private Function DownloadSDKDocsViaCommandLine() As Boolean
    m_sdkdocs_data = Nothing
    m_sdkdocs_state = GH_SDKDocDownloadState.None
    m_sdkdocs_progress = 1

    Try
      ' Checking the network before showing the save dialog avoids asking for a file name that can
      ' never be filled.
      If (My.Computer.Network.IsAvailable = False) Then
        RhinoApp.WriteLine("You are not connected to a network, I'm afraid I cannot download the file.")
        Return False
      End If

      Dim save As New SaveFileDialog()
      save.Title = "Save Grasshopper SDK Documentation As..."
      save.FileName = "Grasshopper SDK"
      save.Filter = "Windows Help file (*.chm)|*.chm"

      Dim owner As IWin32Window = Instances.DocumentEditor
      If (owner Is Nothing) Then owner = Win32.MainRhinoWindow

      Dim result As DialogResult = save.ShowDialog(owner)
      Dim path As String
      If (result = DialogResult.OK) Then
        path = save.FileName
        If (String.IsNullOrEmpty(path)) Then Return False
      Else
        Return False
      End If

      Dim client As New WebClient()
      ' The handlers only write the shared module fields. Progress and completion reach the loop
      ' below through m_sdkdocs_progress and m_sdkdocs_state.
      AddHandler client.DownloadProgressChanged, AddressOf WebClientProgressChanged
      AddHandler client.DownloadDataCompleted, AddressOf WebClientDownloadCompleted

      ' Where the documentation is downloaded from (a setting, this machine unless set).
      Dim uri As New Uri(Instances.Settings.GetValue("Commands.SDKDocumentationUrl", "http://localhost/grasshopper/1.0/docs/en/GrasshopperSDK.chm"))
      client.DownloadDataAsync(uri)
      ' The state is set after DownloadDataAsync is started. The loop only exits on Completed or
      ' Cancelled, both of which are set by the completion handler or by Escape.
      m_sdkdocs_state = GH_SDKDocDownloadState.Downloading

      Do While (True)
        If (m_sdkdocs_state = GH_SDKDocDownloadState.Completed) Then Exit Do

        ' Escape only marks the state, and the actual CancelAsync happens on the next pass through
        ' the loop. Returning from there still runs the Finally block, which resets all the
        ' download fields.
        If (m_sdkdocs_state = GH_SDKDocDownloadState.Cancelled) Then
          client.CancelAsync()
          Return False
        End If

        Dim prompt As New Rhino.Input.Custom.GetString()
        prompt.SetCommandPrompt(String.Format("Downloading Grasshopper SDK documentation… {0}% complete (Press Escape to cancel)", m_sdkdocs_progress))
        prompt.AcceptNothing(True)
        ' The wait duration makes Get return Timeout after one second without input. Because of
        ' that, the prompt is rebuilt each second with the latest percentage, and the completion
        ' state is rechecked.
        prompt.SetWaitDuration(1000)

        ' Results other than Cancel and Timeout, such as pressing Enter, fall through and the loop
        ' simply prompts again.
        Select Case prompt.Get()
          Case Rhino.Input.GetResult.Cancel
            m_sdkdocs_state = GH_SDKDocDownloadState.Cancelled
          Case Rhino.Input.GetResult.Timeout
            Continue Do
        End Select
      Loop

      If (m_sdkdocs_state <> GH_SDKDocDownloadState.Completed) Then
        RhinoApp.WriteLine("Grasshopper SDK documentation download was not completed…")
        Return False
      End If

      ' A completion without data reports failure rather than writing an empty file.
      If (m_sdkdocs_data Is Nothing) Then
        RhinoApp.WriteLine("Grasshopper SDK documentation download failed to get data…")
        Return False
      End If

      File.WriteAllBytes(path, m_sdkdocs_data)
      RhinoApp.WriteLine("Grasshopper SDK documentation saved to: " & path)
      Return True

    Catch ex As Exception
      RhinoApp.WriteLine("GrasshopperDownloadSDKDocumentation command failed: " & ex.Message)
      Return False

    Finally
      ' Runs on every exit, success, failure or exception alike. It releases the downloaded bytes
      ' and returns the shared state to None and the progress to 0.
      m_sdkdocs_data = Nothing
      m_sdkdocs_state = GH_SDKDocDownloadState.None
      m_sdkdocs_progress = 0

    End Try
  End Function
  Private Sub WebClientProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
    ' Clamps the percentage to 1..99. For example, a reported 0 shows as 1 and a reported 100
    ' shows as 99, so 100% appears only after the completion handler has run.
    m_sdkdocs_progress = Math.Max(Math.Min(e.ProgressPercentage, 99), 1)
  End Sub
  Private Sub WebClientDownloadCompleted(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs)
    ' A cancelled download drops any data. Any other finish is treated as Completed and keeps
    ' e.Result. The percentage is set to 100 in both cases.
    If (e.Cancelled) Then
      m_sdkdocs_state = GH_SDKDocDownloadState.Cancelled
      m_sdkdocs_data = Nothing
    Else
      m_sdkdocs_state = GH_SDKDocDownloadState.Completed
      m_sdkdocs_data = e.Result
    End If
    m_sdkdocs_progress = 100
  End Sub
#End Region

#Region "Help systems"
  ''' <summary>
  ''' One exported help page for a component. CreateTopic writes the HTML page, and the icon when
  ''' there is one, into the export folder. It then keeps only the relative file names, so the
  ''' summary page can link to them from the same folder. Sorting compares topics by Name.
  ''' </summary>
  Private Class GH_HelpTopic
    Implements IComparable(Of GH_HelpTopic)

#Region "Members"
    Protected m_icon_path As String
    Protected m_html_path As String
    Protected m_name As String
    Protected m_uuid As String
    Protected m_category As String
    Protected m_subcategory As String
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Returns False, leaving no files, when the object has no HTML help. Any exception, including
    ''' the DirectCast failing for an object that is not a GH_DocumentObject, also returns False.
    ''' File names are built as category.subcategory.guid with invalid characters stripped. The GUID
    ''' makes names unique even when components share a display name.
    ''' </summary>
    Public Function CreateTopic(ByVal obj As IGH_DocumentObject, ByVal root_folder As String) As Boolean
      Try
        ' First, test if there is a help topic for this object
        Dim html_source As String = DirectCast(obj, GH_DocumentObject).HtmlHelp_Source()
        If String.IsNullOrEmpty(html_source) Then Return False

        ' If we have any decent data, start preparing the helpfile system.
        m_name = obj.Name
        ' Empty name, category or subcategory values are replaced by "unspecified", so the file
        ' names and the summary grouping never contain empty segments.
        m_uuid = obj.ComponentGuid.ToString()
        m_category = obj.Category
        m_subcategory = obj.SubCategory

        If (String.IsNullOrEmpty(m_name)) Then m_name = "unspecified"
        If (String.IsNullOrEmpty(m_category)) Then m_category = "unspecified"
        If (String.IsNullOrEmpty(m_subcategory)) Then m_subcategory = "unspecified"

        ' Get local paths for this topic
        m_html_path = Path.Combine(root_folder, StripInvalidPathChars(String.Format("{0}.{1}.{2}.htm", m_category, m_subcategory, m_uuid)))

        ' Make sure to remove whatever is in the target directory.
        ' Sometimes controls with the same name are actually different in their inputs,
        ' and the fist exported helpfile is not necessarily the best one.
        If (File.Exists(m_html_path)) Then
          ' An existing file is deleted before writing, so a re-export always replaces the earlier
          ' page.
          File.Delete(m_html_path)
        End If

        ' Now write the actual contents
        File.WriteAllText(m_html_path, html_source)

        ' If there is an icon, save it too.
        If (obj.Icon_24x24 IsNot Nothing) Then
          ' Get local paths for this topic.
          m_icon_path = Path.Combine(root_folder, StripInvalidPathChars(String.Format("{0}.{1}.{2}.png", m_category, m_subcategory, m_uuid)))

          ' Get rid of this file if preexisting
          If (File.Exists(m_icon_path)) Then
            File.Delete(m_icon_path)
          End If
          ' The icon is saved through Image.Save without a format argument.
          obj.Icon_24x24.Save(m_icon_path)

          ' The icon path is made relative for html links.
          m_icon_path = String.Format("{0}.{1}.{2}.png", m_category, m_subcategory, m_uuid)
          ' m_icon_path is only set when an icon exists. It stays Nothing otherwise, and the
          ' summary then leaves the icon cell empty.
          m_icon_path = StripInvalidPathChars(m_icon_path)
        End If

        ' Alter path data to be relative for html links.
        m_html_path = String.Format("{0}.{1}.{2}.htm", m_category, m_subcategory, m_uuid)
        m_html_path = StripInvalidPathChars(m_html_path)

        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Keeps letters, digits and the listed punctuation, and drops every other character. Example:
    ''' "Vector/Point" becomes "VectorPoint", because '/' is not in the allowed set. The backslash
    ''' and colon are kept, so stripping a path that contains a drive or folder separators leaves it
    ''' intact.
    ''' </summary>
    Private Function StripInvalidPathChars(ByVal path As String) As String
      Dim clean As New List(Of Char)

      For Each c As Char In path
        If (Char.IsLetterOrDigit(c) OrElse ("\.: (){}[]_+-#&").Contains(c)) Then
          clean.Add(c)
        End If
      Next

      Return New String(clean.ToArray)
    End Function

#Region "properties"
    Public ReadOnly Property HTML_Path() As String
      Get
        Return m_html_path
      End Get
    End Property
    Public ReadOnly Property ICON_Path() As String
      Get
        Return m_icon_path
      End Get
    End Property

    Public ReadOnly Property Name() As String
      Get
        Return m_name
      End Get
    End Property
    Public ReadOnly Property UUID() As String
      Get
        Return m_uuid
      End Get
    End Property
    Public ReadOnly Property Category() As String
      Get
        Return m_category
      End Get
    End Property
    Public ReadOnly Property SubCategory() As String
      Get
        Return m_subcategory
      End Get
    End Property
#End Region

    Public Function CompareTo(ByVal other As GH_HelpTopic) As Integer Implements System.IComparable(Of GH_HelpTopic).CompareTo
      ' Uses the culture-aware String.CompareTo on the display names. Topics with equal names keep
      ' no guaranteed order after List.Sort.
      Return Name.CompareTo(other.Name)
    End Function
  End Class
  ''' <summary>
  ''' Writes an image used by the summary page to gh_help_&lt;name&gt;.png in the export folder,
  ''' replacing any existing file. It then keeps only the relative file name for links. Any
  ''' exception is swallowed.
  ''' </summary>
  Private Class GH_HelpImage
    Protected m_icon_path As String
    Public Sub New(ByVal img As Image, ByVal root_folder As String, ByVal name As String)
      Try
        m_icon_path = Path.Combine(root_folder, String.Format("gh_help_{0}.png", name))
        If (File.Exists(m_icon_path)) Then File.Delete(m_icon_path)
        img.Save(m_icon_path)
        m_icon_path = String.Format("gh_help_{0}.png", name)
      Catch ex As Exception
      End Try
    End Sub
    Public ReadOnly Property IconPath() As String
      Get
        Return m_icon_path
      End Get
    End Property
  End Class
  ''' <summary>
  ''' Builds the index page of the help export. Topics are grouped by category, then by subcategory,
  ''' and both levels are sorted. Each group produces an entry in a short table of contents and a
  ''' section in a detailed table of icon and link rows. The page is then written to the export
  ''' folder, and the constructor rejects a Nothing list.
  ''' </summary>
  Private Class GH_HelpTopicSummary
#Region "Members"
    Protected m_topics As List(Of GH_HelpTopic)
    Protected m_path As String
#End Region

#Region "Constructors"
    Public Sub New(ByVal topics As List(Of GH_HelpTopic))
      If (topics Is Nothing) Then Throw New ArgumentNullException
      m_topics = topics
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns False on any exception and True once the summary file is written. SummaryPath is
    ''' only meaningful after a successful call.
    ''' </summary>
    Public Function WriteTopicSummary(ByVal root_folder As String) As Boolean
      Try
        Dim toc_summary As New StringBuilder()
        Dim toc_detailed As New StringBuilder()
        ' The navigation images are written to the export folder once, before the loop, and every
        ' subcategory section links to the same two files.
        Dim home_image As New GH_HelpImage(My.Resources.Res_MainMenu.Arrange_MoveToTop_20x20, root_folder, "top")
        Dim back_image As New GH_HelpImage(My.Resources.Res_MainMenu.Arrange_MoveUp_20x20, root_folder, "cat")

        ' ExtractCategory and ExtractSubCategory remove matched topics from the list they are
        ' given. As the loop proceeds, m_topics and each category group therefore shrink, and
        ' every topic is emitted in exactly one section.
        Dim folders As List(Of String) = FindAllCategories(m_topics)
        For Each folder As String In folders
          ' Anchors are the category name, and for subcategories the category and subcategory
          ' joined together. The summary links below and the "Back to" links depend on these same
          ' strings.
          toc_summary.AppendFormat("~~●~~<a href=""#{0}"">{0}</a><BR>", folder)
          toc_detailed.AppendFormat("<h3><a name=""{0}"">{0}</a></h3>", folder)

          Dim group As List(Of GH_HelpTopic) = ExtractCategory(m_topics, folder)
          Dim subcategories As List(Of String) = FindAllSubCategories(group)

          For Each subcategory As String In subcategories
            Dim subgroup As List(Of GH_HelpTopic) = ExtractSubCategory(group, subcategory)
            toc_summary.AppendFormat("~~~~~~●~~<a href=""#{0}{1}"">{1}</a><BR>", folder, subcategory)
            toc_detailed.AppendFormat("<h4><a name=""{0}{1}"">{0}.{1}</a></h4>", folder, subcategory)

            ' One row per topic and two columns: an icon and a link. Column 0 gets width 1 so the
            ' icon column stays narrow.
            Dim table As New GUI.HTML.GH_HtmlTable(subgroup.Count, 2, False)
            table.Border = 0
            table.ColumnWidth(0) = 1

            For i As Int32 = 0 To subgroup.Count - 1
              If (Not String.IsNullOrEmpty(subgroup(i).ICON_Path)) Then
                table.Content(i, 0) = String.Format("<img src=""{0}"">", subgroup(i).ICON_Path)
              End If

              table.Content(i, 1) = String.Format("<a href=""{0}"">{1}</a>",
                                          subgroup(i).HTML_Path,
                                          subgroup(i).Name)
            Next

            toc_detailed.Append(table.FormatHtml() & "<BR>")
            toc_detailed.Append("<p style=""text-align:center"">" & Environment.NewLine)
            toc_detailed.AppendFormat("<a href=""#{0}""><sub><img src=""{1}"" title=""Back to {0}"" alt=""Back to {0}""></sub></a> ", folder, back_image.IconPath)
            toc_detailed.AppendFormat("<a href=""#help_summary_top""><sub><img src=""{0}"" title=""Back to top"" alt=""Back to top""></sub></a>", home_image.IconPath)
            toc_detailed.Append("</p>")

            toc_detailed.Append("<HR><BR>")
          Next
        Next

        ' The help icon is written next to the summary and shown in the page title, which also
        ' carries the help_summary_top anchor the "Back to top" links point at.
        Dim top_icon As New GH_HelpImage(My.Resources.Res_ContextMenu.Help_16x16, root_folder, "help")

        Dim html As New GUI.HTML.GH_HtmlFormatter
        html.Title = "<a name=""help_summary_top"">" & String.Format("<img src=""{0}"">", top_icon.IconPath) & " Grasshopper Help Topics</a>"
        html.Description = "Welcome to the collected help topics for Grasshopper (" & Versioning.VersionString & "). " & _
                           "Grasshopper is a plug-in for Rhinoceros 4+ which exposes parametric and algorithmic modeling " & _
                           "functionality. " & Environment.NewLine & _
                           "We prefer to think of Grasshopper as a Logical Modeler because adjectives such as Parameteric, " & _
                           "Generative, Algorithmic and Programmatic carry widespread connotations which have a tendency to confuse. " & _
                           "<BR><BR><BR>"

        html.Description &= "Because Grasshopper is a highly modular program, we decided against a centralised help system since " & _
                            "that would impose limitations on newly developed components. Instead, each component part of Grasshopper " & _
                            "carries around its own help topic. These topics are accessible via the individual context menus and by double " & _
                            "clicking component icons on the toolbars. <BR>" & Environment.NewLine & _
                            "The upshot of such a decentralized system is that it is no longer possible to navigate or search the entire " & _
                            "Help database. <BR><BR> " & Environment.NewLine & _
                            "To overcome this limitation, Grasshopper has the ability to collect all Help topics and store them in a " & _
                            "centralised fashion. This page is the root of that collection. It represents an evanescent instance of " & _
                            "correctness in the turmoil that is Grasshopper development. You can generate a help collection yourself " & _
                            "by running the _GrasshopperExportHelp command. <BR><BR> " & Environment.NewLine

        html.Description &= "Below you will find all the components and parameters available in Grasshopper " & _
                            "(" & Versioning.VersionString & "). They are assembled in categories and groups similar to the Tab and Panel " & _
                            "layout in the Grasshopper interface (though not in the same order). <BR><BR><HR>"

        ' Only the short table of contents is run through ReplaceBoxDrawingCodes. The detailed
        ' section is appended as-is.
        html.Description &= ("<h3>Table Of Contents</h3>" & Environment.NewLine &
                             GUI.HTML.GH_HtmlFormatter.ReplaceBoxDrawingCodes(toc_summary.ToString()) &
                             "<BR><BR><HR>" & Environment.NewLine &
                             toc_detailed.ToString())

        ' The file name includes the version string, so exports of different versions sit side by
        ' side, while a repeat export of the same version replaces its file.
        m_path = Path.Combine(root_folder, String.Format("Grasshopper({0}) Help Summary.htm", Versioning.VersionString))
        If (File.Exists(m_path)) Then File.Delete(m_path)
        File.WriteAllText(m_path, html.HtmlFormat())

        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Distinct category names, sorted with List.Sort's default string comparison. Duplicates are
    ''' filtered with List.Contains, so the time grows quadratically with the number of topics.
    ''' </summary>
    Private Function FindAllCategories(ByVal topics As List(Of GH_HelpTopic)) As List(Of String)
      Dim categories As New List(Of String)

      For Each topic As GH_HelpTopic In topics
        If (Not categories.Contains(topic.Category)) Then categories.Add(topic.Category)
      Next

      categories.Sort()
      Return categories
    End Function
    ''' <summary>
    ''' Same as FindAllCategories, but it collects the distinct subcategory names within one
    ''' category group.
    ''' </summary>
    Private Function FindAllSubCategories(ByVal topics As List(Of GH_HelpTopic)) As List(Of String)
      Dim subcategories As New List(Of String)

      For Each topic As GH_HelpTopic In topics
        If (Not subcategories.Contains(topic.SubCategory)) Then subcategories.Add(topic.SubCategory)
      Next

      subcategories.Sort()
      Return subcategories
    End Function
    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift the indexes still to be visited. Matched
    ''' topics are moved, not copied, out of the list passed in, and the result is sorted by name.
    ''' The match is ordinal and case-sensitive, so "Maths" and "maths" stay separate.
    ''' </summary>
    Private Function ExtractCategory(ByVal topics As List(Of GH_HelpTopic), ByVal category As String) As List(Of GH_HelpTopic)
      Dim folder As New List(Of GH_HelpTopic)

      For i As Int32 = topics.Count - 1 To 0 Step -1
        If (topics(i).Category.Equals(category, StringComparison.Ordinal)) Then
          folder.Add(topics(i))
          topics.RemoveAt(i)
        End If
      Next

      folder.Sort()
      Return folder
    End Function
    ''' <summary>
    ''' Same move-and-sort pattern as ExtractCategory, applied to a category group and matching
    ''' subcategory names ordinally.
    ''' </summary>
    Private Function ExtractSubCategory(ByVal topics As List(Of GH_HelpTopic), ByVal subcategory As String) As List(Of GH_HelpTopic)
      Dim subfolder As New List(Of GH_HelpTopic)

      For i As Int32 = topics.Count - 1 To 0 Step -1
        If (topics(i).SubCategory.Equals(subcategory, StringComparison.Ordinal)) Then
          subfolder.Add(topics(i))
          topics.RemoveAt(i)
        End If
      Next

      subfolder.Sort()
      Return subfolder
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Full path of the written summary file. It is Nothing until WriteTopicSummary has reached the
    ''' point of building that path.
    ''' </summary>
    Public ReadOnly Property SummaryPath() As String
      Get
        Return m_path
      End Get
    End Property
#End Region

  End Class
#End Region


#End Region

End Module
End Namespace
