Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry
Imports Rhino.FileIO

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' GH_GeometryPipeline represents a selection of Rhino Objects with a set of standard properties.
  ''' It operates completely from &quot;recipe&quot;. The list of objects can change even after solution.
  ''' </summary>
  Public Class GH_GeometryPipeline
    Inherits GH_Param(Of IGH_GeometricGoo)
    Implements IGH_PreviewObject

#Region "Private constants"

    Private Const TotalFilter = ObjectType.Point Or ObjectType.Curve Or ObjectType.Surface Or _
                                ObjectType.Brep Or ObjectType.Mesh Or ObjectType.Extrusion
    Private Const BlankFilter = ObjectType.None

#End Region

#Region "Private fields"

    Private m_layerFilter As String = "*" ' Wildcard
    Private m_nameFilter As String = "*" ' Wildcard
    ''' <summary>
    ''' The constructor leaves this at None. Read replaces it with all six types before applying the
    ''' stored value.
    ''' </summary>
    Private m_typeFilter As ObjectType = ObjectType.None ' Object must have at least some part that covers filter, otherwise rejected
    Private m_includeLocked As Boolean = True ' Locked geometry is included in pipeline
    Private m_includeHidden As Boolean = True ' Hidden geometry is included in pipeline
    Private m_groupLayer As Boolean = False ' Group objects per layer
    Private m_groupType As Boolean = False ' Group objects per type (point, curve, etc)

    Private m_expired As Boolean = True
    Private m_idCache As New HashSet(Of Guid)()
    Private m_clip As BoundingBox
    Private m_hidden As Boolean = False

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the GH_GeometryPipeline class.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Geometry Pipeline", "Pipeline", "Defines a geometry pipeline from Rhino to Grasshopper", "Params", "Geometry"))
      Me.SublayerFiltering = True
      [Optional] = True
    End Sub

#End Region

#Region "Component/Param members"

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_GeometryPipelineAttributes(Me)
    End Sub
    Protected Overrides ReadOnly Property Icon() As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Param_GeometryPipeline_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return MyBase.Exposure Or GH_Exposure.septenary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        ' Saved files identify this parameter by this Guid. Changing it breaks loading of existing
        ' definitions.
        Return New Guid("{B341E2E5-C4B3-49a3-B3A4-B4E6E2054516}")
      End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets a layer filter for this Geometry Pipeline.
    ''' Filter is a specially formatted string that should not be modified.
    ''' </summary>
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
    ''' Gets or sets a name filter for this Geometry Pipeline.
    ''' Filter is a specially formatted string that should not be modified.
    ''' </summary>
    Public Property NameFilter() As String
      Get
        Return m_nameFilter
      End Get
      Set(ByVal value As String)
        If value Is Nothing Then value = String.Empty
        m_nameFilter = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the type filter for this Geometry Pipeline. 
    ''' Surfaces and extrusions are automatically added to the filter
    ''' whenever Breps are included.
    ''' </summary>
    Public Property TypeFilter() As ObjectType
      Get
        Return m_typeFilter
      End Get
      Set(ByVal value As ObjectType)
        ' Clear any uneven bits in value
        m_typeFilter = value And TotalFilter
        '### IMPORTANT ###
        ' If Brep is set, automatically add Surface
        If (m_typeFilter And ObjectType.Brep) = ObjectType.Brep Then
          m_typeFilter = m_typeFilter Or ObjectType.Surface
        Else
          ' Surface and Extrusion are never kept without Brep. Point Or Surface becomes Point, and
          ' Brep alone becomes Brep Or Surface Or Extrusion.
          m_typeFilter = m_typeFilter And (Not ObjectType.Surface)
        End If
        ' If Brep is set, automatically add Extrusion
        If (m_typeFilter And ObjectType.Brep) = ObjectType.Brep Then
          m_typeFilter = m_typeFilter Or ObjectType.Extrusion
        Else
          m_typeFilter = m_typeFilter And (Not ObjectType.Extrusion)
        End If
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a flag which allows inclusion of locked objects in the pipeline.
    ''' </summary>
    Public Property IncludeLocked() As Boolean
      Get
        Return m_includeLocked
      End Get
      Set(ByVal value As Boolean)
        m_includeLocked = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a flag which allows inclusion of Rhinos hidden objects in the pipeline.
    ''' </summary>
    Public Property IncludeHidden() As Boolean
      Get
        Return m_includeHidden
      End Get
      Set(ByVal value As Boolean)
        m_includeHidden = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a flag which allows layer grouping of pipeline objects.
    ''' </summary>
    Public Property GroupByLayer() As Boolean
      Get
        Return m_groupLayer
      End Get
      Set(ByVal value As Boolean)
        m_groupLayer = value
      End Set
    End Property
    ''' <summary>
    ''' Gets or sets a flag which allows grouping by geometry type.
    ''' </summary>
    Public Property GroupByType() As Boolean
      Get
        Return m_groupType
      End Get
      Set(ByVal value As Boolean)
        m_groupType = value
      End Set
    End Property

#End Region

#Region "Pipeline & GH_Param Implementation"

    Private Shared Function PassFilter(settings As ObjectEnumeratorSettings, obj As RhinoObject) As Boolean

      ' Ignore deleted objects.
      If Not settings.DeletedObjects AndAlso obj.IsDeleted Then
        Return False
      End If

      ' Ignore active objects.
      If Not settings.ActiveObjects AndAlso Not obj.IsReference Then
        Return False
      End If

      ' Ignore reference objects.
      If Not settings.ReferenceObjects AndAlso obj.IsReference Then
        Return False
      End If

      ' Ignore instance definition objects.
      If Not settings.IdefObjects AndAlso obj.IsInstanceDefinitionGeometry Then
        Return False
      End If

      ' Check class type filter.
      If settings.ClassTypeFilter IsNot Nothing Then
        If Not settings.ClassTypeFilter.IsAssignableFrom(obj.GetType()) Then
          Return False
        End If
      End If

      ' Check object type filter.  And then check 
      ' to make sure the object is the correct type.
      Dim myObjectType = obj.ObjectType
      ' Passes on any overlapping bit. IsRelevantObject later requires the whole type to fit.
      If (settings.ObjectTypeFilter And myObjectType) = ObjectType.None Then
        Return False
      End If

      ' Ignore any lights, grips, or phantoms
      If Not settings.IncludeLights AndAlso myObjectType = ObjectType.Light Then
        Return False
      End If
      If Not settings.IncludeGrips AndAlso myObjectType = ObjectType.Grip Then
        Return False
      End If
      If Not settings.IncludePhantoms AndAlso myObjectType = ObjectType.Phantom Then
        Return False
      End If

      ' Check to see if the object is hidden.
      If Not settings.HiddenObjects AndAlso obj.IsHidden Then
        Return False
      End If

      ' Check to see if the object is locked.
      If Not settings.LockedObjects AndAlso obj.IsLocked Then
        Return False
      End If

      ' Check to see if the object is normal.
      If Not settings.NormalObjects AndAlso obj.IsNormal Then
        Return False
      End If

      ' Object attributes are used a lot below.
      Dim objectAttributes = obj.Attributes

      ' Check to see if the object's active space matches 
      ' the filter.  If the filter is "None", then there
      ' is no filtering on active space.
      If (settings.SpaceFilter <> ActiveSpace.None) _
                    AndAlso (objectAttributes.Space <> settings.SpaceFilter) Then
        Return False
      End If

      ' Check to make sure that the object's viewport and layer
      ' both pass the filter.  If either of them fail, then the
      ' object does not pass the filter.
      If settings.ViewportFilter Is Nothing Then

        ' With no viewport filter, any object outside model space is rejected, whatever
        ' SpaceFilter says.
        If objectAttributes.Space <> ActiveSpace.ModelSpace Then
          ' Only model space objects appear in all viewports.
          Return False
        End If

      Else

        If objectAttributes.ViewportId <> settings.ViewportFilter.Id Then
          Return False
        End If

      End If

      Dim layerIndex = objectAttributes.LayerIndex
      If settings.LayerIndexFilter >= 0 AndAlso obj.Attributes.LayerIndex <> settings.LayerIndexFilter Then
        Return False
      End If

      ' Hide objects on hidden Rhino layer
      If settings.VisibleFilter AndAlso obj.Visible = False Then
        Return False
      End If


      ' Layer state is read only when locked or hidden objects are excluded. With both included,
      ' the layer lookup is skipped.
      If Not settings.HiddenObjects OrElse Not settings.LockedObjects Then
        ' We've already checked the object's locked and hidden
        ' attributes.  Now check its layer's
        ' locked and hidden attributes.
        Dim layer = obj.Document.Layers(layerIndex)

        If Not settings.HiddenObjects AndAlso Not layer.IsVisible Then
          Return False
        End If

        If Not settings.LockedObjects AndAlso layer.IsLocked Then
          Return False
        End If

      End If

      ' Check to see if the object's selection state passes the filter.
      If settings.SelectedObjectsFilter AndAlso obj.IsSelected(False) <> 2 Then
        Return False
      End If

      ' Check subobject select state.
      If settings.SubObjectSelected AndAlso obj.IsSelected(False) <> 3 Then
        Return False
      End If

      ' Check to see if the object's name matches the filter.
      Dim objectNameFilter = settings.NameFilter
      If objectNameFilter <> "*" AndAlso Not Grasshopper.Utility.LikeOperator(obj.Name, objectNameFilter) Then
        Return False
      End If

      Return True
    End Function

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Geometry"
      End Get
    End Property
    Protected Overrides Function InstantiateT() As IGH_GeometricGoo
      Return New GH_GeometricGooWrapper
    End Function

    ''' <summary>
    ''' Set before the base call so the handlers stop testing objects until
    ''' CollectVolatileData_Custom has run again.
    ''' </summary>
    Public Overrides Sub ExpireSolution(ByVal recompute As Boolean)
      m_expired = True
      MyBase.ExpireSolution(recompute)
    End Sub

    Protected Overrides Sub CollectVolatileData_Custom()
      If Not SublayerFiltering Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "This pipeline uses legacy layer filters. Enable the new behaviour via the menu.")
      End If

      ' This 'Pipeline' operates off the active Rhino document.
      ' It is not saved in the Grasshopper document, so the data
      ' has to be collected every time the method runs.
      m_clip = BoundingBox.Empty
      m_idCache.Clear()

      ' An empty type filter yields no data but counts as up to date, so the handlers go on
      ' testing events.
      If m_typeFilter = ObjectType.None Then
        m_expired = False
        Exit Sub
      End If

      Dim activeDoc = Instances.ActiveRhinoDoc
      ' Returning here leaves m_expired True, so the object and layer handlers stay idle until a
      ' run completes with a document.
      If activeDoc Is Nothing Then
        Return
      End If


      ' Initialize the settings for the object enumerator.  We
      ' will over specify them just to be sure that nothing 
      ' unacceptable will pass.
      Dim settings As New ObjectEnumeratorSettings() With {.SpaceFilter = ActiveSpace.ModelSpace, _
                                                           .ActiveObjects = True, _
                                                           .LockedObjects = IncludeLocked, _
                                                           .HiddenObjects = IncludeHidden, _
                                                           .IncludeGrips = False, _
                                                           .IncludeLights = False, _
                                                           .IncludePhantoms = False, _
                                                           .ObjectTypeFilter = TypeFilter}

      ' Lazy. PassFilter runs for each manifest item as the loop below enumerates it.
      Dim candidateObjects = OfType(Of RhinoObject)(activeDoc.Manifest).Where(Function(x) PassFilter(settings, x))
      ' Collect all relevant geometry
      Dim geom As New List(Of IGH_GeometricGoo)
      Dim att As New List(Of ObjectAttributes)
      ' The keys stay sorted by layer index, which fixes the branch order below.
      Dim layerList As New SortedList(Of Integer, Integer) ' {layer index, count}

      For Each obj As Rhino.DocObjects.RhinoObject In candidateObjects
        ' Determine whether object passes filter
        If IsRelevantObject(obj) Then
          Dim g = GH_Convert.ToGeometricGoo(obj.Id)
          If g Is Nothing Then Continue For
          geom.Add(g)
          att.Add(obj.Attributes)
          m_idCache.Add(obj.Id)
          ' m_clip stays BoundingBox.Empty when nothing is collected, and ClippingBox returns it
          ' as is.
          m_clip.Union(g.Boundingbox)
          ' Create group lists
          If (GroupByLayer) Then
            If layerList.ContainsKey(obj.Attributes.LayerIndex) Then
              layerList(obj.Attributes.LayerIndex) += 1
            Else
              layerList.Add(obj.Attributes.LayerIndex, 1)
            End If
          End If
        End If
      Next

      ' Convert geometry lists to data tree
      Dim ghs As New Data.GH_Structure(Of IGH_GeometricGoo)()


      For i As Integer = 0 To geom.Count - 1
        Dim p As GH_Path = New GH_Path(0)

        If GroupByLayer Then
          ' IndexOfKey gives the rank of the layer among the layers that supplied objects, not the
          ' layer index itself. Objects on layers 7 and 2 go to {0;0} for layer 2 and {0;1} for
          ' layer 7. A later object on layer 5 moves layer 7 to {0;2}.
          Dim idx As Integer = layerList.IndexOfKey(att(i).LayerIndex)
          p = p.AppendElement(idx)
        End If

        ' The type is the last path element: 0 point, 1 curve, 2 surface, Brep or extrusion, 3
        ' mesh, 4 anything else. A mesh on the second of two layers lands in {0;1;3}.
        If (GroupByType) Then
          ' Rhino 5 Compatibility Code
          ' Manually switch on geometry type
          Select Case GetTypeId(geom(i).GetType())
            Case GH_TypeLib.id_gh_point
              p = p.AppendElement(0)
            Case GH_TypeLib.id_gh_curve
              p = p.AppendElement(1)
            Case GH_TypeLib.id_gh_surface, GH_TypeLib.id_gh_brep, GH_TypeLib.id_gh_extrusion
              p = p.AppendElement(2)
            Case GH_TypeLib.id_gh_mesh
              p = p.AppendElement(3)
            Case Else
              p = p.AppendElement(4)
          End Select
        End If

        ghs.Append(geom(i), p)
      Next

      m_expired = False

      ' The previous output is replaced as a whole, never merged with.
      m_data.Clear()
      m_data.MergeStructure(ghs)

    End Sub


    ''' <summary>
    ''' Returns True for any id collected in the last run, even if that object no longer matches, so
    ''' the handlers expire the pipeline when such an object is deleted or edited out of the
    ''' filters. Every other object must pass the type, name and layer filters.
    ''' </summary>
    Private Function IsRelevantObject(ByVal obj As RhinoObject) As Boolean

      ' Check if the id has already been added.
      ' ** THIS IS VERY IMPORTANT **
      ' A pipeline will let sub layers through.
      ' If we don't do this check, the pipeline will
      ' add the same object many times, once for
      ' every parent layer of the object's layer.
      If m_idCache.Contains(obj.Id) Then Return True ' Geometry has already been added
      ' All bits of the object's type must lie inside the filter; an overlap is not enough. A Brep
      ' object passes Brep Or Surface Or Extrusion but fails Curve.
      If (obj.ObjectType And TypeFilter) <> obj.ObjectType Then Return False ' Wrong type
      If Not (obj.Attributes.Name Like NameFilter) Then Return False ' Wrong name
      Dim doc As RhinoDoc = obj.Document
      If doc Is Nothing Then Return False

      ' Check layers
      If Not LayerPassesFilter(doc.Layers(obj.Attributes.LayerIndex)) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' The layer filter is matched against the full layer path when sublayer filtering is on, and
    ''' against the layer name alone otherwise.
    ''' </summary>
    Private Function LayerPassesFilter(ByVal layer As Layer) As Boolean
      Return If(SublayerFiltering, layer.FullPath, layer.Name) Like LayerFilter
    End Function

    ''' <summary>
    ''' Indicates whether this Geometry pipeline parameter is locked in 'parent context'.
    ''' Getting is defined by Grasshopper.
    ''' Setting induces parent context.
    ''' </summary>
    Public Overrides Property Locked() As Boolean
      Get
        Return MyBase.Locked
      End Get
      Set(ByVal value As Boolean)
        If MyBase.Locked <> value Then
          ' A locked pipeline detaches from Rhino events and ignores document changes until it is
          ' unlocked.
          If value Then
            RemoveHandlers()
          Else
            AddHandlers()
          End If
          MyBase.Locked = value

        End If
      End Set
    End Property

#Region "Document Event Handlers"

    Public Overrides Sub AddedToDocument(ByVal document As GH_Document)

      If Me.Locked Then
        RemoveHandlers()
      Else
        AddHandlers()
      End If

    End Sub

    Public Overrides Sub RemovedFromDocument(ByVal document As GH_Document)
      RemoveHandlers()
      MyBase.RemovedFromDocument(document)
    End Sub

    Public Overrides Sub DocumentContextChanged(ByVal document As GH_Document, ByVal context As GH_DocumentContext)

      Select Case context

        Case GH_DocumentContext.Close,
             GH_DocumentContext.Unloaded,
             GH_DocumentContext.Lock
          RemoveHandlers()

        Case GH_DocumentContext.Open,
             GH_DocumentContext.Loaded,
             GH_DocumentContext.Unlock
          If Me.Locked Then
            RemoveHandlers()
          Else
            AddHandlers()
          End If

      End Select
    End Sub

    Private Sub AddHandlers()
      ' Removing first keeps each handler attached once. The events are Shared, so a second
      ' AddHandler would make each handler run twice per event.
      RemoveHandlers()

      AddHandler RhinoDoc.CloseDocument, AddressOf OnCloseDocument

      AddHandler Command.UndoRedo, AddressOf OnUndoRedo

      AddHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      AddHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      AddHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted

      AddHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnObjectAttributesChanged
      AddHandler RhinoDoc.LayerTableEvent, AddressOf OnLayerChanged
    End Sub
    ''' <summary>
    ''' The Shared events hold references to this instance. Handlers must be removed when it leaves
    ''' the document, or it stays reachable and keeps reacting to Rhino.
    ''' </summary>
    Private Sub RemoveHandlers()

      RemoveHandler RhinoDoc.CloseDocument, AddressOf OnCloseDocument

      RemoveHandler Command.UndoRedo, AddressOf OnUndoRedo

      RemoveHandler RhinoDoc.AddRhinoObject, AddressOf OnObjectAdded
      RemoveHandler RhinoDoc.DeleteRhinoObject, AddressOf OnObjectDeleted
      RemoveHandler RhinoDoc.UndeleteRhinoObject, AddressOf OnObjectUndeleted

      RemoveHandler RhinoDoc.ModifyObjectAttributes, AddressOf OnObjectAttributesChanged
      RemoveHandler RhinoDoc.LayerTableEvent, AddressOf OnLayerChanged
    End Sub

    Private Function IsRelevantDocument(ByVal document As RhinoDoc, Optional ByVal closing As Boolean = False) As Boolean
      Dim doc As GH_Document = OnPingDocument()
      If doc Is Nothing Then Return False

      Dim rdoc = doc.RhinoDocument
      If rdoc Is Nothing Then Return False

      ' The closing flag waives the IsAvailable check, so a close notice for the linked document
      ' still expires the data.
      Return (rdoc.Equals(document) AndAlso (closing OrElse document.IsAvailable))
    End Function

    Private Sub OnCloseDocument(sender As Object, e As DocumentEventArgs)
      If IsRelevantDocument(e.Document, True) Then
        ExpireSolution(False)
        OnDisplayExpired(False)
      End If
    End Sub

    Private Sub OnUndoRedo(sender As Object, e As UndoRedoEventArgs)
      ' Object events only set m_expired. The solution is expired here, once the undo record of a
      ' Rhino command is about to close or an undo or redo has ended, so a command that touches
      ' many objects causes one recompute. Nothing is expired while the Grasshopper document is in its Process step.
      If m_expired AndAlso IsRelevantDocument(RhinoDoc.FromRuntimeSerialNumber(e.DocumentSerialNumber)) AndAlso (e.IsBeforeEndRecording OrElse e.IsEndUndo OrElse e.IsEndRedo) Then
        Dim doc As GH_Document = OnPingDocument()
        If (doc IsNot Nothing) AndAlso (doc.SolutionState <> GH_ProcessStep.Process) Then ExpireSolution(True)
      End If
    End Sub

    Private Sub OnObjectAttributesChanged(sender As Object, e As RhinoModifyObjectAttributesEventArgs)
      If m_expired Then Exit Sub
      If IsRelevantDocument(e.Document) Then

        ' Check if a relevant object was modified.
        Dim obj = e.Document.Objects.Find(e.NewAttributes.ObjectId)
        If obj IsNot Nothing Then
          If IsRelevantObject(obj) Then m_expired = True
        End If
      End If
    End Sub

    Private Sub OnObjectAdded(sender As Object, e As RhinoObjectEventArgs)
      If m_expired Then Exit Sub
      If IsRelevantDocument(e.TheObject.Document) Then

        ' Check if a relevant object was added.
        If IsRelevantObject(e.TheObject) Then m_expired = True
      End If
    End Sub
    Private Sub OnObjectDeleted(sender As Object, e As RhinoObjectEventArgs)
      If m_expired Then Exit Sub
      If IsRelevantDocument(e.TheObject.Document) Then

        ' Check if a relevant object was deleted.
        If IsRelevantObject(e.TheObject) Then m_expired = True
      End If
    End Sub
    Private Sub OnObjectUndeleted(sender As Object, e As RhinoObjectEventArgs)
      If m_expired Then Exit Sub
      If IsRelevantDocument(e.TheObject.Document) Then
        ' Check if a relevant object was undeleted.
        If IsRelevantObject(e.TheObject) Then m_expired = True
      End If
    End Sub

    Private Sub OnLayerChanged(sender As Object, e As LayerTableEventArgs)
      If m_expired Then
        Return
      End If


      If Not IsRelevantDocument(e.Document) Then
        Return
      End If
      If (e.EventType <> Rhino.DocObjects.Tables.LayerTableEventType.Modified) Then
        Return
      End If

      ' Layer lock and visibility affect output only when locked or hidden objects are excluded.
      ' These changes expire the solution at once rather than through m_expired.
      If Not IncludeLocked AndAlso (e.OldState.IsLocked <> e.NewState.IsLocked) Then
        ExpireSolution(True)
        Return
      End If
      If Not IncludeHidden AndAlso (e.OldState.IsVisible <> e.NewState.IsVisible) Then
        ExpireSolution(True)
        Return
      End If

      ' Only a rename that moves the layer name into or out of the pattern expires the solution.
      ' The test is the same layer filter test as in IsRelevantObject.
      Dim filterOld As Boolean = LayerPassesFilter(e.OldState)
      Dim filterNew As Boolean = LayerPassesFilter(e.NewState)
      If filterOld Xor filterNew Then ' Xor - only one of the conditions can be met.
        ExpireSolution(True)
        Return
      End If
    End Sub
#End Region

#End Region

#Region "IGH_PreviewObject Members"

    Public Overrides Sub RegisterRemoteIDs(ByVal table As GH_GuidTable)
      'Alternative registration code, although this is expensive
      For Each g As IGH_GeometricGoo In m_data
        ' Only referenced goo is registered, mapping each Rhino object id to this parameter.
        If (g IsNot Nothing) AndAlso g.IsReferencedGeometry Then table.Add(g.ReferenceID, Me)
      Next
    End Sub
    Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean

      If Not Me.SublayerFiltering Then
        Dim item = Menu_AppendItem(menu, "New layer filters", AddressOf NewLayerFilterClick)
        item.Image = My.Resources.Res_SignalIcons.Warning_24x24
        item.ImageScaling = ToolStripItemImageScaling.None
        item.ToolTipText = "Enable full path layer filters, which allows for sub-layer specification."
      End If

      Return MyBase.AppendMenuItems(menu)
    End Function

    Private Sub NewLayerFilterClick(sender As Object, e As EventArgs)
      If Me.SublayerFiltering Then Return
      Dim doc = OnPingDocument()
      If doc IsNot Nothing Then
        ' Recorded before the flag changes, so the action captures the legacy False state.
        Dim undoAction = New SublayerFilterUndoAction(Me)
        doc.UndoUtil.RecordEvent("Sublayer filters", undoAction)
      End If

      Me.SublayerFiltering = True
      ExpireSolution(True)
    End Sub
    Public Overrides Sub AppendAdditionalMenuItems(menu As ToolStripDropDown)
      Menu_AppendTextItem(Menu_AppendItem(menu, "Layer Filter").DropDown, Me.LayerFilter, AddressOf LayerFilterMenuKeyDown, Nothing, True, -1, True)
      Menu_AppendTextItem(Menu_AppendItem(menu, "Name Filter").DropDown, Me.NameFilter, AddressOf NameFilterMenuKeyDown, Nothing, True, -1, True)

      Menu_AppendItem(menu, "Points", AddressOf PointTypeFilterClicked, True, (Me.TypeFilter And ObjectType.Point) = ObjectType.Point)
      Menu_AppendItem(menu, "Curves", AddressOf CurveTypeFilterClicked, True, (Me.TypeFilter And ObjectType.Curve) = ObjectType.Curve)
      Menu_AppendItem(menu, "Breps", AddressOf BrepTypeFilterClicked, True, (Me.TypeFilter And ObjectType.Brep) = ObjectType.Brep)
      Menu_AppendItem(menu, "Meshes", AddressOf MeshTypeFilterClicked, True, (Me.TypeFilter And ObjectType.Mesh) = ObjectType.Mesh)

      Menu_AppendSeparator(menu)

      Menu_AppendItem(menu, "Include Locked Objects", AddressOf LockedFilterClicked, True, Me.IncludeLocked)
      Menu_AppendItem(menu, "Include Hidden Objects", AddressOf HiddenFilterClicked, True, Me.IncludeHidden)

      Menu_AppendSeparator(menu)

      Menu_AppendItem(menu, "Group by Layer", AddressOf GroupLayerClicked, True, Me.GroupByLayer)
      Menu_AppendItem(menu, "Group by Type", AddressOf GroupTypeClicked, True, Me.GroupByType)
    End Sub
    Private Sub LockedFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.RecordUndoEvent("Locked Filter Toggle")
      Me.IncludeLocked = Not Me.IncludeLocked
      Me.m_expired = True
      Me.ExpireSolution(True)
    End Sub
    Private Sub HiddenFilterClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.RecordUndoEvent("Hidden Filter Toggle")
      Me.IncludeHidden = Not Me.IncludeHidden
      Me.m_expired = True
      Me.ExpireSolution(True)
    End Sub
    Private Sub LayerFilterMenuKeyDown(sender As GUI.GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Me.RecordUndoEvent("Layer Filter")
          Me.LayerFilter = sender.Text
          Me.m_expired = True
          Me.ExpireSolution(True)
      End Select
    End Sub
    Private Sub NameFilterMenuKeyDown(sender As GUI.GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Me.RecordUndoEvent("Name Filter")
          Me.NameFilter = sender.Text
          Me.m_expired = True
          Me.ExpireSolution(True)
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
    ''' Toggling Surface or Extrusion on its own is undone by the TypeFilter setter. Toggling Brep
    ''' also switches both of them.
    ''' </summary>
    Public Sub ToggleTypeFilter(ByVal filter As ObjectType)
      Me.RecordUndoEvent("Type Filter")
      If (Me.TypeFilter And filter) = filter Then
        Me.TypeFilter = Me.TypeFilter And (Not filter)
      Else
        Me.TypeFilter = Me.TypeFilter Or filter
      End If
      Me.m_expired = True
      Me.ExpireSolution(True)
    End Sub
    Public ReadOnly Property ClippingBox() As Rhino.Geometry.BoundingBox Implements IGH_PreviewObject.ClippingBox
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
    Public Property Hidden() As Boolean Implements IGH_PreviewObject.Hidden
      Get
        Return m_hidden
      End Get
      Set(Value As Boolean)
        m_hidden = Value
      End Set
    End Property
    Public ReadOnly Property IsPreviewCapable() As Boolean Implements IGH_PreviewObject.IsPreviewCapable
      Get
        Return True
      End Get
    End Property

#End Region

#Region "IO"

    Private Property SublayerFiltering As Boolean

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      If Not MyBase.Write(writer) Then Return False

      writer.SetString("LayerFilter", LayerFilter)
      writer.SetString("NameFilter", NameFilter)
      writer.SetInt32("TypeFilter", Convert.ToInt32(TypeFilter))
      writer.SetBoolean("IncludeLocked", IncludeLocked)
      writer.SetBoolean("IncludeHidden", IncludeHidden)
      writer.SetBoolean("GroupByLayer", GroupByLayer)
      writer.SetBoolean("GroupByType", GroupByType)

      writer.SetBoolean("SublayerFiltering", SublayerFiltering)

      Return True
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      If Not MyBase.Read(reader) Then Return False

      ' Files written without this key load in legacy name-only mode. New instances start with
      ' sublayer filtering on.
      SublayerFiltering = False
      If reader.ItemExists("SublayerFiltering") Then
        SublayerFiltering = reader.GetBoolean("SublayerFiltering")
      End If

      ' GH Inconsistency: All params are supposed to have Optional == False.
      ' Optional pipelines if required. You can't have false pipelines. ;-)
      [Optional] = True

      ' Set reasonable defaults
      LayerFilter = "*"
      NameFilter = "*"
      TypeFilter = ObjectType.Point Or ObjectType.Curve Or ObjectType.Surface Or ObjectType.Brep Or ObjectType.Mesh Or ObjectType.Extrusion
      IncludeLocked = True
      IncludeHidden = True
      GroupByLayer = False
      GroupByType = False

      ' The TryGet calls write into the fields directly, bypassing the setters. Missing keys keep
      ' the defaults set above.
      reader.TryGetString("LayerFilter", m_layerFilter)
      reader.TryGetString("NameFilter", m_nameFilter)
      reader.TryGetBoolean("IncludeLocked", m_includeLocked)
      reader.TryGetBoolean("IncludeHidden", m_includeHidden)
      reader.TryGetBoolean("GroupByLayer", m_groupLayer)
      reader.TryGetBoolean("GroupByType", m_groupType)

      Dim tf As Integer = Convert.ToInt32(TotalFilter)
      If reader.TryGetInt32("TypeFilter", tf) Then
        ' A negative stored value makes Convert.ToUInt32 throw OverflowException. The setter then
        ' masks the result to the six supported types. A missing key leaves the filter set above.
        Dim tfu As UInteger = Convert.ToUInt32(tf)
        TypeFilter = CType(tfu, ObjectType)
      End If

      Return True
    End Function
#End Region

#Region "Documents"
    Private Class SublayerFilterUndoAction
      Inherits Undo.GH_ObjectUndoAction

      Public Sub New(pipeline As GH_GeometryPipeline)
        MyBase.New(pipeline.InstanceGuid)
        ' Captures the state before the change, so it must be created before SublayerFiltering is
        ' switched.
        Me._state = pipeline.SublayerFiltering
      End Sub
      Dim _state As Boolean

      Protected Overrides Sub Object_Undo(doc As GH_Document, obj As IGH_DocumentObject)
        Dim pipeline As GH_GeometryPipeline = TryCast(obj, GH_GeometryPipeline)
        If pipeline IsNot Nothing Then
          pipeline.SublayerFiltering = _state
          ' Each call restores the stored value and flips it, so undo and redo alternate. Recorded
          ' False: undo sets False and stores True, then redo sets True.
          _state = Not _state
          pipeline.ExpireSolution(False)
        End If
      End Sub

      Protected Overrides Sub Object_Redo(doc As GH_Document, obj As IGH_DocumentObject)
        Object_Undo(doc, obj)
      End Sub
    End Class

#End Region

#Region "Manifest"
    ''' <summary>
    ''' As an Iterator, the null check runs on the first MoveNext, not at the call. Items that are
    ''' not TResult are skipped.
    ''' </summary>
    Private Shared Iterator Function OfType(Of TResult As ModelComponent)(source As ManifestTable) As IEnumerable(Of TResult)
      If source Is Nothing Then
        Throw New ArgumentNullException("source")
      End If

      Dim componentType As ModelComponentType = ManifestTable.GetModelComponentTypeFromGenericType(Of TResult)()
      Using enumerator = source.GetEnumerator(componentType)
        While enumerator.MoveNext()
          Dim item = TryCast(enumerator.Current, TResult)
          If item Is Nothing Then Continue While
          Yield item
        End While
      End Using
    End Function
#End Region
  End Class


End Namespace
