' Builds the document's debug report, locates cluster objects by document id or file path, and
' collects or creates the cluster input and output hooks. It also declares the document's events
' and the On methods that raise them. Every On method checks the shared m_raiseEvents flag first,
' so setting RaiseEvents to False silences all of them. The automatic hook creation adds input
' hooks before output hooks and records both in a single undo event.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel
Partial Public NotInheritable Class GH_Document
    Implements GH_IO.GH_ISerializable, IDisposable, IComparable(Of GH_Document), IGH_DebugDescription

#Region "Private variables"

#End Region

#Region "Debug helpers"

    ''' <summary>
    ''' Reads the library table of a serialized document. It returns an empty list when there is no
    ''' "GHALibraries" chunk or when "Count" is missing or zero, because numlib stays 0 if
    ''' TryGetInt32 fails.
    ''' </summary>
    Private Function HarvestPluginInfo(reader As GH_IReader) As List(Of PluginInfo)
        Dim libraries = New List(Of PluginInfo)
        Dim ghal_chunk = reader.FindChunk("GHALibraries")
        If ghal_chunk Is Nothing Then Return libraries

        Dim numlib As Integer = 0
        ghal_chunk.TryGetInt32("Count", numlib)
        If numlib = 0 Then Return libraries

        For i = 0 To numlib - 1
            ' An index with no "Library" chunk is skipped, so the list can hold fewer than Count
            ' entries.
            Dim chunk = ghal_chunk.FindChunk("Library", i)
            If chunk Is Nothing Then Continue For
            Dim [lib] = New PluginInfo(chunk)
            libraries.Add([lib])
        Next
        Return libraries
    End Function

    ''' <summary>
    ''' Adds Name, Version, Author and Id columns to a list row for the plugin with the given id.
    ''' The fallback below assumes the item arrives holding only its own text subitem.
    ''' </summary>
    Private Sub AppendPluginListItems(item As ListViewItem, plugin As Guid, plugins As List(Of PluginInfo))
        For Each plug In plugins
            If plug.Id = plugin Then
                item.SubItems.Add(If(plug.Name, "?"))
                item.SubItems.Add(If(plug.Version, "?"))
                item.SubItems.Add(If(plug.Author, "?"))
                item.SubItems.Add(If(plug.Id.ToString, "?"))
                Exit For
            End If
        Next
        ' A count of 1 means no plugin matched. In that case the row is filled from the assembly
        ' registered under the fixed id, or with "Unknown" placeholders for any other id.
        If item.SubItems.Count = 1 Then
            If plugin = Guid.Empty Then
                'Unknown plugin, mimic Grasshopper.
                Dim assInfo = Instances.ComponentServer.FindAssembly(New Guid("E0D8B0DC-549E-442b-91BB-F975C585C42A"))
                Dim currentAssembly = Reflection.Assembly.GetExecutingAssembly()
                Dim versionString = "Unknown"

                ' Finds the file version by matching the attribute type name, and keeps "Unknown"
                ' if the attribute is absent.
                For Each attr In currentAssembly.CustomAttributes
                    If attr.AttributeType.Name = "AssemblyFileVersionAttribute" Then
                        versionString = CStr(attr.ConstructorArguments.ElementAt(0).Value)
                        Exit For
                    End If
                Next

                item.SubItems.Add(assInfo.Name)
                item.SubItems.Add($">{versionString}")
                item.SubItems.Add(assInfo.AuthorName)
                item.SubItems.Add(assInfo.Id.ToString)
            Else
                'Obsolete stuff.
                item.SubItems.Add("Unknown")
                item.SubItems.Add("Unknown")
                item.SubItems.Add("Unknown")
                item.SubItems.Add("????????-????-????-????-????????????")
            End If
        End If
        ' Indices 1 and 3 exist in every branch, because each branch adds exactly four subitems
        ' after the item text.
        item.SubItems(1).ForeColor = SystemColors.GrayText
        item.SubItems(3).ForeColor = SystemColors.GrayText

        item.SubItems(1).Font = GH_FontServer.NewFont(SystemFonts.DefaultFont, FontStyle.Italic)
        item.SubItems(3).Font = GH_FontServer.ConsoleSmallAdjusted
    End Sub

    ''' <summary>
    ''' Writes the document's state, its tree and each debuggable object into one block. The Finally
    ''' clause closes that block even if writing fails partway.
    ''' </summary>
    Public Sub AppendToDebugLog(writer As GH_DebugDescriptionWriter) Implements IGH_DebugDescription.AppendToDebugLog
        writer.CreateBlock($"Document: {DisplayName}")
        Try
            writer.WriteLine("Path:           {0}", FilePath)
            writer.WriteLine("DocId:          {0}", DocumentID)
            writer.WriteLine("Modified:       {0}", IsModified)
            writer.WriteLine("Context:        {0}", Context)
            writer.WriteLine("RaiseEvents:    {0}", RaiseEvents)
            writer.WriteLine("Enabled:        {0}", Enabled)
            writer.WriteLine("Nested:         {0}", Nested)
            writer.WriteLine("Owned:          {0}", Owner IsNot Nothing)
            writer.WriteLine("Current Span:   {0}ms", SolutionSpan.TotalMilliseconds)
            writer.WriteLine("Current State:  {0}", SolutionState)
            writer.WriteLine("Preview Mode:   {0}", PreviewMode)
            writer.WriteLine("Preview Filter: {0}", PreviewFilter)
            writer.WriteLine("Preview Mesh:   {0}", PreviewMeshType)
            writer.WriteLine("Schedule:       {0}ms", ScheduleDelay)

            ConstructDocumentTree().AppendToDebugLog(writer)

            writer.WriteLine("Object Count:   {0}", ObjectCount)

            ' The "Object Log" block is opened lazily when the first object implementing
            ' IGH_DebugDescription is found. It is closed below only if it was opened, so
            ' documents without such objects produce no empty block.
            Dim first_run = True
            For Each obj In Objects
                Dim dbg = TryCast(obj, IGH_DebugDescription)
                If dbg Is Nothing Then Continue For
                If first_run Then
                    first_run = False
                    writer.CreateBlock("Object Log")
                End If
                ' An exception from one object's log entry is swallowed, so a single failing
                ' object cannot cut short the rest of the report.
                Try
                    dbg.AppendToDebugLog(writer)
                Catch ex As Exception
                    ' Shhh.
                End Try
            Next
            If Not first_run Then writer.CloseBlock()

            If m_undoServer IsNot Nothing Then m_undoServer.AppendToDebugLog(writer)
            If m_eventServer IsNot Nothing Then m_eventServer.AppendToDebugLog(writer)
        Catch ex As Exception
            ' Shhh.
        Finally
            writer.CloseBlock()
        End Try
    End Sub

    ''' <summary>
    ''' Counts clusters whose DocumentId equals id. An empty id returns 0 at once, without scanning
    ''' the objects.
    ''' </summary>
    Public Function ClusterInstanceCount(id As Guid) As Integer
        If id = Guid.Empty Then Return 0

        Dim rc = 0
        For Each element In Objects
            Dim cluster = TryCast(element, GH_Cluster)
            If cluster Is Nothing Then Continue For
            If cluster.DocumentId = id Then rc += 1
        Next
        Return rc
    End Function

    ''' <summary>
    ''' Returns every cluster whose DocumentId equals id. The list is empty when none match.
    ''' </summary>
    Public Function FindClusters(id As Guid) As List(Of GH_Cluster)
        Dim rc = New List(Of GH_Cluster)
        For Each element In m_objects
            Dim cluster = TryCast(element, GH_Cluster)
            If cluster Is Nothing Then Continue For
            If cluster.DocumentId = id Then rc.Add(cluster)
        Next
        Return rc
    End Function

    ''' <summary>
    ''' Clusters with no file path are skipped. Paths are compared with
    ''' GH_FilePathUtils.PathComparer rather than plain string equality.
    ''' </summary>
    Public Function FindClusters(filepath As String) As List(Of GH_Cluster)
        Dim rc = New List(Of GH_Cluster)
        For Each element In m_objects
            Dim cluster = TryCast(element, GH_Cluster)
            If cluster Is Nothing Then Continue For
            If String.IsNullOrEmpty(cluster.FilePath) Then Continue For

            If GH_FilePathUtils.PathComparer.Equals(cluster.FilePath, filepath) Then rc.Add(cluster)
        Next
        Return rc
    End Function

#End Region

#Region "Cluster hooks"

    ''' <summary>
    ''' Collects input hooks and pairs each with its position in document order before sorting by
    ''' GH_HookSortElement's own ordering. It returns Nothing instead of an empty array when there
    ''' are no hooks, so callers must test for Nothing.
    ''' </summary>
    Public Function ClusterInputHooks() As GH_ClusterInputHook()
        Dim hooks = New List(Of GH_HookSortElement)
        For Each element In m_objects
            Dim hook = TryCast(element, GH_ClusterInputHook)
            If hook Is Nothing Then Continue For
            hooks.Add(New GH_HookSortElement(hook, hooks.Count))
        Next
        If hooks.Count = 0 Then Return Nothing
    
        hooks.Sort()
        Dim rc = New GH_ClusterInputHook(hooks.Count - 1) {}
        For i = 0 To hooks.Count - 1
            rc(i) = hooks(i).InputHook
        Next

        Return rc
    End Function

    ''' <summary>
    ''' Works the same way as ClusterInputHooks, but for output hooks, and likewise returns Nothing
    ''' when none exist.
    ''' </summary>
    Public Function ClusterOutputHooks() As GH_ClusterOutputHook()
        Dim hooks = New List(Of GH_HookSortElement)
        For Each element In m_objects
            Dim hook = TryCast(element, GH_ClusterOutputHook)
            If hook Is Nothing Then Continue For
            hooks.Add(New GH_HookSortElement(hook, hooks.Count))
        Next
        If hooks.Count = 0 Then Return Nothing
    
        hooks.Sort()
        Dim rc = New GH_ClusterOutputHook(hooks.Count - 1) {}
        For i = 0 To hooks.Count - 1
            rc(i) = hooks(i).OutputHook
        Next

        Return rc
    End Function

    ''' <summary>
    ''' Returns True at the first object whose ComponentGuid matches either hook type's ObjID.
    ''' </summary>
    Public Function ContainsClusterHooks() As Boolean
        For Each obj In m_objects
            If obj.ComponentGuid = GH_ClusterInputHook.ObjID Then Return True
            If obj.ComponentGuid = GH_ClusterOutputHook.ObjID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Input hooks are created first. The output pass then scans a document that already contains
    ''' them, and it skips them by their ComponentGuid. Only hooks that AddObject accepted are
    ''' passed to the single "Cluster Hooks" undo record, so one undo removes them all.
    ''' </summary>
    Public Sub CreateAutomaticClusterHooks()
        Dim inputs = CreateAutomaticInputHooks()
        Dim outputs = CreateAutomaticOutputHooks()

        Dim hook_objects = New List(Of IGH_DocumentObject)
        For Each input As GH_ClusterInputHook In inputs
            hook_objects.Add(input)
        Next
        For Each output In outputs
            hook_objects.Add(output)
        Next
        UndoUtil.RecordAddObjectEvent("Cluster Hooks", hook_objects)
    End Sub

    Private Function CreateAutomaticInputHooks() As List(Of GH_ClusterInputHook)
        Dim rc = New List(Of GH_ClusterInputHook)
        ' Takes a snapshot of Attributes, so that objects added inside the loop do not change the
        ' sequence being enumerated.
        Dim atts = New List(Of IGH_Attributes)(Attributes)
        For Each att In atts
            Dim param = TryCast(att.DocObject, IGH_Param)
            If param Is Nothing Then Continue For
            ' Qualifies only component inputs that are required, unwired and not hooks themselves.
            ' For example, a required input with no source gets a hook, while an optional one or
            ' one with a wire does not.
            If param.Optional Then Continue For
            If param.SourceCount > 0 Then Continue For
            If param.Kind <> GH_ParamKind.input Then Continue For
            If param.ComponentGuid = GH_ClusterInputHook.ObjID Then Continue For
            If param.ComponentGuid = GH_ClusterOutputHook.ObjID Then Continue For

            ' PersistentDataCount is read by reflection because IGH_Param does not expose it. An
            ' input holding stored values is skipped, while a Nothing or non-Integer result does
            ' not cause a skip.
            Dim volatiles = Grasshopper.Utility.InvokeGetterSafe(param, "PersistentDataCount")
            If volatiles IsNot Nothing AndAlso TypeOf volatiles Is Integer AndAlso DirectCast(volatiles, Integer) > 0 Then Continue For

            Dim hook = New GH_ClusterInputHook(param)
            If AddObject(hook, False, Integer.MaxValue) Then rc.Add(hook)
        Next
        Return rc
    End Function

    Private Function CreateAutomaticOutputHooks() As List(Of GH_ClusterOutputHook)
        Dim rc = New List(Of GH_ClusterOutputHook)
        ' Copies Objects before the loop for the same reason: the loop adds hooks to the document.
        Dim all_objects = New List(Of IGH_DocumentObject)(Objects)
        For Each obj In all_objects
            Dim param = TryCast(obj, IGH_Param)
            If param IsNot Nothing Then
                'Create output hook for dangling output params
                If param.Recipients.Count > 0 Then Continue For
                ' Only free-standing params with no recipients get a hook. Component outputs are
                ' handled in the branch below.
                If param.Kind <> GH_ParamKind.floating Then Continue For
                If param.ComponentGuid = GH_ClusterInputHook.ObjID Then Continue For
                If param.ComponentGuid = GH_ClusterOutputHook.ObjID Then Continue For

                Dim hook = New GH_ClusterOutputHook(param)
                If AddObject(hook, False, Integer.MaxValue) Then rc.Add(hook)
            Else
                'Create output hook for dangling components
                Dim comp = TryCast(obj, IGH_Component)
                If comp Is Nothing Then Continue For
                If comp.Params.Output.Count = 0 Then Continue For

                ' Sums recipients over all outputs, so a component is treated as dangling only
                ' when every output is unwired. For example, with outputs A (0 recipients) and B
                ' (2), the sum is 2 and the component is skipped. If both have 0, one hook is made
                ' on A, the first output only.
                Dim dangling_connections = 0
                For Each output As IGH_Param In comp.Params.Output
                    dangling_connections += output.Recipients.Count
                Next
                If dangling_connections > 0 Then Continue For

                Dim hook = New GH_ClusterOutputHook(comp.Params.Output(0))
                If AddObject(hook, False, Integer.MaxValue) Then rc.Add(hook)
            End If
        Next
        Return rc
    End Function

#End Region

#Region "Event Servers"

    ''' <summary>
    ''' Gates every On method below. While it is False, no document event is raised, and nothing is
    ''' queued for later.
    ''' </summary>
    Public Property RaiseEvents As Boolean
        Get
            Return m_raiseEvents
        End Get
        Set(value As Boolean)
            m_raiseEvents = value
        End Set
    End Property

    Public Event SettingsChanged As SettingsChangedEventHandler
    Public Event EnabledChanged As EnabledChangedEventHandler
    Public Event ContextChanged As ContextChangedEventHandler
    Public Event ModifiedChanged As ModifiedChangedEventHandler
    Public Event ObjectsAdded As ObjectsAddedEventHandler
    Public Event ObjectsDeleted As ObjectsDeletedEventHandler
    Public Event UndoStateChanged As UndoStateChangedEventHandler
    Public Event FilePathChanged As FilePathChangedEventHandler

    ''' <summary>
    ''' SettingsChangedEvent is the backing delegate field that Visual Basic generates for
    ''' SettingsChanged. RaiseSafe receives the delegate, the sender and freshly built event args.
    ''' </summary>
    Public Sub OnSettingsChanged(kind As GH_DocumentSettings)
        If m_raiseEvents Then
            RaiseSafe(SettingsChangedEvent, Me, New GH_DocSettingsEventArgs(Me, kind))
        End If
    End Sub
    Public Sub OnEnabledChanged()
        If m_raiseEvents Then
            RaiseSafe(EnabledChangedEvent, Me, New GH_DocEnabledEventArgs(Me))
        End If
    End Sub
    Public Sub OnContextChanged()
        If m_raiseEvents Then
            RaiseSafe(ContextChangedEvent, Me, New GH_DocContextEventArgs(Me))
        End If
    End Sub
    Public Sub OnModifiedChanged()
        If m_raiseEvents Then
            RaiseSafe(ModifiedChangedEvent, Me, New GH_DocModifiedEventArgs(Me))
        End If
    End Sub
    ''' <summary>
    ''' Wraps the single object in a one-element array, so single and batch additions share the
    ''' ObjectsAdded event.
    ''' </summary>
    Public Sub OnObjectAdded(doc_object As IGH_DocumentObject)
        OnObjectsAdded({doc_object})
    End Sub
    Public Sub OnObjectsAdded(doc_objects As IEnumerable(Of IGH_DocumentObject))
        If m_raiseEvents Then
            RaiseSafe(ObjectsAddedEvent, Me, New GH_DocObjectEventArgs(Me, doc_objects))
        End If
    End Sub
    ''' <summary>
    ''' Same wrapping as OnObjectAdded, so single and batch deletions share the ObjectsDeleted
    ''' event.
    ''' </summary>
    Public Sub OnObjectDeleted(doc_object As IGH_DocumentObject)
        OnObjectsDeleted({doc_object})
    End Sub
    Public Sub OnObjectsDeleted(doc_objects As IEnumerable(Of IGH_DocumentObject))
        If m_raiseEvents Then
            RaiseSafe(ObjectsDeletedEvent, Me, New GH_DocObjectEventArgs(Me, doc_objects))
        End If
    End Sub

    ''' <summary>
    ''' Passes both the undo operation and the affected record to handlers.
    ''' </summary>
    Public Sub OnUndoStateChanged(op As GH_UndoOperation, rec As Grasshopper.Kernel.Undo.GH_UndoRecord)
        If m_raiseEvents Then
            RaiseSafe(UndoStateChangedEvent, Me, New GH_DocUndoEventArgs(Me, op, rec))
        End If
    End Sub

    ''' <summary>
    ''' Handlers receive both the old and the new path.
    ''' </summary>
    Public Sub OnFilePathChanged(old As String, [new] As String)
        If m_raiseEvents Then
            RaiseSafe(FilePathChangedEvent, Me, New GH_DocFilePathEventArgs(Me, old, [new]))
        End If
    End Sub

#End Region

End Class
End Namespace
