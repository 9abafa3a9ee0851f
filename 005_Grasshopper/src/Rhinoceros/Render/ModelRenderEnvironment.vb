' Represents a Rhino render environment as Grasshopper model data. The environment is kept inside
' a nested Attributes object next to its path, notes and tags. The shared constructor builds the
' default attributes, the white Default, the Unset marker and the registered content enabler
' before any instance is used. Conversions and Cast bring values in from attributes, names,
' colours, Rhino environments and sun content. ToRenderEnvironment produces Rhino content again.
' Baking and reference pushing use PushContentContext. The nested enabler's SubPushContent
' decides, from the push permissions, whether to find, add or modify the document's environment.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
''' <summary>
''' Represents a Rhino render environment content
''' </summary>
<TypeName("Model Environment")>
<TypeDescription("Rhino model environment")>
Public NotInheritable Class ModelRenderEnvironment : Inherits ModelRenderContent : Implements IGH_BakeAwareData

#Region "Attributes"
  ''' <summary>
  ''' Equals, structural Equals and IEquivatable all route to the base Equivalents.
  ''' </summary>
  Public NotInheritable Class Attributes : Inherits ModelRenderContent.Attributes
    Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passes the environment to the base constructor as its render content.
    ''' </summary>
    Friend Sub New(renderEnvironment As RenderEnvironment)
      MyBase.New(renderEnvironment)
    End Sub


    ''' <summary>
    ''' Typed access to the base RenderContent. DirectCast requires the stored content to be a
    ''' RenderEnvironment or Nothing.
    ''' </summary>
    Public Shadows Property RenderEnvironment As RenderEnvironment
      Get
        Return DirectCast(MyBase.RenderContent, RenderEnvironment)
      End Get
      Set(value As RenderEnvironment)
        MyBase.RenderContent = value
      End Set
    End Property


    ''' <summary>
    ''' Equality through IEquatable uses the default equivalence.
    ''' </summary>
    Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
      Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
    End Function

    ''' <summary>
    ''' A non-Attributes argument reaches Equivalents as Nothing because of TryCast.
    ''' </summary>
    Protected Overloads Overrides Function Equals(other As Object, comparer As System.Collections.IEqualityComparer) As Boolean
      Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
    End Function

    Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
      Return MyBase.Equivalents(other, comparer)
    End Function

    Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
      Return Me.Equivalents(other, comparer)
    End Function


    Public Overrides Function ToModelData() As ModelData
      ' Clones first, so the returned model data and this object hold separate Attributes
      ' instances.
      Return New ModelRenderEnvironment(DirectCast(Me.Clone(), Attributes))
    End Function


    Public Overrides Function ToString() As String

      ' The Unset marker is identified by its Id.
      If Me.Id = ModelRenderEnvironment.Unset.Id Then Return "<None>"

      Return MyBase.ToString()
    End Function

    ''' <summary>
    ''' Infers a <see cref="Attributes"/> from the <em>path</em>
    ''' </summary>
    ''' <param name="path"></param>
    Public Shared Widening Operator CType(path As String) As Attributes

      ' Gives attributes that carry a path but no environment; Nothing stays Nothing.
      Return If(path Is Nothing, Nothing, New Attributes() With {.Path = CType(path, ModelContentName)})
    End Operator

    Private Overloads Shared Function ToColor4f(rgba As ColorRGBA) As Color4f

      ' Channels are cast to Single one by one, with no scaling.
      Return New Color4f(CSng(rgba.R), CSng(rgba.G), CSng(rgba.B), CSng(rgba.A))
    End Function

    Friend Overloads Shared Function From(color As ColorRGBA) As Attributes

      ' A new basic environment with the colour as its spherical background.
      Dim environment As RenderEnvironment = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicEnvironmentType), RenderEnvironment)
      environment.Fields.[Set]("background-color", ToColor4f(color))
      environment.Fields.[Set]("background-projection", "spherical")
      Return New Attributes(environment)
    End Function

    Friend Overloads Shared Function From(renderEnvironment As RenderEnvironment, Optional document As RhinoDoc = Nothing) As Attributes

      If renderEnvironment Is Nothing Then Return Nothing

      ' The environment itself is assigned as RenderEnvironment. Name and tags are taken from it,
      ' and trailing line feeds are trimmed from the notes: "a" followed by two line feeds becomes
      ' "a".
      Return New Attributes() With {._Path = CType(renderEnvironment.Name, ModelContentName), .Notes = renderEnvironment.Notes?.TrimEnd(ControlChars.Lf),
                                    .Tags = CType(renderEnvironment.Tags, ModelTags), .RenderEnvironment = renderEnvironment}
    End Function

  End Class
#End Region


  ''' <summary>
  ''' White-background fallback that AsRenderEnvironment uses when no environment is held.
  ''' </summary>
  Friend Shared ReadOnly Property [Default] As ModelRenderEnvironment
  ''' <summary>
  ''' Empty marker whose RuntimeId is Guid.Empty; SubPushContent accepts it without touching the
  ''' document.
  ''' </summary>
  Friend Shared ReadOnly Property Unset As ModelRenderEnvironment
  Public Shared ReadOnly _DefaultAttribs As Attributes


  ''' <summary>
  ''' Runs in this order: the default attributes first, then Default and Unset through the
  ''' Attributes widening conversion, and last the enabler, registered once for RenderEnvironment.
  ''' </summary>
  Shared Sub New()
    _DefaultAttribs = New Attributes()
    _Default = Attributes.From(ColorRGBA.White)
    _Unset = New Attributes() With {.RuntimeId = CType(Guid.Empty, ModelContentId)}
    SharedContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RenderEnvironment), New ModelContentEnabler())
  End Sub


  Friend Shared ReadOnly SharedContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler


  ''' <summary>
  ''' Returns a clone of the held attributes, not the held object.
  ''' </summary>
  Public Function ToAttributes() As Attributes
    Return DirectCast(Attribs.Clone(), Attributes)
  End Function

  Protected Shadows Property Attribs As Attributes
    Get
      Return DirectCast(MyBase.Attribs, Attributes)
    End Get
    Set(value As Attributes)
      MyBase.Attribs = value
    End Set
  End Property

  ''' <summary>
  ''' Shared baseline that the parameterless and id constructors also start from.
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


  ''' <summary>
  ''' Wraps the Rhino environment through Attributes.From.
  ''' </summary>
  Public Sub New(renderEnvironment As RenderEnvironment)
    MyBase.New(Attributes.From(renderEnvironment))
  End Sub


  ''' <summary>
  ''' Default attributes, with the given id passed to the base constructor.
  ''' </summary>
  Public Sub New(id As Guid)
    MyBase.New(_DefaultAttribs, id)
  End Sub


#Region "Conversions"

#Region "null"
  ''' <summary>
  ''' Nothing maps to Nothing.
  ''' </summary>
  Public Shared Widening Operator CType(attributes As Attributes) As ModelRenderEnvironment
    Return If(attributes Is Nothing, Nothing, New ModelRenderEnvironment(attributes))
  End Operator
#End Region

#Region "ModelContentName"
  ''' <summary>
  ''' Infers a <see cref="Grasshopper.Rhinoceros.Render.ModelRenderEnvironment"/> from the <em>path</em>
  ''' </summary>
  ''' <param name="path"></param>
  Public Overloads Shared Widening Operator CType(path As String) As ModelRenderEnvironment
    ' Any non-Nothing path gives content that holds only that path.
    Return CType(path, Attributes)
  End Operator
#End Region

#Region "Color"
  Public Shared Widening Operator CType(rgba As ColorRGBA) As ModelRenderEnvironment
    ' A basic environment with a spherical background in this colour.
    Return Attributes.From(rgba)
  End Operator
#End Region

#Region "RenderId"
  ''' <summary>
  ''' Represents any <see cref="Rhino.Render.RenderEnvironment"/>, adding is up-to the programmer
  ''' </summary>
  ''' <param name="renderEnvironment"></param>
  Public Shared Widening Operator CType(renderEnvironment As RenderEnvironment) As ModelRenderEnvironment

    If renderEnvironment Is Nothing Then Return Nothing
    ' Reference environments and environments with no owner document are wrapped directly. A
    ' document-owned environment must be found in ModelManifest, or InvalidCastException is
    ' thrown.
    If renderEnvironment.IsReference Then Return Attributes.From(renderEnvironment)

    Dim document As RhinoDoc = renderEnvironment.DocumentOwner
    If document Is Nothing Then Return Attributes.From(renderEnvironment)

    Dim reference As ModelRenderEnvironment = Nothing
    If ModelManifest.TryGetReference(document, renderEnvironment.Id, reference) Then Return reference
    Throw New InvalidCastException($"{renderEnvironment.Id} not found")
  End Operator

  Friend Function AsRenderEnvironment() As Rhino.Render.RenderEnvironment
    ' Falls back to the Default environment when this instance holds none.
    Return If(Attribs.RenderEnvironment, [Default].AsRenderEnvironment())
  End Function

  ''' <summary>
  ''' Without a target, returns a copy of the held or Default environment, or a new basic
  ''' environment when no copy is made. With a target, Replace puts the held environment's content
  ''' into that object, which is then returned. The name always becomes Path; notes and tags are
  ''' only set when present.
  ''' </summary>
  Friend Function ToRenderEnvironment(Optional target As RenderEnvironment = Nothing) As RenderEnvironment

    Dim _renderContent As RenderContent = AsRenderEnvironment()

    If target Is Nothing Then
      target = CType(_renderContent?.MakeCopy(), RenderEnvironment)
      If target Is Nothing Then target = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicEnvironmentType), RenderEnvironment)
    ElseIf _renderContent IsNot Nothing Then
      target.Replace(_renderContent)
    End If

    target.Name = CType(Path, String)

    If Notes IsNot Nothing Then target.Notes = Notes
    If Not Tags.IsDefault Then target.Tags = CType(Tags, String)

    Return target
  End Function
#End Region

#End Region

  Public Shared Shadows Function Cast(source As Object) As ModelRenderEnvironment
    ' Returns Nothing before the type checks, which call source.GetType.
    If source Is Nothing Then Return Nothing

    Dim result As ModelRenderEnvironment = ModelContent.Cast(Of Attributes, ModelRenderEnvironment)(source)
    If result IsNot Nothing Then Return result

#Region "Type cast"
    ' A Grasshopper colour becomes a basic environment with that background colour.
    If GetType(GH_Colour).IsAssignableFrom(source.GetType) Then Return Attributes.From(CType(CType(source, GH_Colour).Value, ColorRGBA))

#End Region

#Region "Sun Cast"
    ' Sun content becomes an environment named "Sun": a white spherical background with the sun's
    ' texture attached as its "texture" child.
    If GetType(ModelRenderSun).IsAssignableFrom(source.GetType) Then

      Dim sun As ModelRenderSun = CType(source, ModelRenderSun)

      Dim _environment As RenderEnvironment = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicEnvironmentType), RenderEnvironment)
      _environment.Name = "Sun"
      _environment.Fields.[Set]("background-color", Color4f.White)
      _environment.Fields.[Set]("background-projection", "spherical")
      _environment.SetChild(sun.ToTexture(), "texture")

      Return New Attributes(_environment)
    End If
#End Region

    Return Nothing
  End Function


  Public Overrides ReadOnly Property TypeName As String
    Get
      ' Shows "Render " followed by the content's type name; when that is missing or empty, the
      ' base TypeName is used.
      Dim renderTypeName As String = Attribs.RenderContent?.TypeName

      Return If(String.IsNullOrEmpty(renderTypeName), MyBase.TypeName, $"Render {renderTypeName}")
    End Get
  End Property


  ''' <summary>
  ''' Add the data to Rhino's Bake Layer
  ''' </summary>
  ''' <param name="doc">Rhino document</param>
  ''' <param name="att">Document attributes</param>
  ''' <param name="obj_guid">New object identifier</param>
  ''' <returns>true if successful, false otherwise</returns>
  Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
    ' Invalid content is baked only after the user agrees.
    If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False

    Dim context As PushContentContext = PushContentContext.Bake.Content(doc, Nothing)
    Dim externalId As String = Nothing
    If Not ModelContentExtension.PushContent(Me, context, externalId) Then Return False
    ' Only a parsable id is tracked. A failed parse leaves obj_guid as Guid.Empty, so the method
    ' reports False.
    If Guid.TryParse(externalId, obj_guid) Then ContentEnabler.TrackContent(RenderContent.FromId(doc, obj_guid), Nothing)

    Return obj_guid <> Guid.Empty
  End Function

  Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
    ' Content that has no RuntimeId reports no references.
    If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
  End Sub

  ''' <summary>
  ''' Resolves the pushed reference's Guid in the target document and converts it back through the
  ''' RenderEnvironment widening conversion. If that fails, it logs an error and returns Nothing.
  ''' </summary>
  Friend Shared Function PushReference(context As PushContentContext, value As ModelRenderEnvironment) As ModelRenderEnvironment
    Dim externalId As String = Nothing
    If value Is Nothing Then Return Nothing

    Dim id As Guid
    If context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, id) Then
      Return CType(context.Target.RenderEnvironments.Find(id), ModelRenderEnvironment)
    End If

    context.Error($"Failed to reference {value}")
    Return Nothing
  End Function

  Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
    Get
      Return SharedContentEnabler
    End Get
  End Property


#Region "ModelContentEnabler"
  ''' <summary>
  ''' Registered for RenderEnvironment in the shared constructor; it works on the target's
  ''' RenderEnvironments table.
  ''' </summary>
  Friend NotInheritable Class ModelContentEnabler : Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderEnvironment, RenderEnvironment)
    Public Overrides ReadOnly Property ContentType As ContentType
      Get
        Return Global.Grasshopper.Rhinoceros.ContentType.RenderEnvironments
      End Get
    End Property


    Protected Overrides Function SubPushContent(modelContent As ModelRenderEnvironment, context As PushContentContext,
                                                ByRef externalId As String) As Boolean

      ' The Unset marker is reported as pushed without looking up or adding anything.
      If modelContent.Id = ModelRenderEnvironment.Unset.Id Then
        externalId = $"{{{modelContent.Id}}}"
        Return True
      End If

      Dim modify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
      ' Runtime-id lookup only applies with Locate permission and the default batch for render
      ' environments.
      Dim locate As Boolean = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(ContentType).IsDefault
      Dim globalName As ModelContentName = context.Path(modelContent)
      Dim runtimeId As Guid? = If(locate, modelContent.RuntimeId(context.Target), Nothing)
      Dim _environment As RenderEnvironment = Nothing

      If context.Permisions.HasFlag(PushContentPermissions.Find) Then

        If runtimeId.HasValue Then
          ' An empty located runtime id means nothing can be found, so the push fails.
          If runtimeId.Value = Guid.Empty Then Return False
          _environment = context.Target.RenderEnvironments.Find(runtimeId.Value)
        End If

        If _environment Is Nothing Then
          ' A name match needs a non-empty path.
          If globalName.IsDefaultOrEmpty Then Return False
          _environment = context.Target.RenderEnvironments.FirstOrDefault(Function(x) x.Name = globalName)
        End If

      Else

        ' Without Find, a new unique name is always made. Example: with "Environment (1)" taken,
        ' counter reaches 2 and the name is "Environment (2)". Names are compared with
        ' ModelContentName.Comparer, and a Nothing name counts as empty.
        globalName = If(globalName.IsDefaultOrEmpty, CType("Environment", ModelContentName), globalName)

        Dim counter As Integer = 0
        Dim name As String

        With New HashSet(Of String)(context.Target.RenderEnvironments.Select(Function(x)
                                                                               Return If(x.Name, String.Empty)
                                                                             End Function), ModelContentName.Comparer)
          Do
            counter = counter + 1
            name = $"{globalName} ({counter})"
          Loop While .Contains(name)
        End With

        globalName = name

      End If

      ' A freshly added environment already matches this content, so modify is cleared.
      If (_environment Is Nothing) AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then

        _environment = modelContent.ToRenderEnvironment()

        If runtimeId.HasValue Then _environment.Id = runtimeId.Value

        _environment.Name = CType(globalName, String)

        SubTrackContent(_environment, context.TrackingId)
        If Not context.Target.RenderEnvironments.Add(_environment) Then Return context.Error("Failed to add")

        modify = False
      End If

      If _environment IsNot Nothing Then

        If modify Then

          ' Unable to modify references, but OK for non-primary

          If _environment.IsReference Then

            ' A non-primary push keeps the reference content unchanged and still succeeds.
            If context.Primary Then Return context.Error("Reference content is read-only")
            ' Else ... This proxy content is meant to be discarded, so OK.

          Else

            ' Tracked environments are compared with DefaultEquivalence, others with
            ' AlikeEquivalence. ReplaceContent runs only when they differ, and its failure becomes
            ' an error.
            Dim equivalence As IEquivalenceComparer = If(IsContentTracked(_environment, context.TrackingId),
                                                         EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
            If Not equivalence.Equivalents(Of ModelRenderEnvironment.Attributes)(modelContent.Attribs, CType(_environment, ModelRenderEnvironment).Attribs) AndAlso
               Not ReplaceContent(_environment, modelContent.Attribs.RenderEnvironment, modelContent, CType(globalName, String)) Then Return context.Error("Failed to modify")
          End If
        End If

      End If

      ' With no environment, externalId is "{}" and the result is False.
      externalId = $"{{{(If(_environment?.Id, Nothing))}}}"
      Return _environment IsNot Nothing

    End Function
  End Class

#End Region

End Class

End Namespace
