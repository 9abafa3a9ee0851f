' Wraps a Rhino document layer as Grasshopper data, holding a layer path plus optional visibility,
' lock, colour, linetype, print weight, material and user text settings. Values come in from
' strings, Rhino `Layer` objects or attribute sets, and go out to a document through the nested
' content enabler. Its `SubPushContent` finds the layer by id or full path, or creates it, pushing
' parent paths first, and then copies each non-null setting onto the layer. `PushReference`
' resolves the document layer that other content should sit on, falling back to a fixed
' "Grasshopper" layer. Baking runs the same push with a bake context.
Imports System.Runtime.InteropServices
Imports Eto.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Model
Imports Grasshopper.Rhinoceros.Render
Imports Rhino
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Layer")>
  <TypeDescription("Rhino model layer")>
  Public NotInheritable Class GH_ModelLayer
    Inherits GH_ModelComponentContent
    Implements IGH_BakeAwareData

    #Region "Boilerplate"
    ''' <summary>
    ''' Shared attribute set used by the parameterless and Guid constructors and reported as
    ''' `DefaultAttributes`.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' A null attribute set converts to Nothing rather than to an empty layer.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelLayer
      Return If(attributes Is Nothing, Nothing, New GH_ModelLayer(attributes))
    End Operator

    ''' <summary>
    ''' Goes through the `Attributes` string operator, so Nothing gives Nothing and a path with an
    ''' invalid segment throws `InvalidCastException`.
    ''' </summary>
    Public Shared Widening Operator CType(name As String) As GH_ModelLayer
      Return CType(CType(name, Attributes), GH_ModelLayer)
    End Operator

    ''' <summary>
    ''' `Attributes.From` returns an `Attributes`, which widens through the first operator; a null
    ''' layer gives Nothing, and a non-system layer with no document throws.
    ''' </summary>
    Public Shared Widening Operator CType(modelLayer As Layer) As GH_ModelLayer
      Return Attributes.From(modelLayer)
    End Operator

    ''' <summary>
    ''' Returns a `MemberwiseClone`, so callers can edit the top-level fields without changing this
    ''' instance, though reference members such as `Linetype`, `Material` and `UserText` are still
    ''' shared.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return Attribs.Clone
    End Function

    ''' <summary>
    ''' Retypes the base attribute slot as this class's `Attributes`; the getter cast relies on only
    ''' that type being stored there.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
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
    ''' Splits `FullName` on the separators and drops empty entries, then requires each remaining
    ''' segment to be a valid component name; a null name is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If Attribs.FullName IsNot Nothing Then
          Dim path = Attribs.FullName.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)
          Return path.All(Function(x) ModelComponent.IsValidComponentName(x))
        End If
        Return False
      End Get
    End Property

    ''' <summary>
    ''' These nullable properties use Nothing to mean "unspecified", and `SubPushContent` then
    ''' leaves the matching layer setting as it is.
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

    Public ReadOnly Property DisplayColor As Color?
      Get
        Return Attribs.DisplayColor
      End Get
    End Property

    Public ReadOnly Property DraftingColor As Color?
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

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' Pairs the default attributes with the given Guid in the base constructor.
    ''' </summary>
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    Public Sub New(layer As Layer)
      MyBase.New(Attributes.From(layer))
    End Sub

    ''' <summary>
    ''' A `GH_String` is accepted only if the whole string passes `IsValidComponentName` without
    ''' being split into segments; on failure `Return Nothing` yields False. Every other source type
    ''' is left to the base class.
    ''' </summary>
    Protected Overrides Function CastFrom(source As Object) As Boolean
      If GetType(GH_String).IsAssignableFrom(source.GetType) Then
        With CType(source, GH_String).Value
          If Not ModelComponent.IsValidComponentName(.ToString) Then Return Nothing
          Attribs = New Attributes With {.FullName = CType(source, GH_String).Value}
          Return True
        End With
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

    ''' <summary>
    ''' An invalid layer bakes only if the central settings allow baking invalid objects. The id
    ''' string that `PushContent` returns is parsed into `obj_guid`, and success means that Guid is
    ''' non-empty.
    ''' </summary>
    Private Overloads Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return Nothing
      Dim identifier As String = Nothing
      If Me.PushContent(PushContentContext.Bake.Content(doc, att), identifier) Then obj_guid = Guid.Parse(identifier)
      Return obj_guid <> Guid.Empty
    End Function
    #End Region

    Public Shared ReadOnly Property None As GH_ModelLayer
      Get
        Return _None
      End Get
    End Property
    ''' <summary>
    ''' Fixed id, name "Grasshopper" and translucent magenta colour and material. `PushReference`
    ''' falls back to this layer, and `SubPushContent` gives this id to any new layer whose path is
    ''' "grasshopper", so repeated pushes land on the same layer.
    ''' </summary>
    Private Shared ReadOnly _None As New GH_ModelLayer(New Attributes With
        {
            .Id = New Guid("{FA799FFE-7493-499F-AF75-68B9B205AFB5}"),
            .FullName = "Grasshopper",
            .DisplayColor = Color.FromArgb(alpha:=200, Color.Magenta),
            .Material = Color.FromArgb(alpha:=200, Color.Magenta)
        }
    )

    ''' <summary>
    ''' Returns the document layer for `value`, or Nothing when the push fails or the returned id is
    ''' not a Guid. With no value, the batch path chooses the layer: an empty path or "grasshopper"
    ''' in any case gives `None`. Any other path becomes a translucent blue layer whose path is
    ''' rebuilt from its non-empty segments joined by `NamePathSeparator`. That default is pushed
    ''' through `NullReference`, while a supplied value goes through `Reference`.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As GH_ModelLayer) As Layer
      Dim externalId As String = Nothing
      If value Is Nothing Then
        Dim path = context.Batch(Nothing)
        If path = String.Empty Or path.ToLower = "grasshopper" Then
          value = None
        Else
          Dim name = path.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries).Last
          Dim layerColor As Color = System.Drawing.Color.FromArgb(200, System.Drawing.Color.Blue)
          value = New GH_ModelLayer.Attributes With
          {
              .FullName = String.Join(NamePathSeparator, path.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)),
              .DisplayColor = layerColor,
              .Material = layerColor
          }
        End If
        If context.NullReference(value, externalId) AndAlso [Guid].TryParse(externalId, Nothing) Then
          Return context.Target.Layers.FindId([Guid].Parse(externalId))
        End If
      Else
        If context.Reference(value, externalId) AndAlso [Guid].TryParse(externalId, Nothing) Then
          Return context.Target.Layers.FindId([Guid].Parse(externalId))
        End If
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' A single enabler instance is shared by every `GH_ModelLayer`.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    Friend NotInheritable Class ModelContentEnabler
      Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLayer)

      ''' <summary>
      ''' For segments A, B and C, `parent` is "A" and "B" joined by `NamePathSeparator`, and `name`
      ''' is "C". A one-segment path gives an empty parent, and an empty or all-separator path gives
      ''' empty strings for both.
      ''' </summary>
      Public Shared Sub SplitName(path As String, <Out> ByRef parent As String, <Out> ByRef name As String)
        Dim content = path.Split(NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)
        parent = String.Join(NamePathSeparator, content.Take(content.Length - 1))
        name = content.LastOrDefault
        If name Is Nothing Then name = String.Empty
      End Sub
      ''' <summary>
      ''' Steps, in order: locate the layer (by id, by path, or by picking a fresh name when Find is
      ''' not permitted), add it if missing and Add is allowed, then write the differing settings.
      ''' On success it returns the layer id in `externalId`.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As GH_ModelLayer, context As PushContentContext,
                                                  <Out> ByRef externalId As String) As Boolean
        ' `modify` starts from the Modify permission and is forced True after an undelete or an
        ' add, so new or revived layers always get the content's settings.
        Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim fullPath = context.Batch(modelContent.FullName)
        Dim parentPath As String = Nothing, newLayerName As String = Nothing : SplitName(fullPath, parentPath, newLayerName)
        Dim layer As Layer = Nothing
        Dim layerIndex As Integer = -1
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          ' With an id, `Guid.Empty` is refused. A deleted layer is revived only with Add
          ' permission and only if no layer under the same parent already holds its deleted name.
          If modelContent.Id IsNot Nothing Then
            If modelContent.Id = Guid.Empty Then Return Nothing
            layer = TryCast(context.Target.Manifest.FindId(modelContent.Id, ModelComponentType.Layer), Layer)
            layerIndex = If(layer Is Nothing, -1, layer.Index)
            If layerIndex >= 0 AndAlso layer.IsDeleted Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return Nothing
              Dim deletedName = layer.DeletedName
              If context.Target.Manifest.FindName(deletedName, ModelComponentType.Layer, layer.ParentLayerId) IsNot Nothing Then Return Nothing
              If Not context.Target.Layers.Undelete(layerIndex) Then Return Nothing
              TrackContent(layer, context.TrackingId)
              modify = True
              ' Swaps in a bare `Layer` carrying only index, id, name and parent, so the later
              ' `Modify` starts from default settings rather than the deleted layer's.
              layer = New Layer With {.Index = layer.Index, .Id = layer.Id, .Name = deletedName, .ParentLayerId = layer.ParentLayerId}
            End If
          Else
            ' With no id, the layer is looked up by full path, and a blank path aborts.
            If String.IsNullOrWhiteSpace(fullPath) Then Return Nothing
            layerIndex = context.Target.Layers.FindByFullPath(fullPath, -1)
            layer = If(layerIndex < 0, Nothing, context.Target.Layers(layerIndex))
          End If
        Else
          ' Without Find permission an existing layer is never reused; a numbered name is chosen
          ' that is free as a full path. For example, "Walls" with "Walls (1)" already present
          ' becomes "Walls (2)", and a blank name uses "Layer".
          newLayerName = If(String.IsNullOrWhiteSpace(newLayerName), "Layer", newLayerName)
          Dim i = 0
          Dim name As String
          Do
            i += 1
            name = $"{newLayerName} ({i})"
          Loop Until context.Target.Layers.FindByFullPath(name, -1) < 0
          newLayerName = name
        End If
        ' Parents are pushed first, recursively and with `NoBatch`, so their ids exist; `parentId`
        ' stays the empty Guid for a root layer. The new id is `None.Id` for a "grasshopper" path,
        ' otherwise the content's id or a fresh Guid.
        If layerIndex < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          Dim parentId = Guid.Empty.ToString
          If Not String.IsNullOrEmpty(parentPath) AndAlso Not SubPushContent(parentPath, context.NoBatch(), parentId) Then Return Nothing
          Dim layerTemplate = New Layer With {.Id = If(fullPath.ToLower <> "grasshopper", If(modelContent.Id, Guid.NewGuid), None.Id),
              .Name = newLayerName, .ParentLayerId = [Guid].Parse(parentId)}
          layerIndex = context.Target.Layers.Add(layerTemplate)
          If layerIndex < 0 Then Return Nothing
          ' Name and parent are cleared because the layer was just created with them, so the
          ' modify block will not set them again.
          modify = True : newLayerName = Nothing : parentPath = Nothing : layer = context.Target.Layers(layerIndex)
          TrackContent(layer, context.TrackingId)
        End If
        If layerIndex >= 0 Then
          ' Writes only when the content differs from what `Attributes.From` reads back from the
          ' layer. `EnsurePrivateCopy` lets the layer be edited before `Modify` commits it. For
          ' found layers, name and parent are still set here so the layer matches `fullPath`.
          If modify AndAlso Not modelContent.Attribs.Equals(Attributes.From(layer)) Then
            layer.EnsurePrivateCopy()
            If newLayerName IsNot Nothing Then
              layer.Name = newLayerName
            End If
            If parentPath IsNot Nothing Then
              If parentPath = String.Empty Then
                layer.ParentLayerId = Guid.Empty
              Else
                Dim parent As String = Nothing
                If Not SubPushContent(parentPath, context.NoBatch, parent) Then Return Nothing
                layer.ParentLayerId = Guid.Parse(parent)
              End If
            End If
            ' Visibility and lock are not touched on the document's current layer, so a push never
            ' hides or locks the active layer.
            If layer.Index <> context.Target.Layers.CurrentLayerIndex Then
              If modelContent.Hidden IsNot Nothing Then
                layer.IsVisible = Not modelContent.Hidden
              End If
              If modelContent.Locked IsNot Nothing Then
                layer.IsLocked = modelContent.Locked
              End If
            End If
            If modelContent.DisplayColor IsNot Nothing Then
              layer.Color = modelContent.DisplayColor
            End If
            If modelContent.DraftingColor IsNot Nothing Then
              layer.PlotColor = modelContent.DraftingColor
            End If
            If modelContent.Linetype IsNot Nothing Then
              ' A linetype that cannot be pushed maps to `Integer.MinValue`, and that value aborts
              ' the whole push.
              layer.LinetypeIndex = If(GH_ModelLinetype.PushReference(context, modelContent.Linetype)?.Index, Integer.MinValue)
              If layer.LinetypeIndex = Integer.MinValue Then Return Nothing
            End If
            If modelContent.LineWeight IsNot Nothing Then
              layer.PlotWeight = modelContent.LineWeight
            End If
            If modelContent.Material IsNot Nothing Then
              ' A layer with no render material gets a newly added document material. The material
              ' is committed only if `PushReference` reports a change.
              If layer.RenderMaterialIndex < 0 Then
                layer.RenderMaterialIndex = context.Target.Materials.Add()
              End If
              Dim material = context.Target.Materials.Item(layer.RenderMaterialIndex)
              If modelContent.Material.PushReference(context, material) Then _
                context.Target.Materials.Modify(material, layer.RenderMaterialIndex, True)
            End If
            ' User text keys are added or overwritten, and keys already on the layer but absent
            ' from the content are kept.
            If modelContent.UserText IsNot Nothing AndAlso modelContent.UserText.Count > 0 Then
              For Each kvp In modelContent.UserText
                layer.SetUserString(kvp.Key, kvp.Value)
              Next
            End If
            If Not context.Target.Layers.Modify(layer, layerIndex, True) Then Return Nothing
          End If
        End If
        ' The id string is what `PushReference` and `BakeGeometry` parse back into a Guid.
        externalId = If(layer Is Nothing, Nothing, layer.Id.ToString)
        Return layer IsNot Nothing
      End Function

    End Class
    ''' <summary>
    ''' Setting bag behind `GH_ModelLayer`, with structural equality and hashing and with `GH_IO`
    ''' serialization of each layer setting.
    ''' </summary>
    Public Class Attributes
      Inherits GH_ModelComponentContent.Attributes

      ''' <summary>
      ''' Lists each specified setting and at most six user text entries; for example, nine entries
      ''' show six plus "3 more values…". Blank lines are dropped, and every line is indented by two
      ''' spaces.
      ''' </summary>
      Public Overrides Function ToDetails() As String
        Dim values As New List(Of String)
        If Hidden IsNot Nothing Then
          values.Add($"Hidden = {Hidden}")
        End If
        If Locked IsNot Nothing Then
          values.Add($"Locked = {Locked}")
        End If
        If DisplayColor IsNot Nothing Then
          values.Add($"Display Colour = {GH_Format.FormatColour(DisplayColor)}")
        End If
        If Material IsNot Nothing Then
          values.Add($"Material = {Material.DisplayName}")
        End If
        If Linetype IsNot Nothing Then
          values.Add($"Linetype = {Linetype.DisplayName}")
        End If
        If DraftingColor IsNot Nothing Then
          values.Add($"Print Colour = {GH_Format.FormatColour(DraftingColor)}")
        End If
        If LineWeight IsNot Nothing Then
          values.Add($"Print Width = {GH_Format.FormatDouble(LineWeight)}")
        End If
        If UserText IsNot Nothing AndAlso UserText.Count > 0 Then
          values.Add("User Text:")
          For i = 0 To Math.Min(UserText.Count, 6) - 1
            values.Add($"  {UserText.ElementAt(i).Key} = {UserText.ElementAt(i).Value}")
          Next
          If UserText.Count > 6 Then
            If UserText.Count = 7 Then
              values.Add($"  {UserText.Count - 6} more value…")
            Else
              values.Add($"  {UserText.Count - 6} more values…")
            End If
          End If
        End If
        Return String.Join(Environment.NewLine, values.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) "  " & x))
      End Function

      Public Property Hidden As Boolean?
      Public Property Locked As Boolean?
      Public Property DisplayColor As Color?
      Public Property DraftingColor As Color?
      Public Property Linetype As GH_ModelLinetype
      Public Property LineWeight As Double?
      Public Property Material As GH_ModelRenderMaterial

      ''' <summary>
      ''' XORs the base hash with structural hashes of the same fields `Equals` compares, so equal
      ''' sets hash alike.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        With System.Collections.StructuralComparisons.StructuralEqualityComparer
          Return MyBase.GetHashCode() Xor
                 .GetHashCode(Hidden) Xor
                 .GetHashCode(Locked) Xor
                 .GetHashCode(DisplayColor) Xor
                 .GetHashCode(DraftingColor) Xor
                 .GetHashCode(Linetype) Xor
                 .GetHashCode(LineWeight) Xor
                 .GetHashCode(Material)
        End With
      End Function

      ''' <summary>
      ''' A non-`Attributes` argument becomes Nothing and therefore compares unequal.
      ''' </summary>
      Public Overrides Function Equals(other As Object) As Boolean
        Return Equals(TryCast(other, Attributes))
      End Function
      Public Overloads Function Equals(other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False
        With System.Collections.StructuralComparisons.StructuralEqualityComparer
          Return MyBase.Equals(other) AndAlso
                 .Equals(Hidden, other.Hidden) AndAlso
                 .Equals(Locked, other.Locked) AndAlso
                 .Equals(DisplayColor, other.DisplayColor) AndAlso
                 .Equals(DraftingColor, other.DraftingColor) AndAlso
                 .Equals(Linetype, other.Linetype) AndAlso
                 .Equals(LineWeight, other.LineWeight) AndAlso
                 .Equals(Material, other.Material)
        End With
      End Function

      Public Function Clone() As Attributes
        Return DirectCast(MemberwiseClone(), Attributes)
      End Function

      ''' <summary>
      ''' Wraps this instance itself, not a copy.
      ''' </summary>
      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelLayer(Me)
      End Function

      ''' <summary>
      ''' Splitting keeps empty entries, so a doubled separator produces an empty segment that must
      ''' also pass `IsValidComponentName`, unlike `IsValid`, which drops such segments.
      ''' </summary>
      Public Shared Widening Operator CType(name As String) As Attributes
        If name Is Nothing Then Return Nothing
        If name.Split(NamePathSeparators, StringSplitOptions.None).Any(Function(x) Not ModelComponent.IsValidComponentName(x)) Then Throw New InvalidCastException($"'{name}' is not a valid layer name.")
        Return New Attributes With {.FullName = name}
      End Operator

      ''' <summary>
      ''' Only system layers may lack a document. User strings are copied into a list sorted by key,
      ''' and a negative render material index gives a null `Material`.
      ''' </summary>
      Public Shared Function From(layer As Layer) As Attributes
        If layer Is Nothing Then Return Nothing
        Dim doc = layer.Document
        If Not layer.IsSystemComponent AndAlso doc Is Nothing Then Throw New InvalidCastException("Input layer has no Document")
        Dim userStrings = layer.GetUserStrings
        Return New Attributes With
        {
            .FullName = layer.FullPath,
            .UserText = userStrings.Cast(Of String).ToSortedList(Function(k) k, Function(k) userStrings(k)),
            .Hidden = Not layer.IsVisible,
            .Locked = layer.IsLocked,
            .DisplayColor = layer.Color,
            .DraftingColor = layer.PlotColor,
            .Linetype = GH_ModelLinetype.FromIndex(doc, layer.LinetypeIndex),
            .LineWeight = layer.PlotWeight,
            .Material = CType(If(layer.RenderMaterialIndex < 0, Nothing, doc.Materials(layer.RenderMaterialIndex)), GH_ModelRenderMaterial)
        }
      End Function

      ''' <summary>
      ''' Base data is written first and a base failure returns False. Each field is then stored
      ''' under its member name, which `ReadData` reads back by the same names.
      ''' </summary>
      Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If Not MyBase.WriteData(writer) Then Return Nothing
        Write(writer, NameOf(Hidden), Hidden)
        Write(writer, NameOf(Locked), Locked)
        Write(writer, NameOf(DisplayColor), DisplayColor)
        Write(writer, NameOf(DraftingColor), DraftingColor)
        Write(writer, NameOf(Linetype), Linetype)
        Write(writer, NameOf(LineWeight), LineWeight)
        Write(writer, NameOf(Material), Material)
        Return True
      End Function
      Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
        If Not MyBase.ReadData(reader) Then Return Nothing
        Read(reader, NameOf(Hidden), Hidden)
        Read(reader, NameOf(Locked), Locked)
        Read(reader, NameOf(DisplayColor), DisplayColor)
        Read(reader, NameOf(DraftingColor), DraftingColor)
        Read(reader, NameOf(Linetype), Linetype)
        Read(reader, NameOf(LineWeight), LineWeight)
        Read(reader, NameOf(Material), Material)
        Return True
      End Function

    End Class

  End Class
End Namespace
