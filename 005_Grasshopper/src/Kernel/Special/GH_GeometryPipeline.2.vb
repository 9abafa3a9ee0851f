' Pulls geometry from the active Rhino document into a Grasshopper parameter. It keeps only
' objects whose type, name pattern, layer pattern, lock state and visibility pass the configured
' filters, and can split the result into tree branches by layer and by geometry type.
' CollectVolatileData_Custom rebuilds three things on each solution: the data, the bounding box
' used for preview clipping, and a set of the collected object ids. Rhino document events are
' subscribed only while the parameter sits in an unlocked document. Object events test changes
' against the filters and that id set and only raise an expiry flag, which OnUndoRedo turns into a
' new solution; layer edits and full document opens expire the solution at once.
Imports System.Windows.Forms
Imports System.Runtime.CompilerServices
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports System.ComponentModel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Undo
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports System
Imports Rhino.DocObjects.Tables
Imports Rhino.DocObjects
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Display
Imports Rhino.UI
Imports Rhino.Commands
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Each data item is an IGH_GeometricGoo, and preview drawing is handed to the parameter's own
  ''' preview routines, clipped by the box gathered during collection.
  ''' </summary>
  Public Class GH_GeometryPipeline
    Inherits GH_Param(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject

#Region "Construction"

    ''' <summary>
    ''' The type filter field starts at zero, so a freshly created pipeline collects nothing until a
    ''' type is switched on from the menu, while Read restores all six types for a loaded one.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Geometry Pipeline", "Pipeline", "Defines a geometry pipeline from Rhino to Grasshopper", "Params", "Geometry"))
    End Sub

    Public Overrides Sub CreateAttributes()
      MyBase.m_attributes = New GH_GeometryPipelineAttributes(Me)
    End Sub

#End Region

#Region "Base Overrides"

    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_GeometryPipeline_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.septenary Or GH_Exposure.dropdown
      End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{B341E2E5-C4B3-49a3-B3A4-B4E6E2054516}")
      End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Matched with the VB Like operator against each object's layer full path, or the bare layer
    ''' name in legacy mode; "*" accepts every layer, and a Nothing value is stored as an empty
    ''' string.
    ''' </summary>
    Private m_layerFilter As String = "*"
    Public Property LayerFilter() As String
      Get
        Return m_layerFilter
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_layerFilter = value
      End Set
    End Property

    ''' <summary>
    ''' Like pattern tested against each object's attribute name; "*" accepts every name.
    ''' </summary>
    Private m_nameFilter As String = "*"
    Public Property NameFilter() As String
      Get
        Return m_nameFilter
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_nameFilter = value
      End Set
    End Property

    Private m_typeFilter As ObjectType = 0
    Public Property TypeFilter() As ObjectType
      Get
        Return m_typeFilter
      End Get
      Set(ByVal value As ObjectType)
        ' Masks the value to six types, then ties Surface and Extrusion to Brep. Setting Point Or
        ' Surface yields only Point because Brep is absent, while setting Brep alone yields Brep
        ' Or Surface Or Extrusion.
        m_typeFilter = value And (ObjectType.Point Or ObjectType.Curve Or ObjectType.Surface Or ObjectType.Brep Or ObjectType.Mesh Or ObjectType.Extrusion)
        If (m_typeFilter And ObjectType.Brep) = ObjectType.Brep Then
          m_typeFilter = m_typeFilter Or ObjectType.Surface
        Else
          m_typeFilter = m_typeFilter And Not ObjectType.Surface
        End If
        If (m_typeFilter And ObjectType.Brep) = ObjectType.Brep Then
          m_typeFilter = m_typeFilter Or ObjectType.Extrusion
        Else
          m_typeFilter = m_typeFilter And Not ObjectType.Extrusion
        End If
      End Set
    End Property

    Private m_includeLocked As Boolean = True
    Public Property IncludeLocked() As Boolean
      Get
        Return m_includeLocked
      End Get
      Set(ByVal value As Boolean)
        m_includeLocked = value
      End Set
    End Property

    Private m_includeHidden As Boolean = True
    Public Property IncludeHidden() As Boolean
      Get
        Return m_includeHidden
      End Get
      Set(ByVal value As Boolean)
        m_includeHidden = value
      End Set
    End Property

    Private m_groupLayer As Boolean = False
    Public Property GroupByLayer() As Boolean
      Get
        Return m_groupLayer
      End Get
      Set(ByVal value As Boolean)
        m_groupLayer = value
      End Set
    End Property

    Private m_groupType As Boolean = False
    Public Property GroupByType() As Boolean
      Get
        Return m_groupType
      End Get
      Set(ByVal value As Boolean)
        m_groupType = value
      End Set
    End Property

    ''' <summary>
    ''' True when the Rhino document may hold changes not yet in the data. It starts True and is
    ''' cleared when a collection gets past the active-document check. Event and menu handlers set
    ''' it, OnUndoRedo reads it to decide whether to recompute, and handlers skip their relevance
    ''' tests while it is already True.
    ''' </summary>
    Private m_expired As Boolean = True
    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Geometry"
      End Get
    End Property

#End Region

#Region "Core Algorithm"

    Protected Overrides Function InstantiateT() As IGH_GeometricGoo
      Return New GH_GeometricGooWrapper()
    End Function
    ''' <summary>
    ''' Raising the flag here stops the event handlers from repeating relevance checks until the
    ''' next collection clears it.
    ''' </summary>
    Public Overrides Sub ExpireSolution(ByVal recompute As Boolean)
      m_expired = True
      MyBase.ExpireSolution(recompute)
    End Sub
    Protected Overrides Sub CollectVolatileData_Custom()
      If Not SublayerFiltering Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This pipeline uses legacy layer filters. Enable the new behaviour via the menu.")
      End If
      ' The box and the id set are reset before the early returns, so an empty type filter or a
      ' missing document leaves them empty rather than stale.
      m_clip = BoundingBox.Empty
      m_idCache.Clear()

      ' With no types selected, the flag is cleared and nothing is collected; m_data is not
      ' touched on this path.
      If m_typeFilter = 0 Then
        m_expired = False
        Return
      End If

      Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
      If doc Is Nothing Then Return

      ' Locked and hidden objects are always enumerated, because IncludeLocked and IncludeHidden
      ' are applied per object in the loop, where they also take layer lock and visibility into
      ' account.
      Dim setting As New ObjectEnumeratorSettings()
      setting.ActiveObjects = True
      setting.LockedObjects = True
      setting.HiddenObjects = True
      setting.IncludeGrips = False
      setting.IncludeLights = False
      setting.IncludePhantoms = False
      setting.ObjectTypeFilter = TypeFilter

      Dim rhObjects = doc.Objects.GetObjectList(setting)

      Dim geometry As New List(Of IGH_GeometricGoo)()
      Dim attributes As New List(Of ObjectAttributes)()
      ' Keys are the layer indices that hold collected objects, filled only when GroupByLayer is
      ' on; only the sorted position of each key is used later.
      Dim count As New SortedList(Of Integer, Integer)()

      For Each obj As RhinoObject In rhObjects
        If Not IncludeLocked AndAlso IsLocked(doc, obj) Then
          Continue For
        End If
        If Not IncludeHidden AndAlso IsHidden(doc, obj) Then
          Continue For
        End If
        If Not IsRelevantObject(obj) Then
          Continue For
        End If

        ' Conversion goes through the object id; objects that yield no goo are dropped and never
        ' enter the id set.
        Dim g As IGH_GeometricGoo = GH_Convert.ToGeometricGoo(obj.Id)
        If g Is Nothing Then Continue For

        geometry.Add(g)
        attributes.Add(obj.Attributes)
        ' Recording the id makes later events on this object count as relevant in
        ' IsRelevantObject, even after a rename or move takes it out of the filters.
        m_idCache.Add(obj.Id)

        m_clip.Union(g.Boundingbox)

        If GroupByLayer Then
          If count.ContainsKey(obj.Attributes.LayerIndex) Then
            count(obj.Attributes.LayerIndex) += 1
          Else
            count.Add(obj.Attributes.LayerIndex, 1)
          End If
        End If
      Next

      Dim gs As New GH_Structure(Of IGH_GeometricGoo)()

      For i As Integer = 0 To geometry.Count - 1
        Dim p As New GH_Path(0)

        If GroupByLayer Then
          ' IndexOfKey returns the position in ascending key order, so branches are numbered
          ' densely rather than by raw layer index: objects on layers 3 and 7 go to elements 0 and
          ' 1.
          Dim layer As Integer = count.IndexOfKey(attributes(i).LayerIndex)
          p = p.AppendElement(layer)
        End If

        If GroupByType Then
          ' Type elements are: point 0, curve 1, surface or brep 2, mesh 3, and any other type id
          ' 4. A curve on layer 7 (with layers 3 and 7 present and both groupings on) ends at path
          ' {0;1;1}.
          Dim guid As Guid = GetTypeId(geometry(i).GetType())

          If guid = GH_TypeLib.id_gh_point Then
            p = p.AppendElement(0)
          ElseIf guid = GH_TypeLib.id_gh_curve Then
            p = p.AppendElement(1)
          ElseIf guid = GH_TypeLib.id_gh_surface OrElse guid = GH_TypeLib.id_gh_brep Then
            p = p.AppendElement(2)
          ElseIf guid = GH_TypeLib.id_gh_mesh Then
            p = p.AppendElement(3)
          Else
            p = p.AppendElement(4)
          End If
        End If

        gs.Append(geometry(i), p)
      Next

      ' The old data is cleared only after the new tree is fully built, then replaced by merging.
      m_expired = False
      m_data.Clear()
      m_data.MergeStructure(gs)
    End Sub
    ''' <summary>
    ''' Counts as locked if either the object or its layer is locked; when FindIndex finds no layer,
    ''' only the object's own state counts.
    ''' </summary>
    Private Shared Function IsLocked(ByVal doc As RhinoDoc, ByVal obj As RhinoObject) As Boolean
      If obj.IsLocked Then Return True

      Dim lay As Layer = doc.Layers.FindIndex(obj.Attributes.LayerIndex)
      If lay IsNot Nothing AndAlso lay.IsLocked Then Return True

      Return False
    End Function
    ''' <summary>
    ''' Same pattern as IsLocked, using object hidden state and layer visibility.
    ''' </summary>
    Private Shared Function IsHidden(ByVal doc As RhinoDoc, ByVal obj As RhinoObject) As Boolean
      If obj.IsHidden Then Return True

      Dim lay As Layer = doc.Layers.FindIndex(obj.Attributes.LayerIndex)
      If lay IsNot Nothing AndAlso Not lay.IsVisible Then Return True

      Return False
    End Function
    ''' <summary>
    ''' Shared by collection and the event handlers. The id-set hit comes first, so any event on a
    ''' previously collected object counts as relevant whatever the current filters say. The type
    ''' test requires every bit of the object's type to be present in TypeFilter.
    ''' </summary>
    Private Function IsRelevantObject(ByVal obj As RhinoObject) As Boolean
      If m_idCache.Contains(obj.Id) Then Return True
      If (obj.ObjectType And TypeFilter) <> obj.ObjectType Then Return False
      If Not obj.Attributes.Name Like NameFilter Then Return False

      Dim doc As RhinoDoc = obj.Document
      If doc Is Nothing Then Return False

      ' With SublayerFiltering the full path such as "Parent::Child" is tested, so "Parent::*"
      ' selects sublayers; legacy mode tests only "Child".
      Dim layer As String = doc.Layers(obj.Attributes.LayerIndex).FullPath
      If Not SublayerFiltering Then layer = doc.Layers(obj.Attributes.LayerIndex).Name
      If Not layer Like LayerFilter Then Return False

      Return True
    End Function

    Private m_idCache As New HashSet(Of Guid)
#End Region

#Region "Doc Watcher"

    ''' <summary>
    ''' A locked pipeline drops its Rhino subscriptions, and unlocking restores them; the early
    ''' return stops a repeated assignment from re-subscribing.
    ''' </summary>
    Public Overrides Property Locked() As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(ByVal value As Boolean)
        If MyBase.Locked = value Then Return
        If value Then RemoveHandlers() Else AddHandlers()
        MyBase.Locked = value
      End Set
    End Property
    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)
      If Locked Then
        RemoveHandlers()
      Else
        AddHandlers()
      End If
    End Sub
    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      RemoveHandlers()
    End Sub
    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)
      Select Case context
        Case GH_DocumentContext.Unloaded, GH_DocumentContext.Close, GH_DocumentContext.Lock
          RemoveHandlers()
        Case GH_DocumentContext.Loaded, GH_DocumentContext.Open, GH_DocumentContext.Unlock
          If Locked Then RemoveHandlers() Else AddHandlers()
      End Select
    End Sub
    ''' <summary>
    ''' Removing first means repeated calls from Locked, AddedToDocument and DocumentContextChanged
    ''' never subscribe twice. These are shared events, so they keep this instance reachable until
    ''' RemoveHandlers runs.
    ''' </summary>
    Private Sub AddHandlers()
      RemoveHandlers()
      AddHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
      AddHandler Command.UndoRedo, AddressOf OnUndoRedo
      AddHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      AddHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      AddHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
      AddHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnObjectAttributesChanged
      AddHandler RhinoDoc.LayerTableEvent, AddressOf OnLayerChanged
    End Sub
    Private Sub RemoveHandlers()
      RemoveHandler RhinoDoc.EndOpenDocument, AddressOf OnEndOpenDocument
      RemoveHandler Command.UndoRedo, AddressOf OnUndoRedo
      RemoveHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      RemoveHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      RemoveHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted
      RemoveHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnObjectAttributesChanged
      RemoveHandler RhinoDoc.LayerTableEvent, AddressOf OnLayerChanged
    End Sub
    ''' <summary>
    ''' Only a plain open expires the solution; reference and merge opens are ignored by this
    ''' handler.
    ''' </summary>
    Private Sub OnEndOpenDocument(ByVal sender As Object, ByVal e As DocumentOpenEventArgs)
      If e.Reference = False AndAlso e.Merge = False Then ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Object events only raise the flag. Waiting for the end of a recording, undo or redo means
    ''' one command touching many objects causes a single recompute. Nothing happens while the
    ''' Grasshopper document is mid-solution.
    ''' </summary>
    Private Sub OnUndoRedo(ByVal sender As Object, ByVal e As UndoRedoEventArgs)
      If Not (e.IsEndRecording OrElse e.IsEndUndo OrElse e.IsEndRedo) Then Return
      If Not m_expired Then Return

      Dim doc As GH_Document = OnPingDocument()
      If doc Is Nothing OrElse doc.SolutionState = GH_ProcessStep.Process Then Return
      ExpireSolution(True)
    End Sub
    Private Sub OnObjectAttributesChanged(ByVal sender As Object, ByVal e As RhinoModifyObjectAttributesEventArgs)
      If m_expired Then Return

      Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
      If doc Is Nothing Then Return

      ' The object is looked up in the active document by the id carried in the new attributes,
      ' and relevance is tested on the object as found there.
      Dim obj As RhinoObject = doc.Objects.Find(e.NewAttributes.ObjectId)
      If obj Is Nothing Then Return

      If IsRelevantObject(obj) Then m_expired = True
    End Sub
    Private Sub OnObjectAdded(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If m_expired Then Return
      If IsRelevantObject(e.TheObject) Then m_expired = True
    End Sub
    Private Sub OnObjectDeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If m_expired Then Return
      If IsRelevantObject(e.TheObject) Then m_expired = True
    End Sub
    Private Sub OnObjectUndeleted(ByVal sender As Object, ByVal e As RhinoObjectEventArgs)
      If m_expired Then Return
      If IsRelevantObject(e.TheObject) Then m_expired = True
    End Sub
    ''' <summary>
    ''' Layer edits expire the solution directly rather than through the flag. Lock or visibility
    ''' flips only matter when those objects are being excluded. A rename matters only when it
    ''' changes whether the layer matches LayerFilter.
    ''' </summary>
    Private Sub OnLayerChanged(sender As Object, e As LayerTableEventArgs)
      If m_expired Then Return
      If e.EventType <> LayerTableEventType.Modified Then Return

      If Not IncludeLocked AndAlso e.OldState.IsLocked <> e.NewState.IsLocked Then
        ExpireSolution(True)
        Return
      End If

      If Not IncludeHidden AndAlso e.OldState.IsVisible <> e.NewState.IsVisible Then
        ExpireSolution(True)
        Return
      End If

      Dim oldName As String = e.OldState.Name
      Dim newName As String = e.NewState.Name
      If SublayerFiltering Then
        oldName = LayerPath(e.Document, e.OldState)
        newName = LayerPath(e.Document, e.NewState)
      End If
      ' Parent "A", old name "B", new name "C" and filter "A::B" give True Xor False, so the
      ' solution expires; renaming between two matching names does not.
      Dim oldLayer As Boolean = oldName Like LayerFilter
      Dim newLayer As Boolean = newName Like LayerFilter
      If oldLayer Xor newLayer Then
        ExpireSolution(True)
        Return
      End If
    End Sub
    ''' <summary>
    ''' Joins the parent's full path to this layer state's own name with "::". A top-level layer, a
    ''' missing parent or a Nothing document gives the bare name.
    ''' </summary>
    Private Shared Function LayerPath(ByVal doc As RhinoDoc, ByVal lay As Layer) As String
      Dim parent As Layer = Nothing
      If doc IsNot Nothing AndAlso lay.ParentLayerId <> Guid.Empty Then parent = doc.Layers.FindId(lay.ParentLayerId)
      If parent Is Nothing Then Return lay.Name
      Return parent.FullPath & "::" & lay.Name
    End Function
#End Region

#Region "Menu Stuff"

    ''' <summary>
    ''' The "New layer filters" item only appears in legacy mode and offers the one-way switch to
    ''' full-path filtering.
    ''' </summary>
    Public Overrides Function AppendMenuItems(ByVal menu As ToolStripDropDown) As Boolean
      If Not SublayerFiltering Then
        Dim item = Menu_AppendItem(menu, "New layer filters", AddressOf NewLayerFilterClick)
        item.Image = My.Resources.Res_SignalIcons.Warning_24x24
        item.ImageScaling = ToolStripItemImageScaling.None
        item.ToolTipText = "Enable full path layer filters, which allows for sub-layer specification."
      End If

      Return MyBase.AppendMenuItems(menu)
    End Function

    ''' <summary>
    ''' The undo action is built before the switch, so it captures the current False value that undo
    ''' must restore.
    ''' </summary>
    Private Sub NewLayerFilterClick(sender As Object, e As EventArgs)
      If SublayerFiltering Then Return

      Dim doc = OnPingDocument()
      If doc IsNot Nothing Then
        Dim action = New SublayerFilterUndoAction(Me)
        doc.UndoUtil.RecordEvent("Sublayer filters", action)
      End If

      SublayerFiltering = True
      ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' The text boxes apply their edits only when Enter is pressed; every other key is ignored by
    ''' the handlers below.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      Menu_AppendTextItem(Menu_AppendItem(menu, "Layer Filter").DropDown, LayerFilter, AddressOf LayerFilterMenuKeyDown, Nothing, True, -1, True)
      Menu_AppendTextItem(Menu_AppendItem(menu, "Name Filter").DropDown, NameFilter, AddressOf NameFilterMenuKeyDown, Nothing, True, -1, True)

      Menu_AppendItem(menu, "Points", AddressOf PointTypeFilterClicked, True, (TypeFilter And ObjectType.Point) = ObjectType.Point)
      Menu_AppendItem(menu, "Curves", AddressOf CurveTypeFilterClicked, True, (TypeFilter And ObjectType.Curve) = ObjectType.Curve)
      Menu_AppendItem(menu, "Breps", AddressOf BrepTypeFilterClicked, True, (TypeFilter And ObjectType.Brep) = ObjectType.Brep)
      Menu_AppendItem(menu, "Meshes", AddressOf MeshTypeFilterClicked, True, (TypeFilter And ObjectType.Mesh) = ObjectType.Mesh)

      Menu_AppendSeparator(menu)

      Menu_AppendItem(menu, "Include Locked Objects", AddressOf LockedFilterClicked, True, IncludeLocked)
      Menu_AppendItem(menu, "Include Hidden Objects", AddressOf HiddenFilterClicked, True, IncludeHidden)

      Menu_AppendSeparator(menu)

      Menu_AppendItem(menu, "Group by Layer", AddressOf GroupLayerClicked, True, GroupByLayer)
      Menu_AppendItem(menu, "Group by Type", AddressOf GroupTypeClicked, True, GroupByType)
    End Sub

    ''' <summary>
    ''' The undo record is taken before the toggle, so it captures the prior value; the same order
    ''' is used by the other filter handlers.
    ''' </summary>
    Private Sub LockedFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Locked Filter Toggle")
      IncludeLocked = Not IncludeLocked

      m_expired = True
      ExpireSolution(True)
    End Sub
    Private Sub HiddenFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Hidden Filter Toggle")
      IncludeHidden = Not IncludeHidden

      m_expired = True
      ExpireSolution(True)
    End Sub
    Private Sub LayerFilterMenuKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          RecordUndoEvent("Layer Filter")
          LayerFilter = sender.Text

          m_expired = True
          ExpireSolution(True)
      End Select
    End Sub
    Private Sub NameFilterMenuKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          RecordUndoEvent("Name Filter")
          NameFilter = sender.Text

          m_expired = True
          ExpireSolution(True)
      End Select
    End Sub

    Private Sub PointTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(ObjectType.Point)
    End Sub
    Private Sub CurveTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(ObjectType.Curve)
    End Sub
    Private Sub BrepTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(ObjectType.Brep)
    End Sub
    Private Sub MeshTypeFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      ToggleTypeFilter(ObjectType.Mesh)
    End Sub
    Private Sub GroupLayerClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Group By Layer")
      GroupByLayer = Not GroupByLayer

      ExpireSolution(True)
    End Sub
    Private Sub GroupTypeClicked(ByVal sender As Object, ByVal e As EventArgs)
      RecordUndoEvent("Group By Type")
      GroupByType = Not GroupByType

      ExpireSolution(True)
    End Sub
    ''' <summary>
    ''' Toggling Brep also adds or removes Surface and Extrusion through the TypeFilter setter. A
    ''' flag counts as on only when all of its bits are set.
    ''' </summary>
    Public Sub ToggleTypeFilter(ByVal filter As ObjectType)
      RecordUndoEvent("Type Filter")

      If (TypeFilter And filter) = filter Then
        TypeFilter = TypeFilter And (Not filter)
      Else
        TypeFilter = TypeFilter Or filter
      End If
      m_expired = True
      ExpireSolution(True)
    End Sub

#End Region

#Region "IGH_Preview"

    ''' <summary>
    ''' Union of the bounding boxes of the collected geometry, reset to Empty at the start of each
    ''' collection.
    ''' </summary>
    Dim m_clip As BoundingBox
    Public ReadOnly Property ClippingBox() As BoundingBox Implements IGH_PreviewObject.ClippingBox
      Get
        Return m_clip
      End Get
    End Property
    Public Sub DrawViewportMeshes(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportMeshes
      Preview_DrawMeshes(args)
    End Sub
    Public Sub DrawViewportWires(ByVal args As IGH_PreviewArgs) Implements IGH_PreviewObject.DrawViewportWires
      Preview_DrawWires(args)
    End Sub

    Private m_hidden As Boolean = False
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(ByVal value As Boolean)
        m_hidden = value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

#End Region

#Region "Pipeline Support"

    ' True by default.
    Private Property SublayerFiltering As Boolean = True

    ''' <summary>
    ''' Convert.ToInt32 throws OverflowException for an unsigned value above Int32.MaxValue, so the
    ''' stored flags must stay below that.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetString("LayerFilter", LayerFilter)
      writer.SetString("NameFilter", NameFilter)
      writer.SetInt32("TypeFilter", Convert.ToInt32(CUInt(TypeFilter)))
      writer.SetBoolean("IncludeLocked", IncludeLocked)
      writer.SetBoolean("IncludeHidden", IncludeHidden)
      writer.SetBoolean("GroupByLayer", GroupByLayer)
      writer.SetBoolean("GroupByType", GroupByType)
      writer.SetBoolean("SublayerFiltering", SublayerFiltering)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Files without this key load in legacy name-only mode, which triggers the runtime warning
      ' and the menu item to upgrade.
      SublayerFiltering = False
      If reader.ItemExists("SublayerFiltering") Then SublayerFiltering = reader.GetBoolean("SublayerFiltering")

      ' Defaults are reset first, so keys absent from the file do not keep values from before the
      ' read.
      LayerFilter = "*"
      NameFilter = "*"
      TypeFilter = ObjectType.Point Or ObjectType.Curve Or ObjectType.Surface Or ObjectType.Brep Or ObjectType.Mesh Or ObjectType.Extrusion
      IncludeLocked = True
      IncludeHidden = True
      GroupByLayer = False
      GroupByType = False

      ' These calls write straight into the fields, bypassing the property setters.
      reader.TryGetString("LayerFilter", m_layerFilter)
      reader.TryGetString("NameFilter", m_nameFilter)
      reader.TryGetBoolean("IncludeLocked", m_includeLocked)
      reader.TryGetBoolean("IncludeHidden", m_includeHidden)
      reader.TryGetBoolean("GroupByLayer", m_groupLayer)
      reader.TryGetBoolean("GroupByType", m_groupType)

      ' Falls back to all six types; the value read is passed through the TypeFilter setter, which
      ' reapplies the Brep coupling. Convert.ToUInt32 throws on a negative stored value.
      Dim raw_type_filter As Int32 = Convert.ToInt32(CUInt(ObjectType.Point Or ObjectType.Curve Or ObjectType.Surface Or ObjectType.Brep Or ObjectType.Mesh Or ObjectType.Extrusion))
      If reader.TryGetInt32("TypeFilter", raw_type_filter) Then
        Dim uint_type_filter As UInt32 = Convert.ToUInt32(raw_type_filter)
        TypeFilter = CType(uint_type_filter, ObjectType)
      End If

      Return MyBase.Read(reader)
    End Function

    ''' <summary>
    ''' Holds one boolean that each Undo or Redo swaps with the pipeline's current mode. Stored
    ''' False: undo sets the pipeline to False and stores True, then redo sets True and stores
    ''' False.
    ''' </summary>
    Private Class SublayerFilterUndoAction : Inherits GH_ObjectUndoAction

      Public Sub New(pipeline As GH_GeometryPipeline)
        MyBase.New(pipeline.InstanceGuid)
        Me._state = pipeline.SublayerFiltering
      End Sub

      Dim _state As Boolean

      Protected Overrides Sub Object_Undo(doc As GH_Document, obj As IGH_DocumentObject)
        Dim instance = TryCast(obj, GH_GeometryPipeline)
        If instance Is Nothing Then Return

        instance.SublayerFiltering = Me._state
        Me._state = Not Me._state
        instance.ExpireSolution(False)
      End Sub
      ''' <summary>
      ''' Redo can reuse Undo because each call applies the stored value and flips it, alternating
      ''' between the two modes.
      ''' </summary>
      Protected Overrides Sub Object_Redo(doc As GH_Document, obj As IGH_DocumentObject)
        Me.Object_Undo(doc, obj)
      End Sub

    End Class

#End Region

  End Class
End Namespace
