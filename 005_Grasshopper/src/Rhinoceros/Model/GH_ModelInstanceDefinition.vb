' Wraps a Rhino block (instance definition) as Grasshopper model content. It pairs an attributes
' record, which holds the name in Path, notes, URL fields, link settings and a list of member
' model objects, with read-only views, validation, viewport preview and baking. Data comes in from
' a Rhino InstanceDefinition through Attributes.From or the widening conversions. It goes back out
' through the nested ModelContentEnabler, whose SubPushContent finds, revives or adds the block in
' the target document and then rewrites its fields, geometry and link. Baking and PushReference
' both route through a PushContentContext and turn the returned external id string into a block
' id. Shared Unset and Plane instances supply a placeholder definition and a preview grid whose
' lines are rebuilt when the preview radius setting changes.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Rhino

Namespace Grasshopper.Rhinoceros.Model
  ''' <summary>
  ''' Provides a Model Block Definition Content.
  ''' </summary>
  <TypeName("Model Block Definition")>
  <TypeDescription("Rhino model block definition")>
  Public Class GH_ModelInstanceDefinition
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData, IGH_PreviewData

#Region "Basics"

    ''' <summary>
    ''' Exposes a copy of Attributes.
    ''' </summary>
    ''' <returns></returns>
    Public Shadows Function ToAttributes() As Attributes
      ' Returns a clone so callers can change the copy without touching the attributes this
      ' content holds; the cast narrows the cloned value to this type's Attributes.
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Re-types the base class attribute storage as this class's Attributes; the setter writes into
    ''' the base, so both views refer to one object.
    ''' </summary>
    Protected Overloads Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' One shared default object serves the parameterless and document-id constructors and
    ''' DefaultAttributes, so every instance built that way refers to the same attributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#End Region

#Region "Extra Properties"

    ''' <summary>
    ''' Gets the BoundingBox of this blockdefinition for a particular input transform.
    ''' Note that instances will never call this without transform and they can only use local transforms.
    ''' </summary>
    ''' <param name="xform"></param>
    ''' <returns></returns>
    Public Function GetBoundingBox(xform As Geometry.Transform) As Geometry.BoundingBox
      ' A missing object list gives an empty box; otherwise each member's box under xform is
      ' unioned into a box that starts as Empty, so an empty list also returns Empty.
      If (Objects Is Nothing) Then
        Return Rhino.Geometry.BoundingBox.Empty
      End If
      Dim rc As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
      For Each obj In Objects
        rc.Union(obj.GetBoundingBox(xform))
      Next
      Return rc
    End Function

    ''' <summary>
    ''' Untransformed counterpart of GetBoundingBox, unioning each member's own BoundingBox.
    ''' </summary>
    Public ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
      Get
        If (Objects Is Nothing) Then
          Return Rhino.Geometry.BoundingBox.Empty
        End If
        Dim rc As Rhino.Geometry.BoundingBox = Geometry.BoundingBox.Empty
        For Each obj In Objects
          rc.Union(obj.BoundingBox)
        Next
        Return rc
      End Get
    End Property

    ''' <summary>
    ''' This property and the ones below read straight through Attribs, so they always reflect the
    ''' attributes object currently held.
    ''' </summary>
    Friend ReadOnly Property Layer As String
      Get
        Return Attribs.Layer
      End Get
    End Property

    ''' <summary>
    ''' Nothing when no member list was set; the methods in this class test for that before
    ''' iterating.
    ''' </summary>
    Public ReadOnly Property Objects As IReadOnlyList(Of GH_ModelObject)
      Get
        Return Attribs.Objects
      End Get
    End Property

    ''' <summary>
    ''' <para>Provides Url.</para>
    ''' Url
    ''' </summary>
    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property

    ''' <summary>
    ''' <para>Provides UrlDescription.</para>
    ''' UrlDescription
    ''' </summary>
    Public ReadOnly Property UrlDescription As String
      Get
        Return Attribs.UrlDescription
      End Get
    End Property

    ''' <summary>
    ''' Gets file path to the defining archive for blocks that got set by linking.
    ''' </summary>
    ''' <value>File path to the defining archive for blocks that got set by linking.</value>
    Public ReadOnly Property FilePath As String
      Get
        Return Attribs.FilePath
      End Get
    End Property

    ''' <summary>
    ''' Gets how block instances get updated for blocks that got set by linking.
    ''' </summary>
    ''' <value>How block instances get updated for blocks that got set by linking.</value>
    Public ReadOnly Property UpdateType As Rhino.DocObjects.InstanceDefinitionUpdateType?
      Get
        Return Attribs.UpdateType
      End Get
    End Property

#End Region

#Region "Basic Overrides"

    ''' <summary>
    ''' Test if this instance definition is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A definition with no object list counts as valid even without a name, so the name rule
        ' only applies once Objects is set; for example, New GH_ModelInstanceDefinition() with the
        ' default attributes is valid.
        If (Objects Is Nothing) Then
          Return True
        End If
        ' Path holds the block name; the constructors and Attributes.From fill it from the block's
        ' Name.
        If String.IsNullOrWhiteSpace(Path) Then
          Return False
        End If
        ' A single null or invalid member makes the whole definition invalid.
        For Each obj In Objects
          If (obj Is Nothing) Then
            Return False
          End If
          If Not obj.IsValid Then
            Return False
          End If
        Next
        Return True
      End Get
    End Property
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' Repeats IsValid's checks in the same order, so the message matches the first failing
        ' rule. Reaching the loop implies Objects is set, because IsValid returns True when it is
        ' Nothing.
        If IsValid Then
          Return String.Empty
        End If
        If String.IsNullOrWhiteSpace(Path) Then
          Return "Name is invalid."
        End If
        For Each obj In Objects
          If (obj Is Nothing) Then
            Return "The block definition contains null objects."
          End If
          ' The cast reaches the member's reason text through the IGH_Goo interface.
          Dim reason As String = CType(obj, IGH_Goo).IsValidWhyNot
          If Not String.IsNullOrEmpty(reason) Then
            Return reason
          End If
        Next
        ' Fallback message when no rule produced one.
        Return "This block definition is not valid, but I don't know why."
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelInstanceDefinition"/> class.
    ''' </summary>
    Public Sub New()
      ' Starts from the shared default attributes.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelInstanceDefinition"/> class.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelInstanceDefinition"/> class.
    ''' </summary>
    Public Sub New(block As Rhino.DocObjects.InstanceDefinition)
      ' Copies the block's name, description, URL fields and member objects into new attributes
      ' without a document.
      MyBase.New(Attributes.From(block, Nothing))
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_ModelInstanceDefinition"/> class, with a model content id for future referencing.
    ''' </summary>
    Public Sub New(doc As RhinoDoc, id As System.Guid)
      ' Keeps a ModelContentId naming the component with this id in doc, so it can be referenced
      ' later; the attributes start as the shared defaults.
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, id))
    End Sub

    Friend Shared Function FromIndex(document As Rhino.RhinoDoc, index As Integer) As GH_ModelInstanceDefinition
      ' A negative index maps to the Unset placeholder. A null document or an index at or past the
      ' count gives Nothing; for example, index 3 with three definitions returns Nothing.
      If (index < 0) Then
        Return GH_ModelInstanceDefinition.Unset
      End If
      If document IsNot Nothing AndAlso index < document.InstanceDefinitions.Count Then
        ' Goes through the widening conversion from InstanceDefinition, which may return Nothing
        ' or throw when the block is missing from the manifest.
        Return document.InstanceDefinitions(index)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Placeholder named "*" holding one base point at the origin, with display, drafting and
    ''' render all taken from the parent; PushReference pushes it when no value is given.
    ''' </summary>
    Public Shared ReadOnly Property Unset As GH_ModelInstanceDefinition
      Get
        Return _Unset
      End Get
    End Property
    ''' <summary>
    ''' The Attributes-to-content widening conversion turns the With-initialized attributes into the
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly _Unset As GH_ModelInstanceDefinition = New GH_ModelInstanceDefinition.Attributes() With {.Path = "*", .Notes = "Missing block definition replacement.", .Objects = {New GH_ModelObject.Attributes() With {.Path = "Base Point", .Geometry = New GH_Point(Geometry.Point3d.Origin), .Display = New GH_ObjectDisplay.Attributes() With {.Color = Rhino.DocObjects.ObjectColorSource.ColorFromParent}, .Drafting = New GH_ObjectDrafting.Attributes() With {.Color = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromParent, .Linetype = Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromParent, .LineWidth = Rhino.DocObjects.ObjectPlotWeightSource.PlotWeightFromParent}, .Render = New GH_ObjectRender.Attributes() With {.Material = Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent}}}}

    Friend Shared ReadOnly Property Plane As GH_ModelInstanceDefinition
      Get
        ' PlaneRadius starts as NaN, and NaN compares unequal to every value, so the first access
        ' always builds the lines. After that they are rebuilt only when the setting differs from
        ' the radius last used.
        Dim radius As Double = CentralSettings.PreviewPlaneRadius
        If radius <> PlaneRadius Then
          _Plane.Attribs.Objects = PlaneLines(radius)
          PlaneRadius = radius
        End If
        Return _Plane
      End Get
    End Property
    ''' <summary>
    ''' Objects is left unset here and is filled by the first read of Plane.
    ''' </summary>
    Private Shared ReadOnly _Plane As GH_ModelInstanceDefinition = New Attributes() With {.Path = "*Grasshopper::Plane", .Notes = "Grasshopper Plane", .Layer = "Grasshopper::Planes"}
    Private Shared PlaneRadius As Double = Double.NaN
    ''' <summary>
    ''' Builds 20 lines: X and Y axes from the origin out to radius, then nine lines per direction
    ''' at fractions -1 to +1 of radius in steps of a quarter.
    ''' </summary>
    Private Shared Function PlaneLines(radius As Double) As GH_ModelObject()
      Dim display As New GH_ObjectDisplay.Attributes() With {.Color = Rhino.DocObjects.ObjectColorSource.ColorFromParent}
      Dim drafting As New GH_ObjectDrafting.Attributes() With {.Color = Rhino.DocObjects.ObjectPlotColorSource.PlotColorFromParent, .Linetype = Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromParent, .LineWidth = Rhino.DocObjects.ObjectPlotWeightSource.PlotWeightFromParent}
      Dim render As New GH_ObjectRender.Attributes() With {.Material = Rhino.DocObjects.ObjectMaterialSource.MaterialFromParent}
      ' Capacity 20 matches 2 axes plus 9 u lines plus 9 v lines.
      Dim lines As New List(Of GH_ModelObject)(20)
      ' The names "X axis" and "Y axis" are matched in SubPushContent to give these two lines a
      ' wider linetype, so renaming them changes the baked look.
      lines.Add(New GH_ModelObject.Attributes() With {.Name = "X axis", .Layer = GH_ModelLayer.Plane, .Geometry = New GH_Line(New Geometry.Line(Geometry.Point3d.Origin, New Geometry.Point3d(radius, 0, 0))), .Display = New GH_ObjectDisplay.Attributes() With {.Color = ModelColor.FromArgb(127, 0, 0)}, .Drafting = drafting, .Render = render})
      lines.Add(New GH_ModelObject.Attributes() With {.Name = "Y axis", .Layer = GH_ModelLayer.Plane, .Geometry = New GH_Line(New Geometry.Line(Geometry.Point3d.Origin, New Geometry.Point3d(0, radius, 0))), .Display = New GH_ObjectDisplay.Attributes() With {.Color = ModelColor.FromArgb(0, 127, 0)}, .Drafting = drafting, .Render = render})
      ' n indexes LineNames in step with i.
      Dim n As Integer = 0
      ' A step of 0.25 is exact in binary, so the loop reaches 1 exactly and runs nine times; with
      ' radius 10 the u lines sit at x = -10, -7.5, …, 10, each spanning y from -10 to 10.
      For i As Double = -1 To 1 Step 0.25
        Dim p0 As New Geometry.Point3d(i * radius, -radius, 0)
        Dim p1 As New Geometry.Point3d(i * radius, +radius, 0)
        lines.Add(New GH_ModelObject.Attributes() With {.Name = $"u = {LineNames(n)}", .Layer = GH_ModelLayer.Plane, .Geometry = New GH_Line(New Geometry.Line(p0, p1)), .Display = display, .Drafting = drafting, .Render = render})
        n += 1
      Next
      n = 0
      ' Same grid for the v lines, at fixed y values spanning x from -radius to +radius.
      For i As Double = -1 To 1 Step 0.25
        Dim p0 As New Geometry.Point3d(-radius, i * radius, 0)
        Dim p1 As New Geometry.Point3d(+radius, i * radius, 0)
        lines.Add(New GH_ModelObject.Attributes() With {.Name = $"v = {LineNames(n)}", .Layer = GH_ModelLayer.Plane, .Geometry = New GH_Line(New Geometry.Line(p0, p1)), .Display = display, .Drafting = drafting, .Render = render})
        n += 1
      Next
      Return lines.ToArray
    End Function
    ''' <summary>
    ''' Nine labels, one per loop step, used in the line names.
    ''' </summary>
    Private Shared ReadOnly LineNames As String() = {"-1", "-¾", "-½", "-¼", "0", "+¼", "+½", "+¾", "+1"}

    ''' <summary>
    ''' Duplicate GH_ModelInstanceDefinitions.
    ''' </summary>
    ''' <param name="attributes">
    ''' The <see cref="GH_ModelInstanceDefinition.Attributes"/> to store.
    ''' </param>
    ''' <returns>
    ''' New <see cref="GH_ModelInstanceDefinition"/> Content instance.
    ''' </returns>
    Public Overloads Shared Widening Operator CType(attributes As Attributes) As GH_ModelInstanceDefinition
      ' Null attributes convert to Nothing rather than to empty content.
      If attributes Is Nothing Then
        Return Nothing
      Else
        Return New GH_ModelInstanceDefinition(attributes)
      End If
    End Operator
    ''' <summary>
    ''' Initialize with Attributes from a name.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(name As String) As GH_ModelInstanceDefinition
      ' Uses the string-to-Attributes conversion, which sets only Path; a null name yields
      ' Nothing.
      Return CType(CType(name, Attributes), GH_ModelInstanceDefinition)
    End Operator
    ''' <summary>
    ''' Initialize with Attributes from their block.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(instanceDefinition As Rhino.DocObjects.InstanceDefinition) As GH_ModelInstanceDefinition
      ' Deleted blocks and reference blocks yield Nothing.
      If instanceDefinition Is Nothing Then
        Return Nothing
      End If
      If instanceDefinition.IsDeleted Then
        Return Nothing
      End If
      If instanceDefinition.IsReference Then
        Return Nothing
      End If
      ' A block with no document is copied into fresh attributes. Otherwise the content must come
      ' from that document's manifest by id, and a missing entry throws InvalidCastException
      ' instead of returning Nothing.
      Dim document As RhinoDoc = instanceDefinition.Document()
      If document Is Nothing Then
        Return Attributes.From(instanceDefinition, Nothing)
      End If
      Dim result As GH_ModelInstanceDefinition = Nothing
      If Not ModelManifest.TryGetReference(Of GH_ModelInstanceDefinition)(document, instanceDefinition.Id, result) Then
        Throw New InvalidCastException($"{instanceDefinition.Id} not found")
      End If
      Return result
    End Operator

    Public Shadows Shared Function PreferredCast(source As Object) As GH_ModelInstanceDefinition
      ' Delegates to the generic base helper, parameterized with this type's Attributes.
      Return GH_ModelContent.PreferredCast(Of Attributes, GH_ModelInstanceDefinition)(source)
    End Function

#End Region

#Region "IGH_PreviewData"

    Private ReadOnly Property ClippingBox As Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' The first computed union is stored and returned on every later call.
        If Not _ClippingBox.HasValue Then
          Dim result As Geometry.BoundingBox = Geometry.BoundingBox.Empty
          If Objects IsNot Nothing Then
            For Each o In Objects
              result.Union(o.ClippingBox)
            Next
          End If
          _ClippingBox = result
        End If
        Return _ClippingBox.Value
      End Get
    End Property

    Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Objects IsNot Nothing Then
        For Each obj In Objects
          ' The assignment yields Nothing for a null member, which is skipped.
          Dim preview As IGH_PreviewData = obj
          If preview Is Nothing Then
            Continue For
          End If
          preview.DrawViewportWires(args)
        Next
      End If
    End Sub

    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Objects IsNot Nothing Then
        For Each obj In Objects
          ' Same null skipping as for wires.
          Dim preview As IGH_PreviewData = obj
          If preview Is Nothing Then
            Continue For
          End If
          preview.DrawViewportMeshes(args)
        Next
      End If
    End Sub

#End Region

#Region "Baking"

    ''' <summary>
    ''' Invalid content is baked only when the user setting allows it for this type name. On a
    ''' successful push, the returned external id string is parsed into obj_guid, and success is
    ''' judged by obj_guid being non-empty.
    ''' </summary>
    Public Function BakeGeometry(ByVal doc As Rhino.RhinoDoc, ByVal att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Verify construction
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then
        Return False
      End If

      ' Builds a bake context for the document and attributes, then pushes this content through
      ' it.
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim externalId As String = Nothing
      If Me.PushContent(context, externalId) Then
        obj_guid = System.Guid.Parse(externalId)
      End If
      Return obj_guid <> Guid.Empty
    End Function

#End Region

#Region "Reference"

    ''' <summary>
    ''' Resolves content to a block in the target document. Nothing pushes the Unset placeholder
    ''' through UnsetReference; any other value goes through Reference. Either way, the external id
    ''' must parse as a Guid and is then looked up by id, and any failure returns Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelInstanceDefinition) As Rhino.DocObjects.InstanceDefinition
      Dim externalID As String = Nothing
      If value Is Nothing Then
        If context.UnsetReference(GH_ModelInstanceDefinition.Unset, externalID) = True Then
          Dim id As System.Guid
          If System.Guid.TryParse(externalID, id) Then
            Return context.Target.InstanceDefinitions.FindId(id)
          End If
        End If
      Else
        Dim id As System.Guid
        If context.Reference(value, externalID) AndAlso System.Guid.TryParse(externalID, id) Then
          Return context.Target.InstanceDefinitions.FindId(id)
        End If
      End If
      Return Nothing
    End Function

#End Region

#Region "Content"

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' One shared enabler serves every instance.
        Return SharedContentEnabler
      End Get
    End Property

    Friend Shared ReadOnly SharedContentEnabler As New ModelContentEnabler

    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelInstanceDefinition)

      ''' <summary>
      ''' With Find permission, looks up the block by Id when modifying is allowed and an Id is set,
      ''' or by name otherwise. Without Find, it always creates a block under an unused name. A
      ''' missing block is added when Add is allowed. Then, if modifiable, name, notes, URL fields,
      ''' member geometry and link are brought in line with the content.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelInstanceDefinition, context As PushContentContext, ByRef externalId As String) As Boolean
        ' Starts from the Modify permission; it becomes True once the block is revived or newly
        ' added.
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        ' The name used in the target is the content path as passed through context.Batch.
        Dim path As String = context.Batch(modelContent.Path)
        ' Find existing content in the manifest for modify...
        Dim block As Rhino.DocObjects.InstanceDefinition = Nothing
        Dim blockIndex As Integer = -1
        Dim hasChanges As Boolean = False
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If canModify AndAlso modelContent.Id IsNot Nothing Then
            ' An Id equal to Guid.Empty is refused outright.
            If modelContent.Id = Guid.Empty Then
              Return False
            End If
            ' The lookup is limited to instance definitions, and TryCast gives Nothing for any
            ' other component type.
            block = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, Rhino.DocObjects.ModelComponentType.InstanceDefinition), Rhino.DocObjects.InstanceDefinition)
            blockIndex = If(block Is Nothing, -1, block.Index)
            ' Reviving a deleted block counts as adding, so it needs Add permission. It is refused
            ' when a live definition already holds the deleted block's name.
            If blockIndex >= 0 AndAlso block.IsDeleted() Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then
                Return False
              End If
              If context.Target.Manifest.FindName(block.DeletedName, Rhino.DocObjects.ModelComponentType.InstanceDefinition, System.Guid.Empty) IsNot Nothing Then
                Return False
              End If
              If Not context.Target.InstanceDefinitions.Undelete(blockIndex) Then
                Return False
              End If
              ' Records the block against the context's tracking id.
              TrackContent(block, context.TrackingId)
              canModify = True
              ' Marks the block changed; the object comparison below reassigns this flag whenever
              ' Objects is set.
              hasChanges = True
            End If
          Else
            ' A name lookup needs a non-blank name.
            If String.IsNullOrWhiteSpace(path) Then
              Return False
            End If
            block = context.Target.InstanceDefinitions.Find(path)
            blockIndex = If(block Is Nothing, -1, block.Index)
          End If
        Else
          ' A blank path gets a generated unused name; otherwise an unused name based on path is
          ' used, so an existing block of that name is never reused here.
          path = If(String.IsNullOrWhiteSpace(path),
            context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName,
            context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(path))
        End If
        ' ...otherwise add the block.
        Dim attributess As New List(Of Rhino.DocObjects.ObjectAttributes)
        Dim geometry As New List(Of Rhino.Geometry.GeometryBase)
        ' Adds an empty definition at the origin with empty lists; its name comes from path, and
        ' the contents are filled in by the modify step below. A failed add aborts, and a new
        ' block is always modifiable.
        If blockIndex < 0 Then
          If context.Permisions.HasFlag(PushContentPermissions.Add) Then
            blockIndex = context.Target.InstanceDefinitions.Add(path, String.Empty, Rhino.Geometry.Point3d.Origin, geometry, attributess)
            If blockIndex < 0 Then
              Return False
            End If
            canModify = True
            block = context.Target.InstanceDefinitions(blockIndex)
            TrackContent(block, context.TrackingId)
          End If
        End If
        If blockIndex >= 0 Then
          ' A found block without Modify permission is returned as is.
          If canModify Then
            ' AndAlso binds tighter than OrElse, so each clause is true only when the content
            ' value is non-null and differs from the block. Modify is called only when at least
            ' one clause differs, and it receives all four values.
            If path IsNot Nothing AndAlso Not path = block.Name OrElse (modelContent.Notes IsNot Nothing AndAlso Not modelContent.Notes = block.Description) OrElse (modelContent.Url IsNot Nothing AndAlso Not modelContent.Url = block.Url) OrElse (modelContent.UrlDescription IsNot Nothing AndAlso Not modelContent.UrlDescription = block.UrlDescription) Then
              If Not context.Target.InstanceDefinitions.Modify(blockIndex, path, modelContent.Notes, modelContent.Url, modelContent.UrlDescription, True) Then
                Return False
              End If
            End If

            ' Object content.
            Dim isPlane As Boolean = modelContent.Name = GH_ModelInstanceDefinition.Plane.Name
            Dim objects = modelContent.Objects
            If objects IsNot Nothing Then
              For Each obj In objects
                Dim geo As Rhino.Geometry.GeometryBase = Nothing
                Dim att As Rhino.DocObjects.ObjectAttributes = Nothing
                ' Objects that context.Geometry cannot convert are dropped, so the lists can be
                ' shorter than Objects. The mode marks each converted object as a block member.
                If context.Geometry(obj, geo, att) Then
                  att.Mode = Rhino.DocObjects.ObjectMode.InstanceDefinitionObject
                  ' For the plane definition, the two axes named in PlaneLines get a custom
                  ' linetype of width 2.
                  If isPlane Then
                    If att.Name = "X axis" OrElse att.Name = "Y axis" Then
                      Dim linetype As New Rhino.DocObjects.Linetype With {.Width = 2}
                      att.LinetypeSource = Rhino.DocObjects.ObjectLinetypeSource.LinetypeFromObject
                      att.SetCustomLinetype(linetype)
                    End If
                  End If
                  ' The two lists stay parallel: attributess(n) belongs to geometry(n).
                  attributess.Add(att)
                  geometry.Add(geo)
                End If
              Next
              ' Check if object content is modified, assume we have the same objects because of block.Name.
              hasChanges = Not block.ObjectCount = geometry.Count
              ' With equal counts, members are compared pairwise in order and the loop stops after
              ' the first difference. For example, 20 old and 20 new objects differing only at
              ' index 4 set hasChanges at n = 4, and the loop exits on the next pass.
              If Not hasChanges Then
                Dim objs = block.GetObjects()
                For n As Integer = 0 To objs.Length - 1
                  If hasChanges Then
                    Exit For
                  End If
                  Dim obj = objs(n)
                  hasChanges = Not (GH_ModelObject.ModelContentEnabler.ObjectAttributesEquals(attributess(n), obj.Attributes) AndAlso
                                    Rhino.Geometry.GeometryBase.GeometryEquals(geometry(n), obj.Geometry))
                Next
              End If
            End If

            ' Geometry is replaced only when changed. The source archive link below is rewritten
            ' on every modifiable push, with a null FilePath becoming an empty reference and a
            ' missing UpdateType becoming its default; a failure there aborts.
            If hasChanges Then
              If Not context.Target.InstanceDefinitions.ModifyGeometry(blockIndex, geometry, attributess) Then
                Return False
              End If
            End If

            ' Link content.
            If Not context.Target.InstanceDefinitions.ModifySourceArchive(blockIndex, Rhino.FileIO.FileReference.CreateFromFullPath(If(modelContent.FilePath, String.Empty)), modelContent.UpdateType.GetValueOrDefault, True) Then
              Return False
            End If

          End If
        End If
        ' The block id string becomes the external id; it is Nothing when no block was found or
        ' added, for example a name lookup with no match and no Add permission.
        externalId = CStr(If(block Is Nothing, CObj(Nothing), CObj(block.Id.ToString())))
        Return block IsNot Nothing
      End Function

    End Class

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Allows you to store more data in "Block Descriptions"...
    ''' </summary>
    Public Shadows Class Attributes
      Inherits GH_ModelComponentContent.Attributes
      ''' <summary>
      ''' Parameterless so the object initializers in this file can build instances.
      ''' </summary>
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Adds one indented line for each field that is set, showing Objects only as a count; for
      ''' example, Notes "Door" with three objects gives "  Description = Door" and "  Objects = 3"
      ''' on separate lines.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)
        If Notes IsNot Nothing Then
          lines.Add("Description = " & Notes)
        End If
        If UrlDescription IsNot Nothing Then
          lines.Add("UrlDescription = " & UrlDescription)
        End If
        If Url IsNot Nothing Then
          lines.Add("Url = " & Url)
        End If
        If FilePath IsNot Nothing Then
          lines.Add("FilePath = " & FilePath)
        End If
        If UpdateType.HasValue Then
          lines.Add($"UpdateType = {UpdateType}")
        End If
        If Objects IsNot Nothing Then
          lines.Add($"Objects = {Objects.Count}")
        End If
        Dim lines2 = From x In lines
                     Where Not String.IsNullOrWhiteSpace(x)
                     Select "  " & x
        Return String.Join(Environment.NewLine, lines2)
      End Function

      ''' <summary>
      ''' Read through the outer class's Friend Layer property and set by the Plane definition.
      ''' </summary>
      Friend Overloads Property Layer As String
      Public Overloads Property Objects As IReadOnlyList(Of GH_ModelObject)
      ''' <summary>
      ''' <para>Holds Url.</para>
      ''' Url
      ''' </summary>
      Public Overloads Property Url As String
      ''' <summary>
      ''' <para>Holds UrlDescription.</para>
      ''' UrlDescription
      ''' </summary>
      Public Overloads Property UrlDescription As String
      ''' <summary>
      ''' Holds file path to the defining archive for blocks that got set by linking.
      ''' </summary>
      Public Overloads Property FilePath As String
      ''' <summary>
      ''' Holds how block instances get updated for blocks that got set by linking.
      ''' </summary>
      Public Overloads Property UpdateType As Rhino.DocObjects.InstanceDefinitionUpdateType?

      ''' <summary>
      ''' Combines the base hash with the object count, not the object contents, and with the
      ''' lower-cased FilePath. Values that Equals accepts have equal counts and paths differing
      ''' only in case, so they hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim comparer As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return MyBase.GetHashCode() Xor comparer.GetHashCode(Objects?.Count) Xor comparer.GetHashCode(Url) Xor comparer.GetHashCode(UrlDescription) Xor comparer.GetHashCode(FilePath?.ToLower()) Xor comparer.GetHashCode(UpdateType)
      End Function
      Public Overrides Function Equals(other As Object) As Boolean
        ' TryCast turns any argument that is not an Attributes into Nothing before the typed
        ' overload runs.
        Return Equals(TryCast(other, GH_ModelInstanceDefinition.Attributes))
      End Function
      ''' <summary>
      ''' Objects are compared element by element through the structural comparer, and FilePath
      ''' ignores case.
      ''' </summary>
      Public Overloads Function Equals(other As GH_ModelInstanceDefinition.Attributes) As Boolean
        Dim comparer As System.Collections.IEqualityComparer = System.Collections.StructuralComparisons.StructuralEqualityComparer
        Return MyBase.Equals(CType(other, GH_ModelComponentContent.Attributes)) AndAlso
               comparer.Equals(Objects, other.Objects) AndAlso
               comparer.Equals(Url, other.Url) AndAlso
               comparer.Equals(UrlDescription, other.UrlDescription) AndAlso
               String.Equals(FilePath, other.FilePath, StringComparison.OrdinalIgnoreCase) AndAlso
               comparer.Equals(UpdateType, other.UpdateType)
      End Function

      Public Overrides Function ToModelData() As GH_ModelData
        ' Wraps this record in new content.
        Return New GH_ModelInstanceDefinition(Me)
      End Function

      ''' <summary>
      ''' Convenience method for quickly creating a new Named InstanceDefinitionAttributes.
      ''' </summary>
      ''' <param name="name"></param>
      ''' <returns></returns>
      Public Shared Widening Operator CType(name As String) As GH_ModelInstanceDefinition.Attributes
        ' A null name gives Nothing; otherwise only Path is set.
        If name Is Nothing Then
          Return Nothing
        Else
          Return New GH_ModelInstanceDefinition.Attributes() With {.Path = name}
        End If
      End Operator

      ''' <summary>
      ''' Copies the block's name, description and URL fields; FilePath and UpdateType are not
      ''' filled here. Each member object is converted through GH_ModelObject.Attributes.From.
      ''' </summary>
      Friend Shared Function From(instanceDefinition As Rhino.DocObjects.InstanceDefinition, Optional document As RhinoDoc = Nothing) As Attributes
        If instanceDefinition Is Nothing Then Return Nothing
        Dim attribs As New GH_ModelInstanceDefinition.Attributes With {
          .Path = instanceDefinition.Name,
          .Notes = instanceDefinition.Description,
          .Url = instanceDefinition.Url,
          .UrlDescription = instanceDefinition.UrlDescription
        }
        Dim objs = instanceDefinition.GetObjects()
        attribs.Objects = objs.Select(
          Function(obj)
            Dim objAttribs As GH_ModelObject.Attributes = GH_ModelObject.Attributes.From(obj, Nothing)
            ' Keeps the Rhino object's id on each member.
            objAttribs.Id = obj.Id
            Return CType(objAttribs.ToModelData(), GH_ModelObject)
          End Function).ToArray
        Return attribs
      End Function

      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' Base fields are written first, then these keys in a fixed order; it returns False only
        ' when the base write fails.
        If Not MyBase.WriteData(writer) Then Return False
        GH_ModelData.Write(writer, "Objects", Objects)
        GH_ModelData.Write(writer, "Url", Url)
        GH_ModelData.Write(writer, "UrlDescription", UrlDescription)
        GH_ModelData.Write(writer, "FilePath", FilePath)
        GH_ModelData.Write(writer, "UpdateType", UpdateType)
        Return True
      End Function
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        ' Reads the same keys that WriteData writes, after the base fields.
        If Not MyBase.ReadData(reader) Then Return False
        GH_ModelData.Read(reader, "Objects", Objects)
        GH_ModelData.Read(reader, "Url", Url)
        GH_ModelData.Read(reader, "UrlDescription", UrlDescription)
        GH_ModelData.Read(reader, "FilePath", FilePath)
        GH_ModelData.Read(reader, "UpdateType", UpdateType)
        Return True
      End Function

    End Class

#End Region

  End Class

End Namespace
