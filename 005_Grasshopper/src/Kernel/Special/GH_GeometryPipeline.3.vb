' Mirrors Rhino document objects into Grasshopper as geometry, filtered by layer pattern, name
' pattern, object type and lock/hide state, optionally branched by layer and by type.
' CollectVolatileData_Custom enumerates the active Rhino document, keeps objects that pass
' IsRelevantObject, and records their ids and combined bounding box for later event checks and
' preview. Rhino object and attribute events only set the shared m_expired flag, and OnUndoRedo
' turns a set flag into a recompute once a command finishes. Layer, file-open and menu changes
' call ExpireSolution directly, and the filter settings round-trip through Write and Read.
Imports GH_IO
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Undo
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino
Imports Rhino.Geometry
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special
  Public Class GH_GeometryPipeline
    Inherits GH_Param(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject

    ''' <summary>
    ''' Undo record for the SublayerFiltering switch, used only by NewLayerFilterClick.
    ''' </summary>
    Private Class SublayerFilterUndoAction
      Inherits GH_ObjectUndoAction

      Private _state As Boolean

      ''' <summary>
      ''' Captures the flag before it is changed, so the stored value is the state that undo returns
      ''' to.
      ''' </summary>
      Public Sub New(ByVal pipeline As GH_GeometryPipeline)
        MyBase.New(pipeline.InstanceGuid)
        Me._state = pipeline.SublayerFiltering
      End Sub

      ''' <summary>
      ''' Undo and redo share this body by swapping: when recorded while False, undo sets False and
      ''' stores True, and the following redo sets True and stores False again.
      ''' </summary>
      Protected Overloads Overrides Sub Object_Undo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
        Dim pipeline As GH_GeometryPipeline = TryCast(obj, GH_GeometryPipeline)

        If (pipeline IsNot Nothing) Then
          pipeline.SublayerFiltering = Me._state

          Me._state = Not Me._state

          pipeline.ExpireSolution(False)
        End If
      End Sub

      Protected Overloads Overrides Sub Object_Redo(ByVal doc As GH_Document, ByVal obj As IGH_DocumentObject)
        Object_Undo(doc, obj)
      End Sub
    End Class


#Region "Members"

    ''' <summary>
    ''' Both patterns are matched with the VB Like operator, so "*" accepts every name.
    ''' </summary>
    Protected m_layerFilter As String = "*"
    Protected m_nameFilter As String = "*"
    ''' <summary>
    ''' Starts as None, so a newly constructed pipeline collects nothing until a type is toggled on;
    ''' Read instead defaults to all six types.
    ''' </summary>
    Protected m_typeFilter As Rhino.DocObjects.ObjectType = Rhino.DocObjects.ObjectType.None
    Protected m_includeLocked As Boolean = True
    Protected m_includeHidden As Boolean = True
    Protected m_groupLayer As Boolean = False
    Protected m_groupType As Boolean = False

    ''' <summary>
    ''' True from any expiry until a collection finishes; while it is set, the Rhino object and
    ''' layer handlers return at once without checking relevance.
    ''' </summary>
    Protected m_expired As Boolean = True
    ''' <summary>
    ''' Ids of the objects collected in the last solution; IsRelevantObject treats them as relevant
    ''' even if they no longer match the filters.
    ''' </summary>
    Protected m_idCache As New List(Of System.Guid)
    ''' <summary>
    ''' Union of the collected geometry's bounding boxes, served as ClippingBox.
    ''' </summary>
    Protected m_clip As BoundingBox
    Protected m_hidden As Boolean = False

#End Region

#Region "Constructors"
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("几何体管道", "Pipeline", "定义一个从Rhino到Grasshopper的几何体管道", "Params", "Geometry"))
      ' New instances use full-path layer matching; Read turns this off for files that lack the
      ' SublayerFiltering key.
      SublayerFiltering = True
    End Sub
#End Region

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_GeometryPipelineAttributes(Me)
    End Sub

    Protected Overrides ReadOnly Property Icon As Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_GeometryPipeline_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New System.Guid("{B341E2E5-C4B3-49a3-B3A4-B4E6E2054516}")
      End Get
    End Property

#Region "Properties"
    ''' <summary>
    ''' Gets and sets the filter on the input layer name.
    ''' </summary>
    Public Property LayerFilter() As String
      Get
        Return m_layerFilter
      End Get
      Set(value As String)
        If value Is Nothing Then
          value = String.Empty
        End If
        m_layerFilter = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the filter on the input object name.
    ''' </summary>
    Public Property NameFilter() As String
      Get
        Return m_nameFilter
      End Get
      Set(value As String)
        If value Is Nothing Then
          value = String.Empty
        End If
        m_nameFilter = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the category of geometry that will be included in the collection process.
    ''' </summary>
    Public Property TypeFilter() As Rhino.DocObjects.ObjectType
      Get
        Return m_typeFilter
      End Get
      Set(value As Rhino.DocObjects.ObjectType)
        ' Keeps only the six supported type bits, then forces Surface and Extrusion to follow
        ' Brep. Example: Point|Brep becomes Point|Brep|Surface|Extrusion, while Point|Surface
        ' loses Surface and becomes Point.
        m_typeFilter = value And (Rhino.DocObjects.ObjectType.Point Or Rhino.DocObjects.ObjectType.Curve Or Rhino.DocObjects.ObjectType.Surface Or Rhino.DocObjects.ObjectType.Brep Or Rhino.DocObjects.ObjectType.Mesh Or Rhino.DocObjects.ObjectType.Extrusion)
        If (m_typeFilter And Rhino.DocObjects.ObjectType.Brep) = Rhino.DocObjects.ObjectType.Brep Then
          m_typeFilter = m_typeFilter Or Rhino.DocObjects.ObjectType.Surface
        Else
          m_typeFilter = m_typeFilter And Not Rhino.DocObjects.ObjectType.Surface
        End If
        If (m_typeFilter And Rhino.DocObjects.ObjectType.Brep) = Rhino.DocObjects.ObjectType.Brep Then
          m_typeFilter = m_typeFilter Or Rhino.DocObjects.ObjectType.Extrusion
        Else
          m_typeFilter = m_typeFilter And Not Rhino.DocObjects.ObjectType.Extrusion
        End If
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the locking filter, if true then locked objects will be also collected.
    ''' </summary>
    Public Property IncludeLocked() As Boolean
      Get
        Return m_includeLocked
      End Get
      Set(value As Boolean)
        m_includeLocked = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the visibility filter, if true then hidden objects will be also collected.
    ''' </summary>
    Public Property IncludeHidden() As Boolean
      Get
        Return m_includeHidden
      End Get
      Set(value As Boolean)
        m_includeHidden = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the layer grouping. If true, data will be returned in a per-layer branch structure. 
    ''' This is the preferred setting for layer displays and expression evaluation based on layer name.
    ''' </summary>
    Public Property GroupByLayer() As Boolean
      Get
        Return m_groupLayer
      End Get
      Set(value As Boolean)
        m_groupLayer = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets the type grouping. If true, data will be returned in a per-type branch structure (points, curves, breps, meshes, other).
    ''' This is the preferred setting for evaluators.
    ''' </summary>
    Public Property GroupByType() As Boolean
      Get
        Return m_groupType
      End Get
      Set(value As Boolean)
        m_groupType = value
      End Set
    End Property

    ''' <summary>
    ''' Generate internal IO Parameter name string.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Geometry"
      End Get
    End Property

    Protected Overrides Function InstantiateT() As IGH_GeometricGoo
      Return New GH_GeometricGooWrapper()
    End Function
#End Region

#Region "Solution Code"
    Public Overrides Sub ExpireSolution(ByVal recompute As Boolean)
      ' Setting the flag here covers every expiry path, including undo and group toggles, so the
      ' event handlers stop re-testing objects until the next collection.
      Me.m_expired = True

      MyBase.ExpireSolution(recompute)
    End Sub
    Protected Overrides Sub CollectVolatileData_Custom()

      ' Old-style name-only layer matching is still honoured but flagged, and the menu offers the
      ' switch.
      If Not Me.SublayerFiltering Then
        Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "此管道使用旧图层过滤。通过菜单启用新行为。")
      End If
      ' The box and id cache are rebuilt from scratch on each run, so they only ever describe the
      ' latest collection.
      m_clip = BoundingBox.Empty
      m_idCache.Clear()

      ' With no type bits there is nothing to enumerate, so the method clears the expired flag and
      ' returns without reading the Rhino document.
      If (m_typeFilter = Rhino.DocObjects.ObjectType.None) Then
        m_expired = False
        Return
      End If

      Dim rhinoDoc As Rhino.RhinoDoc = Rhino.RhinoDoc.ActiveDoc
      ' With no active Rhino document the flag stays set and the previous data is left unchanged.
      If rhinoDoc IsNot Nothing Then
        ' The enumerator settings do the lock, hide and type filtering up front; names and layers
        ' are checked per object in IsRelevantObject.
        Dim settings As New ObjectEnumeratorSettings()
        settings.ActiveObjects = True
        settings.LockedObjects = IncludeLocked
        settings.HiddenObjects = IncludeHidden
        settings.IncludeGrips = False
        settings.IncludeLights = False
        settings.IncludePhantoms = False
        settings.ObjectTypeFilter = TypeFilter

        Dim goos As IEnumerable(Of RhinoObject) = rhinoDoc.Objects.GetObjectList(settings)
        Dim list1 As New List(Of IGH_GeometricGoo)()
        Dim list2 As New List(Of ObjectAttributes)()
        Dim counts As New SortedList(Of Integer, Integer)()

        For Each obj As RhinoObject In goos
          If Not Me.IsRelevantObject(obj) Then Continue For

          ' Geometry is fetched by object id, and objects that cannot be converted are skipped, so
          ' they add no output, id or bounding box.
          Dim goo As IGH_GeometricGoo = GH_Convert.ToGeometricGoo(obj.Id)
          If goo Is Nothing Then Continue For

          ' Output data
          list1.Add(goo)
          ' Attributes are kept at the same index as the goo, so the second loop can find each
          ' item's layer.
          list2.Add(obj.Attributes)

          ' Filler data
          Me.m_idCache.Add(obj.Id)
          Me.m_clip.Union(goo.Boundingbox)

          ' Record layer counts
          If GroupByLayer Then
            ' The SortedList serves only for its sorted keys: a layer's branch index is its rank
            ' among layers that actually hold collected objects.
            If counts.ContainsKey(obj.Attributes.LayerIndex) Then
              counts(obj.Attributes.LayerIndex) += 1
            Else
              counts.Add(obj.Attributes.LayerIndex, 1)
            End If
          End If
        Next

        Dim data As New GH_Structure(Of IGH_GeometricGoo)()
        For i As Integer = 0 To list1.Count - 1

          ' Every branch starts with 0; grouping appends layer and then type elements, giving {0},
          ' {0;L}, {0;T} or {0;L;T}.
          Dim path As New GH_Path(0)

          ' Layer grouping
          If GroupByLayer Then
            ' Example: objects on layer indices 7, 2 and 7 give keys {2, 7}, so layer 2 goes to
            ' {0;0} and layer 7 to {0;1}, whatever the actual layer indices are.
            Dim index As Integer = counts.IndexOfKey(list2(i).LayerIndex)
            path = path.AppendElement(index)
          End If

          ' Type grouping
          If GroupByType Then
            ' Type branches are 0 point, 1 curve, 2 surface or brep, 3 mesh and 4 anything else;
            ' the id is looked up for the goo's runtime type.
            Dim gid As System.Guid = GetTypeId(list1(i).GetType())
            If gid = GH_TypeLib.id_gh_point Then
              path = path.AppendElement(0)
            ElseIf gid = GH_TypeLib.id_gh_curve Then
              path = path.AppendElement(1)
            ElseIf gid = GH_TypeLib.id_gh_surface OrElse gid = GH_TypeLib.id_gh_brep Then
              path = path.AppendElement(2)
            ElseIf gid = GH_TypeLib.id_gh_mesh Then
              path = path.AppendElement(3)
            Else
              path = path.AppendElement(4)
            End If
          End If

          data.Append(list1(i), path)

        Next

        ' The flag is cleared before the output is replaced, so Rhino events raised from here on
        ' can expire the pipeline again.
        Me.m_expired = False

        Me.m_data.Clear()
        Me.m_data.MergeStructure(data)
      End If
    End Sub

    Private Function IsRelevantObject(obj As RhinoObject) As Boolean
      ' Letting cached ids through means that deleting, renaming or moving a previously collected
      ' object still marks the pipeline as expired, even when it no longer matches.
      If (Me.m_idCache.Contains(obj.Id)) Then Return True
      ' Every type bit of the object must be in the filter; a partial overlap rejects it.
      If ((obj.ObjectType And Me.TypeFilter) <> obj.ObjectType) Then Return False
      ' Like patterns accept *, ?, # and [ ] character lists against the object name.
      If (Not obj.Attributes.Name Like NameFilter) Then Return False
      Dim doc As RhinoDoc = obj.Document
      If doc Is Nothing Then Return False
      ' Full-path mode matches against the nested layer path, for example "Parent::Child", so
      ' "Parent*" covers sublayers; old mode compares only "Child".
      Dim name As String = doc.Layers(obj.Attributes.LayerIndex).FullPath
      If Not Me.SublayerFiltering Then
        name = doc.Layers(obj.Attributes.LayerIndex).Name
      End If
      If Not name Like Me.LayerFilter Then Return False
      Return True
    End Function

    Public Overrides Property Locked() As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(value As Boolean)
        ' Skipping unchanged values avoids re-subscribing on every assignment; locking detaches
        ' the Rhino events so a locked pipeline ignores document changes.
        If MyBase.Locked = value Then Return
        If value Then RemoveHandlers() Else AddHandlers()
        MyBase.Locked = value
      End Set
    End Property

    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      ' Subscriptions follow the lock state when the object joins a document, and
      ' RemovedFromDocument drops them.
      If Me.Locked Then RemoveHandlers() Else AddHandlers()
    End Sub
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      RemoveHandlers()
    End Sub
    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
      ' Closing, unloading or locking the document detaches the events; opening, loading or
      ' unlocking reattaches them unless this object itself is locked.
      Select Case context
        Case GH_DocumentContext.Close, GH_DocumentContext.Unloaded, GH_DocumentContext.Lock
          RemoveHandlers()
        Case GH_DocumentContext.Open, GH_DocumentContext.Loaded, GH_DocumentContext.Unlock
          If Me.Locked Then RemoveHandlers() Else AddHandlers()
      End Select
    End Sub
    Private Sub AddHandlers()
      ' Detaching first means repeated calls leave a single subscription per event rather than
      ' stacking duplicates.
      RemoveHandlers()

      AddHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
      AddHandler Rhino.Commands.Command.UndoRedo, AddressOf OnUndoRedo

      AddHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      AddHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      AddHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
      AddHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnObjectAttributesChanged

      AddHandler RhinoDoc.LayerTableEvent, AddressOf OnLayerChanged
    End Sub
    Private Sub RemoveHandlers()
      RemoveHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
      RemoveHandler Rhino.Commands.Command.UndoRedo, AddressOf OnUndoRedo

      RemoveHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      RemoveHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      RemoveHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
      RemoveHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnObjectAttributesChanged

      RemoveHandler RhinoDoc.LayerTableEvent, AddressOf OnLayerChanged
    End Sub
    Private Sub OnEndOpenDocument(ByVal sender As Object, ByVal e As DocumentOpenEventArgs)
      ' Only a plain file open triggers a rebuild; reference and merge opens are ignored here.
      If (Not e.Reference AndAlso Not e.Merge) Then Me.ExpireSolution(True)
    End Sub
    Private Sub OnUndoRedo(ByVal sender As Object, ByVal e As Rhino.Commands.UndoRedoEventArgs)
      ' Acts only at the end of an undo record or a redo, so one Rhino command that touches many
      ' objects leads to a single recompute.
      If Not e.IsEndRecording AndAlso Not e.IsEndRedo Then Return
      ' Only flags set by the object handlers lead to work here; if nothing relevant changed, the
      ' solution is left alone.
      If Not Me.m_expired Then Return
      Dim doc As GH_Document = Me.OnPingDocument()
      If doc Is Nothing Then Return
      ' No new solution is started while Grasshopper is already computing.
      If doc.SolutionState <> GH_ProcessStep.Process Then
        Me.ExpireSolution(True)
      End If
    End Sub
    Private Sub OnObjectAttributesChanged(ByVal sender As Object, ByVal e As RhinoModifyObjectAttributesEventArgs)
      ' Attribute changes can move an object onto or off a filtered layer or rename it; the object
      ' is looked up again by id so the check sees its current state.
      If m_expired Then Return
      Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
      If doc Is Nothing Then Return
      Dim obj As RhinoObject = doc.Objects.Find(e.NewAttributes.ObjectId)
      If obj Is Nothing Then Return
      If IsRelevantObject(obj) = True Then m_expired = True
    End Sub
    Private Sub OnObjectAdded(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      ' Additions, deletions and undeletions only mark the pipeline; the recompute waits for
      ' OnUndoRedo.
      If Me.m_expired Then Return
      If Not Me.IsRelevantObject(e.TheObject) Then Return
      Me.m_expired = True
    End Sub
    Private Sub OnObjectDeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If Me.m_expired Then Return
      If Not Me.IsRelevantObject(e.TheObject) Then Return
      Me.m_expired = True
    End Sub
    Private Sub OnObjectUndeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If Me.m_expired Then Return
      If Not Me.IsRelevantObject(e.TheObject) Then Return
      Me.m_expired = True
    End Sub
    Private Sub OnLayerChanged(ByVal sender As Object, ByVal e As LayerTableEventArgs)
      If Me.m_expired Then Return
      ' Only edits to existing layers are considered; other layer table events are ignored.
      If e.EventType <> LayerTableEventType.Modified Then Return
      ' A lock change matters only when locked objects are excluded, and then it expires at once
      ' rather than waiting for an undo record.
      If Not Me.IncludeLocked AndAlso (e.OldState.IsLocked <> e.NewState.IsLocked) Then
        '! Locking or unlocking layer will affect this pipeline.
        Me.ExpireSolution(True)
        Return
      End If
      ' Visibility works the same way, and only when hidden objects are excluded.
      If Not Me.IncludeHidden AndAlso (e.OldState.IsVisible <> e.NewState.IsVisible) Then
        '! Hiding or showing layer will affect this pipeline.
        Me.ExpireSolution(True)
        Return
      End If

      ' In full-path mode any path change triggers a recompute, since sublayer paths change with it.
      If Me.SublayerFiltering Then
        ' In full-path mode any change to a layer's path, including a parent rename, expires the
        ' solution even when the pattern result is the same.
        If e.OldState.FullPath <> e.NewState.FullPath Then Me.ExpireSolution(True)
        Return
      End If

      Dim oldMatch As Boolean = e.OldState.Name Like Me.LayerFilter
      Dim newMatch As Boolean = e.NewState.Name Like Me.LayerFilter

      ' In name mode only a flip of the match result counts. Example: with filter "Wall*",
      ' renaming "Wall1" to "Roof" expires, but "Wall1" to "Wall2" does not.
      If (oldMatch Xor newMatch) Then
        '! Changes to this layer will affect this pipeline.
        Me.ExpireSolution(True)
      End If
    End Sub
#End Region

#Region "Menu Generation"
    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean

      ' The upgrade item appears only on pipelines still in name-only mode, next to the warning
      ' raised during collection.
      If Not Me.SublayerFiltering Then
        ' New behaviour menu item
        Dim item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "新图层过滤(&N)", AddressOf NewLayerFilterClick)
        item.Image = My.Resources.Res_SignalIcons.Warning_24x24
        item.ImageScaling = ToolStripItemImageScaling.None
        item.ToolTipText = "启用完整路径层过滤器，允许子层规范。"
      End If

      Return MyBase.AppendMenuItems(menu)
    End Function
    Private Sub NewLayerFilterClick(ByVal sender As Object, ByVal e As EventArgs)
      ' The switch is one-way from the menu; only undo turns it back off.
      If Me.SublayerFiltering Then Return

      Dim doc As GH_Document = Me.OnPingDocument()
      If doc IsNot Nothing Then
        ' The undo action is built before the flag changes, so it captures False and undo restores
        ' name-only matching.
        doc.UndoUtil.RecordEvent("子图层过滤", New SublayerFilterUndoAction(Me))
      End If

      Me.SublayerFiltering = True
      Me.ExpireSolution(True)
    End Sub
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      ' Append more
      GH_DocumentObject.Menu_AppendTextItem(GH_DocumentObject.Menu_AppendItem(menu, "图层过滤(&L)").DropDown, Me.LayerFilter, AddressOf LayerFilterMenuKeyDown, Nothing, True, -1, True)
      ' Text-box edits are applied only when Enter is pressed in the handlers below.
      GH_DocumentObject.Menu_AppendTextItem(GH_DocumentObject.Menu_AppendItem(menu, "名称过滤(&N)").DropDown, Me.NameFilter, AddressOf NameFilterMenuKeyDown, Nothing, True, -1, True)

      ' Surface and extrusion have no items of their own, because the TypeFilter setter ties them
      ' to Brep.
      GH_DocumentObject.Menu_AppendItem(menu, "点(&P)", AddressOf PointTypeFilterClicked, True, (Me.TypeFilter And Rhino.DocObjects.ObjectType.Point) = Rhino.DocObjects.ObjectType.Point)
      GH_DocumentObject.Menu_AppendItem(menu, "曲线(&C)", AddressOf CurveTypeFilterClicked, True, (Me.TypeFilter And Rhino.DocObjects.ObjectType.Curve) = Rhino.DocObjects.ObjectType.Curve)
      GH_DocumentObject.Menu_AppendItem(menu, "Breps", AddressOf BrepTypeFilterClicked, True, (Me.TypeFilter And Rhino.DocObjects.ObjectType.Brep) = Rhino.DocObjects.ObjectType.Brep)
      GH_DocumentObject.Menu_AppendItem(menu, "网格(&M)", AddressOf MeshTypeFilterClicked, True, (Me.TypeFilter And Rhino.DocObjects.ObjectType.Mesh) = Rhino.DocObjects.ObjectType.Mesh)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      GH_DocumentObject.Menu_AppendItem(menu, "包括已锁定对象(&I)", AddressOf Me.LockedFilterClicked, True, Me.IncludeLocked)
      GH_DocumentObject.Menu_AppendItem(menu, "包括已隐藏对象(&I)", AddressOf Me.HiddenFilterClicked, True, Me.IncludeHidden)

      GH_DocumentObject.Menu_AppendSeparator(menu)

      GH_DocumentObject.Menu_AppendItem(menu, "按图层分组(&G)", AddressOf GroupLayerClicked, True, Me.GroupByLayer)
      GH_DocumentObject.Menu_AppendItem(menu, "按类型分组(&G)", AddressOf GroupTypeClicked, True, Me.GroupByType)
    End Sub
    Private Sub LockedFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ' The undo event is recorded before the value changes, so it captures the previous setting;
      ' the filter handlers below follow the same order.
      Me.RecordUndoEvent("切换过滤锁定")
      Me.IncludeLocked = Not Me.IncludeLocked
      Me.m_expired = True
      Me.ExpireSolution(True)
    End Sub
    Private Sub HiddenFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.RecordUndoEvent("切换过滤隐藏")
      Me.IncludeHidden = Not Me.IncludeHidden
      Me.m_expired = True
      Me.ExpireSolution(True)
    End Sub
    Private Sub LayerFilterMenuKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          ' The LayerFilter setter turns a null text into an empty pattern, which matches only
          ' empty names.
          Me.RecordUndoEvent("图层过滤")
          Me.LayerFilter = sender.Text
          Me.m_expired = True
          Me.ExpireSolution(True)
      End Select
    End Sub
    Private Sub NameFilterMenuKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As System.Windows.Forms.KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Me.RecordUndoEvent("名称过滤")
          Me.NameFilter = sender.Text
          Me.m_expired = True
          Me.ExpireSolution(True)
      End Select
    End Sub
    Private Sub PointTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(Rhino.DocObjects.ObjectType.Point)
    End Sub
    Private Sub CurveTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(Rhino.DocObjects.ObjectType.Curve)
    End Sub
    Private Sub BrepTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(Rhino.DocObjects.ObjectType.Brep)
    End Sub
    Private Sub MeshTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(Rhino.DocObjects.ObjectType.Mesh)
    End Sub
    Private Sub GroupLayerClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("按图层分组")
      ' Grouping changes only the branch layout, and the ExpireSolution override sets the expired
      ' flag for this path as well.
      GroupByLayer = Not GroupByLayer
      ExpireSolution(True)
    End Sub
    Private Sub GroupTypeClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("按类型分组")
      GroupByType = Not GroupByType
      ExpireSolution(True)
    End Sub
    Public Sub ToggleTypeFilter(ByVal filter As Rhino.DocObjects.ObjectType)
      RecordUndoEvent("类型过滤")

      ' Clearing Brep through the setter also clears Surface and Extrusion, and setting it adds
      ' them back.
      If ((TypeFilter And filter) = filter) Then
        TypeFilter = (TypeFilter And Not filter)
      Else
        TypeFilter = (TypeFilter Or filter)
      End If
      Me.m_expired = True
      Me.ExpireSolution(True)
    End Sub
#End Region

#Region "IGH_PreviewObject Interface"
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements Grasshopper.Kernel.IGH_PreviewObject.ClippingBox
      Get
        ' Empty when the last collection found nothing or returned early.
        Return m_clip
      End Get
    End Property

    Public Sub DrawViewportMeshes(args As IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub

    Public Sub DrawViewportWires(args As IGH_PreviewArgs) Implements Grasshopper.Kernel.IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    ''' <summary>
    ''' Only stores the preview flag; nothing in this class reads it.
    ''' </summary>
    Public Property Hidden() As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(value As Boolean)
        m_hidden = value
      End Set
    End Property

    Public ReadOnly Property IsPreviewCapable() As Boolean Implements Grasshopper.Kernel.IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property
#End Region

#Region "(de)serialization"

    Private Property SublayerFiltering As Boolean

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetString("LayerFilter", Me.LayerFilter)
      writer.SetString("NameFilter", Me.NameFilter)
      writer.SetInt32("TypeFilter", Convert.ToInt32(CUInt(Me.TypeFilter)))

      writer.SetBoolean("IncludeLocked", Me.IncludeLocked)
      writer.SetBoolean("IncludeHidden", Me.IncludeHidden)
      writer.SetBoolean("GroupByLayer", Me.GroupByLayer)
      writer.SetBoolean("GroupByType", Me.GroupByType)

      writer.SetBoolean("SublayerFiltering", Me.SublayerFiltering)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

      ' A file without the key is read as old-style name-only layer matching.
      Me.SublayerFiltering = False
      If reader.ItemExists("SublayerFiltering") Then
        Me.SublayerFiltering = reader.GetBoolean("SublayerFiltering")
      End If

      ' Defaults are set before reading so that any missing key leaves a known value; TryGet
      ' leaves a field unchanged when its key is absent.
      Me.LayerFilter = "*"
      Me.NameFilter = "*"
      ' This default goes through the setter, and a stored value below replaces it only when the
      ' TypeFilter key exists.
      Me.TypeFilter = Rhino.DocObjects.ObjectType.Point Or Rhino.DocObjects.ObjectType.Curve Or Rhino.DocObjects.ObjectType.Surface Or Rhino.DocObjects.ObjectType.Brep Or Rhino.DocObjects.ObjectType.Mesh Or Rhino.DocObjects.ObjectType.Extrusion

      Me.IncludeLocked = True
      Me.IncludeHidden = True
      Me.GroupByLayer = False
      Me.GroupByType = False

      reader.TryGetString("LayerFilter", Me.m_layerFilter)
      reader.TryGetString("NameFilter", Me.m_nameFilter)
      reader.TryGetBoolean("IncludeLocked", Me.m_includeLocked)
      reader.TryGetBoolean("IncludeHidden", Me.m_includeHidden)
      reader.TryGetBoolean("GroupByLayer", Me.m_groupLayer)
      reader.TryGetBoolean("GroupByType", Me.m_groupType)

      Dim num As Integer = Convert.ToInt32(1073741885UI)

      If reader.TryGetInt32("TypeFilter", num) Then
        ' The stored integer passes through the TypeFilter setter, so unknown bits are masked off
        ' and Surface and Extrusion follow Brep again.
        Dim filterBits As UInt32 = Convert.ToUInt32(num)
        Me.TypeFilter = CType(CInt(filterBits), Rhino.DocObjects.ObjectType)
      End If

      ' The base class then reads the common parameter data.
      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
