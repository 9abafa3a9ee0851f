Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper
  ''' <summary>
  ''' Holds the single instances of the session: the servers, the editor and its canvas.
  ''' </summary>
  Public NotInheritable Class Instances
    Private Sub New()
    End Sub

    ''' <summary>Id of the host plug-in that carries the program.</summary>
    Public Shared ReadOnly GrasshopperPluginId As New Guid("B45A29B1-4343-4035-989E-044E8580D9CF")

#Region "host"
    ''' <summary>The active document of the host.</summary>
    Public Shared ReadOnly Property ActiveRhinoDoc As Rhino.RhinoDoc
      Get
        Return Rhino.RhinoDoc.ActiveDoc
      End Get
    End Property

    ''' <summary>A new bundler of data trees into data files, as the data output component writes them.</summary>
    Public Shared Function Interop() As Kernel.Data.GH_DataInterop
      Return New Kernel.Data.GH_DataInterop()
    End Function

    ''' <summary>Redraws the views of the active host document.</summary>
    Public Shared Sub RedrawAll()
      Dim doc As Rhino.RhinoDoc = ActiveRhinoDoc
      If doc IsNot Nothing Then doc.Views.Redraw()
    End Sub

    ''' <summary>The icon of the bake command and of components that bake.</summary>
    Public Shared ReadOnly Property BakeIcon24 As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_WheelMenu.Bake_24x24
      End Get
    End Property

    ''' <summary>Gets whether the session runs without an editor window.</summary>
    Public Shared ReadOnly Property RunningHeadless As Boolean
      Get
        Return m_documentEditor Is Nothing
      End Get
    End Property

    ''' <summary>Makes the calling thread use the invariant culture, unless the setting is off.</summary>
    Public Shared Sub EnforceInvariantCulture()
      If Not Settings.GetValue("EnforceInvariantCulture", True) Then Exit Sub
      Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub
#End Region

#Region "servers"
    Private Shared m_settings As GH_SettingsServer
    Private Shared m_componentServer As GH_ComponentServer
    Private Shared m_documentServer As GH_DocumentServer
    Private Shared m_cursorServer As GH_CursorServer

    Public Shared ReadOnly Property Settings As GH_SettingsServer
      Get
        If m_settings Is Nothing Then m_settings = New GH_SettingsServer("grasshopper_kernel")
        Return m_settings
      End Get
    End Property

    Public Shared ReadOnly Property SettingsServer As GH_SettingsServer
      Get
        Return Settings
      End Get
    End Property

    Public Shared ReadOnly Property IsComponentServer As Boolean
      Get
        Return m_componentServer IsNot Nothing
      End Get
    End Property

    Public Shared ReadOnly Property ComponentServer As GH_ComponentServer
      Get
        If m_componentServer Is Nothing Then
          ' Set before the load, so objects created while loading find this server.
          m_componentServer = New GH_ComponentServer()
          m_componentServer.LoadExternalFiles(False)
        End If
        Return m_componentServer
      End Get
    End Property

    Public Shared ReadOnly Property IsDocumentServer As Boolean
      Get
        Return m_documentServer IsNot Nothing
      End Get
    End Property

    Public Shared ReadOnly Property DocumentServer As GH_DocumentServer
      Get
        If m_documentServer Is Nothing Then m_documentServer = New GH_DocumentServer()
        Return m_documentServer
      End Get
    End Property

    Public Shared ReadOnly Property IsCursorServer As Boolean
      Get
        Return m_cursorServer IsNot Nothing
      End Get
    End Property

    Public Shared ReadOnly Property CursorServer As GH_CursorServer
      Get
        If m_cursorServer Is Nothing Then m_cursorServer = New GH_CursorServer()
        Return m_cursorServer
      End Get
    End Property
#End Region

#Region "recent files and associations"
    Private Shared m_mruServer As GUI.MRU.GH_MRU_Server
    Private Shared m_associations As GUI.GH_DocumentAssociations

    Public Shared ReadOnly Property IsMruServer As Boolean
      Get
        Return m_mruServer IsNot Nothing
      End Get
    End Property
    Public Shared ReadOnly Property MruServer As GUI.MRU.GH_MRU_Server
      Get
        If m_mruServer Is Nothing Then m_mruServer = New GUI.MRU.GH_MRU_Server(IO.Path.Combine(Folders.SettingsFolder, "grasshopper_mru.txt"))
        Return m_mruServer
      End Get
    End Property
    Public Shared ReadOnly Property IsDocumentAssociationServer As Boolean
      Get
        Return m_associations IsNot Nothing
      End Get
    End Property
    Public Shared ReadOnly Property DocumentAssociationServer As GUI.GH_DocumentAssociations
      Get
        If m_associations Is Nothing Then m_associations = New GUI.GH_DocumentAssociations(IO.Path.Combine(Folders.SettingsFolder, "grasshopper_associations.txt"))
        Return m_associations
      End Get
    End Property
#End Region

#Region "editor and canvas"
    Private Shared m_documentEditor As GH_DocumentEditor
    Private Shared m_activeCanvas As GH_Canvas

    Public Shared Event CanvasCreated(ByVal canvas As GH_Canvas)
    Public Shared Event CanvasDestroyed(ByVal canvas As GH_Canvas)

    Public Shared ReadOnly Property IsDocumentEditor As Boolean
      Get
        Return m_documentEditor IsNot Nothing
      End Get
    End Property

    Public Shared ReadOnly Property DocumentEditor As GH_DocumentEditor
      Get
        Return m_documentEditor
      End Get
    End Property

    Public Shared Sub SetDocumentEditor(ByVal editor As GH_DocumentEditor)
      m_documentEditor = editor
    End Sub

    ''' <summary>Closes the editor window, so the session goes on without one.</summary>
    Public Shared Sub RunHeadless()
      If m_documentEditor Is Nothing Then Return
      If Not m_documentEditor.IsDisposed Then m_documentEditor.CloseForReal()
      m_documentEditor = Nothing
    End Sub

    ''' <summary>Hides the editor (while the user picks in the host views).</summary>
    Public Shared Sub DocumentEditorFadeOut()
      If m_documentEditor Is Nothing OrElse m_documentEditor.IsDisposed Then Return
      m_documentEditor.Hide()
    End Sub

    ''' <summary>Shows the editor again after DocumentEditorFadeOut.</summary>
    Public Shared Sub DocumentEditorFadeIn()
      If m_documentEditor Is Nothing OrElse m_documentEditor.IsDisposed Then Return
      m_documentEditor.Show()
    End Sub

    Public Shared Property AutoShowBanner As Boolean
      Get
        Return Settings.GetValue("Banner:AutoShow", True)
      End Get
      Set(ByVal value As Boolean)
        Settings.SetValue("Banner:AutoShow", value)
      End Set
    End Property

    Public Shared Property AutoHideBanner As Boolean
      Get
        Return Settings.GetValue("Banner:AutoHide", True)
      End Get
      Set(ByVal value As Boolean)
        Settings.SetValue("Banner:AutoHide", value)
      End Set
    End Property

    ''' <summary>The canvas of the editor, or Nothing.</summary>
    Public Shared ReadOnly Property ActiveCanvas As GH_Canvas
      Get
        If m_activeCanvas IsNot Nothing AndAlso m_activeCanvas.IsDisposed Then m_activeCanvas = Nothing
        Return m_activeCanvas
      End Get
    End Property

    ''' <summary>The document shown on the active canvas, or Nothing.</summary>
    Public Shared ReadOnly Property ActiveDocument As GH_Document
      Get
        Dim canvas As GH_Canvas = ActiveCanvas
        If canvas Is Nothing Then Return Nothing
        Return canvas.Document
      End Get
    End Property

    Friend Shared Sub OnCanvasCreated(ByVal canvas As GH_Canvas)
      m_activeCanvas = canvas
      RaiseEvent CanvasCreated(canvas)
    End Sub

    Friend Shared Sub OnCanvasDestroyed(ByVal canvas As GH_Canvas)
      If m_activeCanvas Is canvas Then m_activeCanvas = Nothing
      RaiseEvent CanvasDestroyed(canvas)
    End Sub

    Public Shared Sub RedrawCanvas()
      Dim canvas As GH_Canvas = ActiveCanvas
      If canvas IsNot Nothing Then canvas.Refresh()
    End Sub

    Public Shared Sub InvalidateCanvas()
      Dim canvas As GH_Canvas = ActiveCanvas
      If canvas IsNot Nothing Then canvas.Invalidate()
    End Sub

    ''' <summary>Rebuilds the canvas content and redraws it.</summary>
    Public Shared Sub RegenCanvas()
      Dim canvas As GH_Canvas = ActiveCanvas
      If canvas IsNot Nothing Then canvas.Regen()
    End Sub

    Public Shared Sub RegenAll()
      RegenCanvas()
      RedrawAll()
    End Sub
#End Region
#Region "additional services"
    ''' <summary>
    ''' Gets the window dialogs of the editor are shown over: the active form, else the editor.
    ''' </summary>
    Public Shared ReadOnly Property ActiveWindow As IWin32Window
      Get
        If Form.ActiveForm IsNot Nothing Then Return Form.ActiveForm
        Return m_documentEditor
      End Get
    End Property

    ''' <summary>
    ''' Gets the Eto window of the editor. The editor here is a Windows Forms window, so Eto
    ''' dialogs have no Eto owner and this is Nothing.
    ''' </summary>
    Public Shared ReadOnly Property EtoDocumentEditor As Eto.Forms.Window
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Redraws the views of every open host document.
    ''' </summary>
    Public Shared Sub RedrawAllDocumentsViewports(ByVal force As Boolean)
      For Each doc As Rhino.RhinoDoc In Rhino.RhinoDoc.OpenDocuments()
        doc.Views.Redraw()
      Next
    End Sub

    ''' <summary>
    ''' Tells every loaded document that it is unloaded, so its objects let go of host data.
    ''' </summary>
    Public Shared Sub UnloadAllObjects()
      If Not IsDocumentServer Then Return
      For Each doc As GH_Document In DocumentServer
        doc.Context = GH_DocumentContext.Unloaded
      Next
    End Sub

    ''' <summary>
    ''' Loads again the libraries that were loaded from memory; gives the names of those reloaded.
    ''' </summary>
    Public Shared Function ReloadMemoryAssemblies() As List(Of String)
      Return ComponentServer.ReloadMemoryAssemblies()
    End Function

    Private Shared m_markovChain As GH_MarkovChain
    Public Shared ReadOnly Property IsMarkovChain As Boolean
      Get
        Return m_markovChain IsNot Nothing
      End Get
    End Property
    ''' <summary>
    ''' Gets the chain that learns which objects follow each other, made on first use from the
    ''' database in the settings folder (written back when the plug-in shuts down).
    ''' </summary>
    Public Shared ReadOnly Property MarkovChain As GH_MarkovChain
      Get
        If m_markovChain Is Nothing Then
          m_markovChain = New GH_MarkovChain()
          m_markovChain.ReadFromDisc()
        End If
        Return m_markovChain
      End Get
    End Property

    Private Shared m_myTypes As Type()
    ''' <summary>
    ''' Gets the public types of this assembly.
    ''' </summary>
    Public Shared Function MyTypes() As Type()
      If m_myTypes Is Nothing Then m_myTypes = GetType(Instances).Assembly.GetExportedTypes()
      Return m_myTypes
    End Function
#End Region
  End Class
End Namespace
