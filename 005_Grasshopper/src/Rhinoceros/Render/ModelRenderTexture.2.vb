' Wraps a Rhino render texture as Grasshopper model data. The nested Attributes hold the native
' RenderTexture along with its path, notes and tags, and the casts from colours, strings, native
' textures and Grasshopper colours all build those attributes. The nested content enabler pushes
' an instance into a document. It either locates an existing texture by runtime id or by name, or
' adds a copy under a unique name, and then replaces located content whose attributes are not
' equivalent. Baking runs through that same push path with a bake context. Shared Default (a black
' single-colour texture) and Unset instances act as the fallback and the "no texture" marker.
Imports System.Runtime.InteropServices

Imports Rhino
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports Rhino.Render

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Rhinoceros.Render.ModelRenderContent

Namespace Grasshopper.Rhinoceros.Render

  '''<summary>
  '''<para>Represents a render texture content instance within a model.</para>
  '''<para>Basic value type convertions for <see cref="ModelRenderTexture"/> include:</para>
  '''<list type="bullet">
  '''<item><see cref="ModelRenderTexture"/> [ <see cref="Rhino.Display.ColorRGBA"/> ]</item>
  '''<item><see cref="ModelRenderTexture"/> [ <see cref="Rhino.Render.RenderTexture"/> ]</item>
  '''<item><see cref="ModelRenderTexture"/> [ <see cref="System.String"/> ] ➜ <see cref="ModelRenderTexture"/>.<see cref="ModelContent(Of TAttributes)"/>.Path</item>
  '''</list>
  '''</summary>
  <TypeName("Model Texture"), TypeDescription("Rhino model texture")>
  Public NotInheritable Class ModelRenderTexture
    Inherits ModelRenderContent
    Implements IGH_BakeAwareData

    ''' <summary>
    ''' Shared fields initialise in textual order, so these default attributes exist before the
    ''' parameterless constructor or DefaultAttributes can hand them out.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New Attributes
    Private Shared ReadOnly _Default As ModelRenderTexture = Attributes.From(ColorRGBA.Black)
    ''' <summary>
    ''' Marks "no texture". SubPushContent and Attributes.ToString compare Ids against this instance
    ''' to short-circuit.
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelRenderTexture = New Attributes With {.RuntimeId = Guid.Empty}
    ''' <summary>
    ''' Registered once for the RenderTexture type when the class initialises. ContentEnabler
    ''' returns this single shared instance.
    ''' </summary>
    Private Shared ReadOnly SharedContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RenderTexture), New ModelContentEnabler())

    Public Function ToAttributes() As Attributes
      ' Hands out a clone, so callers cannot alter the attributes this instance holds.
      Return DirectCast(Me.Attribs.Clone, Attributes)
    End Function
    ''' <summary>
    ''' Re-exposes the base attributes typed as the nested Attributes, so members here can reach
    ''' RenderTexture without casting.
    ''' </summary>
    Protected Shadows Property Attribs As Attributes
      Get
        Return DirectCast(MyBase.Attribs, Attributes)
      End Get
      Set
        MyBase.Attribs = Value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)
      MyBase.New(attributes)
    End Sub
    Public Sub New(renderTexture As RenderTexture)
      MyBase.New(Attributes.From(renderTexture))
    End Sub
    Public Sub New(ByVal id As Guid)
      MyBase.New(ModelRenderTexture._DefaultAttribs, id)
    End Sub

#Region "Protected"
    Friend Shared ReadOnly Property [Default] As ModelRenderTexture
      Get
        Return ModelRenderTexture._Default
      End Get
    End Property
    Friend Shared ReadOnly Property Unset As ModelRenderTexture
      Get
        Return ModelRenderTexture._Unset
      End Get
    End Property

#End Region

#Region "Casting"
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As ModelRenderTexture
      Return If(attributes Is Nothing, Nothing, New ModelRenderTexture(attributes))
    End Operator
    ''' <summary>
    ''' The string becomes path-only attributes, which then go through the Attributes widening cast.
    ''' A null path therefore yields Nothing.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal path As String) As ModelRenderTexture
      Return CType(CType(path, Attributes), ModelRenderTexture)
    End Operator
    Public Shared Widening Operator CType(ByVal rgba As ColorRGBA) As ModelRenderTexture
      Return Attributes.From(rgba)
    End Operator
    ''' <summary>
    ''' Reference content, and textures that belong to no document, are captured directly as
    ''' attributes. A document-owned texture is resolved through the model manifest so that the
    ''' existing model element is reused. If the manifest has no entry for it, the cast throws.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal renderTexture As RenderTexture) As ModelRenderTexture
      If renderTexture Is Nothing Then
        Return Nothing
      End If
      If renderTexture.IsReference Then
        Return Attributes.From(renderTexture)
      End If

      Dim document As RhinoDoc = renderTexture.DocumentOwner
      If document Is Nothing Then
        Return Attributes.From(renderTexture)
      End If

      Dim texture As ModelRenderTexture = Nothing
      If ModelManifest.TryGetReference(Of ModelRenderTexture)(document, renderTexture.Id, texture) Then
        Return texture
      End If

      Throw New InvalidCastException($"{renderTexture.Id} not found")

    End Operator
#End Region

#Region "Properties"
    Friend ReadOnly Property ProjectionMode As TextureProjectionMode?
      Get
        ' A missing field falls back to 0 before the cast, so this always returns a value even
        ' though the type is nullable.
        Return CType(If(GetFieldValue(Of Integer)("rdk-texture-projection-mode", Nothing), 0), TextureProjectionMode)
      End Get
    End Property
    Friend ReadOnly Property Repeat As Vector3d?
      Get
        Return GetFieldValue(Of Vector3d)("rdk-texture-repeat", Nothing)
      End Get
    End Property
    Friend ReadOnly Property Size As Vector3d?
      Get
        Return GetFieldValue(Of Vector3d)("rdk-texture-size", Nothing)
      End Get
    End Property
#End Region

#Region "Native"
    Friend Function AsRenderTexture() As RenderTexture
      ' Falls back to the native content of the shared black Default texture when this instance
      ' holds none. Default always carries a texture, so this recursion stops after one step.
      Return If(Attribs.RenderTexture, ModelRenderTexture.Default.AsRenderTexture())
    End Function
    ''' <summary>
    ''' With no target, returns a copy of the source, or a new bitmap texture if no copy is
    ''' produced. With a target, overwrites it in place through Replace. Either way, the name is
    ''' then taken from Path.
    ''' </summary>
    Friend Function ToRenderTexture(Optional target As RenderTexture = Nothing) As RenderTexture
      Dim source As RenderTexture = Me.AsRenderTexture()

      If target Is Nothing Then
        target = DirectCast(source?.MakeCopy, RenderTexture)
        If target Is Nothing Then
          target = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BitmapTextureType), RenderTexture)
        End If

      ElseIf source IsNot Nothing Then
        target.Replace(source)
      End If

      target.Name = CStr(Me.Path)
      ' Notes and tags are written only when set, so a supplied target keeps its own values
      ' otherwise.
      If Me.Notes IsNot Nothing Then target.Notes = Me.Notes
      If Not Me.Tags.IsDefault() Then target.Tags = CStr(Me.Tags)

      Return target
    End Function
#End Region

    ''' <summary>
    ''' True only for the world-coordinate planar and world-coordinate box projection modes.
    ''' </summary>
    Private Shared Function IsWCSProjection(projectionMode As TextureProjectionMode) As Boolean
      Select Case projectionMode
        Case TextureProjectionMode.Wcs,
          TextureProjectionMode.WcsBox
          Return True

        Case Else
          Return False

      End Select
    End Function

#Region "ICast"
    ''' <summary>
    ''' Tries the generic model-content cast first. If that fails, a GH_Colour becomes a
    ''' single-colour texture, and anything else yields Nothing.
    ''' </summary>
    Public Shared Shadows Function Cast(ByVal source As Object) As ModelRenderTexture
      Dim model_texture As ModelRenderTexture = ModelContent.Cast(Of Attributes, ModelRenderTexture)(source)
      If model_texture IsNot Nothing Then Return model_texture

      If source IsNot Nothing AndAlso GetType(GH_Colour).IsAssignableFrom(source.GetType) Then
        Return Attributes.From(CType(CType(source, GH_Colour).Value, ColorRGBA))
      End If

      Return Nothing
    End Function

#End Region

#Region "IValue"
    Public Overrides ReadOnly Property TypeName As String
      Get
        ' For example, a native type name of "Bitmap Texture" gives "Render Bitmap Texture". A
        ' missing or empty name falls back to the base type name.
        Dim model As String = Me.Attribs.RenderContent?.TypeName
        If String.IsNullOrEmpty(model) Then
          Return MyBase.TypeName
        Else
          Return $"Render {model}"
        End If
      End Get
    End Property

#End Region

#Region "IGH_BakeAwareData"
    Private Function IGH_BakeAwareData_BakeGeometry(ByVal [doc] As RhinoDoc, ByVal att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid data is baked only if the user agrees for this type name.
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then
        Return False
      End If
      Dim context As PushContentContext = PushContentContext.Bake.Content([doc], Nothing)
      Dim externalId As String = Nothing
      If Not Me.PushContent(context, externalId) Then
        Return False
      End If
      ' The external id arrives in braces, such as "{guid}", which Guid.TryParse accepts. Tracking
      ' the baked content makes later pushes compare it with the strict equivalence.
      If Guid.TryParse(externalId, obj_guid) Then
        ContentEnabler.TrackContent(Rhino.Render.RenderContent.FromId([doc], obj_guid), Nothing)
      End If
      ' Success requires a non-empty id, so a failed parse also reports False.
      Return (Not obj_guid = System.Guid.Empty)
    End Function

#End Region

#Region "ModelElement"
    Friend Overloads Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Only a runtime id contributes a reference; instances that have only a path add nothing.
      If Attribs.RuntimeId.HasValue Then
        references.Add(Attribs.RuntimeId.Value)
      End If
    End Sub
    ''' <summary>
    ''' Asks the context to reference the value, then resolves the returned id in the target
    ''' document. The result goes through the RenderTexture widening cast, which looks it up in the
    ''' model manifest. On failure, records an error and returns Nothing.
    ''' </summary>
    Friend Overloads Shared Function PushReference(context As PushContentContext, value As ModelRenderTexture) As ModelRenderTexture
      If value Is Nothing Then Return Nothing
      Dim id As Guid
      Dim externalId As String = Nothing
      If context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, id) Then
        Return CType(context.Target.RenderTextures.Find(id), ModelRenderTexture)
      End If

      context.Error($"Failed to reference {value}")
      Return Nothing
    End Function
#End Region

#Region "ModelContent"
    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return ModelRenderTexture.SharedContentEnabler
      End Get
    End Property
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderTexture, RenderTexture)
      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.RenderTextures
        End Get
      End Property

      Protected Overrides Function SubPushContent(ByVal modelContent As ModelRenderTexture, ByVal context As PushContentContext, ByRef externalId As String) As Boolean
        Dim contentIsModifiable As Boolean

        ' The Unset marker succeeds at once and reports its own id, without touching the document.
        If modelContent.Id = ModelRenderTexture.Unset.Id Then
          externalId = $"{{{modelContent.Id}}}"
          Return True

        Else
          contentIsModifiable = context.Permisions.HasFlag(PushContentPermissions.Modify)
        End If

        ' An exact runtime id is required only when locating is permitted and no batch of render
        ' textures is in progress.
        Dim contentMustExist As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso
                                          context.Batch(ContentType).IsDefault

        Dim path As ModelContentName = context.Path(modelContent)
        Dim contentId As Guid? = If(contentMustExist,
                                    modelContent.RuntimeId(context.Target),
                                    Nothing)

        Dim textureContent As RenderTexture = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If contentId.HasValue Then
            ' An empty runtime id cannot be located, so the push fails instead of searching by
            ' name.
            If contentId.Value = Guid.Empty Then Return False
            textureContent = context.Target.RenderTextures.Find(contentId.Value)
          End If

          ' Name lookup is the fallback when no id was used or the id was not found. Without a
          ' path, there is nothing to match.
          If textureContent Is Nothing Then
            If path.IsDefaultOrEmpty Then Return False
            textureContent = context.Target.RenderTextures.FirstOrDefault(Function(x) x.Name = path)
          End If

        Else
          ' Without Find, a fresh numbered name is always generated, even when the bare path is
          ' free. For example, "Wood" with "Wood (1)" already present gives "Wood (2)", and an
          ' empty path starts from "Texture (1)".
          path = If(path.IsDefaultOrEmpty, "Texture", path)
          Dim i As Integer = 0
          Dim uniqueName As String
          ' Null names are stored as empty strings. Matching uses the model name comparer rather
          ' than ordinal comparison.
          Dim uniqueNames As New HashSet(Of String)(context.Target.RenderTextures.Select(Function(x) If(x.Name, String.Empty)), ModelContentName.Comparer)
          Do
            i = i + 1
            uniqueName = $"{path} ({i})"
          Loop While uniqueNames.Contains(uniqueName)
          path = uniqueName
        End If

        ' Adds a copy only when nothing was located and the context permits adding. A located
        ' runtime id is kept, so references stay valid.
        If textureContent Is Nothing AndAlso
          context.Permisions.HasFlag(PushContentPermissions.Add) Then
          textureContent = source_ToRenderTexture(modelContent)
          If contentId.HasValue Then
            textureContent.Id = contentId.Value
          End If
          textureContent.Name = CStr(path)
          ' Tracked before being added, so later pushes in the same tracking context treat this
          ' texture as their own.
          SubTrackContent(textureContent, context.TrackingId)
          If Not context.Target.RenderTextures.Add(textureContent) Then
            Return context.Error("Failed to add")
          End If
          ' Freshly added content already matches the model, so the modify step below is skipped.
          contentIsModifiable = False
        End If

        If textureContent IsNot Nothing AndAlso contentIsModifiable Then
          ' Reference content is never modified. It raises an error only for the primary push;
          ' otherwise it is left as is and still counts as success.
          If textureContent.IsReference Then
            If context.Primary Then
              Return context.Error("Reference content is read-only")
            End If

          Else
            ' Content this push tracks is compared with the default equivalence; other content
            ' only has to be alike. Replacement happens only when the comparison fails.
            Dim comparer As IEquivalenceComparer = If(IsContentTracked(textureContent, context.TrackingId),
                                                      EquivalenceComparisons.DefaultEquivalence,
                                                      EquivalenceComparisons.AlikeEquivalence)

            If Not comparer.Equivalents(modelContent.Attribs, CType(textureContent, ModelRenderTexture).Attribs) AndAlso
               Not ReplaceContent(textureContent, modelContent.Attribs.RenderTexture, modelContent, CStr(path)) Then
              Return context.Error("Failed to modify")
            End If
          End If
        End If

        ' When no texture was found or added, this gives "{}" and the push reports failure.
        externalId = $"{{{textureContent?.Id}}}"
        Return textureContent IsNot Nothing
      End Function

      Private Shared Function source_ToRenderTexture(modelContent As ModelRenderTexture) As RenderTexture
        Return modelContent.ToRenderTexture(Nothing)
      End Function

    End Class

#End Region

#Region "Serialization"

    ''' <summary>
    ''' Serializable state of a model texture: the native RenderTexture plus the path, notes and
    ''' tags inherited from the base attributes.
    ''' </summary>
    Public NotInheritable Class Attributes
      Inherits ModelRenderContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub
      Friend Sub New(renderTexture As RenderTexture)
        MyBase.New(renderTexture)
      End Sub

      Public Shadows Property RenderTexture As RenderTexture
        Get
          Return CType(MyBase.RenderContent, RenderTexture)
        End Get
        Set(value As RenderTexture)
          MyBase.RenderContent = value
        End Set
      End Property

      ''' <summary>
      ''' Equality is defined as equivalence under the default comparison.
      ''' </summary>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      ''' <summary>
      ''' Adapts a structural equality comparer to an equivalence comparer. A non-Attributes
      ''' argument is passed on as Nothing.
      ''' </summary>
      Protected Overrides Overloads Function Equals(ByVal other As Object, ByVal comparer As System.Collections.IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer)
      End Function
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Wraps a clone, so the new model data does not share this attributes object.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        Return New ModelRenderTexture(CType(Me.Clone(), Attributes))
      End Function
      Public Overrides Function ToString() As String
        ' The Unset marker prints as "<None>" instead of its path.
        If Me.Id = ModelRenderTexture.Unset.Id Then
          Return "<None>"
        End If
        Return MyBase.ToString
      End Function

      Public Shared Widening Operator CType(ByVal path As String) As Attributes
        Return If(path Is Nothing, Nothing, New Attributes With {.Path = path})
      End Operator
      ''' <summary>
      ''' Copies the channels one by one into the Color4f that the texture field expects.
      ''' </summary>
      Private Shared Function ToColor4f(ByVal rgba As ColorRGBA) As Color4f
        Return New Color4f(rgba.R, rgba.G, rgba.B, rgba.A)
      End Function
      Friend Shared Shadows Function [From](ByVal color As ColorRGBA) As Attributes
        ' Builds a native single-colour texture whose "color-one" field carries the colour.
        Dim renderTexture = CType(RenderContentType.NewContentFromTypeId(ContentUuids.SingleColorTextureType), RenderTexture)
        renderTexture.Fields.Set("color-one", ToColor4f(color))
        Return New Attributes(renderTexture)
      End Function
      ''' <summary>
      ''' A null texture gives Nothing. The path is written to its backing field, and trailing line
      ''' feeds are stripped from the notes, so "note\n\n" becomes "note".
      ''' </summary>
      Friend Shared Shadows Function [From](renderTexture As RenderTexture, Optional document As RhinoDoc = Nothing) As Attributes
        If renderTexture Is Nothing Then Return Nothing
        Return New Attributes With
        {
          ._Path = renderTexture.Name,
          .Notes = renderTexture.Notes?.TrimEnd(ControlChars.Lf),
          .Tags = renderTexture.Tags,
          .RenderTexture = renderTexture
        }
      End Function

    End Class

#End Region

  End Class

End Namespace
