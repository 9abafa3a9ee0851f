' Represents Rhino viewports as Grasshopper model data and writes that data back into a Rhino
' document. Each viewport value holds an attributes object with user text, a view projection and a
' display mode. These attributes are compared by equivalence, serialized as chunks, and built from
' a live RhinoViewport by dispatching on its viewport type. For standard model views, a content
' enabler finds, creates or renames a RhinoView, applies the attributes only when they differ, and
' returns the main viewport id as the external id. Content tracking keys are kept as a user string
' on each view's main viewport.
Imports GH_IO.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Display

Namespace Grasshopper.Rhinoceros.Display

  ''' <summary>
  ''' Standard modeling viewport
  ''' </summary>
  <TypeName("Model Viewport")>
  <TypeDescription("Standard modeling viewport")>
  Public NotInheritable Class ModelStandardViewport
    Inherits ModelViewport

    ''' <summary>
    ''' Attributes of a standard modeling viewport
    ''' </summary>
    Public Class Attributes
      Inherits ModelViewport.Attributes
      Implements IEquatable(Of ModelStandardViewport.Attributes), IEquivatable(Of ModelStandardViewport.Attributes)

      ''' <inheritdoc/>
      Public Overrides Function ToDetails() As String

        Dim members As New List(Of String)

        Return String.Join(Environment.NewLine,
          From x In members
          Where Not String.IsNullOrWhiteSpace(x)
          Select $"  {x}")
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        Return MyBase.GetHashCode(comparer) Xor
               comparer.GetHashCode(Me.View) Xor
               comparer.GetHashCode(Me.DisplayMode)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' A non-matching type becomes Nothing through TryCast, and the equality comparer is
        ' adapted to the equivalence comparer used by Equivalents.
        Return Equivalents(TryCast(other, ModelStandardViewport.Attributes), comparer.AsEquivalenceComparer())
      End Function

      Private Function ModelStandardViewport_Equivalents(other As ModelStandardViewport.Attributes) As Boolean Implements IEquatable(Of ModelStandardViewport.Attributes).Equals
        ' Plain IEquatable equality uses the default equivalence rules, so it agrees with the
        ' comparer-based path.
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Determines whether two instances have equivalent values
      ''' </summary>
      Friend Overloads Function Equivalents(other As ModelStandardViewport.Attributes, comparer As IEquivalenceComparer) As Boolean
        ' The checks short-circuit in order: base members first, then view projection, then
        ' display mode.
        Return MyBase.Equivalents(other, comparer) AndAlso
        comparer.Equivalents(Of ModelView)(Me.View, other.View) AndAlso
        comparer.Equivalents(Of ModelDisplayMode)(Me.DisplayMode, other.DisplayMode)
      End Function

#Region "Clone"

      ''' <summary>
      ''' Explicit IEquivatable implementation that forwards to the Friend overload, so both
      ''' interfaces share one comparison.
      ''' </summary>
      Private Function ModelStandardViewport_Equivalents(other As ModelStandardViewport.Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of ModelStandardViewport.Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function

      Public Overrides Function ToModelData() As ModelData
        ' The override makes cloned or edited standard attributes rebuild a ModelStandardViewport
        ' rather than the base ModelViewport.
        Return New ModelStandardViewport(Me)
      End Function

#End Region

      ''' <summary>
      ''' Initializes a new instance from the specified parameters
      ''' </summary>
      ''' <param name="rhinoViewport"></param>
      ''' <param name="document">The parent document of <paramref name="rhinoViewport"/> or
      ''' <c>Nothing</c> to use the active document</param>
      ''' <returns></returns>
      Friend Overloads Shared Function From(rhinoViewport As RhinoViewport,
                                             Optional document As RhinoDoc = Nothing) As ModelStandardViewport.Attributes
        ' A null viewport yields Nothing instead of an exception, and the widening operators rely
        ' on this.
        If rhinoViewport Is Nothing Then Return Nothing

        document = If(rhinoViewport.ParentView?.Document, document)

        ' Only viewports that belong to a view and are of Model type qualify; a page viewport or a
        ' detached viewport yields Nothing.
        If rhinoViewport.ParentView Is Nothing OrElse
          Not rhinoViewport.ViewportType = ViewportType.Model Then
          Return Nothing
        End If

        ' Path comes from the viewport name. When the viewport has no user strings, the shared
        ' Empty user text is used instead of building an empty collection.
        Return New ModelStandardViewport.Attributes() With
              {
                .Path = rhinoViewport.Name,
                .UserText = If(rhinoViewport.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(rhinoViewport.GetUserStrings())),
                .DisplayMode = rhinoViewport.DisplayMode,
                .View = New ModelView(rhinoViewport)
              }
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' The base class writes every persisted field, so this level adds nothing after it
        ' succeeds.
        If Not MyBase.WriteData(writer) Then Return False
        Return True
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Reading mirrors WriteData and keeps only the base result.
        If Not MyBase.ReadData(reader) Then Return False
        Return True
      End Function

    End Class


    ''' <summary>
    ''' Content enabler for standard model views, registered for RhinoView content through
    ''' SharedContentEnabler below.
    ''' </summary>
    Friend NotInheritable Class ModelContentEnabler
      Inherits ModelViewport.ModelContentEnabler(Of ModelStandardViewport, RhinoView)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Viewports
        End Get
      End Property

      ''' <inheritdoc/>
      Protected Overrides Function SubPushContent(modelContent As ModelStandardViewport, context As PushContentContext, ByRef externalId As String) As Boolean
        '' Access
        Dim editPermitted As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)

        '' Target
        Dim viewName = modelContent.Path

        '' Lookup by id
        Dim existingId As Guid? = modelContent.RuntimeId(context.Target)

        '' Get runtime view
        Dim targetView As RhinoView = Nothing
        ' With Find permission the view is looked up, by runtime id when editing is allowed and an
        ' id exists, otherwise by the viewport name. Without Find permission only creation is
        ' possible, so a unique name is prepared instead.
        If context.Permisions.HasFlag(PushContentPermissions.Find) Then
          '' Find from specified ID argument
          If editPermitted AndAlso existingId.HasValue Then
            If existingId.Value = Guid.Empty Then Return False '' This content has already encountered a creation error
            ' Views.Find may return Nothing; that falls through to the Add step when Add
            ' permission is present.
            targetView = context.Target.Views.Find(existingId.Value)

            '' Find by path
          Else
            ' An unnamed viewport can't be found by path, so the push fails instead of matching an
            ' arbitrary view.
            If viewName.IsDefaultOrEmpty Then Return False
            ' Only the first standard view whose main viewport has this exact name is taken; any
            ' duplicates after it are ignored.
            targetView = (From x In context.Target.Views.GetStandardRhinoViews
                          Where x.MainViewport.Name = viewName
                          ).FirstOrDefault()
          End If

          '' Creation permitted only
        Else

          ' Unnamed content falls back to the base name "Viewport" before the numeric suffix is
          ' appended.
          viewName = If(viewName.IsDefaultOrEmpty, "Viewport", viewName)

          '' Append a suffix to ensure uniqueness
          Dim index As Integer = 0
          ' Existing names go into a set built with the content-name comparer, so the uniqueness
          ' test follows the same name rules as other model content.
          Dim views = context.Target.Views.GetStandardRhinoViews()
          Dim paths = New HashSet(Of String)((From x In views Select x.MainViewport.Name), ModelContentName.Comparer)
          Dim newPath As String = Nothing
          ' A suffix is always added, even when the base name is free. For example, with "Viewport
          ' (1)" already present, index 1 collides, index 2 gives "Viewport (2)", and the loop
          ' stops there.
          Do
            index += 1
            newPath = $"{viewName} ({index})"
          Loop While paths.Contains(newPath)
          viewName = newPath
        End If

        '' Add the view
        If targetView Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
          ' The active view is captured before Add and restored after it, so creating a view does
          ' not leave the new view active.
          Dim activeView = context.Target.Views.ActiveView
          Dim createdView As RhinoView = context.Target.Views.Add(
            viewName, DefinedViewportProjection.Perspective, New System.Drawing.Rectangle(0, 0, 1000, 1000), True)
          ' A failed creation aborts the push without producing an external id.
          If createdView Is Nothing Then
            Return False
          Else
            ' A view this call created may always be configured, even when the context lacks
            ' Modify permission.
            editPermitted = True
            context.Target.Views.ActiveView = activeView
          End If
          ' The tracking id is stored on the new view's main viewport user strings by
          ' SubTrackContent, which lets later pushes recognise the view.
          TrackContent(createdView, context.TrackingId)
          targetView = createdView
        End If

        ' Only the primary context applies attributes; other contexts just resolve or create the
        ' view and report its id.
        If context.Primary Then

          If targetView IsNot Nothing Then

            If editPermitted Then

              ' The viewport converts through the widening operator from RhinoViewport. With a
              ' parent document, that operator looks up the manifest reference and throws
              ' InvalidCastException if none exists.
              Dim standardViewport As RhinoViewport = targetView.MainViewport

              '' Do not modify the view if the source data has not changed
              If Not EquivalenceComparisons.AlikeEquivalence.Equivalents(modelContent.Attribs, CType(standardViewport, ModelStandardViewport).Attribs) Then

                '' Assign path name of view
                standardViewport.Name = viewName

                '' Only set view projection if supplied to avoid overriding viewports purposely initialized after creation
                If modelContent.View IsNot Nothing Then
                  ' The ViewportInfo is disposed right after the projection is copied into the
                  ' viewport.
                  Using info = modelContent.View.ToViewportInfo
                    standardViewport.SetViewProjection(info, True)
                  End Using
                End If

                '' Assign display mode
                If modelContent.DisplayMode IsNot Nothing Then
                  ' When the display mode reference can't be pushed into the target document, the
                  ' viewport falls back to the Wireframe display mode.
                  standardViewport.DisplayMode = If(ModelDisplayMode.PushReference(context, modelContent.DisplayMode),
                  DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId))
                End If

                '' Assign user text
                If Not modelContent.UserText.IsDefault Then
                  ' User text is applied only when it is set. Default user text leaves the
                  ' viewport's existing strings as they are.
                  standardViewport.SetUserStrings(CType(modelContent.UserText, IEnumerable(Of KeyValuePair(Of String, String))))
                End If

              End If
            End If
          End If
        End If

        '' Assign runtimeId
        externalId = If(targetView Is Nothing, Guid.Empty, targetView.MainViewport.Id).ToString

        ' The push still succeeds when no view was found or created, and the external id is then
        ' the string form of Guid.Empty.
        Return True
      End Function

    End Class


    ''' <summary>
    ''' Shared default attributes used by the parameterless and id-only constructors.
    ''' </summary>
    Shared ReadOnly _DefaultAttribs As New Attributes

    ''' <summary>
    ''' The enabler is registered for RhinoView content once, when the type is first used, and the
    ''' same instance is returned by ContentEnabler.
    ''' </summary>
    Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RhinoView), New ModelContentEnabler())

    ''' <summary>
    ''' Returns a clone, so callers can edit the attributes without touching the Attribs held by
    ''' this instance.
    ''' </summary>
    Public Shadows Function ToAttributes() As ModelStandardViewport.Attributes
      Return CType(Me.Attribs.Clone, ModelStandardViewport.Attributes)
    End Function

    ''' <summary>
    ''' Narrows the base Attribs to the standard attributes type. This assumes the instance was
    ''' built with ModelStandardViewport.Attributes or the defaults above.
    ''' </summary>
    Protected Shadows Property Attribs As ModelStandardViewport.Attributes
      Get
        Return CType(MyBase.Attribs, ModelStandardViewport.Attributes)
      End Get
      Set(value As ModelStandardViewport.Attributes)
        MyBase.Attribs = value
      End Set
    End Property

    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property

    Public Overrides ReadOnly Property ViewportType As ViewportType
      Get
        Return ViewportType.Model
      End Get
    End Property

    Public Overrides ReadOnly Property Space As ActiveSpace
      Get
        Return ActiveSpace.ModelSpace
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new empty instance
    ''' </summary>
    Public Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance from the specified values
    ''' </summary>
    ''' <param name="attributes"></param>
    Public Sub New(attributes As ModelStandardViewport.Attributes)
      MyBase.New(attributes)
    End Sub

    ''' <summary>
    ''' Initializes a new instance from the specified viewport
    ''' </summary>
    ''' <param name="viewport"></param>
    Public Sub New(viewport As RhinoViewport)
      MyBase.New(Attributes.From(viewport))
    End Sub

    ''' <summary>
    ''' Creates a value that refers to runtime content by id while carrying default attributes.
    ''' </summary>
    Public Sub New(id As Guid)
      MyBase.New(_DefaultAttribs, id)
    End Sub

    Public Shared Function Cast(data As Object) As ModelStandardViewport
      ' Delegates to the generic ModelContent cast, parameterized by this attributes type and this
      ' value type.
      Return ModelContent.Cast(Of ModelStandardViewport.Attributes, ModelStandardViewport)(data)
    End Function

    Public Shared Widening Operator CType(attributes As Attributes) As ModelStandardViewport
      ' Null attributes give a null value rather than an empty viewport.
      Return If(attributes Is Nothing, Nothing, New ModelStandardViewport(attributes))
    End Operator

    Public Shared Widening Operator CType(viewport As RhinoViewport) As ModelStandardViewport
      If viewport Is Nothing Then Return Nothing

      ' A viewport without a parent view or document can't be resolved through the manifest. It is
      ' instead rebuilt from its own attributes, which is Nothing for a non-model viewport.
      Dim document As RhinoDoc = viewport.ParentView?.Document
      If document Is Nothing Then Return Attributes.From(viewport)

      Dim reference As ModelStandardViewport = Nothing
      ' Inside a document the existing manifest reference is returned, so conversions of the same
      ' viewport share one value; a missing reference throws.
      If Not ModelManifest.TryGetReference(Of ModelStandardViewport)(document, viewport.Id, reference) Then
        Throw New InvalidCastException($"{viewport.Id} not found")
      End If

      Return reference
    End Operator

    ''' <summary>
    ''' Resolves a value to a live model RhinoView in the target document and returns Nothing on
    ''' every failure path.
    ''' </summary>
    Friend Overloads Shared Function PushReference(context As PushContentContext,
                                                  value As ModelStandardViewport) As RhinoView
      If value Is Nothing Then Return Nothing

      ' Referenced data that is not loaded yet is pulled from the target first; if that pull
      ' fails, nothing is resolved.
      If Not value.IsReferencedDataLoaded AndAlso
        Not SharedContentEnabler.PullReference(value, context.Target) Then
        Return Nothing
      End If

      Dim externalId As String = Nothing
      Dim lookupId As Guid
      ' The external id written by SubPushContent is the main viewport id as a string, so it is
      ' parsed back to a Guid for the view lookup.
      If context.Reference(value, externalId) AndAlso
        Guid.TryParse(externalId, lookupId) Then
        Dim foundView As RhinoView = context.Target.Views.Find(lookupId)
        ' A found view whose main viewport is not a model viewport, such as a page, is rejected.
        If foundView IsNot Nothing AndAlso foundView.MainViewport.ViewportType = ViewportType.Model Then
          Return foundView
        End If
      End If

      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property
  End Class


  ''' <summary>
  ''' Viewport
  ''' </summary>
  <TypeName("Viewport")>
  <TypeDescription("Viewport")>
  Public Class ModelViewport
    Inherits ModelContent
    Implements IGH_BakeAwareData, IGH_UserTextHolder


    ''' <summary>
    ''' Attributes of a viewport
    ''' </summary>
    Public Class Attributes
      Inherits ModelContent.Attributes
      Implements IEquatable(Of ModelViewport.Attributes), IEquivatable(Of ModelViewport.Attributes)

#Region "Properties"

      ''' <summary>
      ''' User text of the viewport
      ''' </summary>
      Public Property UserText As ModelUserText

      ''' <summary>
      ''' The view projection of the viewport
      ''' </summary>
      Public Property View As ModelView

      ''' <summary>
      ''' The display mode of the viewport
      ''' </summary>
      Public Property DisplayMode As ModelDisplayMode


#End Region


      ''' <inheritdoc/>
      Public Overrides Function ToDetails() As String

        ' One line per set member, each indented by two spaces; user text is not listed. For
        ' example, a View with no DisplayMode gives the single line "  View = " followed by the
        ' view text.
        Dim members As New List(Of String)
        If Me.View IsNot Nothing Then members.Add($"View = {Me.View}")
        If Me.DisplayMode IsNot Nothing Then members.Add($"Display Mode = {Me.DisplayMode.DisplayName}")

        Return String.Join(Environment.NewLine,
          From x In members
          Where Not String.IsNullOrWhiteSpace(x)
          Select $"  {x}")
      End Function


      ''' <inheritdoc/>
      Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
        ' The hash combines the base hash with every member that Equivalents compares.
        Return MyBase.GetHashCode(comparer) Xor
              comparer.GetHashCode(Me.UserText) Xor
              comparer.GetHashCode(Me.View) Xor
              comparer.GetHashCode(Me.DisplayMode)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
        ' A non-viewport argument becomes Nothing through TryCast before the equivalence check.
        Return Equivalents(TryCast(other, ModelViewport.Attributes), comparer.AsEquivalenceComparer())
      End Function

      Private Function ModelViewport_Equivalents(other As ModelViewport.Attributes) As Boolean Implements IEquatable(Of ModelViewport.Attributes).Equals
        Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
      End Function

      ''' <summary>
      ''' Determines whether two instances have equivalent values
      ''' </summary>
      Friend Overloads Function Equivalents(other As ModelViewport.Attributes, comparer As IEquivalenceComparer) As Boolean
        ' User text is compared with Equals rather than Equivalents, so it must match exactly
        ' under the comparer's equality.
        Return MyBase.Equivalents(other, comparer) AndAlso
        comparer.Equivalents(Of ModelView)(Me.View, other.View) AndAlso
        comparer.Equivalents(Of ModelDisplayMode)(Me.DisplayMode, other.DisplayMode) AndAlso
        comparer.Equals(Me.UserText, other.UserText)
      End Function

      Private Function ModelViewport_Equivalents(other As ModelViewport.Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of ModelViewport.Attributes).Equivalents
        Return Me.Equivalents(other, comparer)
      End Function


      ''' <summary>
      ''' The base type builds a base viewport value. Subclasses override this to build their own viewport
      ''' type.
      ''' </summary>
      Public Overrides Function ToModelData() As ModelData
        ' The base builds a plain ModelViewport; ModelStandardViewport.Attributes overrides this
        ' so round trips keep the concrete type.
        Return New ModelViewport(Me)
      End Function


      ''' <summary>
      ''' Initializes a new instance from the specified parameters
      ''' </summary>
      ''' <param name="rhinoViewport"></param>
      ''' <param name="document">The parent document of <paramref name="rhinoViewport"/> or
      ''' <c>Nothing</c> to use the active document</param>
      ''' <returns></returns>
      Friend Overloads Shared Function From(rhinoViewport As RhinoViewport,
                                             Optional document As RhinoDoc = Nothing) As Attributes
        ' Dispatches on the viewport type to the matching subtype factory. Any type other than
        ' Model or Page gives Nothing.
        If rhinoViewport Is Nothing Then Return Nothing

        Dim viewportAttributes As ModelViewport.Attributes = Nothing
        Select Case rhinoViewport.ViewportType
          Case ViewportType.Model
            viewportAttributes = ModelStandardViewport.Attributes.From(rhinoViewport, document)
          Case ViewportType.Page
            viewportAttributes = ModelPageViewport.Attributes.From(rhinoViewport, document)
        End Select

        Return viewportAttributes
      End Function


      ''' <inheritdoc/>
      Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
        ' Chunk names must match those used in ReadData. UserText and View are written as chunks,
        ' while DisplayMode is written as a plain value.
        If Not MyBase.WriteData(writer) Then Return False
        ModelData.WriteChunk(writer, "UserText", Me.UserText)
        ModelData.WriteChunk(writer, "View", Me.View)
        ModelData.Write(writer, "DisplayMode", Me.DisplayMode)
        Return True
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
        ' Each member is read from the same key it was written under, after the base data has
        ' loaded successfully.
        If Not MyBase.ReadData(reader) Then Return False
        ModelData.ReadChunk(reader, "UserText", Me.UserText)
        ModelData.ReadChunk(reader, "View", Me.View)
        ModelData.Read(reader, "DisplayMode", Me.DisplayMode)
        Return True
      End Function

    End Class

    ''' <summary>
    ''' Generic enabler that keeps a view's tracking key as a user string on its main viewport, so
    ''' the key is stored with the view itself.
    ''' </summary>
    Friend Class ModelContentEnabler(Of T As ModelViewport, TContent As RhinoView)
      Inherits ModelContent.ModelContentEnabler(Of T, TContent)

      Public Overrides ReadOnly Property ContentType As ContentType
        Get
          Return ContentType.Viewports
        End Get
      End Property

      ''' <summary>
      ''' The key is the shared tracking key with a leading dot, and it is computed once per closed
      ''' generic type.
      ''' </summary>
      Public Shared Shadows ReadOnly Property TrackingKeyField As String = $".{Global.Grasshopper.Rhinoceros.ModelContentEnabler.TrackingKeyField}"

      Protected Function IsContentTracked(content As TContent) As Boolean
        ' A view counts as tracked when the user string exists, whatever its value.
        Return content.MainViewport.GetUserString(TrackingKeyField) IsNot Nothing
      End Function

      Friend Overloads Function IsContentTracked(content As TContent, key As String) As Boolean
        ' Key matching ignores case under the invariant culture.
        Return String.Equals(content.MainViewport.GetUserString(TrackingKeyField), key, StringComparison.InvariantCultureIgnoreCase)
      End Function

      ''' <inheritdoc/>
      Protected Overrides Function SubTryGetTrackInfo(content As TContent, ByRef key As String) As Boolean
        ' The key is Nothing for untracked views, which makes the method return False.
        key = content.MainViewport.GetUserString(TrackingKeyField)
        Return key IsNot Nothing
      End Function

      ''' <inheritdoc/>
      Protected Overrides Sub SubTrackContent(content As TContent, key As String)
        ' Passing Nothing removes tracking by deleting the user string instead of storing an empty
        ' value.
        If key IsNot Nothing Then
          content.MainViewport.SetUserString(TrackingKeyField, key)
        Else
          content.MainViewport.DeleteUserString(TrackingKeyField)
        End If
      End Sub
    End Class


    ''' <summary>
    ''' Default attributes for base viewport values, kept apart from the ones used by the standard
    ''' subtype.
    ''' </summary>
    Shared ReadOnly _DefaultAttribs As New Attributes

    Public Shared Widening Operator CType(attributes As Attributes) As ModelViewport
      Return If(attributes Is Nothing, Nothing, New ModelViewport(attributes))
    End Operator


    Public Shared Widening Operator CType(viewport As RhinoViewport) As ModelViewport
      ' The factory result is widened through the Attributes operator above. The value is a base
      ' ModelViewport wrapping the type-specific attributes, or Nothing for unsupported viewport
      ' types.
      Return Attributes.From(viewport)
    End Operator


    ''' <summary>
    ''' Returns a clone so that edits don't affect this value.
    ''' </summary>
    Public Function ToAttributes() As ModelViewport.Attributes
      Return CType(Me.Attribs.Clone, ModelViewport.Attributes)
    End Function

    Protected Shadows Property Attribs As ModelViewport.Attributes
      Get
        Return CType(MyBase.Attribs, ModelViewport.Attributes)
      End Get
      Set(value As ModelViewport.Attributes)
        MyBase.Attribs = value
      End Set
    End Property


    Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
      Get
        Return _DefaultAttribs
      End Get
    End Property


    ''' <summary>
    ''' Overridable so subtypes can report their own viewport type and active space; the base
    ''' reports a model viewport.
    ''' </summary>
    Public Overridable ReadOnly Property ViewportType As ViewportType
      Get
        Return ViewportType.Model
      End Get
    End Property


    Public Overridable ReadOnly Property Space As ActiveSpace
      Get
        Return ActiveSpace.ModelSpace
      End Get
    End Property


    ''' <summary>
    ''' The view projection of the viewport
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property View As ModelView
      Get
        ' View, DisplayMode and UserText read straight from the held attributes and may be Nothing
        ' when they were never set.
        Return Me.Attribs.View
      End Get
    End Property


    ''' <summary>
    ''' The display mode of the viewport
    ''' </summary>
    Public ReadOnly Property DisplayMode As ModelDisplayMode
      Get
        Return Me.Attribs.DisplayMode
      End Get
    End Property

    Public ReadOnly Property UserText As ModelUserText Implements IGH_UserTextHolder.UserText
      Get
        Return Me.Attribs.UserText
      End Get
    End Property

    Private Function IGH_UserTextHolder_SetUserText(newUserText As ModelUserText) As IGH_UserTextHolder Implements IGH_UserTextHolder.SetUserText
      ' Equal user text returns this same instance. Otherwise the attributes are cloned, updated
      ' and rebuilt through ToModelData, so the concrete subtype is kept.
      If newUserText = Me.UserText Then Return Me

      Dim modelAttributes As ModelViewport.Attributes = Me.ToAttributes
      modelAttributes.UserText = newUserText
      Return CType(modelAttributes.ToModelData(), IGH_UserTextHolder)
    End Function


    ''' <summary>
    ''' Initializes a new empty instance
    ''' </summary>
    Protected Friend Sub New()
      MyBase.New(_DefaultAttribs)
    End Sub

    ''' <summary>
    ''' Initializes a new instance from the specified values
    ''' </summary>
    ''' <param name="attributes"></param>
    Protected Friend Sub New(attributes As ModelViewport.Attributes)
      MyBase.New(attributes)
    End Sub


    Protected Friend Sub New(attributes As ModelViewport.Attributes, id As Guid)
      MyBase.New(attributes, id)
    End Sub


    ''' <summary>
    ''' Built through the Attributes widening operator, with an empty runtime id. Unset aliases this
    ''' same instance.
    ''' </summary>
    Friend Shared ReadOnly Property ModelSpace As ModelViewport = New ModelViewport.Attributes With {.RuntimeId = Guid.Empty}

    Public Shared ReadOnly Property Unset As ModelViewport = ModelSpace


    Private Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
      ' Invalid values are baked only when the user settings allow baking invalid objects of this
      ' type name.
      If Not Me.IsValid AndAlso
        Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then
        Return False
      End If

      Dim bakeContext = PushContentContext.Bake.Content(doc, att)
      Dim id As String = Nothing
      ' On success the pushed external id, the main viewport id, is parsed into obj_guid. The
      ' result is True only when that id is not empty.
      If Me.PushContent(bakeContext, id) Then obj_guid = Guid.Parse(id)
      Return obj_guid <> Guid.Empty
    End Function

    Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))
      ' Only a value bound to runtime content reports a reference; unbound values add nothing.
      If Attribs.RuntimeId.HasValue Then references.Add(Attribs.RuntimeId.Value)
    End Sub

    ''' <summary>
    ''' Unlike the standard overload, this neither pulls unloaded data nor checks the viewport type
    ''' of the found view.
    ''' </summary>
    Friend Shared Function PushReference(context As PushContentContext,
                                                  value As ModelViewport) As RhinoView
      If value Is Nothing Then Return Nothing

      Dim externalId As String = Nothing
      Dim lookupId As Guid
      If context.Reference(value, externalId) AndAlso
        Guid.TryParse(externalId, lookupId) Then
        Return context.Target.Views.Find(lookupId)
      End If

      Return Nothing
    End Function

    Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
      Get
        Return SharedContentEnabler
      End Get
    End Property

    ''' <summary>
    ''' Base enabler instance used by plain ModelViewport values.
    ''' </summary>
    Shared ReadOnly SharedContentEnabler As ModelContentEnabler(Of ModelViewport, RhinoView) = New ModelContentEnabler(Of ModelViewport, RhinoView)
  End Class
End Namespace
