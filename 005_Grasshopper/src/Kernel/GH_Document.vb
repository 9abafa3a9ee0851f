Imports System.ComponentModel
Imports System.Threading
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo
Imports Rhino.Display
Imports Rhino.UI

Namespace Grasshopper.Kernel
  ''' <summary>
  ''' Definition documents are the pivotal component of the Grasshopper infrastructure. All components reside inside a definition document, and grasshopper.exe only contains one active definition document at any given time.
  ''' </summary>
  <DebuggerDisplay("{DisplayName}")>
  Partial Public NotInheritable Class GH_Document
    Implements GH_ISerializable
    Implements IDisposable
    Implements IComparable(Of GH_Document)
    Implements IGH_DebugDescription
#Region "members"
    Dim m_ActiveDoc As Boolean

    ''' <summary>
    ''' This is shared by every definition document. It is read once when the type initialises, so
    ''' it can be Nothing until the host creates or opens a document.
    ''' </summary>
    Private Shared m_RhinoDocument As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc


#End Region

#Region "properties"
    Public Property ActiveDoc As Boolean
      Get
        Return m_ActiveDoc
      End Get
      Set(value As Boolean)
        m_ActiveDoc = value
      End Set
    End Property

    Public ReadOnly Property RhinoDocument As Rhino.RhinoDoc
      Get
        Return m_RhinoDocument
      End Get
    End Property

#End Region

#Region "constructor, destructor, serialization"
    ''' <summary>
    ''' The shared constructor keeps RhinoDocument in step with the host. A new document always
    ''' replaces it. An opened file replaces it only when the open is neither a merge nor a
    ''' reference, so importing into the current document leaves the tracked document unchanged.
    ''' These handlers are never removed.
    ''' </summary>
    Shared Sub New()
      AddHandler Rhino.RhinoDoc.NewDocument, Sub(s, a) m_RhinoDocument = a.Document
      AddHandler Rhino.RhinoDoc.BeginOpenDocument, Sub(s, a)
                                                     If Not a.Merge AndAlso Not a.Reference Then
                                                       m_RhinoDocument = a.Document
                                                     End If
                                                   End Sub
    End Sub

    ''' <summary>
    ''' Each instance takes the next value from the shared counter, so the first document created
    ''' gets RuntimeID 0.
    ''' </summary>
    Public Sub New()
      m_runtimeId = runtimeCounter
      runtimeCounter += Convert.ToUInt64(1)

      ' These are shared pipeline events, so each handler keeps this document reachable until
      ' Dispose removes it. Any handler added here must also be removed in Dispose.
      AddHandler DisplayPipeline.CalculateBoundingBoxZoomExtents, AddressOf PreviewCalculateZoomExtents
      AddHandler DisplayPipeline.CalculateBoundingBox, AddressOf PreviewCalculateBoundingBox
      AddHandler DisplayPipeline.PreDrawObjects, AddressOf PreviewDrawWires
      AddHandler DisplayPipeline.PreDrawTransparentObjects, AddressOf PreviewDrawMeshes
      AddHandler DisplayPipeline.DrawForeground, AddressOf PreviewDrawForeground

      ' Create the render queue here, because the Owner and PreviewMode setters dereference
      ' m_renderQueue without a null check.
      m_renderQueue = New GH_DocumentRenderMeshProvider(Me)
      m_eventServer = New GH_DocumentEventServer(Me) With {.Enabled = True}
    End Sub

    ''' <summary>
    ''' Duplicates a document by copying it to the local clipboard and pasting it back. Returns
    ''' Nothing on any failure, including an exception.
    ''' </summary>
    Public Shared Function DuplicateDocument(doc As GH_Document) As GH_Document
      If doc Is Nothing Then
        Throw New ArgumentNullException(NameOf(doc))
      End If

      Try
        Dim io         As New GH_DocumentIO(doc)

        If Not io.Copy(GH_ClipboardType.Local) Then Return Nothing
        ' Clear the target so the paste builds a new document instead of pasting back into the
        ' source.
        io.Document = Nothing
        If Not io.Paste(GH_ClipboardType.Local) Then Return Nothing

        Return If(io.Document, Nothing)
      Catch ex As Exception
        Return Nothing
      End Try
    End Function

    ''' <summary>
    ''' Dispose this definition and all resources associated with it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Private m_disposed As Boolean = False
    ''' <summary>
    ''' Runs once; later calls see m_disposed and do nothing. Only the disposing path releases
    ''' anything.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
      If Not m_disposed Then
        If disposing Then

          ' Detach from the display pipeline first, so the viewport stops calling into a document
          ' that is being torn down.
          RemoveHandler DisplayPipeline.CalculateBoundingBoxZoomExtents, AddressOf PreviewCalculateZoomExtents
          RemoveHandler DisplayPipeline.CalculateBoundingBox, AddressOf PreviewCalculateBoundingBox
          RemoveHandler DisplayPipeline.PreDrawObjects, AddressOf PreviewDrawWires
          RemoveHandler DisplayPipeline.PreDrawTransparentObjects, AddressOf PreviewDrawMeshes
          RemoveHandler DisplayPipeline.DrawForeground, AddressOf PreviewDrawForeground

          ' Stop the timer before disposing it, so no schedule tick runs against a disposed
          ' document.
          m_scheduleTimer.Change(Timeout.Infinite, Timeout.Infinite)
          m_scheduleTimer.Dispose()
          m_scheduleDelay = ScheduleInactive

          m_owner = Nothing
          m_nested = False
          m_enabled = False
          m_context = GH_DocumentContext.Close
          m_previewMode = GH_PreviewMode.Disabled
          m_properties = Nothing
          m_author = Nothing

          ' ClearReferenceTable uses m_eventServer, so this must run before the event server is
          ' set to Nothing further down.
          ClearReferenceTable()
          DestroyAttributeCache()
          DestroyObjectTable()
          DestroyPreviewCaches()
          DestroyPreviewMeshes()

          ' Pass a snapshot, because removing objects changes m_objects.
          RemoveObjects(m_objects.ToArray, False)

          If (m_thumbnail IsNot Nothing) Then
            m_thumbnail.Dispose()
            m_thumbnail = Nothing
          End If
          If (m_eventServer IsNot Nothing) Then
            m_eventServer.Enabled = False
            m_eventServer = Nothing
          End If
          If (m_undoServer IsNot Nothing) Then
            m_undoServer.Clear()
            m_undoServer = Nothing
          End If
          If (m_previewMeshParams IsNot Nothing) Then
            m_previewMeshParams.Dispose()
            m_previewMeshParams = Nothing
          End If
          If (m_drawList IsNot Nothing) Then
            m_drawList.Clear()
            m_drawList = Nothing
          End If
          If (m_attsList IsNot Nothing) Then
            m_attsList.Clear()
            m_attsList = Nothing
          End If
          If (m_renderQueue IsNot Nothing) Then
            m_renderQueue.Dispose()
            m_renderQueue = Nothing
          End If

        End If

        m_disposed = True
      End If
    End Sub

    Public Overrides Function ToString() As String
      Return DisplayName
    End Function
#End Region
    Private m_eventServer As GH_DocumentEventServer

    Public ReadOnly Property EventServer As GH_DocumentEventServer
      Get
        Return m_eventServer
      End Get
    End Property

    Public Sub ClearReferenceTable()
      ' Needs the event server, which Dispose sets to Nothing.
      m_eventServer.ClearGuidTable()
    End Sub

#Region "state server"
    Private m_stateServer As GH_StateServer
    ''' <summary>
    ''' State server for this document. The state server is used to track document and object modifications and changes on a per-solution basis.
    ''' </summary>
    Public ReadOnly Property StateServer As GH_StateServer
      Get
        If (m_stateServer Is Nothing) Then
          m_stateServer = New GH_StateServer(Me)
        End If
        Return m_stateServer
      End Get
    End Property

#End Region

#Region "Remote Control Panel Layout"
    Private ReadOnly _rcpLayout As New GUI.RemotePanel.RcpLayout(Me)

    Public ReadOnly Property RemotePanelLayout As GUI.RemotePanel.RcpLayout
      Get
        Return _rcpLayout
      End Get
    End Property

#If REMOTE_PANEL Then
    Friend ReadOnly Property RemoteControlPanel As GUI.RemotePanel.RemoteControlPanel
      Get
        ' RhinoDocument can be Nothing, for example before the host has a document, so there is no
        ' panel to look up.
        If RhinoDocument Is Nothing Then Return Nothing
        Return TryCast(
          Panels.GetPanel(Grasshopper.Instances.GrasshopperPluginId, RhinoDocument),
          GUI.RemotePanel.RemoteControlPanel
        )
      End Get
    End Property
#End If
#End Region

#Region "document constants"
    Private m_constantServer As SortedDictionary(Of String, GH_Variant)

    ''' <summary>
    ''' Manage document constants for this document.
    ''' </summary>
    Public ReadOnly Property ConstantServer As SortedDictionary(Of String, GH_Variant)
      Get
        If Me.m_constantServer Is Nothing Then
          ' The comparer is case-insensitive, so "Pi" and "PI" name the same constant. Constants
          ' are kept in sorted key order.
          Me.m_constantServer = New SortedDictionary(Of String, GH_Variant)(New GH_CaseInsensitiveStringComparer)
        End If
        Return Me.m_constantServer
      End Get
    End Property

    ''' <summary>
    ''' Define a (new) document constant or redefine an existing document constant.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="value"></param>
    Public Sub DefineConstant(name As String, value As GH_Variant)
      ' A null or empty name is ignored without error. A null value is stored as an empty
      ' GH_Variant.
      If (String.IsNullOrEmpty(name)) Then Return
      If (value Is Nothing) Then value = New GH_Variant

      ' Remove and Add, rather than assigning through the indexer, so the stored key takes the
      ' spelling of the new name.
      If Me.ConstantServer.ContainsKey(name) Then Me.ConstantServer.Remove(name)
      Me.ConstantServer.Add(name, value)
    End Sub

    ''' <summary>
    ''' Create an expression parser and initialize it with document constants.
    ''' </summary>
    ''' <returns></returns>
    Public Function CreateExpressionParser() As GH_ExpressionParser
      Dim parser As New GH_ExpressionParser
      ' Read the field, not the property, so that parsing does not create an empty constant table.
      If (Me.m_constantServer IsNot Nothing) Then
        For Each pair In Me.m_constantServer
          parser.AddVariableEx(pair.Key, pair.Value)
        Next
      End If
      Return parser
    End Function

#End Region

#Region "comment / thumbnail"
    Private m_thumbnail As Bitmap = Nothing
    ''' <summary>
    ''' Represents the File or Document thumbnail.
    ''' </summary>
    Public Property Thumbnail() As Bitmap
      Get
        Return m_thumbnail
      End Get
      Set
        m_thumbnail = Value
      End Set
    End Property
#End Region

#Region "undo"
    Private m_undoServer As GH_UndoServer

    ''' <summary>
    ''' Manage the Undo database and command queue for this document
    ''' </summary>
    Public ReadOnly Property UndoServer() As GH_UndoServer
      Get
        If m_undoServer Is Nothing Then
          m_undoServer = New GH_UndoServer(Me)
        End If
        Return m_undoServer
      End Get
    End Property

    ''' <summary>
    ''' Creates a new <see cref="GH_UndoUtil">GH_UndoUtil</see> object.
    ''' </summary>
    Public ReadOnly Property UndoUtil As GH_UndoUtil
      Get
        ' Each access returns a new GH_UndoUtil.
        Return New GH_UndoUtil(Me)
      End Get
    End Property

    ''' <summary>
    ''' Undo the last recorded action but do *not* solve the definition.
    ''' Note that you will need to call <see cref="NewSolution"/> before the new results appear.
    ''' </summary>
    ''' <returns>True on success.</returns>
    Public Function Undo() As Boolean
      If (UndoServer Is Nothing) Then Return False
      ' With nothing to undo, return False without touching the undo state.
      If (UndoServer.UndoCount = 0) Then Return False

      Try
        UndoServer.PerformUndo()
        Return True
      Catch ex As Exception
        ' Failures are reported through Tracing.Assert and returned as False; they are not
        ' rethrown.
        Call Tracing.Assert(New Guid("{D31C6F49-45FF-45bd-B4BA-B52F2DEDCD09}"), "Undo failed: " & ex.Message)
        Return False
      End Try
    End Function


    ''' <summary>
    ''' Redo the last Undo action but do *not* solve the definition.
    ''' Note that you will need to call <see cref="NewSolution"/> before the new results appear.
    ''' </summary>
    ''' <returns>True on success.</returns>
    Public Function Redo() As Boolean
      If (UndoServer Is Nothing) Then Return False
      If (UndoServer.RedoCount = 0) Then Return False

      Try
        UndoServer.PerformRedo()
        Return True
      Catch ex As Exception
        Call Tracing.Assert(New Guid("{D31C6F49-45FF-45bd-B4BA-B52F2DEDCD09}"), "Redo failed: " & ex.Message)
        Return False
      End Try
    End Function
#End Region

#Region "auto save"
    Private m_autoSave As String
    Private m_autoSaveBackup As String
    Private m_autoSaveLastId As Guid = Guid.Empty

    Public Shared Function AutoSaveFileName(filename As String) As String
      If (filename Is Nothing) Then Throw New ArgumentNullException(NameOf(filename))
      If (filename.Length = 0) Then Throw New ArgumentException("invalid filename")

      Dim safe As Guid = GH_Convert.StringToGuid(filename)
      ' The autosave name is always a Guid string plus ".gh". No characters from the original path
      ' appear in it.
      Return safe.ToString() + ".gh"
    End Function

    Public Function AutoSave(trigger As GH_AutoSaveTrigger) As Boolean
      Return Me.AutoSave(trigger, Guid.Empty)
    End Function

    Public Function AutoSave(trigger As GH_AutoSaveTrigger, id As Guid) As Boolean
      ' Owned documents never autosave. A document also needs a file path and a trigger that the
      ' autosave settings allow.
      If (Me.Owner IsNot Nothing) Then Return False
      If (Not GH_AutoSaveSettings.AutosaveFilter(trigger)) Then Return False
      If (Not Me.IsFilePathDefined) Then Return False
      ' Skip a repeat of the last successful non-empty id. Guid.Empty never counts as a repeat.
      If (id <> Guid.Empty AndAlso Me.m_autoSaveLastId = id) Then Return False

      Try
        Dim autosave_filename As String = GH_Document.AutoSaveFileName(Me.FilePath)
        ' The folder and the file name are joined directly, so AutoSaveFolder must end with a
        ' separator.
        autosave_filename = String.Format("{0}{1}", Folders.AutoSaveFolder, autosave_filename)

        Dim archive As New GH_IO.Serialization.GH_Archive() With {.Path = autosave_filename}
        If (Not archive.AppendObject(Me, "Definition")) Then Return False

        ' Move the previous autosave to a .ghbak file before overwriting it. If the write fails or
        ' throws, the backup stays on disk.
        Me.CreateAutoSaveBackup()
        If (Not archive.WriteToFile(autosave_filename, True, False)) Then Return False
        ' Delete the backup only after the write has succeeded.
        Me.DestroyAutoSaveBackup()

        ' If the autosave name changed, for example because the document was saved under a new
        ' path, delete the old file. Delete errors are ignored.
        If Me.m_autoSave IsNot Nothing AndAlso Not GH_FilePathUtils.PathComparer.Equals(Me.m_autoSave, autosave_filename) Then
          Try
            System.IO.File.Delete(Me.m_autoSave)
          Catch ex2 As Exception
          End Try
        End If
        Me.m_autoSave = autosave_filename

        Dim editor As GUI.GH_DocumentEditor = Instances.DocumentEditor
        If (editor IsNot Nothing) Then
          editor.SetStatusBarEvent(New GH_RuntimeMessage("Autosave complete", GH_RuntimeMessageLevel.Remark, Nothing))
        End If

        ' Record the id only on success, so a failed attempt with the same id can run again.
        Me.m_autoSaveLastId = id

        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>Removes any left over auto save files.</summary>
    Public Sub DestroyAutoSaveFiles()
      Me.DestroyAutoSaveBackup()

      Try
        If Not String.IsNullOrEmpty(Me.m_autoSave) Then System.IO.File.Delete(Me.m_autoSave)
      Catch ex As Exception
        Dim msg As String = ex.Message
      End Try
    End Sub

    Private Sub CreateAutoSaveBackup()
      If (Me.Owner IsNot Nothing) Then Return

      ' File.Move throws if the target exists, so remove any backup this document still tracks
      ' first.
      Me.DestroyAutoSaveBackup()

      Try
        ' A backup is made only when a previous autosave file exists on disk.
        If Me.m_autoSave Is Nothing Then Return
        If (Not System.IO.File.Exists(Me.m_autoSave)) Then Return

        ' For example, "dir\name.gh" becomes "dir\name.ghbak", in the same folder.
        Me.m_autoSaveBackup = String.Format("{0}\{1}.ghbak", System.IO.Path.GetDirectoryName(Me.m_autoSave), System.IO.Path.GetFileNameWithoutExtension(Me.m_autoSave))
        System.IO.File.Move(Me.m_autoSave, Me.m_autoSaveBackup)
      Catch ex As Exception
      End Try
    End Sub
    Private Sub DestroyAutoSaveBackup()
      If (Me.m_autoSaveBackup IsNot Nothing) Then
        Try
          System.IO.File.Delete(Me.m_autoSaveBackup)
        Catch ex As Exception
        End Try
        ' Forget the backup path even if the delete failed.
        Me.m_autoSaveBackup = Nothing
      End If
    End Sub

#End Region

#Region "profiler"
    Private m_profiler As GH_ProfilerMode

    Public Property Profiler() As GH_ProfilerMode
      Get
        Return Me.m_profiler
      End Get
      Set
        Me.m_profiler = value
      End Set
    End Property
#End Region

#Region "owner"
    Dim m_owner As IGH_DocumentOwner

    ''' <summary>
    ''' <para>Gets or sets the owner of this document.</para>
    ''' <para>Owners must adhere to the <see cref="IGH_DocumentOwner">IGH_DocumentOwner</see> interface.</para>
    ''' <para>When a definition has an owner, certain aspects of preview and solution are disabled.</para>
    ''' </summary>
    Public Property Owner As IGH_DocumentOwner
      Get
        Return Me.m_owner
      End Get
      Set
        ' Owner and PreviewMode both write m_renderQueue.Enabled, so whichever was set last
        ' decides.
        Me.m_owner = Value

        ' Disable rendermeshprovider for objects which have an owner
        Me.m_renderQueue.Enabled = (Value Is Nothing)
      End Set
    End Property
#End Region

#Region "settings"
  Private m_nested   As Boolean = False
  Private m_enabled  As Boolean = False

    ''' <summary>
    ''' Gets or sets whether this document is nested. Nested documents do not have Hit tests, MenuUI layer, and sketch pad.
    ''' </summary>
    Public Property Nested() As Boolean
      Get
        Return Me.m_nested
      End Get
      Set
        Me.m_nested = Value
      End Set
    End Property

    Public Property Enabled() As Boolean
      Get
        Return Me.m_enabled
      End Get
      Set
        ' OnEnabledChanged fires only when the value actually changes.
        If Me.m_enabled = Value Then Return
        Me.m_enabled = Value
        OnEnabledChanged()
      End Set
    End Property

    Friend m_in_command As Rhino.Commands.Command

    Public Function RunningAsCommand() As Rhino.Commands.Command
      Return m_in_command
    End Function

    Private m_force_preview As Boolean
    ''' <summary>
    ''' Keeps the previews of this document on while no editor shows it (players, remote panel).
    ''' </summary>
    Public Sub ForcePreview(ByVal force As Boolean)
      m_force_preview = force
    End Sub
    Public Function ForcePreviewEnabled() As Boolean
      Return m_force_preview
    End Function

    ''' <summary>
    ''' Lets the user pick the preview colours of this document.
    ''' </summary>
    Public Sub ShowPreviewSettings()
      Using dlg As New GUI.GH_DocumentPreviewSettings()
        dlg.NormalColour = PreviewColour
        dlg.SelectedColour = PreviewColourSelected
        If dlg.ShowDialog(Instances.DocumentEditor) <> DialogResult.OK Then Return
        PreviewColour = dlg.NormalColour
        PreviewColourSelected = dlg.SelectedColour
      End Using
      RedrawPreviews(False)
    End Sub
#End Region

#Region "context"
    Dim m_context      As GH_DocumentContext = GH_DocumentContext.None

    ''' <summary>
    ''' Gets or sets the document context.
    ''' </summary>
    Public Property Context() As GH_DocumentContext
      Get
        Return Me.m_context
      End Get
      Set
        ' Setting the same context again does nothing. Otherwise every object is told about the
        ' new context before the document-level event fires.
        If Me.m_context = Value Then Return

        Me.m_context = Value
        For Each obj As IGH_DocumentObject In Me.m_objects
          obj.DocumentContextChanged(Me, Me.m_context)
        Next
        Me.OnContextChanged()
      End Set
    End Property
#End Region

#Region "runtime"
    Private Shared runtimeCounter As UInt64 = 0
    Private ReadOnly m_runtimeId As UInt64

    ''' <summary>Get the document runtime ID.</summary>
    Public ReadOnly Property RuntimeID() As UInt64
      Get
        Return Me.m_runtimeId
      End Get
    End Property
#End Region

#Region "identity"
    Dim m_documentId   As Guid = Guid.NewGuid()

    ''' <summary>Get the Document ID</summary>
    Public ReadOnly Property DocumentID() As Guid
      Get
        Return m_documentId
      End Get
    End Property

    Friend Sub SetDocumentID(id As Guid)
      m_documentId = id
    End Sub

    Public Function CompareTo(other As GH_Document) As Integer Implements IComparable(Of GH_Document).CompareTo
      ' Nothing sorts before any document.
      If other Is Nothing Then Return 1

      'Compare their Document ID
      Dim result As Integer
      ' IDs come from Guid.NewGuid, so they usually decide the order. The later steps only matter
      ' when two documents share an ID, for example after SetDocumentID.
      result = Me.m_documentId.CompareTo(other.m_documentId)
      If (result <> 0) Then Return result

      'Compare their object count
      result = Me.ObjectCount.CompareTo(other.ObjectCount)
      If (result <> 0) Then Return result

      'Compare their file paths.
      If (Me.m_filepath IsNot Nothing) Then
        If other.m_filepath IsNot Nothing Then
          ' String.CompareTo is case-sensitive and culture-aware. A document with a file path
          ' sorts after one without.
          result = Me.m_filepath.CompareTo(other.m_filepath)
          If (result <> 0) Then Return result
        Else
          Return 1
        End If
      ElseIf other.m_filepath IsNot Nothing Then
        Return -1
      End If

      'Compare the instance GUIDs (of components).
      For i As Integer = 0 To Me.Objects.Count - 1
        ' Both documents have the same object count here, so indexing other.Objects by i stays in
        ' range.
        Dim a As Guid = Me.Objects(i).ComponentGuid
        Dim b As Guid = other.Objects(i).ComponentGuid

        result = a.CompareTo(b)
        If (result <> 0) Then Return result
      Next

      Return 0
    End Function
#End Region

#Region "preview"
  Dim m_previewMode    As GH_PreviewMode = GH_PreviewMode.Shaded
  Dim m_previewFilter  As GH_PreviewFilter = GH_PreviewFilter.None

    Public Property PreviewMode() As GH_PreviewMode
      Get
        Return Me.m_previewMode
      End Get
      Set
        If Me.m_previewMode = Value Then Return

        Me.m_previewMode = Value
        ' Disabled preview turns off the render mesh provider; any other mode turns it back on.
        Me.m_renderQueue.Enabled = (Value <> GH_PreviewMode.Disabled)

        Me.OnSettingsChanged(GH_DocumentSettings.Preview)
      End Set
    End Property
    Public Property PreviewFilter() As GH_PreviewFilter
      Get
        Return Me.m_previewFilter
      End Get
      Set
        If Me.m_previewFilter = Value Then Return

        Me.m_previewFilter = Value
        Me.OnSettingsChanged(GH_DocumentSettings.Preview)
        ' Drop the preview caches so they are rebuilt under the new filter.
        Me.DestroyPreviewCaches()
      End Set
    End Property
#End Region

#Region "properties"
  Private m_properties As GH_DocumentProperties

    ''' <summary>
    ''' Gets the document properties.
    ''' The properties handle the Name, Date, Content Hash, etc... of your file.
    ''' </summary>
    Public ReadOnly Property Properties() As GH_DocumentProperties
      Get
        If Me.m_properties Is Nothing Then Me.m_properties = New GH_DocumentProperties
        Return Me.m_properties
      End Get
    End Property

    ''' <summary>
    ''' Archive version that this file was loaded from.
    ''' </summary>
    Friend m_archive_location       As String                  = Nothing
    Friend m_archive_version        As GH_IO.Types.GH_Version  = Nothing

    ''' <summary>
    ''' The author is taken from the central settings when the document is constructed. Later
    ''' changes to those settings do not reach it.
    ''' </summary>
    Dim m_author As IGH_Author = CentralSettings.AuthorDetails

    ''' <summary>
    ''' Gets the document author.
    ''' </summary>
    Public ReadOnly Property Author As IGH_Author
      Get
        Return m_author
      End Get
    End Property
#End Region

#Region "value lists"
  Private _valueTable As GH_SettingsServer

    ''' <summary>Initialize a SettingsServer.</summary>
    Public ReadOnly Property ValueTable As GH_SettingsServer
      Get
        Dim val = Me._valueTable
        If val Is Nothing Then
          ' Created lazily under a new random name. A new table is therefore never shared with
          ' another document.
          val = New GH_SettingsServer(Guid.NewGuid.ToString, False)
          Me._valueTable = val
        End If
        Return val
      End Get
    End Property
#End Region

#Region "objects"
    ReadOnly m_objects As New List(Of IGH_DocumentObject)
    ReadOnly m_previewObjects As New List(Of IGH_CustomPreviewObject)
    Private m_objCache As SortedDictionary(Of Guid, IGH_DocumentObject)
    Dim m_attributeTable As List(Of IGH_Attributes)

    ''' <summary>
    ''' Moves the object in the drawing order, where later objects are drawn on top: to the front or
    ''' the back, or one step forwards or backwards.
    ''' </summary>
    Public Sub ArrangeObject(ByVal obj As IGH_DocumentObject, ByVal arrange As GH_Arrange)
      Dim index As Integer = m_objects.IndexOf(obj)
      If index < 0 Then Return
      Dim target As Integer = index
      Select Case arrange
        Case GH_Arrange.MoveToFront : target = m_objects.Count - 1
        Case GH_Arrange.MoveForwards : target = Math.Min(index + 1, m_objects.Count - 1)
        Case GH_Arrange.MoveToBack : target = 0
        Case GH_Arrange.MoveBackwards : target = Math.Max(index - 1, 0)
      End Select
      If target = index Then Return
      m_objects.RemoveAt(index)
      m_objects.Insert(target, obj)
      DestroyObjectTable()
    End Sub

    Private Sub RegisterObjectEvents(obj As IGH_DocumentObject)
      ' Unregister first, so registering the same object twice does not attach duplicate handlers.
      UnregisterObjectEvents(obj)
      AddHandler obj.PingDocument, AddressOf DocObjectPingDocument
      AddHandler obj.ObjectChanged, AddressOf DocObjectChanged
      AddHandler obj.DisplayExpired, AddressOf DocObjDisplayExpired
      AddHandler obj.PreviewExpired, AddressOf DocObjPreviewExpired
      AddHandler obj.SolutionExpired, AddressOf DocObjSolutionExpired
      AddHandler obj.AttributesChanged, AddressOf DocObjAttributesChanged
    End Sub

    Private Sub UnregisterObjectEvents(obj As IGH_DocumentObject)
      RemoveHandler obj.PingDocument, AddressOf DocObjectPingDocument
      RemoveHandler obj.ObjectChanged, AddressOf DocObjectChanged
      RemoveHandler obj.DisplayExpired, AddressOf DocObjDisplayExpired
      RemoveHandler obj.PreviewExpired, AddressOf DocObjPreviewExpired
      RemoveHandler obj.SolutionExpired, AddressOf DocObjSolutionExpired
      RemoveHandler obj.AttributesChanged, AddressOf DocObjAttributesChanged
    End Sub

    Private Sub RegisterAllObjectsEvents()
      UnregisterAllObjectsEvents()
      For Each obj As IGH_DocumentObject In Objects
        RegisterObjectEvents(obj)
      Next
    End Sub

    Private Sub UnregisterAllObjectsEvents()
      For Each obj As IGH_DocumentObject In Objects
        UnregisterObjectEvents(obj)
      Next
    End Sub

    Private Sub DocObjectPingDocument(sender As Object, e As GH_PingDocumentEventArgs)
      ' The first document to answer a ping claims it. A second answer is reported through
      ' Tracing.Assert and still overwrites e.Document.
      If e.Document IsNot Nothing Then
        Tracing.Assert(New Guid("{12D522A8-CC3E-477e-AFF2-9D4448B7A8AE}"), "PingDocument event already handled once")
      End If
      e.Document = Me
    End Sub
#End Region

#Region "add/remove objects"
    Private m_filepath            As String
    Private m_modified            As Boolean = False

    Public Shared ReadOnly IgnoredUnknowns As New HashSet(Of System.Guid)

    ''' <summary>
    ''' If True, the document is free to raise events.
    ''' </summary>
    Dim m_raiseEvents    As Boolean = True
#End Region

#Region "events"

#End Region

#Region "colours"
    ''' <summary>
    ''' Read once from the settings when the type initialises. The fallback uses alpha 100 of 255,
    ''' roughly 39% opaque: red for normal and green for selected.
    ''' </summary>
    Private Shared m_defaultPreviewColour            As Color = Instances.Settings.GetValue("DefaultPreviewColour", Color.FromArgb(100, 150, 0, 0))
    Private Shared m_defaultPreviewColourSelected    As Color = Instances.Settings.GetValue("DefaultPreviewColourSelected", Color.FromArgb(100, 0, 150, 0))

    Public Shared Event DefaultPreviewColourChanged         As DefaultPreviewColourChangedEventHandler
    Public Shared Event DefaultSelectedPreviewColourChanged As DefaultSelectedPreviewColourChangedEventHandler

    ''' <summary>
    ''' Gets or sets the preview colour new documents start with. Setting it stores it in the
    ''' settings and raises DefaultPreviewColourChanged.
    ''' </summary>
    Public Shared Property DefaultPreviewColour As Color
      Get
        Return m_defaultPreviewColour
      End Get
      Set(value As Color)
        If m_defaultPreviewColour = value Then Return
        m_defaultPreviewColour = value
        Instances.Settings.SetValue("DefaultPreviewColour", value)
        RaiseEvent DefaultPreviewColourChanged(value)
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the selected preview colour new documents start with.
    ''' </summary>
    Public Shared Property DefaultSelectedPreviewColour As Color
      Get
        Return m_defaultPreviewColourSelected
      End Get
      Set(value As Color)
        If m_defaultPreviewColourSelected = value Then Return
        m_defaultPreviewColourSelected = value
        Instances.Settings.SetValue("DefaultPreviewColourSelected", value)
        RaiseEvent DefaultSelectedPreviewColourChanged(value)
      End Set
    End Property
#End Region

#Region "preview"
    Private m_renderQueue       As GH_DocumentRenderMeshProvider
    ''' <summary>
    ''' Color is a value type, so each document copies the default at construction, and later
    ''' default changes do not reach existing documents.
    ''' </summary>
    Private m_previewColour     As Color = DefaultPreviewColour            'This is the definitive Colour of the document
    Private m_previewColourSelected As Color = DefaultSelectedPreviewColour

    Dim m_previewMeshType    As GH_PreviewMesh = GH_PreviewMesh.LowQuality
    Dim m_previewMeshParams  As Rhino.Geometry.MeshingParameters
    Dim m_clippingBox        As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
    Dim m_drawList           As List(Of IGH_PreviewObject)
    Dim m_attsList           As List(Of IGH_Attributes)
    Friend InGet             As Boolean = False
    Friend FadeOut           As Boolean = False
    <EditorBrowsable(EditorBrowsableState.Never)>
    <DebuggerBrowsable(DebuggerBrowsableState.Never)>
    Friend Shared PreviewLocked As Boolean = False
    Dim _forcedPreview       As Boolean = False
    Dim _boundary            As GH_PreviewBoundary

    Dim PreviewNormalMaterial    As DisplayMaterial
    Dim PreviewSelectedMaterial  As DisplayMaterial

    ''' <summary>
    ''' Gets or sets the colour of unselected previews of this document.
    ''' </summary>
    Public Property PreviewColour As Color
      Get
        Return m_previewColour
      End Get
      Set(value As Color)
        If m_previewColour = value Then Return
        m_previewColour = value
        PreviewNormalMaterial = Nothing
        OnSettingsChanged(GH_DocumentSettings.Preview)
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the colour of selected previews of this document.
    ''' </summary>
    Public Property PreviewColourSelected As Color
      Get
        Return m_previewColourSelected
      End Get
      Set(value As Color)
        If m_previewColourSelected = value Then Return
        m_previewColourSelected = value
        PreviewSelectedMaterial = Nothing
        OnSettingsChanged(GH_DocumentSettings.Preview)
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the meshing quality of shaded previews. Changing it drops all preview meshes.
    ''' </summary>
    Public Property PreviewMeshType As GH_PreviewMesh
      Get
        Return m_previewMeshType
      End Get
      Set(value As GH_PreviewMesh)
        If m_previewMeshType = value Then Return
        m_previewMeshType = value
        DestroyPreviewMeshes()
        OnSettingsChanged(GH_DocumentSettings.Preview)
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the meshing parameters used when PreviewMeshType is Custom.
    ''' </summary>
    Public Property PreviewCustomMeshParameters As Rhino.Geometry.MeshingParameters
      Get
        Return m_previewMeshParams
      End Get
      Set(value As Rhino.Geometry.MeshingParameters)
        m_previewMeshParams = value
        If m_previewMeshType = GH_PreviewMesh.Custom Then DestroyPreviewMeshes()
      End Set
    End Property
    ''' <summary>
    ''' Gets the meshing parameters for the current PreviewMeshType.
    ''' </summary>
    Public ReadOnly Property PreviewCurrentMeshParameters As Rhino.Geometry.MeshingParameters
      Get
        Select Case m_previewMeshType
          Case GH_PreviewMesh.HighQuality : Return Rhino.Geometry.MeshingParameters.QualityRenderMesh
          Case GH_PreviewMesh.Document
            If RhinoDocument IsNot Nothing Then Return RhinoDocument.GetMeshingParameters(RhinoDocument.MeshingParameterStyle)
            Return Rhino.Geometry.MeshingParameters.Default
          Case GH_PreviewMesh.Custom
            If m_previewMeshParams IsNot Nothing Then Return m_previewMeshParams
            Return Rhino.Geometry.MeshingParameters.Default
          Case Else : Return Rhino.Geometry.MeshingParameters.FastRenderMesh
        End Select
      End Get
    End Property
    ''' <summary>
    ''' Gets the meshing parameters a custom preview quality starts from.
    ''' </summary>
    Public Shared ReadOnly Property DefaultMeshingParameters As Rhino.Geometry.MeshingParameters
      Get
        Return Rhino.Geometry.MeshingParameters.FastRenderMesh
      End Get
    End Property
    ''' <summary>
    ''' Shows (True) or hides (False) the previews of the selected objects.
    ''' </summary>
    Public Sub SetPreviewFlags(ByVal visible As Boolean)
      For Each obj As IGH_PreviewObject In SelectedObjects().OfType(Of IGH_PreviewObject)()
        obj.Hidden = Not visible
      Next
      DestroyPreviewCaches()
    End Sub
    ''' <summary>
    ''' Flips the preview of each selected object.
    ''' </summary>
    Public Sub TogglePreviewFlags()
      For Each obj As IGH_PreviewObject In SelectedObjects().OfType(Of IGH_PreviewObject)()
        obj.Hidden = Not obj.Hidden
      Next
      DestroyPreviewCaches()
    End Sub
    ''' <summary>
    ''' Enables (True) or disables (False) the selected active objects.
    ''' </summary>
    Public Sub SetEnabledFlags(ByVal enabled As Boolean)
      For Each obj As IGH_ActiveObject In SelectedObjects().OfType(Of IGH_ActiveObject)()
        If obj.Locked = enabled Then
          obj.Locked = Not enabled
          obj.ExpireSolution(False)
        End If
      Next
    End Sub
    ''' <summary>
    ''' Flips the enabled state of each selected active object.
    ''' </summary>
    Public Sub ToggleEnabledFlags()
      For Each obj As IGH_ActiveObject In SelectedObjects().OfType(Of IGH_ActiveObject)()
        obj.Locked = Not obj.Locked
        obj.ExpireSolution(False)
      Next
    End Sub
    ''' <summary>
    ''' Gets or sets the region of the canvas outside which previews are not drawn.
    ''' </summary>
    Public Property PreviewBoundary As GH_PreviewBoundary
      Get
        Return _boundary
      End Get
      Set(value As GH_PreviewBoundary)
        _boundary = value
        DestroyPreviewCaches()
        OnSettingsChanged(GH_DocumentSettings.Preview)
      End Set
    End Property

    ''' <summary>
    ''' Drops the cached list of objects to draw and the cached clipping box; they are rebuilt on
    ''' the next draw.
    ''' </summary>
    Public Sub DestroyPreviewCaches()
      m_drawList = Nothing
      m_attsList = Nothing
      m_clippingBox = Rhino.Geometry.BoundingBox.Empty
    End Sub
    ''' <summary>
    ''' Drops the preview meshes of every object that keeps any.
    ''' </summary>
    Public Sub DestroyPreviewMeshes()
      For Each obj As IGH_DocumentObject In m_objects
        Dim meshData = TryCast(obj, IGH_PreviewMeshData)
        If meshData IsNot Nothing Then meshData.DestroyPreviewMeshes()
      Next
    End Sub
    ''' <summary>
    ''' Asks the views of the host document to redraw the preview of this document.
    ''' </summary>
    Public Sub RedrawPreviews(force As Boolean)
      If RhinoDocument Is Nothing Then Return
      RhinoDocument.Views.Redraw()
    End Sub

    ''' <summary>
    ''' Gets whether the Escape key is held down right now (long runs check it to stop early).
    ''' Where the system offers no key state, it is never down.
    ''' </summary>
    Public Shared Function IsEscapeKeyDown() As Boolean
      Try
        Return GetAsyncKeyState(System.Windows.Forms.Keys.Escape) < 0
      Catch ex As DllNotFoundException
        Return False
      Catch ex As EntryPointNotFoundException
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Gets whether a viewport with these display attributes shows render meshes.
    ''' </summary>
    Public Shared Function IsRenderMeshPipelineViewport(attributes As DisplayPipelineAttributes) As Boolean
      If attributes Is Nothing Then Return False
      If Not attributes.ShadingEnabled Then Return False
      Return attributes.RealtimeDisplayId <> Guid.Empty OrElse attributes.EnglishName = "Rendered"
    End Function
    ''' <summary>
    ''' Gets whether the viewport drawn by this pipeline shows render meshes.
    ''' </summary>
    Public Shared Function IsRenderMeshPipelineViewport(display As DisplayPipeline) As Boolean
      If display Is Nothing Then Return False
      Return IsRenderMeshPipelineViewport(display.DisplayPipelineAttributes)
    End Function

    ''' <summary>
    ''' Builds (when missing) and returns the list of objects whose preview is drawn: preview
    ''' capable, not hidden, and passing the preview filter.
    ''' </summary>
    Private Function PreviewObjects() As List(Of IGH_PreviewObject)
      If m_drawList Is Nothing Then
        Dim list As New List(Of IGH_PreviewObject)
        For Each obj As IGH_DocumentObject In m_objects
          Dim preview = TryCast(obj, IGH_PreviewObject)
          If preview Is Nothing Then Continue For
          If preview.Hidden OrElse Not preview.IsPreviewCapable Then Continue For
          If m_previewFilter = GH_PreviewFilter.Selected AndAlso Not obj.Attributes.Selected Then Continue For
          If _boundary IsNot Nothing AndAlso Not _boundary.IsVisible(obj) Then Continue For
          list.Add(preview)
        Next
        m_drawList = list
      End If
      Return m_drawList.ConvertAll(Function(o) DirectCast(o, IGH_PreviewObject))
    End Function

    Private Function PreviewActive() As Boolean
      If m_previewMode = GH_PreviewMode.Disabled Then Return False
      If PreviewLocked Then Return False
      If m_owner IsNot Nothing Then Return False
      Return Context <> GH_DocumentContext.Unloaded AndAlso Context <> GH_DocumentContext.Close
    End Function

    Private Function PreviewClippingBox() As Rhino.Geometry.BoundingBox
      If Not m_clippingBox.IsValid Then
        Dim box = Rhino.Geometry.BoundingBox.Empty
        For Each preview As IGH_PreviewObject In PreviewObjects()
          Dim b = preview.ClippingBox
          If b.IsValid Then box.Union(b)
        Next
        m_clippingBox = box
      End If
      Return m_clippingBox
    End Function

    Private Sub PreviewCalculateZoomExtents(sender As Object, e As CalculateBoundingBoxEventArgs)
      If Not PreviewActive() Then Return
      Dim box = PreviewClippingBox()
      If box.IsValid Then e.IncludeBoundingBox(box)
    End Sub
    Private Sub PreviewCalculateBoundingBox(sender As Object, e As CalculateBoundingBoxEventArgs)
      If Not PreviewActive() Then Return
      Dim box = PreviewClippingBox()
      If box.IsValid Then e.IncludeBoundingBox(box)
    End Sub
    Private Sub PreviewDrawWires(sender As Object, e As DrawEventArgs)
      If Not PreviewActive() Then Return
      Dim args As New GH_PreviewWireArgs(e.Viewport, e.Display, m_previewColour, e.Display.DisplayPipelineAttributes.CurveThickness)
      For Each preview As IGH_PreviewObject In PreviewObjects()
        preview.DrawViewportWires(args)
      Next
    End Sub
    Private Sub PreviewDrawMeshes(sender As Object, e As DrawEventArgs)
      If m_previewMode <> GH_PreviewMode.Shaded OrElse Not PreviewActive() Then Return
      If PreviewNormalMaterial Is Nothing Then PreviewNormalMaterial = New DisplayMaterial(m_previewColour, (255 - m_previewColour.A) / 255.0)
      Dim args As New GH_PreviewMeshArgs(e.Viewport, e.Display, PreviewNormalMaterial, PreviewCurrentMeshParameters)
      For Each preview As IGH_PreviewObject In PreviewObjects()
        preview.DrawViewportMeshes(args)
      Next
    End Sub
    Private Sub PreviewDrawForeground(sender As Object, e As DrawEventArgs)
      If Not PreviewActive() Then Return
      For Each dot As TextDotPreview In PreviewTextDots
        e.Display.DrawDot(dot.Position, dot.Text, dot.FillColor, dot.TextColor)
      Next
    End Sub
#End Region

#Region "preview text"
    ''' <summary>
    ''' Contains 3D preview text data to be drawn to the canvas.
    ''' All PreviewTextDots are destroyed after every call to UpdatePreview.
    ''' </summary>
    Private PreviewTextDots As List(Of TextDotPreview) = New List(Of TextDotPreview)()

    ''' <summary>
    ''' Total number of text dots allowed to exists in the preview.
    ''' </summary>
    Private Const PreviewTextDotsMaxCount As Integer = 1000

#End Region

#Region "preview meshing"
    ''' <summary>
    ''' Number of world space units per pixel.
    ''' </summary>
    Private Const DepthBias As Double = 0.005
    ''' <summary>
    ''' Global and far plane depth bias.
    ''' </summary>
    Private Const DepthScale As Double = 0.995

#End Region

#Region "solution"
    ''' <summary>
    ''' Document-level solution events.
    ''' </summary>
    Event SolutionStart As SolutionStartEventHandler
    Event SolutionEnd   As SolutionEndEventHandler

    Dim m_solutionIndex   As Integer = -1

    Private _state As GH_ProcessStep = GH_ProcessStep.PreProcess

    Private m_abortRequested As Boolean = False
    Private m_abortTimeout As TimeSpan = Threading.Timeout.InfiniteTimeSpan
    Private m_abortSource As CancellationTokenSource

    ''' <summary>
    ''' Shared across all documents.
    ''' </summary>
    Private Shared ReadOnly m_abortSources As New List(Of CancellationTokenSource)
    Private Shared ReadOnly m_escThreadWake As New AutoResetEvent(False)
    Private Shared ReadOnly m_escThreadLock As New Object
    Private Shared m_escThread As Thread

    Dim m_solutionSpan   As TimeSpan = TimeSpan.Zero
    Private ReadOnly _solutions As New Queue(Of GH_SolutionSpan)

    Dim m_solutionDepth  As Integer = 0
    Friend HasPrivateUndoRecord As Boolean = False

    Private ReadOnly m_ignoreList As New SortedList(Of Guid, Boolean)
    Friend Shared m_enableSolutions As Boolean = True

    Public Shared Event EnableSolutionsChanged As EnableSolutionsChangedEventHandler

    ''' <summary>
    ''' Gets or sets whether solutions may run at all. This is one switch for all documents.
    ''' </summary>
    Public Shared Property EnableSolutions As Boolean
      Get
        Return m_enableSolutions
      End Get
      Set(value As Boolean)
        If m_enableSolutions = value Then Return
        m_enableSolutions = value
        RaiseEvent EnableSolutionsChanged(value)
      End Set
    End Property
    ''' <summary>
    ''' Gets the step the current (or last) solution is in.
    ''' </summary>
    Public ReadOnly Property SolutionState As GH_ProcessStep
      Get
        Return _state
      End Get
    End Property
    ''' <summary>
    ''' Gets how many solutions of this document are running inside each other; 0 when idle.
    ''' </summary>
    Public ReadOnly Property SolutionDepth As Integer
      Get
        Return m_solutionDepth
      End Get
    End Property
    ''' <summary>
    ''' Gets the number of the last solution; -1 before the first.
    ''' </summary>
    Public ReadOnly Property SolutionIndex As Integer
      Get
        Return m_solutionIndex
      End Get
    End Property
    ''' <summary>
    ''' Gets how long the last solution took.
    ''' </summary>
    Public ReadOnly Property SolutionSpan As TimeSpan
      Get
        Return m_solutionSpan
      End Get
    End Property
    ''' <summary>
    ''' Gets the start and duration of the latest solutions, oldest first.
    ''' </summary>
    Public ReadOnly Property SolutionHistory As GH_SolutionSpan()
      Get
        Return _solutions.ToArray()
      End Get
    End Property
    ''' <summary>
    ''' Gets whether an abort of the running solution was requested.
    ''' </summary>
    Public ReadOnly Property AbortRequested As Boolean
      Get
        Return m_abortRequested
      End Get
    End Property
    ''' <summary>
    ''' Gets the token cancelled when the running solution is aborted.
    ''' </summary>
    Public ReadOnly Property AbortToken As CancellationToken
      Get
        If m_abortSource Is Nothing Then Return CancellationToken.None
        Return m_abortSource.Token
      End Get
    End Property
    ''' <summary>
    ''' Asks the running solution to stop after the object being solved.
    ''' </summary>
    Public Sub RequestAbortSolution()
      If _state <> GH_ProcessStep.Process Then Return
      m_abortRequested = True
      If m_abortSource IsNot Nothing Then m_abortSource.Cancel()
    End Sub

    ''' <summary>
    ''' Runs a new solution: every enabled active object is brought up to date in the order of
    ''' the document.
    ''' </summary>
    ''' <param name="expireAllObjects">If True, all data is cleared first and every object solves again.</param>
    Public Sub NewSolution(expireAllObjects As Boolean)
      NewSolution(expireAllObjects, GH_SolutionMode.Default)
    End Sub
    ''' <summary>
    ''' Runs a new solution in the given mode.
    ''' </summary>
    Public Sub NewSolution(expireAllObjects As Boolean, mode As GH_SolutionMode)
      If Not m_enableSolutions Then Return
      If Not m_enabled Then Return
      ' A solution is never started inside a running solution of the same document.
      If _state = GH_ProcessStep.Process Then Return

      If expireAllObjects Then
        For Each obj As IGH_DocumentObject In m_objects
          Dim active = TryCast(obj, IGH_ActiveObject)
          If active IsNot Nothing Then active.ClearData()
        Next
      End If

      m_solutionDepth += 1
      m_solutionIndex += 1
      m_abortRequested = False
      m_abortSource = New CancellationTokenSource(m_abortTimeout)
      SyncLock m_abortSources
        m_abortSources.Add(m_abortSource)
      End SyncLock

      Dim start = DateTime.Now
      Dim watch = Stopwatch.StartNew()
      _state = GH_ProcessStep.Process
      Try
        If m_raiseEvents Then RaiseEvent SolutionStart(Me, New GH_SolutionEventArgs(Me))

        ' A copy, so objects may add or remove objects while solving.
        For Each obj As IGH_DocumentObject In m_objects.ToArray()
          Dim active = TryCast(obj, IGH_ActiveObject)
          If active Is Nothing Then Continue For
          If active.Locked Then Continue For
          SolveObject(active)
          If m_abortRequested OrElse m_abortSource.IsCancellationRequested Then
            _state = GH_ProcessStep.Aborted
            Exit For
          End If
        Next
      Finally
        watch.Stop()
        If _state <> GH_ProcessStep.Aborted Then _state = GH_ProcessStep.PostProcess
        m_solutionSpan = watch.Elapsed
        _solutions.Enqueue(New GH_SolutionSpan(start, m_solutionSpan))
        While _solutions.Count > 50
          _solutions.Dequeue()
        End While
        SyncLock m_abortSources
          m_abortSources.Remove(m_abortSource)
        End SyncLock
        m_solutionDepth -= 1
      End Try

      DestroyPreviewCaches()
      If m_raiseEvents Then RaiseEvent SolutionEnd(Me, New GH_SolutionEventArgs(Me, m_solutionSpan))
      If mode <> GH_SolutionMode.Silent Then RedrawPreviews(False)
      ' The canvas showing this document is redrawn too, so it shows the objects as solved.
      If mode <> GH_SolutionMode.Silent Then DocObjDisplayExpired(Nothing, New GH_DisplayExpiredEventArgs(True))
    End Sub

    ''' <summary>
    ''' Collects and computes one object. An exception thrown by the object fails it with an error
    ''' message instead of ending the solution.
    ''' </summary>
    Private Sub SolveObject(active As IGH_ActiveObject)
      If active.Phase = GH_SolutionPhase.Computed OrElse active.Phase = GH_SolutionPhase.Failed Then Return
      Try
        active.CollectData()
        active.ComputeData()
      Catch ex As Exception
        active.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Solution exception:" & ex.Message)
        active.Phase = GH_SolutionPhase.Failed
      End Try
    End Sub
#End Region

#Region "scheduling"
    ''' <summary>
    ''' A delay of -1 means nothing is scheduled, and 0 marks a recursive schedule.
    ''' </summary>
    Public Const ScheduleInactive As Integer = -1
    Public Const ScheduleRecursive As Integer = 0

    Private ReadOnly m_scheduleDelegates As New List(Of GH_ScheduleDelegate)
    Private m_scheduleDelay                 As Integer = ScheduleInactive
    ''' <summary>
    ''' Created stopped, with both due time and period set to Infinite. It only runs once a schedule
    ''' calls Change.
    ''' </summary>
    Private ReadOnly m_scheduleTimer        As New System.Threading.Timer(AddressOf ScheduleTimerTick, Nothing, Timeout.Infinite, Timeout.Infinite)

    ''' <summary>
    ''' Gets the delay of the pending scheduled solution in milliseconds, or ScheduleInactive.
    ''' </summary>
    Public ReadOnly Property ScheduleDelay As Integer
      Get
        Return m_scheduleDelay
      End Get
    End Property
    ''' <summary>
    ''' Schedules a new solution after a delay. Several schedules made before it runs are joined
    ''' into one, at the earliest delay.
    ''' </summary>
    ''' <param name="delay">Milliseconds to wait.</param>
    Public Sub ScheduleSolution(delay As Integer)
      ScheduleSolution(delay, Nothing)
    End Sub
    ''' <summary>
    ''' Schedules a new solution after a delay; the callback runs just before that solution.
    ''' </summary>
    Public Sub ScheduleSolution(delay As Integer, callback As GH_ScheduleDelegate)
      If delay < 0 Then delay = 0
      SyncLock m_scheduleDelegates
        If callback IsNot Nothing Then m_scheduleDelegates.Add(callback)
        If m_scheduleDelay > ScheduleRecursive AndAlso m_scheduleDelay <= delay Then Return
        m_scheduleDelay = delay
        m_scheduleTimer.Change(delay, Timeout.Infinite)
      End SyncLock
    End Sub

    ''' <summary>
    ''' The schedule timer ran out: the callbacks run and a new solution starts, on the user
    ''' interface thread. While a solution runs the schedule waits for it.
    ''' </summary>
    Private Sub ScheduleTimerTick(state As Object)
      If m_disposed Then Return
      If _state = GH_ProcessStep.Process Then
        m_scheduleTimer.Change(10, Timeout.Infinite)
        Return
      End If
      Rhino.RhinoApp.InvokeOnUiThread(New Action(AddressOf RunScheduledSolution))
    End Sub

    Private Sub RunScheduledSolution()
      Dim callbacks As GH_ScheduleDelegate()
      SyncLock m_scheduleDelegates
        callbacks = m_scheduleDelegates.ToArray()
        m_scheduleDelegates.Clear()
        m_scheduleDelay = ScheduleRecursive
      End SyncLock
      Try
        For Each callback As GH_ScheduleDelegate In callbacks
          callback(Me)
        Next
        NewSolution(False)
      Finally
        SyncLock m_scheduleDelegates
          ' A schedule made by the callbacks or the solution keeps its own delay.
          If m_scheduleDelay = ScheduleRecursive AndAlso m_scheduleDelegates.Count = 0 Then m_scheduleDelay = ScheduleInactive
        End SyncLock
      End Try
    End Sub


#End Region

#Region "Rhino util"
    Private Declare Function GetAsyncKeyState Lib "user32" (ByVal virtualkey As Keys) As Short

    Private Declare Function GetForegroundWindow Lib "user32" () As IntPtr

    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger

#End Region

  End Class

End Namespace
