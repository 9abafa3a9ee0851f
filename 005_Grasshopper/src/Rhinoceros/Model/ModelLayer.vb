' Wraps a Rhino document layer as Grasshopper model content. The nested Attributes class holds the
' optional layer settings, and ModelLayer exposes them as read-only properties. Attributes.From
' reads a Rhino layer into attributes; the nested ModelContentEnabler goes the other way in
' SubPushContent, where it finds, undeletes or adds a layer in the target document and writes only
' the settings that carry a value. Shared helpers map each nullable hidden or locked flag onto
' Rhino's pair of runtime and persistent flags. Shared built-in layers under the Grasshopper root
' act as defaults, with Unset pointing at that root, and PushReference resolves layer references
' through the push context.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Rhino

Namespace Grasshopper.Rhinoceros.Model

  ''' <summary>
  ''' Represents a Rhino Layer as Model Content
  ''' </summary>
  <TypeName("Model Layer")>
  <TypeDescription("Rhino model layer")>
  Public NotInheritable Class ModelLayer
    Inherits ModelComponentContent
    Implements IGH_BakeAwareData

#Region "ModelLayer.Attributes"

    ''' <inheritdoc cref="Attributes"/>
    Public NotInheritable Class Attributes
      Inherits ModelComponentContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "methods"

      ''' <summary>
      ''' Builds a multi-line summary with one indented line for each of the eight listed properties
      ''' that is set; a property with no value contributes no line.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim results As New List(Of String)

        If Hidden.HasValue Then
          results.Add(FormattableString.Invariant($"Hidden = {Me.Hidden}"))
        End If

        If Locked.HasValue Then
          results.Add(FormattableString.Invariant($"Locked = {Me.Locked}"))
        End If

        If DisplayColor.HasValue Then
          results.Add(FormattableString.Invariant($"Display Color = {Me.DisplayColor:D}"))
        End If

        If Material IsNot Nothing Then
          results.Add(FormattableString.Invariant($"Material = {Me.Material.DisplayName}"))
        End If

        If Linetype IsNot Nothing Then
          results.Add(FormattableString.Invariant($"Linetype = {Me.Linetype.DisplayName}"))
        End If

        If DraftingColor.HasValue Then
          results.Add(FormattableString.Invariant($"Drafting Color = {Me.DraftingColor:D}"))
        End If

        If LineWeight.HasValue Then
          results.Add(FormattableString.Invariant($"Line Weight = {GH_Format.FormatDouble(LineWeight.Value)}"))
        End If

        If SectionStyle IsNot Nothing Then
          results.Add(FormattableString.Invariant($"Section Style = {Me.SectionStyle.DisplayName}"))
        End If

        ' Blank entries are filtered out before each line gets its two-space indent, so all-empty
        ' attributes yield an empty string rather than a string of bare indents.
        Return String.Join(Environment.NewLine, results.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))

      End Function

      ''' <summary>
      ''' Combines the base hash with the hash of every property compared in Equivalents, each taken
      ''' through the supplied comparer. XOR ignores order, so the result does not depend on how the
      ''' terms are listed. Any property added to Equivalents should also be added here, or
      ''' equivalent attributes could hash differently.
      ''' </summary>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
        comparer.GetHashCode(Hidden) Xor
        comparer.GetHashCode(HiddenOnModel) Xor
        comparer.GetHashCode(HiddenOnNewDetail) Xor
        comparer.GetHashCode(Locked) Xor
        comparer.GetHashCode(DisplayColor) Xor
        comparer.GetHashCode(DraftingColor) Xor
        comparer.GetHashCode(Linetype) Xor
        comparer.GetHashCode(LineWeight) Xor
        comparer.GetHashCode(SectionStyle) Xor
        comparer.GetHashCode(Material)
      End Function

      ''' <summary>
      ''' A non-Attributes argument becomes Nothing through TryCast, and the general comparer is
      ''' wrapped as an equivalence comparer so that both equality paths share the same Equivalents
      ''' logic.
      ''' </summary>
      Protected Overrides Function [Equals](other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Typed equality is equivalence under the default comparer.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Returns True only when the base attributes and all ten layer properties are equivalent
      ''' under the given comparer. The comparer decides how strict each match is, for example
      ''' bitwise or merely alike. The first mismatch falls through to False.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        If MyBase.Equivalents(other, comparer) Then
          If comparer.Equivalents(Hidden, other.Hidden) Then
            If comparer.Equivalents(HiddenOnModel, other.HiddenOnModel) Then
              If comparer.Equivalents(HiddenOnNewDetail, other.HiddenOnNewDetail) Then
                If comparer.Equivalents(Locked, other.Locked) Then
                  If comparer.Equivalents(DisplayColor, other.DisplayColor) Then
                    If comparer.Equivalents(DraftingColor, other.DraftingColor) Then
                      If comparer.Equivalents(Linetype, other.Linetype) Then
                        If comparer.Equivalents(LineWeight, other.LineWeight) Then
                          If comparer.Equivalents(SectionStyle, other.SectionStyle) Then
                            If comparer.Equivalents(Material, other.Material) Then Return True
                          End If
                        End If
                      End If
                    End If
                  End If
                End If
              End If
            End If
          End If
        End If
        Return False
      End Function

      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Wraps these attributes in a new ModelLayer, which is how an attribute set becomes model
      ''' content.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelLayer(Me)
      End Function

      ''' <summary>
      ''' Lets a plain layer path such as "Grasshopper::Curves" stand in for layer attributes. A
      ''' Nothing path stays Nothing instead of producing attributes with no path.
      ''' </summary>
      Public Overloads Shared Widening Operator CType(path As String) As Attributes
        If path Is Nothing Then Return Nothing
        Return New Attributes With {.Path = path}
      End Operator

      ''' <summary>
      ''' Snapshots a Rhino layer into attributes. The layer's own document takes priority over the
      ''' argument, which matters only for layers that are not in a document. Linetype, section
      ''' style and material are resolved from indices in that document. Returns Nothing for a
      ''' Nothing layer.
      ''' </summary>
      Friend Overloads Shared Function [From](layer As Rhino.DocObjects.Layer, Optional document As RhinoDoc = Nothing) As Attributes
        If layer Is Nothing Then Return Nothing

        ' The document is needed to turn the linetype, section style and material indices into
        ' content below.
        document = If(layer.Document, document)
        Dim layerAttribs As New Attributes With {
        ._Path = ModelContentName.From(layer),
        .UserText = If(layer.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(layer.GetUserStrings)),
        .Hidden = IsLayerHidden(layer),
        .HiddenOnModel = IsLayerHiddenOnModel(layer),
        .HiddenOnNewDetail = Not layer.PerViewportIsVisibleInNewDetails,
        .Locked = IsLayerLocked(layer),
        .DisplayColor = layer.Color,
        .DraftingColor = layer.PlotColor,
        .Linetype = ModelLinetype.FromIndex(document, layer.LinetypeIndex),
        .LineWeight = layer.PlotWeight,
        .SectionStyle = ModelSectionStyle.ExtractFrom(layer.GetCustomSectionStyle, document, layer.SectionStyleIndex),
        .Material = ModelRenderMaterial.FromIndex(document, layer.RenderMaterialIndex)
      }

        ' Notes and tags are stored in the layer's user dictionary and are read back after the
        ' main properties are set.
        ExtractExtendedAttributesFrom(layer.UserDictionary, layerAttribs)
        Return layerAttribs
      End Function


#Region "Serialization"

      ''' <summary>
      ''' Writes the base data first and then each layer property under a fixed key. ReadData reads
      ''' the same keys, so a key renamed in one method has to be renamed in the other, and the
      ''' stored data keeps using these names. A base failure stops the write.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.Write(writer, "Hidden", Me.Hidden)
        ModelData.Write(writer, "HiddenOnModel", Me.HiddenOnModel)
        ModelData.Write(writer, "HiddenOnNewDetail", Me.HiddenOnNewDetail)
        ModelData.Write(writer, "Locked", Me.Locked)
        ' Colours go through the chunk helpers rather than ModelData.Write.
        WriteChunk(writer, "DisplayColor", Me.DisplayColor)
        WriteChunk(writer, "DraftingColor", Me.DraftingColor)
        ModelData.Write(writer, "Linetype", Me.Linetype)
        ModelData.Write(writer, "LineWeight", Me.LineWeight)
        ModelData.Write(writer, "SectionStyle", Me.SectionStyle)
        ModelData.Write(writer, "Material", Me.Material)
        Return True
      End Function

      ''' <summary>
      ''' Mirrors WriteData key for key. The read targets are the properties themselves.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.Read(reader, "Hidden", Me.Hidden)
        ModelData.Read(reader, "HiddenOnModel", Me.HiddenOnModel)
        ModelData.Read(reader, "HiddenOnNewDetail", Me.HiddenOnNewDetail)
        ModelData.Read(reader, "Locked", Me.Locked)
        ReadChunk(reader, "DisplayColor", Me.DisplayColor)
        ReadChunk(reader, "DraftingColor", Me.DraftingColor)
        ModelData.Read(reader, "Linetype", Me.Linetype)
        ModelData.Read(reader, "LineWeight", Me.LineWeight)
        ModelData.Read(reader, "SectionStyle", Me.SectionStyle)
        ModelData.Read(reader, "Material", Me.Material)
        Return True
      End Function

#End Region

      ''' <summary>
      ''' Freezes the base attributes, then freezes the linetype and material as well. Replacing
      ''' either one has to go through CloneOnWrite, which receives the cloned flag together with
      ''' the frozen attributes.
      ''' </summary>
      Friend Overrides Function AsFrozen() As ModelContent.Attributes
        Dim frozen As Attributes = DirectCast(MyBase.AsFrozen(), Attributes)
        ' The flag records whether the base freeze already returned a different instance, judged
        ' by bitwise equivalence.
        Dim cloned As Boolean = Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(frozen, Me)

        Dim frozenLinetype As ModelLinetype = DirectCast(Linetype?.AsFrozen(True), ModelLinetype)
        ' When freezing the linetype returns an instance that is not bitwise equivalent, the
        ' frozen one replaces it. A Nothing linetype freezes to Nothing, which compares equal and
        ' changes nothing.
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Linetype, frozenLinetype) Then
          CloneOnWrite(cloned, frozen).Linetype = frozenLinetype
        End If

        Dim frozenMaterial As ModelRenderMaterial = DirectCast(Material?.AsFrozen(True), ModelRenderMaterial)
        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(Material, frozenMaterial) Then
          CloneOnWrite(cloned, frozen).Material = frozenMaterial
        End If

        Return frozen
      End Function

#Region "properties"

#Disable Warning BC42321 ' GH style doesn't allow Xml Documentation comments on Property accessors.
      ''' <summary>
      ''' Every layer property is nullable or a reference type. Nothing means "not specified":
      ''' ToDetails omits it, and SubPushContent leaves that setting on the Rhino layer as it is.
      ''' Shadows hides the base members with the same names.
      ''' </summary>
      Public Shadows Property Hidden As Boolean?

      ''' <summary>
      ''' Hidden state in the model; it maps to the layer's model-visibility flags.
      ''' </summary>
      Public Property HiddenOnModel As Boolean?

      ''' <summary>
      ''' True when the layer should be hidden in newly created details; the stored value is the
      ''' inverse of PerViewportIsVisibleInNewDetails.
      ''' </summary>
      Public Property HiddenOnNewDetail As Boolean?

      Public Shadows Property Locked As Boolean?


      Public Shadows Property DisplayColor As ModelColor?
#Enable Warning BC42321 ' GH style doesn't allow Xml Documentation comments on Property accessors.

      ''' <summary>
      ''' Maps to the layer's plot colour.
      ''' </summary>
      Public Property DraftingColor As ModelColor?

      Public Shadows Property Linetype As ModelLinetype

      ''' <summary>
      ''' Maps to the layer's plot weight.
      ''' </summary>
      Public Property LineWeight As Double?

      Public Shadows Property Material As ModelRenderMaterial

      Public Property SectionStyle As ModelSectionStyle

#End Region

#End Region

    End Class

#End Region

#Region "methods"

    ''' <inheritdoc/>
    Public Shadows Function ToAttributes() As ModelLayer.Attributes
      ' Returns a clone so that callers can edit the result without changing this instance's
      ' attributes.
      Return DirectCast(Attribs.Clone, Attributes)
    End Function

#End Region

#Region "attributes"

    ''' <summary>
    ''' Typed view of the base attribute storage; the cast holds because every constructor passes
    ''' ModelLayer attributes.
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
    ''' The shared empty attribute set that the parameterless and id-only constructors start from.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' These read-only properties forward to the attributes, so Nothing here also means the setting
    ''' is unspecified.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean?
      Get
        Return Attribs.Hidden
      End Get
    End Property

    Public ReadOnly Property HiddenOnModel As Boolean?
      Get
        Return Attribs.HiddenOnModel
      End Get
    End Property

    Public ReadOnly Property HiddenOnNewDetail As Boolean?
      Get
        Return Attribs.HiddenOnNewDetail
      End Get
    End Property

    Public ReadOnly Property Locked As Boolean?
      Get
        Return Attribs.Locked
      End Get
    End Property

    Public ReadOnly Property DisplayColor As ModelColor?
      Get
        Return Attribs.DisplayColor
      End Get
    End Property

    Public ReadOnly Property DraftingColor As ModelColor?
      Get
        Return Attribs.DraftingColor
      End Get
    End Property

    Public ReadOnly Property Linetype As ModelLinetype
      Get
        Return Attribs.Linetype
      End Get
    End Property

    Public ReadOnly Property LineWeight As Double?
      Get
        Return Attribs.LineWeight
      End Get
    End Property

    Public ReadOnly Property SectionStyle As ModelSectionStyle
      Get
        Return Attribs.SectionStyle
      End Get
    End Property

    Public ReadOnly Property Material As ModelRenderMaterial
      Get
        Return Attribs.Material
      End Get
    End Property

#End Region

#Region "Static Layer Functions"

    ''' <summary>
    ''' Gets the duplicate of a layer.
    ''' </summary>
    ''' <param name="layer">The layer to get the duplicate of.</param>
    ''' <param name="identityOnly">Indicates if IDs and names only should be copied.</param>
    ''' <returns>The duplicate of the layer.</returns>
    Private Shared Function DuplicateLayer(layer As Rhino.DocObjects.Layer, identityOnly As Boolean) As Rhino.DocObjects.Layer
      ' In identity mode only index, id, name, parent and a collapsed state are kept, and
      ' everything else is reset to defaults. SubPushContent uses this for tracked layers, so that
      ' after the pushed values are applied, only those values remain on the layer.
      If identityOnly Then
        Dim layerIdName As New Rhino.DocObjects.Layer
        layerIdName.Index = layer.Index
        layerIdName.Id = layer.Id
        layerIdName.Name = layer.Name
        layerIdName.ParentLayerId = layer.ParentLayerId
        layerIdName.IsExpanded = False
        Return SetLayerDefaultAttributes(layerIdName)
      End If
      ' A full attribute copy keeps the existing settings, so only the pushed values change on an
      ' untracked layer.
      Dim copy As New Rhino.DocObjects.Layer()
      copy.CopyAttributesFrom(layer)
      Return copy
    End Function

    ''' <summary>
    ''' Sets the default attributes of a layer.
    ''' </summary>
    ''' <param name="layer">The layer to set the default attributes on.</param>
    ''' <returns>The layer with default attributes.</returns>
    Private Shared Function SetLayerDefaultAttributes(layer As Rhino.DocObjects.Layer) As Rhino.DocObjects.Layer
      ' Sets every setting that SubPushContent can write back to a neutral state: visible,
      ' unlocked, shown in new details, the application default colour, a fully transparent plot
      ' colour, zero plot weight, and no linetype, material or section style (index -1). User
      ' strings and the user dictionary are cleared as well. The same instance is returned so that
      ' calls can be chained.
      SetLayerHiddenOnModel(layer, False)
      SetLayerHidden(layer, False)
      SetLayerLocked(layer, False)
      layer.PerViewportIsVisibleInNewDetails = True
      layer.Color = Rhino.ApplicationSettings.AppearanceSettings.DefaultLayerColor
      layer.PlotColor = Color.FromArgb(0, Color.White)
      layer.PlotWeight = 0.0
      layer.LinetypeIndex = -1
      layer.RenderMaterialIndex = -1
      layer.SectionStyleIndex = -1
      layer.RemoveCustomSectionStyle()
      layer.DeleteAllUserStrings()
      layer.UserDictionary.Clear()
      Return layer
    End Function

    ''' <summary>
    ''' Gets the layer's hidden in model state.
    ''' </summary>
    ''' <param name="layer">The layer to get the hidden state of.</param>
    ''' <returns>The hidden state of the layer.</returns>
    Friend Overloads Shared Function IsLayerHiddenOnModel(layer As Rhino.DocObjects.Layer) As Boolean
      ' Counts as hidden only when both the model visibility and the persistent model visibility
      ' are off. A layer that is invisible but still persistently visible reads as not hidden.
      Return Not layer.ModelIsVisible And Not layer.ModelPersistentVisibility
    End Function

    ''' <summary>
    ''' Sets the layer's hidden in model state.
    ''' </summary>
    ''' <param name="layer">The layer to set the hidden in model state of.</param>
    ''' <param name="hidden">The state to set the layer to.</param>
    Private Overloads Shared Sub SetLayerHiddenOnModel(layer As Rhino.DocObjects.Layer, hidden As Boolean)
      ' Both flags are written together so that IsLayerHiddenOnModel reads back the value that was
      ' set.
      layer.ModelIsVisible = Not hidden
      layer.ModelPersistentVisibility = Not hidden
    End Sub

    ''' <summary>
    ''' Gets the layer's hidden state.
    ''' </summary>
    ''' <param name="layer">The layer to get the hidden state of.</param>
    ''' <returns>The hidden state of the layer.</returns>
    Friend Overloads Shared Function IsLayerHidden(layer As Rhino.DocObjects.Layer) As Boolean
      ' Hidden only when both IsVisible and PersistentVisibility are False. For example, IsVisible
      ' False with PersistentVisibility True gives False.
      Return Not layer.IsVisible And Not layer.PersistentVisibility
    End Function

    ''' <summary>
    ''' Sets the layer's hidden state.
    ''' </summary>
    ''' <param name="layer">The layer to set the hidden state of.</param>
    ''' <param name="hidden">The state to set the layer to.</param>
    Private Overloads Shared Sub SetLayerHidden(layer As Rhino.DocObjects.Layer, hidden As Boolean)
      ' Writes both flags so that the round trip through IsLayerHidden returns the value set.
      layer.IsVisible = Not hidden
      layer.PersistentVisibility = Not hidden
    End Sub

    ''' <summary>
    ''' Gets the layer's locked state.
    ''' </summary>
    ''' <param name="layer">The layer to get the locked state of.</param>
    ''' <returns>The locked state of the layer.</returns>
    Friend Overloads Shared Function IsLayerLocked(layer As Rhino.DocObjects.Layer) As Boolean
      ' Locked only when both the runtime lock and the persistent lock are on; either one alone
      ' reads as unlocked.
      Return layer.IsLocked And layer.GetPersistentLocking()
    End Function

    ''' <summary>
    ''' Sets the layer's locked state.
    ''' </summary>
    ''' <param name="layer">The layer to set the locked state of.</param>
    ''' <param name="locked">The state to set the layer to.</param>
    Private Overloads Shared Sub SetLayerLocked(layer As Rhino.DocObjects.Layer, locked As Boolean)
      ' Keeps the runtime and persistent locks in step, which IsLayerLocked relies on.
      layer.IsLocked = locked
      layer.SetPersistentLocking(locked)
    End Sub

#End Region

#Region "constructors"

    ''' <summary>
    ''' Create a new instance with default values.
    ''' </summary>
    Public Sub New()
      ' Starts from the shared default attributes, which have every property unset.
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Create a new instance from attributes.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Create a new instance from a Rhino layer.
    ''' </summary>
    Public Sub New(layer As Rhino.DocObjects.Layer)
      ' Snapshots the given Rhino layer through Attributes.From.
      MyBase.New(Attributes.From(layer))
    End Sub

    ''' <summary>
    ''' Create a new instance with default values and the given id.
    ''' </summary>
    Public Sub New(id As Guid)
      ' Default attributes, with the given id passed to the base constructor.
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

#Region "shared constructors"

    ''' <summary>
    ''' Gets a ModelLayer from its index.
    ''' </summary>
    ''' <param name="document">The document containing the layer.</param>
    ''' <param name="index">The index of the layer.</param>
    ''' <returns>The ModelLayer counterpart to the layer.</returns>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelLayer
      ' A negative index, such as -1 for "no layer", maps to the Unset layer. An index inside the
      ' table converts through the Layer widening operator. A missing document or an index at or
      ' past Count gives Nothing.
      If index < 0 Then Return Unset
      If document IsNot Nothing AndAlso index < document.Layers.Count Then Return CType(document.Layers(index), ModelLayer)
      Return Nothing
    End Function

#End Region

#Region "finalizer"

    ''' <summary>
    ''' Runs once per type load and hooks application shutdown, so the shared built-in layers can be
    ''' cleaned up before Rhino closes.
    ''' </summary>
    Shared Sub New()
      AddHandler Rhino.RhinoApp.Closing, AddressOf Finalizer
    End Sub

    Private Shared Sub Finalizer(sender As Object, args As EventArgs)

      ' Detaching first keeps the handler from running again.
      RemoveHandler Rhino.RhinoApp.Closing, AddressOf Finalizer

      ' Clears the material on each of the fourteen built-in layers by writing through their
      ' attribute objects. The code reaches them through their backing fields.
      _Grasshopper.Attribs.Material = Nothing
      _Block.Attribs.Material = Nothing
      _Annotation.Attribs.Material = Nothing
      _Plane.Attribs.Material = Nothing
      _Hatch.Attribs.Material = Nothing
      _Point.Attribs.Material = Nothing
      _Curve.Attribs.Material = Nothing
      _Mesh.Attribs.Material = Nothing
      _SubD.Attribs.Material = Nothing
      _Brep.Attribs.Material = Nothing
      _Surface.Attribs.Material = Nothing
      _Extrusion.Attribs.Material = Nothing
      _Light.Attribs.Material = Nothing
      _ClippingPlane.Attribs.Material = Nothing

    End Sub

#End Region

#Region "fields"

    ''' <summary>
    ''' Declared above the built-in layers, which keeps it ready before anything that reads
    ''' DefaultAttributes during shared initialisation.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' The root built-in layer. Each built-in layer is built from Attributes through the widening
    ''' conversion, with a fixed runtime id, a path, a display colour and a render material made
    ''' from the same colour. The child layers nest under this one through "::" paths.
    ''' </summary>
    Friend Shared ReadOnly Property Grasshopper As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{FA799FFE-7493-499F-AF75-68B9B205AFB5}"), ModelContentId),
      .Path = "Grasshopper",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.6666666666666666, 1.0, 0.0, 0.785), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.6666666666666666, 1.0, 0.0, 0.785), "Grasshopper"), ModelRenderMaterial)
    }

    ''' <summary>
    ''' This and the following built-in layers sit under the root path and are named by content
    ''' kind. Each pairs its display colour with a material of the same colour.
    ''' </summary>
    Friend Shared ReadOnly Property Block As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{60D76C4C-6CF7-466C-A2B3-6286527BA423}"), ModelContentId),
      .Path = "Grasshopper::Blocks",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.7490196078431373, 0.7568627450980392, 0.7607843137254902), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.7490196078431373, 0.7568627450980392, 0.7607843137254902), "Blocks"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Annotation As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{7FF8C146-E9AF-41A9-9376-B92B3A2DEED9}"), ModelContentId),
      .Path = "Grasshopper::Annotations",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.275, 0.275, 0.275), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.275, 0.275, 0.275), "Annotations"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Hatch As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{B02E56EF-EE72-430F-83E8-40089F9F6463}"), ModelContentId),
      .Path = "Grasshopper::Hatches",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.275, 0.275, 0.275), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.275, 0.275, 0.275), "Hatches"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Plane As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{08A4C8FA-3C4F-479F-A08D-C919DCE25283}"), ModelContentId),
      .Path = "Grasshopper::Planes",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.4166666666666667, 0.4166666666666667, 0.4166666666666667), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.4166666666666667, 0.4166666666666667, 0.4166666666666667), "Planes"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property ClippingPlane As ModelLayer = New Attributes With {
       .RuntimeId = CType(New Guid("{983f2ed5-18b3-4f79-b536-7202140cc127}"), ModelContentId),
       .Path = "Grasshopper::Clipping Planes",
       .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.234375, 0.234375, 0.234375), ModelColor),
       .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.234375, 0.234375, 0.234375), "Clipping Planes"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Point As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{BFB36863-18CE-475E-A8AD-CD74369D48B1}"), ModelContentId),
      .Path = "Grasshopper::Points",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.0, 0.6666666666666666, 1.0), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.0, 0.6666666666666666, 1.0), "Points"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Curve As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{26AF0DA0-C757-424F-9602-ABA04313989D}"), ModelContentId),
      .Path = "Grasshopper::Curves",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.0, 0.4166666666666667, 1.0), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.0, 0.4166666666666667, 1.0), "Curves"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Mesh As ModelLayer = New Attributes With {
       .RuntimeId = CType(New Guid("{44008006-1C4A-472A-9A4E-F5B4C045E403}"), ModelContentId),
       .Path = "Grasshopper::Meshes",
       .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.0, 0.247, 0.996), ModelColor),
       .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.0, 0.247, 0.996), "Meshes"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property SubD As ModelLayer = New Attributes With {
       .RuntimeId = CType(New Guid("{15C5AF3C-C2AC-4665-BAD4-D694C65B17BD}"), ModelContentId),
       .Path = "Grasshopper::SubDs",
       .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.437, 0.0, 1.0), ModelColor),
       .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.437, 0.0, 1.0), "SubDs"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Brep As ModelLayer = New Attributes With {
       .RuntimeId = CType(New Guid("{025948D2-48D9-475E-B101-33F908C0EB8F}"), ModelContentId),
       .Path = "Grasshopper::Breps",
       .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.749, 0.0, 1.0), ModelColor),
       .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.749, 0.0, 1.0), "Breps"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Surface As ModelLayer = New Attributes With {
       .RuntimeId = CType(New Guid("{42FE60E9-82AE-4F94-BBE5-9A9539AED834}"), ModelContentId),
       .Path = "Grasshopper::Surfaces",
       .DisplayColor = CType(New Rhino.Display.ColorRGBA(1.0, 0.0, 1.0), ModelColor),
       .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(1.0, 0.0, 1.0), "Surfaces"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Extrusion As ModelLayer = New Attributes With {
       .RuntimeId = CType(New Guid("{33D3D364-DB86-4032-8793-30AF8BFC77F4}"), ModelContentId),
       .Path = "Grasshopper::Extrusions",
       .DisplayColor = CType(New Rhino.Display.ColorRGBA(0.827, 0.0, 0.686), ModelColor),
       .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(0.827, 0.0, 0.686), "Extrusions"), ModelRenderMaterial)
    }

    Friend Shared ReadOnly Property Light As ModelLayer = New Attributes With {
      .RuntimeId = CType(New Guid("{027c6188-1652-4886-90c8-aafa0e73cfbf}"), ModelContentId),
      .Path = "Grasshopper::Lights",
      .DisplayColor = CType(New Rhino.Display.ColorRGBA(1.0, 0.823, 0.0, 0.6), ModelColor),
      .Material = CType(ModelRenderMaterial.Attributes.From(New Rhino.Display.ColorRGBA(1.0, 0.823, 0.0, 0.6), "Lights"), ModelRenderMaterial)
    }

#End Region

#Region "properties"

    ''' <summary>
    ''' Unset is the root Grasshopper layer. Shared initialisers run in textual order, so this line
    ''' must stay below the Grasshopper property, or Unset would be captured as Nothing.
    ''' </summary>
    Public Shared ReadOnly Property Unset As ModelLayer = Grasshopper

    ''' <summary>
    ''' Lets attributes be used wherever a ModelLayer is expected; Nothing stays Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelLayer
      If attributes Is Nothing Then Return Nothing
      Return New ModelLayer(attributes)
    End Operator

    ''' <summary>
    ''' Converts through Attributes, so a Nothing path gives a Nothing layer.
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelLayer
      Return CType(CType(path, Attributes), ModelLayer)
    End Operator

    ''' <summary>
    ''' Converts a Rhino layer to content. Nothing, deleted and reference-model layers (non-zero
    ''' ReferenceModelSerialNumber) give Nothing. A layer outside any document is snapshotted
    ''' directly. A document layer must resolve through ModelManifest, or the conversion throws
    ''' InvalidCastException naming the missing id.
    ''' </summary>
    Public Shared Widening Operator CType(layer As Rhino.DocObjects.Layer) As ModelLayer

      If layer Is Nothing Then Return Nothing
      If layer.IsDeleted Then Return Nothing
      If layer.ReferenceModelSerialNumber <> 0 Then Return Nothing

      Dim document As RhinoDoc = layer.Document

      If document Is Nothing Then Return CType(Attributes.From(layer), ModelLayer)

      Dim content As ModelLayer = Nothing
      If Not ModelManifest.TryGetReference(document, layer.Id, content) Then Throw New InvalidCastException($"{layer.Id} not found")

      Return content

    End Operator

    Public Shared Shadows Function Cast(source As Object) As ModelLayer
      ' Delegates to the generic content cast with this type's attributes.
      Return ModelContent.Cast(Of Attributes, ModelLayer)(source)
    End Function

#End Region

#Region "enabler"

    ''' <summary>
    ''' Registers the enabler for Rhino layers when the class is first used; ContentEnabler returns
    ''' this instance.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(GetType(Rhino.DocObjects.Layer), New ModelContentEnabler())

    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelComponentContent.ModelContentEnabler(Of ModelLayer, Rhino.DocObjects.Layer)

      Public Overrides ReadOnly Property ContentType As Global.Grasshopper.Rhinoceros.ContentType
        Get
          Return Global.Grasshopper.Rhinoceros.ContentType.Layers
        End Get
      End Property

      ''' <summary>
      ''' Pushes the content into the target document and returns True when a layer ends up found or
      ''' created, with its braced id in externalId. Lookup tries the runtime id, then the full
      ''' path. A deleted match can be undeleted, and a missing layer can be added. Attributes are
      ''' then written only when modify is set and the layer differs under the chosen comparer. Each
      ''' stage is limited by the context's permission flags.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelLayer, context As PushContentContext, ByRef externalId As String) As Boolean

        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        ' Lookup by runtime id happens only when Locate is allowed and no batch layer path is set
        ' for layers. With a batch, the path decides.
        Dim locate As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(Me.ContentType).IsDefault

        Dim contentPath As ModelContentName = context.Path(modelContent)
        Dim parentPath As ModelContentName = contentPath.Parent
        Dim stem As ModelContentName = contentPath.Stem
        ' Holds no value when not locating, which sends Find straight to the path lookup.
        Dim runtimeId As Guid? = If(locate, modelContent.RuntimeId(context.Target), Nothing)

        Dim layer As Rhino.DocObjects.Layer = Nothing

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          If runtimeId.HasValue Then
            ' An empty runtime id cannot match any layer, so the push fails outright instead of
            ' falling back to the path.
            If runtimeId.Value = Guid.Empty Then Return False
            layer = TryCast(context.Target.Manifest.FindId(runtimeId.Value, Rhino.DocObjects.ModelComponentType.Layer), Rhino.DocObjects.Layer)
          End If

          ' No id match, so the full path is tried next. Content without a path cannot be found
          ' and fails.
          If layer Is Nothing Then
            If contentPath.IsDefaultOrEmpty Then Return False
            Dim index As Integer = context.Target.Layers.FindByFullPath(CStr(contentPath), -1)
            layer = If(index < 0, Nothing, context.Target.Layers(index))
          ElseIf layer.IsDeleted Then
            If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False

            Dim deletedName As String = layer.DeletedName
            If context.Target.Manifest.FindName(deletedName, Rhino.DocObjects.ModelComponentType.Layer, layer.ParentLayerId) IsNot Nothing Then
              Return context.Error($"Failed to undelete {modelContent.TypeName} : {layer.Id:B} name is in use")
            End If

            If Not context.Target.Layers.Undelete(layer.Index) Then
              Return context.Error($"Failed to recover {modelContent.TypeName} : {layer.Id:B}")
            End If

            ' After undeleting, the layer is reduced to its identity and marked for modification.
            ' The pushed attributes are then applied over defaults rather than over whatever the
            ' deleted layer held. It is tracked like a newly added layer.
            modify = True
            layer = DuplicateLayer(layer, True)
            layer.Name = deletedName
            TrackContent(layer, context.TrackingId)
          End If

        Else

          ' Without Find, a fresh unique name is built: an empty stem becomes "Layer", and
          ' counters are tried from 1 upward until the full path is free. For example, stem
          ' "Curves" under "Grasshopper" tries "Grasshopper::Curves (1)", then "(2)", and so on.
          stem = If(stem.IsDefaultOrEmpty, CType("Layer", ModelContentName), stem)
          Dim counter As Integer = 0
          Dim candidate As String
          Do
            counter += 1
            candidate = $"{stem} ({counter})"
          Loop While context.Target.Layers.FindByFullPath(If(parentPath.IsDefaultOrEmpty, candidate, CStr(parentPath / CType(candidate, ModelContentName))), -1) >= 0
          stem = candidate

        End If

        ' Adding a layer first makes sure the parent path exists by pushing it recursively without
        ' a batch. If the parent cannot be referenced, the push fails.
        If layer Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then

          Dim parentLayerId As Guid = Guid.Empty
          If Not parentPath.IsDefaultOrEmpty Then
            Dim parentLayer As Rhino.DocObjects.Layer = ModelLayer.PushReference(context.NoBatch(), CStr(parentPath))
            If parentLayer Is Nothing Then Return False
            parentLayerId = parentLayer.Id
          End If

          ' The Unset path always reuses Unset's fixed id. Other content keeps its own id when it
          ' has one and otherwise gets a new one.
          Dim newLayer As New Rhino.DocObjects.Layer With {
            .Id = If(contentPath = ModelLayer.Unset.Path, ModelLayer.Unset.Id.Value, If(modelContent.Id, Guid.NewGuid())),
            .Name = CStr(stem),
            .ParentLayerId = parentLayerId,
            .IsExpanded = False
          }
          SetLayerDefaultAttributes(newLayer)

          Dim addedIndex As Integer = context.Target.Layers.Add(newLayer)
          If addedIndex < 0 Then Return False

          modify = True
          ' Name and parent were just set on creation, so clearing them keeps the rename logic
          ' below from running again.
          stem = Nothing
          parentPath = Nothing
          ' The layer is re-read from the table so that later edits start from the document's
          ' instance.
          layer = context.Target.Layers(addedIndex)
          TrackContent(layer, context.TrackingId)

        End If

        ' When the content is the Unset layer but the layer found sits at another path, the layer
        ' is moved and renamed back to Unset's parent and name.
        Dim isUnset As Boolean? = If(layer Is Nothing, False, modelContent.Id = ModelLayer.Unset.Id)
        If isUnset AndAlso Not String.Equals(layer.FullPath, CStr(ModelLayer.Unset.Path)) Then
          parentPath = ModelLayer.Unset.Parent
          stem = ModelLayer.Unset.Name
          modify = True
        End If

        If layer IsNot Nothing Then
          If modify Then
            ' Reference layers cannot be changed. Only a primary push reports this as an error;
            ' other pushes keep the layer as it is and still return it.
            If layer.IsReference Then
              If context.Primary Then Return context.Error("Reference content is read-only")
            Else
              Dim tracked As Boolean = IsContentTracked(layer, context.TrackingId)
              ' Tracked layers are compared strictly. Untracked layers only need to be alike, so
              ' user edits that do not matter are not overwritten.
              Dim comparer As IEquivalenceComparer = If(tracked, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)

              Dim current As Attributes = CType(layer, ModelLayer).Attribs
              ' On the current layer, hidden and locked are never written (see below). The
              ' comparison copy takes those three values from the pushed content, so a difference
              ' that can never be applied does not trigger a rewrite.
              If layer.Index = context.Target.Layers.CurrentLayerIndex Then
                current = DirectCast(current.Clone(), Attributes)
                current.Hidden = modelContent.Hidden
                current.HiddenOnModel = modelContent.HiddenOnModel
                current.Locked = modelContent.Locked
              End If

              If Not comparer.Equivalents(modelContent.Attribs, current) Then

                Dim parentId As Guid?
                ' A parent path that is set means the layer may move. The target parent id becomes
                ' Guid.Empty for the root or the pushed parent's id. The final name must be free
                ' under that parent, or the push fails with an error.
                If Not parentPath.IsDefault Then
                  parentId = Guid.Empty
                  If Not parentPath.IsDefaultOrEmpty Then
                    Dim parentLayer As Rhino.DocObjects.Layer = ModelLayer.PushReference(context.NoBatch(), CStr(parentPath))
                    If parentLayer Is Nothing Then Return False
                    parentId = parentLayer.Id
                  End If

                  If layer.ParentLayerId <> parentId OrElse (Not stem.IsDefault AndAlso stem <> layer.Name) Then
                    Dim newName As String = If(stem.IsDefault, layer.Name, CStr(stem))
                    If context.Target.Manifest.FindName(newName, Rhino.DocObjects.ModelComponentType.Layer, parentId.Value) IsNot Nothing Then
                      Return context.Error($"Can't rename layer '{layer.FullPath}' as '{parentPath / CType(newName, ModelContentName)}' because this name is already in use")
                    End If
                  End If
                ElseIf Not stem.IsDefault AndAlso stem <> layer.Name AndAlso context.Target.Manifest.FindName(CStr(stem), Rhino.DocObjects.ModelComponentType.Layer, layer.ParentLayerId) IsNot Nothing Then
                  Return context.Error($"Can't rename layer '{layer.FullPath}' as '{parentPath / stem}' because this name is already in use")
                End If

                ' The index is kept because the layer is about to be replaced by a detached
                ' duplicate. Layers.Modify later writes that duplicate back at this index.
                Dim layerIndex As Integer = layer.Index
                layer = DuplicateLayer(layer, tracked)
                If tracked Then TrackContent(layer, context.TrackingId)

                Dim renamed As Boolean = False
                If parentId.HasValue AndAlso parentId.Value <> layer.ParentLayerId Then
                  renamed = True
                  layer.ParentLayerId = parentId.Value
                End If

                If Not stem.IsDefault AndAlso Not String.Equals(layer.Name, CStr(stem)) Then
                  renamed = True
                  layer.Name = CStr(stem)
                End If

                ' Always true at this point. Resetting modify here makes it record whether any
                ' attribute actually changed.
                If modify Then
                  modify = False

                  ' The current layer's hidden and locked states are left untouched; only the
                  ' other layers take them from the content.
                  If layer.Index <> context.Target.Layers.CurrentLayerIndex Then
                    If modelContent.Hidden.HasValue Then
                      If IsLayerHidden(layer) <> modelContent.Hidden.Value Then
                        SetLayerHidden(layer, modelContent.Hidden.Value)
                        modify = True
                      End If
                    End If

                    If modelContent.HiddenOnModel.HasValue Then
                      If IsLayerHiddenOnModel(layer) <> modelContent.HiddenOnModel.Value Then
                        SetLayerHiddenOnModel(layer, modelContent.HiddenOnModel.Value)
                        modify = True
                      End If
                    End If

                    If modelContent.Locked.HasValue Then
                      If IsLayerLocked(layer) <> modelContent.Locked.Value Then
                        SetLayerLocked(layer, modelContent.Locked.Value)
                        modify = True
                      End If
                    End If
                  End If

                  If modelContent.HiddenOnNewDetail.HasValue Then
                    ' The stored flag is the inverse of visibility, so equal values mean the layer
                    ' disagrees with the content. For example, HiddenOnNewDetail True with
                    ' visibility True gives False.
                    If layer.PerViewportIsVisibleInNewDetails = modelContent.HiddenOnNewDetail.Value Then
                      layer.PerViewportIsVisibleInNewDetails = Not modelContent.HiddenOnNewDetail.Value
                      modify = True
                    End If
                  End If

                  If modelContent.DisplayColor.HasValue Then
                    If layer.Color <> modelContent.DisplayColor.Value Then
                      layer.Color = modelContent.DisplayColor.Value
                      modify = True
                    End If
                  End If

                  If modelContent.DraftingColor.HasValue Then
                    If layer.PlotColor <> modelContent.DraftingColor.Value Then
                      layer.PlotColor = modelContent.DraftingColor.Value
                      modify = True
                    End If
                  End If

                  If modelContent.Linetype IsNot Nothing Then
                    ' The linetype is pushed first. If it cannot be referenced, the index falls
                    ' back to -1, the continuous default.
                    Dim linetypeIndex As Integer = If(ModelLinetype.PushReference(context, modelContent.Linetype)?.Index, -1)
                    If layer.LinetypeIndex <> linetypeIndex Then
                      layer.LinetypeIndex = linetypeIndex
                      modify = True
                    End If
                  End If

                  If modelContent.LineWeight.HasValue Then
                    If layer.PlotWeight <> modelContent.LineWeight.Value Then
                      layer.PlotWeight = modelContent.LineWeight.Value
                      modify = True
                    End If
                  End If

                  ' Three outcomes: no style clears both the index and any custom style; a style
                  ' with a negative index is not in the table and is embedded as a custom style;
                  ' otherwise the table index is used and any custom style is removed. Any set
                  ' section style marks the layer modified.
                  If modelContent.SectionStyle IsNot Nothing Then
                    Dim style As Rhino.DocObjects.SectionStyle = ModelSectionStyle.PushReference(context, modelContent.SectionStyle)
                    If style Is Nothing Then
                      layer.SectionStyleIndex = -1
                      layer.RemoveCustomSectionStyle()
                    ElseIf style.Index < 0 Then
                      layer.SectionStyleIndex = -1
                      layer.SetCustomSectionStyle(style)
                    Else
                      layer.SectionStyleIndex = style.Index
                      layer.RemoveCustomSectionStyle()
                    End If
                    modify = True
                  End If

                  If modelContent.Material IsNot Nothing Then
                    Dim materialIndex As Integer = layer.RenderMaterialIndex
                    ' The default render material, matched by id or path, means no material, so
                    ' the index becomes -1.
                    If modelContent.Material.Id = ModelRenderMaterial.Default.Id OrElse modelContent.Material.Path = ModelRenderMaterial.Default.Path Then
                      materialIndex = -1
                    Else
                      ' A layer without a material gets a new table entry. The pushed material is
                      ' then written into that entry, and an existing material is edited in place.
                      If layer.RenderMaterialIndex < 0 Then
                        materialIndex = context.Target.Materials.Add()
                      End If

                      Dim renderMaterial As Rhino.DocObjects.Material = context.Target.Materials(materialIndex)
                      If modelContent.Material.PushReference(context, renderMaterial) AndAlso Not context.Target.Materials.Modify(renderMaterial, materialIndex, True) Then
                        Return context.Error("Failed to update material")
                      End If
                    End If

                    If layer.RenderMaterialIndex <> materialIndex Then
                      layer.RenderMaterialIndex = materialIndex
                      modify = True
                    End If
                  End If

                  ' Pushed user text is written whenever the content carries it, and the layer is
                  ' marked modified without a comparison.
                  If Not modelContent.UserText.IsDefault Then
                    UserTextExtensions.SetUserStrings(layer, modelContent.UserText)
                    modify = True
                  End If

                  ' Notes and tags are stored in the user dictionary, mirroring
                  ' ExtractExtendedAttributesFrom in Attributes.From.
                  If modelContent.Notes IsNot Nothing OrElse Not modelContent.Tags.IsDefault Then
                    ApplyExtendedAttributesTo(layer.UserDictionary, modelContent)
                    modify = True
                  End If
                End If

                ' Edits go to the detached duplicate and reach the document only here. A failed
                ' commit is reported as a warning, not an error. Afterwards the table's instance
                ' is re-read.
                If renamed OrElse modify Then
                  If Not context.Target.Layers.Modify(layer, layerIndex, True) Then
                    Return context.Warning("Failed to modify attributes")
                  End If
                  layer = context.Target.Layers(layerIndex)
                End If

              End If
            End If
          End If
        End If

        ' Reports the id in braces. When no layer was found, the id text is empty and the push
        ' returns False.
        externalId = $"{{{layer?.Id}}}"
        Return layer IsNot Nothing

      End Function

    End Class

#End Region

#Region "baking"

    ''' <summary>
    ''' Bakes by pushing this layer into the document. An invalid layer needs the user's consent
    ''' first. A parsed result id is tracked so later pushes can recognise the layer, and success
    ''' means a non-empty id came back.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

      Dim output As String = Nothing
      If Not ModelContentExtension.PushContent(Me, PushContentContext.Bake.Content(doc, Nothing), output) Then Return False
      If Guid.TryParse(output, obj_guid) Then ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)

      Return obj_guid <> Nothing

    End Function

#Region "references"

    ''' <summary>
    ''' Collects the ids this content depends on. A runtime id with a document adds the layer and
    ''' then each of its ancestors, walking up ParentLayer until none is left. Without a document,
    ''' the raw id is added as it is. Linetype, material and section style add their own references.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then
        Dim document = Attribs.RuntimeId.Value.Document
        If document IsNot Nothing Then
          Dim layer As Rhino.DocObjects.Layer = document.Layers.FindId(Attribs.RuntimeId.Value.ContentId)
          While layer IsNot Nothing
            references.Add(New ModelContentId(document, layer.Id))
            layer = layer.ParentLayer(False)
          End While
        Else
          references.Add(Attribs.RuntimeId.Value)
        End If
      End If
      Linetype?.GetReferences(references)
      Material?.GetReferences(references)
      SectionStyle?.GetReferences(references)
    End Sub

    Friend Shared Function PushReference(context As PushContentContext, value As String) As Rhino.DocObjects.Layer
      ' The Unset path takes the batch-aware route with no value, so it resolves to the batch
      ' layer when one is set.
      If value = Unset.Path Then Return PushReference(context, Nothing, True)
      Return PushReference(context, CType(value, ModelLayer))
    End Function

    ''' <summary>
    ''' Resolves content to a layer in the target document. Nothing, or a request to use Unset, goes
    ''' through the batch: with no batch, or a batch equal to Unset's path, Unset is used; otherwise
    ''' Unset's attributes are given the batch path. A value pushed with useUnset under a batch is
    ''' re-parented under that batch. Failures are reported to the context and return Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelLayer, Optional useUnset As Boolean = False) As Rhino.DocObjects.Layer

      Dim reference As String = Nothing
      If useUnset OrElse value Is Nothing Then

        Dim batch = context.Batch(ContentType.Layers)

        If value Is Nothing Then

          If batch.IsDefaultOrEmpty OrElse batch = Unset.Path Then
            value = Unset
          Else
            Dim layerAttribs = Unset.ToAttributes()
            ' The runtime id is dropped so the copy is found by its new path, not as Unset.
            layerAttribs.RuntimeId = Nothing
            layerAttribs.Path = batch
            value = layerAttribs
          End If

        ElseIf useUnset And value IsNot Nothing AndAlso Not batch.IsDefault Then

          Dim layerAttribs = value.ToAttributes()
          layerAttribs.RuntimeId = Nothing
          layerAttribs.Parent = batch
          value = CType(layerAttribs.ToModelData, ModelLayer)

        End If

        Dim layerId As Guid
        ' UnsetReference handles the fallback-layer case, and the returned reference text has to
        ' parse as a layer id.
        If context.UnsetReference(value, reference) AndAlso Guid.TryParse(reference, layerId) _
          Then Return context.Target.Layers.FindId(layerId)

      Else

        Dim layerId As Guid
        If context.Reference(value, reference) AndAlso Guid.TryParse(reference, layerId) _
          Then Return context.Target.Layers.FindId(layerId)

      End If

      ' Reached whenever neither branch yields a layer id that parses.
      context.Error($"Failed to reference {value}")
      Return Nothing

    End Function

#End Region

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Draws the layer's display colour as a grey capsule swatch, using the Void colour when no
    ''' colour is set. The area shrinks by half a pixel on each side. A colour that is not fully
    ''' opaque first gets a checker background one pixel further in, so transparency stays visible.
    ''' An invalid layer draws nothing and returns False.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
      If Not IsValid Then Return False
      Dim fillColor As Color = DisplayColor.GetValueOrDefault(ModelColors.Void)
      area.Inflate(-0.5F, -0.5F)
      If fillColor.A <> 255 Then
        Dim tiny = area
        tiny.Inflate(-1, -1)
        GUI.GH_GraphicsUtil.RenderCheckerBackground(graphics, tiny, alpha)
      End If
      Using capsule As GUI.Canvas.GH_Capsule = GUI.Canvas.GH_Capsule.CreateCapsule(area, GUI.Canvas.GH_Palette.Grey)
        capsule.Render(graphics, DisplayColor.GetValueOrDefault(ModelColors.Void))
      End Using
      Return True
    End Function

  End Class

End Namespace
