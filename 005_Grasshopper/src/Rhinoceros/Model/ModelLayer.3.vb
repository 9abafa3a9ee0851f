' Wraps a Rhino document layer as Grasshopper model content and pushes such content back into a
' Rhino document. The nested Attributes class holds every layer property as an optional value,
' where Nothing means "not specified". It reads those values from a Layer, compares them, hashes
' them and serialises them, and ModelLayer exposes them read-only. The nested enabler finds,
' undeletes or adds a document layer, then writes only the specified properties onto it. Shared
' fields hold a fixed "Grasshopper" layer tree, and Unset refers to its root. These statics depend
' on textual initialization order, because later fields read earlier ones.
Imports Rhino.DocObjects
Imports Rhino.Display
Imports Rhino
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Model
''' <summary>
''' Describes the data contained in a Rhino layer.
''' </summary>
<TypeName("Model Layer")>
<TypeDescription("Rhino model layer")>
Public NotInheritable Class ModelLayer
  Inherits ModelComponentContent
  Implements IGH_BakeAwareData

#Region "ModelLayer"
#Region "Attributes"
  ''' <summary>
  ''' Returns a clone rather than the live attributes, so callers such as PushReference can edit the
  ''' copy and build a new layer without changing this instance.
  ''' </summary>
  Public Overloads Function ToAttributes() As Attributes
    Return DirectCast(Attribs.Clone(), Attributes)
  End Function

  ''' <summary>
  ''' Typed view of the base attributes; the DirectCast relies on every constructor handing the base
  ''' an instance of the nested Attributes class.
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
  ''' The shared empty Attributes, in which every layer property is Nothing and so means "leave the
  ''' document value as is" when pushed.
  ''' </summary>
  Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
    Get
      Return _DefaultAttribs
    End Get
  End Property

  ''' <inheritdoc cref="Attributes.Hidden">
  ''' <para>Gets a value indicating whether or not this layer is hidden.</para>
  ''' </inheritdoc>
  Public ReadOnly Property Hidden As Boolean?
    Get
      ' This and the following getters forward to the attributes unchanged, so a Nothing result
      ' means the property was never specified rather than false or black.
      Return Attribs.Hidden
    End Get
  End Property
  ''' <inheritdoc cref="Attributes.HiddenOnModel">
  ''' <para>Gets a value indicating whether or not this layer is hidden on the Model tab.</para>
  ''' </inheritdoc>
  Public ReadOnly Property HiddenOnModel As Boolean?
    Get
      Return Attribs.HiddenOnModel
    End Get
  End Property
  ''' <inheritdoc cref="Attributes.HiddenOnNewDetail">
  ''' <para>Gets a value indicating whether or not this layer is hidden
  ''' in newly-created detail views.</para>
  ''' </inheritdoc>
  Public ReadOnly Property HiddenOnNewDetail As Boolean?
    Get
      Return Attribs.HiddenOnNewDetail
    End Get
  End Property

  ''' <inheritdoc cref="Attributes.Locked">
  ''' <para>Gets a value indicating whether or not this layer is locked.</para>
  ''' </inheritdoc>
  Public ReadOnly Property Locked As Boolean?
    Get
      Return Attribs.Locked
    End Get
  End Property

  ''' <inheritdoc cref="Attributes.DisplayColor">
  ''' <para>Gets the display colour of the layer.</para>
  ''' </inheritdoc>
  Public ReadOnly Property DisplayColor As ModelColor?
    Get
      Return Attribs.DisplayColor
    End Get
  End Property
  ''' <inheritdoc cref="Attributes.DraftingColor">
  ''' <para>Gets the default drafting colour of this layer.</para>
  ''' </inheritdoc>
  Public ReadOnly Property DraftingColor As ModelColor?
    Get
      Return Attribs.DraftingColor
    End Get
  End Property
  ''' <inheritdoc cref="Attributes.Linetype">
  ''' <para>Gets the linetype of the layer.</para>
  ''' </inheritdoc>
  Public ReadOnly Property Linetype As ModelLinetype
    Get
      Return Attribs.Linetype
    End Get
  End Property
  ''' <inheritdoc cref="Attributes.LineWeight">
  ''' <para>Gets the default printing width (in millimetres) of the layer.</para>
  ''' </inheritdoc>
  Public ReadOnly Property LineWeight As Double?
    Get
      Return Attribs.LineWeight
    End Get
  End Property
  ''' <inheritdoc cref="Attributes.Material">
  ''' <para>Gets the render material of the layer.</para>
  ''' </inheritdoc>
  Public ReadOnly Property Material As ModelRenderMaterial
    Get
      Return Attribs.Material
    End Get
  End Property
#End Region
#End Region

#Region "ModelLayer"
  ''' <summary>
  ''' Builds the working copy that SubPushContent edits before committing. With identityOnly the
  ''' copy keeps only index, id, name and parent, and every other value is reset to its default, so
  ''' the content's attributes alone decide the final state. Otherwise all attributes are copied,
  ''' and any property the content leaves unspecified keeps the document's current value.
  ''' </summary>
  Private Shared Function DuplicateLayer(layer As Layer, identityOnly As Boolean) As Layer
    If identityOnly Then
      Dim identity = New Layer With {
        .Index = layer.Index,
        .Id = layer.Id,
        .Name = layer.Name,
        .ParentLayerId = layer.ParentLayerId,
        .IsExpanded = False
        }
      Return SetLayerDefaultAttributes(identity)
    End If
    Dim duplicate = New Layer()
    duplicate.CopyAttributesFrom(layer)
    Return duplicate
  End Function
  ''' <summary>
  ''' Resets a layer to a blank state by turning visibility on in both current and persistent form,
  ''' unlocking it and clearing colours, weights, table indices, section style, user strings and
  ''' user dictionary. It mutates and returns the same instance.
  ''' </summary>
  Private Shared Function SetLayerDefaultAttributes(layer As Layer) As Layer
    SetLayerHiddenOnModel(layer, False)
    SetLayerHidden(layer, False)
    SetLayerLocked(layer, False)

    layer.PerViewportIsVisibleInNewDetails = True
    layer.Color = ApplicationSettings.AppearanceSettings.DefaultLayerColor
    ' The plot colour is white with zero alpha.
    layer.PlotColor = Global.System.Drawing.Color.FromArgb(0, Global.System.Drawing.Color.White)
    layer.PlotWeight = 0.0
    ' Index -1 is also what SubPushContent assigns when the content asks for the default render
    ' material.
    layer.LinetypeIndex = -1
    layer.RenderMaterialIndex = -1
    layer.RemoveCustomSectionStyle()

    layer.SetUserStrings(ModelUserText.Empty)
    layer.UserDictionary.Clear()

    Return layer
  End Function

  ''' <summary>
  ''' A layer counts as hidden on the Model tab only when both the current and the persistent flags
  ''' are off. For example, ModelIsVisible False with ModelPersistentVisibility True reads as not
  ''' hidden. The setter writes both flags, so a value written here reads back unchanged.
  ''' </summary>
  Private Shared Function IsLayerHiddenOnModel(layer As Layer) As Boolean
    Return Not layer.ModelIsVisible And Not layer.ModelPersistentVisibility
  End Function
  Private Shared Sub SetLayerHiddenOnModel(layer As Layer, hidden As Boolean)
    layer.ModelIsVisible = Not hidden
    layer.ModelPersistentVisibility = Not hidden
  End Sub
  ''' <summary>
  ''' Uses the same two-flag rule as the Model-tab check, applied to the general visibility and
  ''' persistent visibility flags.
  ''' </summary>
  Private Shared Function IsLayerHidden(layer As Layer) As Boolean
    Return Not layer.IsVisible And Not layer.PersistentVisibility
  End Function
  Private Shared Sub SetLayerHidden(layer As Layer, hidden As Boolean)
    layer.IsVisible = Not hidden
    layer.PersistentVisibility = Not hidden
  End Sub
  ''' <summary>
  ''' Locked only when both the current lock and persistent locking are set; the setter below writes
  ''' both.
  ''' </summary>
  Private Shared Function IsLayerLocked(layer As Layer) As Boolean
    Return layer.IsLocked And layer.GetPersistentLocking()
  End Function
  Private Shared Sub SetLayerLocked(layer As Layer, locked As Boolean)
    layer.IsLocked = locked
    layer.SetPersistentLocking(locked)
  End Sub

  Public Sub New()
    MyBase.New(_DefaultAttribs)
  End Sub
  Public Sub New(attributes As Attributes)
    MyBase.New(attributes)
  End Sub
  ''' <summary>
  ''' Snapshots the layer's current state through Attributes.From; later document changes are not
  ''' reflected.
  ''' </summary>
  Public Sub New(layer As Layer)
    MyBase.New(Attributes.From(layer))
  End Sub
  ''' <summary>
  ''' Carries only an id over default attributes, which is useful for referring to an existing layer
  ''' by id.
  ''' </summary>
  Public Sub New(id As System.Guid)
    MyBase.New(_DefaultAttribs, id)
  End Sub

  ''' <summary>
  ''' A negative index maps to Unset, which is the Grasshopper root layer. An in-range index goes
  ''' through the Layer widening operator and so resolves to the manifest instance. An index past
  ''' the table, or a Nothing document, yields Nothing.
  ''' </summary>
  Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelLayer
    If index < 0 Then Return Unset
    If document IsNot Nothing AndAlso index < document.Layers.Count Then
      Return CType(document.Layers(index), ModelLayer)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' These predefined layers form a fixed tree: "Grasshopper" at the root and children under
  ''' "Grasshopper::" paths. They are built from the shared fields at the end of the class.
  ''' </summary>
  Friend Shared ReadOnly Property Grasshopper As ModelLayer
    Get
      Return _Grasshopper
    End Get
  End Property
  Friend Shared ReadOnly Property Annotation As ModelLayer
    Get
      Return _Annotation
    End Get
  End Property
  Friend Shared ReadOnly Property Plane As ModelLayer
    Get
      Return _Plane
    End Get
  End Property
  Friend Shared ReadOnly Property Point As ModelLayer
    Get
      Return _Point
    End Get
  End Property
  Friend Shared ReadOnly Property Curve As ModelLayer
    Get
      Return _Curve
    End Get
  End Property
  Friend Shared ReadOnly Property Mesh As ModelLayer
    Get
      Return _Mesh
    End Get
  End Property
  Friend Shared ReadOnly Property SubD As ModelLayer
    Get
      Return _SubD
    End Get
  End Property
  Friend Shared ReadOnly Property Brep As ModelLayer
    Get
      Return _Brep
    End Get
  End Property
  Friend Shared ReadOnly Property Surface As ModelLayer
    Get
      Return _Surface
    End Get
  End Property
  Friend Shared ReadOnly Property Extrusion As ModelLayer
    Get
      Return _Extrusion
    End Get
  End Property
  Friend Shared ReadOnly Property Light As ModelLayer
    Get
      Return _Light
    End Get
  End Property

#Region "Conversions"
  ''' <summary>
  ''' Nothing maps to Nothing; otherwise the new layer wraps the given attributes.
  ''' </summary>
  Public Shared Widening Operator CType(attributes As Attributes) As ModelLayer
    If attributes Is Nothing Then Return Nothing
    Return New ModelLayer(attributes)
  End Operator
  ''' <summary>
  ''' Treats the string as a full layer path. Because it goes through the Attributes operator, a
  ''' Nothing path yields Nothing.
  ''' </summary>
  Public Shared Widening Operator CType(path As String) As ModelLayer
    Return CType(CType(path, Attributes), ModelLayer)
  End Operator
  ''' <summary>
  ''' Deleted layers and layers belonging to a reference model, meaning a nonzero serial number,
  ''' convert to Nothing. A layer with no document is snapshotted. A document layer must already be
  ''' registered in ModelManifest, which returns the shared reference instance; if it is absent, an
  ''' InvalidCastException naming the layer id is thrown.
  ''' </summary>
  Public Shared Widening Operator CType(layer As [Layer]) As ModelLayer
    If layer Is Nothing Then Return Nothing
    If layer.IsDeleted Then Return Nothing
    If layer.ReferenceModelSerialNumber <> 0 Then Return Nothing
    Dim document = layer.Document()
    If document Is Nothing Then Return CType(Attributes.From(layer), ModelLayer)
    Dim reference As ModelLayer = Nothing
    If Not ModelManifest.TryGetReference(document, layer.Id, reference) Then Throw New InvalidCastException(String.Format("{0} not found", layer.Id))
    Return reference
  End Operator
  ''' <summary>
  ''' Delegates to the generic cast, with Attributes as the intermediate type this class is built
  ''' from.
  ''' </summary>
  Public Shared Shadows Function Cast(source As Object) As ModelLayer
    Return ModelContent.Cast(Of Attributes, ModelLayer)(source)
  End Function
#End Region

#Region "Baking"
  ''' <summary>
  ''' Invalid content is baked only if the user agrees. The push reports the layer's Guid as a
  ''' string, which is parsed into obj_guid. Success means obj_guid is not Guid.Empty after the
  ''' push.
  ''' </summary>
  Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

    Dim pushContext = PushContentContext.Bake.Content(doc, att)
    Dim externalId As String = Nothing
    If Me.PushContent(pushContext, externalId) Then
      obj_guid = Global.System.Guid.Parse(externalId)
    End If
    Return obj_guid <> Global.System.Guid.Empty
  End Function
#End Region

#Region "ModelComponent"
  ''' <summary>
  ''' Adds this layer's runtime id plus those of its linetype and material, so content the layer
  ''' depends on is collected with it.
  ''' </summary>
  Friend Overrides Sub GetReferences(references As Global.System.Collections.Generic.ISet(Of ModelContentId))
    If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    Linetype?.GetReferences(references)
    Material?.GetReferences(references)
  End Sub
  ''' <summary>
  ''' A string equal to the unset path that the batch leaves unchanged is treated as the unset
  ''' layer. Any other string is handled as an ordinary layer path.
  ''' </summary>
  Friend Shared Function PushReference(context As PushContentContext, value As String) As Layer
    If value = Unset.Path AndAlso context.Batch(CType(value, ModelContentName)) = value Then
      Return PushReference(context, TryCast(Nothing, ModelLayer), True)
    End If
    Return PushReference(context, CType(value, ModelLayer))
  End Function
  ''' <summary>
  ''' Resolves a layer reference in the target document and returns it, or Nothing when it cannot be
  ''' resolved. The unset and Nothing cases go through UnsetReference, and everything else goes
  ''' through Reference. Both paths must yield a Guid string, which is then looked up by id.
  ''' </summary>
  Friend Shared Function PushReference(context As PushContentContext, value As ModelLayer, Optional isUnset As Boolean = False) As Layer
    Dim reference As String = Nothing
    If isUnset OrElse value Is Nothing Then
      ' The batch mapping of an empty name gives the batch's root path, under which unset layers
      ' are relocated.
      Dim batchPath = context.Batch(New ModelContentName())
      If value Is Nothing Then
        If batchPath.IsDefaultOrEmpty OrElse batchPath = Unset.Path Then
          value = Unset
        Else
          ' Clearing the runtime id stops SubPushContent from matching the fixed Grasshopper layer
          ' by id. The relocated copy is then found or created by its batch path instead.
          Dim unsetAttributes = Unset.ToAttributes()
          unsetAttributes.RuntimeId = Nothing
          unsetAttributes.Path = batchPath
          value = unsetAttributes
        End If
      ElseIf isUnset And value IsNot Nothing AndAlso value.Parent <> context.Batch(value.Parent) Then
        ' Re-parents a copy of the given layer under the batch path when the batch would move its
        ' parent. The runtime id is cleared for the same reason as above.
        Dim valueAttributes = value.ToAttributes()
        valueAttributes.RuntimeId = Nothing
        valueAttributes.Parent = batchPath
        value = DirectCast(valueAttributes.ToModelData(), ModelLayer)
      End If
      Dim runtimeId As Global.System.Guid
      If context.UnsetReference(value, reference) AndAlso Global.System.Guid.TryParse(reference, runtimeId) Then
        Return context.Target.Layers.FindId(runtimeId)
      End If
    ElseIf context.Reference(value, reference) Then
      Dim referenceId As Global.System.Guid
      If Global.System.Guid.TryParse(reference, referenceId) Then
        Return context.Target.Layers.FindId(referenceId)
      End If
    End If
    Return Nothing
  End Function
#End Region

#Region "Enabler"
  ''' <summary>
  ''' Every ModelLayer shares the one enabler registered for the Layer type in the statics.
  ''' </summary>
  Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
    Get
      Return SharedContentEnabler
    End Get
  End Property
#End Region
#End Region

#Region "Nested types"
  ''' <summary>
  ''' Layer properties as optional values; pushes apply only those that have a value. A new property
  ''' has to be added to ToDetails, GetHashCode, Equivalents, From, WriteData and ReadData together.
  ''' </summary>
  Public Class Attributes
    Inherits ModelComponentContent.Attributes
    Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

    ''' <summary>
    ''' Lists only the properties that are set. User text is capped at six entries followed by a
    ''' count line: with 9 entries, six are shown and then "3 more values…"; with 7 entries, "1 more
    ''' value…". Blank parts are dropped and every line gets a two-space indent.
    ''' </summary>
    Public Overrides Function ToDetails() As String
      Dim parts As New List(Of String)
      If Hidden.HasValue Then parts.Add(String.Format("Hidden = {0}", Hidden.Value))
      If Locked.HasValue Then parts.Add(String.Format("Locked = {0}", Locked.Value))
      If DisplayColor.HasValue Then parts.Add(String.Format("Display Colour = {0}", GH_Format.FormatColour(CType(DisplayColor.Value, Global.System.Drawing.Color))))
      If Material IsNot Nothing Then parts.Add(String.Format("Material = {0}", Material.DisplayName))
      If Linetype IsNot Nothing Then parts.Add(String.Format("Linetype = {0}", Linetype.DisplayName))
      If DraftingColor.HasValue Then parts.Add(String.Format("Print Colour = {0}", GH_Format.FormatColour(CType(DraftingColor.Value, Global.System.Drawing.Color))))
      If LineWeight.HasValue Then parts.Add(String.Format("Print Width = {0}", GH_Format.FormatDouble(LineWeight.Value)))
      If Not UserText.IsDefaultOrEmpty Then
        parts.Add("User Text Entries:")
        Dim c As Integer = UserText.Count
        For Each entry In UserText.Take(Math.Min(c, 6))
          parts.Add(String.Format("  {0} = {1}", entry.Key, entry.Value))
        Next
        If c > 6 Then parts.Add(If(c = 7, String.Format("  {0} more value…", (c - 6)), String.Format("  {0} more values…", (c - 6))))
      End If
      Return String.Join(Environment.NewLine, parts.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
    End Function

    ''' <param name="hidden">
    ''' If you supply <c>true</c> the Layer is hidden.<br/>
    ''' If you supply <c>false</c> the Layer is visible.
    ''' </param>
    ''' <inheritdoc cref="Hidden"/>
    Public Shadows Property Hidden As Boolean?
    ''' <param name="hiddenOnModel">
    ''' If you supply <c>true</c> the Layer is hidden on the Model tab.<br/>
    ''' If you supply <c>false</c> the Layer is always visible on the Model tab.
    ''' </param>
    ''' <inheritdoc cref="HiddenOnModel"/>
    Public Shadows Property HiddenOnModel As Boolean?
    ''' <param name="hiddenOnNewDetail">
    ''' If you supply <c>true</c> the Layer is hidden in newly-created detail views.<br/>
    ''' If you supply <c>false</c> the Layer is visible in newly-created detail views.
    ''' </param>
    ''' <inheritdoc cref="HiddenOnNewDetail"/>
    Public Shadows Property HiddenOnNewDetail As Boolean?
    ''' <param name="locked">
    ''' If you supply <c>true</c> the Layer changes will be locked.<br/>
    ''' If you supply <c>false</c> the Layer changes will be unlocked.
    ''' </param>
    ''' <inheritdoc cref="Locked"/>
    Public Shadows Property Locked As Boolean?
    ''' <param name="displayColor">
    ''' If you supply <c>null</c> the Layer will use the same Layer display colour.<br/>
    ''' If you supply a <c>valid</c> value the Layer will use that display colour.
    ''' </param>
    ''' <inheritdoc cref="DisplayColor"/>
    Public Shadows Property DisplayColor As ModelColor?
    ''' <param name="draftingColor">
    ''' If you supply <c>null</c> the Layer will use the same drafting colour.<br/>
    ''' If you supply a <c>valid</c> value the Layer will use that drafting colour.
    ''' </param>
    ''' <inheritdoc cref="DraftingColor"/>
    Public Shadows Property DraftingColor As ModelColor?
    ''' <param name="linetype">
    ''' If you supply <c>null</c> the Layer will use the same Linetype.<br/>
    ''' If you supply a <c>valid</c> value the Layer will use that Linetype.
    ''' </param>
    ''' <inheritdoc cref="Linetype"/>
    Public Shadows Property Linetype As ModelLinetype
    ''' <param name="lineWeight">
    ''' If you supply <c>null</c> the Layer will use the same line weight.<br/>
    ''' If you supply a <c>valid</c> value the Layer will use that line weight.
    ''' </param>
    ''' <inheritdoc cref="LineWeight"/>
    Public Shadows Property LineWeight As Double?
    ''' <param name="material">
    ''' If you supply <c>null</c> the Layer will use the same render material.<br/>
    ''' If you supply a <c>valid</c> value the Layer will use that render material.
    ''' </param>
    ''' <inheritdoc cref="Material"/>
    Public Shadows Property Material As ModelRenderMaterial

    ''' <summary>
    ''' XORs the base hash with each property's hash from the same comparer, so values that compare
    ''' equal under that comparer hash alike.
    ''' </summary>
    Protected Overrides Function GetHashCode(comparer As Global.System.Collections.IEqualityComparer) As Integer
      Return MyBase.GetHashCode(comparer) Xor
        comparer.GetHashCode(Hidden) Xor
        comparer.GetHashCode(HiddenOnModel) Xor
        comparer.GetHashCode(HiddenOnNewDetail) Xor
        comparer.GetHashCode(Locked) Xor
        comparer.GetHashCode(DisplayColor) Xor
        comparer.GetHashCode(DraftingColor) Xor
        comparer.GetHashCode(Linetype) Xor
        comparer.GetHashCode(LineWeight) Xor
        comparer.GetHashCode(Material)
    End Function
    ''' <summary>
    ''' Adapts the structural comparer into an equivalence comparer. An object of another type
    ''' arrives at Equivalents as Nothing.
    ''' </summary>
    Protected Overrides Function Equals(other As Object, comparer As Global.System.Collections.IEqualityComparer) As Boolean
      Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function
    ''' <summary>
    ''' Plain equality uses the default equivalence, which is the same strict comparison
    ''' SubPushContent applies to tracked layers.
    ''' </summary>
    Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
      Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
    End Function
    ''' <summary>
    ''' Checks the base fields first, then each layer property in turn, and stops at the first
    ''' mismatch.
    ''' </summary>
    Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
      If MyBase.Equivalents(other, comparer) AndAlso
        comparer.Equivalents(Hidden, other.Hidden) AndAlso
        comparer.Equivalents(HiddenOnModel, other.HiddenOnModel) AndAlso
        comparer.Equivalents(HiddenOnNewDetail, other.HiddenOnNewDetail) AndAlso
        comparer.Equivalents(Locked, other.Locked) AndAlso
        comparer.Equivalents(DisplayColor, other.DisplayColor) AndAlso
        comparer.Equivalents(DraftingColor, other.DraftingColor) AndAlso
        comparer.Equivalents(Linetype, other.Linetype) AndAlso
        comparer.Equivalents(LineWeight, other.LineWeight) AndAlso
        comparer.Equivalents(Material, other.Material) Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Wraps these attributes in a new ModelLayer, which the Widening operators and PushReference
    ''' rely on.
    ''' </summary>
    Public Overrides Function ToModelData() As ModelData
      Return New ModelLayer(Me)
    End Function

    ''' <summary>
    ''' Converts a layer path into model Layer attributes.
    ''' </summary>
    ''' <param name="path">The full path of the layer.</param>
    ''' <returns>
    ''' <c>Nothing</c> if the path is <c>Nothing</c>.<br/>
    ''' Otherwise a new <see cref="Attributes"/> with that path.
    ''' </returns>
    Public Shared Widening Operator CType(path As String) As Attributes
      If path Is Nothing Then Return Nothing
      Return New Attributes() With {.Path = path}
    End Operator
    ''' <summary>
    ''' The layer's own document takes precedence over the argument; the argument is used only for a
    ''' layer without a document. That document resolves the linetype and material indices. Hidden,
    ''' HiddenOnModel and Locked come from the two-flag rules, so a snapshot always has them set.
    ''' Notes and tags are then pulled from the user dictionary.
    ''' </summary>
    Friend Shared Function From(layer As [Layer], Optional document As RhinoDoc = Nothing) As Attributes
      If layer Is Nothing Then Return Nothing
      document = If(layer.Document(), document)
      Dim result = New Attributes() With {
        .Path = ModelContentName.From(layer),
        .UserText = If(layer.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(layer.GetUserStrings())),
        .Hidden = IsLayerHidden(layer),
        .HiddenOnModel = IsLayerHiddenOnModel(layer),
        .HiddenOnNewDetail = Not layer.PerViewportIsVisibleInNewDetails,
        .Locked = IsLayerLocked(layer),
        .DisplayColor = CType(layer.Color, ModelColor),
        .DraftingColor = CType(layer.PlotColor, ModelColor),
        .Linetype = ModelLinetype.FromIndex(document, layer.LinetypeIndex),
        .LineWeight = layer.PlotWeight,
        .Material = ModelRenderMaterial.FromIndex(document, layer.RenderMaterialIndex)}
      ModelContent.ExtractExtendedAttributesFrom(layer.UserDictionary, result)
      Return result
    End Function

#Region "Serialization"
    ''' <summary>
    ''' Writes the base data first and stops if that fails. The colours go in as chunks and the rest
    ''' as plain values, and ReadData must use the same names and kinds.
    ''' </summary>
    Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
      If Not MyBase.WriteData(writer) Then Return False
      ModelData.Write(writer, "Hidden", Hidden)
      ModelData.Write(writer, "HiddenOnModel", HiddenOnModel)
      ModelData.Write(writer, "HiddenOnNewDetail", HiddenOnNewDetail)
      ModelData.Write(writer, "Locked", Locked)
      ModelData.WriteChunk(writer, "DisplayColor", DisplayColor)
      ModelData.WriteChunk(writer, "DraftingColor", DraftingColor)
      ModelData.Write(writer, "Linetype", Linetype)
      ModelData.Write(writer, "LineWeight", LineWeight)
      ModelData.Write(writer, "Material", Material)
      Return True
    End Function
    ''' <summary>
    ''' Mirrors WriteData name for name. A property absent from the archive keeps its current value,
    ''' which is Nothing on a fresh instance.
    ''' </summary>
    Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
      If Not MyBase.ReadData(reader) Then Return False
      ModelData.Read(reader, "Hidden", Hidden)
      ModelData.Read(reader, "HiddenOnModel", HiddenOnModel)
      ModelData.Read(reader, "HiddenOnNewDetail", HiddenOnNewDetail)
      ModelData.Read(reader, "Locked", Locked)
      ModelData.ReadChunk(reader, "DisplayColor", DisplayColor)
      ModelData.ReadChunk(reader, "DraftingColor", DraftingColor)
      ModelData.Read(reader, "Linetype", Linetype)
      ModelData.Read(reader, "LineWeight", LineWeight)
      ModelData.Read(reader, "Material", Material)
      Return True
    End Function
#End Region
  End Class
#End Region

#Region "Enabler"
  ''' <summary>
  ''' Pushes ModelLayer content into Rhino Layer tables; it is registered once against the Layer
  ''' type.
  ''' </summary>
  Friend NotInheritable Class ModelContentEnabler
    Inherits ModelComponentContent.ModelContentEnabler(Of ModelLayer, [Layer])
    Public Overrides ReadOnly Property ContentType As ContentType
      Get
        Return Global.Grasshopper.Rhinoceros.ContentType.Layers
      End Get
    End Property
    ''' <summary>
    ''' Works in three stages. First it locates a document layer by runtime id or full path, or,
    ''' without Find permission, picks an unused numbered name. Next it adds a layer if none was
    ''' found and Add is allowed. Finally, if the content differs from that layer, it applies the
    ''' parent, the name and every specified property. On success externalId is the layer's Guid
    ''' string.
    ''' </summary>
    Protected Overrides Function SubPushContent(modelContent As ModelLayer, context As PushContentContext, ByRef externalId As String) As Boolean
      ' Starts from the Modify permission and is forced on after an undelete or an add, so a
      ' freshly restored or created layer always receives every specified property.
      Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
      ' The batch may remap the path, so the parent and stem are taken from the remapped path.
      Dim contentPath = context.Batch(modelContent.Path)
      Dim parentPath = contentPath.Parent
      Dim layerName = contentPath.Stem
      Dim docLayer As [Layer] = Nothing
      Dim runtimeId = modelContent.RuntimeId(context.Target)
      If context.Permisions.HasFlag(PushContentPermissions.Find) Then
        If canModify AndAlso runtimeId.HasValue Then
          ' An explicitly empty runtime id fails the push instead of being looked up.
          If runtimeId.Value = Global.System.Guid.Empty Then
            Return False
          Else
            docLayer = TryCast(context.Target.Manifest.FindId(runtimeId.Value, ModelComponentType.Layer), [Layer])
            ' A deleted layer found by id is restored only with Add permission and only if no live
            ' layer under the same parent already uses the deleted name. It is then rebuilt from
            ' identity, so stale attributes are reset before the content is reapplied.
            If docLayer IsNot Nothing AndAlso docLayer.IsDeleted Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False
              Dim deletedName = docLayer.DeletedName
              If context.Target.Manifest.FindName(deletedName, ModelComponentType.Layer, docLayer.ParentLayerId) IsNot Nothing Then Return False
              If Not context.Target.Layers.Undelete(docLayer.Index) Then Return False
              canModify = True
              docLayer = DuplicateLayer(docLayer, True)
              docLayer.Name = deletedName
              TrackContent(docLayer, context.TrackingId)
            End If
          End If
        ElseIf contentPath.IsDefaultOrEmpty Then
          Return False
        Else
          ' The second argument is the value returned when no layer has that path, so index stays
          ' -1 and docLayer becomes Nothing.
          Dim index As Integer = context.Target.Layers.FindByFullPath(CStr(contentPath), -1)
          docLayer = If(index < 0, Nothing, context.Target.Layers(index))
        End If
      Else
        ' Without Find permission a new layer is always wanted, so the name is numbered from 1
        ' until the full path is free. For example, stem "Walls" under "A" with "A::Walls (1)"
        ' taken becomes "Walls (2)". An empty stem falls back to "Layer".
        layerName = If(layerName.IsDefaultOrEmpty, CType("Layer", ModelContentName), layerName)
        Dim localName As String
        Dim num = 0
        Do
          num += 1
          localName = String.Format("{0} ({1})", layerName, num)
        Loop While (context.Target.Layers.FindByFullPath(If(parentPath.IsDefaultOrEmpty, localName, CStr(parentPath) & "::" & localName), -1) >= 0)
        layerName = CType(localName, ModelContentName)
      End If
      ' The parent is resolved, or created, through PushReference using NoBatch, because
      ' parentPath has already been mapped by the batch. The unset path keeps the fixed Unset id;
      ' other paths use the content id or a new Guid.
      If docLayer Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
        Dim parentLayerId = Global.System.Guid.Empty
        If Not parentPath.IsDefaultOrEmpty Then
          Dim parentLayer = ModelLayer.PushReference(context.NoBatch, CStr(parentPath))
          If parentLayer Is Nothing Then Return False
          parentLayerId = parentLayer.Id
        End If
        Dim identity = New [Layer]() With {
          .Id = If(contentPath <> ModelLayer.Unset.Path, If(modelContent.Id, Global.System.Guid.NewGuid()), ModelLayer.Unset.Id.Value),
          .Name = CStr(layerName),
          .ParentLayerId = parentLayerId,
          .IsExpanded = False
          }
        SetLayerDefaultAttributes(identity)
        Dim addIndex = context.Target.Layers.Add(identity)
        If addIndex < 0 Then Return False
        canModify = True
        ' The new layer already has its final name and parent, so both are cleared to skip the
        ' rename and re-parent checks below.
        layerName = Nothing
        parentPath = Nothing
        docLayer = context.Target.Layers(addIndex)
        TrackContent(docLayer, context.TrackingId)
      End If
      ' False when no layer was found. Otherwise it records whether this content is the unset
      ' layer; if the content id is Nothing, the comparison yields Nothing and nothing below
      ' changes.
      Dim isUnsetLayer As Boolean? = If(docLayer Is Nothing, CType(False, Boolean?), modelContent.Id = ModelLayer.Unset.Id)
      If Not isUnsetLayer.HasValue OrElse isUnsetLayer.Value Then
        ' An unset layer found away from its fixed path is moved back by forcing Unset's parent
        ' and name.
        If Not String.Equals(docLayer.FullPath, CStr(ModelLayer.Unset.Path)) AndAlso isUnsetLayer.HasValue Then
          parentPath = ModelLayer.Unset.Parent
          layerName = ModelLayer.Unset.Name
          canModify = True
        End If
      End If
      Dim parentId As Global.System.Guid? = Nothing
      ' Modifies the layer only when allowed or when its path disagrees with the content. A
      ' reference layer is never modified: a primary push fails, and any other push returns it
      ' unchanged.
      If docLayer IsNot Nothing AndAlso (canModify OrElse Not String.Equals(docLayer.FullPath, CStr(modelContent.Path))) Then
        If docLayer.IsReference Then
          If context.Primary Then Return False
        Else
          Dim tracked = IsContentTracked(docLayer, context.TrackingId)
          ' Layers this push created or restored are compared strictly; others are compared only
          ' for likeness. If they are equivalent, nothing is written.
          If Not If(tracked, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence).Equivalents(modelContent.Attribs, CType(docLayer, ModelLayer).Attribs) Then
            ' A default parentPath means no re-parenting was requested. Guid.Empty stands for the
            ' root, and a parent that cannot be resolved fails the push.
            If Not parentPath.IsDefault Then
              parentId = Global.System.Guid.Empty
              If Not parentPath.IsDefaultOrEmpty Then
                Dim parentLayer = ModelLayer.PushReference(context.NoBatch, CStr(parentPath))
                If parentLayer Is Nothing Then Return False
                parentId = parentLayer.Id
              End If
              Dim parentChanged As Boolean? = docLayer.ParentLayerId <> parentId
              ' Refuses a move or rename that would put two layers with the same name under one
              ' parent.
              If parentChanged.GetValueOrDefault() OrElse (Not layerName.IsDefault AndAlso layerName <> docLayer.Name) Then
                Dim newName As String = If(layerName.IsDefault, docLayer.Name, CStr(layerName))
                If context.Target.Manifest.FindName(newName, ModelComponentType.Layer, parentId.Value) IsNot Nothing Then Return False
              End If
            ElseIf Not layerName.IsDefault AndAlso layerName <> docLayer.Name AndAlso context.Target.Manifest.FindName(CStr(layerName), ModelComponentType.Layer, docLayer.ParentLayerId) IsNot Nothing Then
              Return False
            End If
            ' Keeps the table index for the commit, because the duplicate is a detached copy.
            Dim index = docLayer.Index
            docLayer = DuplicateLayer(docLayer, tracked)
            If tracked Then TrackContent(docLayer, context.TrackingId)
            Dim modified = False
            If parentId.HasValue AndAlso parentId.Value <> docLayer.ParentLayerId Then
              modified = True
              docLayer.ParentLayerId = parentId.Value
            End If
            If Not layerName.IsDefault AndAlso Not String.Equals(docLayer.Name, CStr(layerName)) Then
              modified = True
              docLayer.Name = CStr(layerName)
            End If
            If canModify Then
              ' The current layer's visibility and lock state are left untouched; each flag is
              ' written only when it differs.
              If docLayer.Index <> context.Target.Layers.CurrentLayerIndex Then
                If modelContent.Hidden.HasValue AndAlso IsLayerHidden(docLayer) <> modelContent.Hidden.Value Then SetLayerHidden(docLayer, modelContent.Hidden.Value)
                If modelContent.HiddenOnModel.HasValue AndAlso IsLayerHiddenOnModel(docLayer) <> modelContent.HiddenOnModel.Value Then SetLayerHiddenOnModel(docLayer, modelContent.HiddenOnModel.Value)
                If modelContent.Locked.HasValue AndAlso IsLayerLocked(docLayer) <> modelContent.Locked.Value Then SetLayerLocked(docLayer, modelContent.Locked.Value)
              End If
              ' PerViewportIsVisibleInNewDetails is the inverse of HiddenOnNewDetail, so equal
              ' values mean a mismatch. For example, hidden True with visible True sets visible to
              ' False.
              If modelContent.HiddenOnNewDetail.HasValue AndAlso docLayer.PerViewportIsVisibleInNewDetails = modelContent.HiddenOnNewDetail.Value Then docLayer.PerViewportIsVisibleInNewDetails = Not modelContent.HiddenOnNewDetail.Value
              If modelContent.DisplayColor.HasValue AndAlso docLayer.Color <> modelContent.DisplayColor.Value Then docLayer.Color = CType(modelContent.DisplayColor.Value, Global.System.Drawing.Color)
              If modelContent.DraftingColor.HasValue AndAlso docLayer.PlotColor <> modelContent.DraftingColor.Value Then docLayer.PlotColor = CType(modelContent.DraftingColor.Value, Global.System.Drawing.Color)
              If modelContent.Linetype IsNot Nothing Then
                ' The linetype is resolved or pushed first; if it cannot be resolved, the whole
                ' layer push fails.
                Dim linetypeIndex = ModelLinetype.PushReference(context, modelContent.Linetype)?.Index
                If linetypeIndex Is Nothing Then Return False
                If docLayer.LinetypeIndex <> linetypeIndex.Value Then docLayer.LinetypeIndex = linetypeIndex.Value
              End If
              If modelContent.LineWeight.HasValue AndAlso docLayer.PlotWeight <> modelContent.LineWeight.Value Then docLayer.PlotWeight = modelContent.LineWeight.Value
              If modelContent.Material IsNot Nothing Then
                Dim materialIndex = docLayer.RenderMaterialIndex
                ' The default material maps to index -1. Any other material reuses the layer's
                ' existing table slot, or adds a new one when the layer has none, and is then
                ' pushed into that slot and committed.
                If modelContent.Material.Id = ModelRenderMaterial.Default.Id Then
                  materialIndex = -1
                Else
                  If docLayer.RenderMaterialIndex < 0 Then materialIndex = context.Target.Materials.Add()
                  Dim renderMaterial = context.Target.Materials(materialIndex)
                  If modelContent.Material.PushReference(context, renderMaterial) Then context.Target.Materials.Modify(renderMaterial, materialIndex, True)
                End If
                If docLayer.RenderMaterialIndex <> materialIndex Then docLayer.RenderMaterialIndex = materialIndex
              End If
              ' A default UserText means unspecified, while an empty non-default value clears the
              ' layer's user strings.
              If Not modelContent.UserText.IsDefault Then docLayer.SetUserStrings(modelContent.UserText)
              If modelContent.Notes IsNot Nothing OrElse Not modelContent.Tags.IsDefault Then ModelContent.ApplyExtendedAttributesTo(docLayer.UserDictionary, modelContent)
            End If
            ' Commits at the saved index, then re-reads the table so the returned layer is the
            ' committed one rather than the working copy.
            If modified OrElse canModify Then
              If Not context.Target.Layers.Modify(docLayer, index, True) Then Return False
              docLayer = context.Target.Layers(index)
            End If
          End If
        End If
      End If
      ' Consumed by BakeGeometry and by the PushReference callers, which parse it back into a
      ' Guid.
      externalId = If(docLayer Is Nothing, Nothing, docLayer.Id.ToString())
      Return docLayer IsNot Nothing
    End Function
  End Class
#End Region
#Region "Statics"
  ''' <summary>
  ''' Declared first because VB initializes shared fields in textual order, and both the
  ''' parameterless constructor and DefaultAttributes read it.
  ''' </summary>
  Private Shared ReadOnly _DefaultAttribs As New Attributes
  ''' <summary>
  ''' The root layer of the predefined tree is locked, and each entry has a fixed runtime id and
  ''' path. One colour value is assigned to both the display colour and the material.
  ''' </summary>
  Private Shared ReadOnly _Grasshopper As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{FA799FFE-7493-499F-AF75-68B9B205AFB5}"), .Path = "Grasshopper", .Locked = True, .DisplayColor = New Rhino.Display.ColorRGBA(0.6666666666666666, 1.0, 0.0, 0.785), .Material = New Rhino.Display.ColorRGBA(0.6666666666666666, 1.0, 0.0, 0.785)}
  Private Shared ReadOnly _Annotation As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{7FF8C146-E9AF-41A9-9376-B92B3A2DEED9}"), .Path = "Grasshopper::Annotations", .DisplayColor = New Rhino.Display.ColorRGBA(0.275, 0.275, 0.275), .Material = New Rhino.Display.ColorRGBA(0.275, 0.275, 0.275)}
  Private Shared ReadOnly _Plane As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{08A4C8FA-3C4F-479F-A08D-C919DCE25283}"), .Path = "Grasshopper::Planes", .DisplayColor = New Rhino.Display.ColorRGBA(0.4166666666666667, 0.4166666666666667, 0.4166666666666667), .Material = New Rhino.Display.ColorRGBA(0.4166666666666667, 0.4166666666666667, 0.4166666666666667)}
  Private Shared ReadOnly _Point As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{BFB36863-18CE-475E-A8AD-CD74369D48B1}"), .Path = "Grasshopper::Points", .DisplayColor = New Rhino.Display.ColorRGBA(0.0, 0.6666666666666666, 1.0), .Material = New Rhino.Display.ColorRGBA(0.0, 0.6666666666666666, 1.0)}
  Private Shared ReadOnly _Curve As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{26AF0DA0-C757-424F-9602-ABA04313989D}"), .Path = "Grasshopper::Curves", .DisplayColor = New Rhino.Display.ColorRGBA(0.0, 0.4166666666666667, 1.0), .Material = New Rhino.Display.ColorRGBA(0.0, 0.4166666666666667, 1.0)}
  Private Shared ReadOnly _Mesh As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{44008006-1C4A-472A-9A4E-F5B4C045E403}"), .Path = "Grasshopper::Meshes", .DisplayColor = New Rhino.Display.ColorRGBA(0.0, 0.247, 0.996), .Material = New Rhino.Display.ColorRGBA(0.0, 0.247, 0.996)}
  Private Shared ReadOnly _SubD As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{15C5AF3C-C2AC-4665-BAD4-D694C65B17BD}"), .Path = "Grasshopper::SubDs", .DisplayColor = New Rhino.Display.ColorRGBA(0.437, 0.0, 1.0), .Material = New Rhino.Display.ColorRGBA(0.437, 0.0, 1.0)}
  Private Shared ReadOnly _Brep As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{025948D2-48D9-475E-B101-33F908C0EB8F}"), .Path = "Grasshopper::Breps", .DisplayColor = New Rhino.Display.ColorRGBA(0.749, 0.0, 1.0), .Material = New Rhino.Display.ColorRGBA(0.749, 0.0, 1.0)}
  Private Shared ReadOnly _Surface As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{42FE60E9-82AE-4F94-BBE5-9A9539AED834}"), .Path = "Grasshopper::Surfaces", .DisplayColor = New Rhino.Display.ColorRGBA(1.0, 0.0, 1.0), .Material = New Rhino.Display.ColorRGBA(1.0, 0.0, 1.0)}
  Private Shared ReadOnly _Extrusion As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{33D3D364-DB86-4032-8793-30AF8BFC77F4}"), .Path = "Grasshopper::Extrusions", .DisplayColor = New Rhino.Display.ColorRGBA(0.827, 0.0, 0.686), .Material = New Rhino.Display.ColorRGBA(0.827, 0.0, 0.686)}
  Private Shared ReadOnly _Light As ModelLayer = New Attributes() With {.RuntimeId = New Guid("{027c6188-1652-4886-90c8-aafa0e73cfbf}"), .Path = "Grasshopper::Lights", .DisplayColor = New Rhino.Display.ColorRGBA(1.0, 0.823, 0.0, 0.6), .Material = New Rhino.Display.ColorRGBA(1.0, 0.823, 0.0, 0.6)}

  ''' <summary>
  ''' Unset is the Grasshopper root. It must be initialized after _Grasshopper, which the textual
  ''' order ensures.
  ''' </summary>
  Public Shared ReadOnly Property Unset As ModelLayer = Grasshopper

  ''' <summary>
  ''' Registers the enabler for the Layer type while this class initializes; ContentEnabler returns
  ''' this instance.
  ''' </summary>
  Private Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType([Layer]), New ModelContentEnabler())

#End Region

End Class

End Namespace
