' Wraps a Rhino render texture as Grasshopper model data, keeping a detached copy of the texture
' plus its path, notes and tags in a nested Attributes object. Conversions from colours, paths,
' Grasshopper colour goo and live Rhino textures all end in an Attributes instance, which is then
' wrapped. Pushing into a document (baking or referencing) goes through the nested content
' enabler: it finds, adds or replaces a texture in the target's texture table and reports its id
' as a braced Guid string. On the canvas, a preview bitmap sized to the texture's aspect ratio is
' cached on the attributes and rebuilt only when the target size changes.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.Render

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Rhinoceros
Imports Grasshopper.Rhinoceros.Render
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

#End Region

Namespace Grasshopper.Rhinoceros.Render

  <TypeName("Model Texture")>
  <TypeDescription("Rhino model texture")>
  Public NotInheritable Class ModelRenderTexture
    Inherits ModelRenderContent
    Implements IGH_BakeAwareData

#Region " Constants "

    ''' <summary>
    ''' Shared empty attributes used by the parameterless and id-only constructors and returned as
    ''' DefaultAttributes, so all such instances share one object.
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As Attributes = New Attributes

    ''' <summary>
    ''' Built through the Attributes widening operator from a black single-colour texture;
    ''' AsRenderTexture falls back to this texture when an instance holds none.
    ''' </summary>
    Private Shared ReadOnly _Default As ModelRenderTexture = Attributes.From(ColorRGBA.Black)
    ''' <summary>
    ''' Marker instance whose RuntimeId is Guid.Empty; SubPushContent and Attributes.ToString
    ''' compare ids against it to treat it as "no texture".
    ''' </summary>
    Private Shared ReadOnly _Unset As ModelRenderTexture = New Attributes With
    {
      .RuntimeId = Guid.Empty
    }

#End Region

#Region " Singletons "

    ''' <summary>
    ''' Shared content enabler for <see cref="ModelRenderTexture"/> objects
    ''' that hold a <see cref="Rhino.Render.RenderTexture"/>.
    ''' </summary>
    Friend Shared ReadOnly SharedContentEnabler As ModelRenderTexture.ModelContentEnabler = _
      Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelRenderTexture.ModelContentEnabler)(GetType(Rhino.Render.RenderTexture), New ModelRenderTexture.ModelContentEnabler())

#End Region

#Region " Shared Functions "

    ''' <summary>
    ''' Returns a clone rather than this instance's own attributes object.
    ''' </summary>
    Public Function ToAttributes() As Attributes
      Return CType(Me.Attribs.Clone(), Attributes)
    End Function

#End Region

#Region " Accessors "

    ''' <summary>
    ''' Re-types the base attributes as the texture-specific Attributes class, so texture members
    ''' such as RenderTexture and PreviewBitmap are reachable without casting.
    ''' </summary>
    Protected Shadows Property Attribs() As Attributes
      Get
        Return CType(MyBase.Attribs, Attributes)
      End Get
      Set(ByVal value As Attributes)
        MyBase.Attribs = value
      End Set
    End Property
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub
    Public Sub New(ByVal attributes As Attributes)

      MyBase.New(attributes)
    End Sub
    ''' <summary>
    ''' The texture is duplicated by Attributes.From, so later edits to the source texture are not
    ''' seen by this instance.
    ''' </summary>
    Public Sub New(ByVal renderTexture As Rhino.Render.RenderTexture)
      MyBase.New(Attributes.From(renderTexture))
    End Sub
    Public Sub New(ByVal id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

#Region " Properties "
    Friend Shared ReadOnly Property [Default]() As ModelRenderTexture
      Get
        Return _Default
      End Get
    End Property
    Friend Shared ReadOnly Property Unset() As ModelRenderTexture
      Get
        Return _Unset
      End Get
    End Property

#End Region

#Region " Casting "

    ''' <summary>
    ''' Casting operator for direct assignment evaluation.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal attributes As Attributes) As ModelRenderTexture
      ' A null attributes object converts to Nothing rather than to an empty texture.
      Return If(attributes Is Nothing, Nothing, New ModelRenderTexture(attributes))
    End Operator

    ''' <summary>
    ''' Casting operator for direct assignment evaluation.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal path As String) As ModelRenderTexture
      ' Goes through the Attributes path conversion, so the result names a texture by path only
      ' and holds no render content.
      Return CType(CType(path, Attributes), ModelRenderTexture)
    End Operator

    ''' <summary>
    ''' Casting operator for direct assignment evaluation.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal rgba As ColorRGBA) As ModelRenderTexture
      Return CType(Attributes.From(rgba), ModelRenderTexture)
    End Operator

    ''' <summary>
    ''' Casting operator for direct assignment evaluation.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal renderTexture As Rhino.Render.RenderTexture) As ModelRenderTexture
      ' Three cases: reference content and textures with no owning document are copied into new
      ' attributes, while a document-owned texture must already be registered in the model
      ' manifest under its id.
      If renderTexture Is Nothing Then
        Return Nothing
      ElseIf renderTexture.IsReference() Then
        Return Attributes.From(renderTexture)
      Else
        Dim doc As RhinoDoc = renderTexture.DocumentOwner
        If doc Is Nothing Then
          Return Attributes.From(renderTexture)
        Else
          Dim value As ModelRenderTexture = Nothing
          If Not ModelManifest.TryGetReference(Of ModelRenderTexture)(doc, renderTexture.Id, value) Then
            ' A document-owned texture missing from the manifest cannot be represented, so the
            ' cast fails instead of returning a detached copy.
            Throw New InvalidCastException(String.Format("{0} not found", renderTexture.Id))
          End If
          Return value
        End If
      End If
    End Operator

#End Region

#Region " API "

    Friend ReadOnly Property ProjectionMode() As TextureProjectionMode?
      Get
        ' A missing projection-mode field falls back to 0, so this property yields the enum value
        ' 0 rather than Nothing.
        Return CType(If(Me.GetFieldValue(Of Integer)("rdk-texture-projection-mode", Nothing), 0), TextureProjectionMode)
      End Get
    End Property
    Friend ReadOnly Property Repeat() As Vector3d?
      Get
        Return Me.GetFieldValue(Of Vector3d)("rdk-texture-repeat", Nothing)
      End Get
    End Property
    Friend ReadOnly Property Size() As Vector3d?
      Get
        Return Me.GetFieldValue(Of Vector3d)("rdk-texture-size", Nothing)
      End Get
    End Property

    ''' <summary>
    ''' When the attributes hold no texture, the default black single-colour texture is used
    ''' instead.
    ''' </summary>
    Friend Function AsRenderTexture() As Rhino.Render.RenderTexture
      Return If(Me.Attribs.RenderTexture, ModelRenderTexture.Default.AsRenderTexture())
    End Function
    ''' <summary>
    ''' Builds a new texture for insertion into a document: the held texture is copied and
    ''' re-associated with the given document, or, if no copy can be made, a fresh bitmap texture is
    ''' created there.
    ''' </summary>
    Friend Function ToRenderTexture(Optional ByVal document As RhinoDoc = Nothing) As Rhino.Render.RenderTexture
      Dim renderTexture As Rhino.Render.RenderTexture = Me.AsRenderTexture()
      Dim value As Rhino.Render.RenderTexture = CType(If(renderTexture IsNot Nothing, renderTexture.MakeCopy(), Nothing), Rhino.Render.RenderTexture)
      If value Is Nothing Then
        value = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BitmapTextureType, document), Rhino.Render.RenderTexture)
      Else
        value.DocumentAssoc = document
      End If
      ' Name, notes and tags come from this instance, not from the copied texture, so the document
      ' entry reflects the Grasshopper-side path.
      value.Name = CStr(Me.Path)
      If (Me.Notes IsNot Nothing) Then
        value.Notes = Me.Notes
      End If
      If (Not Me.Tags.IsDefault) Then
        value.Tags = CStr(Me.Tags)
      End If
      Return value
    End Function

    ''' <summary>
    ''' True only for the two world-coordinate projection modes, Wcs and WcsBox.
    ''' </summary>
    Private Shared Function IsWCSProjection(ByVal projectionMode As Rhino.Render.TextureProjectionMode) As Boolean
      Select Case projectionMode
        Case TextureProjectionMode.Wcs, TextureProjectionMode.WcsBox
          Return True
        Case Else
          Return False
      End Select
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Tries the generic model-content cast first; a Grasshopper colour is then accepted and turned
    ''' into a single-colour texture. Any other input gives Nothing.
    ''' </summary>
    Public Overloads Shared Function Cast(ByVal source As Object) As ModelRenderTexture
      If source Is Nothing Then Return Nothing
      Dim target As ModelRenderTexture = ModelContent.Cast(Of Attributes, ModelRenderTexture)(source)
      If target IsNot Nothing Then
        Return target
      ElseIf GetType(GH_Colour).IsAssignableFrom(source.GetType()) Then
        Return Attributes.From(CType(CType(source, GH_Colour).Value, ColorRGBA))
      Else
        Return Nothing
      End If
    End Function

    Public Overrides ReadOnly Property TypeName() As String
      Get
        ' A content type name such as "Bitmap" yields "Render Bitmap"; with no content or an empty
        ' name the base type name is used.
        Dim key As String = Me.Attribs.RenderContent?.TypeName
        Return If(String.IsNullOrEmpty(key), MyBase.TypeName, String.Format("Render {0}", key))
      End Get
    End Property

    ''' <summary>
    ''' Invalid data is baked only if the user agrees. The push reports the new texture's id as
    ''' text, which is parsed back into the out parameter.
    ''' </summary>
    Private Function BakeGeometry(ByVal doc As RhinoDoc, ByVal att As ObjectAttributes, <Out> ByRef id As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      If Not Me.IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant()) Then
        Return False
      Else
        Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)
        Dim externalId As String = Nothing
        If Not ModelContentExtension.PushContent(Me, context, externalId) Then
          Return False
        Else
          If Guid.TryParse(externalId, id) Then

            ' Content added by the bake is registered with the enabler's tracking, with no
            ' tracking id.
            ContentEnabler.TrackContent(Rhino.Render.RenderContent.FromId(doc, id), Nothing)
          End If
          ' Success requires a non-empty id, so a push whose id text does not parse as a Guid
          ' counts as failure.
          Return id <> Guid.Empty
        End If
      End If
    End Function

    Friend Overrides Sub GetReferences(ByVal references As ISet(Of ModelContentId))
      ' Only instances that carry a runtime id contribute a reference; others add nothing to the
      ' set.
      If Me.Attribs.RuntimeId.HasValue Then
        references.Add(Me.Attribs.RuntimeId.Value)
      End If
    End Sub

    ''' <summary>
    ''' Resolves a reference into the context's target document and converts the found texture back
    ''' through the RenderTexture widening operator. A failed reference or unparsable id is reported
    ''' on the context and yields Nothing.
    ''' </summary>
    Friend Shared Function PushReference(ByVal context As PushContentContext, ByVal value As ModelRenderTexture) As ModelRenderTexture
      Dim externalIdText As String = Nothing
      If value Is Nothing Then
        Return Nothing
      Else
        Dim externalId As Guid
        If context.Reference(value, externalIdText) AndAlso Guid.TryParse(externalIdText, externalId) Then
          Return CType(context.Target.RenderTextures.Find(externalId), ModelRenderTexture)
        Else
          context.Error(String.Format("Failed to reference {0}", value))
          Return Nothing
        End If
      End If
    End Function

    Friend Overrides ReadOnly Property ContentEnabler() As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return ModelRenderTexture.SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Draws a texture simulation centred in the given area, returning False without drawing for
    ''' invalid data.
    ''' </summary>
    Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
      If Not Me.IsValid Then
        Return False
      Else
        ' The graphics.DpiX/Y are whacked on the Grasshopper canvas, so that the default values
        ' in graphics.DpiX/Y vary between Windows versions. e.g. 96, 125, ...
        Dim x As Single = graphics.DpiX / 96F
        ' Scales the area to device pixels relative to 96 DPI; for example DpiX 144 gives 1.5, so
        ' a 100-unit-wide area asks for a 150-pixel-wide preview.
        Dim y As Single = graphics.DpiY / 96F
        Dim maxSize As Size = ComputeSize(Me.AsRenderTexture(), New SizeF(
                                          CInt(Math.Floor(area.Width * x)),
                                          CInt(Math.Floor(area.Height * y))))
        ' The cached preview is discarded and disposed when its size no longer matches, so
        ' resizing the canvas regenerates it at the new resolution.
        If Me.Attribs.PreviewBitmap IsNot Nothing AndAlso
          (Me.Attribs.PreviewBitmap.Width <> maxSize.Width OrElse
           Me.Attribs.PreviewBitmap.Height <> maxSize.Height) Then
          Me.Attribs.PreviewBitmap.Dispose()
          Me.Attribs.PreviewBitmap = Nothing
        End If
        If Me.Attribs.PreviewBitmap Is Nothing Then
          Me.Attribs.PreviewBitmap = New Bitmap(maxSize.Width, maxSize.Height)

          ' The bitmap is filled once here and then reused on later draws while the size stays the
          ' same.
          Me.AsRenderTexture().GenerateTextureSimulation(Me.Attribs.PreviewBitmap, Rhino.Render.RenderTexture.TextureEvaluatorFlags.Normal)
        End If
        GH_GraphicsUtil.RenderCenteredImage(graphics, area, alpha, Me.Attribs.PreviewBitmap)
        Return True
      End If
    End Function
    ''' <summary>
    ''' Picks preview pixel dimensions that fit inside maxSize. Bitmap-like textures keep their own
    ''' aspect ratio; every other texture gets a square of the shorter side.
    ''' </summary>
    Private Shared Function ComputeSize(ByVal texture As Rhino.Render.RenderTexture, ByVal maxSize As SizeF) As Size

      ' Create the preview texture simulation image. To do that, we will need to
      ' compute the best image dimensions that fit the preview control client
      ' area.

      Dim typeId As Guid = texture.TypeId
      ' Only these three texture types are asked for a pixel size; procedural textures have no
      ' native resolution.
      Dim hasPixelSize As Boolean = typeId = Rhino.Render.ContentUuids.HDRTextureType OrElse
                                    typeId = Rhino.Render.ContentUuids.BitmapTextureType OrElse
                                    typeId = Rhino.Render.ContentUuids.SimpleBitmapTextureType

      Dim maxWidth As Single = maxSize.Width
      Dim maxHeight As Single = maxSize.Height
      Dim minSize As New Size(1, 1)
      If hasPixelSize Then
        Dim pixelSize As (Integer, Integer, Integer)? = texture.PixelSize2
        If pixelSize.HasValue Then
          ' Width over height; for a 400 by 200 image the ratio is 2.
          Dim ratio As Single = CSng(pixelSize.Value.Item1) / CSng(pixelSize.Value.Item2)

          ' Adjust size to match texture aspect ratio.
          If (pixelSize.Value.Item1 > pixelSize.Value.Item2) Then
            ' Wide images derive height from width, tall ones width from height. With maxSize 200
            ' by 100 and ratio 2, height becomes 200 / 2 = 100, giving 200 by 100; a 100 by 400
            ' image (ratio 0.25) gives width 100 * 0.25 = 25, so 25 by 100.
            maxHeight = maxWidth / ratio
          Else
            maxWidth = maxHeight * ratio
          End If

          ' Ensure that the overall dimensions are not less than single pixel.
          If (maxWidth < minSize.Width) Then
            ' Very thin images can shrink one side below a pixel; that side is raised to 1 and the
            ' other is recomputed to keep the ratio.
            maxWidth = minSize.Width
            maxHeight = maxWidth / ratio
          End If
          If (maxHeight < minSize.Height) Then
            maxHeight = minSize.Height
            maxWidth = maxHeight * ratio
          End If

          ' Ensure that the size does not exceed maximum dimensions and, if so, adjust.
          If (maxWidth > maxSize.Width) Then
            ' After the minimum clamp a side may exceed the limit, so each side is clamped back in
            ' turn, again preserving the ratio.
            maxWidth = maxSize.Width
            maxHeight = maxWidth / ratio
          End If
          If (maxHeight > maxSize.Height) Then
            maxHeight = maxSize.Height
            maxWidth = maxHeight * ratio
          End If

          Return New Size(CInt(Math.Floor(maxWidth)), CInt(Math.Floor(maxHeight)))
        End If
      End If
      ' Fallback square: a 200 by 100 area gives a 100 by 100 preview.
      Return New Size(CInt(Math.Floor(Math.Min(maxSize.Width, maxSize.Height))),
                      CInt(Math.Floor(Math.Min(maxSize.Width, maxSize.Height))))

    End Function

#End Region

#Region " Nested Classes "

    ''' <summary>
    ''' Texture-specific attributes: stores the render texture in the base render content slot and
    ''' adds the conversions that create attributes from colours, paths and existing textures.
    ''' </summary>
    Public Shadows NotInheritable Class Attributes
      Inherits ModelRenderContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

      Public Sub New()
      End Sub
      Friend Sub New(ByVal renderTexture As Rhino.Render.RenderTexture)
        MyBase.New(renderTexture)
      End Sub

      Public Overloads Property RenderTexture() As Rhino.Render.RenderTexture
        Get
          Return CType(MyBase.RenderContent, Rhino.Render.RenderTexture)
        End Get
        Set(ByVal value As Rhino.Render.RenderTexture)
          MyBase.RenderContent = value
        End Set
      End Property

      ''' <summary>
      ''' Both IEquatable equality and structural equality route to Equivalents, using the default
      ''' equivalence or the supplied comparer adapted to an equivalence comparer.
      ''' </summary>
      Private Function System_IEquatable_Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function
      Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
        Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function
      Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer)
      End Function
      Private Overloads Function System_Equivalence_IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Equivalents(other, comparer)
      End Function

      Public Overrides Function ToModelData() As ModelData
        ' The wrapped instance receives a clone, so it never shares this attributes object.
        Return New ModelRenderTexture(CType(Me.Clone(), Attributes))
      End Function
      Public Overrides Function ToString() As String
        ' Attributes whose id matches the Unset marker's display as "<None>".
        If Me.Id = ModelRenderTexture.Unset.Id Then
          Return "<None>"
        Else
          Return MyBase.ToString()
        End If
      End Function

      Public Shared Widening Operator CType(ByVal path As String) As Attributes
        ' Produces attributes that only name a texture by path, with no render content.
        Return If(path Is Nothing, Nothing, New Attributes With {.Path = path})
      End Operator

      Private Shared Function ToColor4f(ByVal rgba As Rhino.Display.ColorRGBA) As Color4f
        ' Copies the four channels unchanged into a float colour for the texture's colour field.
        Return New Color4f(CSng(rgba.R), CSng(rgba.G), CSng(rgba.B), CSng(rgba.A))
      End Function
      Friend Shared Function From(ByVal color As ColorRGBA) As Attributes
        ' Creates a new single-colour texture with no document association and stores the colour
        ' in its "color-one" field.
        Dim value As Rhino.Render.RenderTexture = CType(RenderContentType.NewContentFromTypeId(ContentUuids.SingleColorTextureType), Rhino.Render.RenderTexture)
        value.Fields.[Set]("color-one", ToColor4f(color))
        Return New Attributes(value)
      End Function
      Friend Shared Function From(ByVal renderTexture As Rhino.Render.RenderTexture, Optional ByVal document As RhinoDoc = Nothing) As Attributes
        If renderTexture Is Nothing Then
          Return Nothing
        Else
          Dim path As String = Nothing
          Dim notes As String = Nothing
          Dim tags As String = Nothing
          ' DuplicateContent returns a copy of the texture and fills path, notes and tags from it;
          ' the copy, not the caller's texture, is stored.
          renderTexture = ModelRenderContent.DuplicateContent(Of Rhino.Render.RenderTexture)(renderTexture, path, notes, tags)
          Return New Attributes With
          {
            ._Path = path,
            .Notes = notes,
            .Tags = tags,
            .RenderTexture = renderTexture
          }
        End If
      End Function

    End Class

    ''' <summary>
    ''' Connects ModelRenderTexture to the document's render texture table, deciding how pushed
    ''' textures are found, added or modified.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderTexture, Rhino.Render.RenderTexture)

      Public Sub New()
      End Sub

      Public Overrides ReadOnly Property ContentType() As ContentType
        Get
          ' Routes this enabler to the render-texture batch and content kind of a push context.
          Return Grasshopper.Rhinoceros.ContentType.RenderTextures
        End Get
      End Property

      ''' <summary>
      ''' Order: resolve an existing texture (by runtime id, then by name) when Find is allowed,
      ''' otherwise make a unique name; add if still missing and Add is allowed; then modify if
      ''' allowed and the contents differ. The result id is written as a braced Guid.
      ''' </summary>
      Protected Overrides Function SubPushContent(ByVal modelContent As ModelRenderTexture, ByVal context As PushContentContext, <Out> ByRef externalId As String) As Boolean
        Dim pushName As ModelContentName
        Dim modify As Boolean
        Dim runtimeId As Guid?
        Dim content As Rhino.Render.RenderTexture
        ' The Unset marker pushes nothing and succeeds, reporting its own id.
        If modelContent.Id = ModelRenderTexture.Unset.Id Then
          externalId = String.Format("{{{0}}}", modelContent.Id)
          Return True
        Else
          modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
          ' Locating by runtime id only happens when Locate is allowed and this content type's
          ' batch is at its default.
          Dim locate As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(Me.ContentType).IsDefault
          pushName = context.Path(modelContent)
          runtimeId = If(locate, modelContent.RuntimeId(context.Target), Nothing)
          content = Nothing
          If (context.Permisions.HasFlag(PushContentPermissions.Find)) Then
            If runtimeId.HasValue Then
              ' A runtime id of Guid.Empty stops the search and fails the push.
              If runtimeId.Value = Guid.Empty Then
                Return False
              Else
                content = context.Target.RenderTextures.Find(runtimeId.Value)
              End If
            End If
            If content Is Nothing Then
              If pushName.IsDefaultOrEmpty Then
                Return False
              Else
                ' Name lookup takes the first texture whose name equals the push name.
                content = context.Target.RenderTextures.FirstOrDefault(Function(x) x.Name = pushName)
              End If
            End If
          Else
            pushName = If(pushName.IsDefaultOrEmpty, CType("Texture", ModelContentName), pushName)
            Dim i As Integer = 0, name As String
            ' Existing names are compared with ModelContentName.Comparer; null names count as
            ' empty strings.
            Dim names As New HashSet(Of String)(context.Target.RenderTextures.Select(Function(x) If(x.Name, String.Empty)), ModelContentName.Comparer)
            Do
              i += 1
              ' Numbering always starts at 1, so with "Texture (1)" already present a new texture
              ' becomes "Texture (2)".
              name = String.Format("{0} ({1})", pushName, i)
            Loop While names.Contains(name)
            pushName = name
          End If
          If content Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
            ' A new texture keeps the located runtime id when there is one, so later lookups by
            ' that id find it.
            content = modelContent.ToRenderTexture()
            If runtimeId.HasValue Then
              content.Id = runtimeId.Value
            End If
            content.Name = CStr(pushName)
            MyBase.SubTrackContent(content, context.TrackingId)
            If Not context.Target.RenderTextures.Add(content) Then
              Return context.Error("Failed to add")
            End If
            ' A texture just built from this data already matches it, so the modify step is
            ' skipped.
            modify = False
          End If
          If content IsNot Nothing Then
            If modify Then
              If content.IsReference() Then
                If Not context.Primary Then
                  ' In a non-primary context a reference texture is left untouched and only its id
                  ' is reported; in the primary context editing it is an error.
                  GoTo PushUnmanagedFields
                End If
                Return context.Error("Reference content is read-only")
              ElseIf Not If(IsContentTracked(content, context.TrackingId), EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence).Equivalents(modelContent.Attribs, CType(content, ModelRenderTexture).Attribs) Then
                If Not ReplaceContent(content, modelContent.Attribs.RenderTexture, modelContent, CStr(pushName)) Then
                  Return context.Error("Failed to modify")
                End If
              End If
            End If
          End If
PushUnmanagedFields:
          ' With no texture found or added the id text is "{}" and the push fails.
          externalId = String.Format("{{{0}}}", content?.Id)
          Return content IsNot Nothing
        End If
      End Function

    End Class

#End Region

  End Class

End Namespace
