' Wraps a Rhino block (instance) definition as Grasshopper model content, covering its objects,
' notes, URL, linked-file settings and unit system. Shared Attributes records hold the data and
' are created from Rhino definitions, from names or from files. The nested content enabler writes
' that data back into a Rhino document. Preview, bounding boxes and clipping share
' HasModelTransform, which scales from the definition's units to the active document's model
' units. Shared placeholder definitions (Unset and a lazily rebuilt construction plane) stand in
' for missing blocks and for plane previews.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Drawing
Imports Rhino.FileIO.FileReference
Imports Rhino.Geometry
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
Imports Rhino.DocObjects
Imports Rhino.Collections
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Special

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Block Definition")>
  <TypeDescription("Rhino model block definition")>
  Public NotInheritable Class ModelInstanceDefinition : Inherits ModelComponentContent : Implements IGH_BakeAwareData, IGH_PreviewData

    ''' <summary>
    ''' Returns a clone of the held attributes, not the held instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function
    ''' <summary>
    ''' Typed view over the base attributes, so members here can read block-specific fields without
    ''' casting each time.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' Every definition made with the parameterless or id constructor starts from this one shared,
    ''' empty Attributes instance.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' Gets <see cref="Rhino.Geometry.BoundingBox"/> for this instance definition in world space. 
    ''' </summary>
    ''' <param name="xform">An optional transform.</param> 
    ''' <returns>
    ''' A <see cref="Rhino.Geometry.BoundingBox"/> value in world space.
    ''' </returns>
    Public Function GetBoundingBox(xform As Rhino.Geometry.Transform) As Rhino.Geometry.BoundingBox
      If (Objects Is Nothing) Then
        Return Rhino.Geometry.BoundingBox.Empty
      Else
        Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
        Dim xf As Rhino.Geometry.Transform = Nothing
        ' The unit scale is folded into the caller's transform once, so each object's box is
        ' computed under the combined transform.
        If HasModelTransform(Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc, xf) Then xform = xform * xf
        For Each obj As Model.ModelObject In Objects
          ' The unit scale is applied to each object before the given transform.
          bbox.Union(obj.GetBoundingBox(xform))
        Next
        Return bbox
      End If
    End Function
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property BoundingBox As Rhino.Geometry.BoundingBox
      Get
        If (Objects Is Nothing) Then
          Return Rhino.Geometry.BoundingBox.Empty
        Else
          ' Object boxes are unioned untransformed first; the unit scale about the origin is then
          ' applied to the whole box.
          Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
          For Each obj As Model.ModelObject In Objects
            bbox.Union(obj.BoundingBox)
          Next
          Dim xf As Rhino.Geometry.Transform = Nothing
          If HasModelTransform(Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc, xf) Then bbox.Transform(xf)
          Return bbox
        End If
      End Get
    End Property
    Friend ReadOnly Property Layer As String
      Get
        Return Attribs.Layer
      End Get
    End Property
    Public ReadOnly Property Objects As IReadOnlyList(Of ModelObject)
      Get
        Return Attribs.Objects
      End Get
    End Property
    Friend ReadOnly Property Units As ModelUnitSystem.Value?
      Get
        Return Attribs.Units
      End Get
    End Property
    ''' <summary>
    ''' Returns False with the identity when no scaling is needed, including when Units is Nothing,
    ''' so callers can skip pushing a transform. Example: a definition in millimetres (0.001 m per
    ''' unit) shown in a metre document gives scale 0.001 / 1 = 0.001.
    ''' </summary>
    Friend Function HasModelTransform(space As Rhino.DocObjects.ActiveSpace, document As Rhino.RhinoDoc, ByRef xform As Rhino.Geometry.Transform) As Boolean
      Dim scale As Double = 1.0
      Dim modelUnits As ModelUnitSystem.Value? = Me.Units
      If modelUnits IsNot Nothing Then
        Dim toUnitSystem = New ModelUnitSystem(space, document)
        Dim fromUnitSystem As ModelUnitSystem = CType(modelUnits.Value, ModelUnitSystem)
        ' Units tied to a model or page space are resolved against the given document rather than
        ' used as stored.
        If fromUnitSystem.ActiveSpace <> Rhino.DocObjects.ActiveSpace.None Then fromUnitSystem = New ModelUnitSystem(fromUnitSystem.ActiveSpace, document)
        scale = fromUnitSystem.MetersPerUnit / toUnitSystem.MetersPerUnit
      End If
      ' An exact comparison, so only a ratio of precisely 1 counts as no transform.
      If scale = 1.0 Then
        xform = Rhino.Geometry.Transform.Identity
        Return False
      Else
        xform = Rhino.Geometry.Transform.Scale(Point3d.Origin, scale)
        Return True
      End If
    End Function
    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property
    Public ReadOnly Property UrlDescription As String
      Get
        Return Attribs.UrlDescription
      End Get
    End Property
    Public ReadOnly Property FilePath As String
      Get
        Return Attribs.FilePath
      End Get
    End Property
    Public ReadOnly Property UpdateType As InstanceDefinitionUpdateType?
      Get
        Return Attribs.UpdateType
      End Get
    End Property

#Region "data"
    ''' <summary>
    ''' A definition with no object list is treated as valid whatever its name. Otherwise it needs a
    ''' non-blank name and every object must be non-null and valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Objects Is Nothing Then
          Return True
        Else
          If String.IsNullOrWhiteSpace(CType(Path, String)) Then Return False
          For Each obj As ModelObject In Objects
            If obj Is Nothing Then Return False
            If Not obj.IsValid Then Return False
          Next
          Return True
        End If
      End Get
    End Property
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        ' The checks run in the same order as IsValid, so the reason returned matches the first
        ' failing test. IsValid returns True whenever Objects is Nothing, so the loop only runs
        ' over a list that exists.
        If IsValid Then
          Return String.Empty
        ElseIf String.IsNullOrWhiteSpace(CType(Path, String)) Then
          Return "Name is invalid."
        Else
          For Each obj As ModelObject In Objects
            If obj Is Nothing Then
              Return "The block definition contains null objects."
            Else
              ' Returns the first object's own reason. An invalid object with an empty reason is
              ' passed over.
              Dim objReason = (CType(obj, IGH_Goo).IsValidWhyNot)
              If Not String.IsNullOrEmpty(objReason) Then Return objReason
            End If
          Next
          Return "This block definition is not valid, but I don't know why."
        End If
      End Get
    End Property
#End Region

#Region "construction"
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <summary>
    ''' Duplicates geometry and attributes.
    ''' The <see cref="ModelObject.RuntimeId"/> property is ignored.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary> Duplicates geometry and attributes. </summary>
    Public Sub New(block As InstanceDefinition)
      MyBase.New(Attributes.From(block, Nothing))
    End Sub
    ''' <summary>
    ''' Same shared default attributes, with an id passed to the base constructor.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub
    ''' <summary>
    ''' Resolves a definition by table index in a document.
    ''' </summary>
    Friend Shared Function FromIndex(document As Rhino.RhinoDoc, index As Integer) As ModelInstanceDefinition
      ' Negative indices map to the Unset placeholder rather than to Nothing, so callers still get
      ' drawable content.
      If index < 0 Then Return ModelInstanceDefinition.Unset
      ' An index past the table end, or a missing document, yields Nothing. A valid index goes
      ' through the InstanceDefinition conversion, which looks the definition up in the document
      ' manifest.
      If document IsNot Nothing AndAlso index < document.InstanceDefinitions.Count Then Return CType(document.InstanceDefinitions(index), ModelInstanceDefinition)
      Return Nothing
    End Function

#End Region

#Region "attributes"
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    ''' <summary>
    ''' Placeholder for a missing block: the name "*" and a single origin point. Its color, plot
    ''' color, linetype, plot weight and material all come from the parent, so it takes on the look
    ''' of the instance that uses it.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelInstanceDefinition = New Attributes() With {
  .Path = "*",
  .Notes = "Missing block definition replacement.",
  .Objects = New ModelObject() {
    New ModelObject.Attributes() With {
      .Path = "Base Point",
      .Layer = Model.ModelLayer.Grasshopper,
      .Geometry = New GH_Point(Rhino.Geometry.Point3d.Origin),
      .Display = New ObjectDisplay.Attributes() With {.Color = ObjectColorSource.ColorFromParent},
      .Drafting = New ObjectDrafting.Attributes() With {.Color = ObjectPlotColorSource.PlotColorFromParent, .Linetype = ObjectLinetypeSource.LinetypeFromParent, .LineWidth = ObjectPlotWeightSource.PlotWeightFromParent},
      .Render = New ObjectRender.Attributes() With {.Material = ObjectMaterialSource.MaterialFromParent}
    }
  }
}
#End Region

#Region "plane"
    Public Shared Shadows ReadOnly Property Unset As ModelInstanceDefinition
      Get
        Return _Unset
      End Get
    End Property
    ''' <summary>
    ''' The plane lines are rebuilt only when the preview radius setting changes. The cached
    ''' clipping box is cleared at the same time, because it was computed from the old lines.
    ''' </summary>
    Friend Shared ReadOnly Property Plane As ModelInstanceDefinition
      Get
        Dim radius As Double = CentralSettings.PreviewPlaneRadius
        ' PlaneRadius starts as NaN and NaN compares unequal to every value, so the first access
        ' always builds the lines.
        If radius <> PlaneRadius Then : _Plane.Attribs.Objects = PlaneLines(radius) : _Plane._ClippingBox = Nothing : PlaneRadius = radius : End If
        Return _Plane
      End Get
    End Property
    ''' <summary>
    ''' Shared and mutable: Plane replaces its objects in place, so every user of this instance sees
    ''' the rebuilt lines.
    ''' </summary>
    Private Shared _Plane As ModelInstanceDefinition = New Attributes() With {.Path = "*Grasshopper::Plane", .Notes = "Grasshopper Plane", .Layer = "Grasshopper::Planes"}
    Friend Shared PlaneRadius As Double = Double.NaN
    ''' <summary>
    ''' Nine labels, one per grid step from -1 to +1 in quarters, indexed in the same order as the
    ''' loops in PlaneLines.
    ''' </summary>
    Private Shared ReadOnly LineNames As String() = {"-1", "-¾", "-½", "-¼", "0", "+¼", "+½", "+¾", "+1"}

    ''' <summary>
    ''' Used by the content enabler to decide whether a document definition may be overwritten with
    ''' the plane lines. An empty definition always qualifies. Otherwise the object count must match
    ''' and each object name must equal the Path of the object at the same index.
    ''' </summary>
    Private Function IsSimilarOrEmpty(definition As InstanceDefinition) As Boolean
      If definition.ObjectCount = 0 Then
        Return True
      ElseIf definition.ObjectCount <> Objects.Count Then
        Return False
      Else
        For i = 0 To definition.ObjectCount - 1
          If definition.Object(i).Name <> Objects(i).Path Then Return False
        Next
        Return True
      End If
    End Function
    ''' <summary>
    ''' Builds the plane preview as 20 lines: the X and Y half-axes from the origin, then 9 lines
    ''' parallel to Y and 9 parallel to X, spanning -radius to +radius. The grid lines inherit
    ''' display, drafting and render settings from the parent; the axes carry their own dark red and
    ''' dark green colors.
    ''' </summary>
    Private Shared Function PlaneLines(radius As Double) As ModelObject()
      Dim n As Int32 = 0
      Dim parentDisplay As New ObjectDisplay.Attributes() With {.Color = ObjectColorSource.ColorFromParent}
      Dim parentDrafting As New ObjectDrafting.Attributes() With {.Color = ObjectPlotColorSource.PlotColorFromParent, .Linetype = ObjectLinetypeSource.LinetypeFromParent, .LineWidth = ObjectPlotWeightSource.PlotWeightFromParent}
      Dim parentRender As New ObjectRender.Attributes() With {.Material = ObjectMaterialSource.MaterialFromParent}
      Dim lines As New List(Of ModelObject)(capacity:=20) From {
        New ModelObject.Attributes() With {
          .Name = "X axis",
          .Layer = ModelLayer.Plane,
          .Geometry = New GH_Line(New Line(Point3d.Origin, New Point3d(radius, 0, 0))),
          .Display = New ObjectDisplay.Attributes() With {.Color = ModelColor.FromArgb(127, 0, 0)},
          .Drafting = parentDrafting,
          .Render = parentRender
        },
        New ModelObject.Attributes() With {
          .Name = "Y axis",
          .Layer = ModelLayer.Plane,
          .Geometry = New GH_Line(New Line(Point3d.Origin, New Point3d(0, radius, 0))),
          .Display = New ObjectDisplay.Attributes() With {.Color = ModelColor.FromArgb(0, 127, 0)},
          .Drafting = parentDrafting,
          .Render = parentRender
        }
      }
      ' A step of 0.25 is exact in binary, so the loop runs exactly 9 times and n stays within
      ' LineNames. Example: radius 10 and u = -0.5 give a line from (-5,-10,0) to (-5,10,0) named
      ' "u = -½".
      For u = -1.0 To 1.0 Step 0.25
        Dim s As New Point3d(u * radius, -radius, 0)
        Dim e As New Point3d(u * radius, radius, 0)
        lines.Add(New ModelObject.Attributes() With {.Name = String.Format("u = {0}", LineNames(n)), .Layer = ModelLayer.Plane, .Geometry = New GH_Line(New Line(s, e)), .Display = parentDisplay, .Drafting = parentDrafting, .Render = parentRender})
        n += 1
      Next
      n = 0
      ' n is reset so the v lines reuse the same nine labels. Example: radius 10 and v = 0.25 give
      ' a line from (-10,2.5,0) to (10,2.5,0).
      For v = -1.0 To 1.0 Step 0.25
        Dim s As New Point3d(-radius, v * radius, 0)
        Dim e As New Point3d(radius, v * radius, 0)
        lines.Add(New ModelObject.Attributes() With {.Name = String.Format("v = {0}", LineNames(n)), .Layer = ModelLayer.Plane, .Geometry = New GH_Line(New Line(s, e)), .Display = parentDisplay, .Drafting = parentDrafting, .Render = parentRender})
        n += 1
      Next
      Return lines.ToArray
    End Function

    ''' <summary>
    ''' A null attributes record converts to Nothing rather than to an empty definition.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelInstanceDefinition
      If attributes Is Nothing Then Return Nothing
      Return New ModelInstanceDefinition(attributes)
    End Operator
    ''' <summary>
    ''' Goes through the Attributes conversion from a name, so a null string also gives Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelInstanceDefinition
      Return CType(CType(path, ModelInstanceDefinition.Attributes), ModelInstanceDefinition)
    End Operator
    ''' <summary>
    ''' Deleted definitions and definitions that belong to a linked-file model convert to Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(instanceDefinition As Rhino.DocObjects.InstanceDefinition) As ModelInstanceDefinition
      If instanceDefinition Is Nothing OrElse instanceDefinition.IsDeleted Then
        Return Nothing
      ElseIf instanceDefinition.ReferenceModelSerialNumber <> 0 Then
        ' Block Definitions that are element of a file with linked content do not have an up to date content hash
        Return Nothing
      Else
        ' A definition not attached to a document is copied straight into new attributes.
        ' Otherwise the manifest's cached reference is reused.
        Dim document = instanceDefinition.Document()
        If document Is Nothing Then Return ModelInstanceDefinition.Attributes.From(instanceDefinition, Nothing)
        Dim result As ModelInstanceDefinition = Nothing
        If ModelManifest.TryGetReference(document, instanceDefinition.Id, result) Then Return result
        ' An attached definition missing from the manifest is a failed cast, not Nothing.
        Throw New InvalidCastException(String.Format("{0} not found", instanceDefinition.Id))
      End If
    End Operator
    ''' <summary>
    ''' Generic conversion from any supported source object.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelInstanceDefinition
      Return ModelContent.Cast(Of Attributes, ModelInstanceDefinition)(source)
    End Function
#End Region

#Region "preview"
    ''' <summary>
    ''' Cache for ClippingBox. Nothing means the box must be recomputed; Plane resets it when the
    ''' plane lines change.
    ''' </summary>
    Private _ClippingBox As Rhino.Geometry.BoundingBox?
    Private ReadOnly Property ClippingBox As Rhino.Geometry.BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Computed on first use, then returned from the cache until it is cleared.
        If Not _ClippingBox.HasValue Then
          Dim bbox As Rhino.Geometry.BoundingBox = Rhino.Geometry.BoundingBox.Empty
          If Objects IsNot Nothing Then
            For Each obj In Objects
              ' Null entries in the object list contribute an empty box instead of throwing.
              bbox.Union(If(obj Is Nothing, Rhino.Geometry.BoundingBox.Empty, CType(obj, IGH_PreviewData).ClippingBox))
            Next
            Dim xf As Rhino.Geometry.Transform = Nothing
            ' The unit scale is applied once to the unioned box, as in BoundingBox.
            If HasModelTransform(Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc, xf) Then bbox.Transform(xf)
          End If
          _ClippingBox = bbox
        End If
        Return _ClippingBox.Value
      End Get
    End Property
    ''' <summary>
    ''' Draws each object under the unit-scale transform. When there are no objects but the
    ''' definition is linked to a file, it draws a text dot at the origin with the file name
    ''' instead.
    ''' </summary>
    Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Objects IsNot Nothing Then
        Dim xf As Rhino.Geometry.Transform = Nothing
        Dim applyTransform As Boolean = HasModelTransform(Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc, xf)
        ' The scale is composed with the pipeline's current model transform, so nested block
        ' previews keep their outer placement.
        If applyTransform Then args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * xf)
        ' The pop in Finally keeps the pipeline's transform stack balanced even if drawing an
        ' object throws.
        Try
          For Each obj In Objects
            CType(obj, IGH_PreviewData)?.DrawViewportWires(args)
          Next
        Finally
          If applyTransform Then args.Pipeline.PopModelTransform()
        End Try
      ElseIf UpdateType IsNot Nothing AndAlso UpdateType.Value >= InstanceDefinitionUpdateType.LinkedAndEmbedded AndAlso FilePath IsNot Nothing Then
        ' The dot's text color is chosen to contrast with the preview color. For example, a
        ' preview color with brightness 0.3 gets white text.
        Dim ink = args.Color
        Dim text = $"🔗 {System.IO.Path.GetFileName(FilePath)}"
        If ink.GetBrightness <= 0.5 Then
          args.Pipeline.DrawDot(Rhino.Geometry.Point3d.Origin, text, ink, System.Drawing.Color.White)
        Else
          args.Pipeline.DrawDot(Rhino.Geometry.Point3d.Origin, text, ink, System.Drawing.Color.Black)
        End If
      End If
    End Sub
    ''' <summary>
    ''' Same transform push and pop as DrawViewportWires. Definitions without objects draw no meshes
    ''' at all, linked or not.
    ''' </summary>
    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Me.Objects Is Nothing Then Return
      Dim xf As Rhino.Geometry.Transform = Nothing
      Dim applyTransform As Boolean = HasModelTransform(Rhino.DocObjects.ActiveSpace.ModelSpace, Grasshopper.Instances.ActiveRhinoDoc, xf)
      If applyTransform Then args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * xf)
      Try
        For Each obj In Me.Objects
          CType(obj, IGH_PreviewData)?.DrawViewportMeshes(args)
        Next
      Finally
        If applyTransform Then args.Pipeline.PopModelTransform()
      End Try
    End Sub
#End Region

#Region "baking"
    ''' <summary>
    ''' Bakes by pushing this content through a bake context. It reports success only when a
    ''' non-empty definition id comes back.
    ''' </summary>
    Public Function BakeGeometry(doc As Rhino.RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid content is baked only if the user agrees when asked.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context = PushContentContext.Bake.Content(doc, att)
      Dim externalId As String = Nothing
      If Not ModelContentExtension.PushContent(Me, context, externalId) Then Return False
      ' The pushed id is returned as text. Only a parseable Guid is tracked as baked content,
      ' which later lets pushes overwrite descriptive fields and geometry.
      If Guid.TryParse(externalId, obj_guid) Then
        ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      End If
      Return obj_guid <> Guid.Empty
    End Function
    ''' <summary>
    ''' Collects this definition's own runtime id, when set, and then the references of each
    ''' contained object.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Me.Attribs.RuntimeId.HasValue Then references.Add(Me.Attribs.RuntimeId.Value)
      If Me.Objects Is Nothing Then Return
      For Each obj In Me.Objects
        obj.GetReferences(references)
      Next
    End Sub
    ''' <summary>
    ''' Pushes the referenced definition into the context target and returns the target's matching
    ''' definition, or Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelInstanceDefinition) As InstanceDefinition
      Dim texguid As String = Nothing
      Dim refGuid As Guid
      ' A missing definition is replaced by the Unset placeholder, so instances still get a
      ' definition to point at.
      If value Is Nothing Then
        If context.UnsetReference(ModelInstanceDefinition.Unset, texguid) AndAlso Guid.TryParse(texguid, refGuid) Then
          Return context.Target.InstanceDefinitions.FindId(refGuid)
        End If
      ElseIf context.Reference(value, texguid) AndAlso Guid.TryParse(texguid, refGuid) Then
        Return context.Target.InstanceDefinitions.FindId(refGuid)
      End If
      Return Nothing
    End Function

#End Region

#Region "enabler"
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' Registered for the Rhino InstanceDefinition type when the shared fields are initialised, so
    ''' generic push code can find this enabler by type.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(GetType(InstanceDefinition), New ModelContentEnabler)
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelInstanceDefinition, InstanceDefinition)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.InstanceDefinitions
        End Get
      End Property
      ''' <summary>
      ''' Writes a definition into context.Target. It finds or creates the target definition by
      ''' runtime id or name, then updates its link settings, description, units, user text and
      ''' geometry. It returns the definition id in externalId.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelInstanceDefinition, context As PushContentContext, ByRef externalId As String) As Boolean
        ' Existing definitions are changed only with Modify permission. permit is forced True
        ' below for a definition this call creates or undeletes.
        Dim permit As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim texname As ModelContentName = context.Batch(modelContent)
        ' The runtime id is used only when the batch keeps the default for this content type.
        ' Otherwise lookup falls back to the name.
        Dim runtimeGuid = If(context.Batch(ContentType).IsDefault, modelContent.RuntimeId(context.Target), New Guid?)
        Dim block As InstanceDefinition = Nothing
        Dim block_index As Integer = -1
        Dim undelete As Boolean = False
        Dim block_attributes = New List(Of ObjectAttributes)()
        Dim block_geometry = New List(Of GeometryBase)()
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If runtimeGuid.HasValue Then
            ' An empty runtime id cannot identify a definition, so the push fails here rather than
            ' matching by name.
            If runtimeGuid.Value = Guid.Empty Then Return False
            block = TryCast(context.Target.Manifest.FindId(runtimeGuid.Value, ModelComponentType.InstanceDefinition), InstanceDefinition)
            block_index = If(block Is Nothing, -1, block.Index)
          End If
          ' A runtime id that finds nothing falls through to a name lookup. A missing name then
          ' fails the push.
          If block_index < 0 Then ' find definition by name
            If texname.IsDefaultOrEmpty Then Return False
            block = context.Target.InstanceDefinitions.Find(texname)
            block_index = If(block Is Nothing, -1, block.Index)
          Else
            ' A definition found by id in a deleted state is brought back only with Add
            ' permission. The push fails if its old name now belongs to another definition.
            If block.IsDeleted Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
              ' Name may be in deleted objects table.
              If context.Target.Manifest.FindName(block.DeletedName, ModelComponentType.InstanceDefinition, Guid.Empty) IsNot Nothing Then Return False
              ' An undeleted definition counts as created by this push, so it may be modified and
              ' is marked as tracked content.
              If Not context.Target.InstanceDefinitions.Undelete(block_index) Then Return False
              permit = True
              undelete = True
              Me.TrackContent(block, context.TrackingId)
            End If
          End If
        Else
          ' Without Find permission an existing definition is never reused. The name is made
          ' unique, based on the requested name when there is one, so a new definition is added.
          texname = If(texname.IsDefaultOrEmpty, context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(), context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(texname))
        End If
        If block_index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' Created empty, because both lists are still empty at this point. The geometry is
          ' filled in by the ModifyGeometry step further down.
          block_index = context.Target.InstanceDefinitions.Add(texname, String.Empty, Point3d.Origin, block_geometry, block_attributes)
          If block_index < 0 Then Return False
          permit = True
          block = context.Target.InstanceDefinitions(block_index)
          Me.TrackContent(block, context.TrackingId)
        End If
        ' Definitions that come from a reference model, or are linked and embedded or more, are
        ' left untouched. The push fails only when this is the primary push.
        If block_index >= 0 AndAlso permit Then
          If block.IsReference Then
            If context.Primary Then Return False
          ElseIf block.UpdateType >= InstanceDefinitionUpdateType.LinkedAndEmbedded Then
            If context.Primary Then Return False
          Else
            ' blockObjects is what will be written as geometry. It becomes Nothing when the
            ' geometry must come from a linked file, or when plane content must not overwrite an
            ' existing definition.
            Dim blockObjects = modelContent.Objects
            If modelContent.FilePath IsNot Nothing OrElse modelContent.UpdateType IsNot Nothing Then
              ' Try to push the external reference first
              Dim sourcePath = If(modelContent.FilePath, block.SourceArchive)
              Dim linkType = If(modelContent.UpdateType, block.UpdateType)
              ' Throw away geometry if external reference.
              If linkType = InstanceDefinitionUpdateType.Linked Then blockObjects = Nothing
              ' The source archive is changed only when the link type or path differs; paths
              ' compare ignoring case. A failed change aborts only for link types below
              ' LinkedAndEmbedded.
              If linkType <> block.UpdateType OrElse Not String.Equals(sourcePath, block.SourceArchive, StringComparison.OrdinalIgnoreCase) Then
                Dim fr = Rhino.FileIO.FileReference.CreateFromFullPath(sourcePath)
                If Not context.Target.InstanceDefinitions.ModifySourceArchive(block_index, fr, linkType, True) AndAlso linkType < InstanceDefinitionUpdateType.LinkedAndEmbedded Then Return False
              End If
              ' With no geometry to write, a definition linked to a file is reloaded from its
              ' source archive instead.
              If blockObjects Is Nothing AndAlso (linkType = InstanceDefinitionUpdateType.LinkedAndEmbedded OrElse linkType = InstanceDefinitionUpdateType.Linked) Then
                ' Already existing definition was linked to external reference.
                If block.ArchiveFileStatus > InstanceDefinitionArchiveFileStatus.NotALinkedInstanceDefinition Then
                  ' The nested-link flag passed on is the inverse of the definition's
                  ' SkipNestedLinkedDefinitions.
                  context.Target.InstanceDefinitions.UpdateLinkedInstanceDefinition(block_index, block.SourceArchive, Not block.SkipNestedLinkedDefinitions, True)
                End If
              End If
            End If
            ' The plane is recognised by reference identity with the shared Plane instance.
            Dim planeDefinition = ModelInstanceDefinition.Plane
            Dim isPlane As Boolean = modelContent Is planeDefinition
            ' An existing definition with other content keeps its geometry rather than being
            ' replaced by the plane lines.
            If isPlane AndAlso Not planeDefinition.IsSimilarOrEmpty(block) Then blockObjects = Nothing
            ' Tracked content was written by an earlier push with this tracking id, so its fields
            ' may be overwritten freely.
            Dim baked = IsContentTracked(block, context.TrackingId)
            ' A missing description, URL or URL description clears the value on a tracked
            ' definition but keeps the existing value on an untracked one. For example, Notes =
            ' Nothing on a tracked definition writes an empty description.
            Dim textnotes = If(modelContent.Notes, If(baked, String.Empty, block.Description))
            Dim texturl = If(modelContent.Url, If(baked, String.Empty, block.Url))
            Dim texturldesc = If(modelContent.UrlDescription, If(baked, String.Empty, block.UrlDescription))
            ' Modify is called only when name or one of the texts actually differs, avoiding a
            ' needless table change.
            If texname <> block.Name OrElse textnotes <> block.Description OrElse texturl <> block.Url OrElse texturldesc <> block.UrlDescription Then
              If Not context.Target.InstanceDefinitions.Modify(block_index, texname, textnotes, texturl, texturldesc, True) Then Return False
            End If
            Dim current_units = New ModelUnitSystem.Value(block.UnitSystem, Nothing)
            ' A default Value means leave the unit system alone. That is used for tracked
            ' definitions whose content has no units.
            Dim block_units = If(modelContent.Units, If(baked, New ModelUnitSystem.Value(), current_units))
            Dim block_scale = 1.0
            If block_units <> New ModelUnitSystem.Value AndAlso block_units <> current_units Then block.UnitSystem = block_units.ToNonCustomUnitSystem(block_scale)
            ' Units that only map to a standard system with an extra scale factor cannot be stored
            ' on the definition, so the push fails.
            If block_scale <> 1.0 Then Return False
            ' The target definition, converted back to model content, so its objects can be
            ' compared with the pushed ones.
            Dim curr As Model.ModelInstanceDefinition = block
            ' Tracked definitions are compared with the default equivalence and untracked ones
            ' with the looser alike equivalence, which decides whether geometry is rewritten.
            Dim equivalence = If(baked, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
            ' User text is written only when the content carries non-default user text.
            If Not modelContent.UserText.IsDefault Then block.SetUserStrings(modelContent.UserText)
            If Not equivalence.Equivalents(modelContent.Attribs.Objects, curr.Attribs.Objects) Then
              If blockObjects IsNot Nothing Then
                For Each obj In blockObjects
                  Dim obj_geometry As GeometryBase = Nothing
                  Dim obj_attributes As ObjectAttributes = Nothing
                  If Not context.Geometry(obj, obj_geometry, obj_attributes) Then Return False
                  ' Objects must be flagged as definition objects so they live inside the
                  ' definition rather than as standalone document objects.
                  obj_attributes.Mode = ObjectMode.InstanceDefinitionObject
                  ' The plane's two axes get their own linetype with width 2, so they stand out
                  ' from the grid lines.
                  If isPlane Then
                    If obj_attributes.Name = "X axis" OrElse obj_attributes.Name = "Y axis" Then
                      Dim ltype = New Rhino.DocObjects.Linetype() With {.Width = 2.0}
                      obj_attributes.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject
                      obj_attributes.SetCustomLinetype(ltype)
                    End If
                  End If
                  block_attributes.Add(obj_attributes)
                  block_geometry.Add(obj_geometry)
                Next
                ' undelete is reused from here on as "geometry must be rewritten". That happens
                ' when the counts differ, or when any object at the same index differs in
                ' attributes or geometry.
                undelete = Not (block.ObjectCount = blockObjects.Count)
                If Not undelete Then
                  Dim current_objects As RhinoObject() = block.GetObjects()
                  For idx = 0 To current_objects.Length - 1
                    If undelete Then Exit For
                    Dim obj As RhinoObject = current_objects(idx)
                    undelete = Not ModelObject.ModelContentEnabler.ObjectAttributesEquals(context.Target, block_attributes(idx), obj.Attributes) OrElse Not ModelObject.ModelContentEnabler.GeometryEquals(block_geometry(idx), obj.Geometry)
                  Next
                End If
              ElseIf baked AndAlso Not isPlane Then
                ' With no geometry to write, a tracked non-plane definition is emptied when its
                ' update type is static, or unspecified, which counts as static.
                undelete = (If(modelContent.UpdateType, InstanceDefinitionUpdateType.Static)) = InstanceDefinitionUpdateType.Static
              End If
              ' ModifyGeometry replaces every object in the definition with the collected lists.
              If undelete Then
                If Not context.Target.InstanceDefinitions.ModifyGeometry(block_index, block_geometry, block_attributes) Then Return False
              End If
            End If
          End If
        End If
        ' The id is returned as text for BakeGeometry and for reference resolution.
        externalId = If(block Is Nothing, Nothing, block.Id.ToString)
        Return block IsNot Nothing
      End Function
    End Class
#End Region

#Region "model content"
    ''' <summary>
    ''' Data record for a block definition. It serves for comparison, hashing, serialization and
    ''' freezing.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelComponentContent.Attributes : Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)
      ''' <summary>
      ''' Hashes only the object count, not the objects themselves. The file path is lowercased so
      ''' the hash matches the case-insensitive path comparison in Equivalents.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
            comparer.GetHashCode(Objects?.Count) Xor
            comparer.GetHashCode(Units) Xor
            comparer.GetHashCode(Url) Xor
            comparer.GetHashCode(UrlDescription) Xor
            comparer.GetHashCode(FilePath?.ToLower) Xor
            comparer.GetHashCode(UpdateType)
      End Function
      ''' <summary>
      ''' Routes general equality through Equivalents with the supplied comparer adapted to an
      ''' equivalence comparer.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, ModelInstanceDefinition.Attributes), comparer.AsEquivalenceComparer)
      End Function
      Private Overloads Function Equals(other As ModelInstanceDefinition.Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' File paths always compare ordinal and ignoring case, whatever the comparer. Every other
      ''' field uses the supplied comparer.
      ''' </summary>
      Friend Overloads Function Equivalents(other As ModelInstanceDefinition.Attributes, comparer As IEquivalenceComparer) As Boolean
        If MyBase.Equivalents(other, comparer) AndAlso
            comparer.Equivalents(Objects, other.Objects) AndAlso
            comparer.Equivalents(Units, other.Units) AndAlso
            comparer.Equivalents(Url, other.Url) AndAlso
            comparer.Equivalents(UrlDescription, other.UrlDescription) AndAlso
            String.Equals(FilePath, other.FilePath, StringComparison.OrdinalIgnoreCase) AndAlso
            comparer.Equivalents(UpdateType, other.UpdateType) Then Return True
        Return False
      End Function
      Private Function IEquivatable_Equivalents(other As ModelInstanceDefinition.Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function
      Friend Property Layer As String
      Public Property Objects As IReadOnlyList(Of ModelObject)
      Public Property Units As ModelUnitSystem.Value?
      Public Property Url As String
      Public Property UrlDescription As String
      Public Property FilePath As String
      Public Property UpdateType As InstanceDefinitionUpdateType?
      ''' <summary>
      ''' Lists only the fields that are set, one per line with a two-space indent. Blank entries
      ''' are dropped.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim ss = New System.Collections.Generic.List(Of String)()
        If Notes IsNot Nothing Then ss.Add("Description = " & Notes)
        If UrlDescription IsNot Nothing Then ss.Add("UrlDescription = " & UrlDescription)
        If Url IsNot Nothing Then ss.Add("Url = " & Url)
        If FilePath IsNot Nothing Then ss.Add("FilePath = " & FilePath)
        If UpdateType IsNot Nothing Then ss.Add($"UpdateType = {UpdateType}")
        If Objects IsNot Nothing Then ss.Add($"Objects = {Objects.Count}")
        Return String.Join(Environment.NewLine, From x In ss Where Not String.IsNullOrWhiteSpace(x) Select "  " & x)
      End Function
      Public Sub New()
      End Sub
      Public Overrides Function ToModelData() As ModelData
        Return New ModelInstanceDefinition(Me)
      End Function
      ''' <summary>
      ''' A null name gives Nothing. Otherwise an attributes record with only Path set.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As ModelInstanceDefinition.Attributes
        If path Is Nothing Then Return Nothing
        Return New ModelInstanceDefinition.Attributes() With {.Path = path}
      End Operator
      ''' <summary>
      ''' Copies name, user text, notes, URL fields, objects and units from a Rhino definition.
      ''' FilePath, UpdateType and Layer stay unset.
      ''' </summary>
      Friend Shared Function From(instanceDefinition As InstanceDefinition, Optional document As Rhino.RhinoDoc = Nothing) As ModelInstanceDefinition.Attributes
        If instanceDefinition Is Nothing Then Return Nothing
        Dim newAttribs As New Attributes() With {.Path = ModelContentName.From(instanceDefinition)}
        ' A definition with no user strings gets the shared empty user text rather than a new
        ' empty instance.
        newAttribs.UserText = If(instanceDefinition.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(instanceDefinition.GetUserStrings))
        newAttribs.Notes = instanceDefinition.Description
        newAttribs.Url = instanceDefinition.Url
        newAttribs.UrlDescription = instanceDefinition.UrlDescription
        ' Each object is converted through the ModelObject conversion and the results are stored
        ' as an array.
        newAttribs.Objects = (From obj As RhinoObject In instanceDefinition.GetObjects Select CType(obj, ModelObject)).ToArray
        newAttribs.Units = New ModelUnitSystem.Value(instanceDefinition.UnitSystem, Nothing)
        Return newAttribs
      End Function
      ''' <summary>
      ''' The base fields are written first and nothing more is written if that fails. ReadData
      ''' reads the same keys in the same order.
      ''' </summary>
      Protected Overloads Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "Objects", Objects)
        ModelData.WriteChunk(writer, "Units", Units)
        ModelData.Write(writer, "Url", Url)
        ModelData.Write(writer, "UrlDescription", UrlDescription)
        ModelData.Write(writer, "FilePath", FilePath)
        ModelData.Write(writer, "UpdateType", UpdateType)
        Return True
      End Function
      Protected Overloads Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "Objects", Objects)
        ModelData.ReadChunk(reader, "Units", Units)
        ModelData.Read(reader, "Url", Url)
        ModelData.Read(reader, "UrlDescription", UrlDescription)
        ModelData.Read(reader, "FilePath", FilePath)
        ModelData.Read(reader, "UpdateType", UpdateType)
        Return True
      End Function
      ''' <summary>
      ''' Freezes the record and each contained object.
      ''' </summary>
      Protected Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Dim frozen As ModelInstanceDefinition.Attributes = DirectCast(MyBase.AsFrozen, ModelInstanceDefinition.Attributes)
        ' True when the base freeze already returned a separate copy. This is passed to
        ' CloneOnWrite along with the frozen record.
        Dim clone As Boolean = Not ReferenceEquals(frozen, Me)
        If Objects IsNot Nothing Then
          For i = 0 To Objects.Count - 1
            Dim obj = DirectCast(frozen.Objects(i)?.AsFrozen(True), ModelObject)
            ' An object slot is replaced only when freezing produced a different instance. The
            ' object list is written through IList, so it must be a writable list such as an
            ' array.
            If Not ReferenceEquals(frozen.Objects(i), obj) Then DirectCast(CloneOnWrite(clone, frozen).Objects, IList(Of ModelObject))(i) = obj
          Next
        End If
        Return frozen
      End Function
    End Class
#End Region

  End Class
End Namespace
