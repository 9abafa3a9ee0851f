' Wraps a Rhino RenderTexture as Grasshopper data and moves it between Grasshopper and a Rhino
' document. Each ModelRenderTexture holds a nested Attributes object that carries a path (used as
' the texture name), notes, tags and the RenderTexture itself. Conversion operators and Cast build
' these attributes from strings, colours or render textures, and document-owned textures are
' resolved through ModelManifest. Baking calls ModelContentExtension.PushContent, which reaches
' the nested ModelContentEnabler registered in SharedContentEnabler. Its SubPushContent finds,
' adds or updates a texture in the target document according to the Find, Add and Modify
' permissions of the context.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
Imports Rhino
Imports Rhino.Display
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render

#Region "render"

  ''' <summary>
  ''' <strong>(Grasshopper "Goo")</strong> Represents a model render texture.
  ''' </summary>
  <TypeName("Model Texture")>
  <TypeDescription("Rhino model texture")>
  Public NotInheritable Class ModelRenderTexture
    Inherits ModelRenderContent
    Implements IGH_BakeAwareData

#Region "Overridden ModelRenderContent properties"

    ''' <summary>
    ''' Returns a cloned Attributes object rather than the one this instance holds.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return DirectCast(Attribs.Clone(), Attributes)
    End Function

    ''' <summary>
    ''' Gives a typed view of the base attributes; the getter casts, so whatever is stored in
    ''' MyBase.Attribs must be this nested Attributes type.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property

    ''' <summary>
    ''' The same shared instance also seeds the parameterless and Guid constructors.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#End Region

#Region "ModelRenderTexture constructors"

    Public Sub New()
      MyBase.New(CType(_DefaultAttribs, ModelRenderContent.Attributes))
    End Sub

    Public Sub New(attributes As Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Name, notes and tags of the texture become the path, notes and tags of the attributes.
    ''' </summary>
    Public Sub New(renderTexture As RenderTexture)
      MyBase.New(Attributes.From(renderTexture))
    End Sub

    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

#Region "Defaults / special values"

    ''' <summary>
    ''' One Attributes object shared by every instance created through the parameterless or Guid
    ''' constructors.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes()

    ''' <summary>
    ''' Default instance
    ''' </summary>
    Friend Shared ReadOnly Property [Default] As ModelRenderTexture = New Attributes With {.RuntimeId = Guid.Empty}

    ''' <summary>
    ''' UNSET instance
    ''' </summary>
    Friend Shared ReadOnly Property Unset As ModelRenderTexture = [Default]

    ''' <summary>
    ''' Registers the enabler for the RenderTexture type when the shared fields of this class
    ''' initialise; ContentEnabler hands out this same instance.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RenderTexture), New ModelContentEnabler)

#End Region

#Region "ModelRenderTexture conversion operators"

    ''' <summary>
    ''' A null attributes value converts to Nothing, not to an empty texture.
    ''' </summary>
    Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderTexture
      Return If(attributes Is Nothing, Nothing, New ModelRenderTexture(attributes))
    End Operator

    ''' <summary>
    ''' Goes through the Attributes string operator, so only Path is set, and a null string gives
    ''' Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(path As String) As ModelRenderTexture
      Return CType(path, Attributes)
    End Operator

    ''' <summary>
    ''' Produces a single-colour texture built by Attributes.From.
    ''' </summary>
    Public Shared Widening Operator CType(rgba As ColorRGBA) As ModelRenderTexture
      Return CType(Attributes.From(rgba), ModelRenderTexture)
    End Operator

    ''' <summary>
    ''' Reference textures and textures with no owning document are wrapped directly. A texture
    ''' owned by a document must be found in ModelManifest by its Id, and a missing one raises
    ''' InvalidCastException instead of returning Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(renderTexture As RenderTexture) As ModelRenderTexture
      If renderTexture Is Nothing Then Return Nothing
      If renderTexture.IsReference Then Return CType(Attributes.From(renderTexture), ModelRenderTexture)

      Dim DocumentOwner As RhinoDoc = renderTexture.DocumentOwner
      If DocumentOwner Is Nothing Then Return CType(Attributes.From(renderTexture), ModelRenderTexture)

      Dim Texture As ModelRenderTexture = Nothing
      If Not ModelManifest.TryGetReference(DocumentOwner, renderTexture.Id, Texture) Then Throw New InvalidCastException($"{renderTexture.Id} not found")
      Return Texture
    End Operator

    ''' <summary>
    ''' Falls back to the texture held by the Unset instance when this one holds none; that fallback
    ''' may itself be Nothing.
    ''' </summary>
    Friend Function AsRenderTexture() As RenderTexture
      Return If(Attribs.RenderTexture, Unset.Attribs.RenderTexture)
    End Function

    ''' <summary>
    ''' With no target, copies the held texture, or creates a new bitmap texture when there is
    ''' nothing to copy. With a target, replaces its content in place. In both cases the name is
    ''' then taken from Path, while notes and tags are overwritten only when set.
    ''' </summary>
    Friend Function ToRenderTexture(Optional target As RenderTexture = Nothing) As RenderTexture
      Dim FromTexture As RenderTexture = AsRenderTexture()
      If target Is Nothing Then
        target = CType(FromTexture?.MakeCopy, RenderTexture)
        If target Is Nothing Then target = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BitmapTextureType), RenderTexture)
      ElseIf FromTexture IsNot Nothing Then
        target.Replace(FromTexture)
      End If
      target.Name = Path
      If Notes IsNot Nothing Then target.Notes = Notes
      If Not Tags.IsDefault Then target.Tags = Tags
      Return target
    End Function

    ''' <summary>
    ''' The generic content cast is tried first; a GH_Colour is then turned into a single-colour
    ''' texture, and anything else gives Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(source As Object) As ModelRenderTexture
      Dim Content As ModelRenderTexture = ModelContent.Cast(Of Attributes, ModelRenderTexture)(source)
      If Content IsNot Nothing Then Return Content
      Return If(source IsNot Nothing AndAlso GetType(GH_Colour).IsAssignableFrom(source.GetType), CType(Attributes.From(CType(CType(source, GH_Colour).Value, ColorRGBA)), ModelRenderTexture), Nothing)
    End Function

#End Region

#Region "ModelRenderTexture interface implementation"

    ''' <summary>
    ''' A content type name such as "Bitmap" yields "Render Bitmap"; an empty or missing type name
    ''' falls back to the base name.
    ''' </summary>
    Public Overrides ReadOnly Property TypeName As String
      Get
        Dim TextureType As String = Attribs.RenderContent?.TypeName
        Return If(String.IsNullOrEmpty(TextureType), MyBase.TypeName, $"Render {TextureType}")
      End Get
    End Property

    ''' <summary>
    ''' An invalid texture is baked only if the user agrees. Success is judged by obj_guid being
    ''' non-empty after PushContent, so a push that reports an empty id counts as failure.
    ''' </summary>
    Private Function BakeGeometry(doc As RhinoDoc, att As Rhino.DocObjects.ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

      Dim context As PushContentContext = PushContentContext.Bake.Content(doc, att)
      Dim externalId As String = Nothing
      If ModelContentExtension.PushContent(Me, context, externalId) Then obj_guid = Guid.Parse(externalId)
      Return obj_guid <> Guid.Empty
    End Function

    ''' <summary>
    ''' Content with no runtime id contributes no reference.
    ''' </summary>
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

    ''' <summary>
    ''' Resolves a pushed reference to the matching texture in the target document. A null value, a
    ''' refused reference or an id that is not a GUID all give Nothing.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext, value As ModelRenderTexture) As ModelRenderTexture
      Dim externalId As String = Nothing
      Dim externalGuid As Guid
      If value IsNot Nothing AndAlso context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, externalGuid) Then
        Return CType(context.Target.RenderTextures.Find(externalGuid), ModelRenderTexture)
      End If
      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

#End Region

    Public Class Attributes
      Inherits ModelRenderContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "Attributes constructors"

      Public Sub New()
        'just to document in api docs
      End Sub

      Friend Sub New(renderTexture As RenderTexture)
        MyBase.New(renderTexture)
      End Sub

#End Region

#Region "Attributes properties"

      ''' <summary>
      ''' Typed view over RenderContent; the setter stores into the same base property that the
      ''' getter casts.
      ''' </summary>
      Public Shadows Property RenderTexture As RenderTexture
        Get
          Return CType(RenderContent, RenderTexture)
        End Get
        Set
          RenderContent = Value
        End Set
      End Property

#End Region

#Region "Attributes interface implementation"

      ''' <inheritdoc cref="IEquatable(Of Attributes).Equals"/>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        ' Plain equality is equivalence under the default comparison.
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <inheritdoc cref="ModelMaterial.Attributes.Equals(Object, IEqualityComparer)"/>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' An object that is not an Attributes becomes Nothing through TryCast before the
        ' comparison.
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <inheritdoc cref="ModelData.Attributes.Equivalents(Attributes, IEquivalenceComparer)"/>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return MyBase.Equivalents(other, comparer)
      End Function
      ''' <summary>
      ''' Wraps a clone, so the new data does not hold this attributes object.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelRenderTexture(CType(Clone(), Attributes))
      End Function

      Public Overrides Function ToString() As String
        ' Attributes carrying the Unset id print as "<None>".
        If Id = ModelRenderTexture.Unset.Id Then Return "<None>"
        Return MyBase.ToString()
      End Function

#End Region

#Region "Attributes conversion operators"

      Public Overloads Shared Widening Operator CType(path As String) As Attributes
        Return If(path Is Nothing, Nothing, New Attributes With {.Path = path})
      End Operator

      ''' <summary>
      ''' Channels are copied one-to-one into Single values without any scaling.
      ''' </summary>
      Private Shared Function ToColor4f(rgba As ColorRGBA) As Color4f
        Return New Color4f(CType(rgba.R, Single), CType(rgba.G, Single), CType(rgba.B, Single), CType(rgba.A, Single))
      End Function

      ''' <summary>
      ''' Creates a single-colour texture named after the formatted colour, and stores the colour in
      ''' its "color-one" field.
      ''' </summary>
      Friend Shared Function From(color As ColorRGBA) As Attributes
        Dim RenderTexture As RenderTexture = CType(RenderContentType.NewContentFromTypeId(ContentUuids.SingleColorTextureType), RenderTexture)
        RenderTexture.Name = GH_Format.FormatColour((CType(color, Drawing.Color)))
        RenderTexture.Fields.Set("color-one", ToColor4f(color))
        Return New Attributes(RenderTexture)
      End Function

      Friend Shared Function From(renderTexture As RenderTexture, Optional document As RhinoDoc = Nothing) As Attributes
        Return If(renderTexture Is Nothing, Nothing, New Attributes With {
                                                                          .Path = renderTexture.Name,
                                                                          .Notes = renderTexture.Notes,
                                                                          .Tags = renderTexture.Tags,
                                                                          .RenderTexture = renderTexture
                                                                         })
      End Function

#End Region

    End Class

    ''' <summary>
    ''' Document-side handler for render textures, used by PushContent.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderTexture, RenderTexture)

#Region "ModelContentEnabler interface implementation"

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.RenderTextures
        End Get
      End Property

      ''' <summary>
      ''' Returns True with externalId set to the id of the texture that was found, added or
      ''' updated, and False when nothing usable results.
      ''' </summary>
      Protected Overrides Function SubPushContent(modelContent As ModelRenderTexture, context As PushContentContext, ByRef externalId As String) As Boolean
        ' The Default texture is reported by its own id without touching the document.
        If modelContent.Id = [Default].Id Then
          externalId = modelContent.Id.ToString
          Return True
        End If

        ' Modify permission means a found texture gets this content written into it.
        Dim ReplaceExisting As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        Dim bakeName As ModelContentName = context.Batch(modelContent.Path)
        Dim runtimeId As Guid? = modelContent.RuntimeId(context.Target)
        Dim currentContent As RenderTexture = Nothing
        ' With Find, a known runtime id is looked up when replacing, and an empty one aborts.
        ' Otherwise the texture is matched by name, and an empty name aborts.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If ReplaceExisting AndAlso runtimeId.HasValue Then
            If runtimeId.Value = Guid.Empty Then Return False
            currentContent = context.Target.RenderTextures.Find(runtimeId.Value)
          Else
            If bakeName.IsDefaultOrEmpty Then Return False
            currentContent = context.Target.RenderTextures.FirstOrDefault(Function(x) x.Name = bakeName)
          End If
        Else
          ' Without Find, a numbered name is always made, even when the bare name is free. For
          ' example, base "Texture" with "Texture (1)" already present gives "Texture (2)".
          ' Comparison uses ModelContentName.Comparer.
          bakeName = If(bakeName.IsDefaultOrEmpty, CType("Texture", ModelContentName), bakeName)
          Dim currentIndex As Integer = 0
          Dim runningNames = New HashSet(Of String)(context.Target.RenderTextures.Select(Function(x As RenderTexture) If(x.Name, String.Empty)), ModelContentName.Comparer)
          Dim uniqueName As String
          Do
            currentIndex += 1
            uniqueName = $"{ bakeName } ({ currentIndex })"
          Loop While runningNames.Contains(uniqueName)
          bakeName = uniqueName
        End If

        ' A new texture is built from this content, keeps the runtime id when there is one, is
        ' tracked and added. ReplaceExisting is cleared because the fresh texture already holds
        ' the content.
        If currentContent Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          currentContent = modelContent.ToRenderTexture(currentContent)
          If runtimeId.HasValue Then currentContent.Id = runtimeId.Value
          currentContent.Name = bakeName
          TrackContent(currentContent, context.TrackingId)
          If Not context.Target.RenderTextures.Add(currentContent) Then Return False
          ReplaceExisting = False
        End If

        If currentContent IsNot Nothing Then
          If ReplaceExisting Then
            ' Reference textures are never modified; in a primary context meeting one counts as
            ' failure.
            If currentContent.IsReference Then
              If context.Primary Then Return False 'ignore reference on primary
            Else
              ' Tracked textures get their content, notes and tags replaced, with notes and tags
              ' reset to empty values when unset. Untracked ones are rewritten through
              ' ToRenderTexture. Both are renamed inside one BeginChange/EndChange pair.
              Dim currentIsTracked As Boolean = IsContentTracked(currentContent, context.TrackingId)
              currentContent.BeginChange(RenderContent.ChangeContexts.Program)
              If currentIsTracked Then
                currentContent.Replace(modelContent.AsRenderTexture)
                currentContent.Notes = If(modelContent.Notes, String.Empty)
                currentContent.Tags = If(modelContent.Tags.IsDefault, ModelTags.Empty, modelContent.Tags)
              Else 'not tracking and target not reference 
                currentContent = modelContent.ToRenderTexture(currentContent)
              End If
              currentContent.Name = bakeName
              currentContent.EndChange()
            End If
          End If
        End If

        ' Without a texture, externalId is Nothing and the push reports failure.
        externalId = If(currentContent?.Id.ToString, Nothing)
        Return currentContent IsNot Nothing

      End Function

#End Region

    End Class

  End Class
#End Region

End Namespace
