' Represents a Rhino render material as Grasshopper model data. ModelRenderMaterial wraps an
' Attributes object whose RenderMaterial slot holds the content, alongside path, notes and tags.
' Widening operators and Cast turn materials, render materials, colours, names and goo into
' instances, resolving document-owned ones through ModelManifest. On the way back,
' ToRenderMaterial produces or refreshes table content, PushReference fills a Rhino Material, and
' the nested enabler's SubPushContent locates, adds or edits entries in a target render-material
' table inside BeginChange/EndChange. Default is built from Rhino's default material and doubles
' as Unset, and materials flagged with "gh-display-material" are never pushed into a table.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Security

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.FileIO
Imports Rhino.Render
Imports Rhino.Display
Imports Rhino.DocObjects

Namespace Grasshopper.Rhinoceros.Render
  ''' <summary>
  ''' Rhino RenderMaterial
  ''' </summary>
  <TypeName("Model Material")>
  <TypeDescription("Rhino model material")>
  Public NotInheritable Class ModelRenderMaterial
    Inherits ModelRenderContent
    Implements IGH_BakeAwareData


#Region "attributes"


    ''' <summary>
    ''' Null-able <see cref="ModelRenderMaterial"/> attributes.
    ''' </summary>
    Public Shadows Class Attributes
      Inherits ModelRenderContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      ''' <summary>
      ''' Create new, default <see cref="Attributes"/>.
      ''' </summary>
      Public Sub New()
      End Sub
      ''' <summary>
      ''' Wraps an existing render material; only code inside the assembly can call this.
      ''' </summary>
      Friend Sub New(ByVal renderMaterial As RenderMaterial)
        MyBase.New(renderMaterial)
      End Sub

      ''' <summary>
      ''' Cast to <see cref="RenderMaterial"/>.
      ''' </summary>
      Public Property RenderMaterial As RenderMaterial
        Get
          ' DirectCast throws if the base slot holds render content that is not a material.
          Return DirectCast(MyBase.RenderContent, RenderMaterial)
        End Get
        Set(value As RenderMaterial)
          Me.RenderContent = value
        End Set
      End Property

      ''' <summary>
      ''' Equality on attributes is base equivalence under the default comparison.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return MyBase.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' Anything that is not this Attributes type compares as Nothing through TryCast.
      ''' </summary>
      Protected Overrides Overloads Function Equals(other As Object, comparer As System.Collections.IEqualityComparer) As Boolean
        Return MyBase.Equivalents(TryCast(other, Grasshopper.Rhinoceros.Render.ModelRenderMaterial.Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer)
      End Function
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToModelData() As ModelData
        ' Clones first so the new model data owns a separate attributes object.
        Return New ModelRenderMaterial(DirectCast(Me.Clone, Attributes))
      End Function

      ''' <inheritdoc/>
      Public Overrides Function ToString() As String
        ' Default's attributes print as a fixed label rather than the base text.
        If Me.Id = Grasshopper.Rhinoceros.Render.ModelRenderMaterial.Default.Id Then
          Return "Default Material"
        End If
        Return MyBase.ToString
      End Function

      ''' <summary>
      ''' Cast an model render material name to <see cref="Attributes"/>.
      ''' </summary>
      Public Shared Widening Operator CType(path As String) As Attributes
        ' A null name yields Nothing; any other name gives attributes with only Path set.
        If path Is Nothing Then Return Nothing
        Return New Attributes() With {.Path = CType(path, ModelContentName)}
      End Operator

      Private Shared Function ToColor4f(rgba As ColorRGBA) As Color4f
        Return New Color4f(CSng(rgba.R), CSng(rgba.G), CSng(rgba.B), CSng(rgba.A))
      End Function
      ''' <summary>
      ''' Derives a basic material from one colour. Emission keeps the hue at half saturation and a
      ''' quarter lightness. Transparency is 1 minus alpha, and ior is 1.0 when transparency is
      ''' below 0.5, otherwise transparency + 0.52. For example, alpha 0.4 gives transparency 0.6
      ''' and ior 1.12.
      ''' </summary>
      Friend Shared Shadows Function From(color As ColorRGBA, Optional name As String = Nothing) As Attributes
        Dim diffuse As Color4f = ToColor4f(color)
        Dim hsl As ColorHSL = ColorHSL.CreateFromRGBA(color)
        ' Inspired by diffuse color
        Dim emission As Color4f = ToColor4f(ColorRGBA.CreateFromHSL(New ColorHSL(hsl.H, 0.5 * hsl.S, 0.25 * hsl.L)))
        Dim transparency As Double = 1 - diffuse.A

        Dim rc As RenderMaterial = DirectCast(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType), RenderMaterial)
        rc.Fields.Set("diffuse"                 , diffuse         )
        rc.Fields.Set("shine"                   ,            0.5  )
        rc.Fields.Set("specular"                , Color4f.Black   )
        rc.Fields.Set("transparency"            , transparency    )
        rc.Fields.Set("transparency-color"      , diffuse         )
        rc.Fields.Set("emission"                , emission        )
        rc.Fields.Set("reflectivity"            ,          0.5    )
        rc.Fields.Set("reflectivity-color"      , diffuse         )
        rc.Fields.Set("ior"                     , If(transparency < 0.5 , 1.0 , transparency + 0.52))
        rc.Fields.Set("polish-amount"           , 1.0)
        rc.Fields.Set("clarity-amount"          , 1.0)
        rc.Fields.Set("fresnel-enabled"         , True)

        ' Marks the content as a display-only material; TypeName and SubPushContent read this
        ' flag.
        rc.Fields.Add("gh-display-material"     , True)

        Return New Attributes(rc) With {._Path = name}
      End Function
      ''' <summary>
      ''' Turns a Rhino Material into attributes, taking the name from the material itself.
      ''' </summary>
      Friend Shared Shadows Function From(material As Material, Optional document As RhinoDoc = Nothing) As Attributes

        If material Is Nothing Then Return Nothing

        ' The material's own document wins over the argument; a non-system material with neither
        ' throws.
        document = If(ModelComponentExtension.Document(material), document)
        If Not material.IsSystemComponent AndAlso document Is Nothing Then
          Throw New InvalidCastException("Input material has no Document")
        End If

        Dim attributes As Attributes
        ' No linked render material: the material's render material is copied and flagged as
        ' display-only. An id equal to the material's own id copies it unflagged. Any other id
        ' means linked table content, whose attributes are cloned through the RenderMaterial
        ' widening operator.
        If material.RenderMaterialInstanceId = Guid.Empty Then
          attributes = From(material.RenderMaterial, document) : attributes.RenderMaterial.Fields.Add("gh-display-material", True)
        ElseIf material.RenderMaterialInstanceId = material.Id Then
          attributes = From(material.RenderMaterial, document)
        Else
          attributes = DirectCast(CType(material.RenderMaterial, ModelRenderMaterial).Attribs.Clone(), Attributes)
        End If

        attributes.Path = ModelContentName.From(material)

        Return attributes

      End Function
      ''' <summary>
      ''' Stores the given render material directly, lifting its name, notes and tags into the
      ''' attributes.
      ''' </summary>
      Friend Shared Shadows Function From(renderMaterial As RenderMaterial, Optional document As RhinoDoc = Nothing) As Attributes

        If renderMaterial Is Nothing Then Return Nothing

        Return New Attributes() With {.Path = CType(renderMaterial.Name, ModelContentName),
                                      .Notes = renderMaterial.Notes,
                                      .Tags = CType(renderMaterial.Tags, ModelTags),
                                      .RenderMaterial = renderMaterial}

      End Function

    End Class

    ''' <summary>
    ''' Shared empty attributes that the parameterless and Guid constructors start from.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes()
    ''' <summary>
    ''' Default carries a fixed runtime id and a render material generated from Rhino's default
    ''' material with no document.
    ''' </summary>
    Private Shared ReadOnly _Default As New ModelRenderMaterial(New Attributes() With {
      .RuntimeId = CType(New Guid("{CF2BE1DE-B81C-4D69-9418-DDE91D266086}"), ModelContentId),
      .RenderMaterial = RenderMaterial.FromMaterial(Material.DefaultMaterial, Nothing)
    })
    ''' <summary>
    ''' Same object as Default, so Unset and Default are indistinguishable by reference.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelRenderMaterial = _Default
    ''' <summary>
    ''' A negative index means Unset. An index inside the table converts through the Material
    ''' operator, and anything else gives Nothing.
    ''' </summary>
    Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelRenderMaterial
      If index < 0 Then Return Unset
      If document IsNot Nothing AndAlso index < document.Materials.Count Then
        Return document.Materials(index)
      Else
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Convert to <see cref="Attributes"/>
    ''' </summary>
    ''' <returns>A new attributes object with a deep clone of the attribute properties.</returns>
    Public Function ToAttributes() As Attributes
      ' Returns a clone, so callers never get the held attributes instance.
      Return DirectCast(Me.Attribs.Clone(), Attributes)
    End Function


#End Region


#Region "model"


    ''' <inheritdoc/>
    ''' <summary>
    ''' Create a new empty <see cref="ModelRenderMaterial"/>.
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    ''' <inheritdoc/>
    ''' <summary>
    ''' Create a new <see cref="ModelRenderMaterial"/>.
    ''' </summary>
    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    ''' <inheritdoc/>
    ''' <summary>
    ''' Get a cast of <see cref="Attribs"/> to <see cref="Attributes"/>
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set(value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <inheritdoc/>
    Public Sub New(material As Material)
      Me.New(Attributes.From(material))
    End Sub
    ''' <inheritdoc/>
    Public Sub New(renderMaterial As RenderMaterial)
      Me.New(Attributes.From(renderMaterial))
    End Sub
    ''' <inheritdoc/>
    Public Sub New(id As Guid)
      ' Identity-only instance that starts from the shared empty attributes.
      MyBase.New(_DefaultAttribs, id)
    End Sub

    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property
    ''' <summary>
    ''' Reference test: true only when the attributes object is Default's own.
    ''' </summary>
    Friend ReadOnly Property IsNone As Boolean
      Get
        Return Attribs Is [Default].Attribs
      End Get
    End Property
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


#End Region


#Region "conversion"


    ''' <summary>
    ''' Nothing stays Nothing instead of becoming Default or Unset.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderMaterial
      If attributes Is Nothing Then Return Nothing
      Return New ModelRenderMaterial(attributes)
    End Operator
    ''' <summary>
    ''' Cast a name of a material in the current Document.
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelRenderMaterial
      ' Goes through the string-to-Attributes operator, so the result holds a name and no content.
      Return CType(CType(path, Attributes), ModelRenderMaterial)
    End Operator
    Public Shared Widening Operator CType(rgba As ColorRGBA) As ModelRenderMaterial
      Return CType(Attributes.From(rgba), ModelRenderMaterial)
    End Operator
    ''' <summary>
    ''' Cast a material to a <see cref="ModelRenderMaterial"/>.
    ''' </summary>
    Public Shared Widening Operator CType(material As Material) As ModelRenderMaterial

      ' Deleted materials and materials with a non-zero ReferenceModelSerialNumber give Nothing,
      ' and the default material maps to Default. Detached materials are copied, and document
      ' materials are looked up in ModelManifest, throwing when they are absent.
      If material Is Nothing Then Return Nothing
      If material.IsDeleted Then Return Nothing
      If material.IsDefaultMaterial Then Return [Default]
      If material.ReferenceModelSerialNumber <> 0 Then Return Nothing

      Dim document As RhinoDoc = ModelComponentExtension.Document(material)
      If document Is Nothing Then
        Return Attributes.From(material)
      End If

      Dim reference As ModelRenderMaterial = Nothing
      If Not ModelManifest.TryGetReferenceOfMaterial(document, material, reference) Then
        Throw New InvalidCastException($"{material.Id} not found")
      End If
      Return reference
    End Operator
    ''' <summary>
    ''' Cast a single render-material to a <see cref="ModelRenderMaterial"/>.
    ''' </summary>
    Public Shared Widening Operator CType(renderMaterial As RenderMaterial) As ModelRenderMaterial

      If renderMaterial Is Nothing Then Return Nothing
      ' Reference content and content without an owner are copied into fresh attributes. Owned
      ' content must be registered in ModelManifest under its id, or the cast throws.
      If renderMaterial.IsReference Then Return Attributes.From(renderMaterial)

      Dim document As RhinoDoc = renderMaterial.DocumentOwner
      If document Is Nothing Then Return Attributes.From(renderMaterial)

      Dim reference As ModelRenderMaterial = Nothing
      If Not ModelManifest.TryGetReference(Of ModelRenderMaterial)(document, renderMaterial.Id, reference) Then
        Throw New InvalidCastException($"{renderMaterial.Id} not found")
      End If
      Return reference

    End Operator

    ''' <summary>
    ''' Falls back to Unset's content, which is Default's, when none is held.
    ''' </summary>
    Friend Function AsRenderMaterial() As RenderMaterial
      Return If(Attribs.RenderMaterial, Unset.AsRenderMaterial)
    End Function
    ''' <summary>
    ''' With no target, returns a copy of the held content or a new basic material. With a target,
    ''' MatchData overwrites it from the held content, keeping the target's identity. Either way the
    ''' name comes from Path, and notes and tags are written only when set.
    ''' </summary>
    Friend Function ToRenderMaterial(Optional target As RenderMaterial = Nothing) As RenderMaterial
      Dim source As RenderMaterial = AsRenderMaterial
      If target Is Nothing Then
        target = DirectCast(If(DirectCast(source, RenderContent)?.MakeCopy(), CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType), RenderContent)), RenderMaterial)
      ElseIf source IsNot Nothing Then
        target.MatchData(source)
      End If
      target.Name = CStr(Path)
      If Notes IsNot Nothing Then target.Notes = Notes
      If Not Tags.IsDefault Then target.Tags = CStr(Tags)
      Return target
    End Function

    ''' <summary>
    ''' Texture generation is skipped, so the display material carries only plain values.
    ''' </summary>
    Friend Function ToDisplayMaterial() As DisplayMaterial
      Dim material As RenderMaterial = AsRenderMaterial()
      Return If(material Is Nothing, Nothing, New DisplayMaterial(material.ToMaterial(RenderTexture.TextureGeneration.Skip)))
    End Function


    ''' <summary>
    ''' Null is handled first. Then, in order, a direct cast, colour goo turned into a colour
    ''' material, and material goo via MaterialBestGuess are tried; anything else gives Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelRenderMaterial
      If source Is Nothing Then Return Nothing

      ' Cast to ModelRenderMaterial.
      Dim model As ModelRenderMaterial = ModelContent.Cast(Of Attributes, ModelRenderMaterial)(source)
      If model IsNot Nothing Then Return model

      If GetType(GH_Colour).IsAssignableFrom(source.GetType) Then
        ' Cast GH_Colour to ModelRenderMaterial.
        Return CType(Attributes.From(CType(DirectCast(source, GH_Colour).Value, ColorRGBA)), ModelRenderMaterial)
      End If

      If GetType(GH_Material).IsAssignableFrom(source.GetType) Then
        ' Cast GH_Material to ModelRenderMaterial.
        Dim grasshopper As RenderMaterial = DirectCast(source, GH_Material).MaterialBestGuess
        If grasshopper Is Nothing Then Return Nothing
        Return New Attributes(grasshopper)
      End If

      ' Invalid cast
      Return Nothing

    End Function


#End Region


#Region "metadata"

    ''' <summary>
    ''' Priority: Default's id, the display-material flag, the content type name ("Model X
    ''' Material"), then the base name.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        If Me.Id = [Default].Id Then Return "Model Default Material"
        If IsDisplayMaterial = True Then Return "Display Material"
        Dim ct As String = Attribs.RenderContent?.TypeName : If Not String.IsNullOrEmpty(ct) Then Return $"Model {ct} Material" Else Return MyBase.TypeName
      End Get
    End Property
    ''' <summary>
    ''' An unnamed material falls back to its display colour as text; Default gives an empty name.
    ''' </summary>
    Public Overrides ReadOnly Property Name As ModelContentName
      Get
        Dim baseName As ModelContentName = MyBase.Name : If Not baseName.IsDefault Then Return baseName
        If Me.Id = [Default].Id Then Return ModelContentName.Empty
        Dim color As ColorRGBA? = DisplayColor : If color.HasValue Then Return CType(GH_Format.FormatColour(CType(color.Value, System.Drawing.Color)), ModelContentName)
        Return ModelContentName.Empty
      End Get
    End Property
    ''' <summary>
    ''' A missing diffuse field gives the default Color4f and a missing transparency gives 0, so
    ''' opacity is 1 − transparency; for example, 0.3 gives alpha 0.7.
    ''' </summary>
    Friend ReadOnly Property DisplayColor As ColorRGBA?
      Get
        If Attribs.RenderContent Is Nothing Then Return Nothing
        Dim diffuse As Color4f : Attribs.RenderContent.Fields.TryGetValue("diffuse", diffuse)
        Dim tr As Double = 0 : Attribs.RenderContent.Fields.TryGetValue("transparency", tr)
        Return New ColorRGBA(diffuse.R, diffuse.G, diffuse.B, 1 - tr)

      End Get
    End Property

#End Region


#Region "baking"


    ''' <summary>
    ''' Nothing without content, False without the flag field, otherwise the flag's value.
    ''' </summary>
    Private ReadOnly Property IsDisplayMaterial As Boolean?
      Get
        If Attribs.RenderMaterial Is Nothing Then Return Nothing
        Dim value As Boolean = False : If Not Attribs.RenderMaterial.Fields.TryGetValue("gh-display-material", value) Then Return False
        Return value

      End Get
    End Property
    Private Function BakeGeometry(doc As RhinoDoc,
                                  att As ObjectAttributes,
                                  ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry

      ' Invalid content is baked only if the user accepts it.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then Return False
      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      ' Success is expected to return a parseable id, which Guid.Parse converts; a failed push
      ' leaves obj_guid as passed in.
      Dim value As String = Nothing : If Me.PushContent(context, value) Then obj_guid = Guid.Parse(value)
      Return (obj_guid <> Guid.Empty)

    End Function

#End Region


#Region "push"


    ''' <summary>
    ''' Only a runtime id is reported as a reference.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub
    Friend Function PushReference(context As PushContentContext, material As Material) As Boolean

      ' The default material is never written to the table (see SubPushContent), so it is copied
      ' as the host's default material, as an unset one is; a named one keeps its name.
      If Attribs.RenderMaterial Is Nothing OrElse Id = [Default].Id Then
        material.CopyFrom(Material.DefaultMaterial)
        ' The name is kept only when it is set and differs from Default's path.
        If Not Path.IsDefault AndAlso Path <> [Default].Path Then
          material.Name = CStr(Path)
        End If
        Return True
      End If

      Dim reference As String = String.Empty

      ' When the content resolves to a table entry, the material is linked to it.
      If context.Reference(Me, reference) Then

        Dim target As Guid
        If Not Guid.TryParse(reference, target) Then
          Return False : End If

        ' Simulates the table entry into the Rhino material so its plain values match before the
        ' link is set.
        context.Target _
             .RenderMaterials.Find(target) _
             .SimulateMaterial(material, RenderTexture.TextureGeneration.Disallow)

        material.RenderMaterialInstanceId = target
        If String.IsNullOrEmpty(CStr(Path)) Then
          material.Name = "Material"
        Else
          material.Name = CStr(Path)
        End If

        Return True

      End If

      ' No table entry: the held content is simulated directly and the link cleared, leaving a
      ' standalone material.
      Attribs.RenderMaterial.SimulateMaterial(material, RenderTexture.TextureGeneration.Disallow)
      material.RenderMaterialInstanceId = Guid.Empty
      ' Unnamed materials are named by diffuse RGB, plus opacity on a 0–255 scale in ornamental
      ' brackets when transparent. For example, transparency 0.2 gives CInt(0.8 × 255) = 204.
      If String.IsNullOrEmpty(CStr(Path)) Then
        Dim rgb As Drawing.Color = material.DiffuseColor
        If material.Transparency <> 0 Then
          material.Name = $"{rgb.R},{rgb.G},{rgb.B} ❨{CInt((1 - material.Transparency) * 255)}❩"
        Else
          material.Name = $"{rgb.R},{rgb.G},{rgb.B}"
        End If
      Else
        material.Name = CStr(Path)
      End If
      Return True

    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return ModelRenderMaterial.SharedContentEnabler
      End Get
    End Property


#End Region


#Region "enabler"


    ''' <summary>
    ''' Registered once for RenderMaterial content when the type initializes; ContentEnabler returns
    ''' it.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(Rhino.Render.RenderMaterial), New ModelContentEnabler)


    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderMaterial, Rhino.Render.RenderMaterial)

      ''' <inheritdoc/>
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.RenderMaterials
        End Get
      End Property

      ''' <inheritdoc/>
      Protected Overloads Overrides Function SubPushContent(modelContent As ModelRenderMaterial, context As PushContentContext, ByRef externalId As String) As Boolean

        ' Default is never written to the table; its own id is reported as success.
        If modelContent.Id = [Default].Id Then
          externalId = modelContent.Id.ToString
          Return True
        End If
        ' Display materials report an empty id and fail, so they are not added.
        If modelContent.IsDisplayMaterial = True Then
          externalId = Guid.Empty.ToString
          Return False
        End If

        Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
        Dim path As ModelContentName = context.Path(modelContent)
        ' Lookup by runtime id is used only when Modify is allowed; otherwise the search goes by
        ' path name.
        Dim runtimeId As Guid? = modelContent.RuntimeId(context.Target)

        ' Try find the material on the target.

        Dim renderMaterial As Rhino.Render.RenderMaterial = Nothing

        If context.Permisions.HasFlag(PushContentPermissions.Find) Then

          If canModify AndAlso runtimeId.HasValue Then
            ' An empty runtime id ends the search with failure.
            If runtimeId.Value = Guid.Empty Then Return False
            renderMaterial = context.Target.RenderMaterials.Find(runtimeId.Value)
          Else
            ' Otherwise lookup is by path name, so an empty name cannot be found.
            If path.IsDefaultOrEmpty Then Return False
            renderMaterial = context.Target.RenderMaterials.FirstOrDefault(Function(x) x.Name = path)
          End If

        Else

          ' Without Find, a new unique name is built by appending " (n)" from 1 upward until
          ' ModelContentName.Comparer finds no clash. For example, "Steel" with "Steel (1)"
          ' present becomes "Steel (2)".
          path = If(path.IsDefaultOrEmpty, CType("Material", ModelContentName), path)
          Dim index As Integer = 0
          Dim names As New HashSet(Of String)((From x In context.Target.RenderMaterials Select If(x.Name, String.Empty)), ModelContentName.Comparer)
          Dim candidate As String
          Do
            index += 1
            candidate = $"{path} ({index})"
          Loop While names.Contains(candidate)
          path = candidate
        End If

        ' Try add the material to the target.

        If renderMaterial Is Nothing AndAlso
          context.Permisions.HasFlag(PushContentPermissions.Add) Then

          ' Passing Nothing makes ToRenderMaterial return a fresh copy.
          renderMaterial = modelContent.ToRenderMaterial(renderMaterial)
          ' Reusing the runtime id keeps the same identity across pushes.
          If runtimeId.HasValue Then renderMaterial.Id = runtimeId.Value
          renderMaterial.Name = CStr(path)

          ' Track content removal.
          TrackContent(renderMaterial, context.TrackingId)
          ' Tracking is registered before adding; a failed add returns False.
          If Not context.Target.RenderMaterials.Add(renderMaterial) Then Return False
          ' Freshly added content already matches, so no edit follows.
          canModify = False

        End If

        If renderMaterial IsNot Nothing Then

          ' Modify the table content.

          If canModify Then

            ' Reference content is read-only. A non-primary push reports its id as success, while
            ' a primary push fails.
            If renderMaterial.IsReference Then
              If Not context.Primary Then
                externalId = renderMaterial.Id.ToString
                Return True
              End If
              Return False
            End If

            ' Tracked content is compared with default equivalence, untracked content with alike
            ' equivalence.
            Dim ignoreRevision As Boolean = IsContentTracked(renderMaterial, context.TrackingId)
            Dim eq = If(ignoreRevision, EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
            If Not eq.Equivalents(modelContent.Attribs,
                                 CType(renderMaterial, ModelRenderMaterial).Attribs) Then

              ' Edits are bracketed by BeginChange/EndChange so the table sees one program change.
              renderMaterial.BeginChange(Rhino.Render.RenderContent.ChangeContexts.Program)
              If ignoreRevision Then
                ' Tracked content is replaced wholesale, with notes and tags reset to empty when
                ' unset.
                renderMaterial.Replace(modelContent.AsRenderMaterial)
                renderMaterial.Notes = If(modelContent.Notes, String.Empty)
                renderMaterial.Tags = CStr(If(modelContent.Tags.IsDefault, ModelTags.Empty, modelContent.Tags))
              Else
                ' Untracked content is overwritten in place through MatchData, which keeps its
                ' identity.
                renderMaterial = modelContent.ToRenderMaterial(renderMaterial)
              End If
              ' The path name is reapplied because both branches above set the name from Path.
              renderMaterial.Name = CStr(path)
              renderMaterial.EndChange()

            End If

          End If

        End If

        ' Returned without braces; a Nothing id goes with a False result.
        externalId = If(renderMaterial Is Nothing, Nothing, renderMaterial.Id.ToString)
        Return renderMaterial IsNot Nothing


      End Function

    End Class

#End Region

  End Class

End Namespace
