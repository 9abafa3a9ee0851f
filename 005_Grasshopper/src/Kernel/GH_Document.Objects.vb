Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Expressions
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Undo.Actions
Imports GH_IO.Serialization
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.Geometry
Imports Grasshopper.Utility
Imports Rhino
Imports System.Drawing
Imports System.Windows

Namespace Grasshopper.Kernel


  Partial Public NotInheritable Class GH_Document

#Region " Member Variables "

#End Region

#Region " Events "

    ''' <summary>
    ''' Monitors object changes.
    ''' </summary>
    private sub DocObjectChanged(sender As Object, e As GH_ObjectChangedEventArgs)

      ' Only these event types mark the document as modified. Any other change type leaves the
      ' modified state alone.
      If (e.Type = GH_ObjectEventType.NickName) OrElse _
        (e.Type = GH_ObjectEventType.NickNameAccepted) OrElse _
        (e.Type = GH_ObjectEventType.Sources) OrElse _
        (e.Type = GH_ObjectEventType.Enabled) OrElse _
        (e.Type = GH_ObjectEventType.Preview) OrElse _
        (e.Type = GH_ObjectEventType.PersistentData) OrElse _
        (e.Type = GH_ObjectEventType.DataMatching) OrElse _
        (e.Type = GH_ObjectEventType.DataMapping) OrElse _
        (e.Type = GH_ObjectEventType.Options) _
      Then
        Modified()

      End If

    end sub

    ''' <summary>
    ''' Monitors object display expiration.
    ''' </summary>
    private sub DocObjDisplayExpired(sender As IGH_DocumentObject, e As GH_DisplayExpiredEventArgs)

      If RhinoApp.IsRunningHeadless Then Return

      For Each canvas As GH_Canvas In GH_Canvas.Canvases
        If canvas.Document Is Me Then
          ' Only the first canvas showing this document is redrawn. If that canvas is disposed,
          ' the loop ends and the remote panel check below runs instead.
          If canvas.IsDisposed Then Exit For

          ' Refresh paints synchronously and is only called on the main thread. From any other
          ' thread, Invalidate queues a repaint for that thread to handle later.
          If e.ForceRedraw AndAlso RhinoApp.IsOnMainThread Then
            canvas.Refresh()
          Else
            canvas.Invalidate()
          End If
          Return
        End If
      Next

#If REMOTE_PANEL Then
      ' This is reached only when no live canvas shows this document.
      Dim remote = RemoteControlPanel
      If remote?.Document Is Me Then

        If e.ForceRedraw AndAlso RhinoApp.IsOnMainThread Then
          remote.LayoutControl.Refresh()
        Else
          remote.LayoutControl.Invalidate()
        End If

      End If
#End If

    end sub

    ''' <summary>
    ''' Monitors object preview expiration.
    ''' </summary>
    private sub DocObjPreviewExpired(sender As IGH_DocumentObject, e As GH_PreviewExpiredEventArgs)

      ' The preview caches are destroyed before redrawing, so the redraw rebuilds them from
      ' current data.
      DestroyPreviewCaches()
      RedrawPreviews(e.ForceRedraw)

    end sub

    ''' <summary>
    ''' Monitors solution expiration.
    ''' </summary>
    private sub DocObjSolutionExpired(sender As Object, e As GH_SolutionExpiredEventArgs)

      If e.Recompute Then Modified()

      Select Case SolutionState
        Case GH_ProcessStep.PostProcess, GH_ProcessStep.Aborted
          ' A finished or aborted solution is put back to PreProcess before NewSolution, so the
          ' next run starts from the beginning.
          _state = GH_ProcessStep.PreProcess
          If e.Recompute Then NewSolution(False)

        Case GH_ProcessStep.Process

          Dim name As String = "unknown"
          Dim id As Guid = Guid.Empty
          Dim obj As IGH_DocumentObject = TryCast(sender, IGH_DocumentObject)

          If obj IsNot Nothing Then
            name = String.Format("{0} ({1})", obj.Name, obj.NickName)
            id = obj.InstanceGuid
          End If

          ' Expiring during Process does not start a nested solution. It is only reported, with
          ' the object's name and id when the sender is a document object.
          Tracing.Assert(
            New Guid("{354F5D3C-308D-4cea-8964-0DE7ACCE43CB}"),
            $"The ""{name}"" object expired during a solution.{System.Environment.NewLine}InstanceId: {id}")

        Case Else
          If e.Recompute Then NewSolution(False)

      End Select

    end sub

    ''' <summary>
    ''' Monitors attribute expiration.
    ''' </summary>
    private sub DocObjAttributesChanged(sender As IGH_DocumentObject, e As GH_AttributesChangedEventArgs)

      DestroyAttributeCache()

    end sub
    public function CreateConnectivityDiagram() As GH_ConnectivityDiagram

      Return New GH_ConnectivityDiagram(Me)

    end function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets the number of top-level objects in this document.
    ''' </summary>
    Public ReadOnly Property ObjectCount() As Integer
      Get
        Return m_objects.Count
      End Get
    End Property

    ''' <summary>
    ''' Gets an indexable (read-only) collection of all top-level objects in this document.
    ''' </summary>
    Public ReadOnly Property Objects() As IList(Of IGH_DocumentObject)
      Get
        Return m_objects
      End Get
    End Property

    ''' <summary>
    ''' Gets the number of bottom-level attributes in this document.
    ''' </summary>
    Public ReadOnly Property AttributeCount() As Integer
      Get
        Return Attributes().Count
      End Get
    End Property

    ''' <summary>
    ''' Gets a collection of all bottom-level attributes within this document.
    ''' </summary>
    Public ReadOnly Property Attributes() As IList(Of IGH_Attributes)
      Get
        ' The attribute table is built lazily from every object's attribute tree. Adding or
        ' removing objects and attribute changes set it back to Nothing.
        If m_attributeTable Is Nothing Then
          ' Six entries per object is only an initial capacity. TrimExcess releases the unused
          ' part once the table is built.
          m_attributeTable = New List(Of IGH_Attributes)(ObjectCount * 6)
          For Each obj As IGH_DocumentObject In m_objects
            obj.Attributes.AppendToAttributeTree(m_attributeTable)
          Next
          m_attributeTable.TrimExcess()
        End If
        Return m_attributeTable
      End Get
    End Property

    Public Sub DestroyAttributeCache()
      If m_attributeTable IsNot Nothing Then
        ' The list is cleared before the reference is dropped, so any caller still holding the
        ' list from Attributes sees it empty.
        m_attributeTable.Clear()
        m_attributeTable = Nothing
      End If
    End Sub

#End Region

#Region " Instance IDs (where used to be GUIDs) "
    ''' <summary>
    ''' On this document find every instance id used by any Grasshopper objects in the document.
    ''' </summary>
    ''' <param name="topLevelOnly">
    ''' For a <see cref="GH_Group"/>, would you like just the list of
    ''' <see cref="GH_DocumentObject.InstanceGuid">instance ids</see> of every member of top-level instance id of the group, or would you like to include the
    ''' child objects within the <see cref="GH_Group"/>?
    ''' </param>
    ''' <returns>
    ''' A list of every instance id being used in this document and the top level object index it belongs to.
    ''' </returns>
    Public Function GetAllInstanceIDs(ByVal topLevelOnly As Boolean) As SortedList(Of Guid, Integer)
      Dim instanceIds As New SortedList(Of Guid, Integer)(2 * m_objects.Count)

      For i As Integer = 0 To m_objects.Count - 1
        Dim attr = m_objects(i).Attributes
        If topLevelOnly Then
          ' SortedList.Add throws on a repeated key, so duplicate instance ids in the document
          ' raise an exception here.
          instanceIds.Add(attr.InstanceGuid, i)
        Else
          Dim attrList As New List(Of IGH_Attributes)
          attr.AppendToAttributeTree(attrList)
          For Each attr In attrList
            ' Child attributes map to the index of their top-level object, not to an index of
            ' their own.
            instanceIds.Add(attr.InstanceGuid, i)
          Next attr
        End If
      Next i

      Return instanceIds
    End Function

    ''' <summary>
    ''' Creates a new Instance ID (where used to be a GUID) for every top-level instance ID and 
    ''' in the case of a <see cref="GH_Group"/>, every bottom-level instance Guid.  
    ''' </summary>
    Public Sub MutateAllIds()

      'Destroy volatile caches of info.
      DestroyObjectTable()

      'Create the new guids, gather full list.
      Dim old_new_Guids As New SortedDictionary(Of Guid, Guid)
      ' The object table is keyed by the old ids, so it is destroyed before any id changes. Old id
      ' to new id is collected for every attribute, including children.
      For Each attr In Attributes

        Dim oldId = attr.InstanceGuid

        attr.NewInstanceGuid()

        Dim newId = attr.InstanceGuid

        ' A repeated old id makes Add throw partway through, leaving some ids already changed.
        old_new_Guids.Add(oldId, newId)

      Next

      'Adjust references to instance guids to updated guids.
      For Each obj In m_objects
        Dim dep_obj = TryCast(obj, IGH_InstanceGuidDependent)
        ' Top-level objects that store ids of other objects get the full old-to-new map, so their
        ' stored references can be rewritten.
        dep_obj?.InstanceGuidsChanged(old_new_Guids)
      Next
    End Sub
    ''' <summary>
    ''' Creates a new Instance ID (where used to be a GUID) for every top-level instance ID and 
    ''' in the case of a <see cref="GH_Group"/>, every bottom-level instance Guid.  
    ''' </summary>
    <Obsolete("This method has been replaced by MutateAllIds")>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Sub MutateAllGUIDs()
      MutateAllIds()
    End Sub
#End Region

#Region " ConvertNickNamesToFullNames(), ConvertFullNamesToNickNames() "
    ''' <summary>
    ''' Replaces all nicknames that exactly match the default nickname
    ''' of the originating object type with that object's full name.
    ''' <para>For example, if a component named "Add Geometry" has the default
    ''' nickname "AG", then after this it will be called "Add Geometry".</para>
    ''' </summary>
    Public Sub ConvertNickNamesToFullNames()

      For Each obj0 As IGH_DocumentObject In Objects

        ' A fresh default instance supplies the default nickname and name. Objects whose type the
        ' component server cannot emit are skipped.
        Dim obj1 As IGH_DocumentObject = Instances.ComponentServer.EmitObject(obj0.ComponentGuid)
        If obj1 Is Nothing Then Continue For

        ' The emitted object has no attributes until they are created, and its attribute tree is
        ' needed for the pairing below.
        obj1.CreateAttributes()

        NickNameToFullName(obj0, obj1)

        Dim obj0_attrs As New List(Of IGH_Attributes)
        Dim obj1_attrs As New List(Of IGH_Attributes)

        obj0.Attributes.AppendToAttributeTree(obj0_attrs)
        obj1.Attributes.AppendToAttributeTree(obj1_attrs)

        ' Sanity-check the number of attributes.
        Dim limit As Integer = Math.Min(obj0_attrs.Count, obj1_attrs.Count)
        ' Child attributes are paired by position. Only the shorter tree's length is walked, so
        ' differing child counts cannot index out of range.
        For p As Integer = 0 To limit - 1
          Dim att0 As IGH_DocumentObject = obj0_attrs(p).DocObject
          Dim att1 As IGH_DocumentObject = obj1_attrs(p).DocObject

          'Original object GUIDs.
          If att0.ComponentGuid <> att1.ComponentGuid Then
            ' Pairs whose types differ at the same position are not renamed.
            Continue For
          End If
          NickNameToFullName(att0, att1)
        Next

        ' Changed nicknames can change the object's size, so the layout is expired.
        obj0.Attributes.ExpireLayout()

      Next obj0

    End Sub

    ''' <summary>
    ''' Replaces all nicknames that exactly match the originating
    ''' object's full name with its default nickname within the scope of this document.
    ''' <para>For example, a component named "Add Geometry" is called "AG".
    ''' If an item is named "Add Geometry", it becomes "AG".</para>
    ''' </summary>
    Public Sub ConvertFullNamesToNickNames()

      For Each obj0 As IGH_DocumentObject In Objects

        Dim obj1 As IGH_DocumentObject = Instances.ComponentServer.EmitObject(obj0.ComponentGuid)
        If obj1 Is Nothing Then Continue For

        obj1.CreateAttributes()

        FullNameToNickName(obj0, obj1)

        Dim obj0_attrs As New List(Of IGH_Attributes)
        Dim obj1_attrs As New List(Of IGH_Attributes)

        obj0.Attributes.AppendToAttributeTree(obj0_attrs)
        obj1.Attributes.AppendToAttributeTree(obj1_attrs)

        ' Sanity-check the number of attributes.
        Dim limit As Integer = Math.Min(obj0_attrs.Count, obj1_attrs.Count)
        For p As Integer = 0 To limit - 1
          Dim att0 As IGH_DocumentObject = obj0_attrs(p).DocObject
          Dim att1 As IGH_DocumentObject = obj1_attrs(p).DocObject

          'Original object GUIDs.
          If att0.ComponentGuid <> att1.ComponentGuid Then
            Continue For
          End If
          FullNameToNickName(att0, att1)
        Next

        obj0.Attributes.ExpireLayout()

      Next obj0

    End Sub

#Region " Private Helper Methods "
    Private Sub NickNameToFullName(ByVal obj0 As IGH_Attributes, ByVal obj1 As IGH_Attributes)
      NickNameToFullName(obj0.DocObject, obj1.DocObject)
    End Sub
    Private Sub NickNameToFullName(ByVal obj0 As IGH_DocumentObject, ByVal obj1 As IGH_DocumentObject)
      ' Ordinal comparison, so a nickname that differs from the default only in case is left
      ' unchanged.
      If obj0.NickName.Equals(obj1.NickName, StringComparison.Ordinal) Then
        obj0.NickName = obj1.Name
      End If
    End Sub

    Private Sub FullNameToNickName(ByVal obj0 As IGH_Attributes, ByVal obj1 As IGH_Attributes)
      FullNameToNickName(obj0.DocObject, obj1.DocObject)
    End Sub
    Private Sub FullNameToNickName(ByVal obj0 As IGH_DocumentObject, ByVal obj1 As IGH_DocumentObject)
      If obj0.NickName.Equals(obj1.Name, StringComparison.Ordinal) Then
        obj0.NickName = obj1.NickName
      End If
    End Sub
#End Region
#End Region

#Region " CustomPreview Objects "
    ''' <summary>
    ''' Determines whether the document has any custom render objects or not.
    ''' This test is useful if you want to see if a bake+rebake operation
    ''' would change the document or not.
    ''' </summary>
    <Obsolete>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property ContainsCustomRenderObjects() As Boolean
      Get
        Return CustomRenderObjects.Any()
      End Get
    End Property
    <Obsolete>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public ReadOnly Property CustomRenderObjects() As IEnumerable(Of GH_CustomPreviewComponent)
      Get
        Return CustomPreviewObjects.OfType(Of GH_CustomPreviewComponent)()
      End Get
    End Property
    
    Public ReadOnly Property ContainsCustomPreviewObjects() As Boolean
      Get
        ' This tracks the custom preview index kept by add and remove, not a scan of the objects.
        Return Me.m_previewObjects.Count > 0
      End Get
    End Property

    Friend ReadOnly Property CustomPreviewObjects() As IReadOnlyList(Of IGH_CustomPreviewObject)
      Get
        Return m_previewObjects
      End Get
    End Property
#End Region

#Region " Object Table "

    ''' <summary>
    ''' Destroys the top-level object cache.
    ''' This method may be called externally to release some memory.
    ''' </summary>
    Public Sub DestroyObjectTable()
      If m_objCache IsNot Nothing Then
        m_objCache.Clear()
        m_objCache = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Rebuilds the top-level object cache.
    ''' </summary>
    private sub RebuildObjectTable()

      DestroyObjectTable()

      m_objCache = New SortedDictionary(Of Guid, IGH_DocumentObject)

      Dim invalidObjectList As New List(Of String)

      For Each att As IGH_Attributes In Attributes

        ' An attribute whose id is already in the table gets a new id and is still added. Groups
        ' or wires that referred to the old id may now point at the other object, so solutions are
        ' disabled below.
        If m_objCache.ContainsKey(att.InstanceGuid) Then

          Dim other As IGH_DocumentObject = m_objCache(att.InstanceGuid)
          Dim that As IGH_DocumentObject = att.DocObject
          invalidObjectList.Add(String.Format(
                                  "An '{0}' object has an identical ID as another '{1}' object already in the collection: {2}",
                                  that.GetType().Name,
                                  other.GetType().Name,
                                  att.InstanceGuid))
          att.DocObject.NewInstanceGuid()

        End If

        m_objCache.Add(att.InstanceGuid, att.DocObject)

      Next

      For Each id As String In invalidObjectList
        RhinoApp.WriteLine(id)
      Next

      If invalidObjectList.Count > 0 Then

        RhinoApp.WriteLine("Groups and wire connections may be wrong now.")
        EnableSolutions = False

      End If

    end sub

#End Region

#Region "Set object"

    private function InternalAddObject(docObject As IGH_DocumentObject, index as Integer) as Boolean

      'A few sanity checks, probably a bit much really...
      If docObject is Nothing Then Throw New ArgumentNullException(nameof(docObject))
      ' The same instance cannot be added twice. The containment check is by reference in the
      ' top-level list.
      If m_objects.Contains(docObject) Then Return False

      'Unregister from previous document
      Dim previous As GH_Document = docObject.OnPingDocument
      ' Events from the previous document are detached first, so that document stops reacting to
      ' this object.
      If previous IsNot Nothing Then previous.UnregisterObjectEvents(docObject)

      'Make sure document object has attributes
      if docObject.Attributes is Nothing Then docObject.CreateAttributes()

      'Add object to collections
      index = Math.Max(index, 0)
      If index >= m_objects.Count Then
        m_objects.Add(docObject)
      Else
        m_objects.Insert(index, docObject)
      End If

      Dim candidate As IGH_CustomPreviewObject = TryCast(docObject, IGH_CustomPreviewObject)
      If candidate IsNot Nothing Then
        ' The render queue is only enabled while at least one custom preview object exists.
        ' InternalRemoveObject disables it again when the last one goes.
        If m_previewObjects.Count = 0 Then m_renderQueue.Enabled = True
        m_previewObjects.Add(candidate)
      End If

      'Destroy all volatile caches
      DestroyAttributeCache()
      ClearReferenceTable()

      'Update object cache
      If m_objCache IsNot Nothing Then
        Dim attrs As New List(Of IGH_Attributes)
        docObject.Attributes.AppendToAttributeTree(attrs)
        For Each att As IGH_Attributes In attrs
          m_objCache.Add(att.InstanceGuid, att.DocObject)
        Next att
      End If

      'Register events for added element
      RegisterObjectEvents(docObject)

      Return True

    end function

    private function InternalRemoveObject(index as Integer) as Boolean

      If index < 0 Then Throw New IndexOutOfRangeException("index must be equal to or higher than zero")
      If index >= m_objects.Count Then Throw New IndexOutOfRangeException("index must be less than the count of the collection")

      'Unregister events for this element
      UnregisterObjectEvents(m_objects(index))

      'Expire this element
      m_objects(index).ExpireSolution(False)

      Dim attList As New List(Of IGH_Attributes)
      ' The attribute tree is captured before removal, because its ids are still needed to clean
      ' the object table afterwards.
      m_objects(index).Attributes.AppendToAttributeTree(attList)

      'Destroy all params in this element (nicely)
      For Each t As IGH_Attributes In attList
        Dim p As IGH_Param = TryCast(t.DocObject, IGH_Param)
        ' Parameters are isolated so wires between the removed object and the rest of the document
        ' are cut.
        If p IsNot Nothing Then p.IsolateObject()
      Next t

      'Remove this object from the custom preview index
      Dim candidate As IGH_CustomPreviewObject = TryCast(m_objects(index), IGH_CustomPreviewObject)
      If candidate IsNot Nothing Then
        m_previewObjects.Remove(candidate)
        If m_previewObjects.Count = 0 Then m_renderQueue.Enabled = False
      End If

      'Remove element from processing list.
      m_objects.RemoveAt(index)

      'Destroy all volatile caches
      DestroyAttributeCache()
      ClearReferenceTable()

      If m_objCache IsNot Nothing Then
        For Each att As IGH_Attributes In attList
          m_objCache.Remove(att.InstanceGuid)
        Next att
      End If

      ' Only index errors make this method fail, and those throw. Any other path returns True.
      Return True

    end function

    ''' <summary>
    ''' Adds a new object to this document.
    ''' </summary>
    ''' <param name="docObject">Object to add.</param>
    ''' <param name="update">If true, the document will receive a new solution at the end of this operation. 
    ''' If you want to add a whole lot of objects you should set this flag to true once, at the very last
    ''' object added, or false if you plan to manually trigger a document solution later on.</param>
    ''' <param name="index">Index of object in document object list.</param>
    ''' <returns>
    ''' True if the object was added successfully. This operation should not fail but there
    ''' are some safety checks to prevent corruption, in which case false is returned.
    ''' This means you should check the function result!
    ''' </returns>
    ''' <exception cref="ArgumentNullException">Thrown when the <paramref name="docObject"/> parameter is null.</exception>
    Public Function AddObject(docObject As IGH_DocumentObject, update As Boolean, Optional index As Integer = Integer.MaxValue) As Boolean

      If Not (InternalAddObject(docObject, index)) Then Return False

      ' Group caches are expired only if some group lists the new object's id.
      ExpireGroups(docObject.InstanceGuid)
      Modified()

      docObject.AddedToDocument(Me)
      OnObjectAdded(docObject)

      ' The state is reset so that the next solution, immediate or later, starts from PreProcess.
      _state = GH_ProcessStep.PreProcess
      If update Then NewSolution(False)

      Return True

    End Function

    ''' <summary>
    ''' Removes an object from the document.
    ''' </summary>
    ''' <param name="attribute">Attribute of the object you wish to remove.</param>
    ''' <param name="update">If true, the document will receive a new solution at the end of this operation. If you want to remove more than one object it can be quite time expensive to update the solution for each object, especially if the first removed object occurs early in the list.</param>
    ''' <returns>True if the object was removed successfully. This operation should not fail but different conditions may still occur, in which case False is returned.</returns>
    Public Function RemoveObject(attribute As IGH_Attributes, update As Boolean) As Boolean
      Return Me.RemoveObject(attribute.GetTopLevel.DocObject, update)
    End Function

    ''' <summary>
    ''' Removes an object from the document.
    ''' If more than one object is removed, use <see cref="RemoveObjects"/>.
    ''' </summary>
    ''' <param name="docObject">Document object to remove.</param>
    ''' <param name="update">If true, the document will
    ''' receive a new solution at the end of this operation. If you want to remove more than one object, use
    ''' the <see cref="RemoveObjects"/> overload.</param>
    ''' <returns>True if the object was removed, false if it could not be removed.</returns>
    ''' <exception cref="IndexOutOfRangeException">Thrown when index is invalid.</exception>
    Public Function RemoveObject(docObject As IGH_DocumentObject, update As Boolean) As Boolean

      ' The result is True only when exactly one object was actually removed. An object not in
      ' this document gives False.
      Return RemoveObjects({docObject}, update) = 1

    End Function

    ''' <summary>
    ''' Removes multiple objects from the document.
    ''' <para>It is much faster to remove all objects you want to remove in one go from
    ''' a document as it prevents a lot of volatile cache-resetting.</para>
    ''' </summary>
    ''' <param name="objectList">Enumeration of document objects to remove.</param>
    ''' <param name="update">If true, the document will receive
    ''' a new solution at the end of this operation. If you want to remove more than one
    ''' object, you should only set <paramref name="update"/> to true for the last object
    ''' in the list, otherwise it is prohibitively time expensive.</param>
    ''' <returns>The number of objects that were removed.</returns>
    ''' <see cref="RemoveObject(IGH_DocumentObject,Boolean)"/>
    Public Function RemoveObjects(objectList As IEnumerable(Of IGH_DocumentObject), update As Boolean) As Integer

      If objectList Is Nothing Then Return 0

      Dim removed As New List(Of Guid)
      Dim removedObjs As New List(Of IGH_DocumentObject)

      For Each obj In objectList

        Dim index As Integer = m_objects.IndexOf(obj)
        ' Objects not in this document are skipped and not counted.
        If index < 0 Then Continue For

        If Not (InternalRemoveObject(index)) Then
          Tracing.Assert(New Guid("{08E798EF-A9A9-4ac4-9A73-83FA0C82EF5C}"), "Object could not be removed from the document.")
        End If

        removed.Add(obj.InstanceGuid)
        removedObjs.Add(obj)

      Next obj

      ' Group expiry, the modified flag and the events run once for the whole batch, not once per
      ' object.
      ExpireGroups(removed)
      Modified()

      For Each ob In removedObjs
        ob.RemovedFromDocument(Me)
      Next

      OnObjectsDeleted(removedObjs)

      _state = GH_ProcessStep.PreProcess
      If update Then NewSolution(False)

      Return removedObjs.Count

    End Function

    ''' <summary>
    ''' Merges an external GH_Document object with this one. The external document is no longer a usable
    ''' document as all its objects have been removed and added to this document.
    ''' <para>This method resolves all proxy objects against this document.</para>
    ''' </summary>
    ''' <param name="other">Document to merge.</param>
    ''' <returns>True on success, false if merging did not succeed.</returns>
    ''' <exception cref="ArgumentNullException">Thrown when <paramref name="other"/> is null.</exception>
    Public Function MergeDocument(other As GH_Document) As Boolean

      Return MergeDocument(other, True, True)

    End Function

    ''' <summary>
    ''' Merges an external GH_Document object with this one. The external document is no longer a usable
    ''' document as all its objects have been removed and added to this document.
    ''' </summary>
    ''' <param name="other">Document to merge.</param>
    ''' <param name="resolveProxies">(Default:True) True if proxy objects should be resolved for this document. False otherwise.</param>
    ''' <returns>True on success, false on failure.</returns>
    ''' <exception cref="ArgumentNullException">Thrown when <paramref name="other"/> is null.</exception>
    Public Function MergeDocument(other As GH_Document, resolveProxies As Boolean) As Boolean

      Return MergeDocument(other, resolveProxies, True)

    End Function

    ''' <summary>
    ''' Merges an external GH_Document object with this one. The external document is no longer a usable
    ''' document as all its objects have been removed and added to this document.
    ''' </summary>
    ''' <param name="other">Document to merge.</param>
    ''' <param name="resolveProxies">True if proxy objects should be resolved for this document. False otherwise.</param>
    ''' <param name="removeProxies">True if the other document's proxy objects should be removed.</param>
    ''' <returns>True on success, false on failure.</returns>
    ''' <exception cref="ArgumentNullException">Thrown when <paramref name="other"/> is null.</exception>
    Public Function MergeDocument(other As GH_Document, resolveProxies As Boolean, removeProxies As Boolean) As Boolean

      'Check input
      If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))
      ' Merging a document into itself does nothing and returns False.
      If (other Is Me) Then Return False

      'Destroy other's attribute cache
      other.DestroyAttributeCache()

      'Create safe list of all objects to move
      Dim movedObjects As New List(Of IGH_DocumentObject)
      ' The objects are copied first, because the other document's list is cleared below while
      ' this copy is still iterated.
      movedObjects.AddRange(other.m_objects)

      'Register all objects on their new document and add to object cache
      For Each docObj As IGH_DocumentObject In movedObjects
        ' Objects are appended in their original order. The result is ignored, so an object
        ' already in this document is skipped silently.
        Call InternalAddObject(docObj, Integer.MaxValue)
      Next

      'Resolve all proxies and remove other's proxies
      If resolveProxies Then RepairProxySources()
      If removeProxies Then DestroyProxySources()

      'Expire all groups
      ExpireGroups()
      Modified()

      'Call method on all moved objects
      For Each docObj As IGH_DocumentObject In movedObjects
        ' Objects are told about the move only after proxies and groups in this document are
        ' settled.
        docObj.MovedBetweenDocuments(other, Me)
      Next

      'Destroy all caches on the other document
      other.ClearReferenceTable()
      other.DestroyAttributeCache()
      other.DestroyObjectTable()
      other.DestroyPreviewCaches()
      other.DestroyPreviewMeshes()

      'Clear object collections of the other document
      other.m_objects.Clear()
      other.m_previewObjects.Clear()

      'Send RemovedObjects event to other
      other.OnObjectsDeleted(movedObjects)
      OnObjectsAdded(movedObjects)

      _state = GH_ProcessStep.PreProcess
      Return True

    End Function

    private sub ExpireGroups()

      For Each obj As IGH_DocumentObject In m_objects
        If obj.ComponentGuid = GH_Group.GroupID Then CType(obj, GH_Group).ExpireCaches()
      Next

    end sub
    private sub ExpireGroups(id As Guid)

      Dim groups As New List(Of GH_Group)
      Dim expire As Boolean = False
      For Each obj As IGH_DocumentObject In m_objects
        If obj.ComponentGuid = GH_Group.GroupID Then
          Dim grp As GH_Group = CType(obj, GH_Group)
          groups.Add(grp)
          ' When any group contains the id, every group's caches are expired, not only the
          ' containing one.
          If Not expire AndAlso grp.ObjectIDs.Contains(id) Then expire = True
        End If
      Next
      If expire Then
        For Each grp As GH_Group In groups
          grp.ExpireCaches()
        Next
      End If

    end sub
    private sub ExpireGroups(ids As IEnumerable(Of Guid))

      Dim groups As New List(Of GH_Group)
      Dim expire As Boolean = False
      For Each obj As IGH_DocumentObject In m_objects
        If obj.ComponentGuid = GH_Group.GroupID Then
          Dim grp As GH_Group = CType(obj, GH_Group)
          groups.Add(grp)
          If Not expire Then
            ' The id set is searched once per group until a match is found. After the first match
            ' only the group collection continues.
            For Each id As Guid In ids
              If grp.ObjectIDs.Contains(id) Then
                expire = True
                Exit For
              End If
            Next
          End If
        End If
      Next
      If expire Then
        For Each grp As GH_Group In groups
          grp.ExpireCaches()
        Next
      End If

    end sub

#End Region

#Region " Proxy Handling "

    ''' <summary>
    ''' Resolves all proxy information in this document.
    ''' <para>Proxy sources are source components from foreign documents.</para>
    ''' <para>Call this method after a foreign source document has been merged with this one.</para>
    ''' </summary>
    ''' <returns>True on success, false on failure.</returns>
    Public Function RepairProxySources() As Boolean

      Dim solved, unsolved As Integer
      RepairProxySources(solved, unsolved)
      ' True when no parameter failed to relink, including when there are no parameters.
      Return (unsolved = 0)

    End Function
    private sub RepairProxySources(<Out> ByRef solved As Integer, <Out> ByRef unsolved As Integer)

      solved = 0
      unsolved = 0

      For Each x As IGH_Attributes In Attributes

        Dim param As IGH_Param = TryCast(x.DocObject, IGH_Param)
        If param Is Nothing Then Continue For

        If param.RelinkProxySources(Me) Then
          solved += 1
        Else
          unsolved += 1
        End If

      Next

    end sub
    ''' <summary>
    ''' Destroys all proxy sources from all components in this document.
    ''' </summary>
    public sub DestroyProxySources()

      For Each x As IGH_Attributes In Attributes

        Dim p As IGH_Param = TryCast(x.DocObject, IGH_Param)
        If p Is Nothing Then Continue For

        p.ClearProxySources()

      Next

    end sub
    ''' <summary>
    ''' Clears all proxy sources from all parameters in this document.
    ''' </summary>
    public sub ReplaceProxySources()

      For Each x As IGH_Attributes In Attributes

        Dim p As IGH_Param = TryCast(x.DocObject, IGH_Param)
        If p Is Nothing Then Continue For

        p.ClearProxySources()

      Next

    end sub

#End Region

#Region " Find Objects "

    ''' <summary>
    ''' Searches document for objects that match a particular set of keywords.
    ''' </summary>
    ''' <param name="keys">Search terms.</param>
    ''' <param name="maxCount">Maximum number of results.</param>
    ''' <returns>List of at most <paramref name="maxCount"/> entries that match the specified search terms.</returns>
    Public Function FindObjects(keys As List(Of String), maxCount As Integer) As List(Of IGH_DocumentObject)

      If Me.ObjectCount = 0 Then Return New List(Of IGH_DocumentObject)()

      Dim weightTable As New List(Of Integer)(m_objects.Count)
      Dim indexTable As Integer() = New Integer(m_objects.Count - 1) {}

      For i As Integer = 0 To m_objects.Count - 1
        weightTable.Add(0)
        indexTable(i) = i
      Next i

      For Each key As String In keys
        For i As Integer = 0 To m_objects.Count - 1
          weightTable(i) += IdWeight(m_objects(i).InstanceGuid, key)
          ' A nickname match counts ten times as much as a full-name match, so objects the user
          ' labelled themselves rank first.
          weightTable(i) += GH_StringMatcher.ComputeWeight(m_objects(i).NickName, key, StringComparison.OrdinalIgnoreCase) * 10
          weightTable(i) += GH_StringMatcher.ComputeWeight(m_objects(i).Name, key, StringComparison.OrdinalIgnoreCase)
          weightTable(i) += GH_StringMatcher.ComputeWeight(m_objects(i).Description, key, GH_MatchLevel.WordExact, StringComparison.OrdinalIgnoreCase)

          'Special base-class matching
          Dim candidatePanel As GH_Panel = TryCast(m_objects(i), GH_Panel)
          If candidatePanel IsNot Nothing Then
            If candidatePanel.SourceCount = 0 Then
              'Panel has no sources, so its text is user-defined.
              weightTable(i) += GH_StringMatcher.ComputeWeight(candidatePanel.UserText, key, GH_MatchLevel.Contains, StringComparison.OrdinalIgnoreCase)
              weightTable(i) += GH_StringMatcher.ComputeWeight(candidatePanel.UserText, key, GH_MatchLevel.WordExact, StringComparison.OrdinalIgnoreCase)
              weightTable(i) += GH_StringMatcher.ComputeWeight(candidatePanel.UserText, key, GH_MatchLevel.Exact, StringComparison.OrdinalIgnoreCase)
            End If
          Else
            Dim candidateSampler As GH_ImageSampler = TryCast(m_objects(i), GH_ImageSampler)
            If candidateSampler IsNot Nothing Then
              Dim path = candidateSampler.ImageFilePath
              If Not String.IsNullOrEmpty(path) Then
                weightTable(i) += GH_StringMatcher.ComputeWeight(System.IO.Path.GetFileName(path), key, StringComparison.OrdinalIgnoreCase)
              End If
            End If
          End If

        Next
      Next

      Dim weightMap As Integer() = weightTable.ToArray()
      ' Sorts the weights ascending and reorders the object indices with them, so after both
      ' reversals the heaviest match comes first. Objects with equal weights keep no guaranteed
      ' order.
      Array.Sort(weightMap, indexTable)
      Array.Reverse(weightMap)
      Array.Reverse(indexTable)

      Dim results As New List(Of IGH_DocumentObject)()

      For i As Integer = 0 To Math.Min(maxCount, indexTable.Length) - 1

        ' The weights are sorted, so the first non-positive weight ends the results. Empty keys or
        ' a maxCount of zero or less give an empty list.
        If weightMap(i) <= 0 Then Exit For
        results.Add(m_objects(indexTable(i)))

      Next

      Return results

    End Function
    private shared function IdWeight(id as Guid, term as String) as Integer

      Const valIdFirst As Integer = 1000
      Const valIdMid As Integer = 100

      'Throw out delimiters
      term = term.Replace("{", String.Empty)
      term = term.Replace("}", String.Empty)
      term = term.Replace("-", String.Empty)
      term = term.ToUpperInvariant()

      ' Terms shorter than four characters score nothing, because after the delimiters are removed
      ' almost any short hex run would occur inside some id. For example, "ab-12" becomes "AB12"
      ' and is long enough.
      If term.Length < 4 Then Return 0

      Dim a_id As String = id.ToString()
      a_id = a_id.Replace("{", String.Empty)
      a_id = a_id.Replace("}", String.Empty)
      a_id = a_id.Replace("-", String.Empty)
      a_id = a_id.ToUpperInvariant()

      ' A match at the start of the id scores 1000 and a match anywhere else scores 100. For
      ' example, "AB12" scores 1000 against an id whose hex digits begin "ab12", and 100 when
      ' those digits occur further in.
      If a_id.StartsWith(term, StringComparison.OrdinalIgnoreCase) Then Return valIdFirst
      If a_id.Contains(term) Then Return valIdMid
      Return 0

    end function

#End Region

#Region " Path "

    Public ReadOnly Property IsFilePathDefined() As Boolean
      Get
        ' A null or empty path both count as undefined.
        Return Not String.IsNullOrEmpty(Me.FilePath)
      End Get
    End Property

#End Region

  End Class

End Namespace
