#If (RHINO_SDK) Then
Imports Rhino
Imports Rhino.Collections
Imports Rhino.Display
Imports Rhino.DocObjects
Imports Rhino.Render
Imports Rhino.Runtime
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence

Namespace Grasshopper.Rhinoceros.Render

  ''' <summary>
  ''' Represents a Rhino Model Environment
  ''' </summary>
  <Kernel.Types.TypeName("Model Environment")>
  <Kernel.Types.TypeDescription("Rhino model environment")> _
  Public NotInheritable Class ModelRenderEnvironment
    Inherits ModelRenderContent
    Implements IGH_BakeAwareData

#Region "Attributes"
    ''' <summary>
    ''' Holds ModelRenderEnvironment attributes
    ''' </summary>
    Public Shadows Class Attributes
      Inherits ModelRenderContent.Attributes
      Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "Public Interface"
      ''' <summary>
      ''' Initializes a new instance of the <see cref="Attributes" /> class.
      ''' </summary>
      Public Sub New()
        MyBase.New()
      End Sub

      Friend Sub New(renderEnvironment As Rhino.Render.RenderEnvironment)
        MyBase.New(renderEnvironment)
      End Sub

      ''' <summary>
      ''' Rhino shared RenderEnvironment
      ''' </summary>
      Public Overloads Property RenderEnvironment() As Rhino.Render.RenderEnvironment
        Get
          Return DirectCast(MyBase.RenderContent, Rhino.Render.RenderEnvironment)
        End Get
        Set(value As Rhino.Render.RenderEnvironment)
          MyBase.RenderContent = value
        End Set
      End Property
#End Region

#Region "Privates"
      ''' <summary>
      ''' Checks equivalency with another instance
      ''' </summary>
      ''' <param name="other">Object to compare with this instance</param>
      Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
        Return Me.Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Checks equivalency with another instance
      ''' </summary>
      ''' <param name="other">Object to compare with this instance</param>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        Return Me.Equivalents(TryCast(other, ModelRenderEnvironment.Attributes), _
                              EquivalenceComparisons.AsEquivalenceComparer(comparer))
      End Function

      ''' <summary>
      ''' Checks equivalency with another instance
      ''' </summary>
      ''' <param name="other">Instance of other to compare to this instance</param>
      Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean
        Return MyBase.Equivalents(other, comparer)
      End Function

      ''' <summary>
      ''' Checks equivalency with another instance
      ''' </summary>
      ''' <param name="other">Instance of other to compare to this instance</param>
      Private Function IEquivatable_Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function
#End Region

#Region "Base implementations"
      ''' <summary>
      ''' Creates a model content reference
      ''' </summary>
      ''' <returns>A new ModelContent instance</returns>
      Public Overrides Function ToModelData() As ModelData
        ' The attributes are cloned so the new value does not share them with this instance.
        Return New ModelRenderEnvironment(DirectCast(Me.Clone(), ModelRenderEnvironment.Attributes))
      End Function

      ''' <summary>
      ''' Representitive string for the ModelContent instance.
      ''' </summary>
      Public Overrides Function ToString() As String
        ' This covers both Unset and Default, since they are one instance.
        If Me.Id = ModelRenderEnvironment.Unset.Id Then Return "<None>"
        Return MyBase.ToString
      End Function

      ''' <summary>
      ''' Implicit conversion from a content path to ModelRenderEnvironment.Attributes.
      ''' </summary>
      ''' <param name="path">Rhino content path of the environment.</param>
      ''' <returns>New ModelRenderEnvironment.Attributes.</returns>
      Public Overloads Shared Widening Operator CType(path As String) As ModelRenderEnvironment.Attributes
        ' A null path yields Nothing, so the string conversions below pass Nothing through.
        Return If(path Is Nothing, Nothing, New Attributes() With {.Path = path})
      End Operator

      Private Shared Function ToColor4f(rgba As ColorRGBA) As Color4f
        Return New Color4f(CSng(rgba.R), CSng(rgba.G), CSng(rgba.B), CSng(rgba.A))
      End Function

      Friend Overloads Shared Function From(color As ColorRGBA) As ModelRenderEnvironment.Attributes
        ' The simulated environment only carries the background colour and is disposed once the
        ' basic environment has been built from it.
        Using env = New Rhino.Render.SimulatedEnvironment() With {.BackgroundColor = CType(color, System.Drawing.Color)}
          Dim re As Rhino.Render.RenderEnvironment = Rhino.Render.RenderEnvironment.NewBasicEnvironment(env)
          Return New ModelRenderEnvironment.Attributes(re)
        End Using
      End Function

      Friend Overloads Shared Function From(renderEnvironment As Rhino.Render.RenderEnvironment, Optional document As RhinoDoc = Nothing) As ModelRenderEnvironment.Attributes
        If renderEnvironment Is Nothing Then Return Nothing
        ' The attributes keep the passed environment itself alongside its name, notes and tags.
        Return New ModelRenderEnvironment.Attributes() With {
          .Path = renderEnvironment.Name,
          .Notes = renderEnvironment.Notes,
          .Tags = renderEnvironment.Tags,
          .RenderEnvironment = renderEnvironment
        }
      End Function
#End Region

    End Class

#End Region

    ''' <summary>
    ''' Default attributes for RenderEnvironments
    ''' </summary>
    Private Shared ReadOnly _DefaultAttribs As New ModelRenderEnvironment.Attributes()

    ''' <summary>
    ''' The default value has an empty runtime id, and Unset is the same instance. Attributes with
    ''' its Id print as "&lt;None&gt;", and pushing it writes nothing.
    ''' </summary>
    Private Shared ReadOnly _Default As ModelRenderEnvironment = New ModelRenderEnvironment.Attributes() With {.RuntimeId = CType(Guid.Empty, ModelContentId)}

    Private Shared ReadOnly _Unset As ModelRenderEnvironment = [Default]

#Region "Public Interface"
    ''' <summary>
    ''' Create a clone of the Attributes for this instance
    ''' </summary>
    ''' <returns>A new instance of ModelRenderEnvironment.Attributes</returns>
    Public Overloads Function ToAttributes() As ModelRenderEnvironment.Attributes
      ' A clone is returned so callers cannot alter this instance's attributes.
      Return DirectCast(Me.Attribs.Clone(), ModelRenderEnvironment.Attributes)
    End Function

    Shadows Protected Property Attribs() As ModelRenderEnvironment.Attributes
      Get
        Return DirectCast(MyBase.Attribs, ModelRenderEnvironment.Attributes)
      End Get
      Set(ByVal value As ModelRenderEnvironment.Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    ''' <summary>
    ''' The default attributes for this instance type
    ''' </summary>
    ''' <value>The default attributes for this ModelData type</value>
    Protected Overrides ReadOnly Property DefaultAttributes() As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    Public Sub New(attributes As ModelRenderEnvironment.Attributes)
      MyBase.New(attributes)
    End Sub

    Public Sub New(renderEnvironment As Rhino.Render.RenderEnvironment)
      MyBase.New(ModelRenderEnvironment.Attributes.From(renderEnvironment))
    End Sub

    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

#End Region

#Region "Statics"
    Friend Shared Shadows ReadOnly Property [Default] As ModelRenderEnvironment
      Get
        Return ModelRenderEnvironment._Default
      End Get
    End Property

    Friend Shared Shadows ReadOnly Property Unset As ModelRenderEnvironment
      Get
        Return ModelRenderEnvironment._Unset
      End Get
    End Property

    ''' <summary>
    ''' Implicit conversion from Attributes to ModelRenderEnvironment.
    ''' </summary>
    ''' <param name="attributes">Attributes to convert.</param>
    ''' <returns>New ModelRenderEnvironment.</returns>
    Public Overloads Shared Widening Operator CType(attributes As ModelRenderEnvironment.Attributes) As ModelRenderEnvironment
      Return If(attributes Is Nothing, Nothing, New ModelRenderEnvironment(attributes))
    End Operator

    ''' <summary>
    ''' Implicit conversion from content path to ModelRenderEnvironment.
    ''' </summary>
    ''' <param name="path">Path to convert.</param>
    ''' <returns>New ModelRenderEnvironment.</returns>
    Public Overloads Shared Widening Operator CType(path As String) As ModelRenderEnvironment
      Return CType(CType(path, ModelRenderEnvironment.Attributes), ModelRenderEnvironment)
    End Operator

    Public Overloads Shared Widening Operator CType(rgba As ColorRGBA) As ModelRenderEnvironment
      Return CType(ModelRenderEnvironment.Attributes.From(rgba), ModelRenderEnvironment)
    End Operator

    Public Overloads Shared Widening Operator CType(renderEnvironment As Rhino.Render.RenderEnvironment) As ModelRenderEnvironment
      If renderEnvironment Is Nothing Then Return Nothing
      ' Reference environments and those with no owning document are wrapped directly.
      ' Document-owned ones must already be in the manifest, or this conversion throws
      ' InvalidCastException.
      If renderEnvironment.IsReference Then
        Return CType(ModelRenderEnvironment.Attributes.From(renderEnvironment), ModelRenderEnvironment)
      End If
      Dim rdoc As RhinoDoc = renderEnvironment.DocumentOwner
      If rdoc Is Nothing Then
        Return CType(ModelRenderEnvironment.Attributes.From(renderEnvironment), ModelRenderEnvironment)
      End If

      Dim entry As ModelRenderEnvironment = Nothing
      If Not ModelManifest.TryGetReference(Of ModelRenderEnvironment)(rdoc, renderEnvironment.Id, entry) Then
        Throw New InvalidCastException(String.Format("{0} not found", renderEnvironment.Id))
      End If
      Return entry
    End Operator

    Friend Function AsRenderEnvironment() As Rhino.Render.RenderEnvironment
      Return If(attribs.RenderEnvironment, Unset.Attribs.RenderEnvironment)
    End Function

    Friend Function ToRenderEnvironment(Optional target As Rhino.Render.RenderEnvironment = Nothing) As Rhino.Render.RenderEnvironment
      Dim source = AsRenderEnvironment()

      ' With no target, the source is copied, or a basic environment is created when there is no
      ' source to copy. A given target has its content replaced by the source.
      If target Is Nothing Then
        target = CType(source?.MakeCopy(), Rhino.Render.RenderEnvironment)
        If target Is Nothing Then
          target = CType(RenderContentType.NewContentFromTypeId(ContentUuids.BasicEnvironmentType), Rhino.Render.RenderEnvironment)
        End If
      Else
        If source IsNot Nothing Then target.Replace(source)
      End If

      ' The name is always overwritten by Path. Notes and tags are only overwritten when set.
      target.Name = Path
      If Notes IsNot Nothing Then target.Notes = Notes
      If Not Tags.IsDefault Then target.Tags = Tags

      Return target
    End Function

    Public Shared Shadows Function Cast(source As Object) As ModelRenderEnvironment
      Dim value As ModelRenderEnvironment = ModelContent.Cast(Of ModelRenderEnvironment.Attributes, ModelRenderEnvironment)(source)
      If value IsNot Nothing Then Return value
      ' Colours become basic environments with that colour as background.
      If source IsNot Nothing AndAlso GetType(Kernel.Types.GH_Colour).IsAssignableFrom(source.GetType()) Then
        Return CType(Attributes.From(CType(DirectCast(source, Kernel.Types.GH_Colour).Value, ColorRGBA)), ModelRenderEnvironment)
      End If
      Return Nothing
    End Function
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property TypeName As String
      Get
        Dim content_name As String = Attribs.RenderContent?.TypeName
        ' A content type name X gives "Render X". With no content, or an empty name, the base type
        ' name is used.
        Return If(String.IsNullOrEmpty(content_name), MyBase.TypeName, $"Render {content_name}")
      End Get
    End Property
#End Region

#Region "Baking"
    ''' <summary>
    ''' Called by Grasshopper when attempting to bake this instance.
    ''' </summary>
    ''' <param name="doc">Document that the geometry will be added to</param>
    ''' <param name="att">Attributes that define the properties that the geometry should get</param>
    ''' <param name="obj_guid">If successful; the id of the new object</param>
    ''' <returns>True on success, false on failure.</returns>
    Private Function Bake(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid values are only baked if the user agrees.
      If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(Me.TypeName.ToLowerInvariant) Then Return False

      Dim ctxt = PushContentContext.Bake.Content(doc, att)
      Dim refid As String = Nothing
      If ModelContentExtension.PushContent(Me, ctxt, refid) Then obj_guid = Guid.Parse(refid)
      ' Success is judged by the id alone, so a push that reports no id counts as failure.
      Return obj_guid <> Guid.Empty
    End Function
#End Region

#Region "ModelContent overrides"
    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Only a runtime id is reported. Content without one adds nothing to the set.
      If Me.Attribs.RuntimeId.HasValue Then references.Add(Me.Attribs.RuntimeId.Value)
    End Sub
#End Region

#Region "Privates"
    ''' <summary>
    ''' The enabler is registered once for RenderEnvironment when this type is first initialised.
    ''' </summary>
    Shared ReadOnly SharedContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler = _
      Grasshopper.Rhinoceros.ModelContentEnabler.Add(GetType(Rhino.Render.RenderEnvironment), New ModelContentEnabler)

    Friend Shared Function PushReference(context As PushContentContext, value As ModelRenderEnvironment) As ModelRenderEnvironment
      Dim externalId As String = Nothing
      Dim result As Guid
      If value Is Nothing OrElse Not context.Reference(value, externalId) OrElse Not Guid.TryParse(externalId, result) Then Return Nothing
      ' The found environment goes through the RenderEnvironment conversion above, which throws if
      ' it is document-owned but missing from the manifest.
      Return CType(context.Target.RenderEnvironments.Find(result), ModelRenderEnvironment)
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
#End Region

#Region "Content Enabler"
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelRenderContent.ModelContentEnabler(Of ModelRenderEnvironment, Rhino.Render.RenderEnvironment)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return Grasshopper.Rhinoceros.ContentType.RenderEnvironments
        End Get
      End Property

      Protected Overrides Function SubPushContent(modelContent As ModelRenderEnvironment, context As PushContentContext, ByRef externalId As String) As Boolean

        ' The default environment is never written to the document. Pushing it succeeds at once
        ' and reports its own id as the external id.
        If modelContent.Id = ModelRenderEnvironment.Default.Id Then
          externalId = modelContent.Id.ToString()
          Return True
        End If

        ' Modify may be cleared below once a new environment has been added.
        Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)

        ' get or create the model path
        Dim path = context.Batch(modelContent.Path)

        '== we need a rendercontent to push the data into - try to find it first == 
        ' primary, existing ModelContent always looks first in Runtimeid (avoiding name lookup)
        ' When we locate content we also check if the request is marked as the primary with modifiable content (that is not in a text stream)
        ' if the find is successful with a targetted instance, then we do not attempt to find again as we want to
        ' preserve the icoming non-content stream path and id. The receiver can handle mismatching content Id or Names 
        Dim targetId = modelContent.RuntimeId(context.Target)
        Dim target As Rhino.Render.RenderEnvironment = Nothing
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          If modify AndAlso targetId IsNot Nothing Then
            ' A modifying push with an empty runtime id fails rather than falling back to a name
            ' lookup.
            If targetId.Value = Guid.Empty Then Return False
            target = context.Target.RenderEnvironments.Find(targetId.Value)
          Else
            If path.IsDefaultOrEmpty Then Return False
            ' This lookup matches names with plain "=", not with ModelContentName.Comparer as the
            ' new-name search does.
            target = context.Target.RenderEnvironments.FirstOrDefault(Function(x) x.Name = path)
          End If
        Else
          ' When Find is not allowed, a new name is always generated, even if the requested one is
          ' free. Numbering starts at 1: with "Sky" and "Sky (1)" present, a push of "Sky" becomes
          ' "Sky (2)". An empty path falls back to "Environment".
          path = If(path.IsDefaultOrEmpty, CType("Environment", ModelContentName), path)

          ' The model path is already fully resolved - need a new name for target content
          Dim index As Integer = 0
          Dim newname As String
          ' Existing names are compared with ModelContentName.Comparer, and unnamed environments
          ' count as the empty string.
          Dim materialnames = New HashSet(Of String)((From x In context.Target.RenderEnvironments Select If(x.Name, String.Empty)), ModelContentName.Comparer)
          Do
            index += 1
            newname = $"{path} ({index})"

          Loop While materialnames.Contains(newname)
          path = newname
        End If

        If target Is Nothing Then
          If context.Permisions.HasFlag(PushContentPermissions.Add) Then
            ' Passing Nothing makes ToRenderEnvironment build a new environment. Its id and name
            ' are then overwritten before it is tracked and added.
            target = modelContent.ToRenderEnvironment(target)
            If targetId IsNot Nothing Then target.Id = targetId.Value
            target.Name = path
            TrackContent(target, context.TrackingId)

            If Not context.Target.RenderEnvironments.Add(target) Then Return False
            ' Freshly added content already holds the pushed definition, so it must not be
            ' replaced again below.
            modify = False
          End If
        End If

        If target IsNot Nothing Then
          If modify Then
            ' Reference environments are never modified. For a primary push that is a failure;
            ' otherwise the existing id is still reported.
            If target.IsReference Then
              If context.Primary Then
                Return False
              End If

            Else
              Dim tracked = IsContentTracked(target, context.TrackingId)

              ' Every change up to EndChange, including the rename, is grouped into one program
              ' change. No return exits between the two calls.
              target.BeginChange(RenderContent.ChangeContexts.Program)

              ' Tracked content is replaced wholesale and unset notes or tags are cleared.
              ' Untracked content goes through ToRenderEnvironment, which keeps the target's notes
              ' and tags when these are unset.
              If tracked Then
                ' Models own the content
                ' Path can change
                ' Id will never change
                ' otherwise the content is replaced with the new definition
                target.Replace(modelContent.AsRenderEnvironment())
                target.Notes = If(modelContent.Notes, String.Empty)
                target.Tags = If(modelContent.Tags.IsDefault, ModelTags.Empty, modelContent.Tags)

              Else
                ' target may be a Modified version of non-Rhino content 
                target = modelContent.ToRenderEnvironment(target)
              End If

              ' Always set the new name
              target.Name = path

              target.EndChange()
            End If
          End If

        End If

        ' A null external id goes with a False result when no environment was found or added.
        externalId = target?.Id.ToString()
        Return target IsNot Nothing
      End Function
    End Class
#End Region

  End Class

End Namespace
#End If
