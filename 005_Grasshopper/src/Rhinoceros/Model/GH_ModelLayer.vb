' Wraps a Rhino document layer as Grasshopper model content. The nested Attributes class holds the
' optional layer settings; it is what gets compared, serialized and read from a Rhino Layer. The
' outer class exposes those settings read-only, converts from strings, attribute sets and Rhino
' layers, and defines a fixed family of Grasshopper layers whose root layer also serves as Unset.
' Baking and referencing go through PushReference into the shared ModelContentEnabler, whose
' SubPushContent finds, undeletes or adds the target layer and then writes only the settings that
' carry a value. Parent layers, linetypes and materials are pushed first through their own
' PushReference calls.
Option Strict On

Imports System.Drawing
Imports System.Runtime.InteropServices

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render

Imports GH_IO.Serialization

Namespace Grasshopper.Rhinoceros.Model


  ''' <summary>
  ''' Represents generic Rhino model layer
  ''' </summary>
  <TypeName("Model Layer")>
  <TypeDescription("Rhino model layer")>
  Public NotInheritable Class GH_ModelLayer
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData


    ''' <summary>
    ''' Layer attribute set. Every property is nullable or a reference, so Nothing means the value
    ''' is not specified: ToDetails skips it and SubPushContent leaves the document layer's value as
    ''' it is.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes
      Implements IEquivatable(Of Attributes)


#Region "construction"
      Public Sub New()
      End Sub
#End Region


#Region "formatting"
      ''' <summary>
      ''' Lists only the properties that have a value, one per line. User text shows at most six
      ''' entries plus a count of the rest.
      ''' </summary>
      Public Overrides Function ToDetails() As String

        Dim l As New List(Of String)

        'hidden
        If Hidden.HasValue Then
          l.Add($"Hidden = {Hidden.Value}")
        End If

        'locked
        If Locked.HasValue Then
          l.Add($"Locked = {Locked.Value}")
        End If

        'display colour
        If DisplayColor.HasValue Then
          l.Add($"Display Colour = {GH_Format.FormatColour(CType(DisplayColor.Value, Color))}")
        End If

        'material
        If Material IsNot Nothing Then
          l.Add($"Material = {Material.DisplayName}")
        End If

        'linetype
        If Linetype IsNot Nothing Then
          l.Add($"Linetype = {Linetype.DisplayName}")
        End If

        'print colour
        If DraftingColor.HasValue Then
          l.Add($"Print Colour = {GH_Format.FormatColour(CType(DraftingColor.Value, Color))}")
        End If

        'print width
        If LineWeight.HasValue Then
          l.Add($"Print Width = {GH_Format.FormatDouble(LineWeight.Value)}")
        End If

        'user text
        If Not UserText.IsDefaultOrEmpty Then
          l.Add("User Text Entries:")


          ' Holds the number of user text entries, not a padding width; only the first six are
          ' listed.
          Dim l_padding As Integer = UserText.Count
          For Each kvp In UserText.Take(Math.Min(l_padding, 6))
            l.Add($"  {kvp.Key} = {kvp.Value}")
          Next
          ' The remainder is summarised with singular or plural wording, e.g. 7 entries gives "1
          ' more value…" and 9 entries gives "3 more values…".
          If l_padding > 6 Then
            If l_padding = 7 Then
              l.Add($"  {l_padding - 6} more value…")
            Else
              l.Add($"  {l_padding - 6} more values…")
            End If
          End If
        End If

        ' Blank lines are dropped and every line gets two more leading spaces, so property lines
        ' end up indented by two spaces and user text entries by four.
        Return String.Join(Environment.NewLine, l.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function
#End Region


#Region "properties"

      Public Property Hidden As Boolean?

      Public Property Locked As Boolean?

      Public Property DisplayColor As ModelColor?

      Public Property DraftingColor As ModelColor?

      Public Property Linetype As GH_ModelLinetype

      Public Property LineWeight As Double?

      Public Property Material As GH_ModelRenderMaterial
#End Region


#Region "comparison"
      ''' <summary>
      ''' XORs the base hash with the hash of each layer property under DefaultEquality, so
      ''' attribute sets with the same values hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Dim c = EquivalenceComparisons.DefaultEquality
        Return MyBase.GetHashCode() Xor
               c.GetHashCode(Hidden) Xor c.GetHashCode(Locked) Xor
               c.GetHashCode(DisplayColor) Xor c.GetHashCode(DraftingColor) Xor c.GetHashCode(Linetype) Xor c.GetHashCode(LineWeight) Xor
               c.GetHashCode(Material)
      End Function

      Public Overrides Function Equals(other As Object) As Boolean
        ' TryCast turns any object that is not an Attributes, and Nothing, into Nothing, which the
        ' typed overload reports as unequal.
        Return Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(other As Attributes) As Boolean
        If other Is Nothing Then Return False
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Checks the base attributes first and then each layer property pairwise with the given
      ''' comparer, stopping at the first mismatch. SubPushContent calls this through AlikeComparer
      ''' to decide whether a document layer needs changes.
      ''' </summary>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer) AndAlso
               comparer.Equivalents(Hidden, other.Hidden) AndAlso comparer.Equivalents(Locked, other.Locked) AndAlso
               comparer.Equivalents(DisplayColor, other.DisplayColor) AndAlso comparer.Equivalents(DraftingColor, other.DraftingColor) AndAlso comparer.Equivalents(Linetype, other.Linetype) AndAlso comparer.Equivalents(LineWeight, other.LineWeight) AndAlso
               comparer.Equivalents(Material, other.Material)
      End Function

      ''' <summary>
      ''' Explicit interface member that only forwards to the Friend overload.
      ''' </summary>
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function
#End Region


#Region "overrides"

      ''' <summary>
      ''' Wraps this attribute set in a new model layer.
      ''' </summary>
      Public Overrides Function ToModelData() As GH_ModelData
        Return New GH_ModelLayer(Me)
      End Function

      ''' <summary>
      ''' A name becomes an attribute set with only Path filled; Nothing stays Nothing, so the
      ''' string-to-layer conversion also yields Nothing.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        Return If(name Is Nothing, Nothing, New Attributes() With {.Path = name})
      End Operator

#End Region


#Region "rhino interop"

      ''' <summary>
      ''' Takes a snapshot of every setting of a Rhino layer. The layer's own document is preferred
      ''' over the argument, and the linetype and material are resolved by index in that document.
      ''' </summary>
      Friend Shared Function From(layer As Layer, Optional document As RhinoDoc = Nothing) As Attributes
        If layer Is Nothing Then Return Nothing

        'data
        document = If(layer.Document, document)
        ' Layers without user strings share ModelUserText.Empty instead of a new collection.
        Dim result As New Attributes() With {
          .Path = layer.FullPath,
          .UserText = If(layer.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(layer.GetUserStrings())),
          .Hidden = IsHidden(layer),
          .Locked = IsLocked(layer),
          .DisplayColor = CType(layer.Color, ModelColor),
          .DraftingColor = CType(layer.PlotColor, ModelColor),
          .Linetype = GH_ModelLinetype.FromIndex(document, layer.LinetypeIndex),
          .LineWeight = layer.PlotWeight,
          .Material = GH_ModelRenderMaterial.FromIndex(document, layer.RenderMaterialIndex)
        }

        'notes, tags
        GH_ModelContent.ExtractExtendedAttributesFrom(layer.UserDictionary, result)

        Return result
      End Function

#End Region


#Region "serialization"
      ''' <summary>
      ''' The base class writes first, and its failure aborts the write. The keys here must match
      ''' the ones ReadData reads.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean

        'write
        If Not MyBase.WriteData(writer) Then Return False
        GH_ModelData.Write(writer, "Hidden", Hidden)
        GH_ModelData.Write(writer, "Locked", Locked)
        GH_ModelData.WriteValue(writer, "DisplayColor", DisplayColor)
        GH_ModelData.WriteValue(writer, "DraftingColor", DraftingColor)
        GH_ModelData.Write(writer, "Linetype", Linetype)
        GH_ModelData.Write(writer, "LineWeight", LineWeight)
        GH_ModelData.Write(writer, "Material", Material)

        'success
        Return True
      End Function

      ''' <summary>
      ''' Reads the same keys WriteData writes; a failed base read aborts before any layer property
      ''' is touched.
      ''' </summary>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean

        'read
        If Not MyBase.ReadData(reader) Then Return False
        GH_ModelData.Read(reader, "Hidden", Hidden)
        GH_ModelData.Read(reader, "Locked", Locked)
        GH_ModelData.ReadValue(reader, "DisplayColor", DisplayColor)
        GH_ModelData.ReadValue(reader, "DraftingColor", DraftingColor)
        GH_ModelData.Read(reader, "Linetype", Linetype)
        GH_ModelData.Read(reader, "LineWeight", LineWeight)
        GH_ModelData.Read(reader, "Material", Material)

        'success
        Return True
      End Function
#End Region

    End Class

#Region "statics"

    ''' <summary>
    ''' A single empty attribute set shared by the parameterless and id-based constructors and
    ''' returned as DefaultAttributes.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()


    ''' <summary>
    ''' A layer counts as hidden only when both its current and its persistent visibility are off. A
    ''' layer that is visible now but persistently off reads as not hidden.
    ''' </summary>
    Private Shared Function IsHidden(layer As Layer) As Boolean
      Return Not layer.IsVisible And Not layer.PersistentVisibility
    End Function

    ''' <summary>
    ''' Writes both visibility flags together so IsHidden reads back the value just set.
    ''' </summary>
    Private Shared Sub SetHidden(layer As Layer, hidden As Boolean)
      layer.IsVisible = Not hidden
      layer.PersistentVisibility = Not hidden
    End Sub

    ''' <summary>
    ''' Locked only when both the current lock and the persistent lock are on, mirroring IsHidden.
    ''' </summary>
    Private Shared Function IsLocked(layer As Layer) As Boolean
      Return layer.IsLocked And layer.GetPersistentLocking()
    End Function

    ''' <summary>
    ''' Sets both lock flags together so IsLocked reads back the value just set.
    ''' </summary>
    Private Shared Sub SetLocked(layer As Layer, locked As Boolean)
      layer.IsLocked = locked
      layer.SetPersistentLocking(locked)
    End Sub


#End Region


#Region "attributes"
    ''' <summary>
    ''' Returns a clone, so callers can edit the attribute set without changing this instance.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Typed view of the base storage. The DirectCast relies on every constructor here passing an
    ''' Attributes instance.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    ''' <summary>
    ''' These read-only properties forward to Attribs. To change a value, edit the result of
    ''' ToAttributes and build a new model layer from it.
    ''' </summary>
    Public ReadOnly Property Hidden As Boolean?
      Get
        Return Attribs.Hidden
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

    Public ReadOnly Property Linetype As GH_ModelLinetype
      Get
        Return Attribs.Linetype
      End Get
    End Property

    Public ReadOnly Property LineWeight As Double?
      Get
        Return Attribs.LineWeight
      End Get
    End Property

    Public ReadOnly Property Material As GH_ModelRenderMaterial
      Get
        Return Attribs.Material
      End Get
    End Property
#End Region


#Region "construction"
    ''' <summary>
    ''' Content with no settings and no id, backed by the shared default attribute set.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Builds a detached snapshot of the layer's settings. The CType(Layer) operator instead
    ''' returns a reference resolved through the document manifest.
    ''' </summary>
    Public Sub New(layer As Layer)
      MyBase.New(Attributes.From(layer))
    End Sub
    ''' <summary>
    ''' A reference to a layer by document and id, carrying only the default attributes.
    ''' </summary>
    Public Sub New(doc As RhinoDoc, id As Guid)
      MyBase.New(_DefaultAttribs, New ModelContentId(doc, id))
    End Sub
    ''' <summary>
    ''' A negative index maps to Unset. An index inside the document's layer table goes through the
    ''' Layer widening conversion. A missing document or an index past the end yields Nothing; for
    ''' example, index 5 in a table of 3 layers returns Nothing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelLayer
      If index < 0 Then Return Unset
      If document IsNot Nothing AndAlso index < document.Layers.Count Then Return document.Layers(index)
      Return Nothing
    End Function
#End Region


#Region "properties"

    ''' <summary>
    ''' Root layer of the fixed Grasshopper family, locked and with a fixed id. Unset below is this
    ''' same instance.
    ''' </summary>
    Friend Shared ReadOnly Property Grasshopper As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{FA799FFE-7493-499F-AF75-68B9B205AFB5}"),
      .Path = "Grasshopper",
      .Locked = True,
      .DisplayColor = CType(New ColorRGBA(0.6666666666666666, 1.0, 0.0, 0.785), ModelColor),
      .Material = CType(New ColorRGBA(0.6666666666666666, 1.0, 0.0, 0.785), GH_ModelRenderMaterial)
    }

    ''' <summary>
    ''' Child layers under the root, one per content kind. Each has a fixed id and uses the same
    ''' colour for display and material.
    ''' </summary>
    Friend Shared ReadOnly Property Annotation As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{7FF8C146-E9AF-41A9-9376-B92B3A2DEED9}"),
      .Path = "Grasshopper::Annotations",
      .DisplayColor = CType(New ColorRGBA(0.275, 0.275, 0.275), ModelColor),
      .Material = CType(New ColorRGBA(0.275, 0.275, 0.275), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Plane As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{08A4C8FA-3C4F-479F-A08D-C919DCE25283}"),
      .Path = "Grasshopper::Planes",
      .DisplayColor = CType(New ColorRGBA(0.4166666666666667, 0.4166666666666667, 0.4166666666666667), ModelColor),
      .Material = CType(New ColorRGBA(0.4166666666666667, 0.4166666666666667, 0.4166666666666667), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Point As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{BFB36863-18CE-475E-A8AD-CD74369D48B1}"),
      .Path = "Grasshopper::Points",
      .DisplayColor = CType(New ColorRGBA(0.0, 0.6666666666666666, 1.0), ModelColor),
      .Material = CType(New ColorRGBA(0.0, 0.6666666666666666, 1.0), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Curve As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{26AF0DA0-C757-424F-9602-ABA04313989D}"),
      .Path = "Grasshopper::Curves",
      .DisplayColor = CType(New ColorRGBA(0.0, 0.4166666666666667, 1.0), ModelColor),
      .Material = CType(New ColorRGBA(0.0, 0.4166666666666667, 1.0), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Mesh As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{44008006-1C4A-472A-9A4E-F5B4C045E403}"),
      .Path = "Grasshopper::Meshes",
      .DisplayColor = CType(New ColorRGBA(0.0, 0.247, 0.996), ModelColor),
      .Material = CType(New ColorRGBA(0.0, 0.247, 0.996), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property SubD As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{15C5AF3C-C2AC-4665-BAD4-D694C65B17BD}"),
      .Path = "Grasshopper::SubDs",
      .DisplayColor = CType(New ColorRGBA(0.437, 0.0, 1.0), ModelColor),
      .Material = CType(New ColorRGBA(0.437, 0.0, 1.0), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Brep As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{025948D2-48D9-475E-B101-33F908C0EB8F}"),
      .Path = "Grasshopper::Breps",
      .DisplayColor = CType(New ColorRGBA(0.749, 0.0, 1.0), ModelColor),
      .Material = CType(New ColorRGBA(0.749, 0.0, 1.0), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Surface As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{42FE60E9-82AE-4F94-BBE5-9A9539AED834}"),
      .Path = "Grasshopper::Surfaces",
      .DisplayColor = CType(New ColorRGBA(1.0, 0.0, 1.0), ModelColor),
      .Material = CType(New ColorRGBA(1.0, 0.0, 1.0), GH_ModelRenderMaterial)
    }
    Friend Shared ReadOnly Property Extrusion As GH_ModelLayer = New Attributes() With {
      .Id = New Guid("{33D3D364-DB86-4032-8793-30AF8BFC77F4}"),
      .Path = "Grasshopper::Extrusions",
      .DisplayColor = CType(New ColorRGBA(0.827, 0.0, 0.686), ModelColor),
      .Material = CType(New ColorRGBA(0.827, 0.0, 0.686), GH_ModelRenderMaterial)
    }
    ''' <summary>
    ''' The same instance as Grasshopper. SubPushContent compares against its Id to keep this layer
    ''' at the root and to give a newly added "grasshopper" layer this id.
    ''' </summary>
    Public Shared ReadOnly Property Unset As GH_ModelLayer = Grasshopper

#End Region


#Region "engine"

    ''' <summary>
    ''' One enabler shared by every model layer instance.
    ''' </summary>
    Private Shared SharedContentEnabler As New ModelContentEnabler

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLayer
      Return If(attributes Is Nothing, Nothing, New GH_ModelLayer(attributes))
    End Operator

    ''' <summary>
    ''' Chains name to Attributes with only Path set, then to a model layer; a Nothing name stays
    ''' Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelLayer
      Return CType(CType(name, Attributes), GH_ModelLayer)
    End Operator

    ''' <summary>
    ''' Deleted and reference layers give Nothing, and a layer outside any document becomes a
    ''' detached snapshot. A document layer is resolved through ModelManifest, and an id the
    ''' manifest does not know throws InvalidCastException.
    ''' </summary>
    Public Shared Widening Operator CType(layer As Layer) As GH_ModelLayer
      If layer Is Nothing Then Return Nothing
      If layer.IsDeleted Then Return Nothing
      If layer.IsReference Then Return Nothing

      'find document
      Dim doc = layer.Document
      If doc Is Nothing Then
        Return Attributes.From(layer)
      End If

      'get reference, may throw
      Dim reference As GH_ModelLayer = Nothing
      If Not ModelManifest.TryGetReference(doc, layer.Id, reference) Then Throw New InvalidCastException($"{layer.Id} not found")

      'success
      Return reference
    End Operator

    ''' <summary>
    ''' Delegates to the generic preferred cast, with Attributes as this type's attribute class.
    ''' </summary>
    Public Shared Function PreferredCast(source As Object) As GH_ModelLayer
      Return GH_ModelContent.PreferredCast(Of Attributes, GH_ModelLayer)(source)
    End Function

    ''' <summary>
    ''' Invalid content is baked only if the user agrees. The layer is pushed with a bake context,
    ''' and the id string returned by PushContent becomes obj_guid.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim layerId As String = Nothing
      If Me.PushContent(context, layerId) Then obj_guid = Guid.Parse(layerId)

      'success
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' The name "grasshopper", in any letter case, takes the unset path only when the batch leaves
    ''' it unchanged; PushReference then receives Nothing and resolves it to Unset. Any other name
    ''' is converted to a layer by path.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As String) As Layer
      If String.Equals(value, "grasshopper", StringComparison.OrdinalIgnoreCase) AndAlso context.Batch(value) = value Then
        Return PushReference(context, CType(Nothing, GH_ModelLayer), True)
      End If

      Return PushReference(context, CType(value, GH_ModelLayer), False)
    End Function

    ''' <summary>
    ''' Two routes: with _unset or a Nothing value, the layer is resolved through UnsetReference;
    ''' otherwise through Reference. Each route returns the target-table layer whose id matches the
    ''' name it yields.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLayer, Optional _unset As Boolean = False) As Layer
      Dim name As String = Nothing

      If _unset OrElse value Is Nothing Then

        If value Is Nothing Then

          'empty value, find or resolve the content
          Dim fullPath As String = context.Batch(Nothing)
          ' An empty batch path, or the root name in any case, resolves to Unset. Any other path
          ' gets a new attribute set for that path.
          If fullPath = String.Empty Or fullPath.ToLower() = "grasshopper" Then
            value = Unset

          Else

            'create content
            Dim parts() As String = fullPath.Split(ModelContentName.Separators, StringSplitOptions.RemoveEmptyEntries)
            ' Layers created from a bare path get this one colour for both display and material.
            Dim color_n As New ColorRGBA(0.0, 0.0, 1.0, 0.785)
            value = New Attributes() With {
              .Path = String.Join(ModelContentName.Separator, parts),
              .DisplayColor = CType(color_n, ModelColor),
              .Material = CType(color_n, GH_ModelRenderMaterial)
            }

          End If
        End If

        Dim unsetId As Guid
        ' The unset reference reports the layer id as a string. A name that is not a GUID falls
        ' through to Nothing.
        If context.UnsetReference(value, name) AndAlso Guid.TryParse(name, unsetId) Then
          Return context.Target.Layers.FindId(unsetId)
        End If

      Else
        Dim id As Guid
        ' Same lookup for ordinary references; a failed reference or a non-GUID name returns
        ' Nothing.
        If context.Reference(value, name) AndAlso Guid.TryParse(name, id) Then
          Return context.Target.Layers.FindId(id)
        End If
      End If

      'failed
      Return Nothing
    End Function

#End Region


#Region "content enabler"

    ''' <summary>
    ''' Pushes model layers into a Rhino document. It finds, undeletes or adds the layer and then
    ''' applies the attribute values that are set.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLayer)

      Public Sub New()
      End Sub

      ''' <summary>
      ''' path must not be Nothing. Empty segments are dropped, the last segment becomes name and
      ''' the rest, joined by Separator, becomes parent. Parts A, B and C give parent A and B joined
      ''' by Separator, and name C. An empty path gives an empty parent and an empty name.
      ''' </summary>
      Public Shared Sub SplitName(path As String, <Out> ByRef parent As String, <Out> ByRef name As String)
        Dim parts() As String = path.Split(ModelContentName.Separators, StringSplitOptions.RemoveEmptyEntries)
        parent = String.Join(ModelContentName.Separator, parts.Take(parts.Length - 1))
        name = If(parts.LastOrDefault(), String.Empty)
      End Sub

      Protected Overrides Function SubPushContent(modelContent As GH_ModelLayer, context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        ' Starts true only with Modify permission. Undeleting, adding or moving the unset layer to
        ' the root also sets it, which enables the modify block below.
        Dim modified As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        ' The batch maps the content path before it is split into parent and name.
        Dim fullPath As String = context.Batch(CType(modelContent.Path, String))
        Dim parentPath As String = Nothing
        Dim layerName As String = Nothing
        SplitName(fullPath, parentPath, layerName)

        Dim rhinoLayer As Layer = Nothing
        Dim index As Integer = -1

        'find existing layer
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          ' Content with an id is looked up by id only; an empty id fails at once.
          If modelContent.Id.HasValue Then
            If modelContent.Id.Value = Guid.Empty Then Return False

            rhinoLayer = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.Layer), Layer)
            index = If(rhinoLayer Is Nothing, -1, rhinoLayer.Index)
            ' For a deleted layer: Add permission is required, and a live layer with the deleted
            ' name under the same parent blocks restoring it. After undeleting, rhinoLayer becomes
            ' a new unattached Layer with the old index, id, name and parent, so the final Modify
            ' writes the full attribute set back.
            If index >= 0 AndAlso rhinoLayer.IsDeleted Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False

              Dim deletedName As String = rhinoLayer.DeletedName
              If context.Target.Manifest.FindName(deletedName, ModelComponentType.Layer, rhinoLayer.ParentLayerId) IsNot Nothing Then Return False
              If Not context.Target.Layers.Undelete(index) Then Return False

              TrackContent(rhinoLayer, context.TrackingId)
              modified = True
              rhinoLayer = New Layer() With {
                .Index = rhinoLayer.Index,
                .Id = rhinoLayer.Id,
                .Name = deletedName,
                .ParentLayerId = rhinoLayer.ParentLayerId
              }
            End If
          Else
            ' Content without an id is matched by full path, and a blank path cannot be matched.
            If String.IsNullOrWhiteSpace(fullPath) Then Return False

            index = context.Target.Layers.FindByFullPath(fullPath, -1)
            rhinoLayer = If(index < 0, Nothing, context.Target.Layers(index))
          End If
        Else
          'find a unique name
          layerName = If(String.IsNullOrWhiteSpace(layerName), "Layer", layerName)
          ' Without Find permission a new name is always made; the counter starts at 1, so "Wall"
          ' becomes "Wall (1)" even when "Wall" itself is free.
          Dim counter As Integer = 0
          Dim candidate As String
          Do
            counter += 1
            candidate = $"{layerName} ({counter})"
          Loop While context.Target.Layers.FindByFullPath(candidate, -1) >= 0
          layerName = candidate
        End If

        'add new layer
        If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' The parent path is pushed first by a recursive PushReference, which may create the
          ' ancestors. If that fails, the layer is not added.
          Dim parentId As Guid = Guid.Empty
          If Not String.IsNullOrEmpty(parentPath) Then
            Dim parentLayer As Layer = GH_ModelLayer.PushReference(context, parentPath)
            If parentLayer Is Nothing Then Return False
            parentId = parentLayer.Id
          End If

          ' A path equal to "grasshopper" always gets the Unset id. Other layers keep the content
          ' id or get a fresh GUID.
          Dim newLayer As New Layer() With {
            .Id = If(fullPath.ToLower() <> "grasshopper", If(modelContent.Id, Guid.NewGuid()), GH_ModelLayer.Unset.Id.Value),
            .Name = layerName,
            .ParentLayerId = parentId,
            .IsExpanded = False
          }
          index = context.Target.Layers.Add(newLayer)
          If index < 0 Then Return False

          modified = True
          ' The new layer already has its name and parent, so clearing these stops the modify
          ' block from renaming or re-parenting it.
          layerName = Nothing
          parentPath = Nothing
          rhinoLayer = context.Target.Layers(index)
          TrackContent(rhinoLayer, context.TrackingId)
        End If

        'the unset layer always lives at the root
        Dim isUnset As Boolean? = If(index < 0, False, modelContent.Id = GH_ModelLayer.Unset.Id)
        ' Renaming to the root under the root name sets modified, so the move is applied even
        ' without Modify permission.
        If isUnset AndAlso rhinoLayer.FullPath <> "Grasshopper" Then
          parentPath = String.Empty
          layerName = "Grasshopper"
          modified = True
        End If

        'modify layer
        If index >= 0 Then
          ' Changes are written only when modified is set and the content differs under
          ' AlikeComparer from the layer as read back through the Layer conversion.
          If modified AndAlso Not EquivalenceComparisons.AlikeComparer.Equivalents(modelContent.Attribs, CType(rhinoLayer, GH_ModelLayer).Attribs) Then
            ' A document-controlled layer is edited on a detached copy; the copy is then committed
            ' with Layers.Modify at the end.
            If rhinoLayer.IsDocumentControlled Then
              Dim copy As New Layer()
              copy.CopyAttributesFrom(rhinoLayer)
              rhinoLayer = copy
            End If

            ' Renames only when a name is pending; after an add the name is Nothing.
            If layerName IsNot Nothing AndAlso Not String.Equals(rhinoLayer.Name, layerName) Then
              rhinoLayer.Name = layerName
            End If

            ' An empty parentPath means the root (Guid.Empty); any other parent is pushed
            ' recursively, and failure aborts.
            If parentPath IsNot Nothing Then
              Dim parentId As Guid = Guid.Empty
              If Not String.IsNullOrEmpty(parentPath) Then
                Dim parentLayer As Layer = GH_ModelLayer.PushReference(context, parentPath)
                If parentLayer Is Nothing Then Return False
                parentId = parentLayer.Id
              End If
              If parentId <> rhinoLayer.ParentLayerId Then
                rhinoLayer.ParentLayerId = parentId
              End If
            End If

            ' Visibility and locking are left as they are on the document's current layer.
            If rhinoLayer.Index <> context.Target.Layers.CurrentLayerIndex Then
              Dim layerHidden As Boolean = GH_ModelLayer.IsHidden(rhinoLayer)
              If modelContent.Hidden.HasValue Then
                If layerHidden <> modelContent.Hidden.Value Then
                  GH_ModelLayer.SetHidden(rhinoLayer, modelContent.Hidden.Value)
                End If
              End If

              Dim layerLocked As Boolean = GH_ModelLayer.IsLocked(rhinoLayer)
              If modelContent.Locked.HasValue Then
                If layerLocked <> modelContent.Locked.Value Then
                  GH_ModelLayer.SetLocked(rhinoLayer, modelContent.Locked.Value)
                End If
              End If
            End If

            ' Each setting is assigned only when it has a value and differs from the layer.
            If modelContent.DisplayColor.HasValue Then
              If rhinoLayer.Color <> modelContent.DisplayColor.Value Then
                rhinoLayer.Color = CType(modelContent.DisplayColor.Value, Color)
              End If
            End If

            If modelContent.DraftingColor.HasValue Then
              If rhinoLayer.PlotColor <> modelContent.DraftingColor.Value Then
                rhinoLayer.PlotColor = CType(modelContent.DraftingColor.Value, Color)
              End If
            End If

            If modelContent.Linetype IsNot Nothing Then
              ' The linetype is pushed first. Integer.MinValue marks a failed push, which aborts
              ' the whole layer push.
              Dim linetypeIndex As Integer = If(GH_ModelLinetype.PushReference(context, modelContent.Linetype)?.Index, Integer.MinValue)
              If linetypeIndex = Integer.MinValue Then Return False
              If rhinoLayer.LinetypeIndex <> linetypeIndex Then
                rhinoLayer.LinetypeIndex = linetypeIndex
              End If
            End If

            If modelContent.LineWeight.HasValue Then
              If rhinoLayer.PlotWeight <> modelContent.LineWeight.Value Then
                rhinoLayer.PlotWeight = modelContent.LineWeight.Value
              End If
            End If

            ' The default material id clears the layer material (index -1). Any other material
            ' reuses the layer's material slot, or adds one if there is none, then pushes the
            ' material content into it and writes it back to the table.
            If modelContent.Material IsNot Nothing Then
              Dim materialIndex As Integer = rhinoLayer.RenderMaterialIndex
              If modelContent.Material.Id = GH_ModelRenderMaterial.Default.Id Then
                materialIndex = -1
              Else
                If rhinoLayer.RenderMaterialIndex < 0 Then
                  materialIndex = context.Target.Materials.Add()
                End If
                Dim renderMaterial = context.Target.Materials(materialIndex)
                If modelContent.Material.PushReference(context, renderMaterial) Then
                  context.Target.Materials.Modify(renderMaterial, materialIndex, True)
                End If
              End If
              If rhinoLayer.RenderMaterialIndex <> materialIndex Then
                rhinoLayer.RenderMaterialIndex = materialIndex
              End If
            End If

            ' User text is written only when it was specified; an empty but non-default collection
            ' is still applied.
            If Not modelContent.UserText.IsDefault Then
              UserTextExtensions.SetUserStrings(rhinoLayer, modelContent.UserText)
            End If

            ' Notes and tags go to the user dictionary only when at least one of them is set.
            If modelContent.Notes IsNot Nothing OrElse Not modelContent.Tags.IsDefault Then
              GH_ModelContent.ApplyExtendedAttributesTo(rhinoLayer.UserDictionary, modelContent)
            End If

            ' Commits the edited copy or unattached layer at its index; a failed Modify aborts the
            ' push.
            If Not rhinoLayer.IsDocumentControlled AndAlso Not context.Target.Layers.Modify(rhinoLayer, index, True) Then Return False
          End If
        End If

        ' The layer id is returned as a string, which PushReference and BakeGeometry parse back
        ' into a Guid.
        externalId = If(rhinoLayer IsNot Nothing, rhinoLayer.Id.ToString(), Nothing)
        Return rhinoLayer IsNot Nothing
      End Function

    End Class

#End Region

  End Class


End Namespace
