' Wraps a Rhino document layer as Grasshopper data whose settings are all optional. The nested
' Attributes class holds the values, and the outer class exposes them read-only and converts from
' layer names, Attributes objects or Rhino Layer objects. Baking and layer references go through
' ModelContentEnabler.SubPushContent. It finds the target layer by id or full path, or undeletes
' or adds it, creating parent layers recursively. It then writes only the attribute values that
' are set. An unset value (Nothing) means "leave as is" when pushing and "don't care" in
' AlmostEquals.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros.Drafting
Imports Grasshopper.Rhinoceros.Render
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Runtime
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Linq

Namespace Grasshopper.Rhinoceros.Model
  <TypeName("Model Layer")>
  <TypeDescription("Rhino model layer")>
  Public NotInheritable Class GH_ModelLayer : Inherits GH_ModelComponentContent : Implements IGH_BakeAwareData

#Region "properties"

    ''' <summary>
    ''' Every setting here is nullable or a reference, so Nothing marks it as unspecified rather
    ''' than as a default value.
    ''' </summary>
    Public Shadows Class Attributes : Inherits GH_ModelComponentContent.Attributes

      Public Property Hidden As Boolean?
      Public Property Locked As Boolean?
      Public Property DisplayColor As Color?
      Public Property DraftingColor As Color?
      Public Property Linetype As GH_ModelLinetype
      Public Property LineWeight As Double?
      Public Property Material As GH_ModelRenderMaterial

      Public Overrides Function GetHashCode() As Integer
        ' XOR-combines the base hash with each setting; an unset nullable hashes to 0, and a null
        ' Linetype or Material contributes 0 through the If fallback.
        Return MyBase.GetHashCode() Xor Hidden.GetHashCode() Xor Locked.GetHashCode() Xor
               DisplayColor.GetHashCode() Xor DraftingColor.GetHashCode() Xor
               If(CType(Linetype, GH_ModelContent)?.GetHashCode(), 0) Xor
               LineWeight.GetHashCode() Xor LineWeight.GetHashCode() Xor
               If(CType(Material, GH_ModelContent)?.GetHashCode(), 0)
      End Function

      Public Overrides Function Equals(ByVal other As Object) As Boolean
        ' Any argument that is not an Attributes becomes Nothing through TryCast and so compares
        ' unequal.
        Return Equals(TryCast(other, Attributes))
      End Function

      Public Overloads Function Equals(ByVal other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        ' The two-argument Equals calls resolve to the shared Object.Equals, so two unset values
        ' count as equal but an unset value never equals a set one.
        Return MyBase.Equals(other) AndAlso
        Equals(Hidden, other.Hidden) AndAlso Equals(Locked, other.Locked) AndAlso
        Equals(DisplayColor, other.DisplayColor) AndAlso Equals(DraftingColor, other.DraftingColor) AndAlso
        Equals(Linetype, other.Linetype) AndAlso
        Equals(LineWeight, other.LineWeight) AndAlso
        Equals(Material, other.Material)
      End Function

      ''' <summary>
      ''' Compare attributes for equality if present but ignore them if not present.
      ''' </summary>
      ''' <param name="other"></param>
      ''' <returns></returns>
      Public Overloads Function AlmostEquals(ByVal other As Attributes) As Boolean
        If ReferenceEquals(Me, other) Then Return True
        If other Is Nothing Then Return False

        ' Only this instance's unset values are skipped, so the test is one-sided: Hidden =
        ' Nothing here and True in other passes, while Hidden = False here and Nothing in other
        ' fails.
        Return MyBase.Equals(other) AndAlso
          (Not Hidden.HasValue OrElse Equals(Hidden, other.Hidden)) AndAlso
          (Not Locked.HasValue OrElse Equals(Locked, other.Locked)) AndAlso
          (Not DisplayColor.HasValue OrElse Equals(DisplayColor, other.DisplayColor)) AndAlso
          (Not DraftingColor.HasValue OrElse Equals(DraftingColor, other.DraftingColor)) AndAlso
          (Linetype Is Nothing OrElse Equals(Linetype, other.Linetype)) AndAlso
          (Not LineWeight.HasValue OrElse Equals(LineWeight, other.LineWeight)) AndAlso
          (Material Is Nothing OrElse Equals(Material, other.Material))
      End Function

      Public Shadows Function Clone() As Attributes
        ' MemberwiseClone copies fields shallowly, so the clone shares the Linetype, Material and
        ' other reference values with this instance.
        Return DirectCast(MemberwiseClone(), Attributes)
      End Function

      Public Overrides Function ToGoo() As IGH_Goo
        Return New GH_ModelLayer(Me)
      End Function

#Region "casting"

      ''' <summary>
      ''' Each path segment must be a valid component name or the cast throws instead of returning
      ''' Nothing; empty segments are kept by StringSplitOptions.None and checked too.
      ''' </summary>
      Shared Widening Operator CType(ByVal name As String) As Attributes
        If name Is Nothing Then Return Nothing

        Dim names As String() = name.Split(GH_ModelContent.NamePathSeparators, StringSplitOptions.None)
        If names.Any(Function(x) Not ModelComponent.IsValidComponentName(x)) Then _
        Throw New InvalidCastException($"'{name}' is not a valid layer name.")

        Return New Attributes() With {.FullName = name}
      End Operator

      ''' <summary>
      ''' Reads every setting from a live layer; a layer that is not a system component and has no
      ''' document cannot supply its linetype and material, so it is rejected.
      ''' </summary>
      Public Shared Function From(ByVal layer As Layer) As Attributes
        If layer Is Nothing Then Return Nothing

        Dim doc As RhinoDoc = layer.Document
        If Not layer.IsSystemComponent AndAlso doc Is Nothing Then _
        Throw New InvalidCastException($"Input layer has no Document")

        Dim userStrings As NameValueCollection = layer.GetUserStrings()
        Dim attribs As New Attributes() With {
          .FullName = layer.FullPath,
          .UserText = userStrings _
          .Cast(Of String).ToSortedList(Function(k) k, Function(k) userStrings(k))
          }
        With attribs

          ' Hidden is stored inverted from IsVisible, so a visible layer gives Hidden = False.
          .Hidden = Not layer.IsVisible
          .Locked = layer.IsLocked
          .DisplayColor = layer.Color
          .DraftingColor = layer.PlotColor
          ' The linetype index is resolved against the layer's own document.
          .Linetype = GH_ModelLinetype.FromIndex(doc, layer.LinetypeIndex)
          .LineWeight = layer.PlotWeight
          ' A negative render material index means the layer has no material, which is kept as
          ' Nothing.
          .Material = If(layer.RenderMaterialIndex >= 0, doc.Materials(layer.RenderMaterialIndex), Nothing)

        End With

        Return attribs
      End Function

#End Region

      ''' <summary>
      ''' Settings are written only after the base data succeeds; a False result means the base
      ''' write failed and nothing here was written.
      ''' </summary>
      Protected Overrides Function WriteData(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        If MyBase.WriteData(writer) Then

          Write(writer, "Hidden", Hidden)
          Write(writer, "Locked", Locked)
          Write(writer, "DisplayColor", DisplayColor)
          Write(writer, "DraftingColor", DraftingColor)
          Write(writer, "Linetype", Linetype)
          Write(writer, "LineWeight", LineWeight)
          Write(writer, "Material", Material)

          Return True
        End If

        Return False
      End Function

      ''' <summary>
      ''' Keys match those in WriteData, and the settings are read only after the base data loads.
      ''' </summary>
      Protected Overrides Function ReadData(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        If MyBase.ReadData(reader) Then

          Read(reader, "Hidden", Hidden)
          Read(reader, "Locked", Locked)
          Read(reader, "DisplayColor", DisplayColor)
          Read(reader, "DraftingColor", DraftingColor)
          Read(reader, "Linetype", Linetype)
          Read(reader, "LineWeight", LineWeight)
          Read(reader, "Material", Material)

          Return True
        End If

        Return False
      End Function

    End Class ' Attributes

    ''' <summary>
    ''' Every layer built with New() or New(Guid) shares this single default Attributes instance.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    Private Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' Returns a shallow clone, so callers can change the top-level settings without altering this
    ''' layer.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return Attribs.Clone()
    End Function

    ''' <summary>
    ''' Narrows the base storage to this Attributes type; DirectCast throws if the base holds any
    ''' other attributes type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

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

#End Region

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Lists only the settings that are set, then up to six user text entries and a count of the
    ''' rest. For example, 9 entries give six lines plus "3 more values...", and 7 entries give "1
    ''' more value...". Blank lines are dropped and each line is indented under the tooltip header.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim count As New List(Of String)
      If Hidden.HasValue Then count.Add($"Hidden = {Hidden.ToString()}")
      If Locked.HasValue Then count.Add($"Locked = {Locked.ToString()}")
      If DisplayColor.HasValue Then count.Add($"Display Colour = {GH_Format.FormatColour(DisplayColor.Value)}")
      If Material IsNot Nothing Then count.Add($"Material = {Material.Name}")
      If Linetype IsNot Nothing Then count.Add($"Linetype = {CType(Linetype, GH_ModelContent).Name}")
      If DraftingColor.HasValue Then count.Add($"Print Colour = {GH_Format.FormatColour(DraftingColor.Value)}")
      If LineWeight.HasValue Then count.Add($"Print Width = {GH_Format.FormatDouble(LineWeight.Value)}")

      If UserText IsNot Nothing AndAlso UserText.Count > 0 Then
        count.Add("User Text:")
        For i As Integer = 0 To Math.Min(UserText.Count, 6) - 1
          count.Add($"  {UserText.ElementAt(i).Key} = {UserText.ElementAt(i).Value}")
        Next

        If UserText.Count > 6 AndAlso UserText.Count = 7 Then
          count.Add($"  {UserText.Count - 6} more value...")
        ElseIf UserText.Count > 6 Then
          count.Add($"  {UserText.Count - 6} more values...")
        End If

      End If

      Return String.Join(Environment.NewLine, {TooltipString()}.Concat(count.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}")))
    End Function

    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        ' A layer without a full name is never valid.
        If Attribs.FullName Is Nothing Then Return False

        ' Empty segments are removed before checking, so this test is more lenient than the string
        ' cast, which checks empty segments as well.
        Dim names As String() = Attribs.FullName.Split(GH_ModelContent.NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)
        Return names.All(Function(x) ModelComponent.IsValidComponentName(x))
      End Get
    End Property

#Region "constructors"

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(guid As Guid)
      MyBase.New(_DefaultAttribs, guid)
    End Sub
    ''' <summary>
    ''' Attributes.From throws for a non-system layer that has no document.
    ''' </summary>
    Public Sub New(layer As Layer)
      MyBase.New(Attributes.From(layer))
    End Sub

#End Region

#Region "casting"

    Shared Widening Operator CType(ByVal attributes As Attributes) As GH_ModelLayer
      If attributes Is Nothing Then Return Nothing
      Return New GH_ModelLayer(attributes)
    End Operator
    Shared Widening Operator CType(ByVal name As String) As GH_ModelLayer
      ' Goes through the Attributes cast, so a null name gives Nothing and an invalid path throws
      ' InvalidCastException.
      Return CType(CType(name, Attributes), GH_ModelLayer)
    End Operator
    Shared Widening Operator CType(ByVal modelLayer As Layer) As GH_ModelLayer
      Return CType(Attributes.From(modelLayer), GH_ModelLayer)
    End Operator

    ''' <summary>
    ''' A GH_String is checked as one whole component name, not split into path segments; every
    ''' other source type is left to the base class.
    ''' </summary>
    Protected Overrides Function CastFrom(ByVal source As Object) As Boolean
      If GetType(GH_String).IsAssignableFrom(source.GetType()) Then
        Dim name As String = DirectCast(source, GH_String).Value
        If Not ModelComponent.IsValidComponentName(name) Then Return False

        Attribs = New Attributes() With {.FullName = name}
        Return True
      Else
        Return MyBase.CastFrom(source)
      End If
    End Function

#End Region

#Region "Grasshopper.Kernel.IGH_BakeAwareData"

    ''' <summary>
    ''' An invalid layer is baked only after the user agrees. PushContent with a bake context
    ''' returns the layer id as text, and the result is True only when a non-empty Guid came back.
    ''' </summary>
    Private Function GH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid Then _
      If Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False

      Dim externalId As String = Nothing
      If Me.PushContent(PushContentContext.Bake.Content(doc, att), externalId) Then obj_guid = Guid.Parse(externalId)
      Return obj_guid <> Nothing
    End Function

#End Region

#Region "static properties"

    Public Shared ReadOnly Property None As GH_ModelLayer
      Get
        Return _None
      End Get
    End Property ' None
    ''' <summary>
    ''' Fallback layer named "Grasshopper" with a fixed id, and semi-transparent magenta (alpha 200)
    ''' as both its display colour and its material.
    ''' </summary>
    Private Shared ReadOnly _None As New GH_ModelLayer(New Attributes() With {
        .Id = New Guid("{FA799FFE-7493-499F-AF75-68B9B205AFB5}"),
        .FullName = "Grasshopper",
        .DisplayColor = Color.FromArgb(200, Color.Magenta),
        .Material = Color.FromArgb(200, Color.Magenta)
      })

    Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()

    ''' <summary>
    ''' Resolves the document layer for value and returns Nothing when the push fails or the
    ''' returned id is not a Guid. When value is Nothing, a layer is derived from the batch
    ''' reference: an empty reference or "grasshopper" (any case) uses None. Any other reference
    ''' gives a layer whose path has its empty segments removed, coloured semi-transparent blue
    ''' (alpha 200).
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As GH_ModelLayer) As Layer
      Dim externalId As String = Nothing

      If value Is Nothing Then

        Dim reference As String = context.Batch(Nothing)
        If reference = String.Empty Or reference.ToLower() = "grasshopper" Then
          value = None
        Else
          Dim parts As String() = reference.Split(GH_ModelContent.NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)
          Dim name As String = parts.Last()
          Dim color As Color = Color.FromArgb(200, Color.Blue)
          value = New Attributes() With {
            .FullName = String.Join(GH_ModelContent.NamePathSeparator, reference.Split(GH_ModelContent.NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)),
            .DisplayColor = color,
            .Material = color
          }
        End If

        Dim nullId As Guid
        ' The null-reference push is used instead of Reference when the layer came from the batch
        ' rather than from a value.
        If context.NullReference(value, externalId) AndAlso Guid.TryParse(externalId, nullId) Then
          Return context.Target.Layers.FindId(nullId)
        End If

        Return Nothing
      End If

      Dim id As Guid
      If context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, id) Then
        Return context.Target.Layers.FindId(id)
      End If

      Return Nothing
    End Function

#End Region

    Friend NotInheritable Class ModelContentEnabler : Inherits GH_ModelComponentContent.ModelContentEnabler(Of GH_ModelLayer)

      ''' <summary>
      ''' For path segments A, B and C, parent becomes "A" and "B" joined by NamePathSeparator and
      ''' name becomes "C". A single segment gives an empty parent, and an empty path gives an empty
      ''' parent and name.
      ''' </summary>
      Public Shared Sub SplitName(ByVal path As String, ByRef parent As String, ByRef name As String)
        Dim split As String() = path.Split(GH_ModelContent.NamePathSeparators, StringSplitOptions.RemoveEmptyEntries)
        parent = String.Join(GH_ModelContent.NamePathSeparator, split.Take(split.Length - 1))
        name = If(split.LastOrDefault(), String.Empty)
      End Sub

      ''' <summary>
      ''' Finds or creates the document layer for modelContent, applies its set attributes, and
      ''' returns its id in externalId. Returns False if any step fails or if no layer could be
      ''' found or added.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As GH_ModelLayer, ByVal context As PushContentContext, ByRef externalId As String) As Boolean
        ' Starts from the Modify permission but is set to True whenever a layer is undeleted or
        ' added, so new layers always receive the attributes.
        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        ' The batched full name, not the raw FullName, drives the path lookup and the naming
        ' below.
        Dim reference As String = context.Batch(modelContent.FullName)
        Dim parent As String = Nothing, name As String = Nothing : SplitName(reference, parent, name)

        Dim layer As Layer = Nothing
        Dim index As Integer = -1

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          ' With an Id, the layer is looked up only by id; an empty Guid id is rejected outright.
          If modelContent.Id IsNot Nothing Then
            If modelContent.Id.Value = Guid.Empty Then Return False

            layer = TryCast(context.Target.Manifest.FindId(modelContent.Id.Value, ModelComponentType.Layer), Layer)
            index = If(layer Is Nothing, -1, layer.Index)

            ' A deleted layer is restored only with the Add permission and only when its deleted
            ' name is not already taken under the same parent.
            If index >= 0 AndAlso layer.IsDeleted Then
              If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False

              Dim uniqueName As String = layer.DeletedName
              If context.Target.Manifest.FindName(uniqueName, ModelComponentType.Layer, layer.ParentLayerId) IsNot Nothing Then Return False

              If Not context.Target.Layers.Undelete(index) Then Return False
              TrackContent(layer, context.TrackingId)
              canModify = True
              ' A bare Layer carrying only index, id, name and parent replaces the found one, so
              ' the later Modify rebuilds the restored layer from these values plus the pushed
              ' attributes.
              layer = New Layer With {
                  .Index = layer.Index,
                  .Id = layer.Id,
                  .Name = uniqueName,
                  .ParentLayerId = layer.ParentLayerId
                }

            End If

          Else

            ' Without an Id the layer is found by its full path, which must not be blank.
            If String.IsNullOrWhiteSpace(reference) Then Return False

            index = context.Target.Layers.FindByFullPath(reference, -1)
            layer = If(index < 0, Nothing, context.Target.Layers(index))

          End If

        Else

          ' Without the Find permission an existing layer is never reused. A numbered name is
          ' chosen instead, with a blank name becoming "Layer"; if "Layer (1)" already exists,
          ' "Layer (2)" is tried next. Each candidate is looked up as a full path by itself,
          ' without its parent.
          name = If(String.IsNullOrWhiteSpace(name), "Layer", name)
          Dim count As Integer = 0 : Dim uniqueName As String
          Do : count += 1
            uniqueName = $"{name} ({count})"
          Loop While context.Target.Layers.FindByFullPath(uniqueName, -1) >= 0
          name = uniqueName

        End If

        ' Adding needs the Add permission; the parent path is pushed first, unbatched, and its id
        ' stays Guid.Empty for a root layer.
        If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          Dim parentId As String = Guid.Empty.ToString()
          If Not String.IsNullOrEmpty(parent) AndAlso Not SubPushContent(parent, context.NoBatch(), parentId) Then Return False

          ' The "grasshopper" reference always receives None's fixed id; otherwise the content's
          ' own Id is used, or a new Guid when it has none.
          Dim templayer As New Layer With {
              .Id = If(reference.ToLower() <> "grasshopper", If(modelContent.Id, Guid.NewGuid()), GH_ModelLayer.None.Id.Value),
              .Name = name,
              .ParentLayerId = Guid.Parse(parentId)
          }

          index = context.Target.Layers.Add(templayer)
          If Not index >= 0 Then Return False

          canModify = True
          ' Name and parent are cleared because the new layer already has them, so the modify
          ' block below leaves them alone.
          name = Nothing : parent = Nothing

          layer = context.Target.Layers(index)
          TrackContent(layer, context.TrackingId)
        End If

        If index >= 0 Then

          If canModify Then

            ' Edits go to a private copy, which Layers.Modify then commits at the end.
            layer.EnsurePrivateCopy()

            If name IsNot Nothing Then layer.Name = name
            If parent IsNot Nothing Then
              ' An empty parent moves the layer to the root; a non-empty parent is pushed
              ' recursively to obtain its id.
              If parent = String.Empty Then
                layer.ParentLayerId = Guid.Empty
              Else
                Dim parentId As String = Nothing
                If Not SubPushContent(parent, context.NoBatch(), parentId) Then Return False

                layer.ParentLayerId = Guid.Parse(parentId)
              End If
            End If

            ' The document's current layer keeps its visibility and lock state whatever the
            ' content requests.
            If layer.Index <> context.Target.Layers.CurrentLayerIndex Then
              If modelContent.Hidden.HasValue Then layer.IsVisible = Not modelContent.Hidden.Value
              If modelContent.Locked.HasValue Then layer.IsLocked = modelContent.Locked.Value
            End If

            If modelContent.DisplayColor IsNot Nothing Then layer.Color = modelContent.DisplayColor.Value
            If modelContent.DraftingColor IsNot Nothing Then layer.PlotColor = modelContent.DraftingColor.Value

            If modelContent.Linetype IsNot Nothing Then
              ' Integer.MinValue marks a failed linetype push, which aborts the whole push.
              layer.LinetypeIndex = If(GH_ModelLinetype.PushReference(context, modelContent.Linetype)?.Index, Integer.MinValue)
              If layer.LinetypeIndex = Integer.MinValue Then Return False
            End If

            If modelContent.LineWeight IsNot Nothing Then layer.PlotWeight = modelContent.LineWeight.Value

            If modelContent.Material IsNot Nothing Then
              ' A layer without a render material first gets a new document material; the material
              ' is modified only when the content's PushReference reports a change.
              If layer.RenderMaterialIndex < 0 Then layer.RenderMaterialIndex = context.Target.Materials.Add()
              Dim docMaterial As Material = context.Target.Materials(layer.RenderMaterialIndex)
              If modelContent.Material.PushReference(context, docMaterial) Then context.Target.Materials.Modify(docMaterial, layer.RenderMaterialIndex, True)
            End If

            If modelContent.UserText IsNot Nothing AndAlso modelContent.UserText.Count > 0 Then

              ' Keys are set one at a time, so existing user strings that are not in UserText stay
              ' on the layer.
              For Each kvp As KeyValuePair(Of String, String) In modelContent.UserText
                layer.SetUserString(kvp.Key, kvp.Value)
              Next

            End If

            If Not context.Target.Layers.Modify(layer, index, True) Then Return False
          End If

        End If

        ' Without a found or added layer, externalId is Nothing and the result is False.
        externalId = layer?.Id.ToString()
        Return layer IsNot Nothing

      End Function

    End Class ' ModelContentEnabler

  End Class ' GH_ModelLayer
End Namespace
