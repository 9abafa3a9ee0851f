' Watches Rhino's document, command, undo, object, table, render content and view events, and
' turns each change into expiration of the Grasshopper objects that registered the changed Guid in
' a lookup table built on demand. Setting Enabled attaches the handlers and expires everything;
' clearing it detaches them. A change that arrives during a command or an open undo record only
' sets a flag, and one solution is scheduled when the command or record ends; any other change
' schedules a solution at once. For a replace, the replace event's id suppresses the matching
' delete and turns the add into a replace, and objects added while a transform is in progress are
' collected and expired when that transform ends. While SolutionPending is set, no expiration or
' scheduling happens and the document is disabled.
Imports Grasshopper.Kernel
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.Display
Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables

Namespace Grasshopper.Kernel


  ''' <summary>
  ''' Bound to one GH_Document for its whole life. All state lives here: flags, replace and
  ''' transform bookkeeping, and the id-to-object table.
  ''' </summary>
  Public Class GH_DocumentEventServer
    Implements IGH_DebugDescription

#Region " Members "
    ' The document that this server is operating upon
    Private ReadOnly m_document As GH_Document

    ' Event handling registration
    Private m_enabled As Boolean = False

    ' Solution scheduler
    Private m_solution_pending As Boolean = False

    ' Undo records
    Private m_document_modified As Boolean = False
    ''' <summary>
    ''' True between the begin-recording and before-end-recording undo notifications for the
    ''' relevant Rhino document.
    ''' </summary>
    Private m_undo_recording As Boolean = False

    ' Fast lookup tables.
    Private m_table As GH_GuidTable

    ''' <summary>
    ''' Ids from ReplaceRhinoObject whose delete and add haven't both arrived yet. The delete is
    ''' ignored while the id is here, and the add removes it.
    ''' </summary>
    Private ReadOnly m_objects_in_replace As New HashSet(Of Guid)

    ''' <summary>
    ''' One id set per open transform, keyed by TransformEventId. Being sorted, the last value
    ''' belongs to the largest open key, and TransformedObjects reads that one.
    ''' </summary>
    Private ReadOnly m_objects_in_transform As New SortedList(Of UInteger, HashSet(Of Guid))

    ''' <summary>
    ''' While true, ExpireObjects and ScheduleSolution return early and the Grasshopper document is
    ''' disabled. The canvas is also disabled if it shows this document, until EditorActivated
    ''' clears the flag.
    ''' </summary>
    Private Property SolutionPending As Boolean
      Get
        Return m_solution_pending
      End Get
      Set(ByVal value As Boolean)
        ' Only a real transition does anything, so the Activated handler is added and removed in
        ' pairs.
        If value <> m_solution_pending Then
          m_solution_pending = value

          If value Then
            m_document.Enabled = False

            If Instances.ActiveDocument Is m_document Then
              Instances.ActiveCanvas.Enabled = False
              AddHandler Instances.DocumentEditor.Activated, AddressOf EditorActivated
            End If
          Else
            If Instances.ActiveDocument Is m_document Then
              RemoveHandler Instances.DocumentEditor.Activated, AddressOf EditorActivated
              Instances.ActiveCanvas.Enabled = True
            End If

            m_document.Enabled = True
          End If
        End If
      End Set
    End Property
#End Region

#Region " Initialization and removal "
    ''' <summary>
    ''' Handlers are not attached here; nothing is observed until Enabled is set to True.
    ''' </summary>
    Public Sub New(ByVal document As GH_Document)
      If document Is Nothing Then Throw New ArgumentNullException("owner")
      m_document = document
    End Sub

    ''' <summary>
    ''' Rhino's events are static and fire for every open document, so most handlers first test
    ''' IsRelevantDocument. ContentChanged and ContentReplaced share one handler. Each delegate here
    ''' must also appear in RemoveHandlers.
    ''' </summary>
    Private Sub AddHandlers()

      ' Document Level
      AddHandler RhinoDoc.ActiveDocumentChanged, AddressOf ActiveDocumentChanged
      AddHandler RhinoDoc.CloseDocument, AddressOf OnCloseDocument
      AddHandler Command.UndoRedo, AddressOf OnUndoRedo
      AddHandler Command.EndCommand, AddressOf OnEndCommand

      ' Scene Level
      AddHandler RhinoDoc.ReplaceRhinoObject, AddressOf OnObjectReplaced
      AddHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      AddHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      AddHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
      AddHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnAttributesChanged
      AddHandler RhinoDoc.TextureMappingEvent, AddressOf TextureMappingEvent
      AddHandler RhinoDoc.BeforeTransformObjects, AddressOf OnBeforeTransformObjects
      AddHandler RhinoDoc.AfterTransformObjects, AddressOf OnAfterTransformObjects

      ' Table Level
      AddHandler RhinoDoc.InstanceDefinitionTableEvent, AddressOf InstanceDefinitionTableEvent
      AddHandler RhinoDoc.LayerTableEvent, AddressOf LayerTableEvent
      AddHandler RhinoDoc.LinetypeTableEvent, AddressOf LinetypeTableEvent
      AddHandler RhinoDoc.HatchPatternTableEvent, AddressOf HatchPatternTableEvent
      AddHandler RhinoDoc.DimensionStyleTableEvent, AddressOf DimensionStyleTableEvent
      AddHandler RhinoDoc.LightTableEvent, AddressOf LightTableEvent
      AddHandler RhinoDoc.MaterialTableEvent, AddressOf MaterialTableEvent
      AddHandler Rhino.Render.RenderContent.ContentDeleted, AddressOf RenderContentDeleteEvent
      AddHandler Rhino.Render.RenderContent.ContentChanged, AddressOf RenderContentTableEvent
      AddHandler Rhino.Render.RenderContent.ContentReplaced, AddressOf RenderContentTableEvent

      ' View Setting Change Level
      AddHandler Rhino.Display.RhinoView.Destroy, AddressOf ViewDeleteEvent
      AddHandler Rhino.Display.RhinoView.Rename, AddressOf ViewNameEvent
      AddHandler Rhino.Display.RhinoView.Modified, AddressOf ViewModifiedEvent
    End Sub

    ''' <summary>
    ''' Mirrors AddHandlers delegate for delegate. A handler missing here would stay attached to
    ''' Rhino's static events and keep reacting after the server is disabled.
    ''' </summary>
    Private Sub RemoveHandlers()

      ' Document Level
      RemoveHandler RhinoDoc.ActiveDocumentChanged, AddressOf ActiveDocumentChanged
      RemoveHandler RhinoDoc.CloseDocument, AddressOf OnCloseDocument
      RemoveHandler Command.UndoRedo, AddressOf OnUndoRedo
      RemoveHandler Command.EndCommand, AddressOf OnEndCommand

      ' Scene Level            
      RemoveHandler RhinoDoc.ReplaceRhinoObject, AddressOf OnObjectReplaced
      RemoveHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      RemoveHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      RemoveHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
      RemoveHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnAttributesChanged
      RemoveHandler RhinoDoc.TextureMappingEvent, AddressOf TextureMappingEvent
      RemoveHandler RhinoDoc.BeforeTransformObjects, AddressOf OnBeforeTransformObjects
      RemoveHandler RhinoDoc.AfterTransformObjects, AddressOf OnAfterTransformObjects

      ' Table Level
      RemoveHandler RhinoDoc.InstanceDefinitionTableEvent, AddressOf InstanceDefinitionTableEvent
      RemoveHandler RhinoDoc.LayerTableEvent, AddressOf LayerTableEvent
      RemoveHandler RhinoDoc.LinetypeTableEvent, AddressOf LinetypeTableEvent
      RemoveHandler RhinoDoc.HatchPatternTableEvent, AddressOf HatchPatternTableEvent
      RemoveHandler RhinoDoc.DimensionStyleTableEvent, AddressOf DimensionStyleTableEvent
      RemoveHandler RhinoDoc.LightTableEvent, AddressOf LightTableEvent
      RemoveHandler RhinoDoc.MaterialTableEvent, AddressOf MaterialTableEvent
      RemoveHandler Rhino.Render.RenderContent.ContentDeleted, AddressOf RenderContentDeleteEvent
      RemoveHandler Rhino.Render.RenderContent.ContentChanged, AddressOf RenderContentTableEvent
      RemoveHandler Rhino.Render.RenderContent.ContentReplaced, AddressOf RenderContentTableEvent

      ' View Setting Change Level
      RemoveHandler Rhino.Display.RhinoView.Destroy, AddressOf ViewDeleteEvent
      RemoveHandler Rhino.Display.RhinoView.Rename, AddressOf ViewNameEvent
      RemoveHandler Rhino.Display.RhinoView.Modified, AddressOf ViewModifiedEvent
    End Sub
#End Region

#Region " Enable / Disable functionality "
    ''' <summary>
    ''' Enabling expires every registered object because changes made while disabled went unseen.
    ''' Disabling only detaches; the flags and the guid table are kept.
    ''' </summary>
    Public Property Enabled As Boolean
      Get
        Return m_enabled
      End Get
      Set(ByVal value As Boolean)
        If m_enabled <> value Then
          If value Then
            m_enabled = True
            AddHandlers()
            ExpireAllObjects()
          Else
            m_enabled = False
            RemoveHandlers()
          End If
        End If
      End Set
    End Property
#End Region

#Region " Helper Functions "
    ''' <summary>
    ''' Matches only the Rhino document referenced by the Grasshopper document. Normally that
    ''' document must also report IsAvailable; closing=True skips the availability test for
    ''' OnCloseDocument.
    ''' </summary>
    Private Function IsRelevantDocument(ByVal document As RhinoDoc, Optional ByVal closing As Boolean = False) As Boolean
      If document Is Nothing Then Return False

      Return document.Equals(m_document.RhinoDocument) AndAlso (closing OrElse document.IsAvailable)
    End Function

    ''' <summary>
    ''' Reacts only when the activated editor's canvas holds this document. Clearing SolutionPending
    ''' re-enables the document and canvas and removes this handler.
    ''' </summary>
    Private Sub EditorActivated(ByVal sender As Object, ByVal e As EventArgs)
      Dim editor As GUI.GH_DocumentEditor = TryCast(sender, GUI.GH_DocumentEditor)
      If editor Is Nothing Then Return
      If editor.Canvas.Document IsNot m_document Then Return
      SolutionPending = False
    End Sub

#End Region

#Region " Document eventing "
    ''' <summary>
    ''' Expiring everything and dropping the table makes ids be registered again against the new
    ''' state. IsModified is restored in Finally because this expiry isn't a user edit, and it is
    ''' restored even if expiration throws. A solution is then scheduled with delay argument 1.
    ''' </summary>
    Private Sub ActiveDocumentChanged(ByVal sender As Object, ByVal e As DocumentEventArgs)
      If Not IsRelevantDocument(e.Document) Then Return

      Dim old_modified As Boolean = m_document.IsModified
      Try
        ExpireAllObjects()
        ClearGuidTable()
      Finally
        m_document.IsModified = old_modified
      End Try

      m_document.ScheduleSolution(1)
    End Sub

    ''' <summary>
    ''' Passes closing=True so a closing document still matches. Top-level expiry means a nested
    ''' object expires its top-level owner instead; no solution is scheduled afterwards.
    ''' </summary>
    Private Sub OnCloseDocument(ByVal sender As Object, ByVal e As DocumentEventArgs)
      If Not IsRelevantDocument(e.Document, True) Then Return

      Dim old_modified As Boolean = m_document.IsModified
      Try
        ExpireAllObjects(True)
        ClearGuidTable()
      Finally
        m_document.IsModified = old_modified
      End Try

      ' Only a redraw is requested, and only when this document is the active one; ?. tolerates a
      ' missing canvas.
      If Instances.ActiveDocument Is m_document Then Instances.ActiveCanvas?.Invalidate()
    End Sub

    ''' <summary>
    ''' Flushes changes deferred during a command. It returns early while an undo record is open,
    ''' because OnUndoRedo flushes then, and when the command stack is empty. With ScheduleDelay 0,
    ''' a solution is scheduled even if nothing was flagged.
    ''' </summary>
    Private Sub OnEndCommand(ByVal sender As Object, ByVal e As CommandEventArgs)
      If m_undo_recording = True Then Return
      If Command.GetCommandStack.Length < 1 Then Return
      If m_document_modified OrElse m_document.ScheduleDelay = 0 Then
        m_document_modified = False
        ScheduleSolution()
      End If
    End Sub

    ''' <summary>
    ''' The document comes from the serial number in the event args, so undo events for other
    ''' documents are ignored. Begin opens a recording; before-end closes it and may flush deferred
    ''' changes.
    ''' </summary>
    Private Sub OnUndoRedo(ByVal sender As Object, ByVal e As UndoRedoEventArgs)
      Dim document = RhinoDoc.FromRuntimeSerialNumber(e.DocumentSerialNumber)
      If Not IsRelevantDocument(document) Then Return

      If e.IsBeginRecording Then
        m_undo_recording = True
      ElseIf e.IsBeforeEndRecording Then
        If Not m_undo_recording Then Return   ' This event can be raised again for nested undo records.
        m_undo_recording = False
        ' If a command is still running, the flag stays set and OnEndCommand flushes it later.
        If Command.InCommand() Then Return
        If m_document_modified OrElse m_document.ScheduleDelay = 0 Then
          m_document_modified = False
          ScheduleSolution()
        End If
      End If
    End Sub
#End Region

#Region " Entity object eventing "
    ''' <summary>
    ''' Nothing when no transform is open. OnObjectAdded uses that Nothing to tell a replace inside
    ''' a transform from an ordinary replace.
    ''' </summary>
    Private ReadOnly Property TransformedObjects As HashSet(Of Guid)
      Get
        If m_objects_in_transform.Count <= 0 Then Return Nothing
        Return m_objects_in_transform.Values(m_objects_in_transform.Values.Count - 1)
      End Get
    End Property

    ''' <summary>
    ''' Only records the id; the delete and add events for the same id complete the handling.
    ''' </summary>
    Private Sub OnObjectReplaced(sender As Object, e As RhinoReplaceObjectEventArgs)
      If Not IsRelevantDocument(e.Document) Then Return
      m_objects_in_replace.Add(e.ObjectId)
    End Sub

    ''' <summary>
    ''' Example: if Replace(id), Delete(id) and Add(id) arrive inside a transform, the delete is
    ''' skipped. The add removes id from the replace set, stores it in the open transform set and
    ''' returns, and OnAfterTransformObjects expires it later.
    ''' </summary>
    Private Sub OnObjectAdded(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If Not IsRelevantDocument(e.TheObject.Document) Then Return
      Dim attributes = True
      If m_objects_in_replace.Remove(e.ObjectId) Then
        ' The null-conditional Add yields Nothing only when no transform is open. Any other
        ' result, True or False, means the id was collected, and expiry is deferred.
        If TransformedObjects?.Add(e.ObjectId) IsNot Nothing Then Return
        ' Replace
        attributes = False
      End If
      ' Adds and replaces both count as geometry changes. A plain add also flags attributes; a
      ' replace outside a transform does not.
      If ExpireObjects(e.ObjectId, , attributes, True) > 0 Then DocumentModified()
    End Sub

    ''' <summary>
    ''' The delete half of a pending replace is skipped; the matching add expires the object
    ''' instead.
    ''' </summary>
    Private Sub OnObjectDeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If Not IsRelevantDocument(e.TheObject.Document) Then Return
      If m_objects_in_replace.Contains(e.ObjectId) Then Return

      If ExpireObjects(e.ObjectId, True, , True) > 0 Then DocumentModified()
    End Sub

    ''' <summary>
    ''' Drops any leftover replace marker so a later delete of this id is not swallowed.
    ''' </summary>
    Private Sub OnObjectUndeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If Not IsRelevantDocument(e.TheObject.Document) Then Return
      m_objects_in_replace.Remove(e.ObjectId)
      If ExpireObjects(e.ObjectId, , , True) > 0 Then DocumentModified()
    End Sub

    ''' <summary>
    ''' Attribute edits are always reported as attribute changes. For hatches, a change to any
    ''' boundary or background display setting also counts as geometry, so ExpireObjects expires
    ''' objects that aren't IGH_RemoteIDsAwareObject too.
    ''' </summary>
    Private Sub OnAttributesChanged(ByVal sender As Object, ByVal e As RhinoModifyObjectAttributesEventArgs)
      If Not IsRelevantDocument(e.Document) Then Return
      Dim geometry = False
      If e.RhinoObject.ObjectType = ObjectType.Hatch Then
        geometry = e.OldAttributes.HatchBoundaryVisible <> e.NewAttributes.HatchBoundaryVisible _
          OrElse e.OldAttributes.HatchBoundaryColorSource <> e.NewAttributes.HatchBoundaryColorSource _
          OrElse e.OldAttributes.HatchBoundaryColor <> e.NewAttributes.HatchBoundaryColor _
          OrElse e.OldAttributes.HatchBoundaryPlotColorSource <> e.NewAttributes.HatchBoundaryPlotColorSource _
          OrElse e.OldAttributes.HatchBoundaryPlotColor <> e.NewAttributes.HatchBoundaryPlotColor _
          OrElse e.OldAttributes.HatchBoundaryPlotWeightMillimeters <> e.NewAttributes.HatchBoundaryPlotWeightMillimeters _
          OrElse e.OldAttributes.HatchBackgroundFillColor <> e.NewAttributes.HatchBackgroundFillColor _
          OrElse e.OldAttributes.HatchBackgroundFillPrintColor <> e.NewAttributes.HatchBackgroundFillPrintColor
      End If
      If ExpireObjects(e.RhinoObject.Id, , , geometry) > 0 Then DocumentModified()
    End Sub

    ''' <summary>
    ''' Opens an empty set that OnObjectAdded fills. SortedList.Add throws if this TransformEventId
    ''' is already open.
    ''' </summary>
    Private Sub OnBeforeTransformObjects(sender As Object, e As RhinoTransformObjectsEventArgs)
      If m_document.RhinoDocument Is Nothing Then Return

      m_objects_in_transform.Add(e.TransformEventId, New HashSet(Of Guid))
    End Sub

    ''' <summary>
    ''' Every collected id is expired as a geometry change without the attributes flag, and the set
    ''' is then closed. An unknown event id does nothing.
    ''' </summary>
    Private Sub OnAfterTransformObjects(sender As Object, e As RhinoAfterTransformObjectsEventArgs)
      If m_document.RhinoDocument Is Nothing Then Return

      Dim changed = False
      ' If this was a cancelled event, we'd get a GeneralTransformObjects instead of an AfterTransformObjects.
      Dim transformed As HashSet(Of Guid) = Nothing
      If m_objects_in_transform.TryGetValue(e.TransformEventId, transformed) Then
        Dim objects = m_document.RhinoDocument.Objects

        For Each id In transformed
          ' Or, not OrElse, so ExpireObjects still runs for the remaining ids after one returns a
          ' hit.
          changed = changed Or ExpireObjects(id, , False, True) > 0
        Next

        m_objects_in_transform.Remove(e.TransformEventId)
      End If

      If changed Then DocumentModified()
    End Sub
#End Region

#Region " Table eventing "
    ''' <summary>
    ''' Added events and every event type at or past Sorted are filtered out by enum order. The id
    ''' comes from the new state, or from the old state when the new one is Nothing; no id means no
    ''' expiry.
    ''' </summary>
    Private Sub InstanceDefinitionTableEvent(ByVal sender As Object, ByVal e As InstanceDefinitionTableEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         e.EventType <> InstanceDefinitionTableEventType.Added AndAlso
         e.EventType < InstanceDefinitionTableEventType.Sorted Then

        Dim def As Rhino.Geometry.InstanceDefinitionGeometry = e.NewState
        If def Is Nothing Then
          def = e.OldState
        End If

        Dim instanceDefinitionId As Guid? = def?.Id
        If instanceDefinitionId.HasValue AndAlso ExpireObjects(instanceDefinitionId.Value, e.EventType = InstanceDefinitionTableEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    ''' <summary>
    ''' Layer deletes and undeletes always count. Under MODEL_CONTENT, Modified counts only when
    ''' attribute snapshots of the old and new states differ by default equivalence. Every other
    ''' case returns False, including Modified when the symbol is off.
    ''' </summary>
    Friend Shared Function IsRelevantEvent(sender As Object, e As LayerTableEventArgs) As Boolean
      Select Case e.EventType

        Case LayerTableEventType.Deleted, LayerTableEventType.Undeleted
          Return True

#If MODEL_CONTENT Then
        Case LayerTableEventType.Modified
          Dim attributes1 = ModelLayer.Attributes.From(e.OldState, e.Document)
          Dim attributes2 = ModelLayer.Attributes.From(e.NewState, e.Document)
          Return Not EquivalenceComparisons.DefaultEquality.Equals(attributes1, attributes2)
#End If
      End Select

      Return False
    End Function

    ''' <summary>
    ''' Filtered first by IsRelevantEvent, then by the same Added and Sorted bounds as the other
    ''' tables. Expires users of the layer id and marks Deleted events as deletions.
    ''' </summary>
    Private Sub LayerTableEvent(ByVal sender As Object, ByVal e As LayerTableEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         IsRelevantEvent(sender, e) AndAlso
         e.EventType <> LayerTableEventType.Added AndAlso
         e.EventType < LayerTableEventType.Sorted Then

        Dim layer = If(e.NewState, e.OldState)
        Dim layerId As Guid? = layer?.Id
        If layerId.HasValue AndAlso ExpireObjects(layerId.Value, e.EventType = LayerTableEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    ''' <summary>
    ''' Same pattern as the layers but with no extra relevance filter: every non-Added event before
    ''' Sorted expires users of the linetype id.
    ''' </summary>
    Private Sub LinetypeTableEvent(ByVal sender As Object, ByVal e As LinetypeTableEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         e.EventType <> LinetypeTableEventType.Added AndAlso
         e.EventType < LinetypeTableEventType.Sorted Then

        Dim linetype = If(e.NewState, e.OldState)
        Dim linetypeId As Guid? = linetype?.Id
        If linetypeId.HasValue AndAlso ExpireObjects(linetypeId.Value, e.EventType = LinetypeTableEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    ''' <summary>
    ''' Same pattern, keyed by the hatch pattern id.
    ''' </summary>
    Private Sub HatchPatternTableEvent(ByVal sender As Object, ByVal e As HatchPatternTableEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         e.EventType <> HatchPatternTableEventType.Added AndAlso
         e.EventType < HatchPatternTableEventType.Sorted Then

        Dim hatchPattern = If(e.NewState, e.OldState)
        Dim hatchPatternId As Guid? = hatchPattern?.Id
        If hatchPatternId.HasValue AndAlso ExpireObjects(hatchPatternId.Value, e.EventType = HatchPatternTableEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    ''' <summary>
    ''' Same pattern, keyed by the dimension style id.
    ''' </summary>
    Private Sub DimensionStyleTableEvent(ByVal sender As Object, ByVal e As DimStyleTableEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         e.EventType <> DimStyleTableEventType.Added AndAlso
         e.EventType < DimStyleTableEventType.Sorted Then

        Dim dimensionStyle = If(e.NewState, e.OldState)
        Dim dimensionStyleId As Guid? = dimensionStyle?.Id
        If dimensionStyleId.HasValue AndAlso ExpireObjects(dimensionStyleId.Value, e.EventType = DimStyleTableEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    Private Sub LightTableEvent(ByVal sender As Object, ByVal e As LightTableEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         e.EventType <> LightTableEventType.Added AndAlso
         e.EventType < LightTableEventType.Sorted Then

        ' Without a new state, the light is looked up by LightIndex in the document's light table
        ' instead of using an old state.
        Dim light = If(e.NewState, e.Document.Lights(e.LightIndex))
        Dim lightId As Guid? = light?.Id
        If lightId.HasValue AndAlso ExpireObjects(lightId.Value, e.EventType = LightTableEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    ''' <summary>
    ''' The upper bound is &lt;= Modified rather than &lt; Sorted, so only event values up to
    ''' Modified, minus Added, pass.
    ''' </summary>
    Private Sub TextureMappingEvent(ByVal sender As Object, ByVal e As RhinoDoc.TextureMappingEventArgs)
      If IsRelevantDocument(e.Document) AndAlso
         e.EventType <> RhinoDoc.TextureMappingEventType.Added AndAlso
         e.EventType <= RhinoDoc.TextureMappingEventType.Modified Then

        Dim mapping = If(e.NewMapping, e.OldMapping)
        Dim mappingId As Guid? = mapping?.Id
        If mappingId.HasValue AndAlso ExpireObjects(mappingId.Value, e.EventType = RhinoDoc.TextureMappingEventType.Deleted, , ) > 0 Then DocumentModified()
      End If
    End Sub

    Private Sub MaterialTableEvent(ByVal sender As Object, ByVal e As MaterialTableEventArgs)
      If Not IsRelevantDocument(e.Document) Then Return

      Dim changed = False
      If e.EventType = MaterialTableEventType.Added OrElse
         e.EventType >= MaterialTableEventType.Sorted Then Return

      ' Unlike the other tables, the current table entry comes first and OldSettings is only the
      ' fallback.
      Dim material = If(e.Document.Materials(e.Index), e.OldSettings)
      Dim materialId As Guid? = material?.Id
      If Not materialId.HasValue Then Return

      ' Jump through a few hoops, we want to be able to classify the sources of change.
      If ExpireObjects(materialId.Value, e.EventType = MaterialTableEventType.Deleted, , ) > 0 Then changed = True

      ' Second thing to do is to check for a change in the render material UUID.
      ' This is a case where the user swaps out the custom render material definition.
      If e.EventType = MaterialTableEventType.Modified Then
        Dim renderMaterialId0 = e.OldSettings.RenderMaterialInstanceId
        Dim renderMaterialId1 = e.Document.Materials(e.Index).RenderMaterialInstanceId

        ' A changed render material instance id leaves the material's own id unchanged, and the
        ' id-based expiry above reaches only aware objects. So layers and objects that use this
        ' material index are expired explicitly, as attribute changes.
        If renderMaterialId0 <> renderMaterialId1 Then
          ' If material has changed, mark everything using this material index as expired.

          ' If layer uses this material, mark everything on that layer as expired.
          For Each layer In From x In e.Document.Layers Where Not x.IsDeleted
            ' Only non-deleted layers whose render material index equals e.Index have their layer
            ' id expired.
            If layer.RenderMaterialIndex <> e.Index Then Continue For
            If ExpireObjects(layer.Id, , True) > 0 Then changed = True
          Next

          ' Enumerate all objects.
          Dim material_settings = New ObjectEnumeratorSettings With {
            .MaterialIndexFilter = e.Index,
            .ActiveObjects = True
          }
          ' If objects use this material, mark them all as expired.
          For Each id In e.Document.Objects.GetObjectIdList(material_settings)
            ' The enumerator returns ids of active objects filtered by this material index; any
            ' hit sets changed.
            If ExpireObjects(id, , True) > 0 Then changed = True
          Next
        End If
      End If

      If changed Then DocumentModified()
    End Sub

    Private Sub RenderContentDeleteEvent(ByVal sender As Object, ByVal e As Rhino.Render.RenderContentEventArgs)
      RenderContentTableEvent(sender, e, True)
    End Sub

    Private Sub RenderContentTableEvent(ByVal sender As Object, ByVal e As Rhino.Render.RenderContentEventArgs)
      RenderContentTableEvent(sender, e, False)
    End Sub

    ''' <summary>
    ''' Walks from the changed content up through each parent. Example: a texture T inside material
    ''' M expires users of T, then users of M, then of any further ancestor.
    ''' </summary>
    Private Sub RenderContentTableEvent(ByVal sender As Object, ByVal e As Rhino.Render.RenderContentEventArgs, ByVal deleted As Boolean)
      If Not IsRelevantDocument(e.Document) Then Return

      Dim changed = False
      Dim content = e.Content

      While content IsNot Nothing
        ' Or evaluates ExpireObjects on every iteration, so all ancestors expire even after an
        ' earlier hit.
        changed = changed Or ExpireObjects(content.Id, deleted, , ) > 0
        content = content.Parent
      End While

      If changed Then DocumentModified()
    End Sub
#End Region

#Region " ViewInfo events "
    ''' <summary>
    ''' Destroy is reported as a deletion plus a geometry change.
    ''' </summary>
    Private Sub ViewDeleteEvent(ByVal sender As Object, ByVal e As Rhino.Display.ViewEventArgs)
      ViewTableEvent(sender, e, True, True)
    End Sub

    ''' <summary>
    ''' A rename is reported as an attribute change only, so only IGH_RemoteIDsAwareObject users
    ''' react.
    ''' </summary>
    Private Sub ViewNameEvent(ByVal sender As Object, ByVal e As Rhino.Display.ViewEventArgs)
      ViewTableEvent(sender, e, False, False)
    End Sub

    ''' <summary>
    ''' A modified view is reported as a geometry change.
    ''' </summary>
    Private Sub ViewModifiedEvent(ByVal sender As Object, ByVal e As Rhino.Display.ViewEventArgs)
      ViewTableEvent(sender, e, False, True)
    End Sub

    ''' <summary>
    ''' All view events key on the main viewport id of the view's document, filtered to the relevant
    ''' Rhino document.
    ''' </summary>
    Private Sub ViewTableEvent(ByVal sender As Object, ByVal e As Rhino.Display.ViewEventArgs, ByVal deleted As Boolean, ByVal geometry As Boolean)
      If Not IsRelevantDocument(e.View.Document) Then Return
      If ExpireObjects(e.View.MainViewport.Id, deleted, , geometry) > 0 Then DocumentModified()
    End Sub
#End Region

#Region " Expiration code "
    ''' <summary>
    ''' Inside an undo record or a command the change is only flagged, so one solution runs when
    ''' that ends; otherwise a solution is scheduled now.
    ''' </summary>
    Private Sub DocumentModified()
      If m_undo_recording OrElse
         Command.InCommand() Then
        m_document_modified = True
      Else
        ScheduleSolution()
      End If
    End Sub

    ''' <summary>
    ''' Builds the table if needed and expires every registered object that isn't Blank, ignoring id
    ''' matching and the SolutionPending check.
    ''' </summary>
    Private Sub ExpireAllObjects(Optional ByVal topLevel As Boolean = False)
      EnsureGuidTable()

      Dim objects = m_table.AllObjects
      If objects Is Nothing Then Return

      For Each obj In objects
        ' With topLevel, a nested object is replaced by its top-level owner when the owner is an
        ' IGH_ActiveObject; otherwise the nested object itself is expired.
        If topLevel AndAlso obj.Attributes IsNot Nothing AndAlso Not obj.Attributes.IsTopLevel Then
          obj = If(TryCast(obj.Attributes.GetTopLevel.DocObject, IGH_ActiveObject), obj)
        End If

        ' Blank objects hold no solution to expire. False asks ExpireSolution not to start a new
        ' solution itself.
        If obj.Phase <> GH_SolutionPhase.Blank Then obj.ExpireSolution(False)
      Next
    End Sub

    ''' <summary>
    ''' Returns how many objects were expired or had expiration deferred. It returns 0 while
    ''' SolutionPending is set, when no object registered id, or when every match was skipped.
    ''' </summary>
    Private Function ExpireObjects(ByVal id As Guid, Optional ByVal deleted As Boolean = False, Optional ByVal attributes As Boolean = True, Optional ByVal geometry As Boolean = False) As Integer
      If SolutionPending Then Return 0

      EnsureGuidTable()
      Dim objects = m_table.Objects(id)
      If objects Is Nothing Then Return 0
      If objects.Count = 0 Then Return 0

      Dim expired = 0
      Dim ignored = 0

      ' Flags are OR-combined; defaults deleted=False, attributes=True, geometry=False give
      ' Attributes alone, and deleted=True adds Deleted.
      Dim change As GH_RemoteIdChange
      If deleted Then change = change Or GH_RemoteIdChange.Deleted
      If attributes Then change = change Or GH_RemoteIdChange.Attributes
      If geometry Then change = change Or GH_RemoteIdChange.Geometry

      For Each obj In objects
        ' Locked object don't need expiration.
        If obj.Locked Then Continue For

        ' Blank object don't need expiration.
        If obj.Phase = GH_SolutionPhase.Blank Then Continue For

        ' Deleted or geometry objects always need expiration.
        ' If object is IRemoteIDs aware, everything needs to be reckoned with.
        If Not (deleted Or geometry) AndAlso Not TypeOf obj Is IGH_RemoteIDsAwareObject Then Continue For

        ' An object that isn't in this document any more is counted as ignored. Any ignored object
        ' makes the table be dropped after the loop, so the next rebuild leaves it out.
        Dim doc = obj.OnPingDocument
        If doc Is Nothing OrElse doc IsNot m_document Then
          ignored += 1
          Continue For
        End If

        ' During a running solution the expiry is deferred. If the object, or its top-level owner,
        ' is the component now solving, it is skipped and not counted; otherwise it gets a warning
        ' and a scheduled RemoteIdExpired call.
        If m_document.SolutionState = GH_ProcessStep.Process Then
          Dim current = GH_Component.SolvingComponent.Current
          If current IsNot If(obj.Attributes?.GetTopLevel.DocObject, obj) Then
            If current IsNot Nothing Then
              ' Only a GH_ActiveObject can register the solving component as an expiration
              ' trigger; a True result also expires its display.
              If TryCast(obj, GH_ActiveObject)?.AddRuntimeExpirationTrigger(current) Then obj.OnDisplayExpired(False)
              obj.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{obj.NickName}' data was expired by '{current.Name}' during the solution.")
            Else
              obj.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{obj.NickName}' data was expired during the solution.")
            End If
            ' Delay is 100 at solution depth 0 and 1000 deeper. The lambda captures obj, id and
            ' change, and reads m_document.RhinoDocument when it runs.
            doc.ScheduleSolution(If(doc.SolutionDepth = 0, 100, 1000), Sub() RemoteIdExpired(obj, m_document.RhinoDocument, id, change))
            expired += 1
          End If
        ElseIf RemoteIdExpired(obj, m_document.RhinoDocument, id, change) Then
          expired += 1
        End If
      Next

      If ignored > 0 Then
        ' Purge the guid table if any object was ignored, so we don't need to ignore it the next time.
        ClearGuidTable()
      End If

      Return expired
    End Function

    ''' <summary>
    ''' An aware object decides for itself, and its Boolean result is returned. Any other object is
    ''' expired outright and always counts as expired.
    ''' </summary>
    Private Shared Function RemoteIdExpired(obj As IGH_ActiveObject, document As RhinoDoc, id As Guid, change As GH_RemoteIdChange) As Boolean
      Dim remoteObject = TryCast(obj, IGH_RemoteIDsAwareObject)
      If remoteObject IsNot Nothing Then
        Return remoteObject.RemoteIdExpired(document, id, change)
      End If

      obj.ExpireSolution(False)
      Return True
    End Function
#End Region

#Region " Solution handling "
    ''' <summary>
    ''' Does nothing while the document is disabled or a solution is pending. It solves at once only
    ''' at depth 0, on Rhino's main thread, with ScheduleDelay 0. Otherwise the delay is 100 at
    ''' depth 0, 0 at depth 1 and 1000 deeper; e.g. depth 0 off the main thread gives 100.
    ''' </summary>
    Private Sub ScheduleSolution()
      If Not m_document.Enabled Then Return
      If SolutionPending Then Return

      If m_document.SolutionDepth = 0 AndAlso RhinoApp.IsOnMainThread AndAlso m_document.ScheduleDelay = 0 Then
        m_document.NewSolution(False)
        Return
      End If

      Dim delay = If(m_document.SolutionDepth = 0, 100, (If(m_document.SolutionDepth = 1, 0, 1000)))
      m_document.ScheduleSolution(delay)
    End Sub

#End Region

#Region " Guid table management "

    ''' <summary>
    ''' Reports 0 when the table hasn't been built or was dropped, otherwise the table's Count.
    ''' </summary>
    Public ReadOnly Property GuidTableRefCount As Integer
      Get
        If m_table Is Nothing Then Return 0
        Return m_table.Count
      End Get
    End Property

    ''' <summary>
    ''' Sets the field to Nothing rather than keeping an empty table, so EnsureGuidTable rebuilds it
    ''' on the next expiry.
    ''' </summary>
    Public Sub ClearGuidTable()
      If m_table Is Nothing Then Return
      m_table.Clear()
      m_table = Nothing
    End Sub

    ''' <summary>
    ''' Starts from an empty table. Each IGH_ActiveObject directly in the document registers the
    ''' remote ids it depends on.
    ''' </summary>
    Public Sub CreateGuidTable()
      ClearGuidTable()
      m_table = New GH_GuidTable
      For Each obj In m_document.Objects
        If TypeOf obj Is IGH_ActiveObject Then CType(obj, IGH_ActiveObject).RegisterRemoteIDs(m_table)
      Next
    End Sub

    ''' <summary>
    ''' Builds the table lazily; ExpireObjects and ExpireAllObjects call this before each lookup.
    ''' </summary>
    Public Sub EnsureGuidTable()
      If m_table Is Nothing Then
        CreateGuidTable()
      End If
    End Sub

#End Region

#Region " Debug description "
    ''' <summary>
    ''' Writes the enabled state and the deferred-modification flag, plus the table size only when a
    ''' table exists.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public Sub AppendToDebugLog(ByVal writer As GH_DebugDescriptionWriter) Implements IGH_DebugDescription.AppendToDebugLog
      writer.CreateBlock("Event Server")
      writer.WriteLine("Enabled:    {0}", Enabled)
      writer.WriteLine("Modified:   {0}", m_document_modified)
      If m_table IsNot Nothing Then
        writer.WriteLine("Table Size: {0}", m_table.Count)
      End If
      writer.CloseBlock()
    End Sub
#End Region

  End Class

End Namespace
