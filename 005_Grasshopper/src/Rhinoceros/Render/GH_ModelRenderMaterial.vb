' Wraps a Rhino render material as a Grasshopper value, with the nested Attributes class holding
' its data: path, notes, tags and a RenderMaterial. Values come in through the widening operators
' and PreferredCast from colours, legacy materials, names and render materials. A material that
' belongs to a document resolves to a reference registered in ModelManifest, while a material with
' no document is wrapped as a value. Going out, ToRenderMaterial and ToDisplayMaterial build Rhino
' objects, PushReference fills a legacy Material, and the nested ModelContentEnabler adds or
' modifies render materials in a target document when BakeGeometry pushes content. Materials that
' carry the "gh-display-material" field, which colour and unbacked-material conversions add, are
' refused by the enabler.
Imports GH_IO.Serialization
Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
''' <summary>
''' Represents a Rhino render material model as a Grasshopper Data type
''' </summary>
<TypeName("Model Material"), TypeDescription("Rhino model material")>
Public NotInheritable Class GH_ModelRenderMaterial
  Inherits GH_ModelRenderContent
  Implements IGH_BakeAwareData

#Region " Plain Old Data "

  ''' <summary>
  ''' Simulates an immutable value object.
  ''' Value objects are just a named collection of data and do not have behavior.
  ''' Plain Old Data stores the defining data of the value object.
  ''' Because of this, value objects have equality semantics, meaning two value objects are equal when their data are equal.
  ''' </summary>
  Public Shadows Function ToAttributes() As Attributes
    ' Hands out a clone rather than the stored instance, so the caller never holds this value's
    ' own attributes object.
    Return DirectCast(Me.Attribs.Clone(), Attributes)
  End Function

  ''' <summary>
  ''' Retypes the base storage as this class's Attributes; the DirectCast throws if the base ever
  ''' holds another attributes type.
  ''' </summary>
  Protected Shadows Property Attribs As Attributes
    Get
      Return DirectCast(MyBase.Attribs, Attributes)
    End Get
    Set(value As Attributes)
      MyBase.Attribs = value
    End Set
  End Property

#Region " Default "

  ''' <summary>
  ''' One shared empty instance, used both by the parameterless and document-reference constructors
  ''' and as DefaultAttributes.
  ''' </summary>
  Private Shared ReadOnly _DefaultAttribs As New Attributes()

  ''' <summary>
  ''' The default <see cref="GH_ModelRenderMaterial"/>.
  ''' </summary>
  Friend Shared ReadOnly Property [Default] As GH_ModelRenderMaterial = New Attributes() With {
    .Id = New Guid("{CF2BE1DE-B81C-4D69-9418-DDE91D266086}"),
    .RenderMaterial = RenderMaterial.FromMaterial(Material.DefaultMaterial, Nothing)
  }

  Protected Overrides ReadOnly Property DefaultAttributes As GH_ModelData.Attributes
    Get
      Return _DefaultAttribs
    End Get
  End Property

#End Region

  Public Sub New()
    MyBase.New(_DefaultAttribs)
  End Sub
  Public Sub New(attributes As Attributes)
    MyBase.New(attributes)
  End Sub
  Public Sub New(material As Material)
    MyBase.New(Attributes.From(material, Nothing))
  End Sub
  Public Sub New(renderMaterial As RenderMaterial)
    MyBase.new(Attributes.From(renderMaterial, Nothing))
  End Sub
  ''' <summary>
  ''' Builds a reference to content identified by guid in doc rather than a standalone value,
  ''' starting from the shared default attributes.
  ''' </summary>
  Public Sub New(doc As RhinoDoc, guid As Guid)
    MyBase.New(_DefaultAttribs, New ModelContentId(doc, guid))
  End Sub

#End Region

#Region " casting "


  ''' <summary>
  ''' A negative index gives Unset, which is Default. A missing document or an index past the table
  ''' end gives Nothing. Any other index takes the table entry through the Material widening
  ''' operator, so it can also yield Nothing or throw.
  ''' </summary>
  Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As GH_ModelRenderMaterial
    If index < 0 Then Return Unset
    If Not document Is Nothing AndAlso index < document.Materials.Count Then
      Return document.Materials.Item(index)
    End If
    Return Nothing
  End Function

  Public Shared Widening Operator CType(attributes As Attributes) As GH_ModelRenderMaterial
    Return If(attributes Is Nothing, Nothing, New GH_ModelRenderMaterial(attributes))
  End Operator
  ''' <summary>
  ''' Goes through the Attributes string operator, so Nothing stays Nothing and any other string
  ''' becomes a value whose only data is its Path.
  ''' </summary>
  Public Shared Widening Operator CType(name As String) As GH_ModelRenderMaterial
    Return CType(CType(name, Attributes), GH_ModelRenderMaterial)
  End Operator
  Public Shared Widening Operator CType(rgba As ColorRGBA) As GH_ModelRenderMaterial
    Return CType(Attributes.From(rgba), GH_ModelRenderMaterial)
  End Operator
  ''' <summary>
  ''' Check order matters: deleted or reference materials give Nothing, and the default material
  ''' maps to the shared Default before any document lookup. A material with no document is wrapped
  ''' as a value. A documented one must already be registered in ModelManifest, or the cast throws
  ''' InvalidCastException naming its id.
  ''' </summary>
  Public Shared Widening Operator CType(material As Material) As GH_ModelRenderMaterial
    If material Is Nothing Then Return Nothing
    If material.IsDeleted Then Return Nothing
    If material.IsReference Then Return Nothing
    If material.IsDefaultMaterial Then Return [Default]

    Dim doc = material.Document
    If doc Is Nothing Then Return CType(Attributes.From(material), GH_ModelRenderMaterial)
    Dim reference As GH_ModelRenderMaterial = Nothing
    If ModelManifest.TryGetReference(doc, material.Id, reference) Then Return reference
    Throw New InvalidCastException(String.Format("{0} not found", material.Id))
  End Operator
  ''' <summary>
  ''' Same rules as the Material operator, without the default-material check: loose render
  ''' materials become values, and documented ones must be found in ModelManifest.
  ''' </summary>
  Public Shared Widening Operator CType(renderMaterial As RenderMaterial) As GH_ModelRenderMaterial
    If renderMaterial Is Nothing Then Return Nothing
    If renderMaterial.IsReference Then Return Nothing

    Dim doc = renderMaterial.DocumentOwner
    If doc Is Nothing Then Return CType(Attributes.From(renderMaterial), GH_ModelRenderMaterial)
    Dim reference As GH_ModelRenderMaterial = Nothing
    If ModelManifest.TryGetReference(doc, renderMaterial.Id, reference) Then Return reference
    Throw New InvalidCastException(String.Format("{0} not found", renderMaterial.Id))
  End Operator

  ''' <summary>
  ''' Falls back to Unset, whose render material is built from Material.DefaultMaterial, so a value
  ''' without its own material still yields one.
  ''' </summary>
  Friend Function AsRenderMaterial() As RenderMaterial
    Return If(Attribs.RenderMaterial, Unset.AsRenderMaterial)
  End Function
  ''' <summary>
  ''' With no target, copies the source or, failing that, creates a new basic material. With a
  ''' target, MatchData overwrites its data from the source. Notes and tags are applied only when
  ''' set, so an existing target keeps its own otherwise; the name is always taken from Path.
  ''' </summary>
  Friend Shadows Function ToRenderMaterial(Optional target As RenderMaterial = Nothing) As RenderMaterial
    Dim source = AsRenderMaterial()
    If target Is Nothing Then
      target = DirectCast(source?.MakeCopy(), RenderMaterial)
      If target Is Nothing Then target = DirectCast(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType), RenderMaterial)
    ElseIf source IsNot Nothing Then
      target.MatchData(source)
    End If
    target.Name = CStr(Path)
    If Notes IsNot Nothing Then target.Notes = Notes
    If Not Tags.IsDefault Then target.Tags = CStr(Tags)
    Return target
  End Function
  Friend Function ToDisplayMaterial() As DisplayMaterial
    Dim source = AsRenderMaterial()
    If source IsNot Nothing Then
      ' Texture generation is skipped, so the display material is built from the material's own
      ' data without producing texture images.
      Return New DisplayMaterial(source.ToMaterial(RenderTexture.TextureGeneration.Skip))
    End If
    Return Nothing
  End Function

#End Region

#Region " explicit casting "

  ''' <summary>
  ''' Attribute-based casting is tried first, then GH_Colour, then GH_Material. The Attributes
  ''' returned for a best-guess material becomes a new value through the widening operator from
  ''' Attributes.
  ''' </summary>
  Public Shared Shadows Function PreferredCast(source As Object) As GH_ModelRenderMaterial
    ' value objects are immutable and will not track changes or be reference
    Dim typeCast = GH_ModelContent.PreferredCast(Of Attributes, GH_ModelRenderMaterial)(source)
    If typeCast IsNot Nothing Then Return typeCast
    If GetType(GH_Colour).IsAssignableFrom(source.GetType) Then
      Return CType(Attributes.From(CType(CType(source, GH_Colour).Value, ColorRGBA)), GH_ModelRenderMaterial)
    End If
    If GetType(GH_Material).IsAssignableFrom(source.GetType) Then
      Dim bestGuess = CType(source, GH_Material).MaterialBestGuess
      If bestGuess Is Nothing Then Return Nothing
      Return New Attributes(bestGuess)
    End If
    Return Nothing
  End Function

#End Region

#Region " IGH_Goo and IGH_PreferredCastSource "

  ''' <summary>
  ''' The default id wins over everything. A value with a default Path reads as "Display Material".
  ''' Otherwise the render content's type name is inserted, giving "Model {type} Material", or the
  ''' base name when that type name is empty.
  ''' </summary>
  Public Overrides ReadOnly Property TypeName As String
    Get

      If Id = [Default].Id Then
        Return "Model Default Material"

      ElseIf Path.IsDefault Then
        Return "Display Material"

      Else
        Dim rt = Attribs.RenderContent?.TypeName
        If String.IsNullOrEmpty(rt) Then Return MyBase.TypeName
        Return String.Format("Model {0} Material", rt)

      End If

    End Get
  End Property

  ''' <summary>
  ''' An explicit name is kept. The default material gets an empty name. Otherwise the name is the
  ''' formatted display colour, and it is empty when there is no render content.
  ''' </summary>
  Public Overrides ReadOnly Property Name As ModelContentName
    Get
      Dim mcn = MyBase.Name
      If Not mcn.IsDefault Then Return mcn

      If Id = [Default].Id Then
        Return ModelContentName.Empty
      End If

      Dim rgba = DisplayColor

      If rgba IsNot Nothing Then
        Return CType(GH_Format.FormatColour(CType(rgba.Value, System.Drawing.Color)), ModelContentName)
      End If

      Return ModelContentName.Empty

    End Get
  End Property

  ''' <summary>
  ''' A missing field leaves its variable as initialised: transparency stays 0, giving alpha 1, and
  ''' diffuse stays a default Color4f. For example, a transparency field of 0.25 gives alpha 0.75.
  ''' </summary>
  Friend ReadOnly Property DisplayColor As ColorRGBA?
    Get
      If Attribs.RenderContent IsNot Nothing Then
        Dim diffuse As Color4f, transparency As Double = 0
        Attribs.RenderContent.Fields.TryGetValue("diffuse", diffuse)
        Attribs.RenderContent.Fields.TryGetValue("transparency", transparency)
        Return New ColorRGBA(diffuse.R, diffuse.G, diffuse.B, 1 - transparency)
      End If
      Return Nothing
    End Get
  End Property

#End Region

#Region " io "
  ''' <summary>
  ''' Invalid content is baked only after the user agrees. The pushed content id comes back as a
  ''' string and is parsed as a guid, and success is judged only by whether obj_guid ends up
  ''' non-empty.
  ''' </summary>
  Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    If Not IsValid AndAlso
    Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
    Dim tracker = PushContentContext.Bake.Content(doc, att)
    Dim rdContent As String = Nothing
    If Me.PushContent(tracker, rdContent) Then
      obj_guid = Guid.Parse(rdContent)
    End If
    Return obj_guid <> Guid.Empty

  End Function

#End Region

#Region " io "

  ''' <summary>
  ''' Fills a legacy Material in one of three ways. With no render material, it copies the default
  ''' material. If the context yields an id for this content, it links to that render material in
  ''' the target. Otherwise it simulates its own render material without a link. Every path except
  ''' an unparsable id returns True.
  ''' </summary>
  Friend Function PushReference(context As PushContentContext, material As Material) As Boolean
    If Attribs.RenderMaterial Is Nothing Then
      material.CopyFrom(Material.DefaultMaterial)
      If Not Path.IsDefault Then
        material.Name = CStr(Path)
      End If
      Return True

    End If
    Dim renderMaterialId As String = String.Empty
    If context.Reference(Me, renderMaterialId) Then
      Dim reference As Guid
      If Not Guid.TryParse(renderMaterialId, reference) Then
        Return False ' invalid guid in the backing field, cannot reference
      End If

      ' The render material found by id is simulated into the legacy material with texture
      ' generation disallowed, and then linked through RenderMaterialInstanceId.
      Dim referenced = context.Target.RenderMaterials.Find(reference)
      referenced.SimulateMaterial(material, RenderTexture.TextureGeneration.Disallow)
      material.RenderMaterialInstanceId = reference
      If String.IsNullOrEmpty(CStr(Path)) Then
        material.Name = "Material"
      Else
        material.Name = CStr(Path)
      End If
      Return True

    End If

    Attribs.RenderMaterial.SimulateMaterial(material, RenderTexture.TextureGeneration.Disallow)
    ' An empty instance id leaves the legacy material unlinked from any document render material.
    material.RenderMaterialInstanceId = Guid.Empty
    If String.IsNullOrEmpty(CStr(Path)) Then
      Dim diffuse = material.DiffuseColor
      ' Unnamed materials are named from their colour. For example, diffuse 255,0,0 with
      ' Transparency 0.5 gives CInt(127.5), which rounds to even, producing "255,0,0 ❨128❩"; an
      ' opaque material drops the bracket.
      If material.Transparency <> 0 Then
        material.Name = String.Format("{0},{1},{2} ❨{3}❩",
                                         diffuse.R, diffuse.G, diffuse.B,
                                         CInt((1 - material.Transparency) * 255))
      Else
        material.Name = String.Format("{0},{1},{2}",
                                         diffuse.R, diffuse.G, diffuse.B)
      End If
    Else
      material.Name = CStr(Path)
    End If
    Return True

  End Function

#End Region

#Region " Attributes "

  Public Class Attributes
    Inherits GH_ModelRenderContent.Attributes

    Public Sub New()
    End Sub
    Friend Sub New(renderMaterial As RenderMaterial)
      MyBase.New(renderMaterial)
    End Sub

#Region " plain old data "

    ''' <summary>
    ''' Views the base RenderContent as a RenderMaterial; the DirectCast throws if the stored
    ''' content is another kind.
    ''' </summary>
    Public Shadows Property RenderMaterial As RenderMaterial
      Get
        Return DirectCast(RenderContent, RenderMaterial)
      End Get
      Set(value As RenderMaterial)
        RenderContent = value
      End Set
    End Property

#End Region

    Public Overrides Function Equals(other As Object) As Boolean
      ' TryCast turns any other type into Nothing before the typed overload, which defers to the
      ' base comparison.
      Return Equals(TryCast(other, Attributes))
    End Function
    Public Overloads Function Equals(other As Attributes) As Boolean
      Return MyBase.Equals(other)
    End Function

    Public Overrides Function ToModelData() As GH_ModelData
      ' Wraps a clone, so the new value and this Attributes instance are separate objects.
      Return New GH_ModelRenderMaterial(DirectCast(Me.Clone(), Attributes))
    End Function
    Public Overrides Function ToString() As String
      ' The shared default material always prints as "Default", whatever its path.
      If Id = GH_ModelRenderMaterial.Default.Id Then Return "Default"
      Return MyBase.ToString
    End Function

    Public Shared Widening Operator CType(name As String) As Attributes
      If name Is Nothing Then Return Nothing
      Return New Attributes() With {
        .Path = name
      }
    End Operator

    Private Shared Function ToColor4f(rgba As ColorRGBA) As Color4f
      Return New Color4f(CSng(rgba.R), CSng(rgba.G), CSng(rgba.B), CSng(rgba.A))
    End Function
    ''' <summary>
    ''' Builds a basic material from a colour. Emission keeps the hue, halves the saturation and
    ''' quarters the lightness, so pure red (L 0.5) gets emission lightness 0.125. Transparency is 1
    ''' minus alpha. The ior stays 1.0 below transparency 0.5; for example, alpha 0.3 gives
    ''' transparency 0.7 and ior 1.22.
    ''' </summary>
    Friend Shared Function From(color As ColorRGBA) As Attributes
      Dim diffuse As Color4f = ToColor4f(color)
      Dim hsl = ColorHSL.CreateFromRGBA(color)
      Dim emission As Color4f = ToColor4f(ColorRGBA.CreateFromHSL(New ColorHSL(hsl.H, hsl.S * 0.5, hsl.L * 0.25)))
      Dim transparency As Double = 1 - diffuse.A

      Dim basicMaterial = DirectCast(RenderContentType.NewContentFromTypeId(ContentUuids.BasicMaterialType), RenderMaterial)

      basicMaterial.Fields.Set("diffuse", diffuse)
      basicMaterial.Fields.Set("shine", 0.0)
      basicMaterial.Fields.Set("specular", Color4f.White)
      basicMaterial.Fields.Set("transparency", transparency)
      basicMaterial.Fields.Set("transparency-color", diffuse)
      basicMaterial.Fields.Set("emission", emission)
      basicMaterial.Fields.Set("reflectivity", 0.5)
      basicMaterial.Fields.Set("reflectivity-color", diffuse)
      basicMaterial.Fields.Set("ior", If(transparency < 0.5, 1.0, transparency + 0.52))
      basicMaterial.Fields.Set("polish-amount", 1.0)
      basicMaterial.Fields.Set("clarity-amount", 1.0)
      basicMaterial.Fields.Set("fresnel-enabled", True)
      ' This marker field makes SubPushContent refuse to push the material, so colour-derived
      ' materials stay display-only.
      basicMaterial.Fields.Add("gh-display-material", True)

      Return New Attributes(basicMaterial)
    End Function

    ''' <summary>
    ''' The material's own document takes priority over the argument, and a non-system material with
    ''' neither throws. An unlinked material wraps its RenderMaterial and is marked display-only. A
    ''' linked one reuses the attributes of the cast render-material value. In both cases Path is
    ''' overwritten with the material's name.
    ''' </summary>
    Friend Shared Function From(material As Material, Optional document As RhinoDoc = Nothing) As Attributes
      If material Is Nothing Then Return Nothing

      document = If(material.Document, document)
      If Not material.IsSystemComponent AndAlso document Is Nothing Then Throw New InvalidCastException("Input material has no Document")

      Dim result As Attributes
      If material.RenderMaterialInstanceId = Guid.Empty Then
        ' not backed by a RenderMaterial
        result = [From](material.RenderMaterial, document)
        result.RenderMaterial.Fields.Add("gh-display-material", True)
      Else
        result = DirectCast(CType(material.RenderMaterial, GH_ModelRenderMaterial).Attribs.Clone(), Attributes)
      End If

      result.Path = material.Name

      Return result
    End Function
    ''' <summary>
    ''' Returns Nothing for Nothing; otherwise copies name, notes and tags and keeps the same
    ''' RenderMaterial instance as content.
    ''' </summary>
    Friend Shared Function From(renderMaterial As RenderMaterial, Optional document As RhinoDoc = Nothing) As Attributes
      If renderMaterial Is Nothing Then Return Nothing

      Return New Attributes() With {
        .Path = renderMaterial.Name,
        .Notes = renderMaterial.Notes,
        .Tags = renderMaterial.Tags,
        .RenderMaterial = renderMaterial
      }
    End Function

  End Class

#End Region

#Region " Enabler "

  Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
    Get
      Return SharedContentEnabler
    End Get
  End Property
  Friend NotInheritable Class ModelContentEnabler
    Inherits GH_ModelRenderContent.ModelContentEnabler(Of GH_ModelRenderMaterial)

    ''' <summary>
    ''' Returns True with externalId set to the target render material's id, or False when nothing
    ''' could be found or added.
    ''' </summary>
    Protected Overrides Function SubPushContent(modelContent As GH_ModelRenderMaterial, context As PushContentContext, ByRef externalId As String) As Boolean
      ' The default material is reported by its own id and never written to the document.
      If modelContent.Id = GH_ModelRenderMaterial.Default.Id Then
        ' default render material is never pushed
        externalId = modelContent.Id.ToString()
        Return True

      End If

      Dim isDisplayMaterial As Boolean = False
      ' TryGetValue succeeds whenever the field exists, whatever its stored value, so any marked
      ' material is refused.
      If modelContent.Attribs.RenderMaterial?.Fields.TryGetValue("gh-display-material", isDisplayMaterial) Then
        ' materials locked to Display are not pushed
        externalId = Guid.Empty.ToString()
        Return False
      End If

      Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
      Dim name As ModelContentName = modelContent.Path

      Dim target As RenderMaterial = Nothing
      ' With Find and Modify and a known id, the lookup is by id, and an empty id fails. Otherwise
      ' the lookup is by name, and a blank name fails.
      If context.Permisions.HasFlag(PushContentPermissions.Find) Then
        ' look for preexisting items, and fail instead of overwrite
        If modify AndAlso modelContent.Id.HasValue Then
          If modelContent.Id.Value = Guid.Empty Then Return False
          target = context.Target.RenderMaterials.Find(modelContent.Id.Value)
        Else
          If String.IsNullOrWhiteSpace(CStr(name)) Then Return False
          target = (From gen In context.Target.RenderMaterials Where gen.Name = name).FirstOrDefault
        End If
      Else
        ' find unique name for the new material but reject overwrites
        name = If(Not name.IsDefaultOrEmpty, name, "Material")
        Dim g = 0
        Dim test As String

        Do

          g += 1
          test = String.Format("{0} ({1})", name, g)

        Loop While (From gen In context.Target.RenderMaterials Where gen.Name = test).Any

        name = test
      End If

      ' Add runs only when nothing was found. Modify is then cleared, so data written during Add
      ' is not applied a second time below.
      If target Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
        target = modelContent.ToRenderMaterial(target)
        If modelContent.Id.HasValue Then target.Id = modelContent.Id.Value
        target.Name = CStr(name)
        MyBase.TrackContent(target, context.TrackingId)
        If Not context.Target.RenderMaterials.Add(target) Then Return False
        modify = False
      End If

      If target IsNot Nothing Then

        ' BeginChange and EndChange bracket the overwrite of an existing material's data and name
        ' as a single program change.
        If modify Then
          target.BeginChange(RenderContent.ChangeContexts.Program)
          target = modelContent.ToRenderMaterial(target)
          target.Name = CStr(name)
          target.EndChange()
        End If
      End If

      If target Is Nothing Then Return False
      externalId = target.Id.ToString
      Return True
    End Function

  End Class

#End Region

#Region " statics "



  ''' <summary>
  ''' Shared initialisers run in textual order, so Default is built before Unset copies it, and both
  ''' then refer to the same instance.
  ''' </summary>
  Public Shared ReadOnly Property Unset As GH_ModelRenderMaterial = [Default]

  ''' <summary>
  ''' A single enabler instance serves every value of this type through ContentEnabler.
  ''' </summary>
  Private Shared ReadOnly SharedContentEnabler As New ModelContentEnabler()
#End Region

End Class
End Namespace
