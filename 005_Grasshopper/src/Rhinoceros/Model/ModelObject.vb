' Wraps a Rhino document object as Grasshopper model content. Its fields live in the nested
' Attributes record: geometry goo, layer, visibility, display, drafting, render, section style,
' frame and URL. Records come from Rhino objects through Attributes.From or from loose values
' through Cast, and the outer class exposes their fields read-only. ToEffectiveAttributes resolves
' by-layer and by-parent settings through the Effective* helpers, and Explode turns geometry into
' child objects that copy the parent's attributes. To write an object into a document,
' ModelContentEnabler, or ModelLightEnabler for lights, calls PushGeometry, which calls
' PushAttributes to fill the context's ObjectAttributes; the enabler then adds, replaces or
' modifies the Rhino object.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Display
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Rhino
Imports Rhino.Collections
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization

Namespace Grasshopper.Rhinoceros.Model

  ''' <summary>Defines a rhino object.</summary>
  <TypeName("Model Object")>
  <TypeDescription("Rhino model object")>
  Public NotInheritable Class ModelObject : Inherits ModelComponentContent
    Implements IGH_BakeAwareData, IGH_PushAwareContentGeometry, IGH_PreviewData, IGH_PreviewMeshData, IGH_RenderAwareData

    ''' <summary>Casts this object to an <see cref="Attributes" /> instance.</summary>
    ''' <returns></returns>
    Public Function ToAttributes() As Attributes
      ' Returns a clone, so callers such as the explode helpers can change the copy without
      ' altering the record this object holds.
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Narrows the base Attribs to the derived Attributes type. The DirectCast relies on every
    ''' constructor here handing the base a ModelObject.Attributes instance.
    ''' </summary>
    Protected Friend Overloads Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' One empty record shared by the parameterless and Guid constructors and returned as
    ''' DefaultAttributes. Changing it in place would change every default-constructed object at
    ''' once.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#Region "properties"

    Public Overrides ReadOnly Property TypeName As String
      Get
        ' For example, curve goo yields "Model " followed by the goo's own type name. When
        ' HasGeometry is False, either because there is no geometry or because it is a phantom
        ' instance reference, the base type name is used instead.
        Return If(Attribs.HasGeometry, $"Model {Attribs.Geometry.TypeName}", MyBase.TypeName)
      End Get
    End Property

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' Tests Attribs.Geometry directly rather than HasGeometry, so a phantom instance reference
        ' is judged by its own IsValid. An object that has only attributes and no geometry is
        ' invalid.
        Return (Attribs.Geometry IsNot Nothing) AndAlso Attribs.Geometry.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Base-class reasons take priority. A missing geometry is reported next, and only then is the
    ''' geometry's own reason returned.
    ''' </summary>
    Protected Overrides ReadOnly Property IsValidWhyNot As String
      Get
        Dim str = MyBase.IsValidWhyNot
        If Not String.IsNullOrEmpty(str) Then Return str
        Dim geo = Attribs.Geometry
        If geo Is Nothing Then Return TypeName + " has no geometry."
        Return geo.IsValidWhyNot
      End Get
    End Property

    ''' <summary>
    ''' Select Case on GetType compares exact runtime types, so a subclass of a listed goo type
    ''' matches no case and falls to Case Else. There, only annotation-derived goo is recognised;
    ''' everything else becomes Phantom.
    ''' </summary>
    Public ReadOnly Property ObjectType As ObjectType
      Get
        Dim geo As IGH_GeometricGoo = Attribs.Geometry
        If geo Is Nothing Then Return ObjectType.None

        Select Case geo.GetType()
          Case GetType(GH_Point)
            Return ObjectType.Point
          Case GetType(GH_PointCloud)
            Return ObjectType.PointSet
          Case GetType(GH_Curve)
            Return ObjectType.Curve
          Case GetType(GH_Surface)
            Return ObjectType.Surface
          Case GetType(GH_Brep)
            Return ObjectType.Brep
          Case GetType(GH_Mesh)
            Return ObjectType.Mesh
          Case GetType(GH_TextDot)
            Return ObjectType.TextDot
          Case GetType(GH_DetailView)
            Return ObjectType.Detail
          Case GetType(GH_Hatch)
            Return ObjectType.Hatch
          Case GetType(GH_SubD)
            Return ObjectType.SubD
          Case GetType(GH_Extrusion)
            Return ObjectType.Extrusion
          Case GetType(GH_Light)
            Return ObjectType.Light
          Case GetType(GH_InstanceReference)
            ' An instance reference to the phantom definition makes HasGeometry False, so it
            ' reports Phantom rather than InstanceReference.
            Return If(Attribs.HasGeometry, ObjectType.InstanceReference, ObjectType.Phantom)
          Case GetType(GH_Plane)
            ' Plane goo maps to InstanceReference, matching the Geometry setter, which stores
            ' planes as references to the plane instance definition.
            Return ObjectType.InstanceReference
          Case GetType(GH_ClippingPlane)
            Return ObjectType.ClipPlane
          Case Else
            ' The TypeOf test catches every GH_AnnotationBase subclass (text, leaders, dimensions,
            ' centermarks), none of which has its own case above.
            If TypeOf geo Is GH_AnnotationBase Then Return ObjectType.Annotation
            Return ObjectType.Phantom
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Returns the goo's ObjRef only when it points into a live document and both the document
    ''' serial number and the object id match the RuntimeId stored in the attributes. Any mismatch,
    ''' missing reference or missing RuntimeId yields Nothing.
    ''' </summary>
    Private ReadOnly Property GeometryRef As ObjRef
      Get
        Dim objRef As ObjRef = TryCast(Attribs.Geometry, IGH_GeometricGooWithObjRef)?.GetObjRef()
        If objRef?.Document Is Nothing Then Return Nothing
        If Not Attribs.RuntimeId.HasValue Then Return Nothing
        Dim id = Attribs.RuntimeId.Value
        If objRef.Document.RuntimeSerialNumber <> id.ContainerId Then Return Nothing
        If objRef.ObjectId <> id.ContentId Then Return Nothing
        Return objRef
      End Get
    End Property

    ''' <summary>
    ''' Hands out geometry that the caller can modify. When the goo is a live reference to this
    ''' object's document object, it is duplicated; otherwise GeometryForWrite rebuilds a fresh goo
    ''' of the same type. Any exception on either path turns into Nothing.
    ''' </summary>
    <Browsable(False)>
    Friend ReadOnly Property Geometry As IGH_GeometricGoo
      Get
        Try
          If Not Attribs.HasGeometry Then Return Nothing

          ' The Using block disposes the ObjRef that GeometryRef returns, whether or not the
          ' duplicate branch is taken.
          Using objRef As ObjRef = GeometryRef
            If objRef IsNot Nothing Then Return Attribs.Geometry?.DuplicateGeometry()
          End Using
          Return Attribs.GeometryForWrite()
        Catch
          Return Nothing
        End Try
      End Get
    End Property

    ''' <summary>
    ''' These read-only properties pass attribute fields straight through. A Nothing value means the
    ''' object does not specify that group; ToEffectiveAttributes and PushAttributes treat that case
    ''' separately.
    ''' </summary>
    Public ReadOnly Property Layer As ModelLayer
      Get
        Return Attribs.Layer
      End Get
    End Property

    Public ReadOnly Property Visibility As ObjectVisibility
      Get
        Return Attribs.Visibility
      End Get
    End Property

    Public ReadOnly Property Display As ObjectDisplay
      Get
        Return Attribs.Display
      End Get
    End Property

    Public ReadOnly Property Drafting As ObjectDrafting
      Get
        Return Attribs.Drafting
      End Get
    End Property

    Public ReadOnly Property Render As ObjectRender
      Get
        Return Attribs.Render
      End Get
    End Property

    Public ReadOnly Property SectionStyle As Nullable(Of ObjectSectionStyle.Value)
      Get
        Return Attribs.SectionStyle
      End Get
    End Property

    Public ReadOnly Property Url As String
      Get
        Return Attribs.Url
      End Get
    End Property

    ''' <summary>
    ''' When set, TryGetPlane uses this frame ahead of any plane derived from the geometry, and
    ''' PushAttributes writes it as the Rhino object frame.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Frame As Nullable(Of Plane)
      Get
        Return Attribs.Frame
      End Get
    End Property

    ''' <summary>
    ''' Returns BoundingBox.Empty when there is no geometry, so callers can union boxes without a
    ''' null check.
    ''' </summary>
    Public Overloads Function GetBoundingBox(xform As Transform) As BoundingBox
      Return If(Attribs.Geometry Is Nothing, Rhino.Geometry.BoundingBox.Empty, Attribs.Geometry.GetBoundingBox(xform))
    End Function

    <Browsable(False)>
    Public Overloads ReadOnly Property BoundingBox As BoundingBox
      Get
        ' Same empty fallback as GetBoundingBox; TryGetPlane relies on it, rejecting the invalid
        ' empty box before building a gumball from it.
        Return If(Attribs.Geometry Is Nothing, Rhino.Geometry.BoundingBox.Empty, Attribs.Geometry.Boundingbox)
      End Get
    End Property

#End Region

#Region "constructors"

    Public Sub New()
      ' Shares the single default record, which holds no geometry; the object is therefore invalid
      ' until replaced.
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>Constructs a model object from a Rhino object.</summary>
    ''' <param name="rhinoObject">The Rhino object.</param>
    Public Sub New(rhinoObject As RhinoObject)
      ' From prefers the Rhino object's own document over the Nothing passed here, so layer and
      ' style lookups still resolve against that document.
      MyBase.New(Attributes.From(rhinoObject, Nothing))
    End Sub

    ''' <summary>Constructs a model object from a ObjectAttributes.</summary>
    ''' <param name="document">The document.</param>
    ''' <param name="objectAttributes">The object attributes.</param>
    Public Sub New(document As RhinoDoc, objectAttributes As ObjectAttributes)
      ' The geometry is read back through an ObjRef built from objectAttributes.ObjectId, so that
      ' id must name an object in the given document.
      MyBase.New(Attributes.From(document, objectAttributes, GH_Convert.ObjRefToGeometry(New ObjRef(document, objectAttributes.ObjectId))))
    End Sub

    ''' <summary>Constructs a model object from a ObjectAttributes and GeometryBase.</summary>
    ''' <param name="document">The document.</param>
    ''' <param name="objectAttributes">The object attributes.</param>
    ''' <param name="geometry">The geometry.</param>
    Public Sub New(document As RhinoDoc, objectAttributes As ObjectAttributes, geometry As GeometryBase)
      MyBase.New(Attributes.From(document, objectAttributes, geometry))
    End Sub

    Public Sub New(id As Guid)
      ' Uses the shared default attributes and passes the id to the base constructor; no geometry
      ' is attached.
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

#Region "effective attributes"

    ''' <summary>
    ''' Starts from a clone and swaps the layer for the effective one. It then replaces each render,
    ''' display, drafting and section setting whose source is not "from object" with the value
    ''' resolved by the matching Effective* method. In parents the immediate parent is last and the
    ''' outermost ancestor first.
    ''' </summary>
    Friend Function ToEffectiveAttributes(Optional parents As IReadOnlyList(Of ModelObject) = Nothing, Optional sectioner As ModelObject = Nothing) As Attributes
      Dim effective = ToAttributes()
      effective.Layer = EffectiveLayer(parents)

      ' A missing Render group is treated as ObjectRender.ByLayer, so an object with no render
      ' settings still gets its material resolved. The IsNot Nothing check guards that fallback.
      Dim objectRender = If(effective.Render, Global.Grasshopper.Rhinoceros.Render.ObjectRender.ByLayer)
      If objectRender IsNot Nothing Then
        ' An object-sourced material is already concrete and is left as is; only inherited sources
        ' are resolved and written into a copied render group.
        If objectRender.Material.HasValue AndAlso objectRender.Material.Value.Source <> ObjectMaterialSource.MaterialFromObject Then
          Dim renderAttributes = objectRender.ToAttributes()
          renderAttributes.Material = CType(EffectiveRenderMaterial(parents), ObjectRenderMaterial.Value)
          effective.Render = CType(renderAttributes, ObjectRender)
        End If
      End If

      ' Display follows the same pattern as render. A missing group counts as ByLayer, and only a
      ' non-object color source triggers resolution through EffectiveDisplayColor.
      Dim objectDisplay = If(effective.Display, Global.Grasshopper.Rhinoceros.Display.ObjectDisplay.ByLayer)
      If objectDisplay IsNot Nothing Then
        If objectDisplay.Color.HasValue AndAlso objectDisplay.Color.Value.Source <> ObjectColorSource.ColorFromObject Then
          Dim displayAttributes = objectDisplay.ToAttributes()
          displayAttributes.Color = CType(EffectiveDisplayColor(parents), ObjectDisplayColor.Value)
          effective.Display = CType(displayAttributes, ObjectDisplay)
        End If
      End If

      Dim objectDrafting = If(effective.Drafting, Global.Grasshopper.Rhinoceros.Drafting.ObjectDrafting.ByLayer)
      If objectDrafting IsNot Nothing Then
        ' The three drafting parts are tested separately, so only the inherited ones are
        ' overwritten. For example, an object-sourced linetype survives while a layer-sourced plot
        ' color is replaced by the layer's drafting color.
        Dim inheritsColor = objectDrafting.Color.HasValue AndAlso objectDrafting.Color.Value.Source <> ObjectPlotColorSource.PlotColorFromObject
        Dim inheritsLinetype = objectDrafting.Linetype.HasValue AndAlso objectDrafting.Linetype.Value.Source <> ObjectLinetypeSource.LinetypeFromObject
        Dim inheritsLineWidth = objectDrafting.LineWidth.HasValue AndAlso objectDrafting.LineWidth.Value.Source <> ObjectPlotWeightSource.PlotWeightFromObject
        If inheritsColor OrElse inheritsLinetype OrElse inheritsLineWidth Then
          Dim draftingAttributes = objectDrafting.ToAttributes()
          If inheritsColor Then
            draftingAttributes.Color = CType(EffectiveDraftingColor(parents), ObjectDraftingColor.Value)
          End If
          If inheritsLinetype Then
            draftingAttributes.Linetype = CType(EffectiveDraftingLinetype(parents), ObjectDraftingLinetype.Value)
          End If
          If inheritsLineWidth Then
            draftingAttributes.LineWidth = CType(EffectiveDraftingLineWidth(parents), ObjectDraftingLineWidth.Value)
          End If
          effective.Drafting = CType(draftingAttributes, ObjectDrafting)
        End If
      End If

      ' A missing section style is treated as ByLayer. The sectioner is passed along so that a
      ' from-sectioner source can resolve.
      Dim sectionStyleValue = effective.SectionStyle.GetValueOrDefault(ObjectSectionStyle.Value.ByLayer)
      If sectionStyleValue.Source <> ObjectSectionAttributesSource.FromObject Then
        effective.SectionStyle = CType(EffectiveSectionStyle(parents, sectioner), ObjectSectionStyle.Value)
      End If

      Return effective
    End Function

    ''' <summary>
    ''' The immediate parent is the last entry; for parents {A, B, C} this returns C. An empty or
    ''' Nothing list returns Nothing, which ends the by-parent recursion.
    ''' </summary>
    Private Shared Function ImmediateParent(parents As IReadOnlyList(Of ModelObject)) As ModelObject
      If parents Is Nothing OrElse parents.Count = 0 Then Return Nothing
      Return parents(parents.Count - 1)
    End Function

    ''' <summary>
    ''' Returns every entry except the last. For {A, B, C} the array bound is Count - 2 = 1, giving
    ''' {A, B}. With fewer than two entries it returns Nothing, so the immediate parent resolves
    ''' with no parents of its own.
    ''' </summary>
    Private Shared Function Ancestors(parents As IReadOnlyList(Of ModelObject)) As IReadOnlyList(Of ModelObject)
      If parents Is Nothing OrElse parents.Count < 2 Then Return Nothing

      Dim ancestorList(parents.Count - 2) As ModelObject
      For i As Integer = 0 To parents.Count - 2
        ancestorList(i) = parents(i)
      Next
      Return ancestorList
    End Function

    ''' <summary>
    ''' The parents argument is not consulted: the result is the object's own layer, or the default
    ''' for its object type from GetDefaultLayer.
    ''' </summary>
    Friend Function EffectiveLayer(Optional parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelLayer
      Return If(Layer, GetDefaultLayer())
    End Function

    ''' <summary>
    ''' Returns True as soon as either the visibility or the layer says hidden. Otherwise it returns
    ''' the last value read: the layer's flag if a layer is set, else the visibility's. For example,
    ''' visibility Hidden=False with no layer gives False, and no visibility and no layer gives
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property EffectiveHidden As Boolean?
      Get
        Dim hidden As Boolean?
        If Visibility IsNot Nothing Then hidden = Visibility.Hidden
        If hidden.GetValueOrDefault() Then Return True

        If Layer IsNot Nothing Then hidden = Layer.Hidden
        If hidden.GetValueOrDefault() Then Return True

        Return hidden
      End Get
    End Property

    ''' <summary>
    ''' Resolves Locked the same way as EffectiveHidden: True wins from either source, otherwise the
    ''' layer's value when a layer exists, else the visibility's.
    ''' </summary>
    Friend ReadOnly Property EffectiveLocked As Boolean?
      Get
        Dim locked As Boolean?
        If Visibility IsNot Nothing Then locked = Visibility.Locked
        If locked.GetValueOrDefault() Then Return True

        If Layer IsNot Nothing Then locked = Layer.Locked
        If locked.GetValueOrDefault() Then Return True

        Return locked
      End Get
    End Property

    ''' <summary>
    ''' Starts from ARGB 0 and picks a value by the display color source. A missing Display or Color
    ''' makes the source the enum default, so that case decides. Each branch falls back to ARGB 0
    ''' when its source cannot be resolved.
    ''' </summary>
    Friend Function EffectiveDisplayColor(Optional parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelColor
      Dim displayColor = ModelColor.FromArgb(0)

      Select Case (Display?.Color?.Source).GetValueOrDefault()
        Case ObjectColorSource.ColorFromLayer
          displayColor = If(EffectiveLayer(parents)?.DisplayColor, ModelColor.FromArgb(0))
        Case ObjectColorSource.ColorFromObject
          displayColor = Display.Color.Value.Color
        Case ObjectColorSource.ColorFromMaterial
          ' Uses the display color of the effective render material. A material without a display
          ' color gives ARGB 0.
          Dim materialColor = EffectiveRenderMaterial(parents)?.DisplayColor
          displayColor = If(materialColor.HasValue, CType(materialColor.Value, ModelColor), ModelColor.FromArgb(0))
        Case ObjectColorSource.ColorFromParent
          ' Recurses into the immediate parent, passing the remaining ancestors. With parents {A,
          ' B}, B resolves against {A}; if B also defers to its parent, A resolves against
          ' Nothing, and a further from-parent on A ends at ARGB 0.
          displayColor = If(ImmediateParent(parents)?.EffectiveDisplayColor(Ancestors(parents)), ModelColor.FromArgb(0))
      End Select

      Return displayColor
    End Function

    ''' <summary>
    ''' Resolves the plot color like EffectiveDisplayColor. The from-display source delegates to
    ''' EffectiveDisplayColor with the same parents, so it can itself end up at the layer, material
    ''' or a parent.
    ''' </summary>
    Friend Function EffectiveDraftingColor(Optional parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelColor
      Dim draftingColor = ModelColor.FromArgb(0)

      Select Case (Drafting?.Color?.Source).GetValueOrDefault()
        Case ObjectPlotColorSource.PlotColorFromLayer
          draftingColor = If(EffectiveLayer(parents)?.DraftingColor, ModelColor.FromArgb(0))
        Case ObjectPlotColorSource.PlotColorFromObject
          draftingColor = Drafting.Color.Value.Color
        Case ObjectPlotColorSource.PlotColorFromDisplay
          draftingColor = EffectiveDisplayColor(parents)
        Case ObjectPlotColorSource.PlotColorFromParent
          draftingColor = If(ImmediateParent(parents)?.EffectiveDraftingColor(Ancestors(parents)), ModelColor.FromArgb(0))
      End Select

      Return draftingColor
    End Function

    ''' <summary>
    ''' Resolves the linetype by its source, with ModelLinetype.Unset as the fallback for every
    ''' unresolved branch, including an object source that holds no linetype.
    ''' </summary>
    Friend Function EffectiveDraftingLinetype(Optional parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelLinetype
      Dim linetype = ModelLinetype.Unset

      Select Case (Drafting?.Linetype?.Source).GetValueOrDefault()
        Case ObjectLinetypeSource.LinetypeFromLayer
          linetype = If(EffectiveLayer(parents)?.Linetype, ModelLinetype.Unset)
        Case ObjectLinetypeSource.LinetypeFromObject
          linetype = If(Drafting.Linetype.Value.Linetype, ModelLinetype.Unset)
        Case ObjectLinetypeSource.LinetypeFromParent
          linetype = If(ImmediateParent(parents)?.EffectiveDraftingLinetype(Ancestors(parents)), ModelLinetype.Unset)
      End Select

      Return linetype
    End Function

    ''' <summary>
    ''' Falls back to the width of ObjectDraftingLineWidth.Default whenever the layer or parent
    ''' gives nothing. An object source returns its own stored width.
    ''' </summary>
    Friend Function EffectiveDraftingLineWidth(Optional parents As IReadOnlyList(Of ModelObject) = Nothing) As Double
      Dim width As Double = ObjectDraftingLineWidth.Default.Width.Value

      Select Case (Drafting?.LineWidth?.Source).GetValueOrDefault()
        Case ObjectPlotWeightSource.PlotWeightFromLayer
          width = If(EffectiveLayer(parents)?.LineWeight, ObjectDraftingLineWidth.Default.Width.Value)
        Case ObjectPlotWeightSource.PlotWeightFromObject
          width = Drafting.LineWidth.Value.Width
        Case ObjectPlotWeightSource.PlotWeightFromParent
          width = If(ImmediateParent(parents)?.EffectiveDraftingLineWidth(Ancestors(parents)), ObjectDraftingLineWidth.Default.Width.Value)
      End Select

      Return width
    End Function

    ''' <summary>
    ''' Resolves the render material by its source, with ModelRenderMaterial.Unset as the fallback.
    ''' EffectiveDisplayColor reuses this result for material-sourced colors.
    ''' </summary>
    Friend Function EffectiveRenderMaterial(Optional parents As IReadOnlyList(Of ModelObject) = Nothing) As ModelRenderMaterial
      Dim material = ModelRenderMaterial.Unset

      Select Case (Render?.Material?.Source).GetValueOrDefault()
        Case ObjectMaterialSource.MaterialFromLayer
          material = If(EffectiveLayer(parents)?.Material, ModelRenderMaterial.Unset)
        Case ObjectMaterialSource.MaterialFromObject
          material = If(Render.Material.Value.Material, ModelRenderMaterial.Unset)
        Case ObjectMaterialSource.MaterialFromParent
          material = If(ImmediateParent(parents)?.EffectiveRenderMaterial(Ancestors(parents)), ModelRenderMaterial.Unset)
      End Select

      Return material
    End Function

    ''' <summary>
    ''' The from-sectioner case asks the sectioner with no parents and no sectioner of its own. A
    ''' sectioner whose style is itself from-parent or from-sectioner therefore resolves to
    ''' ModelSectionStyle.Default instead of recursing further.
    ''' </summary>
    Friend Function EffectiveSectionStyle(Optional parents As IReadOnlyList(Of ModelObject) = Nothing, Optional sectioner As ModelObject = Nothing) As ModelSectionStyle
      Dim style = ModelSectionStyle.Default

      Select Case (SectionStyle?.Source).GetValueOrDefault()
        Case ObjectSectionAttributesSource.FromLayer
          style = If(EffectiveLayer(parents)?.SectionStyle, ModelSectionStyle.Default)
        Case ObjectSectionAttributesSource.FromObject
          style = If(SectionStyle?.SectionStyle, ModelSectionStyle.Default)
        Case ObjectSectionAttributesSource.FromParent
          style = If(ImmediateParent(parents)?.EffectiveSectionStyle(Ancestors(parents), sectioner), ModelSectionStyle.Default)
        Case ObjectSectionAttributesSource.FromSectioner
          style = If(sectioner?.EffectiveSectionStyle(Nothing, Nothing), ModelSectionStyle.Default)
      End Select

      Return style
    End Function

#End Region

#Region "explode"

    ''' <summary>
    ''' Chooses an explode routine by ObjectType. Points, surfaces, lights, text dots, details,
    ''' clipping planes and phantoms yield nothing. Each helper yields Attributes records, which the
    ''' widening CType operator turns into new ModelObjects, each copying the parent's attributes
    ''' with new geometry.
    ''' </summary>
    Friend Function Explode(recursive As Boolean) As IEnumerable(Of ModelObject)
      Select Case ObjectType
        Case ObjectType.PointSet : Return ExplodePointSet(Me, recursive)
        Case ObjectType.Curve : Return ExplodeCurve(Me, DirectCast(Attribs.Geometry, GH_Curve).Value, recursive)
        Case ObjectType.Extrusion : Return ExplodeExtrusion(Me, recursive)
        Case ObjectType.Brep : Return ExplodeBrep(Me, DirectCast(Attribs.Geometry, GH_Brep).Value, recursive)
        Case ObjectType.SubD : Return ExplodeSubD(Me, recursive)
        Case ObjectType.Mesh : Return ExplodeMesh(Me, recursive)
        Case ObjectType.Hatch : Return ExplodeHatch(Me, DirectCast(Attribs.Geometry, GH_Hatch).Value, recursive)
        Case ObjectType.Annotation : Return ExplodeAnnotation(Me, DirectCast(Attribs.Geometry, GH_AnnotationBase).Value, recursive)
        Case ObjectType.InstanceReference : Return ExplodeInstanceReference(Me, DirectCast(Attribs.Geometry, GH_InstanceReference).Value, recursive)
        Case Else : Return Array.Empty(Of ModelObject)()
      End Select
    End Function

    ''' <summary>
    ''' Yields one point object per cloud item. Hidden flags become Visibility.Hidden, and non-empty
    ''' colors become an object-sourced display color. Normals become a frame when non-zero, plus a
    ''' "Normal" user-text entry even when zero. Point values become a "Value" entry unless they are
    ''' NaN.
    ''' </summary>
    Private Shared Iterator Function ExplodePointSet(modelObject As ModelObject, recursive As Boolean) As IEnumerable(Of ModelObject)
      Dim pointCloud = DirectCast(modelObject.Attribs.Geometry, GH_PointCloud).Value
      If pointCloud Is Nothing Then Return

      Dim containsColors = pointCloud.ContainsColors
      Dim containsHiddenFlags = pointCloud.ContainsHiddenFlags
      Dim containsNormals = pointCloud.ContainsNormals
      Dim containsPointValues = pointCloud.ContainsPointValues

      For Each pointCloudItem In pointCloud
        Dim attributes = modelObject.ToAttributes()
        ' Clears RuntimeId so each piece is not identified with the source Rhino object when it is
        ' pushed or referenced.
        attributes.RuntimeId = Nothing
        attributes.Geometry = New GH_Point(pointCloudItem.Location)

        ' Copy hidden flag.
        If containsHiddenFlags Then
          ' Reuses the inherited visibility settings when present, so only the Hidden flag changes
          ' on the copy.
          Dim visibility = If(attributes.Visibility?.ToAttributes(), New ObjectVisibility.Attributes())
          visibility.Hidden = pointCloudItem.Hidden
          attributes.Visibility = CType(visibility, ObjectVisibility)
        End If

        ' Copy color.
        If containsColors Then
          ' An empty color means this item has no color of its own, so the parent's display
          ' settings are kept unchanged.
          If Not pointCloudItem.Color.IsEmpty Then
            Dim display = If(attributes.Display?.ToAttributes(), New ObjectDisplay.Attributes())
            display.Color = New ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, CType(pointCloudItem.Color, ModelColor))
            attributes.Display = CType(display, ObjectDisplay)
          End If
        End If

        ' Copy normal to points.
        If containsNormals Then
          If Not pointCloudItem.Normal.IsZero Then
            attributes.Frame = New Plane(pointCloudItem.Location, pointCloudItem.Normal)
          End If
          attributes.UserText += {New KeyValuePair(Of String, String)("Normal", pointCloudItem.Normal.ToString())}
        End If

        ' Copy value to points.
        If containsPointValues AndAlso Not Double.IsNaN(pointCloudItem.PointValue) Then
          ' The "R" round-trip format with the invariant culture writes the double so it parses
          ' back to the same value on any locale.
          attributes.UserText += {New KeyValuePair(Of String, String)("Value", pointCloudItem.PointValue.ToString("R", CultureInfo.InvariantCulture))}
        End If

        Yield attributes
      Next
    End Function

    ''' <summary>
    ''' A PolyCurve exploded non-recursively uses PolyCurve.Explode, one level of segments. Every
    ''' other case, including recursive explosion of a PolyCurve, uses Curve.DuplicateSegments. Each
    ''' segment becomes its own curve object.
    ''' </summary>
    Private Shared Iterator Function ExplodeCurve(modelObject As ModelObject, curve As Curve, recursive As Boolean) As IEnumerable(Of ModelObject)
      If curve Is Nothing Then Return
      If Not recursive AndAlso TypeOf curve Is PolyCurve Then
        For Each seg In DirectCast(curve, PolyCurve).Explode()
          Dim attributes = modelObject.ToAttributes()
          attributes.RuntimeId = Nothing
          attributes.Geometry = New GH_Curve(seg)
          Yield attributes
        Next
      Else
        For Each seg In curve.DuplicateSegments()
          Dim attributes = modelObject.ToAttributes()
          attributes.RuntimeId = Nothing
          attributes.Geometry = New GH_Curve(seg)
          Yield attributes
        Next
      End If
    End Function

    ''' <summary>
    ''' The extrusion is converted to a Brep through its Surface form. ToArray runs the lazy face
    ''' iterator to the end before the Using block disposes that temporary Brep.
    ''' </summary>
    Private Shared Function ExplodeExtrusion(modelObject As ModelObject, recursive As Boolean) As IEnumerable(Of ModelObject)
      Using b = CType(DirectCast(modelObject.Attribs.Geometry, GH_Extrusion).Value, Surface)?.ToBrep()
        Return ExplodeBrep(modelObject, b, recursive).ToArray()
      End Using
    End Function

    Private Shared Iterator Function ExplodeBrep(modelObject As ModelObject, brep As Brep, recursive As Boolean) As IEnumerable(Of ModelObject)
      If brep Is Nothing Then Return

      ' Each face becomes a separate surface object through DuplicateFace. A non-empty per-face
      ' color is carried over as an object-sourced display color, so coloured faces keep their
      ' look after exploding.
      For Each face In If(DirectCast(brep?.Faces, IEnumerable(Of BrepFace)), Array.Empty(Of BrepFace)())
        Dim attributes = modelObject.ToAttributes()
        attributes.RuntimeId = Nothing
        attributes.Geometry = New GH_Surface(face.DuplicateFace(False))

        ' Copy per face color.
        If Not face.PerFaceColor.IsEmpty Then
          Dim display = If(attributes.Display?.ToAttributes(), New ObjectDisplay.Attributes())
          display.Color = New ObjectDisplayColor.Value(ObjectColorSource.ColorFromObject, CType(face.PerFaceColor, ModelColor))
          attributes.Display = CType(display, ObjectDisplay)
        End If

        Yield attributes
      Next
    End Function

    ''' <summary>
    ''' Converts the SubD to a temporary Brep and explodes its faces. As with extrusions, ToArray
    ''' finishes the enumeration before the Brep is disposed.
    ''' </summary>
    Private Shared Function ExplodeSubD(modelObject As ModelObject, recursive As Boolean) As IEnumerable(Of ModelObject)
      Using b = DirectCast(modelObject.Attribs.Geometry, GH_SubD).Value?.ToBrep()
        Return ExplodeBrep(modelObject, b, recursive).ToArray()
      End Using
    End Function

    ''' <summary>
    ''' Splits the mesh into disjoint pieces. When recursive, each piece is further split at
    ''' unwelded edges, so a single connected mesh with creases can still produce several objects.
    ''' </summary>
    Private Shared Iterator Function ExplodeMesh(modelObject As ModelObject, recursive As Boolean) As IEnumerable(Of ModelObject)
      Dim mesh = DirectCast(modelObject.Attribs.Geometry, GH_Mesh).Value
      If mesh Is Nothing Then Return

      For Each part In mesh.SplitDisjointPieces()
        If recursive Then
          For Each piece In part.ExplodeAtUnweldedEdges()
            Dim attributes = modelObject.ToAttributes()
            attributes.RuntimeId = Nothing
            attributes.Geometry = New GH_Mesh(piece)
            Yield attributes
          Next
        Else
          Dim attributes = modelObject.ToAttributes()
          attributes.RuntimeId = Nothing
          attributes.Geometry = New GH_Mesh(part)
          Yield attributes
        End If
      Next
    End Function

    ''' <summary>
    ''' Patterns with lines yield one LineCurve object per hatch line from the goo's Lines. Patterns
    ''' without lines produce a single Brep of the hatch region. A hatch with no value or no pattern
    ''' yields nothing.
    ''' </summary>
    Private Shared Iterator Function ExplodeHatch(modelObject As ModelObject, hatch As Hatch, recursive As Boolean) As IEnumerable(Of ModelObject)
      Dim ghHatch = DirectCast(modelObject.Attribs.Geometry, GH_Hatch)
      If ghHatch.Value Is Nothing OrElse ghHatch.Pattern Is Nothing Then Return
      If If(ghHatch.Pattern.Lines?.Count, 0) > 0 Then
        For Each line In ghHatch.Lines
          Dim attributes = modelObject.ToAttributes()
          attributes.RuntimeId = Nothing
          attributes.Geometry = New GH_Curve(New LineCurve(line))
          Yield attributes
        Next
      Else
        Dim attributes = modelObject.ToAttributes()
        attributes.RuntimeId = Nothing
        attributes.Geometry = New GH_Brep(ghHatch.Value?.ToBrep())
        Yield attributes
      End If
    End Function

    Private Shared Iterator Function ExplodeAnnotation(modelObject As ModelObject, annotation As AnnotationBase, recursive As Boolean) As IEnumerable(Of ModelObject)
      If annotation Is Nothing Then Return

      Dim geometries As IEnumerable(Of GeometryBase) = Array.Empty(Of GeometryBase)()

      ' Prefers the document from the runtime id and falls back to the active Rhino document. The
      ' display geometry and dimension units are built against that document.
      Dim doc = If(modelObject.Attribs.RuntimeId?.Document, Instances.ActiveRhinoDoc)
      ' CreateDisplay returns a separate display object that is disposed when the Using block
      ' ends. The exploded pieces are collected before that happens.
      Using annotationDisplay = DirectCast(modelObject.Geometry, GH_AnnotationBase).CreateDisplay(annotation, doc)
        Select Case annotation.AnnotationType
          Case AnnotationType.Text
            geometries = DirectCast(annotationDisplay, TextEntity).Explode()

          Case AnnotationType.Leader
            geometries = DirectCast(annotationDisplay, Leader).Explode()

          Case Else
            If TypeOf annotation Is Dimension Then
              Dim d = DirectCast(annotationDisplay, Dimension)
              ' Dimension text is regenerated with the document's model units, or millimetres when
              ' there is no document, before exploding, so the text pieces match current values.
              Dim u = If(doc?.ModelUnits, LengthUnit.Millimeters)
              d.UpdateDimensionText(d.DimensionStyle, u)
              geometries = d.Explode()
            End If

        End Select
      End Using

      For Each geo In geometries
        ' When recursive, text pieces are exploded again, curves are split into segments and block
        ' references are expanded. Pieces of any other type are dropped.
        If recursive Then
          If TypeOf geo Is TextEntity Then
            For Each od In ExplodeAnnotation(modelObject, DirectCast(geo, TextEntity), recursive)
              Yield od
            Next
          ElseIf TypeOf geo Is Curve Then
            For Each od In ExplodeCurve(modelObject, DirectCast(geo, Curve), recursive)
              Yield od
            Next
          ElseIf TypeOf geo Is InstanceReferenceGeometry Then
            For Each od In ExplodeInstanceReference(modelObject, DirectCast(geo, InstanceReferenceGeometry), recursive)
              Yield od
            Next
          End If
        Else
          ' When not recursive, each piece is wrapped as goo. Annotation pieces take the source
          ' object's annotation style.
          Dim od As Attributes = modelObject.ToAttributes()
          od.RuntimeId = Nothing
          od.Geometry = GH_Convert.ToGeometricGoo(geo)
          If TypeOf od.Geometry Is GH_AnnotationBase Then
            DirectCast(od.Geometry, GH_AnnotationBase).Style = DirectCast(modelObject.Geometry, GH_AnnotationBase).Style
          End If

          Yield od
        End If
      Next
    End Function

    ''' <summary>
    ''' Returns nothing when the reference has no geometry or no resolved instance definition.
    ''' Otherwise it expands the definition's objects with the reference's transform.
    ''' </summary>
    Private Shared Function ExplodeInstanceReference(modelObject As ModelObject, iref As InstanceReferenceGeometry, recursive As Boolean) As IEnumerable(Of ModelObject)
      Dim ghiref = DirectCast(modelObject.Attribs.Geometry, GH_InstanceReference)
      If ghiref.Value Is Nothing Then Return Array.Empty(Of ModelObject)()
      If ghiref.InstanceDefinition Is Nothing Then Return Array.Empty(Of ModelObject)()
      Return ExplodeInstanceDefinition(ghiref.InstanceDefinition, recursive, ghiref.Value.Xform)
    End Function

    ''' <summary>
    ''' Each definition object is cloned, its RuntimeId cleared and its geometry transformed by
    ''' xform. A Nothing item is passed through as Nothing, so consumers of Explode can receive
    ''' Nothing entries.
    ''' </summary>
    Private Shared Iterator Function ExplodeInstanceDefinition(idef As ModelInstanceDefinition, recursive As Boolean, xform As Transform) As IEnumerable(Of ModelObject)
      If idef Is Nothing OrElse idef.Objects Is Nothing Then Return

      For Each item In idef.Objects
        If item Is Nothing Then
          Yield Nothing
        ElseIf recursive AndAlso item.ObjectType = Rhino.DocObjects.ObjectType.InstanceReference Then
          Dim nestedRef = DirectCast(item.Attribs.Geometry, GH_InstanceReference)
          ' Transforms compose as xform * nested Xform. For an outer translation T and a nested
          ' rotation R, points are rotated first and then translated. When not recursive, nested
          ' references are yielded as transformed references instead.
          For Each nested In ExplodeInstanceDefinition(nestedRef.InstanceDefinition, recursive, xform * nestedRef.Value.Xform)
            Yield nested
          Next
        Else
          Dim attributes = item.ToAttributes()
          attributes.RuntimeId = Nothing
          attributes.Transform(xform)
          Yield attributes
        End If
      Next
    End Function

#End Region

#Region "Iconography"

    ''' <summary>Gets the Rhino object type mask of all object types that might pass the <seealso cref="ModelObject.Cast(Object)"/> cast operator.</summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never)>
    Public Shared Property ObjectTypeMask As ObjectType =
      Rhino.DocObjects.ObjectType.Point Or Rhino.DocObjects.ObjectType.PointSet Or Rhino.DocObjects.ObjectType.Curve Or
      Rhino.DocObjects.ObjectType.Surface Or Rhino.DocObjects.ObjectType.Brep Or Rhino.DocObjects.ObjectType.Mesh Or
      Rhino.DocObjects.ObjectType.Light Or Rhino.DocObjects.ObjectType.Annotation Or Rhino.DocObjects.ObjectType.InstanceReference Or
      Rhino.DocObjects.ObjectType.TextDot Or Rhino.DocObjects.ObjectType.Detail Or Rhino.DocObjects.ObjectType.Hatch Or
      Rhino.DocObjects.ObjectType.SubD Or Rhino.DocObjects.ObjectType.ClipPlane Or Rhino.DocObjects.ObjectType.Extrusion

    ''' <summary>
    ''' Single-face Breps report Surface. Instance references whose definition name equals the
    ''' phantom definition's path report Phantom. Every other type passes through unchanged.
    ''' </summary>
    Friend Shared Function GetObjectType(rhinoObject As RhinoObject) As ObjectType
      If rhinoObject Is Nothing Then Return Rhino.DocObjects.ObjectType.None

      Select Case rhinoObject.ObjectType
        Case Rhino.DocObjects.ObjectType.Brep
          Return If(DirectCast(rhinoObject.Geometry, Brep).Faces.Count = 1, Rhino.DocObjects.ObjectType.Surface, Rhino.DocObjects.ObjectType.Brep)
        Case Rhino.DocObjects.ObjectType.InstanceReference
          Dim g = DirectCast(rhinoObject.Geometry, InstanceReferenceGeometry)
          Dim t = rhinoObject.Document.InstanceDefinitions.FindId(g.ParentIdefId)
          Return If(String.Equals(t.Name, CStr(ModelInstanceDefinition.Phantom.Path)), Rhino.DocObjects.ObjectType.Phantom, Rhino.DocObjects.ObjectType.InstanceReference)
        Case Else : Return rhinoObject.ObjectType
      End Select
    End Function

#End Region

#Region "Casting"

    Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelObject
      ' Nothing maps to Nothing; any other record becomes a new ModelObject with those attributes,
      ' without copying them.
      Return If(attributes Is Nothing, Nothing, New ModelObject(attributes))
    End Operator

    ''' <summary>
    ''' Deleted objects and objects from reference models (non-zero ReferenceModelSerialNumber)
    ''' convert to Nothing. An object with no document is built from its own attributes. A
    ''' documented object must already be registered in ModelManifest, or the conversion throws
    ''' InvalidCastException.
    ''' </summary>
    Public Overloads Shared Widening Operator CType([object] As RhinoObject) As ModelObject
      If [object] Is Nothing Then Return Nothing
      If [object].IsDeleted Then Return Nothing
      If [object].ReferenceModelSerialNumber <> 0 Then Return Nothing

      Dim doc = [object].Document
      If doc Is Nothing Then
        Return ModelObject.Attributes.From([object], Nothing)
      Else
        Dim md As ModelObject = Nothing
        If Not ModelManifest.TryGetReference(doc, [object].Id, md) Then
          Throw New InvalidCastException($"{[object].Id} not found")
        End If

        Return md
      End If
    End Operator

    ''' <summary>
    ''' Accepts only single-face Breps that are planar within 100 times the given tolerance (0.001
    ''' becomes 0.1). The plane origin moves to the face's parameter midpoint after shrinking a
    ''' duplicate; a U domain of [0, 10] gives 5. Shrinking the duplicate leaves the input Brep
    ''' untouched.
    ''' </summary>
    Private Shared Function TryGetGumballFrame(brep As Brep, ByRef plane As Plane, tol As Double) As Boolean
      If brep.Faces.Count = 1 AndAlso brep.Faces(0).TryGetPlane(plane, tol * 100) Then
        Using og = brep.DuplicateBrep()
          Dim face = og.Faces(0)
          face.ShrinkSurfaceToEdge()
          Dim domainU = face.Domain(0)
          Dim domainV = face.Domain(1)
          plane.Origin = face.PointAt(domainU.ParameterAt(0.5), domainV.ParameterAt(0.5))
        End Using
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Tries the explicit Frame first, then a plane specific to the object type. Surface and Brep
    ''' cases that are not planar, and types without a case (meshes, SubDs, point sets, details),
    ''' continue past End Select to a gumball built from the bounding box. Phantoms return False.
    ''' </summary>
    Private Function TryGetPlane(ByRef plane As Plane) As Boolean
      If Attribs.Frame.HasValue Then
        plane = Attribs.Frame.Value
        Return True
      End If

      Dim gumball As Rhino.UI.Gumball.GumballFrame
      Select Case ObjectType
        Case ObjectType.Point
          plane = New Plane(DirectCast(Attribs.Geometry, GH_Point).Value, Vector3d.XAxis, Vector3d.YAxis)
          Return True

        Case ObjectType.Curve
          Using gumballObject As New Rhino.UI.Gumball.GumballObject()
            If Not gumballObject.SetFromCurve(DirectCast(Attribs.Geometry, GH_Curve).Value) Then Return False
            gumball = gumballObject.Frame
            plane = gumball.Plane
            Return True
          End Using

        Case ObjectType.Extrusion
          Using gumballObject As New Rhino.UI.Gumball.GumballObject()
            If Not gumballObject.SetFromExtrusion(DirectCast(Attribs.Geometry, GH_Extrusion).Value) Then Return False
            gumball = gumballObject.Frame
            plane = gumball.Plane
            Return True
          End Using

        Case ObjectType.Surface
          ' The tolerance comes from the runtime document, then the active document, and finally
          ' 0.001 when neither exists.
          Dim tol As Double = If(If(Attribs.RuntimeId?.Document, Instances.ActiveRhinoDoc)?.ModelAbsoluteTolerance, 0.001)
          If TryGetGumballFrame(DirectCast(Attribs.Geometry, GH_Surface).Value, plane, tol) Then Return True

        Case ObjectType.Brep
          Dim tol As Double = If(If(Attribs.RuntimeId?.Document, Instances.ActiveRhinoDoc)?.ModelAbsoluteTolerance, 0.001)
          If TryGetGumballFrame(DirectCast(Attribs.Geometry, GH_Brep).Value, plane, tol) Then Return True

        Case ObjectType.TextDot
          plane = New Plane(DirectCast(Attribs.Geometry, GH_TextDot).Value.Point, Vector3d.XAxis, Vector3d.YAxis)
          Return True

        Case ObjectType.Hatch
          Using gumballObject As New Rhino.UI.Gumball.GumballObject()
            If Not gumballObject.SetFromHatch(DirectCast(Attribs.Geometry, GH_Hatch).Value) Then Return False
            gumball = gumballObject.Frame
            plane = gumball.Plane
            Return True
          End Using

        Case ObjectType.Annotation
          plane = DirectCast(Attribs.Geometry, GH_AnnotationBase).Value.Plane
          Return True

        Case ObjectType.InstanceReference
          ' Applies the block transform to the world XY plane, so the result's origin is the
          ' insertion point and its axes follow any rotation or scale in the transform.
          plane = Rhino.Geometry.Plane.WorldXY
          plane.Transform(DirectCast(Attribs.Geometry, GH_InstanceReference).Value.Xform)
          Return True

        Case ObjectType.ClipPlane
          plane = DirectCast(Attribs.Geometry, GH_ClippingPlane).Value.Plane
          Return True

        Case ObjectType.Light
          Using gumballObject As New Rhino.UI.Gumball.GumballObject()
            If Not gumballObject.SetFromLight(DirectCast(Attribs.Geometry, GH_Light).Value) Then Return False
            gumball = gumballObject.Frame
            plane = gumball.Plane
            Return True
          End Using

        Case ObjectType.Phantom
          Return False

      End Select

      Dim bbox As BoundingBox = BoundingBox
      If Not bbox.IsValid Then Return False
      Using gumballObject As New Rhino.UI.Gumball.GumballObject()
        If Not gumballObject.SetFromBoundingBox(bbox) Then Return False
        gumball = gumballObject.Frame
        plane = gumball.Plane
        Return True
      End Using
    End Function

    ''' <summary>
    ''' Builds a box aligned to the plane from TryGetPlane. ChangeBasis measures the geometry's
    ''' bounding box in that plane's coordinate system, and the box's min and max become the three
    ''' intervals. It fails when there is no plane, no geometry or an invalid box.
    ''' </summary>
    Private Function TryGetBox(ByRef box As Box) As Boolean
      Dim boxPlane = Rhino.Geometry.Plane.Unset
      If Not TryGetPlane(boxPlane) Then Return False

      Dim geo = Attribs.Geometry
      If geo Is Nothing Then Return False

      Dim bbox = geo.GetBoundingBox(Transform.ChangeBasis(Rhino.Geometry.Plane.WorldXY, boxPlane))
      If Not bbox.IsValid Then Return False

      box = New Box(boxPlane,
                     New Interval(bbox.Min.X, bbox.Max.X),
                     New Interval(bbox.Min.Y, bbox.Max.Y),
                     New Interval(bbox.Min.Z, bbox.Max.Z))

      Return True
    End Function

    ''' <summary>
    ''' Tries existing model content first, then geometric goo, then plain RhinoCommon values
    ''' through Attributes.Cast. Sun and ambient lights and model views are rejected. Referenced goo
    ''' whose document is live resolves to the already registered ModelObject when one exists.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelObject
      If source Is Nothing Then Return Nothing

      Dim md = ModelContent.Cast(Of Attributes, ModelObject)(source)
      If md IsNot Nothing Then Return md

      If GetType(IGH_GeometricGoo).IsAssignableFrom(source.GetType()) Then
        Dim geo = DirectCast(source, IGH_GeometricGoo)

        If TypeOf source Is GH_Light Then
          Dim light = DirectCast(source, GH_Light).Value
          If light IsNot Nothing Then
            If light.IsSunLight Then Return Nothing
            If light.LightStyle = LightStyle.Ambient Then Return Nothing
          End If
        End If

        If TypeOf source Is ModelView Then Return Nothing

        If TypeOf geo Is IGH_GeometricGooWithObjRef Then
          Using objRef As ObjRef = DirectCast(geo, IGH_GeometricGooWithObjRef).GetObjRef()
            If objRef?.Document IsNot Nothing Then
              Using ModelManifest.SynchronizedScope(True)
                md = CType(objRef.Object(), ModelObject)
                If md IsNot Nothing Then Return md
              End Using
            End If
          End Using
        End If

        Try
          Dim attributes As New Attributes()
          ' The goo's reference id is kept only as RuntimeId. The Geometry setter then duplicates
          ' referenced goo and clears its ReferenceID, so the stored geometry is detached from the
          ' document.
          attributes.RuntimeId = If(geo.IsReferencedGeometry, New ModelContentId(geo.ReferenceID), CType(Nothing, ModelContentId?))
          attributes.Geometry = geo

          Return attributes
        Catch
          Return Nothing
        End Try
      End If

      Return Attributes.Cast(source)
    End Function

#End Region

#Region " IGH_PreviewData, IGH_PreviewMeshData "

    <Browsable(False)>
    Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
      Get
        ' Only objects with no viewport, or in the model-space viewport, contribute a clipping
        ' box. Page-space objects return BoundingBox.Empty and take no part in model previews.
        If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = ModelViewport.ModelSpace.Id Then
          If Attribs.HasGeometry Then Return DirectCast(Attribs.Geometry, IGH_PreviewData).ClippingBox
        End If
        Return Rhino.Geometry.BoundingBox.Empty
      End Get
    End Property

    ''' <summary>
    ''' In box display mode only the clipping box is drawn. Otherwise the wires are drawn and
    ''' GH_ClippingPlane.DrawLabel is called with a fresh geometry copy and the object path. The
    ''' viewport filter matches ClippingBox.
    ''' </summary>
    Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
      If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = ModelViewport.ModelSpace.Id Then
        If Attribs.HasGeometry Then
          Dim data = DirectCast(Attribs.Geometry, IGH_PreviewData)
          If GH_Document.DrawInBoxMode(args.Pipeline) Then
            args.Pipeline.DrawBox(data.ClippingBox, args.Color, args.Thickness)
          Else
            data.DrawViewportWires(args)
            GH_ClippingPlane.DrawLabel(args, Geometry, CStr(Path))
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Meshes are skipped in box mode, where DrawViewportWires already draws the box, and for
    ''' objects outside model space.
    ''' </summary>
    Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
      If Visibility?.Viewport Is Nothing OrElse Visibility.Viewport.Id = ModelViewport.ModelSpace.Id Then
        If Attribs.HasGeometry Then
          Dim data = DirectCast(Attribs.Geometry, IGH_PreviewData)
          If Not GH_Document.DrawInBoxMode(args.Pipeline) Then
            data.DrawViewportMeshes(args)
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Delegates to the goo when it supports preview meshes. Otherwise it returns Nothing, meaning
    ''' no meshes.
    ''' </summary>
    Private Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
      Dim data = TryCast(Attribs.Geometry, IGH_PreviewMeshData)
      If data Is Nothing Then Return Nothing

      Return data.GetPreviewMeshes()
    End Function

    Private Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
      Dim data = TryCast(Attribs.Geometry, IGH_PreviewMeshData)
      data?.DestroyPreviewMeshes()
    End Sub

    Private Sub AppendRenderGeometry(args As GH_RenderArgs, material As Rhino.Render.RenderMaterial) Implements IGH_RenderAwareData.AppendRenderGeometry
      ' Only goo that knows how to render contributes geometry; other types add nothing to the
      ' render.
      If TypeOf Attribs.Geometry Is IGH_RenderAwareData Then
        DirectCast(Attribs.Geometry, IGH_RenderAwareData).AppendRenderGeometry(args, material)
      End If
    End Sub

    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Attribs.Geometry Is Nothing Then Return False
      ' An invalid object is baked only when the user agrees through CentralSettings. The
      ' lower-cased type name is passed for that prompt.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      ' A Nothing att selects the Push context, any other value the Bake context. The pushed
      ' object id comes back as a string and is parsed into obj_guid.
      Dim psc = If(att Is Nothing, PushContentContext.Push, PushContentContext.Bake).Content(doc, Nothing)
      Dim objectId As String = Nothing
      If Not ModelContentExtension.PushContent(Me, psc, objectId) Then Return False

      If Guid.TryParse(objectId, obj_guid) Then
        ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
      End If

      ' Success requires a parsable, non-empty id; a failed parse leaves obj_guid empty, so the
      ' result is False.
      Return obj_guid <> Guid.Empty
    End Function

#End Region

    ''' <summary>
    ''' Joins the type name, the style path (block definition, annotation style or hatch pattern)
    ''' and the object path with " : ", leaving out any part that is default or empty.
    ''' </summary>
    Public Overrides Function TooltipString() As String
      Dim str As String = TypeName
      Dim style = If(Attribs.HasGeometry, Attribs.Style, Nothing)
      Dim stylePath As ModelContentName = If(style IsNot Nothing, style.Path, Nothing)
      If Not stylePath.IsDefaultOrEmpty Then str &= $" : {stylePath}"
      Dim path = Me.Path
      If Not path.IsDefaultOrEmpty Then str &= $" : {path}"
      Return str
    End Function

    ''' <summary>
    ''' Like the tooltip, but falls back to Name when there is no path. It appends the first eight
    ''' characters of the id, so an id starting 1a2b3c4d shows as "{1a2b3c4d…}", and prefixes ❌ for
    ''' deleted objects.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim str As String = TypeName
      Dim style = If(Attribs.HasGeometry, Attribs.Style, Nothing)
      Dim stylePath As ModelContentName = If(style IsNot Nothing, style.Path, Nothing)
      If Not stylePath.IsDefaultOrEmpty Then str &= $" : {stylePath}"
      Dim path = Me.Path
      If Not path.IsDefaultOrEmpty Then
        str &= $" : {path}"
      Else
        Dim name = Me.Name
        If Not name.IsDefaultOrEmpty Then str &= $" : {Me.Name}"
      End If

      If Id.HasValue AndAlso Id.Value <> Guid.Empty Then
        str &= $" : {{{Id.Value.ToString("D").Substring(0, 8)}…}}"
      End If

      Return $"{If(Attribs.Deleted, "❌ ", String.Empty)}{str}"
    End Function

    ''' <summary>
    ''' Adds the runtime id and every piece of model content this object depends on: style, layer,
    ''' display mode, object linetype, object material and viewport.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
      Attribs.Style?.GetReferences(references)
      Layer?.GetReferences(references)
      Display?.Mode?.GetReferences(references)
      Drafting?.Linetype?.Linetype?.GetReferences(references)
      Render?.Material?.Material?.GetReferences(references)
      Visibility?.Viewport?.GetReferences(references)
    End Sub

    ''' <summary>
    ''' Pushes the object through context.Reference and looks up the resulting Rhino object by the
    ''' returned id. A failed push or an unparsable id records an error and returns Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelObject) As RhinoObject
      Dim externalId As String = Nothing
      Dim id As Guid

      If value Is Nothing Then Return Nothing
      If context.Reference(value, externalId) AndAlso
        Guid.TryParse(externalId, id) Then
        Return context.Target.Objects.FindId(id)
      Else
        context.Error($"Failed to reference {value}")
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Both enablers are registered once when the class initialises, one for RhinoObject and one
    ''' for LightObject; ContentEnabler chooses between them per instance.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(GetType(RhinoObject), New ModelContentEnabler())
    Friend Shared ReadOnly SharedLightEnabler As ModelLightEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(GetType(LightObject), New ModelLightEnabler())

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        ' Light objects are pushed by the light enabler, which writes suns and ambient lights into
        ' render settings; all other object types use the general enabler.
        Return If(ObjectType <> ObjectType.Light, SharedContentEnabler, SharedLightEnabler)
      End Get
    End Property

    ''' <summary>
    ''' Geometry used for objects with no usable geometry: an identity-transform reference to the
    ''' phantom instance definition, which is pushed first with batching turned off.
    ''' </summary>
    Friend Shared Function PushPhantomGeometry(context As PushContentContext) As GeometryBase
      Dim instanceDefinition = ModelInstanceDefinition.PushReference(context.NoBatch(), ModelInstanceDefinition.Phantom)
      Return New InstanceReferenceGeometry(instanceDefinition.Id, Transform.Identity)
    End Function

    ''' <summary>
    ''' Chooses a default layer by object type; text dots share the annotation layer. An instance
    ''' reference uses its definition's layer name, or Block when that is empty. Any other case
    ''' falls through to the Grasshopper layer.
    ''' </summary>
    Private Function GetDefaultLayer() As ModelLayer
      Select Case ObjectType
        Case ObjectType.Point : Return ModelLayer.Point
        Case ObjectType.PointSet : Return ModelLayer.Point
        Case ObjectType.Curve : Return ModelLayer.Curve
        Case ObjectType.Surface : Return ModelLayer.Surface
        Case ObjectType.Extrusion : Return ModelLayer.Extrusion
        Case ObjectType.Brep : Return ModelLayer.Brep
        Case ObjectType.SubD : Return ModelLayer.SubD
        Case ObjectType.Mesh : Return ModelLayer.Mesh
        Case ObjectType.Light : Return ModelLayer.Light
        Case ObjectType.TextDot : Return ModelLayer.Annotation
        Case ObjectType.Hatch : Return ModelLayer.Hatch
        Case ObjectType.Annotation : Return ModelLayer.Annotation
        Case ObjectType.ClipPlane : Return ModelLayer.ClippingPlane
        Case ObjectType.InstanceReference
          If TypeOf Attribs.Geometry Is GH_InstanceReference Then
            Dim layerName = DirectCast(Attribs.Geometry, GH_InstanceReference).InstanceDefinition?.Layer
            If String.IsNullOrEmpty(layerName) Then Return ModelLayer.Block
            Return CType(layerName, ModelLayer)
          End If
      End Select
      Return ModelLayer.Grasshopper
    End Function

    ''' <summary>
    ''' Returns the pushed layer's index, or Int32.MinValue when the push fails. def tells
    ''' ModelLayer.PushReference whether the layer is a type default rather than one set on the
    ''' object.
    ''' </summary>
    Private Function PushLayer(context As PushContentContext) As Integer
      Dim def = False
      Dim layer = Me.Layer
      If layer Is Nothing Then
        def = True
        layer = GetDefaultLayer()
      End If

      Return If(ModelLayer.PushReference(context, layer, def)?.Index, Int32.MinValue)
    End Function

    ''' <summary>
    ''' Writes this object's settings onto context.Attributes. Without the Locate permission,
    ''' several existing values survive: name unless empty, layer unless unset, display mode
    ''' override, color unless from layer, material unless from layer, and mode unless Normal.
    ''' Returns False when a layer, display mode or viewport push fails.
    ''' </summary>
    Private Function PushAttributes(context As PushContentContext) As Boolean
      Dim attributes = context.Attributes
      Dim noLocate As Boolean = Not context.Permisions.HasFlag(PushContentPermissions.Locate)
      Dim name As ModelContentName = context.Path(Me)
      If Not noLocate OrElse String.IsNullOrEmpty(attributes.Name) Then
        If Not name.IsDefault Then attributes.Name = CStr(name)
      End If

      ' Extended attributes are written into the user dictionary first; user text and URL follow.
      ModelContent.ApplyExtendedAttributesTo(attributes.UserDictionary, Me)
      If Not UserText.IsDefault Then
        If noLocate Then
          ' Without Locate, this object's user text is concatenated with the strings already on
          ' the target attributes instead of replacing them.
          attributes.SetUserStrings(UserText.Concat(New ModelUserText(attributes.GetUserStrings())))
        Else
          attributes.SetUserStrings(UserText)
        End If
      End If
      If Url IsNot Nothing Then attributes.Url = Url

      If Not noLocate OrElse attributes.LayerIndex < 0 Then
        attributes.LayerIndex = PushLayer(context)
      End If
      ' Int32.MinValue is the PushLayer failure value. This check also catches an earlier failure
      ' when the existing index was kept.
      If attributes.LayerIndex = Int32.MinValue Then Return False

      Dim frame = Me.Frame
      If frame.HasValue Then attributes.SetObjectFrame(frame.Value)

      If Display IsNot Nothing Then
        If Not noLocate OrElse Not attributes.HasDisplayModeOverride(Guid.Empty) Then
          Dim mode = Me.Display.Mode
          If mode IsNot Nothing Then
            ' Setting the display mode to Unset removes any existing override instead of pushing a
            ' display mode.
            If mode.Id = ModelDisplayMode.Unset.Id Then
              attributes.RemoveDisplayModeOverride()
            Else
              Dim m = ModelDisplayMode.PushReference(context, mode)
              If m Is Nothing Then Return False
              attributes.SetDisplayModeOverride(m)
            End If
          End If
        End If

        ' Color and color source are written together, so an object-sourced color cannot end up
        ' paired with a by-layer source.
        If Not noLocate OrElse attributes.ColorSource = ObjectColorSource.ColorFromLayer Then
          If Me.Display.Color.HasValue Then
            Dim c = Me.Display.Color.Value
            attributes.ColorSource = c.Source
            attributes.ObjectColor = CType(c.Color, Color)
          End If
        End If

        If Me.Display.WireDensity.HasValue Then attributes.WireDensity = Me.Display.WireDensity.Value
      End If

      If Drafting IsNot Nothing Then
        If Me.Drafting.Color.HasValue Then
          Dim c = Me.Drafting.Color.Value
          attributes.PlotColorSource = c.Source
          attributes.PlotColor = CType(c.Color, Color)
        End If

        If Me.Drafting.Linetype.HasValue Then
          Dim l = Me.Drafting.Linetype.Value
          attributes.LinetypeSource = l.Source
          ' An object-sourced linetype is pushed. A Nothing result clears both the index and the
          ' custom linetype. A negative index means a linetype outside the table, stored as a
          ' custom linetype. Any other source clears both.
          If attributes.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject Then
            Dim lt = ModelLinetype.PushReference(context, l.Linetype)
            If lt Is Nothing Then
              attributes.LinetypeIndex = -1
              attributes.RemoveCustomLinetype()
            ElseIf lt.Index < 0 Then
              attributes.LinetypeIndex = -1
              attributes.SetCustomLinetype(lt)
            Else
              attributes.LinetypeIndex = lt.Index
              attributes.RemoveCustomLinetype()
            End If
          Else
            attributes.LinetypeIndex = -1
            attributes.RemoveCustomLinetype()
          End If
        End If

        If Me.Drafting.LineScale.HasValue Then attributes.LinetypePatternScale = Me.Drafting.LineScale.Value

        If Me.Drafting.LineWidth.HasValue Then
          Dim w = Me.Drafting.LineWidth.Value
          attributes.PlotWeightSource = w.Source
          attributes.PlotWeight = w.Width
        End If

        If Me.Drafting.Order.HasValue Then attributes.DisplayOrder = Me.Drafting.Order.Value
      End If

      If Me.Render IsNot Nothing Then
        If Me.Render.CastsShadows.HasValue Then attributes.CastsShadows = Me.Render.CastsShadows.Value
        If Me.Render.ReceivesShadows.HasValue Then attributes.ReceivesShadows = Me.Render.ReceivesShadows.Value

        Dim mp = Me.Render.MeshingParameters
        If mp IsNot Nothing Then mp.ApplyTo(attributes)

        If Not noLocate OrElse attributes.MaterialSource = ObjectMaterialSource.MaterialFromLayer Then
          If Me.Render.Material.HasValue Then
            Dim mat = Me.Render.Material.Value
            attributes.MaterialSource = mat.Source
            ' Object-sourced materials other than Default are pushed. If the attributes already
            ' point at a table material, that entry is modified in place; otherwise a new material
            ' is added. Default or missing materials set the index to -1.
            If attributes.MaterialSource = ObjectMaterialSource.MaterialFromObject Then
              If mat.Material IsNot Nothing AndAlso
                Not (mat.Material.Id = ModelRenderMaterial.Default.Id).GetValueOrDefault() AndAlso
                mat.Material.Path <> ModelRenderMaterial.Default.Path Then

                If attributes.MaterialIndex < 0 Then
                  Using m As New Material()
                    If mat.Material.PushReference(context, m) Then attributes.MaterialIndex = context.Target.Materials.Add(m)
                  End Using
                Else
                  Using m = context.Target.Materials(attributes.MaterialIndex)
                    If mat.Material.PushReference(context, m) AndAlso Not context.Target.Materials.Modify(m, attributes.MaterialIndex, True) Then
                      ' context.Error returns a Boolean, which becomes this method's result.
                      Return context.Error("Failed to update material")
                    End If
                  End Using
                End If
              Else
                attributes.MaterialIndex = -1
              End If
            End If
          End If
        End If

      End If

      If SectionStyle.HasValue Then
        attributes.SectionAttributesSource = SectionStyle.Value.Source
        ' Section styles follow the linetype scheme: a table index when the pushed style has one,
        ' a custom style when its index is negative, and both cleared for non-object sources.
        If SectionStyle.Value.Source = ObjectSectionAttributesSource.FromObject Then
          If SectionStyle.Value.SectionStyle IsNot Nothing Then
            Dim st = ModelSectionStyle.PushReference(context, SectionStyle.Value.SectionStyle)
            If st Is Nothing Then
              attributes.SectionStyleIndex = -1
              attributes.RemoveCustomSectionStyle()
            ElseIf st.Index < 0 Then
              attributes.SectionStyleIndex = -1
              attributes.SetCustomSectionStyle(st)
            Else
              attributes.SectionStyleIndex = st.Index
              attributes.RemoveCustomSectionStyle()
            End If
          End If
        Else
          attributes.SectionStyleIndex = -1
          attributes.RemoveCustomSectionStyle()
        End If
      End If

      If Visibility IsNot Nothing Then
        If Not noLocate OrElse attributes.Mode = ObjectMode.Normal Then
          If Visibility.Locked.HasValue OrElse
             Visibility.Hidden.HasValue Then

            ' Mode is reset to Normal and then overwritten, so Hidden wins over Locked:
            ' Locked=True with Hidden=True gives Hidden. When both flags are unset the mode is
            ' left alone.
            attributes.Mode = ObjectMode.Normal
            If Visibility.Locked.GetValueOrDefault() Then
              attributes.Mode = ObjectMode.Locked
            End If
            If Visibility.Hidden.GetValueOrDefault() Then
              attributes.Mode = ObjectMode.Hidden
            End If
          End If
        End If

        Dim vport = Visibility.Viewport
        If vport IsNot Nothing Then
          ' A page-space viewport is pushed and replaced by its main viewport id. Model space is
          ' accepted only for the ModelSpace viewport id; any other combination is an error.
          If vport.Space = ActiveSpace.PageSpace Then

            Dim viewport = ModelPageViewport.PushReference(context, TryCast(vport, ModelPageViewport))
            If viewport Is Nothing Then Return False

            attributes.ViewportId = viewport.MainViewport.Id
            attributes.Space = vport.Space

          ElseIf vport.Space = ActiveSpace.ModelSpace _
            AndAlso vport.Id = ModelViewport.ModelSpace.Id Then

            attributes.ViewportId = vport.Id.Value
            attributes.Space = vport.Space
          Else
            Return context.Error("Invalid Viewport")
          End If
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' With no geometry, only attributes are pushed and geometry stays Nothing; the enabler then
    ''' substitutes phantom geometry. Push-aware goo pushes attributes first, and AndAlso skips its
    ''' geometry when that fails. Other goo converts to a shallow-duplicated GeometryBase or uses
    ''' its script value.
    ''' </summary>
    Private Function PushGeometry(context As PushContentContext, ByRef geometry As GeometryBase) As Boolean Implements IGH_PushAwareContentGeometry.PushGeometry
      If Attribs.Geometry Is Nothing Then
        Return PushAttributes(context)

      Else
        Dim geo = TryCast(Attribs.Geometry, IGH_PushAwareContentGeometry)
        If geo IsNot Nothing Then
          Return PushAttributes(context) AndAlso geo.PushGeometry(context, geometry)
        Else
          geometry = GH_Convert.ToGeometryBase(Attribs.Geometry)?.DuplicateShallow()
          If geometry Is Nothing Then geometry = TryCast(Attribs.Geometry?.ScriptVariable(), GeometryBase)
          If geometry IsNot Nothing Then
            Return PushAttributes(context)
          Else
            Return context.Error("Unknown Geometry Type")
          End If
        End If
      End If
    End Function

#Region "ModelObject.Attributes"
    ''' <summary>
    ''' Holds all fields of a model object. Equivalents, GetHashCode, WriteData/ReadData and
    ''' AsFrozen each list these fields separately, so a new field has to be added to each of them.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' A default name is rejected and an empty name is accepted, so unnamed objects are valid;
      ''' every other name is checked by the base rule.
      ''' </summary>
      Protected Friend Overrides Function IsValidContentName(value As ModelContentName, parent As Nullable(Of Boolean)) As Boolean
        If value.IsDefault Then Return False
        If value.IsEmpty Then Return True
        Return MyBase.IsValidContentName(value, parent)
      End Function

      Public Overrides Function ToDetails() As String
        Dim lines As New List(Of String)()
        If Layer IsNot Nothing Then lines.Add($"Layer = {Layer.DisplayName}")
        If Visibility IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, Visibility.ToDetails()))
        If Display IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, Display.ToDetails()))
        If Drafting IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, Drafting.ToDetails()))
        If Render IsNot Nothing Then lines.Add(String.Join(Environment.NewLine, Render.ToDetails()))
        If SectionStyle.HasValue Then lines.Add($"Section Style = {SectionStyle}")
        If Url IsNot Nothing Then lines.Add($"URL = {Url}")

        ' Blank entries are dropped and each remaining entry gets a two-space prefix. A group's
        ' own multi-line text is joined with newlines before the prefix is added.
        Return String.Join(Environment.NewLine, lines.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      ''' <summary>
      ''' Geometry is not hashed, so records differing only in geometry share a hash. That keeps
      ''' equal records at equal hashes while leaving the geometry check to Equivalents.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
          comparer.GetHashCode(Frame) Xor
          comparer.GetHashCode(Url) Xor
          comparer.GetHashCode(Layer) Xor
          comparer.GetHashCode(Visibility) Xor
          comparer.GetHashCode(Display) Xor
          comparer.GetHashCode(Drafting) Xor
          comparer.GetHashCode(Render) Xor
          comparer.GetHashCode(SectionStyle)
      End Function

      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Compares the base fields, then each attribute group, and the geometry last, after all the
      ''' cheaper field checks have passed.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If Not MyBase.Equivalents(other, comparer) Then Return False
        If Not comparer.Equivalents(Frame, other.Frame) Then Return False
        If Not comparer.Equivalents(Url, other.Url) Then Return False
        If Not comparer.Equivalents(Layer, other.Layer) Then Return False
        If Not comparer.Equivalents(Visibility, other.Visibility) Then Return False
        If Not comparer.Equivalents(Display, other.Display) Then Return False
        If Not comparer.Equivalents(Drafting, other.Drafting) Then Return False
        If Not comparer.Equivalents(Render, other.Render) Then Return False
        If Not comparer.Equivalents(SectionStyle, other.SectionStyle) Then Return False
        Return GeometryEquivalents(Geometry, other.Geometry, comparer)
      End Function

      Private Overloads Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Two Nothing values are equal and one Nothing is not. The goo types must match. When both
      ''' script values are GeometryBase, ModelContentEnabler.GeometryEquals decides; other values
      ''' such as points use the comparer.
      ''' </summary>
      Private Shared Function GeometryEquivalents(left As IGH_GeometricGoo, right As IGH_GeometricGoo, comparer As IEquivalenceComparer) As Boolean
        If left Is Nothing OrElse right Is Nothing Then Return left Is Nothing AndAlso right Is Nothing
        If Not comparer.Equivalents(left.GetType(), right.GetType()) Then Return False

        Dim ls = left.ScriptVariable()
        Dim rs = right.ScriptVariable()

        If TypeOf ls Is GeometryBase AndAlso
           TypeOf rs Is GeometryBase Then

          Return ModelContentEnabler.GeometryEquals(DirectCast(ls, GeometryBase), DirectCast(rs, GeometryBase))
        Else
          Return comparer.Equivalents(ls, rs)
        End If
      End Function

      Private _Geometry As IGH_GeometricGoo
      ''' <summary>
      ''' The setter normalises input. A plane becomes a reference to the plane instance definition,
      ''' placed by PlaneToPlane from world XY, and a box is converted to other goo. Referenced goo
      ''' is duplicated and its ReferenceID cleared. Other goo is cast or converted and must come
      ''' from this class's assembly. Nothing clears the field.
      ''' </summary>
      Friend Property Geometry As IGH_GeometricGoo
        Get
          Return _Geometry
        End Get
        Set(value As IGH_GeometricGoo)
          If TypeOf value Is GH_Plane Then
            _Geometry = New GH_InstanceReference(Rhino.Geometry.Transform.PlaneToPlane(Rhino.Geometry.Plane.WorldXY, DirectCast(value, GH_Plane).Value)) With {
              .InstanceDefinition = ModelInstanceDefinition.Plane
            }

          ElseIf TypeOf value Is GH_Box Then
            _Geometry = GH_Convert.ToGeometricGoo(DirectCast(value, GH_Box).Value.ToGeometryBase())

          ElseIf TypeOf value Is IGH_GeometricGooWithObjRef Then
            _Geometry = value
            If _Geometry.IsReferencedGeometry Then
              _Geometry = _Geometry.DuplicateGeometry()
              _Geometry.ReferenceID = Guid.Empty
            End If

          ElseIf value IsNot Nothing Then
            Dim geo As IGH_GeometricGoo = Nothing
            If Not DirectCast(value, IGH_Goo).CastTo(geo) Then
              geo = GH_Convert.ToGeometricGoo(GH_Convert.ToGeometryBase(value.ScriptVariable()))
            End If

            ' Only goo types defined in the same assembly as this class are accepted, so
            ' ObjectType and GeometryForWrite see only types they handle. Anything else, or a
            ' failed conversion, throws InvalidCastException.
            If geo Is Nothing OrElse geo.GetType().Assembly <> System.Reflection.Assembly.GetExecutingAssembly() Then
              Throw New InvalidCastException($"{If(value, geo).TypeName} is not a valid model geometry type.")
            Else
              _Geometry = geo
            End If

            If _Geometry.IsReferencedGeometry Then
              _Geometry = _Geometry.DuplicateGeometry()
              _Geometry.ReferenceID = Guid.Empty
            End If

          Else
            _Geometry = Nothing
          End If
        End Set
      End Property

      ''' <summary>
      ''' Passes the raw value through the optional visitor and converts the result to TResult.
      ''' Without a visitor, the value is only converted.
      ''' </summary>
      Private Shared Function Visit(Of TResult)(value As Object, visitor As Func(Of Object, Object)) As TResult
        Return CType(If(visitor Is Nothing, value, visitor(value)), TResult)
      End Function

      ''' <summary>
      ''' Builds new goo of the exact stored type from its script value, optionally passing that
      ''' value through a visitor first. Extra state is copied across: hatch pattern and colors,
      ''' clipping label and annotation style, annotation styles and instance definitions. Unlisted
      ''' types use their one-argument constructor, or Nothing when the result is not goo.
      ''' </summary>
      Friend Function GeometryForWrite(Optional visitor As Func(Of Object, Object) = Nothing) As IGH_GeometricGoo
        Select Case _Geometry?.GetType()
          Case Nothing : Return Nothing
          Case GetType(GH_Point) : Return New GH_Point(Visit(Of Point3d)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_PointCloud) : Return New GH_PointCloud(Visit(Of PointCloud)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_Curve) : Return New GH_Curve(Visit(Of Curve)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_Surface) : Return New GH_Surface(Visit(Of Brep)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_Extrusion) : Return New GH_Extrusion(Visit(Of Extrusion)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_Brep) : Return New GH_Brep(Visit(Of Brep)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_SubD) : Return New GH_SubD(Visit(Of SubD)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_Mesh) : Return New GH_Mesh(Visit(Of Mesh)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_InstanceReference) : Return New GH_InstanceReference(Visit(Of InstanceReferenceGeometry)(_Geometry.ScriptVariable(), visitor), DirectCast(_Geometry, GH_InstanceReference).InstanceDefinition)
          Case GetType(GH_Hatch)
            Dim pc = DirectCast(_Geometry, GH_Hatch)
            Return New GH_Hatch(Visit(Of Hatch)(_Geometry.ScriptVariable(), visitor), pc.Pattern) With {
              .BackgroundColor = pc.BackgroundColor,
              .BackgroundPlotColor = pc.BackgroundPlotColor,
              .BoundaryVisible = pc.BoundaryVisible,
              .BoundaryColor = pc.BoundaryColor,
              .BoundaryColorSource = pc.BoundaryColorSource,
              .BoundaryPlotColor = pc.BoundaryPlotColor,
              .BoundaryPlotColorSource = pc.BoundaryPlotColorSource,
              .BoundaryPlotWeightMillimeters = pc.BoundaryPlotWeightMillimeters}
          Case GetType(GH_Light) : Return New GH_Light(Visit(Of Light)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_TextDot) : Return New GH_TextDot(Visit(Of TextDot)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_DetailView) : Return New GH_DetailView(Visit(Of DetailView)(_Geometry.ScriptVariable(), visitor))
          Case GetType(GH_ClippingPlane)
            Dim pc = DirectCast(Geometry, GH_ClippingPlane)
            Return New GH_ClippingPlane(Visit(Of ClippingPlaneSurface)(_Geometry.ScriptVariable(), visitor)) With {
              .LabelStyle = pc.LabelStyle,
              .AnnotationStyle = pc.AnnotationStyle
            }
          Case GetType(GH_TextEntity)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_TextEntity(Visit(Of TextEntity)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case GetType(GH_Leader)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_Leader(Visit(Of Leader)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case GetType(GH_LinearDimension)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_LinearDimension(Visit(Of LinearDimension)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case GetType(GH_AngularDimension)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_AngularDimension(Visit(Of AngularDimension)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case GetType(GH_RadialDimension)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_RadialDimension(Visit(Of RadialDimension)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case GetType(GH_OrdinateDimension)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_OrdinateDimension(Visit(Of OrdinateDimension)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case GetType(GH_Centermark)
            Dim pc = DirectCast(_Geometry, GH_AnnotationBase)
            Return New GH_Centermark(Visit(Of Centermark)(_Geometry.ScriptVariable(), visitor), pc.Style)
          Case Else : Return TryCast(Activator.CreateInstance(_Geometry.GetType(), New Object() {Visit(Of Object)(_Geometry.ScriptVariable(), visitor)}), IGH_GeometricGoo)
        End Select
      End Function

      ''' <summary>
      ''' Transforms a duplicate of valid geometry first. When that gives Nothing, it rebuilds
      ''' through GeometryForWrite: valid points are multiplied, invalid ones kept, and GeometryBase
      ''' values are transformed in place or become Nothing. On failure it returns False, leaving
      ''' geometry and frame untouched.
      ''' </summary>
      Friend Function Transform(xform As Rhino.Geometry.Transform) As Boolean
        If Geometry IsNot Nothing Then
          Dim geo = If(Geometry.IsValid, Geometry.DuplicateGeometry().Transform(xform), Nothing)
          geo = If(geo, GeometryForWrite(Function(x) If(TypeOf x Is Point3d, If(DirectCast(x, Point3d).IsValid, xform * DirectCast(x, Point3d), x), If(TypeOf x Is GeometryBase, If(DirectCast(x, GeometryBase).Transform(xform), x, Nothing), Nothing))))
          If geo Is Nothing Then Return False
          _Geometry = geo
        End If

        ' The frame moves with the geometry, so a transformed object keeps its frame in the same
        ' relative position.
        If Frame.HasValue Then
          Dim plane = Frame.Value
          plane.Transform(xform)
          Frame = plane
        End If

        Return True
      End Function

      ''' <summary>
      ''' Exposes the style-like content carried by the geometry: definition, annotation style or
      ''' hatch pattern. The setter writes into the current goo instance rather than replacing it,
      ''' and DirectCast throws when the value's type does not fit.
      ''' </summary>
      Friend Property Style As ModelContent
        Get
          Dim geo = Geometry
          If TypeOf geo Is GH_InstanceReference Then Return DirectCast(geo, GH_InstanceReference).InstanceDefinition
          If TypeOf geo Is GH_AnnotationBase Then Return DirectCast(geo, GH_AnnotationBase).Style
          If TypeOf geo Is GH_Hatch Then Return DirectCast(geo, GH_Hatch).Pattern
          Return Nothing
        End Get
        Set
          Dim geo = Geometry
          If TypeOf geo Is GH_InstanceReference Then DirectCast(geo, GH_InstanceReference).InstanceDefinition = DirectCast(Value, ModelInstanceDefinition)
          If TypeOf geo Is GH_AnnotationBase Then DirectCast(geo, GH_AnnotationBase).Style = DirectCast(Value, Annotations.ModelAnnotationStyle)
          If TypeOf geo Is GH_Hatch Then DirectCast(geo, GH_Hatch).Pattern = DirectCast(Value, ModelHatchPattern)
        End Set
      End Property

      ''' <summary>
      ''' False for no geometry and for references to the phantom definition, compared by path. Such
      ''' objects exist in the document only as placeholders.
      ''' </summary>
      Friend ReadOnly Property HasGeometry As Boolean
        Get
          If TypeOf _Geometry Is GH_InstanceReference Then
            Dim definition = DirectCast(_Geometry, GH_InstanceReference).InstanceDefinition
            If definition IsNot Nothing AndAlso
              definition.Path = ModelInstanceDefinition.Phantom.Path Then Return False
          End If
          Return _Geometry IsNot Nothing
        End Get
      End Property

      Private _Frame As Nullable(Of Plane)
      Public Property Frame As Nullable(Of Plane)
        Get
          Return _Frame
        End Get
        Set(value As Nullable(Of Plane))
          _Frame = value
        End Set
      End Property

      Private _Url As String
      Public Property Url As String
        Get
          Return _Url
        End Get
        Set(value As String)
          _Url = value
        End Set
      End Property

      Private _Layer As ModelLayer
      Public Property Layer As ModelLayer
        Get
          Return _Layer
        End Get
        Set(value As ModelLayer)
          _Layer = value
        End Set
      End Property

      Private _Visibility As ObjectVisibility
      Public Property Visibility As ObjectVisibility
        Get
          Return _Visibility
        End Get
        Set(value As ObjectVisibility)
          _Visibility = value
        End Set
      End Property

      Private _Display As ObjectDisplay
      Public Property Display As ObjectDisplay
        Get
          Return _Display
        End Get
        Set(value As ObjectDisplay)
          _Display = value
        End Set
      End Property

      Private _Drafting As ObjectDrafting
      Public Property Drafting As ObjectDrafting
        Get
          Return _Drafting
        End Get
        Set(value As ObjectDrafting)
          _Drafting = value
        End Set
      End Property

      Private _Render As ObjectRender
      Public Property Render As ObjectRender
        Get
          Return _Render
        End Get
        Set(value As ObjectRender)
          _Render = value
        End Set
      End Property

      Private _SectionStyle As Nullable(Of ObjectSectionStyle.Value)
      Public Property SectionStyle As Nullable(Of ObjectSectionStyle.Value)
        Get
          Return _SectionStyle
        End Get
        Set(value As Nullable(Of ObjectSectionStyle.Value))
          _SectionStyle = value
        End Set
      End Property

      Public Overrides Function ToModelData() As ModelData
        Return New ModelObject(Me)
      End Function

      ''' <summary>
      ''' An invalid frame, the unset case, becomes Nothing, so objects without a frame keep Frame
      ''' empty instead of holding an invalid plane.
      ''' </summary>
      Private Shared Function GetObjectFrame(objectAttributes As ObjectAttributes) As Nullable(Of Plane)
        Dim value = objectAttributes.ObjectFrame()
        If Not value.IsValid Then Return Nothing
        Return value
      End Function

      ''' <summary>
      ''' A valid component name becomes a named object with no geometry. Geometry and RhinoCommon
      ''' value types become goo: rectangles and polylines as polyline curves, ellipses as NURBS,
      ''' cylinders and cones without caps, spheres and tori as surfaces. Planes and boxes are
      ''' normalised by the Geometry setter. Unknown values give Nothing.
      ''' </summary>
      Friend Shared Function Cast(source As Object) As Attributes
        If source Is Nothing Then Return Nothing

        If TypeOf source Is String Then
          Dim path = CStr(source)
          If Not Rhino.DocObjects.ModelComponent.IsValidComponentName(path) Then Return Nothing
          Return New Attributes() With {.Path = CType(path, ModelContentName)}
        End If

        If TypeOf source Is GeometryBase Then
          Return New Attributes() With {.Geometry = GH_Convert.ToGeometricGoo(source)}
        End If

        If TypeOf source Is Point3d Then
          Return New Attributes() With {.Geometry = New GH_Point(CType(source, Point3d))}
        End If

        If TypeOf source Is Plane Then
          Return New Attributes() With {.Geometry = New GH_Plane(CType(source, Plane))}
        End If

        If TypeOf source Is Box Then
          Return New Attributes() With {.Geometry = New GH_Box(CType(source, Box))}
        End If

        If TypeOf source Is Rectangle3d Then
          Return New Attributes() With {.Geometry = New GH_Curve(CType(source, Rectangle3d).ToPolyline().ToPolylineCurve())}
        End If

        If TypeOf source Is Polyline Then
          Return New Attributes() With {.Geometry = New GH_Curve(CType(source, Polyline).ToPolylineCurve())}
        End If

        If TypeOf source Is Line Then
          Return New Attributes() With {.Geometry = New GH_Line(CType(source, Line))}
        End If

        If TypeOf source Is Arc Then
          Return New Attributes() With {.Geometry = New GH_Arc(CType(source, Arc))}
        End If

        If TypeOf source Is Circle Then
          Return New Attributes() With {.Geometry = New GH_Circle(CType(source, Circle))}
        End If

        If TypeOf source Is Ellipse Then
          Return New Attributes() With {.Geometry = New GH_Curve(CType(source, Ellipse).ToNurbsCurve())}
        End If

        If TypeOf source Is Cylinder Then
          Return New Attributes() With {.Geometry = New GH_Surface(CType(source, Cylinder).ToBrep(False, False))}
        End If

        If TypeOf source Is Cone Then
          Return New Attributes() With {.Geometry = New GH_Surface(CType(source, Cone).ToBrep(False))}
        End If

        If TypeOf source Is Sphere Then
          Return New Attributes() With {.Geometry = New GH_Surface(CType(source, Sphere).ToBrep())}
        End If

        If TypeOf source Is Torus Then
          Return New Attributes() With {.Geometry = New GH_Surface(CType(source, Torus).ToBrep())}
        End If

        Return Nothing
      End Function

      Friend Shared Function [From](rhinoObject As RhinoObject, Optional document As RhinoDoc = Nothing) As Attributes
        If rhinoObject Is Nothing Then Return Nothing

        ' The object's own document wins; the argument is used only for objects not in a document.
        document = If(rhinoObject.Document, document)
        Using reference As New ObjRef(rhinoObject)
          Return [From](document, rhinoObject.Attributes, GH_Convert.ObjRefToGeometry(reference))
        End Using
      End Function

      Friend Shared Function [From](document As RhinoDoc, objectAttributes As ObjectAttributes, geometry As GeometryBase) As Attributes
        ' Duplicates the geometry so the record never shares an instance with the document.
        ' Instance references, hatches and annotations then get their definition, pattern or
        ' dimension style looked up in the document.
        Dim geoGoo = GH_Convert.ToGeometricGoo(geometry.Duplicate())
        If TypeOf geoGoo Is GH_InstanceReference Then
          With DirectCast(geoGoo, GH_InstanceReference)
            .InstanceDefinition = CType(document?.InstanceDefinitions.FindId(.Value.ParentIdefId), ModelInstanceDefinition)
          End With
        ElseIf TypeOf geoGoo Is GH_Hatch Then
          With DirectCast(geoGoo, GH_Hatch)
            .Pattern = ModelHatchPattern.FromIndex(document, .Value.PatternIndex)
          End With
        ElseIf TypeOf geoGoo Is GH_AnnotationBase Then
          With TryCast(geoGoo, GH_AnnotationBase)
            .Style = CType(document?.DimStyles.FindId(.Value.DimensionStyleId), Annotations.ModelAnnotationStyle)
          End With
        End If

        Return [From](document, objectAttributes, geoGoo)
      End Function

      Friend Shared Function [From](document As RhinoDoc, objectAttributes As ObjectAttributes, geometricGoo As IGH_GeometricGoo) As Attributes
        ' The underscore fields are assigned directly, bypassing the Geometry setter, so
        ' geometricGoo is stored exactly as given, without plane, box or reference
        ' normalisation. A null name becomes an empty path and a null URL becomes an empty string.
        Dim attributes As New Attributes() With {
          ._Path = CType(If(objectAttributes.Name, String.Empty), ModelContentName),
          .UserText = If(objectAttributes.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(objectAttributes.GetUserStrings())),
          .Url = If(objectAttributes.Url, String.Empty),
          ._Geometry = geometricGoo,
          .Frame = GetObjectFrame(objectAttributes),
          .Layer = ModelLayer.FromIndex(document, objectAttributes.LayerIndex),
          .Visibility = ObjectVisibility.ExtractFrom(objectAttributes, document),
          .Display = ObjectDisplay.ExtractFrom(objectAttributes),
          .Drafting = ObjectDrafting.ExtractFrom(objectAttributes, document),
          .Render = ObjectRender.ExtractFrom(objectAttributes, document),
          .SectionStyle = ObjectSectionStyle.ExtractFrom(objectAttributes, document)
        }

        ' Extended attributes stored in the object's user dictionary are read into the finished
        ' record.
        ModelContent.ExtractExtendedAttributesFrom(objectAttributes.UserDictionary, attributes)
        Return attributes
      End Function

#Region "Serialization"

      ''' <summary>
      ''' Chunk names and value names form the stored format and must match ReadData exactly. Frame,
      ''' Layer and Url are written as plain values, the other groups as chunks.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False

        ModelData.WriteChunk(writer, "Geometry", Geometry)
        ModelData.Write(writer, "Frame", Frame)
        ModelData.Write(writer, "Layer", Layer)
        ModelData.WriteChunk(writer, "Visibility", Visibility)
        ModelData.WriteChunk(writer, "Display", Display)
        ModelData.WriteChunk(writer, "Drafting", Drafting)
        ModelData.WriteChunk(writer, "Render", Render)
        ModelData.WriteChunk(writer, "SectionStyle", SectionStyle)
        ModelData.Write(writer, "Url", Url)

        Return True
      End Function

      ''' <summary>
      ''' Reads the same names in the same order as WriteData, after the base data, and fails only
      ''' when the base read fails.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False

        ModelData.ReadChunk(reader, "Geometry", Geometry)
        ModelData.Read(reader, "Frame", Frame)
        ModelData.Read(reader, "Layer", Layer)
        ModelData.ReadChunk(reader, "Visibility", Visibility)
        ModelData.ReadChunk(reader, "Display", Display)
        ModelData.ReadChunk(reader, "Drafting", Drafting)
        ModelData.ReadChunk(reader, "Render", Render)
        ModelData.ReadChunk(reader, "SectionStyle", SectionStyle)
        ModelData.Read(reader, "Url", Url)

        Return True
      End Function

      ''' <summary>
      ''' Freezes each referenced content item. contentChanged starts as whether the base freeze
      ''' already produced a separate record, and is handed to CloneOnWrite for each field that
      ''' changes. The Style setter writes into the goo, so the geometry is duplicated first and its
      ''' ReferenceID cleared before the frozen style is assigned.
      ''' </summary>
      Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Dim frozenAttributes = DirectCast(MyBase.AsFrozen(), Attributes)
        Dim contentChanged As Boolean = Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(frozenAttributes, Me)

        Dim frozenStyle As ModelContent = Style?.AsFrozen(True)
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Style, frozenStyle) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes)._Geometry = Geometry.DuplicateGeometry()
          frozenAttributes._Geometry.ReferenceID = Guid.Empty
          frozenAttributes.Style = frozenStyle
        End If

        Dim frozenLayer As ModelLayer = DirectCast(Layer?.AsFrozen(True), ModelLayer)
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Layer, frozenLayer) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes).Layer = frozenLayer
        End If

        Dim frozenVisibility As ObjectVisibility = Visibility?.AsFrozen()
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Visibility, frozenVisibility) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes).Visibility = frozenVisibility
        End If

        Dim frozenDisplay As ObjectDisplay = Display?.AsFrozen()
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Display, frozenDisplay) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes).Display = frozenDisplay
        End If

        Dim frozenDrafting As ObjectDrafting = Drafting?.AsFrozen()
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Drafting, frozenDrafting) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes).Drafting = frozenDrafting
        End If

        Dim frozenRender As ObjectRender = Render?.AsFrozen()
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Render, frozenRender) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes).Render = frozenRender
        End If

        Dim frozenSectionStyle = SectionStyle?.AsFrozen()
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(SectionStyle, frozenSectionStyle) Then
          ModelContent.Attributes.CloneOnWrite(contentChanged, frozenAttributes).SectionStyle = frozenSectionStyle
        End If

        Return frozenAttributes
      End Function

#End Region

    End Class
#End Region

#Region "ModelObject.ModelContentEnabler"
    ''' <summary>
    ''' Pushes ModelObjects into a Rhino document as ordinary objects; lights are handled by the
    ''' derived ModelLightEnabler.
    ''' </summary>
    Friend Class ModelContentEnabler : Inherits ModelComponentContent.ModelContentEnabler(Of ModelObject, RhinoObject)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Global.Grasshopper.Rhinoceros.ContentType.Objects
        End Get
      End Property

      ''' <summary>
      ''' Finds an existing object where allowed, checks its batch tracking, pushes geometry and
      ''' attributes, then adds, replaces or modifies the Rhino object. It applies texture mappings
      ''' and returns the object id in braces. Returns False when nothing was found or added.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelObject, context As PushContentContext, ByRef externalId As String) As Boolean
        externalId = Nothing

        Dim canFind As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim canAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim id As Guid = If(modelContent.RuntimeId(context.Target), context.Attributes.ObjectId)
        ' With Locate permission and no batch, the object's runtime id in the target document is
        ' used; otherwise the id already on the context attributes.
        Dim locateId As Guid = If(context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(ContentType).IsDefault, id, context.Attributes.ObjectId)
        Dim rhinoObject As RhinoObject = Nothing
        If canFind Then
          rhinoObject = context.Target.Objects.FindId(locateId)
          If rhinoObject IsNot Nothing Then
            Dim batch = context.Batch(ContentType)
            Dim trackBatch As String = String.Empty
            Dim info As TrackInfo = Nothing
            ' Under a batch, a found object is reused only when its user dictionary holds
            ' TrackInfo whose CacheName equals the batch. Otherwise it is treated as not found,
            ' and a new object is added.
            If Not batch.IsDefault AndAlso
              (Not rhinoObject.Attributes.UserDictionary.TryGetString(TrackInfo.Key, trackBatch) OrElse
               Not TrackInfo.TryParse(trackBatch, info) OrElse
               info.CacheName <> batch) Then
              locateId = Guid.Empty
              rhinoObject = Nothing

            ElseIf canAdd OrElse canModify Then
              If TypeOf rhinoObject Is LightObject Then Return context.Error("Wrong Enabler")

              ' A tracked object copies its id, material index and tracking entry into the context
              ' attributes. An untracked one replaces the context attributes with a duplicate of
              ' its own, so PushAttributes edits the object's existing settings.
              If IsContentTracked(rhinoObject, context.TrackingId) Then
                SubTrackContent(context.Attributes, rhinoObject.Attributes, context.TrackingId)
              Else
                context = context.Content(context.Target, rhinoObject.Attributes.Duplicate())
              End If
            End If
          End If
        End If

        If canAdd OrElse canModify Then
          Dim geometry As GeometryBase = Nothing
          If Not modelContent.PushGeometry(context, geometry) Then Return False

          Using geometry
            If rhinoObject Is Nothing Then
              ' Object was not previously added to document.

              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
              ' Missing geometry is replaced by phantom geometry, and invalid geometry also
              ' becomes phantom with a warning. Lights are rejected because they belong to
              ' ModelLightEnabler.
              If geometry Is Nothing Then geometry = ModelObject.PushPhantomGeometry(context)
              If geometry Is Nothing Then Return context.Error("No geometry")
              If TypeOf geometry Is Light Then Return context.Error("Invalid geometry type")
              If Not geometry.IsValid Then
                geometry = ModelObject.PushPhantomGeometry(context)
                context.Warning("Invalid geometry")
              End If

              ' Add object to document.
              locateId = context.Target.Objects.Add(geometry, context.Attributes)

              rhinoObject = context.Target.Objects.FindId(locateId)
              If rhinoObject Is Nothing Then Return context.Error("Failed to add")

              ' Make sure space and viewport are set after the object has been added.
              If rhinoObject.Attributes.Space <> context.Attributes.Space OrElse
                rhinoObject.Attributes.ViewportId <> context.Attributes.ViewportId Then

                ' Space and viewport are written again when the added object does not carry the
                ' requested values.
                context.Target.Objects.ModifyAttributes(locateId, context.Attributes, True)
              End If

              SubTrackContent(rhinoObject, context.TrackingId)

            ElseIf canModify Then
              ' Object has previously been added to document.

              If rhinoObject.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                ' An object inside an instance definition must stay in model space with no
                ' viewport and keeps the definition mode. A model object cannot be moved into a
                ' definition.
                If context.Attributes.Space <> ActiveSpace.ModelSpace Then Return context.Error("Invalid space")
                If context.Attributes.ViewportId <> Guid.Empty Then Return context.Error("Invalid viewport")
                context.Attributes.Mode = ObjectMode.InstanceDefinitionObject
              ElseIf context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                Return context.Error("Moving an object from an instance definition to the model is not allowed")
              End If

              Dim sameAttributes As Boolean? = Nothing

              Dim originalGeometry As GeometryBase = Nothing
              ' A tracked object that now has no geometry becomes a phantom instead of keeping its
              ' old geometry.
              If geometry Is Nothing AndAlso IsContentTracked(rhinoObject, context.TrackingId) Then geometry = ModelObject.PushPhantomGeometry(context)
              If geometry IsNot Nothing Then
                If TypeOf geometry Is Light Then
                  context.Target.Objects.Delete(rhinoObject, True, True)
                  Return context.Error("Invalid geometry type")
                End If

                If Not geometry.IsValid Then
                  geometry = ModelObject.PushPhantomGeometry(context)
                  context.Warning("Invalid geometry")
                End If

                ' Replace Geometry.
                If rhinoObject.Geometry.GetType() Is geometry.GetType() Then
                  ' Only replace geometry if both objects are of the same type.
                  If Not GeometryEquals(rhinoObject.Geometry, geometry) Then
                    ' Changed geometry of the same type is replaced in place. The object frame on
                    ' the context attributes is cleared, and sameAttributes is forced to False so
                    ' ModifyAttributes always runs afterwards.
                    If context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then Return context.Warning("Update instance definition geometry is not supported")

                    context.Attributes.SetObjectFrame(Plane.Unset)

                    sameAttributes = False

                    ' Replace geometry.
                    originalGeometry = rhinoObject.Geometry
                    ' Grips are switched off before Replace and back on for the replaced object,
                    ' looked up again by id.
                    Dim gripsOn = rhinoObject.GripsOn
                    If gripsOn Then rhinoObject.GripsOn = False
                    If Not context.Target.Objects.Replace(locateId, geometry, True) Then
                      Return context.Error("Failed to replace geometry")
                    ElseIf gripsOn Then
                      context.Target.Objects.FindId(locateId).GripsOn = True
                    End If
                  End If
                Else
                  If context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then Return context.Warning("Update instance definition geometry is not supported")

                  ' We can only replace geometry with same type.
                  If Not context.Target.Objects.Delete(rhinoObject, True, True) Then
                    ' A change of geometry type deletes the old object and adds a new one under
                    ' the same id by setting ObjectId to locateId first.
                    Return context.Error("Failed to delete object")
                  Else
                    context.Attributes.ObjectId = locateId
                    locateId = context.Target.Objects.Add(geometry, context.Attributes)
                  End If
                End If

              End If

              ' Modify attributes.
              If Not sameAttributes.HasValue Then
                ' Attributes are compared only when no geometry replacement has already marked
                ' them as different.
                sameAttributes = ObjectAttributesEquals(context.Target, rhinoObject.Attributes, context.Attributes)
              End If

              If Not sameAttributes.Value AndAlso
                Not context.Target.Objects.ModifyAttributes(locateId, context.Attributes, True) Then

                ' If modifying the attributes fails after a geometry replacement, the original
                ' geometry is put back before reporting the error.
                If originalGeometry IsNot Nothing Then context.Target.Objects.Replace(locateId, originalGeometry, True)
                Return context.Error("Failed to modify attributes")
              End If
            End If

            If modelContent.Render?.TextureMappings IsNot Nothing Then
              ' Texture mappings are applied to the object found again by id, since a delete and
              ' re-add may have replaced the instance.
              ModelTextureMapping.PushReferences(context.Target.Objects.FindId(locateId), modelContent.Render.TextureMappings)
            End If
          End Using
        End If

        ' An empty id means no object was found or added, for example with Find permission only
        ' and no match.
        If locateId = Guid.Empty Then Return False

        externalId = $"{{{locateId}}}"
        Return True
      End Function

      ''' <summary>
      ''' Types must match exactly. Annotations are compared by GH_AnnotationBase. The other checks
      ''' can only return False: curve end tangents, which catch reversed curves; surface normals at
      ''' the domain midpoint; Brep face counts and normals; mesh vertex colors; light enabled state
      ''' and intensity. Otherwise GeometryBase.GeometryEquals decides.
      ''' </summary>
      Public Shared Function GeometryEquals(left As GeometryBase, right As GeometryBase) As Boolean
        If left.GetType() IsNot right.GetType() Then Return False

        If TypeOf left Is AnnotationBase Then
          Dim la = DirectCast(left, AnnotationBase)
          Dim ra = DirectCast(right, AnnotationBase)
          Return GH_AnnotationBase.GeometryEquals(la, ra)
        Else
          If TypeOf left Is Curve Then
            Dim lcu = DirectCast(left, Curve)
            Dim rcu = DirectCast(right, Curve)
            If lcu.TangentAtStart <> rcu.TangentAtStart Then Return False
            If lcu.TangentAtEnd <> rcu.TangentAtEnd Then Return False
          ElseIf TypeOf left Is Surface Then
            ' Here we do not check flipped vectors.
            Dim ls = DirectCast(left, Surface)
            Dim rs = DirectCast(right, Surface)
            If ls.NormalAt(ls.Domain(0).Mid, ls.Domain(1).Mid) <> rs.NormalAt(rs.Domain(0).Mid, rs.Domain(1).Mid) Then Return False
          ElseIf TypeOf left Is Brep Then
            ' Here we do not check flipped vectors.
            Dim lb = DirectCast(left, Brep)
            Dim rb = DirectCast(right, Brep)
            If lb.Faces.Count <> rb.Faces.Count Then Return False
            For i As Integer = 0 To lb.Faces.Count - 1
              Dim ls = lb.Faces(i)
              Dim rs = rb.Faces(i)
              If ls.NormalAt(ls.Domain(0).Mid, ls.Domain(1).Mid) <> rs.NormalAt(rs.Domain(0).Mid, rs.Domain(1).Mid) Then Return False
            Next
          ElseIf TypeOf left Is Mesh Then
            Dim lm = DirectCast(left, Mesh)
            Dim rm = DirectCast(right, Mesh)
            If lm.VertexColors.Count <> rm.VertexColors.Count Then Return False
            If Not lm.VertexColors.SequenceEqual(rm.VertexColors) Then Return False
          ElseIf TypeOf left Is Light Then
            Dim ll = DirectCast(left, Light)
            Dim rl = DirectCast(right, Light)
            If ll.IsEnabled <> rl.IsEnabled Then Return False
            If ll.Intensity <> rl.Intensity Then Return False
          End If
        End If

        Return GeometryBase.GeometryEquals(left, right)
      End Function

      ''' <summary>
      ''' Compares ObjectAttributes field by field. Colors, plot colors, linetypes, plot weights,
      ''' materials and section styles are compared only when their source is "from object". Frames
      ''' are compared within RhinoMath.ZeroTolerance.
      ''' </summary>
      Public Shared Function ObjectAttributesEquals(document As RhinoDoc, left As ObjectAttributes, right As ObjectAttributes) As Boolean
        If Not left.ObjectFrame().EpsilonEquals(right.ObjectFrame(), RhinoMath.ZeroTolerance) Then Return False

        If left.Name <> right.Name Then Return False
        If left.Url <> right.Url Then Return False
        If left.LayerIndex <> right.LayerIndex Then Return False
        If left.Mode <> right.Mode Then Return False
        If left.Space <> right.Space Then Return False
        If left.ViewportId <> right.ViewportId Then Return False

        If left.GetDisplayModeOverride(Guid.Empty) <> right.GetDisplayModeOverride(Guid.Empty) Then Return False

        If left.ColorSource <> right.ColorSource Then Return False
        If left.ColorSource = ObjectColorSource.ColorFromObject Then
          If left.ObjectColor <> right.ObjectColor Then Return False
        End If

        If left.WireDensity <> right.WireDensity Then Return False

        If left.PlotColorSource <> right.PlotColorSource Then Return False
        If left.PlotColorSource = ObjectPlotColorSource.PlotColorFromObject Then
          If left.PlotColor <> right.PlotColor Then Return False
        End If

        If left.LinetypeSource <> right.LinetypeSource Then Return False
        If left.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject Then
          If left.LinetypeIndex <> right.LinetypeIndex Then Return False
          If Not ModelLinetype.LinetypeEquals(left.GetCustomLinetype(), right.GetCustomLinetype()) Then Return False
        End If
        If left.LinetypePatternScale <> right.LinetypePatternScale Then Return False

        If left.PlotWeightSource <> right.PlotWeightSource Then Return False
        If left.PlotWeightSource = ObjectPlotWeightSource.PlotWeightFromObject Then
          If left.PlotWeight <> right.PlotWeight Then Return False
        End If

        If left.DisplayOrder <> right.DisplayOrder Then Return False

        ' If either alpha is 0, only the alphas are compared. Two fully transparent colors with
        ' different RGB are equal, while a transparent and an opaque color differ.
        If left.HatchBackgroundFillColor.A = 0 OrElse
          right.HatchBackgroundFillColor.A = 0 Then

          If left.HatchBackgroundFillColor.A <> right.HatchBackgroundFillColor.A Then Return False
        ElseIf left.HatchBackgroundFillColor <> right.HatchBackgroundFillColor Then
          Return False
        End If

        If left.HatchBackgroundFillPrintColor.A = 0 OrElse
          right.HatchBackgroundFillPrintColor.A = 0 Then

          If left.HatchBackgroundFillPrintColor.A <> right.HatchBackgroundFillPrintColor.A Then Return False
        ElseIf left.HatchBackgroundFillPrintColor <> right.HatchBackgroundFillPrintColor Then
          Return False
        End If

        If left.HatchBoundaryColor.A = 0 OrElse
          right.HatchBoundaryColor.A = 0 Then

          If left.HatchBoundaryColor.A <> right.HatchBoundaryColor.A Then Return False
        ElseIf left.HatchBoundaryColor <> right.HatchBoundaryColor Then
          Return False
        End If

        If left.HatchBoundaryColorSource <> right.HatchBoundaryColorSource Then Return False

        If left.HatchBoundaryPlotColor.A = 0 OrElse
          right.HatchBoundaryPlotColor.A = 0 Then

          If left.HatchBoundaryPlotColor.A <> right.HatchBoundaryPlotColor.A Then Return False
        ElseIf left.HatchBoundaryPlotColor <> right.HatchBoundaryPlotColor Then
          Return False
        End If

        If left.HatchBoundaryPlotColorSource <> right.HatchBoundaryPlotColorSource Then Return False

        If left.HatchBoundaryPlotWeightMillimeters <> right.HatchBoundaryPlotWeightMillimeters Then Return False
        If left.HatchBoundaryVisible <> right.HatchBoundaryVisible Then Return False
        If left.ClippingPlaneLabelStyle <> right.ClippingPlaneLabelStyle Then Return False

        If left.CastsShadows <> right.CastsShadows Then Return False
        If left.ReceivesShadows <> right.ReceivesShadows Then Return False

        If left.MaterialSource <> right.MaterialSource Then Return False
        If left.MaterialSource = ObjectMaterialSource.MaterialFromObject Then
          ' Different material indices still count as equal when both table materials point to the
          ' same render material instance id in the document.
          If left.MaterialIndex <> right.MaterialIndex Then
            Dim leftRM = document.Materials(left.MaterialIndex)?.RenderMaterialInstanceId
            Dim rightRM = document.Materials(right.MaterialIndex)?.RenderMaterialInstanceId
            If Not Object.Equals(leftRM, rightRM) Then Return False
          End If
        End If

        If Not Object.Equals(left.CustomMeshingParameters, right.CustomMeshingParameters) Then Return False

        If left.SectionAttributesSource <> right.SectionAttributesSource Then Return False
        If left.SectionAttributesSource = ObjectSectionAttributesSource.FromObject Then
          If left.SectionStyleIndex <> right.SectionStyleIndex Then Return False
          If Not ModelSectionStyle.Equals(left.GetCustomSectionStyle(), right.GetCustomSectionStyle()) Then Return False
        End If

        Dim count = left.UserStringCount
        If count <> right.UserStringCount Then Return False

        Dim leftKeyValues = left.GetUserStrings()
        Dim rightKeyValues = right.GetUserStrings()
        ' User strings are compared by position, so the same pairs in a different order count as
        ' different.
        For i As Integer = 0 To count - 1
          If leftKeyValues.GetKey(i) <> rightKeyValues.GetKey(i) Then Return False
          If leftKeyValues.Get(i) <> rightKeyValues.Get(i) Then Return False
        Next

        If Not ModelContent.ExtendedAttributesEquals(left.UserDictionary, right.UserDictionary) Then Return False

        Return True
      End Function

      Protected Overrides Function UserDictionary(content As RhinoObject) As ArchivableDictionary
        Return content.Attributes.UserDictionary
      End Function

      ''' <summary>
      ''' Copies the existing object's id and material index onto the new attributes. A non-empty
      ''' key stores a tracking entry of the key, the object id and a line feed; an empty key
      ''' removes the entry.
      ''' </summary>
      Protected Overloads Sub SubTrackContent(attributes As ObjectAttributes, source As ObjectAttributes, key As String)
        attributes.ObjectId = source.ObjectId
        attributes.MaterialIndex = source.MaterialIndex

        If String.IsNullOrEmpty(key) Then
          attributes.UserDictionary.Remove(TrackInfo.Key)
        Else
          attributes.UserDictionary.Set(TrackInfo.Key, $"{key}{attributes.ObjectId}" + vbLf)
        End If
      End Sub

    End Class
#End Region

#Region "ModelObject.ModelLightEnabler"
    ''' <summary>
    ''' Pushes lights. Suns and ambient lights are written into the document's render settings under
    ''' the fixed ids of the default sun and skylight; other lights are added to the light table.
    ''' </summary>
    Friend NotInheritable Class ModelLightEnabler : Inherits ModelObject.ModelContentEnabler

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Global.Grasshopper.Rhinoceros.ContentType.Lights
        End Get
      End Property

      Protected Overrides Function SubPushContent(modelContent As ModelObject, context As PushContentContext, ByRef externalId As String) As Boolean
        externalId = Nothing

        Dim canFind As Boolean = context.Permisions.HasFlag(PushContentPermissions.Find)
        Dim canAdd As Boolean = context.Permisions.HasFlag(PushContentPermissions.Add)
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim id As Guid = If(modelContent.RuntimeId(context.Target), context.Attributes.ObjectId)
        Dim locateId As Guid = If(context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(ContentType).IsDefault, id, context.Attributes.ObjectId)
        Dim light As LightObject = Nothing
        If canFind Then
          ' Looks the light up in the manifest as a render light. A deleted light is undeleted,
          ' given the context attributes and re-tracked, but only when Add is permitted.
          light = TryCast(context.Target.Manifest.FindId(locateId, ModelComponentType.RenderLight), LightObject)
          If light IsNot Nothing AndAlso light.IsDeleted Then
            If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
            If Not context.Target.Lights.Undelete(light.Index) Then Return False
            light.Attributes = context.Attributes

            SubTrackContent(light, context.TrackingId)
          End If

          ' Finding a light is enough to allow modification, even without the Modify permission.
          canModify = canModify Or light IsNot Nothing

          If light IsNot Nothing AndAlso
             (canAdd OrElse canModify) Then

            If IsContentTracked(light, context.TrackingId) Then
              SubTrackContent(context.Attributes, light.Attributes, context.TrackingId)
            Else
              context = context.Content(context.Target, light.Attributes.Duplicate())
            End If
          End If
        End If

        If canAdd OrElse canModify Then
          Dim geometry As GeometryBase = Nothing
          If Not modelContent.PushGeometry(context, geometry) Then Return False

          Using geometry
            If light Is Nothing Then
              ' Object was not previously added to document.
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False

              If Not TypeOf geometry Is Light OrElse Not geometry.IsValid Then
                ' Unlike ordinary objects, lights get no phantom fallback: non-light or invalid
                ' geometry only produces a warning.
                Return context.Warning("Invalid Geometry")

              Else
                Dim l = DirectCast(geometry, Light)
                If l.IsSunLight Then
                  Dim sun = context.Target.RenderSettings.Sun
                  sun.Enabled = l.IsEnabled
                  sun.ManualControlOn = True
                  ' Manual sun control is switched on. The sun direction is copied only from
                  ' WorldLinear lights; the enabled state is copied from any sun light.
                  If l.LightStyle = LightStyle.WorldLinear Then
                    sun.Vector = l.Direction
                  End If
                  locateId = ModelRenderSun.Default.Id.Value
                ElseIf l.LightStyle = LightStyle.Ambient Then
                  Dim sl = context.Target.RenderSettings.Skylight
                  sl.Enabled = l.IsEnabled
                  sl.ShadowIntensity = l.ShadowIntensity
                  locateId = ModelRenderSkylight.Default.Id.Value
                Else
                  ' The new light takes locateId as its id, and locateId is then refreshed from
                  ' the light actually added.
                  l.Id = locateId
                  Dim lightIndex = context.Target.Lights.Add(l, context.Attributes)
                  If lightIndex < 0 Then Return context.Error("Failed to add")

                  light = context.Target.Lights(lightIndex)
                  locateId = light.Id

                  SubTrackContent(light, context.TrackingId)
                End If
              End If

            ElseIf canModify Then
              ' Object has previously been added to document.

              If Not TypeOf geometry Is Light OrElse Not geometry.IsValid Then
                ' Invalid replacement geometry deletes the existing light before warning.
                context.Target.Lights.Delete(light.Index, True)
                Return context.Warning("Invalid Geometry")
              End If

              ' Lights inside instance definitions are not updated: the space and viewport checks
              ' can report errors, and otherwise the method returns False.
              If light.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                If context.Attributes.Space <> ActiveSpace.ModelSpace Then Return context.Error("Invalid Attributes.Space")
                If context.Attributes.ViewportId <> Guid.Empty Then Return context.Error("Invalid Attributes.Viewport")
                Return False
              ElseIf context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then
                Return context.Error("Moving an object from an instance definition to the model is not allowed")
              End If

              ' Replace Geometry.
              If light.Geometry.GetType() Is geometry.GetType() Then
                ' Only replace geometry if both objects are of the same type.
                Dim sameGeometry = GeometryEquals(light.Geometry, geometry)
                If Not sameGeometry AndAlso
                   context.Attributes.Mode = ObjectMode.InstanceDefinitionObject Then

                  Return context.Warning("Update instance definition geometry is not supported")
                End If

                ' Attributes are modified before the geometry. Changed geometry then goes to the
                ' sun, the skylight or Lights.Modify, chosen by the fixed ids.
                If Not ObjectAttributesEquals(context.Target, light.Attributes, context.Attributes) AndAlso
                  Not context.Target.Objects.ModifyAttributes(locateId, context.Attributes, True) Then

                  Return context.Error("Failed to modify attributes")
                End If

                If Not sameGeometry Then
                  ' Replace geometry.
                  Dim l = DirectCast(geometry, Light)
                  If locateId = ModelRenderSun.Default.Id.Value Then
                    Dim sun = context.Target.RenderSettings.Sun
                    sun.Enabled = l.IsEnabled
                    sun.ManualControlOn = True
                    If l.LightStyle = LightStyle.WorldLinear Then
                      sun.Vector = l.Direction
                    End If
                  ElseIf locateId = ModelRenderSkylight.Default.Id.Value Then
                    Dim sl = context.Target.RenderSettings.Skylight
                    sl.Enabled = l.IsEnabled
                    sl.ShadowIntensity = l.ShadowIntensity
                  Else
                    If Not context.Target.Lights.Modify(locateId, l) Then
                      Return context.Error("Failed to replace geometry")
                    End If
                  End If
                End If

              Else
                ' Geometry of a different type cannot replace an existing light, so the push
                ' fails.
                Return False
              End If

            End If
          End Using
        End If

        If locateId = Guid.Empty Then Return False

        externalId = $"{{{locateId}}}"
        Return True
      End Function

    End Class
#End Region

  End Class

End Namespace
