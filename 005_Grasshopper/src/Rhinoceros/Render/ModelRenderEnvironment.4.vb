' Wraps a Rhino render environment as Grasshopper model data. A nested Attributes object holds the
' environment together with its path, notes and tags. Values come in through the constructors,
' through widening conversions from attributes, names, colours and render environments, and
' through Cast, which also accepts Grasshopper colours and sun content. ToRenderEnvironment turns
' the value back into a Rhino environment. Baking and reference pushing go through
' PushContentContext. The nested enabler's SubPushContent finds, adds or updates the matching
' environment in the target document, according to the push permissions. The Unset instance is an
' empty marker that SubPushContent accepts at once, without touching the document.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Render

Namespace Grasshopper.Rhinoceros.Render
    <TypeName("Model Environment"), TypeDescription("Rhino model environment")>
    Public NotInheritable Class ModelRenderEnvironment
        Inherits ModelRenderContent
        Implements IGH_BakeAwareData

        ''' <summary>
        ''' Returns a clone rather than the held Attributes object, so changes made by the caller go
        ''' to the copy.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return DirectCast(Attribs.Clone(), Attributes)
        End Function

        ''' <summary>
        ''' Typed view over the base class attribute storage. The getter uses DirectCast, so reads
        ''' only succeed while the base holds a ModelRenderEnvironment.Attributes.
        ''' </summary>
        Protected Shadows Property Attribs As Attributes
            Get
                Return DirectCast(MyBase.Attribs, Attributes)
            End Get
            Set(value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property

        ''' <summary>
        ''' The parameterless constructor and the id constructor both start from this same shared,
        ''' empty Attributes instance.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                Return _DefaultAttribs
            End Get
        End Property
        Private Shared ReadOnly _DefaultAttribs As New Attributes()
        Public Sub New()
            MyBase.New(_DefaultAttribs)
        End Sub
#Disable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
        ''' <summary> Create a new model render environment. </summary>
        ''' <param name="attributes"></param>
#Enable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
        Public Sub New(attributes As Attributes)
            MyBase.New(attributes)
        End Sub

        ''' <summary>
        ''' Attributes.From passes the environment through DuplicateContent and takes back its path,
        ''' notes and tags.
        ''' </summary>
        Public Sub New(renderEnvironment As RenderEnvironment)
            MyBase.New(Attributes.From(renderEnvironment))
        End Sub

        ''' <summary>
        ''' Keeps the shared default attributes but hands the given id to the base constructor.
        ''' </summary>
        Public Sub New(id As Guid)
            MyBase.New(_DefaultAttribs, id)
        End Sub

        ''' <summary>
        ''' Environment with a white background. AsRenderEnvironment falls back to it when an
        ''' instance holds no environment of its own.
        ''' </summary>
        Friend Shared ReadOnly Property [Default] As ModelRenderEnvironment = CType(Attributes.From(Rhino.Display.ColorRGBA.White), ModelRenderEnvironment)
        ''' <summary>
        ''' Marker meaning "no environment". Its RuntimeId is Guid.Empty, Attributes.ToString prints
        ''' it as &lt;None&gt;, and SubPushContent returns True for it right away.
        ''' </summary>
        Friend Shared ReadOnly Property Unset As ModelRenderEnvironment = CType(New Attributes() With {.RuntimeId = CType(Guid.Empty, ModelContentId)}, ModelRenderEnvironment)

#Disable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
        ''' <summary> Create a new model render environment from <paramref name="attributes"/>. </summary>
        ''' <param name="attributes"></param>
        ''' <returns>A new model render environment or <c>Nothing</c> on error.</returns>
#Enable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
        ''' <summary>
        ''' A Nothing input gives Nothing, not an instance with empty attributes.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelRenderEnvironment
            Return If(attributes Is Nothing, Nothing, New ModelRenderEnvironment(attributes))
        End Operator
#Disable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
        ''' <summary> Create a new model render environment from <paramref name="path"/>. </summary>
        ''' <param name="path"></param>
        ''' <returns>A new model render environment or <c>Nothing</c> on error.</returns>
#Enable Warning BC42301 ' XML comment block must be immediately preceded by a valid language element
        ''' <summary>
        ''' Goes through the Attributes string conversion. A Nothing path gives Nothing; any other
        ''' path gives content that holds that path and no environment.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(path As String) As ModelRenderEnvironment
            Return CType(CType(path, Attributes), ModelRenderEnvironment)
        End Operator

        ''' <summary>
        ''' Builds a basic environment that uses this colour as its spherical background.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(rgba As ColorRGBA) As ModelRenderEnvironment
            Return CType(Attributes.From(rgba), ModelRenderEnvironment)
        End Operator

        ''' <summary>
        ''' A document-owned, non-reference environment must already be registered in ModelManifest
        ''' for that document; if it is not, the cast throws InvalidCastException. Reference
        ''' environments, and environments with no owner document, are wrapped through
        ''' Attributes.From instead.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(renderEnvironment As RenderEnvironment) As ModelRenderEnvironment
            If renderEnvironment Is Nothing Then Return Nothing
            If Not renderEnvironment.IsReference() Then
                Dim doc As RhinoDoc = renderEnvironment.DocumentOwner
                If doc Is Nothing Then
                    Return CType(Attributes.From(renderEnvironment), ModelRenderEnvironment)
                End If
                Dim content As ModelRenderEnvironment = Nothing
                If Not ModelManifest.TryGetReference(doc, renderEnvironment.Id, content) Then
                    Throw New InvalidCastException($"{renderEnvironment.Id} not found")
                End If
                Return content
            End If
            Return CType(Attributes.From(renderEnvironment), ModelRenderEnvironment)
        End Operator

        ''' <summary>
        ''' Falls back to the white Default environment. The recursion stops there because Default
        ''' holds the environment built from its colour.
        ''' </summary>
        Friend Function AsRenderEnvironment() As RenderEnvironment
            Return If(Attribs.RenderEnvironment, [Default].AsRenderEnvironment())
        End Function

        ''' <summary>
        ''' Works on a copy, so the held environment is left unchanged. When no copy comes back, a
        ''' new basic environment is created for the given document. The name is always set from
        ''' Path; notes and tags are only written when this content has them.
        ''' </summary>
        Friend Function ToRenderEnvironment(Optional document As RhinoDoc = Nothing) As RenderEnvironment
            Dim original As RenderEnvironment = AsRenderEnvironment()
            Dim environment As RenderEnvironment = DirectCast(original?.MakeCopy(), RenderEnvironment)
            If environment Is Nothing Then
                environment = DirectCast(RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicEnvironmentType, document), RenderEnvironment)
            Else
                ' The copy is associated with the caller's document, which may be Nothing.
                environment.DocumentAssoc = document
            End If
            environment.Name = CType(Path, String)
            If Notes IsNot Nothing Then
                environment.Notes = Notes
            End If
            If Not Tags.IsDefault Then
                environment.Tags = CType(Tags, String)
            End If
            Return environment
        End Function

        ''' <summary>
        ''' Tries three things in order: the generic model-content cast, a Grasshopper colour, then
        ''' sun content. Any other source gives Nothing.
        ''' </summary>
        Public Shadows Shared Function Cast(source As Object) As ModelRenderEnvironment
            Dim content = ModelContent.Cast(Of Attributes, ModelRenderEnvironment)(source)
            If content IsNot Nothing Then
                Return content
            ElseIf GetType(GH_Colour).IsAssignableFrom(source.GetType()) Then
                Return CType(Attributes.From(CType(DirectCast(source, GH_Colour).Value, ColorRGBA)), ModelRenderEnvironment)
            ElseIf GetType(ModelRenderSun).IsAssignableFrom(source.GetType()) Then
                Dim skylight = DirectCast(source, ModelRenderSun)
                Dim environment = DirectCast(RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicEnvironmentType), RenderEnvironment)
                environment.Name = "Sun"
                environment.Fields.Set("background-color", Rhino.Display.Color4f.White)
                environment.Fields.Set("background-projection", "spherical")
                environment.SetChild(skylight.ToTexture(), "texture")
                Return CType(New Attributes(environment), ModelRenderEnvironment)
            End If
            Return Nothing
        End Function

        Public Overrides ReadOnly Property TypeName As String
            Get
                ' Example: render content whose TypeName is X is shown as "Render X". With no
                ' content, or an empty type name, the base TypeName is used.
                Dim renderTypeName As String = Attribs.RenderContent?.TypeName
                Return If(String.IsNullOrEmpty(renderTypeName), MyBase.TypeName, $"Render {renderTypeName}")
            End Get
        End Property

        Private Function IGH_BakeAwareData_BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            ' Invalid content is only baked if the user agrees; a refusal returns False.
            If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant()) Then Return False
            Dim context = PushContentContext.Bake.Content(doc, Nothing)
            Dim content As String = Nothing
            If Not ModelContentExtension.PushContent(Me, context, content) Then Return False
            ' Guid.TryParse sets obj_guid to Guid.Empty when parsing fails, so an unparsable
            ' external id makes the bake report False.
            If Guid.TryParse(content, obj_guid) Then
                ContentEnabler.TrackContent(RenderContent.FromId(doc, obj_guid), Nothing)
            End If
            Return obj_guid <> Guid.Empty
        End Function

        ''' <summary>
        ''' Only a set RuntimeId is reported. Content known only by its path adds nothing.
        ''' </summary>
        Friend Overloads Overrides Sub GetReferences(references As ISet(Of ModelContentId))
            If Attribs.RuntimeId.HasValue Then
                references.Add(Attribs.RuntimeId.Value)
            End If
        End Sub

        ''' <summary>
        ''' Pushes the value as a reference, then looks up the returned Guid in the target's
        ''' environments. The result is converted back through the RenderEnvironment widening
        ''' conversion. A failed reference or an unparsable id is logged as a context error and
        ''' gives Nothing.
        ''' </summary>
        Friend Overloads Shared Function PushReference(context As PushContentContext, value As ModelRenderEnvironment) As ModelRenderEnvironment
            Dim uuid As String = Nothing
            If value Is Nothing Then Return Nothing
            Dim referenceId As Guid
            If context.Reference(value, uuid) AndAlso Guid.TryParse(uuid, referenceId) Then
                Return CType(context.Target.RenderEnvironments.Find(referenceId), ModelRenderEnvironment)
            Else
                context.Error($"Failed to reference {value}")
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Created once for the class and registered for the RenderEnvironment type. Every instance
        ''' returns this same enabler.
        ''' </summary>
        Private Shared ReadOnly SharedContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler = Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RenderEnvironment), New ModelContentEnabler())
        Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
            Get
                Return SharedContentEnabler
            End Get
        End Property

        ''' <summary>
        ''' Every equality and equivalence check in this class ends in the base Equivalents.
        ''' </summary>
        Public NotInheritable Class Attributes
            Inherits ModelRenderContent.Attributes
            Implements IEquatable(Of Attributes)
            Implements IEquivatable(Of Attributes)
            Public Sub New()
            End Sub
            Friend Sub New(renderEnvironment As Rhino.Render.RenderEnvironment)
                MyBase.New(DirectCast(renderEnvironment, RenderContent))
            End Sub

            Public Shadows Property RenderEnvironment As RenderEnvironment
                Get
                    Return DirectCast(RenderContent, RenderEnvironment)
                End Get
                Set(value As RenderEnvironment)
                    RenderContent = value
                End Set
            End Property

            ''' <summary>
            ''' IEquatable equality uses the default equivalence, not reference identity.
            ''' </summary>
            Private Overloads Function Equals1(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
                Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
            End Function

            ''' <summary>
            ''' If the argument is not an Attributes, TryCast turns it into Nothing before it
            ''' reaches Equivalents.
            ''' </summary>
            Protected Overrides Function [Equals](other As Object, comparer As IEqualityComparer) As Boolean
                Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
            End Function

            Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
                Return MyBase.Equivalents(other, comparer)
            End Function

            Private Overloads Function Equivalents1(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
                Return Equivalents(other, comparer)
            End Function

            ''' <summary>
            ''' Wraps a clone, so the new model data does not share this Attributes object.
            ''' </summary>
            Public Overrides Function ToModelData() As ModelData
                Return New ModelRenderEnvironment(DirectCast(Clone(), Attributes))
            End Function

            Public Overrides Function ToString() As String
                ' Prints <None> for the Unset marker by comparing Id with Unset's Id.
                Return If(Id = ModelRenderEnvironment.Unset.Id, "<None>", MyBase.ToString())
            End Function

            Public Overloads Shared Widening Operator CType(path As String) As Attributes
                ' Only Path is set and RenderEnvironment stays empty. Converting such content back
                ' to Rhino therefore uses the Default environment.
                Return If(path Is Nothing, Nothing, New Attributes() With {.Path = CType(path, ModelContentName)})
            End Operator

            ''' <summary>
            ''' Each channel is cast to Single with no rescaling.
            ''' </summary>
            Private Shared Function ToColor4f(rgba As Rhino.Display.ColorRGBA) As Rhino.Display.Color4f
                Return New Rhino.Display.Color4f(CSng(rgba.R), CSng(rgba.G), CSng(rgba.B), CSng(rgba.A))
            End Function

            ''' <summary>
            ''' Creates a new basic environment. Its background-color field is set to the colour and
            ''' its background-projection to spherical.
            ''' </summary>
            Friend Overloads Shared Function From(color As Rhino.Display.ColorRGBA) As Attributes
                Dim environment = DirectCast(RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.BasicEnvironmentType), RenderEnvironment)
                environment.Fields.Set("background-color", ToColor4f(color))
                environment.Fields.Set("background-projection", "spherical")
                Return New Attributes(environment)
            End Function

            Friend Overloads Shared Function From(renderEnvironment As RenderEnvironment, Optional document As RhinoDoc = Nothing) As Attributes
                If renderEnvironment Is Nothing Then Return Nothing
                Dim contentPath As String = Nothing
                Dim contentNotes As String = Nothing
                Dim contentTags As String = Nothing
                ' DuplicateContent replaces the argument with the environment it returns and fills
                ' in path, notes and tags. These are stored next to that environment.
                renderEnvironment = DuplicateContent(renderEnvironment, contentPath, contentNotes, contentTags)
                Return New Attributes() With {._Path = CType(contentPath, ModelContentName), .Notes = contentNotes, .Tags = CType(contentTags, ModelTags), .RenderEnvironment = renderEnvironment}
            End Function
        End Class
        ''' <summary>
        ''' Pushes ModelRenderEnvironment values into a document's RenderEnvironments table.
        ''' </summary>
        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderEnvironment, RenderEnvironment)
            Public Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return ContentType.RenderEnvironments
                End Get
            End Property
            ''' <summary>
            ''' With Find permission, the environment is first located by runtime id, then by the
            ''' first name equal to the path. Without Find, a new unique numbered name is made
            ''' instead. Add then creates the environment if none was found, and Modify updates an
            ''' existing one.
            ''' </summary>
            Protected Overrides Function SubPushContent(modelContent As ModelRenderEnvironment, context As PushContentContext, ByRef externalId As String) As Boolean
                If modelContent.Id = ModelRenderEnvironment.Unset.Id Then
                    externalId = $"{{{modelContent.Id}}}"
                    Return True
                End If
                Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)
                ' Locating by runtime id only applies when the batch for render environments is
                ' the default one.
                Dim locate = context.Permisions.HasFlag(PushContentPermissions.Locate) AndAlso context.Batch(ContentType).IsDefault
                Dim path = context.Path(modelContent)
                Dim runtimeId As Guid? = If(Not locate, Nothing, modelContent.RuntimeId(context.Target))
                Dim environment As RenderEnvironment = Nothing
                If context.Permisions.HasFlag(PushContentPermissions.Find) Then
                    If runtimeId.HasValue Then
                        ' A located but empty runtime id cannot match anything, so the push fails.
                        If runtimeId.Value = Guid.Empty Then Return False
                        environment = context.Target.RenderEnvironments.Find(runtimeId.Value)
                    End If
                    If environment Is Nothing Then
                        ' With no path there is no name to match, so the push fails.
                        If path.IsDefaultOrEmpty Then Return False
                        environment = context.Target.RenderEnvironments.FirstOrDefault(Function(x) x.Name = path)
                    End If
                Else
                    path = If(path.IsDefaultOrEmpty, CType("Environment", ModelContentName), path)
                    ' Example: if "Environment" and "Environment (1)" exist, i reaches 2 and the
                    ' name becomes "Environment (2)". The suffix is added even when the bare name
                    ' is free. Names are compared with ModelContentName.Comparer, and a Nothing
                    ' name counts as empty.
                    Dim i As Integer = 0, uniqueName As String
                    Dim uniqueNames = New HashSet(Of String)(context.Target.RenderEnvironments.Select(Function(x) If(x.Name, String.Empty)), ModelContentName.Comparer)
                    Do
                        i += 1
                        uniqueName = $"{path} ({i})"
                    Loop While uniqueNames.Contains(uniqueName)
                    path = CType(uniqueName, ModelContentName)
                End If
                ' A newly added environment is built from this content, so the later modify step
                ' is skipped for it.
                If environment Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
                    environment = modelContent.ToRenderEnvironment(Nothing)
                    If runtimeId.HasValue Then
                        environment.Id = runtimeId.Value
                    End If
                    environment.Name = CType(path, String)
                    SubTrackContent(environment, context.TrackingId)
                    If Not context.Target.RenderEnvironments.Add(environment) Then
                        Return context.Error("Failed to add")
                    End If
                    modify = False
                End If
                If environment IsNot Nothing AndAlso modify Then
                    ' Reference content cannot be changed. A primary push reports an error; a
                    ' non-primary push leaves the environment as it is.
                    If environment.IsReference() Then
                        If context.Primary Then
                            Return context.Error("Reference content is read-only")
                        End If
                    Else
                        ' Environments tracked under this push's TrackingId are compared with
                        ' DefaultEquivalence, others with AlikeEquivalence. ReplaceContent is only
                        ' called when the two differ.
                        Dim cmp = If(IsContentTracked(environment, context.TrackingId), EquivalenceComparisons.DefaultEquivalence, EquivalenceComparisons.AlikeEquivalence)
                        If Not cmp.Equivalents(modelContent.Attribs, CType(environment, ModelRenderEnvironment).Attribs) AndAlso Not ReplaceContent(environment, modelContent.Attribs.RenderEnvironment, modelContent, CType(path, String)) Then
                            Return context.Error("Failed to modify")
                        End If
                    End If
                End If
                ' When nothing was found or added, externalId becomes "{}" and the method returns
                ' False.
                externalId = $"{{{environment?.Id}}}"
                Return environment IsNot Nothing
            End Function
        End Class
    End Class
End Namespace
