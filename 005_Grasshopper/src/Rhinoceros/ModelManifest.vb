' Keeps per-document caches of evaluated model content, keyed by Guid, and keeps them in step with
' changes to Rhino documents. The shared constructor registers a manifest for each open
' non-headless document that is not opened as a reference or merge, and subscribes to object,
' table, render-content, view and undo events. Each handler finds the changed item, empties that
' document's frozen cache if it held the item, and refreshes or flags the matching live entry in
' the synchronized cache. SynchronizationScope is an AsyncLocal flag that each scope saves and
' restores, and it picks which of the two caches the accessors read and write. It can also
' register a temporary manifest for a headless document. The public accessors return cached
' content while its weak reference is alive, and otherwise evaluate it from the document and cache
' it.
Imports System.Threading

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Commands
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros

  ''' <summary>
  ''' Manage synchronization of RhinoCommon model content
  ''' </summary>
  Friend Class ModelManifest

    ''' <summary>
    ''' Disposable scope that switches the synchronization flag for the current async flow and can
    ''' give a headless document a temporary manifest. Scopes nest only when disposed in reverse
    ''' order of creation, because each one restores the value it saw when it was built.
    ''' </summary>
    Private Structure SynchronizationScope
      Implements IDisposable
      ''' <summary>
      ''' AsyncLocal gives each async flow its own copy of the flag, so a scope opened in one flow
      ''' does not change what another flow reads.
      ''' </summary>
      Private Shared ReadOnly _Active As AsyncLocal(Of Boolean) = New AsyncLocal(Of Boolean)
      ''' <summary>
      ''' Flag value seen when this scope was created; Dispose puts it back.
      ''' </summary>
      Private ReadOnly WasActive As Boolean
      ''' <summary>
      ''' Serial number of the headless document this scope registered, or 0 when it registered
      ''' none. Dispose tests for 0 to decide whether to remove a manifest.
      ''' </summary>
      Private ReadOnly DocumentId As UInteger

      Public Shared ReadOnly Property Active As Boolean
        Get
          Return _Active.Value
        End Get
      End Property

      ''' <summary>
      ''' With a document, builds an isolated scope: the document must be headless and must not
      ''' already have a manifest. A fresh manifest is registered, and its tracking info is audited
      ''' and purged before any lookups are made.
      ''' </summary>
      Friend Sub New(active As Boolean, Optional document As RhinoDoc = Nothing)
        ' Save before overwriting, so Dispose can restore the outer scope's value. For example, a
        ' False scope nested inside a True scope reads True here and puts True back on Dispose.
        WasActive = _Active.Value
        _Active.Value = active
        ' Non-headless documents get their manifests from the document events in the shared
        ' constructor, so an isolated scope accepts only headless ones.
        If document IsNot Nothing Then
          If Not document.IsHeadless Then
            Throw New ArgumentException(String.Format("Document 0x{0:X8} is in use by Rhino", document.RuntimeSerialNumber), "document")
          ElseIf Documents.ContainsKey(document.RuntimeSerialNumber) Then
            Throw New ArgumentException(String.Format("Document manifest 0x{0:X8} is already in use", document.RuntimeSerialNumber), "document")
          Else
            ' This manifest lives only as long as the scope. ManifestOf returns it for the
            ' headless document only while no synchronization scope is active.
            Documents.Add(document.RuntimeSerialNumber, New ModelManifest())
            AuditTrackingInfo(document, ModelContentEnabler.TrackingAction.Audit Or ModelContentEnabler.TrackingAction.Purge)
            DocumentId = document.RuntimeSerialNumber
          End If
        End If
      End Sub

      ''' <summary>
      ''' Restores the outer flag value and drops any manifest this scope registered.
      ''' </summary>
      Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        _Active.Value = WasActive
        If DocumentId > 0UI Then
          Documents.Remove(DocumentId)
        End If
      End Sub
    End Structure

#Region "Synchronization Management"

    ''' <summary>
    ''' Maps a document's runtime serial number to its manifest. Non-headless documents are added by
    ''' the open and new-document events and removed on close; headless documents are added only by
    ''' an isolated SynchronizationScope.
    ''' </summary>
    Private Shared ReadOnly Documents As New Dictionary(Of UInteger, ModelManifest)
    ''' <summary>
    ''' Ids of objects named by a ReplaceRhinoObject event whose following add or undelete has not
    ''' yet arrived. The delete and add handlers use it to treat a replacement as one modification.
    ''' </summary>
    Private Shared ReadOnly ObjectsInFlux As New HashSet(Of ModelContentId)

    ''' <summary>
    ''' Picks the manifest that lookups should use. A headless document has one only when it is
    ''' isolated and no synchronization scope is active; otherwise Nothing is returned and nothing
    ''' is cached.
    ''' </summary>
    Private Shared Function ManifestOf(ByVal document As RhinoDoc) As ModelManifest
      Dim manifest As ModelManifest = Nothing
      ' A non-headless document is indexed directly, so a document missing from Documents raises
      ' KeyNotFoundException instead of returning Nothing.
      Return If(document.IsHeadless, If(SynchronizationScope.Active, Nothing, If(Documents.TryGetValue(document.RuntimeSerialNumber, manifest), manifest, Nothing)), Documents(document.RuntimeSerialNumber))
    End Function

    ''' <summary>
    ''' Runs once, on first use of the class. Documents already open at that point are registered as
    ''' if they had just been opened, and then every event the class reacts to is hooked up.
    ''' </summary>
    Shared Sub New()
      '
      'Open documents
      '
      For Each document As RhinoDoc In RhinoDoc.OpenDocuments(False)
        ' Passing False for reference and merge makes every already-open non-headless document get
        ' a manifest and a deferred audit.
        OnBeginOpenDocument(document, False, False)
        OnEndOpenDocument(document, False, False)
      Next
      '
      'Begin documents
      '
      AddHandler RhinoDoc.NewDocument, Sub(s, e)
                                         ' A new non-headless document gets an empty manifest.
                                         ' Headless documents are left to IsolatedScope.
                                         If Not e.Document.IsHeadless Then
                                           Documents.Add(e.DocumentSerialNumber, New ModelManifest())
                                         End If
                                       End Sub
      AddHandler RhinoDoc.BeginOpenDocument, Sub(s, e)
                                               OnBeginOpenDocument(e.Document, e.Reference, e.Merge)
                                             End Sub
      ' The audit is started only after the opened document has drawn its first views, by way of
      ' OnEndOpenDocument.
      AddHandler RhinoDoc.EndOpenDocumentInitialViewUpdate, Sub(s, e)
                                                              OnEndOpenDocument(e.Document, e.Reference, e.Merge)
                                                            End Sub
      AddHandler RhinoDoc.CloseDocument, AddressOf OnCloseDocument

      '
      '(Recursive) object events
      '
      AddHandler RhinoDoc.ReplaceRhinoObject, Sub(s, e)
                                                ' Marks the object as being replaced. The delete
                                                ' handler below then ignores it, and the add or
                                                ' undelete handler handles it as one modification.
                                                ObjectsInFlux.Add(New ModelContentId(e.Document, e.ObjectId))
                                              End Sub
      AddHandler RhinoDoc.AddRhinoObject, Sub(s, e)
                                            With e.TheObject
                                              ' Remove returns True only for an id marked by a
                                              ' replace. That add is a modification of an existing
                                              ' object, not a new one.
                                              If ObjectsInFlux.Remove(New ModelContentId(.Document, .Id)) Then
                                                ' If no transformation is in progress,
                                                ' Transformations is Nothing, the ?. expression
                                                ' gives Nothing, and the object is refreshed now.
                                                ' Inside a transformation, Add returns a Boolean, so
                                                ' the refresh waits for AfterTransformEvent.
                                                If Transformations?.Add(New ModelContentId(.Document, e.ObjectId)) Is Nothing Then
                                                  ObjectTableEvent(.Document, e.TheObject, Nothing)
                                                End If
                                              Else
                                                ' An add that was not preceded by a replace. Passing
                                                ' Nothing for deleted refreshes the cached
                                                ' attributes instead of flagging a deletion.
                                                ObjectTableEvent(.Document, e.TheObject, Nothing)
                                              End If
                                            End With
                                          End Sub
      AddHandler RhinoDoc.DeleteRhinoObject, Sub(s, e)
                                               With e.TheObject
                                                 ' A delete that belongs to a replace is skipped, so
                                                 ' the cached entry is not flagged as deleted in
                                                 ' between.
                                                 If Not ObjectsInFlux.Contains(New ModelContentId(.Document, .Id)) Then
                                                   ObjectTableEvent(.Document, e.TheObject, True)
                                                 End If
                                               End With
                                             End Sub
      AddHandler RhinoDoc.UndeleteRhinoObject, Sub(s, e)
                                                 With e.TheObject
                                                   ' An undelete of an id marked by a replace is a
                                                   ' modification, so the attributes are rebuilt.
                                                   ' Otherwise only the Deleted flag is cleared.
                                                   If ObjectsInFlux.Remove(New ModelContentId(.Document, .Id)) Then
                                                     ObjectTableEvent(.Document, e.TheObject, Nothing)
                                                   Else
                                                     ObjectTableEvent(.Document, e.TheObject, False)
                                                   End If
                                                 End With
                                               End Sub
      AddHandler RhinoDoc.ModifyObjectAttributes, Sub(s, e)
                                                    ObjectTableEvent(e.Document, e.RhinoObject, Nothing)
                                                  End Sub
      ' Transform events are paired by TransformEventId. Objects replaced between them are
      ' collected and refreshed in one batch when the transform ends.
      AddHandler RhinoDoc.BeforeTransformObjects, Sub(s, e)
                                                    BeforeTransformEvent(e.TransformEventId)
                                                  End Sub
      AddHandler RhinoDoc.AfterTransformObjects, Sub(s, e)
                                                   AfterTransformEvent(e.TransformEventId)
                                                 End Sub
      ' A purge drops the entry from the synchronized cache completely, where a delete only flags
      ' it.
      AddHandler RhinoDoc.PurgeRhinoObject, Sub(s, e)
                                              ObjectPurgeEvent(e.TheObject.Document, e.TheObject)
                                            End Sub
      '
      'Table events
      '
      AddHandler RhinoDoc.LightTableEvent, AddressOf LightTableEvent
      AddHandler RhinoDoc.LayerTableEvent, AddressOf LayerTableEvent
      AddHandler RhinoDoc.InstanceDefinitionTableEvent, AddressOf InstanceDefinitionTableEvent
      AddHandler RhinoDoc.LinetypeTableEvent, AddressOf LinetypeTableEvent
      AddHandler RhinoDoc.HatchPatternTableEvent, AddressOf HatchPatternTableEvent
      AddHandler RhinoDoc.DimensionStyleTableEvent, AddressOf DimensionStyleTableEvent
      AddHandler RhinoDoc.SectionStyleTableEvent, AddressOf SectionStyleTableEvent
      AddHandler RhinoDoc.TextureMappingEvent, AddressOf TextureMappingTableEvent
      AddHandler RhinoDoc.MaterialTableEvent, AddressOf MaterialTableEvent
      '
      'Render concept events
      '
      AddHandler RenderContent.ContentDeleted, Sub(s, e)
                                                 RenderContentEvent(e.Document, e.Content, True)
                                               End Sub
      AddHandler RenderContent.ContentChanged, Sub(s, e)
                                                 RenderContentEvent(e.Document, e.Content, False)
                                               End Sub
      AddHandler RenderContent.ContentReplaced, Sub(s, e)
                                                  RenderContentEvent(e.Document, e.Content, False)
                                                End Sub
      '
      'Viewport events
      '
      AddHandler RhinoView.Destroy, Sub(s, e)
                                      ViewTableEvent(e.View.Document, e.View.MainViewport, True, True)
                                    End Sub
      AddHandler RhinoView.Rename, Sub(s, e)
                                     ViewTableEvent(e.View.Document, e.View.MainViewport, False, True)
                                   End Sub
      AddHandler RhinoView.Modified, Sub(s, e)
                                       ViewTableEvent(e.View.Document, e.View.MainViewport, False, False)
                                     End Sub
      '
      'General events
      '
      AddHandler Command.UndoRedo, AddressOf UndoEvent
    End Sub

    ''' <summary>
    ''' Registers a manifest only for a non-headless document that is opened as itself. Importing
    ''' content by reference or by merge goes into a document that already has its manifest.
    ''' </summary>
    Private Shared Sub OnBeginOpenDocument(document As RhinoDoc, reference As Boolean, merge As Boolean)
      If Not document.IsHeadless AndAlso Not reference AndAlso Not merge Then
        Documents.Add(document.RuntimeSerialNumber, New ModelManifest())
      End If
    End Sub

    ''' <summary>
    ''' Uses the same test as OnBeginOpenDocument, so only documents that got a manifest at open
    ''' time are audited.
    ''' </summary>
    Private Shared Sub OnEndOpenDocument(document As RhinoDoc, reference As Boolean, merge As Boolean)
      If Not document.IsHeadless AndAlso Not reference AndAlso Not merge Then
        ' The audit runs when Rhino is idle. AuditTrackingInfo returns False without auditing
        ' while a command is running or undo is being recorded.
        IdleAction.InvokeAsync(Function() AuditTrackingInfo(document, ModelContentEnabler.TrackingAction.Audit Or ModelContentEnabler.TrackingAction.Purge))
      End If
    End Sub

    ''' <summary>
    ''' Runs ModelContentEnabler's tracking audit without leaving an undo record or a modified flag.
    ''' It returns False and does nothing while a command is running or undo recording is active,
    ''' and True after the audit has run.
    ''' </summary>
    Friend Shared Function AuditTrackingInfo(document As RhinoDoc, action As ModelContentEnabler.TrackingAction) As Boolean
      'Check active command to see if we're initializing
      If RhinoApp.InCommand <> 0 Then
        Return False
      ElseIf document.UndoRecordingIsActive Then
        Return False
      Else
        ' Save the undo and modified states so the Finally block can put them back even if the
        ' audit throws.
        Dim active = document.UndoRecordingEnabled
        Dim modified = document.Modified
        Try
          ' Turning undo recording off keeps the audit's changes out of the user's undo history.
          document.UndoRecordingEnabled = False
          ModelContentEnabler.AuditTrackingInfo(document, action)
          Return True
        Finally
          ' Restoring Modified means the audit alone does not mark the document as changed.
          document.Modified = modified
          document.UndoRecordingEnabled = active
        End Try
      End If
    End Function

    ''' <summary>
    ''' Checks one serial property and removes by another. Both identify the document being closed,
    ''' and with the check Remove is called only when a manifest exists.
    ''' </summary>
    Private Shared Sub OnCloseDocument(sender As Object, e As DocumentEventArgs)
      If Documents.ContainsKey(e.Document.RuntimeSerialNumber) Then
        Documents.Remove(e.DocumentSerialNumber)
      End If
    End Sub

    ''' <summary>
    ''' Reference-model objects and documents without a manifest are ignored. For others, any frozen
    ''' cache holding the id is emptied and the synchronized entry is dropped.
    ''' </summary>
    Private Shared Sub ObjectPurgeEvent(document As RhinoDoc, content As RhinoObject)
      If document IsNot Nothing AndAlso content IsNot Nothing AndAlso content.ReferenceModelSerialNumber = 0 Then
        Dim manifest As ModelManifest = Nothing
        If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
          Dim id = content.Id
          ' Each handler calls this before touching the synchronized cache, so a frozen view that
          ' held the changed item is discarded first.
          DocumentModified(manifest.Frozen, id, True)
          manifest.Synchronized.Remove(id)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Common update path for object and light changes. deleted = True or False only sets the
    ''' cached Deleted flag; Nothing rebuilds the cached attributes from the live object.
    ''' </summary>
    Private Shared Sub ObjectTableEvent(document As RhinoDoc, content As RhinoObject, deleted? As Boolean)
      ' Content from reference models (ReferenceModelSerialNumber not 0) is never tracked, so it
      ' is skipped.
      If document IsNot Nothing AndAlso content IsNot Nothing AndAlso content.ReferenceModelSerialNumber = 0 Then
        Dim manifest As ModelManifest = Nothing
        If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
          Dim id = content.Id
          DocumentModified(manifest.Frozen, id, True)
          Dim reference As ModelContent = Nothing
          ' Only content that is cached and still alive is refreshed. Content that was never
          ' requested, or has been collected, gets no work.
          If TryGetContent(manifest.Synchronized, id, reference) Then
            If deleted IsNot Nothing Then
              reference.Attribs.Deleted = deleted.Value
            ElseIf Not reference.Attribs.Notifying Then
              ' The rebuild runs in a synchronization scope, so any content looked up while
              ' building the attributes comes from and goes to the synchronized cache.
              Using New SynchronizationScope(True)
                Try
                  reference.Attribs.Notifying = True
                  ' Passing Nothing for the document differs from the table handlers below, which
                  ' pass the document to their From calls.
                  Dim attribs = Model.ModelObject.Attributes.From(content, Nothing)
                  If attribs Is Nothing Then
                    manifest.Synchronized.Remove(id)
                  Else
                    ' RuntimeId ties the new attributes to this document and id, and TryGetFrozen
                    ' uses it later to find the frozen copy.
                    attribs.RuntimeId = New ModelContentId(document, id)
                    reference.Attribs = attribs
                  End If
                Catch
                  manifest.Synchronized.Remove(id)
                Finally
                  ' This runs after the assignment above, so it clears the flag on whatever
                  ' Attribs the reference holds at that point.
                  reference.Attribs.Notifying = False
                End Try
              End Using
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Open transformations keyed by TransformEventId. SortedList keeps the keys in ascending
    ''' order, so the last value belongs to the highest id.
    ''' </summary>
    Private Shared ReadOnly _Transformations As New SortedList(Of UInteger, HashSet(Of ModelContentId))
    Private Shared ReadOnly Property Transformations As HashSet(Of ModelContentId)
      Get
        ' Returns the set for the highest open id, or Nothing when none is open. For example, with
        ' transforms 7 and 9 both open, objects replaced now are added to 9's set.
        Return If(_Transformations.Count > 0, _Transformations.Values(_Transformations.Values.Count - 1), Nothing)
      End Get
    End Property

    ''' <summary>
    ''' Add throws if the same TransformEventId is opened twice before it is closed.
    ''' </summary>
    Private Shared Sub BeforeTransformEvent(id As UInteger)
      _Transformations.Add(id, New HashSet(Of ModelContentId))
    End Sub

    ''' <summary>
    ''' Refreshes every object collected for this transform, along with its texture mapping, and
    ''' then closes the set. An unknown id does nothing.
    ''' </summary>
    Private Shared Sub AfterTransformEvent(id As UInteger)
      Dim transformations As HashSet(Of ModelContentId) = Nothing
      If _Transformations.TryGetValue(id, transformations) Then
        ' Each collected id holds its own document, so one transform set can refresh objects
        ' across documents.
        For Each mcid In transformations
          Dim document = mcid.Document
          If document IsNot Nothing Then
            ' Find may return Nothing for an object that is no longer in the table;
            ' ObjectTableEvent ignores Nothing content.
            Dim rhinoObject = document.Objects.Find(mcid.ContentId)
            ObjectTableEvent(document, rhinoObject, Nothing)
            Render.ModelTextureMapping.Update(rhinoObject)
          End If
        Next
        ' Removing the key makes Transformations fall back to the next-highest open set, or to
        ' Nothing.
        _Transformations.Remove(id)
      End If
    End Sub

    ''' <summary>
    ''' Sends light table changes through ObjectTableEvent. Added and Modified rebuild the entry,
    ''' Deleted and Undeleted set its flag, and other event types are ignored.
    ''' </summary>
    Private Shared Sub LightTableEvent(sender As Object, e As LightTableEventArgs)
      Select Case e.EventType
        ' NewState is used when present; otherwise the light is read from the document's light
        ' table at the event's index.
        Case LightTableEventType.Added : ObjectTableEvent(e.Document, If(e.NewState, e.Document.Lights(e.LightIndex)), Nothing)
        Case LightTableEventType.Deleted : ObjectTableEvent(e.Document, If(e.NewState, e.Document.Lights(e.LightIndex)), True)
        Case LightTableEventType.Undeleted : ObjectTableEvent(e.Document, If(e.NewState, e.Document.Lights(e.LightIndex)), False)
        Case LightTableEventType.Modified : ObjectTableEvent(e.Document, If(e.NewState, e.Document.Lights(e.LightIndex)), Nothing)
        Case Else
          Return
      End Select
    End Sub

    ''' <summary>
    ''' Walks the ancestors of layer, starting at its parent rather than at the layer itself. A
    ''' layer is therefore never its own child, and any depth of ancestry matches.
    ''' </summary>
    Private Shared Function IsChildOf(layer As Layer, parentId As Guid) As Boolean
      layer = layer.ParentLayer(False)
      While layer IsNot Nothing
        If layer.Id = parentId Then Return True
        layer = layer.ParentLayer(False)
      End While
      Return False
    End Function

    ''' <summary>
    ''' Collects every descendant of parent, not only its direct children, by testing each layer in
    ''' the table. The cost grows with the number of layers times their nesting depth.
    ''' </summary>
    Private Shared Function LayerChilds(document As RhinoDoc, parent As Layer) As List(Of Layer)
      Dim list As New List(Of Layer)
      For Each layer In document.Layers
        If IsChildOf(layer, parent.Id) Then
          list.Add(layer)
        End If
      Next
      Return list
    End Function

    ''' <summary>
    ''' Filters layer events through GH_DocumentEventServer and ignores added and other event types.
    ''' NewState is preferred, with OldState as the fallback, and reference-model layers are
    ''' skipped.
    ''' </summary>
    Private Shared Sub LayerTableEvent(sender As Object, e As LayerTableEventArgs)
      If GH_DocumentEventServer.IsRelevantEvent(sender, e) Then
        Select Case e.EventType
          Case LayerTableEventType.Deleted, LayerTableEventType.Undeleted, LayerTableEventType.Modified
            Dim document = e.Document
            If document Is Nothing Then Exit Select
            Dim layer = If(e.NewState, e.OldState)
            If layer Is Nothing OrElse layer.ReferenceModelSerialNumber <> 0 Then Exit Select
            LayerTableEvent(document, layer, e.EventType)
            ' When a layer is renamed, every descendant found by LayerChilds is refreshed as well
            ' as the layer itself.
            If e.EventType = LayerTableEventType.Modified AndAlso e.OldState.Name <> e.NewState.Name Then
              For Each child In LayerChilds(document, layer)
                LayerTableEvent(document, child, e.EventType)
              Next
            End If
        End Select
      End If
    End Sub

    ''' <summary>
    ''' Update for one layer. Unlike ObjectTableEvent, it has no Notifying guard and no exception
    ''' handler around the rebuild.
    ''' </summary>
    Private Shared Sub LayerTableEvent(document As RhinoDoc, layer As Layer, eventType As LayerTableEventType)
      Dim manifest As ModelManifest = Nothing
      If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
        Dim id = layer.Id
        ' Empties the frozen cache if it held this layer, whether or not the synchronized cache
        ' holds it.
        DocumentModified(manifest.Frozen, id, True)
        Dim reference As ModelContent = Nothing
        If TryGetContent(manifest.Synchronized, id, reference) Then
          Select Case eventType
            Case LayerTableEventType.Deleted : reference.Attribs.Deleted = True
            Case LayerTableEventType.Undeleted : reference.Attribs.Deleted = False
            Case LayerTableEventType.Modified
              Using New SynchronizationScope(True)
                Dim attribs = Model.ModelLayer.Attributes.From(layer, document)
                If attribs Is Nothing Then
                  manifest.Synchronized.Remove(id)
                Else
                  attribs.RuntimeId = New ModelContentId(document, id)
                  reference.Attribs = attribs
                End If
              End Using
          End Select
        End If
      End If
    End Sub

    ''' <summary>
    ''' Same pattern as the layer handler, for block definitions. The modified attributes are built
    ''' from the table's current definition found by id, not from the event's state objects.
    ''' </summary>
    Private Shared Sub InstanceDefinitionTableEvent(sender As Object, e As InstanceDefinitionTableEventArgs)
      Select Case e.EventType
        Case InstanceDefinitionTableEventType.Deleted, InstanceDefinitionTableEventType.Undeleted, InstanceDefinitionTableEventType.Modified
          Dim document = e.Document
          If document Is Nothing Then Exit Select
          Dim manifest As ModelManifest = Nothing
          If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
            ' NewState is preferred, with OldState as the fallback, so a deleted definition that
            ' has only an old state is still matched by its id.
            Dim definition = If(e.NewState, e.OldState)
            If definition Is Nothing OrElse definition.ReferenceModelSerialNumber <> 0 Then Exit Select
            Dim id = definition.Id
            DocumentModified(manifest.Frozen, id, True)
            Dim reference As ModelContent = Nothing
            If TryGetContent(manifest.Synchronized, id, reference) Then
              Select Case e.EventType
                Case InstanceDefinitionTableEventType.Deleted : reference.Attribs.Deleted = True
                Case InstanceDefinitionTableEventType.Undeleted : reference.Attribs.Deleted = False
                Case InstanceDefinitionTableEventType.Modified
                  Using New SynchronizationScope(True)
                    Dim attribs = Model.ModelInstanceDefinition.Attributes.From(document.InstanceDefinitions.FindId(id), document)
                    If attribs Is Nothing Then
                      manifest.Synchronized.Remove(id)
                    Else
                      attribs.RuntimeId = New ModelContentId(document, id)
                      reference.Attribs = attribs
                    End If
                  End Using
              End Select
            End If
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Only Deleted, Undeleted and Modified get through the first Select; every other linetype
    ''' event returns early. The rest follows the shared manifest and cache pattern.
    ''' </summary>
    Private Shared Sub LinetypeTableEvent(sender As Object, e As LinetypeTableEventArgs)
      Select Case e.EventType
        Case LinetypeTableEventType.Deleted, LinetypeTableEventType.Undeleted, LinetypeTableEventType.Modified
        Case Else : Return
      End Select
      Dim document = e.Document
      If document Is Nothing Then Return
      Dim manifest As ModelManifest = Nothing
      If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
        Dim linetype = If(e.NewState, e.OldState)
        If linetype Is Nothing OrElse linetype.ReferenceModelSerialNumber <> 0 Then Return
        Dim id = linetype.Id
        DocumentModified(manifest.Frozen, id, True)
        Dim reference As ModelContent = Nothing
        If TryGetContent(manifest.Synchronized, id, reference) Then
          Select Case e.EventType
            Case LinetypeTableEventType.Deleted : reference.Attribs.Deleted = True
            Case LinetypeTableEventType.Undeleted : reference.Attribs.Deleted = False
            Case LinetypeTableEventType.Modified
              Using New SynchronizationScope(True)
                Dim attribs = Drafting.ModelLinetype.Attributes.From(linetype, document)
                If attribs Is Nothing Then
                  manifest.Synchronized.Remove(id)
                Else
                  attribs.RuntimeId = New ModelContentId(document, id)
                  reference.Attribs = attribs
                End If
              End Using
          End Select
        End If
      End If
    End Sub

    ''' <summary>
    ''' Same early-return filter and cache update as LinetypeTableEvent, applied to hatch patterns.
    ''' </summary>
    Private Shared Sub HatchPatternTableEvent(sender As Object, e As HatchPatternTableEventArgs)
      Select Case e.EventType
        Case HatchPatternTableEventType.Deleted, HatchPatternTableEventType.Undeleted, HatchPatternTableEventType.Modified
        Case Else : Return
      End Select
      Dim document = e.Document
      If document Is Nothing Then Return
      Dim manifest As ModelManifest = Nothing
      If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
        Dim pattern = If(e.NewState, e.OldState)
        If pattern Is Nothing OrElse pattern.ReferenceModelSerialNumber <> 0 Then Return
        Dim id = pattern.Id
        DocumentModified(manifest.Frozen, id, True)
        Dim reference As ModelContent = Nothing
        If TryGetContent(manifest.Synchronized, id, reference) Then
          Select Case e.EventType
            Case HatchPatternTableEventType.Deleted : reference.Attribs.Deleted = True
            Case HatchPatternTableEventType.Undeleted : reference.Attribs.Deleted = False
            Case HatchPatternTableEventType.Modified
              Using New SynchronizationScope(True)
                Dim attribs = Drafting.ModelHatchPattern.Attributes.From(pattern, document)
                If attribs Is Nothing Then
                  manifest.Synchronized.Remove(id)
                Else
                  attribs.RuntimeId = New ModelContentId(document, id)
                  reference.Attribs = attribs
                End If
              End Using
          End Select
        End If
      End If
    End Sub

    ''' <summary>
    ''' Same manifest, frozen-clear and synchronized-refresh pattern as the other tables, applied to
    ''' dimension (annotation) styles.
    ''' </summary>
    Private Shared Sub DimensionStyleTableEvent(sender As Object, e As DimStyleTableEventArgs)
      Select Case e.EventType
        Case DimStyleTableEventType.Deleted, DimStyleTableEventType.Undeleted, DimStyleTableEventType.Modified
          Dim document = e.Document
          If document Is Nothing Then Exit Select
          Dim manifest As ModelManifest = Nothing
          If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
            Dim style = If(e.NewState, e.OldState)
            If style Is Nothing OrElse style.ReferenceModelSerialNumber <> 0 Then Exit Select
            Dim id = style.Id
            DocumentModified(manifest.Frozen, id, True)
            Dim reference As ModelContent = Nothing
            If TryGetContent(manifest.Synchronized, id, reference) Then
              Select Case e.EventType
                Case DimStyleTableEventType.Deleted : reference.Attribs.Deleted = True
                Case DimStyleTableEventType.Undeleted : reference.Attribs.Deleted = False
                Case DimStyleTableEventType.Modified
                  Using New SynchronizationScope(True)
                    Dim attribs = Annotations.ModelAnnotationStyle.Attributes.From(style, document)
                    If attribs Is Nothing Then
                      manifest.Synchronized.Remove(id)
                    Else
                      attribs.RuntimeId = New ModelContentId(document, id)
                      reference.Attribs = attribs
                    End If
                  End Using
              End Select
            End If
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Same pattern again, applied to section styles.
    ''' </summary>
    Private Shared Sub SectionStyleTableEvent(sender As Object, e As SectionStyleTableEventArgs)
      Select Case e.EventType
        Case SectionStyleTableEventType.Deleted, SectionStyleTableEventType.Undeleted, SectionStyleTableEventType.Modified
          Dim document = e.Document
          If document Is Nothing Then Exit Select
          Dim manifest As ModelManifest = Nothing
          If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
            Dim style = If(e.NewState, e.OldState)
            If style Is Nothing OrElse style.ReferenceModelSerialNumber <> 0 Then Exit Select
            Dim id = style.Id
            DocumentModified(manifest.Frozen, id, True)
            Dim reference As ModelContent = Nothing
            If TryGetContent(manifest.Synchronized, id, reference) Then
              Select Case e.EventType
                Case SectionStyleTableEventType.Deleted : reference.Attribs.Deleted = True
                Case SectionStyleTableEventType.Undeleted : reference.Attribs.Deleted = False
                Case SectionStyleTableEventType.Modified
                  Using New SynchronizationScope(True)
                    Dim attribs = Drafting.ModelSectionStyle.Attributes.From(style, document)
                    If attribs Is Nothing Then
                      manifest.Synchronized.Remove(id)
                    Else
                      attribs.RuntimeId = New ModelContentId(document, id)
                      reference.Attribs = attribs
                    End If
                  End Using
              End Select
            End If
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Texture mappings follow the shared pattern, but a modified mapping keeps some settings from
    ''' the cached entry.
    ''' </summary>
    Private Shared Sub TextureMappingTableEvent(sender As Object, e As RhinoDoc.TextureMappingEventArgs)
      Select Case e.EventType
        Case RhinoDoc.TextureMappingEventType.Deleted, RhinoDoc.TextureMappingEventType.Undeleted, RhinoDoc.TextureMappingEventType.Modified
          Dim document = e.Document
          If document Is Nothing Then Exit Select
          Dim manifest As ModelManifest = Nothing
          If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
            Dim mapping = If(e.NewMapping, e.OldMapping)
            If mapping Is Nothing OrElse mapping.ReferenceModelSerialNumber <> 0 Then Exit Select
            Dim id = mapping.Id
            DocumentModified(manifest.Frozen, id, True)
            Dim reference As ModelContent = Nothing
            If TryGetContent(manifest.Synchronized, id, reference) Then
              Select Case e.EventType
                Case RhinoDoc.TextureMappingEventType.Deleted : reference.Attribs.Deleted = True
                Case RhinoDoc.TextureMappingEventType.Undeleted : reference.Attribs.Deleted = False
                Case RhinoDoc.TextureMappingEventType.Modified
                  Using New SynchronizationScope(True)
                    ' If the cached entry is a ModelTextureMapping, its Channel and LocalTransform
                    ' carry over into the rebuilt attributes. Otherwise TryCast gives Nothing and
                    ' the ?. operators pass Nothing for both.
                    Dim texture_reference = TryCast(reference, Render.ModelTextureMapping)
                    Dim attribs = Render.ModelTextureMapping.Attributes.From(mapping, texture_reference?.Channel, texture_reference?.LocalTransform, document)
                    If attribs Is Nothing Then
                      manifest.Synchronized.Remove(id)
                    Else
                      attribs.RuntimeId = New ModelContentId(document, id)
                      reference.Attribs = attribs
                    End If
                  End Using
              End Select
            End If
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Material changes update the cached material. They also refresh layers and objects that use
    ''' the material slot when its render material instance has been swapped.
    ''' </summary>
    Private Shared Sub MaterialTableEvent(sender As Object, e As MaterialTableEventArgs)
      Select Case e.EventType
        Case MaterialTableEventType.Deleted, MaterialTableEventType.Undeleted, MaterialTableEventType.Modified
          Dim document = e.Document
          If document Is Nothing Then Exit Select
          Dim manifest As ModelManifest = Nothing
          If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
            ' The material is read from the table at the event's index, with OldSettings as the
            ' fallback when the table gives Nothing.
            Dim material = If(e.Document.Materials(e.Index), e.OldSettings)
            If material Is Nothing OrElse material.ReferenceModelSerialNumber <> 0 Then Exit Select
            Dim id = material.Id
            DocumentModified(manifest.Frozen, id, True)
            Dim reference As ModelContent = Nothing
            If TryGetContent(manifest.Synchronized, id, reference) Then
              Select Case e.EventType
                Case MaterialTableEventType.Deleted : reference.Attribs.Deleted = True
                Case MaterialTableEventType.Undeleted : reference.Attribs.Deleted = False
                Case MaterialTableEventType.Modified
                  Using New SynchronizationScope(True)
                    Dim attribs = Render.ModelRenderMaterial.Attributes.From(material, document)
                    If attribs Is Nothing Then
                      manifest.Synchronized.Remove(id)
                    Else
                      attribs.RuntimeId = New ModelContentId(document, id)
                      reference.Attribs = attribs
                    End If
                  End Using
              End Select
            End If
            ' A modify can point the slot at a different render material instance. If the old
            ' instance is still cached, every live, non-reference layer and object using index
            ' e.Index is refreshed so that its cached attributes pick up the new one.
            If e.EventType = MaterialTableEventType.Modified Then
              Dim rmi_old = e.OldSettings.RenderMaterialInstanceId
              Dim rmi_new = document.Materials(e.Index).RenderMaterialInstanceId
              ' The reference variable is reused here, only for the cache test on the old instance
              ' id.
              If rmi_old <> rmi_new AndAlso TryGetContent(manifest.Synchronized, rmi_old, reference) Then
                For Each layer In document.Layers.Where(Function(x) Not x.IsDeleted AndAlso x.ReferenceModelSerialNumber = 0UI)
                  If layer.RenderMaterialIndex = e.Index Then
                    LayerTableEvent(document, layer, LayerTableEventType.Modified)
                  End If
                Next
                For Each rhinoobject In document.Objects.Where(Function(x) Not x.IsDeleted AndAlso x.ReferenceModelSerialNumber = 0UI)
                  If rhinoobject.Attributes.MaterialIndex = e.Index Then
                    ObjectTableEvent(document, rhinoobject, Nothing)
                  End If
                Next
              End If
            End If
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Updates the content and then its whole parent chain. The recursion runs first, so each
    ''' ancestor is updated before the child that started the event.
    ''' </summary>
    Private Shared Sub RenderContentEvent(document As RhinoDoc, content As RenderContent, delete As Boolean)
      If document IsNot Nothing AndAlso content IsNot Nothing Then
        Dim manifest As ModelManifest = Nothing
        If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
          If content.Parent IsNot Nothing Then
            RenderContentEvent(document, content.Parent, delete)
          End If
          Dim id = content.Id
          ' Each level of the parent chain can empty the frozen cache, so a change deep in a
          ' content tree discards any frozen copy of an ancestor that was cached.
          DocumentModified(manifest.Frozen, id, True)
          Dim reference As ModelContent = Nothing
          If TryGetContent(manifest.Synchronized, id, reference) Then
            If delete Then
              reference.Attribs.Deleted = True
            Else
              Using New SynchronizationScope(True)
                Dim attribs = Render.ModelRenderContent.Attributes.From(content, document)
                If attribs Is Nothing Then
                  manifest.Synchronized.Remove(id)
                Else
                  attribs.RuntimeId = New ModelContentId(document, id)
                  reference.Attribs = attribs
                End If
              End Using
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Updates the cached entry for a view's main viewport. delete = True only flags it as deleted;
    ''' otherwise its attributes are rebuilt. The clear argument does not affect the result.
    ''' </summary>
    Private Shared Sub ViewTableEvent(document As RhinoDoc, viewport As RhinoViewport, delete As Boolean, clear As Boolean)
      Dim manifest As ModelManifest = Nothing
      If Documents.TryGetValue(document.RuntimeSerialNumber, manifest) Then
        Dim id = viewport.Id
        DocumentModified(manifest.Frozen, id, True)
        Dim reference As ModelContent = Nothing
        If TryGetContent(manifest.Synchronized, id, reference) Then
          If delete Then
            reference.Attribs.Deleted = True
          Else
            Using New SynchronizationScope(True)
              Dim attribs = Display.ModelViewport.Attributes.From(viewport, document)
              If attribs Is Nothing Then
                manifest.Synchronized.Remove(id)
              Else
                attribs.RuntimeId = New ModelContentId(document, id)
                reference.Attribs = attribs
              End If
            End Using
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' When undo recording ends, entries whose weak references have been collected are pruned from
    ''' both caches. Live entries stay.
    ''' </summary>
    Private Shared Sub UndoEvent(sender As Object, args As UndoRedoEventArgs)
      If args.IsEndRecording Then
        Dim manifest As ModelManifest = Nothing
        If Documents.TryGetValue(args.DocumentSerialNumber, manifest) Then
          Dim reference As ModelContent = Nothing
          ' The keys are copied with ToList before removing, because removing entries from a
          ' Dictionary while enumerating it would throw.
          For Each id In (From x In manifest.Synchronized Where Not (x.Value.TryGetTarget(reference)) Select x.Key).ToList()
            manifest.Synchronized.Remove(id)
          Next
          For Each id In (From x In manifest.Frozen Where Not (x.Value.TryGetTarget(reference)) Select x.Key).ToList()
            manifest.Frozen.Remove(id)
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' With clear = True, which every caller uses, the whole dictionary is emptied when it holds id
    ''' and left alone otherwise. For example, a frozen cache with {A, B} is emptied by a change to
    ''' A and untouched by a change to C. With clear = False, only id is removed.
    ''' </summary>
    Private Shared Sub DocumentModified(dictionary As Dictionary(Of Guid, WeakReference(Of ModelContent)), id As Guid, Optional clear As Boolean = True)
      If Not clear Then
        dictionary.Remove(id)
      ElseIf dictionary.ContainsKey(id) Then
        dictionary.Clear()
      End If
    End Sub

#End Region

#Region "Model Content Management"

    ''' <summary>
    ''' Live cache, used inside a synchronization scope. Event handlers update its entries in place
    ''' when the matching document content changes.
    ''' </summary>
    Private ReadOnly Synchronized As New Dictionary(Of Guid, WeakReference(Of ModelContent))
    ''' <summary>
    ''' Snapshot cache, used outside a synchronization scope. It is emptied whenever any content it
    ''' holds changes.
    ''' </summary>
    Private ReadOnly Frozen As New Dictionary(Of Guid, WeakReference(Of ModelContent))

    ''' <summary>
    ''' Only this class creates manifests: through the document events and through
    ''' SynchronizationScope.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Picks the cache that matches the current flow's scope. Reads and writes through it must
    ''' happen under the same scope state to meet the same entries.
    ''' </summary>
    Private ReadOnly Property Content() As Dictionary(Of Guid, WeakReference(Of ModelContent))
      Get
        Return If(SynchronizationScope.Active, Synchronized, Frozen)
      End Get
    End Property

    ''' <summary>
    ''' Succeeds only when the id is present and its target has not been collected; a collected
    ''' entry stays until UndoEvent prunes it.
    ''' </summary>
    Private Shared Function TryGetContent(dictionary As Dictionary(Of Guid, WeakReference(Of ModelContent)), id As Guid, ByRef content As ModelContent) As Boolean
      Dim reference As WeakReference(Of ModelContent) = Nothing
      Return If(dictionary.TryGetValue(id, reference), reference.TryGetTarget(content), False)
    End Function

    ''' <summary>
    ''' Looks the id up in the cache for the current scope. In the frozen cache, the hit is also
    ''' rejected unless the content's references are present there.
    ''' </summary>
    Private Function TryGetContent(id As Guid, ByRef content As ModelContent) As Boolean
      Dim dictionary = Me.Content
      If TryGetContent(dictionary, id, content) Then
        If Not SynchronizationScope.Active Then
          'Don't send out references unless we're in a synchronization scope
          Dim references As New HashSet(Of ModelContentId)
          content.GetReferences(references)
          ' References with ContainerId 0 are not checked. For example, content referring to
          ' (container 5, content X) is rejected while X is missing from the frozen cache, which
          ' makes the caller evaluate it again.
          If references.Any(Function(x) x.ContainerId <> 0 AndAlso Not (dictionary.ContainsKey(x.ContentId))) Then Return False
        End If
        Return True
      Else
        Return False
      End If
    End Function

    ''' <summary>
    ''' Replaces any existing entry for id. The cache holds only a weak reference, so it does not
    ''' keep the content alive.
    ''' </summary>
    Private Shared Sub AddContent(dictionary As Dictionary(Of Guid, WeakReference(Of ModelContent)), id As Guid, content As ModelContent)
      dictionary(id) = New WeakReference(Of ModelContent)(content)
    End Sub

#End Region

#Region "RhinoCommon Model Content Accessor"

    ''' <summary>
    ''' Reports whether the calling async flow is inside a synchronization scope.
    ''' </summary>
    Friend Shared ReadOnly Property SynchronizationActive As Boolean
      Get
        Return SynchronizationScope.Active
      End Get
    End Property

    ''' <summary>
    ''' Starts a scope with no document; dispose it to restore the previous flag.
    ''' </summary>
    Friend Shared Function SynchronizedScope(synchronized As Boolean) As IDisposable
      Return New SynchronizationScope(synchronized)
    End Function
    ''' <summary>
    ''' Alias of SynchronizedScope with identical behaviour.
    ''' </summary>
    Friend Shared Function EnableSynchronisedContent(synchronized As Boolean) As IDisposable
      Return SynchronizedScope(synchronized)
    End Function

    ''' <summary>
    ''' Starts a non-synchronizing scope that gives the headless document its own manifest, and so a
    ''' frozen cache, until it is disposed. It throws if the document is not headless or already has
    ''' a manifest.
    ''' </summary>
    Friend Shared Function IsolatedScope(document As RhinoDoc) As IDisposable
      Return New SynchronizationScope(False, document)
    End Function

    ''' <summary>
    ''' Tries to get an evaluated copy of a model concept by Guid
    ''' </summary>
    Public Shared Function TryGetReference(Of T As ModelContent)(document As RhinoDoc, guid As Guid, ByRef content As T) As Boolean
      Dim reference As ModelContent = Nothing
      ' Nothing means this document is not cached under the current scope, so the content is
      ' evaluated on each call.
      Dim manifest = ManifestOf(document)
      If manifest Is Nothing OrElse Not (manifest.TryGetContent(guid, reference)) Then

        ' On a cache miss, or a frozen hit whose references are missing, the content is built from
        ' the document by id. A result of Nothing means the id does not resolve, and the method
        ' returns False.
        reference = ModelContent.Attributes.FromId(Of T)(document, guid)?.ToModelData
        If reference Is Nothing Then Return False

        ' The type is checked before caching, so an id that resolves to another type throws
        ' instead of being stored.
        If Not TypeOf (reference) Is T Then Throw New InvalidCastException(String.Format("{0} is not a {1}", guid, GetType(T)))

        ' Only synchronized content records the Guid it was fetched by.
        If SynchronizationScope.Active Then reference.ReferenceID = guid
        ' Content from a headless document carries no RuntimeId, so TryGetFrozen returns it
        ' unchanged.
        If document.IsHeadless Then reference.Attribs.RuntimeId = Nothing
        ' The content is cached in the dictionary for the current scope.
        If manifest IsNot Nothing Then
          AddContent(manifest.Content, guid, reference)
        End If
      End If
      ' On a cache hit the type was not checked earlier; this CType throws InvalidCastException if
      ' the cached content is not a T.
      content = CType(reference, T)
      Return True
    End Function

    ''' <summary>
    ''' Returns False for viewports that are not detail viewports or have no parent view.
    ''' </summary>
    Public Shared Function TryGetReferenceOfViewport(document As RhinoDoc, viewport As RhinoViewport, ByRef content As Display.ModelDetailViewport) As Boolean
      Dim manifest As ModelManifest
      If viewport.ParentView Is Nothing OrElse viewport.ViewportType <> ViewportType.DetailViewport Then Return False
      Dim guid = viewport.Id
      Dim reference As ModelContent = Nothing
      ' Headless documents have no manifest here, whatever the scope. A non-headless document
      ' missing from Documents throws KeyNotFoundException.
      manifest = If(document.IsHeadless, Nothing, Documents(document.RuntimeSerialNumber))
      ' A fresh, uncached copy is built when there is no manifest, when the cache misses, or when
      ' the cached entry is in the middle of being rebuilt.
      If manifest Is Nothing OrElse Not (manifest.TryGetContent(guid, reference)) OrElse reference.Attribs.Notifying Then
        Dim attribs = Display.ModelDetailViewport.Attributes.From(viewport, document)
        If attribs Is Nothing Then
          Return False
        Else
          attribs.RuntimeId = New ModelContentId(document, guid)
          content = New Display.ModelDetailViewport(attribs)
        End If
      Else
        ' A cache hit is expected to be a ModelObject whose geometry is a GH_DetailView. If the
        ' geometry is something else, content becomes Nothing and the method returns False.
        content = TryCast(DirectCast(reference, Model.ModelObject).Attribs.Geometry, GH_DetailView)?.Viewport
      End If
      Return Not (content Is Nothing)
    End Function

    ''' <summary>
    ''' Tries to get an evaluated copy of a RhinoCommon material
    ''' </summary>
    Public Shared Function TryGetReferenceOfMaterial(document As RhinoDoc, material As Material, ByRef content As Render.ModelRenderMaterial) As Boolean
      Dim manifest As ModelManifest
      ' The render material linked to the material is tried first. Only when it cannot be resolved
      ' does the method fall back to the material itself, by its Id.
      If TryGetReference(document, material.RenderMaterialInstanceId, content) Then
        Return True
      Else
        Dim guid = material.Id
        Dim reference As ModelContent = Nothing
        manifest = ManifestOf(document)
        If manifest Is Nothing OrElse Not (manifest.TryGetContent(guid, reference)) Then
          ' Building the attributes with a Nothing document matches ObjectTableEvent and differs
          ' from MaterialTableEvent, which passes the document.
          Dim attribs = Render.ModelRenderMaterial.Attributes.From(material, Nothing)
          If attribs Is Nothing Then
            Return False
          Else
            ' RuntimeId is set only for materials of a non-headless document that are not
            ' reference materials, so only those can be mapped back to a frozen copy.
            If Not (document.IsHeadless OrElse material.IsReference) Then attribs.RuntimeId = New ModelContentId(document, guid)
            reference = New Render.ModelRenderMaterial(attribs)
            If manifest IsNot Nothing Then
              AddContent(manifest.Content, guid, reference)
            End If
          End If
        End If
        ' DirectCast throws if something of another type is cached under the material's Id.
        content = DirectCast(reference, Render.ModelRenderMaterial)
      End If
      Return True
    End Function

    ''' <summary>
    ''' Tries to get the ephemeral content of a model document by content (Module) type (predicate) and Guid
    ''' </summary>
    Public Shared Function TryGetContent(Of T As ModelContent)(document As RhinoDoc, guid As Guid, ByRef content As T) As Boolean
      ' Reads the cache only; unlike TryGetReference, it never evaluates or stores anything, so a
      ' miss gives False.
      Dim manifest = ManifestOf(document)
      If manifest Is Nothing Then Return False
      Dim reference As ModelContent = Nothing
      ' A hit of the wrong type throws InvalidCastException instead of returning False.
      If Not manifest.TryGetContent(guid, reference) Then
        Return False
      ElseIf TypeOf (reference) IsNot T Then
        Throw New InvalidCastException(String.Format("{0} is not a {1}", guid, GetType(T)))
      Else
        content = CType(reference, T)
        Return True
      End If
    End Function

    ''' <summary>
    ''' Returns the frozen counterpart of reference. Content with no RuntimeId, or with ContainerId
    ''' 0, is returned as it is; otherwise the frozen copy is fetched again, and Nothing is returned
    ''' if it cannot be resolved.
    ''' </summary>
    Public Shared Function TryGetFrozen(Of T As ModelContent)(reference As T) As T
      Dim id = reference.Attribs.RuntimeId
      If id IsNot Nothing AndAlso id.Value.ContainerId <> 0 Then
        ' Leaving synchronization for the lookup makes TryGetReference read and fill the frozen
        ' cache. The previous flag comes back when the Using block ends, after the return value
        ' has been worked out.
        Using SynchronizedScope(False)
          Dim content As T = Nothing
          Return If(TryGetReference(Of T)(id.Value.Document, id.Value.ContentId, content), content, Nothing)
        End Using
      Else
        Return reference
      End If
    End Function

    ''' <summary>
    ''' Caches a clone under guid with ReferenceID set, and returns that clone. Without a manifest
    ''' nothing is cached and the argument itself is returned: that is any headless document while
    ''' synchronizing, or a headless one that is not isolated.
    ''' </summary>
    Public Shared Function AddContent(Of T As ModelContent)(document As RhinoDoc, guid As Guid, content As T) As T
      ' CType to ICloneable throws InvalidCastException if T does not implement it. The clone is
      ' cached, so later changes to the argument do not reach the cached copy.
      Dim manifest = ManifestOf(document)
      If manifest IsNot Nothing Then
        Dim reference = CType(CType(content, ICloneable).Clone, T)
        reference.ReferenceID = guid
        AddContent(manifest.Content, guid, reference)
        Return reference
      End If
      Return content
    End Function

#End Region

  End Class

End Namespace
