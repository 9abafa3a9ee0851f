Imports Microsoft.VisualBasic
Imports System

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special


Namespace Grasshopper
  ''' <summary>
  ''' Provides access to Grasshopper's internal instance calls.
  ''' </summary>
  <Obsolete("This class has been superceded by Instances")> _
  <System.ComponentModel.EditorBrowsable( System.ComponentModel.EditorBrowsableState.Never)> _
  Public NotInheritable Class GH_InstanceServer
    ''' <summary>
    ''' Only shared members, so no instance is ever needed.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Every member here only forwards to Instances, Tracing or Folders and keeps no state.
    ''' Obsolete raises compiler warnings for callers, and EditorBrowsable Never hides the class
    ''' from IntelliSense without breaking existing references.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub UnloadAllObjects()
      Instances.UnloadAllObjects()
    End Sub

    ''' <summary>
    ''' Begin and End are forwarded as separate calls, so any nesting of log blocks rests with the
    ''' caller.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Tracing class")> _
    Public Shared Sub DebugLogBeginBlock(ByVal name As String)
      ' The name goes to Tracing as given. This class neither checks it nor tracks open blocks, so
      ' a Begin without a matching DebugLogEndBlock stays open.
      Tracing.DebugLogBeginBlock(name)
    End Sub

    <Obsolete("This method has been superceded by a method in the Tracing class")> _
    Public Shared Sub DebugLogEndBlock()
      ' This closes whatever block Tracing last opened. Calling it when no block is open is left
      ' entirely to Tracing, since nothing here counts blocks.
      Tracing.DebugLogEndBlock()
    End Sub

    <Obsolete("This method has been superceded by a method in the Tracing class")> _
    Public Shared Sub DebugLogAddEntry(ByVal message As String)
      ' One entry is added through Tracing, and the message text is forwarded unchanged.
      Tracing.DebugLogAddEntry(message)
    End Sub

#Region "GH_DocumentEditor Instance"

    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these one-line forwarders. Each Is*
    ''' property reports whether the matching server exists, and each plain property returns it.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsDocumentEditor() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' The flag is read from Instances on every access and nothing is cached here. Check it
        ' before reading DocumentEditor to learn whether an editor is present at that moment.
        Return Instances.IsDocumentEditor
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property DocumentEditor() As GH_DocumentEditor
      <System.Diagnostics.DebuggerStepThrough()> _
        Get
        ' This returns the editor Instances holds at the time of the call. Two reads can return
        ' different objects if Instances replaces its editor between them.
        Return Instances.DocumentEditor
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub DocumentEditorFadeOut()
      ' Fade out and fade in are separate calls into Instances. This class does not record which
      ' one ran last, so pairing them is up to the caller.
      Instances.DocumentEditorFadeOut()
    End Sub

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub DocumentEditorFadeIn()
      ' Like DocumentEditorFadeOut, this is a direct call with no logic added on this side.
      Instances.DocumentEditorFadeIn()
    End Sub

#End Region

#Region "GH_CursorServer Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsCursorServer() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' Like IsDocumentEditor, this reports on the cursor server afresh each time it is read.
        Return Instances.IsCursorServer
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property CursorServer() As GH_CursorServer
      <System.Diagnostics.DebuggerStepThrough()> _
       Get
        ' The cursor server is looked up in Instances per access. A caller that stores the result
        ' keeps the object that was current when it was read.
        Return Instances.CursorServer
      End Get
    End Property

#End Region

#Region "GH_ComponentServer Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsComponentServer() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' Use this flag with ComponentServer: read the flag first, then the property, both taken
        ' live from Instances.
        Return Instances.IsComponentServer
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property ComponentServer() As GH_ComponentServer
      <System.Diagnostics.DebuggerStepThrough()> _
       Get
        ' The component server comes from Instances on each read. Nothing is stored in this class,
        ' which has no fields at all.
        Return Instances.ComponentServer
      End Get
    End Property

#End Region

#Region "GH_MarkovChain Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsMarkovChain() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' This follows the same Is* pattern as the other regions. It answers for the Markov chain
        ' object held by Instances.
        Return Instances.IsMarkovChain
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property MarkovChain() As GH_MarkovChain
      <System.Diagnostics.DebuggerStepThrough()> _
       Get
        ' This returns the Markov chain object Instances holds at the moment of the call.
        Return Instances.MarkovChain
      End Get
    End Property

#End Region

#Region "GH_DocumentServer Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsDocumentServer() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' This is the presence flag for the document server, read live from Instances.
        Return Instances.IsDocumentServer
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property DocumentServer() As GH_DocumentServer
      <System.Diagnostics.DebuggerStepThrough()> _
       Get
        ' The document server is fetched per access, so the property always reflects what
        ' Instances currently exposes.
        Return Instances.DocumentServer
      End Get
    End Property

#End Region

#Region "GH_DocumentAssociations Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsDocumentAssociationServer() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' This is the presence flag for the document association server, forwarded to Instances
        ' without change.
        Return Instances.IsDocumentAssociationServer
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property DocumentAssociationServer() As GH_DocumentAssociations
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' This returns the association server from Instances. Its type is GH_DocumentAssociations,
        ' matching the Instances member it reads.
        Return Instances.DocumentAssociationServer
      End Get
    End Property


#End Region

#Region "GH_MRU_Server Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property IsMruServer() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' This is the presence flag for the MRU server. Check it before reading MruServer.
        Return Instances.IsMruServer
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property MruServer() As MRU.GH_MRU_Server
      <System.Diagnostics.DebuggerStepThrough()> _
       Get
        ' The MRU server is reached through the MRU namespace type and returned exactly as
        ' Instances provides it.
        Return Instances.MruServer
      End Get
    End Property

#End Region

#Region "ShowBanner"

    ''' <summary>
    ''' Friend, so visible only inside this assembly. It reads and writes Instances.AutoShowBanner
    ''' directly.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Friend Shared Property ShowBanner() As Boolean
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' Get and Set act on the same Instances.AutoShowBanner value. A value written here is seen
        ' at once through Instances, and the reverse, because nothing is held locally.
        Return Instances.AutoShowBanner
      End Get
      <System.Diagnostics.DebuggerStepThrough()> _
      Set(ByVal value As Boolean)
        ' The new value goes straight to Instances without validation. Any effect on when the
        ' banner appears depends on how Instances uses AutoShowBanner.
        Instances.AutoShowBanner = value
      End Set
    End Property

#End Region

#Region "ActiveCanvas"

    ''' <summary>
    ''' May return Nothing, and UnloadGrasshopper checks for that before using it.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property ActiveCanvas() As GH_Canvas
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' The active canvas is looked up on each read. A caller that keeps the reference keeps the
        ' canvas that was active when it was read, even if another becomes active later.
        Return Instances.ActiveCanvas
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub InvalidateCanvas()
      ' This is forwarded unchanged. Whether invalidating differs from a full redraw is decided by
      ' Instances, not here.
      Instances.InvalidateCanvas()
    End Sub

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub RedrawCanvas()
      ' RegenCanvas also reaches this same Instances call, so the two names behave identically.
      Instances.RedrawCanvas()
    End Sub

    ''' <summary>
    ''' Forwards to Instances.RedrawCanvas, the same target as RedrawCanvas.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub RegenCanvas()
      Instances.RedrawCanvas()
    End Sub

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub RedrawAll()
      ' This is forwarded to Instances.RedrawAll. RegenAll below calls the same method, so either
      ' name gives the same result.
      Instances.RedrawAll()
    End Sub

    ''' <summary>
    ''' Forwards to Instances.RedrawAll, the same target as RedrawAll.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub RegenAll()
      Instances.RedrawAll()
    End Sub

#End Region

#Region "Folder Paths"

    ''' <summary>
    ''' Folder paths come straight from the Folders class.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Folders class")> _
    Public Shared ReadOnly Property PluginDirectory() As String
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' Each folder property reads Folders on every access. The path returned is whatever
        ' Folders reports at that time, not one captured when this class was first used.
        Return Folders.PluginFolder
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Folders class")> _
    Public Shared ReadOnly Property ToolsDirectory() As String
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' This returns Folders.PluginFolder, the same value PluginDirectory returns.
        Return Folders.PluginFolder
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Folders class")> _
    Public Shared ReadOnly Property DesktopDirectory() As String
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' The desktop path is read from Folders.Desktop on each call.
        Return Folders.Desktop
      End Get
    End Property

    <Obsolete("This method has been superceded by a method in the Folders class")> _
    Public Shared ReadOnly Property SettingsDirectory() As String
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' The settings folder path is read from Folders.SettingsFolder on each call. No path
        ' building is done in this class.
        Return Folders.SettingsFolder
      End Get
    End Property

#End Region

#Region "GH_SettingsServer Instance"

    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared ReadOnly Property Settings() As GH_SettingsServer
      <System.Diagnostics.DebuggerStepThrough()> _
      Get
        ' The settings server is fetched from Instances on every read. Repeated reads reach
        ' whatever object Instances holds at those moments.
        Return Instances.Settings
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the array from Instances.MyTypes unchanged.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Function MyTypes() As Type()
      ' This is a Function rather than a property, matching the Instances member it calls. The
      ' array it gives back comes from that call alone.
      Return Instances.MyTypes()
    End Function

    ''' <summary>
    ''' LoadGrasshopper also makes this call before anything else that depends on culture.
    ''' </summary>
    <Obsolete("This method has been superceded by a method in the Instances class")> _
    Public Shared Sub EnforceInvariantCulture()
      ' The culture change comes entirely from Instances.EnforceInvariantCulture. This wrapper
      ' adds no checks and no ordering of its own.
      Instances.EnforceInvariantCulture()
    End Sub

  End Class

End Namespace
