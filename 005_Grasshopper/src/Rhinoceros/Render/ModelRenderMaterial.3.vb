' Wraps a Rhino render material as Grasshopper model data. ModelRenderMaterial holds an Attributes
' object whose RenderMaterial slot carries the content, next to a path (name), notes and tags.
' Widening operators and Cast bring values in from Rhino materials, render materials, colours,
' strings and Grasshopper goo. Materials owned by a document are resolved through ModelManifest
' instead of being copied. Going out, ToRenderMaterial builds a detached copy, PushReference fills
' a Rhino Material, and the nested enabler's SubPushContent finds, adds or replaces the entry in a
' target document's render-material table. A shared Default instance stands in when no content is
' held, and its render material is cleared when Rhino closes.
Imports System.Collections.Generic
Imports System.Linq
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Render
Imports Rhino.Render.Fields

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Representation of material used in the Rhino model.
  ''' </summary>
  <Kernel.Types.TypeName("Model Material")>
  <Kernel.Types.TypeDescription("Rhino model material")>
  Public NotInheritable Class ModelRenderMaterial : Inherits ModelRenderContent : Implements IGH_BakeAwareData
    ''' <summary>
    ''' Hands out a clone instead of the attributes instance this object holds.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Attribs.Clone, Attributes)
    End Function

    ''' <summary>
    ''' Typed view of the base attributes; the cast assumes every instance was constructed with this
    ''' nested Attributes type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    ''' <summary>
    ''' The base class gets the same shared empty instance that the parameterless and Guid
    ''' constructors pass in.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(material As Material)
      MyBase.New(Attributes.From(material))
    End Sub
    Public Sub New(renderMaterial As RenderMaterial)
      MyBase.New(Attributes.From(renderMaterial))
    End Sub
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub
    ''' <summary>
    ''' Maps a material-table index to model data. A negative index gives Default. An index inside
    ''' the table is converted through the Material widening operator below. A null document or an
    ''' index past the end gives Nothing; for example, index 3 in a table of 2 returns Nothing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelRenderMaterial
      If index < 0 Then
        Return [Default]
      ElseIf document IsNot Nothing AndAlso index < document.Materials.Count Then
        Return CType(document.Materials(index), ModelRenderMaterial)
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' Shared constructor, so the closing hook is attached once, when the type is first used.
    ''' </summary>
    Shared Sub New()
      AddHandler RhinoApp.Closing, AddressOf Finalizer
    End Sub
    ''' <summary>
    ''' Unhooks itself before doing its work, so it runs only once. It then drops Default's render
    ''' material, so the shared instance stops holding the content after Rhino starts closing.
    ''' </summary>
    Private Shared Sub Finalizer(sender As Object, args As EventArgs)
      RemoveHandler RhinoApp.Closing, AddressOf Finalizer
      _Default.Attribs.RenderMaterial = Nothing
    End Sub

    ''' <summary>
    ''' Shared empty attributes used as the starting point by the constructors that take no content.
    ''' </summary>
    Friend Shared ReadOnly _DefaultAttribs As New Attributes ' Default Raw Attributes
    ''' <summary>
    ''' Built through the Attributes widening operator with a fixed runtime id. The render material
    ''' is looked up by that same id with no document, and TryCast leaves RenderMaterial as Nothing
    ''' if the lookup gives no material.
    ''' </summary>
    Private Shared ReadOnly _Default As ModelRenderMaterial = New Attributes With {
      .RuntimeId = CType(New Guid("{DEFADEFA-DEFA-DEFA-DEFA-DEFADEFADEFA}"), ModelContentId), ._Path = "(Default Material)", .RenderMaterial = TryCast(RenderContent.FromId(Nothing, New Guid("{DEFADEFA-DEFA-DEFA-DEFA-DEFADEFADEFA}")), RenderMaterial)
    }
    ''' <summary>
    ''' Must follow _Default, because shared fields initialize in textual order; placed earlier,
    ''' [Default] would still be Nothing here. Unset and Default are therefore the same object.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelRenderMaterial = [Default]
    ''' <summary>
    ''' Registers one enabler for RenderMaterial content when the type initializes; ContentEnabler
    ''' returns this instance.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RenderMaterial), New ModelContentEnabler())

    Friend Shared ReadOnly Property [Default] As ModelRenderMaterial
      Get
        Return _Default
      End Get
    End Property
    Public Shared ReadOnly Property Unset As ModelRenderMaterial
      Get
        Return _Unset
      End Get
    End Property

    ''' <summary>
    ''' Nothing maps to Nothing, not to Default.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderMaterial
      Return If(attributes Is Nothing, Nothing, New ModelRenderMaterial(attributes))
    End Operator
    ''' <summary>
    ''' A name becomes the Path of fresh attributes that hold no render material; a null string
    ''' gives Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelRenderMaterial
      Return CType(CType(path, Attributes), ModelRenderMaterial)
    End Operator
    Public Shared Widening Operator CType(rgba As ColorRGBA) As ModelRenderMaterial
      Return CType(Attributes.From(rgba), ModelRenderMaterial)
    End Operator
    ''' <summary>
    ''' The order of checks matters. Deleted materials and materials with a non-zero
    ''' ReferenceModelSerialNumber give Nothing. The document's default material maps to the shared
    ''' Default, and a material with no document is copied into new attributes. A document material
    ''' is looked up in ModelManifest so one table entry keeps one identity; a failed lookup throws
    ''' InvalidCastException rather than returning Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(material As Material) As ModelRenderMaterial
      If material Is Nothing Then Return Nothing
      If material.IsDeleted Then Return Nothing
      If material.IsDefaultMaterial Then Return [Default]
      If material.ReferenceModelSerialNumber <> 0 Then Return Nothing
      Dim document As RhinoDoc = material.Document
      If document Is Nothing Then Return CType(Attributes.From(material), ModelRenderMaterial)
      Dim material_ As ModelRenderMaterial = Nothing
      If Not ModelManifest.TryGetReferenceOfMaterial(document, material, material_) Then Throw New InvalidCastException($"{material.Id} not found")
      Return material_
    End Operator
    ''' <summary>
    ''' Same pattern for render content. The default instance maps to Default. Reference content and
    ''' content with no owning document are copied into new attributes. Content owned by a document
    ''' is resolved through ModelManifest by id, and a miss throws.
    ''' </summary>
    Public Shared Widening Operator CType(renderMaterial As RenderMaterial) As ModelRenderMaterial
      If renderMaterial Is Nothing Then Return Nothing
      If renderMaterial.IsDefaultInstance Then Return [Default]
      If renderMaterial.IsReference Then Return CType(Attributes.From(renderMaterial), ModelRenderMaterial)
      Dim document As RhinoDoc = renderMaterial.DocumentOwner
      If document Is Nothing Then Return CType(Attributes.From(renderMaterial), ModelRenderMaterial)
      Dim material_ As ModelRenderMaterial = Nothing
      If Not ModelManifest.TryGetReference(document, renderMaterial.Id, material_) Then Throw New InvalidCastException($"{renderMaterial.Id} not found")
      Return material_
    End Operator

    ''' <summary>
    ''' Returns the held render material, or Default's one when none is held.
    ''' </summary>
    Friend Function AsRenderMaterial() As RenderMaterial
      Return If(Attribs.RenderMaterial, [Default].AsRenderMaterial)
    End Function
    ''' <summary>
    ''' Builds a standalone RenderMaterial ready to be added to a table. It is a copy of
    ''' AsRenderMaterial's content, re-associated with the given document, or a new basic material
    ''' when there is nothing to copy. The name is always set from Path. Notes and tags are
    ''' overwritten only when set, so otherwise the copy keeps whatever the source content had.
    ''' </summary>
    Friend Function ToRenderMaterial(Optional document As RhinoDoc = Nothing) As RenderMaterial
      Dim renderMaterial As RenderMaterial = AsRenderMaterial()
      Dim copy As RenderMaterial = CType(renderMaterial?.MakeCopy, RenderMaterial)
      If copy Is Nothing Then
        copy = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType, document), RenderMaterial)
      Else
        copy.DocumentAssoc = document
      End If
      copy.Name = CStr(Path)
      If Notes IsNot Nothing Then
        copy.Notes = Notes
      End If
      If Not Tags.IsDefault Then
        copy.Tags = CStr(Tags)
      End If
      Return copy
    End Function
    ''' <summary>
    ''' Textures are skipped when simulating, so the result carries only the plain material values
    ''' for display.
    ''' </summary>
    Friend Function ToDisplayMaterial() As DisplayMaterial
      Dim renderMaterial As RenderMaterial = AsRenderMaterial()
      If renderMaterial IsNot Nothing Then Return New DisplayMaterial(renderMaterial.ToMaterial(RenderTexture.TextureGeneration.Skip))
      Return Nothing
    End Function
    ''' <summary>
    ''' Tries, in order, a direct model-content cast, then colour goo (which becomes a colour
    ''' material), then material goo through MaterialBestGuess. Any other source gives Nothing.
    ''' </summary>
    Public Shared Function Cast(source As Object) As ModelRenderMaterial
      Dim content As ModelRenderMaterial = ModelContent.Cast(Of Attributes, ModelRenderMaterial)(source)
      If content IsNot Nothing Then
        Return content
      ElseIf GetType(Kernel.Types.GH_Colour).IsAssignableFrom(source.GetType) Then
        ' The Attributes result converts to ModelRenderMaterial through the Attributes widening
        ' operator.
        Return Attributes.From(CType(CType(source, Kernel.Types.GH_Colour).Value, ColorRGBA))
      ElseIf GetType(Kernel.Types.GH_Material).IsAssignableFrom(source.GetType) Then
        Dim renderMaterial As RenderMaterial = CType(source, Kernel.Types.GH_Material).MaterialBestGuess()
        If renderMaterial Is Nothing Then
          Return Nothing
        Else
          Return New Attributes(renderMaterial)
        End If
      End If
      Return Nothing
    End Function
    ''' <summary>
    ''' A reference test, not a value comparison: true only when this object shares Default's
    ''' attributes instance.
    ''' </summary>
    Friend ReadOnly Property IsNone As Boolean
      Get
        Return Attribs Is [Default].Attribs
      End Get
    End Property
    ''' <summary>
    ''' Unnamed content that is not Default, such as a material built from a colour with no name.
    ''' </summary>
    Friend ReadOnly Property IsCustom As Boolean
      Get
        Return Path.IsDefaultOrEmpty AndAlso Not IsNone
      End Get
    End Property

    ''' <summary>
    ''' Chosen by priority: Default's id, then the hidden display-material flag, then the content's
    ''' own type name. A content type named X gives "Model X Material". A Nothing flag counts as
    ''' false in the If.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        If Id = [Default].Id Then Return "Model Material"
        If IsDisplayMaterial Then Return "Display Material"
        Dim subtype As String = Attribs.RenderContent?.TypeName
        If String.IsNullOrEmpty(subtype) Then
          Return MyBase.TypeName
        Else
          Return $"Model {subtype} Material"
        End If
      End Get
    End Property
    ''' <summary>
    ''' Falls back in order: the stored name, Default's name for Default's id, then the formatted
    ''' display colour, else Empty. An unnamed colour material is therefore shown by its colour.
    ''' </summary>
    Public Overrides ReadOnly Property Name As ModelContentName
      Get
        Dim name_ As ModelContentName = MyBase.Name
        If Not name_.IsDefault Then Return name_
        If Id = [Default].Id Then Return [Default].Name
        Dim rgba As ColorRGBA? = DisplayColor
        If rgba.HasValue Then
          Return Kernel.GH_Format.FormatColour(CType(rgba.Value, Drawing.Color))
        Else
          Return ModelContentName.Empty
        End If
      End Get
    End Property
    ''' <summary>
    ''' A missing field leaves diffuse at the default Color4f and transparency at 0. Alpha is 1
    ''' minus transparency, so transparency 0.25 gives alpha 0.75.
    ''' </summary>
    Friend ReadOnly Property DisplayColor As ColorRGBA?
      Get
        If Attribs.RenderContent IsNot Nothing Then
          Dim color As Color4f
          Attribs.RenderContent.Fields.TryGetValue("diffuse", color)
          Dim transparency As Double = 0
          Attribs.RenderContent.Fields.TryGetValue("transparency", transparency)
          Return New ColorRGBA(color.R, color.G, color.B, 1 - transparency)
        End If
        Return Nothing
      End Get
    End Property
    ''' <summary>
    ''' Three states: Nothing when there is no render material, False when the hidden field is
    ''' absent, otherwise the field's value. Attributes.From sets this field for colour materials
    ''' and for Rhino materials that have no linked instance.
    ''' </summary>
    Private ReadOnly Property IsDisplayMaterial As Boolean?
      Get
        If Attribs.RenderMaterial Is Nothing Then Return Nothing
        Dim value As Boolean = False
        If Not Attribs.RenderMaterial.Fields.TryGetValue(".gh-display-material", value) Then Return False
        Return value
      End Get
    End Property

    ''' <summary>
    ''' Pushes this content into doc through the enabler and parses the returned external id into
    ''' obj_guid. When the id parses, the new table content is registered for tracking. Succeeds
    ''' only when a non-empty id came back.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)
      Dim externalId As String = Nothing
      If Not CType(Me, ModelContent).PushContent(context, externalId) Then Return False
      If System.Guid.TryParse(externalId, obj_guid) Then
        ContentEnabler.TrackContent(RenderContent.FromId(doc, obj_guid), Nothing)
      End If
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Only a runtime id counts as a reference; content without one adds nothing.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub
    ''' <summary>
    ''' Fills a Rhino Material from this content. Unnamed content with no render material returns
    ''' False and leaves the material untouched, while named content starts from Rhino's default
    ''' material. If context.Reference yields a table id, the material is linked to that entry;
    ''' otherwise it is simulated from the held content and left unlinked.
    ''' </summary>
    Friend Function PushReference(context As PushContentContext, material As Material) As Boolean
      If Attribs.RenderMaterial Is Nothing Then
        If Path.IsDefault Then Return False
        material.CopyFrom(Rhino.DocObjects.Material.DefaultMaterial)
      End If
      Dim externalId As String = String.Empty
      If context.Reference(Me, externalId) Then
        Dim runtimeId As Guid
        If Not Guid.TryParse(externalId, runtimeId) Then Return False
        ' An unchanged link returns False, meaning nothing was written.
        If material.RenderMaterialInstanceId = runtimeId Then Return False
        ' Simulating first makes the Rhino material's plain values match the linked content; ?.
        ' skips this when the id is not in the target table.
        context.Target.RenderMaterials.Find(runtimeId)?.SimulateMaterial(material, RenderTexture.TextureGeneration.Disallow)
        material.RenderMaterialInstanceId = runtimeId
        material.Name = If(Path.IsDefaultOrEmpty, "Material", CStr(Path))
      Else
        Attribs.RenderMaterial.SimulateMaterial(material, RenderTexture.TextureGeneration.Disallow)
        material.RenderMaterialInstanceId = Guid.Empty
        ' Unnamed materials are named by diffuse RGB, plus opacity on a 0–255 scale when
        ' transparent. For example, red at transparency 0.5 gives "255,0,0 (128)", since
        ' CInt(127.5) rounds to even.
        If Path.IsDefaultOrEmpty Then
          Dim color As Drawing.Color = material.DiffuseColor
          If material.Transparency = 0 Then
            material.Name = $"{color.R},{color.G},{color.B}"
          Else
            material.Name = $"{color.R},{color.G},{color.B} ({CInt((1 - material.Transparency) * 255)})"
          End If
        Else
          material.Name = CStr(Path)
        End If
      End If
      Return True
    End Function
    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
    ''' <summary>
    ''' RenderMaterial is a typed view of the base RenderContent slot. Both Equals paths go through
    ''' base Equivalents: IEquatable uses default equivalence, the comparer overload uses the
    ''' supplied comparer.
    ''' </summary>
    Public NotInheritable Class Attributes : Inherits ModelRenderContent.Attributes : Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)
      Public Sub New()
        MyBase.New()
      End Sub
      Friend Sub New(renderMaterial As RenderMaterial)
        MyBase.New(renderMaterial)
      End Sub
      Public Property RenderMaterial As RenderMaterial
        Get
          Return CType(RenderContent, RenderMaterial)
        End Get
        Set(value As RenderMaterial)
          RenderContent = value
        End Set
      End Property
      Private Function IEquatable_Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' Any object that is not Attributes becomes Nothing through TryCast before the comparison.
      ''' </summary>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer)
      End Function
      Private Overloads Function Equivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' The new model data gets a clone, not this attributes object.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelRenderMaterial(CType(Clone(), Attributes))
      End Function
      ''' <summary>
      ''' Default's attributes print as Default's path.
      ''' </summary>
      Public Overrides Function ToString() As String
        If Id = [Default].Id Then Return CStr([Default].Path)
        Return MyBase.ToString
      End Function

      ''' <summary>
      ''' Sets only Path, so the result names a material without holding any content.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        Return If(path Is Nothing, Nothing, New Attributes() With {.Path = CType(path, ModelContentName)})
      End Operator
      Private Shared Function ToColor4f(rgba As ColorRGBA) As Color4f
        Return New Color4f(CType(rgba.R, Single), CType(rgba.G, Single), CType(rgba.B, Single), CType(rgba.A, Single))
      End Function
      ''' <summary>
      ''' Builds a basic material from a colour. Emission keeps the hue, halves the saturation and
      ''' quarters the lightness. Transparency is 1 minus alpha, and ior is 1.0 below transparency
      ''' 0.5, otherwise transparency + 0.52. For example, alpha 0.25 gives transparency 0.75 and
      ''' ior 1.27, while alpha 1 gives ior 1.0. The diffuse colour is reused as the transparency
      ''' and reflectivity colour.
      ''' </summary>
      Friend Shared Function From(color As ColorRGBA, Optional name As String = Nothing) As ModelRenderMaterial.Attributes
        Dim diffuse As Color4f = ToColor4f(color)
        Dim hsl As ColorHSL = ColorHSL.CreateFromRGBA(color)
        Dim emission As Color4f = ToColor4f(ColorRGBA.CreateFromHSL(New ColorHSL(hsl.H, hsl.S * 0.5, hsl.L * 0.25)))
        Dim transparency As Double = 1 - diffuse.A
        Dim renderMaterial As RenderMaterial = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType), RenderMaterial)
        renderMaterial.Fields.Set("diffuse", diffuse)
        renderMaterial.Fields.Set("shine", 0.5)
        renderMaterial.Fields.Set("specular", Color4f.Black)
        renderMaterial.Fields.Set("transparency", transparency)
        renderMaterial.Fields.Set("transparency-color", diffuse)
        renderMaterial.Fields.Set("emission", emission)
        renderMaterial.Fields.Set("reflectivity", 0.5)
        renderMaterial.Fields.Set("reflectivity-color", diffuse)
        renderMaterial.Fields.Set("ior", If((transparency < 0.5), 1.0, transparency + 0.52))
        renderMaterial.Fields.Set("polish-amount", 1.0)
        renderMaterial.Fields.Set("clarity-amount", 1.0)
        renderMaterial.Fields.Set("fresnel-enabled", True)
        ' The hidden flag marks a display material, which SubPushContent refuses to write into a
        ' table.
        renderMaterial.Fields.Add(".gh-display-material", True).IsHiddenInAutoUI = True
        Return New Attributes(renderMaterial) With {._Path = name}
      End Function
      ''' <summary>
      ''' Picks a source by the material's link. No linked instance (empty id) copies
      ''' material.RenderMaterial and flags it as a display material. An instance id equal to the
      ''' material's own id copies it plainly. Any other id resolves the linked content through the
      ''' RenderMaterial widening operator and clones its attributes. Throws when a non-system
      ''' material has no document from either source; the name is always taken from the material.
      ''' </summary>
      Friend Shared Function From(material As Material, Optional document As RhinoDoc = Nothing) As Attributes
        If material Is Nothing Then Return Nothing
        document = If(material.Document, document)
        If Not material.IsSystemComponent AndAlso document Is Nothing Then Throw New InvalidCastException("Input material has no Document")
        Dim attributes As Attributes
        If material.RenderMaterialInstanceId = Guid.Empty Then
          attributes = From(material.RenderMaterial, document)
          attributes.RenderMaterial.Fields.Add(".gh-display-material", True).IsHiddenInAutoUI = True
        ElseIf material.RenderMaterialInstanceId = material.Id Then
          attributes = From(material.RenderMaterial, document)
        Else
          attributes = CType(CType(material.RenderMaterial, ModelRenderMaterial).Attribs.Clone(), Attributes)
        End If
        attributes._Path = ModelContentName.From(material)
        Return attributes
      End Function
      ''' <summary>
      ''' Default's id short-circuits to Default's attributes. Otherwise DuplicateContent returns
      ''' the content to store, together with the name, notes and tags put into the new attributes.
      ''' </summary>
      Friend Shared Function [From](renderMaterial As RenderMaterial, Optional document As RhinoDoc = Nothing) As Attributes
        If renderMaterial Is Nothing Then Return Nothing
        If renderMaterial.Id = [Default].Id Then Return [Default].ToAttributes
        Dim name As String = Nothing
        Dim notes As String = Nothing
        Dim tags As String = Nothing
        renderMaterial = ModelRenderContent.DuplicateContent(renderMaterial, name, notes, tags)
        Return New Attributes() With {._Path = name, .Notes = notes, .Tags = tags, .RenderMaterial = renderMaterial}
      End Function
    End Class
    Friend NotInheritable Class ModelContentEnabler : Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderMaterial, RenderMaterial)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.RenderMaterials
        End Get
      End Property
      ''' <summary>
      ''' Content with an empty id, Default's id or Default's path reports its own id as success
      ''' without writing anything. Display materials report an empty id and fail, so they stay out
      ''' of the table. Otherwise the material is found, added if it is missing, and replaced when
      ''' it differs.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelRenderMaterial, context As PushContentContext, ByRef externalId As String) As Boolean
        If modelContent.Id = Guid.Empty OrElse modelContent.Id = [Default].Id OrElse modelContent.Path = [Default].Path Then
          externalId = $"{{{modelContent.Id}}}"
          Return True
        End If
        If modelContent.IsDisplayMaterial Then
          externalId = $"{{{Guid.Empty}}}"
          Return False
        End If

        Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        ' Lookup by runtime id only happens with Locate permission and while no batch is pending
        ' for render materials.
        Dim locate As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(Me.ContentType).IsDefault
        Dim path As ModelContentName = context.Path(modelContent)
        Dim runtimeId As Guid? = If(Not locate, Nothing, modelContent.RuntimeId(context.Target))

        Dim renderMaterial As RenderMaterial = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If runtimeId.HasValue Then
            ' An empty runtime id stops the search instead of falling back to a lookup by name.
            If runtimeId.Value = Guid.Empty Then Return False
            renderMaterial = context.Target.RenderMaterials.Find(runtimeId.Value)
          End If
          If renderMaterial Is Nothing Then
            If path.IsDefaultOrEmpty Then Return False
            renderMaterial = ModelRenderContent.FindByName(context.Target.RenderMaterials, CStr(path))
          End If
        Else
          ' Without Find, a fresh name is made by appending " (n)" from 1 upward until it is
          ' unused under ModelContentName.Comparer. A suffix is added even if the bare name is
          ' free: "Wood" with "Wood (1)" taken becomes "Wood (2)".
          path = If(path.IsDefaultOrEmpty, CType("Material", ModelContentName), path)
          Dim index As Integer = 0
          Dim names As New HashSet(Of String)(context.Target.RenderMaterials.Select(Function(x) If(x.Name, String.Empty)), ModelContentName.Comparer)
          Dim candidate As String
          Do
            index += 1
            candidate = $"{path} ({index})"
          Loop While names.Contains(candidate)
          path = CType(candidate, ModelContentName)
        End If
        ' Content that was just added already matches, so modify is turned off afterwards.
        If renderMaterial Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          renderMaterial = modelContent.ToRenderMaterial(Nothing)
          ' Reusing the runtime id keeps identity, so a later push that is allowed to locate by id
          ' finds the same entry.
          If runtimeId.HasValue Then renderMaterial.Id = runtimeId.Value
          renderMaterial.Name = CStr(path)
          SubTrackContent(renderMaterial, context.TrackingId)
          If Not context.Target.RenderMaterials.Add(renderMaterial) Then Return context.Error("Failed to add")
          modify = False
        End If
        If renderMaterial IsNot Nothing Then
          If modify Then
            ' Reference content is read-only. A primary push reports an error, while other pushes
            ' leave the content as it is and succeed.
            If renderMaterial.IsReference Then
              If context.Primary Then Return context.Error("Reference content is read-only")
            ElseIf Not If(IsContentTracked(renderMaterial, context.TrackingId), EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence).Equivalents(modelContent.Attribs, CType(renderMaterial, ModelRenderMaterial).Attribs) Then
              If Not ReplaceContent(renderMaterial, modelContent.Attribs.RenderMaterial, modelContent, CStr(path)) Then Return context.Error("Failed to modify")
            End If
          End If
        End If
        ' Written in braces; with no material this is "{}" and the call returns False.
        externalId = $"{{{renderMaterial?.Id}}}"
        Return renderMaterial IsNot Nothing
      End Function
    End Class
  End Class
End Namespace
