' Represents a Rhino standard modeling viewport as model content and pushes that content back into
' a document's views. Attributes.From reads the viewport's name, user strings, camera,
' construction plane and display mode. The constructors and widening operators build instances
' from attributes, from a live viewport or from an id. The nested ModelContentEnabler is
' registered once for RhinoView. It locates a matching view by tracked runtime id or by name, or
' adds a new one under a unique name. On a primary push with modify rights, it copies the
' attributes onto the view's main viewport.
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports Rhino.DocObjects
Imports System.Drawing

Namespace Grasshopper.Rhinoceros.Display


    ''' <summary>
    ''' Represents a standard viewport in Rhino document.
    ''' </summary>
    <TypeName("Standard Viewport")>
    <TypeDescription("Standard modeling viewport")>
    Public NotInheritable Class ModelStandardViewport
        Inherits ModelSpaceViewport

#Region "Attributes"
        ''' <summary>
        ''' One shared default instance, used by the parameterless and Guid constructors and
        ''' returned by DefaultAttributes, so every default-built viewport starts from the same
        ''' attributes object.
        ''' </summary>
        Shared ReadOnly _DefaultAttribs As New Attributes

        ''' <summary>
        ''' Attributes describing <see cref="ModelStandardViewport"/>.
        ''' This class cannot be inherited.
        ''' </summary>
        Public NotInheritable Shadows Class Attributes
            Inherits ModelSpaceViewport.Attributes
            Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

            ''' <summary>
            ''' Initializes a new instance of the <see cref="Attributes"/> class.
            ''' </summary>
            Public Sub New()

            End Sub

            ''' <inheritdoc/>
            Public Overrides Function ToDetails() As String
                ' The list gets no entries here, so the join yields an empty string; any non-blank
                ' entry would be placed on its own line with two leading spaces.
                Dim details As New List(Of String)

                Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
            End Function

            ''' <inheritdoc/>
            Protected Overrides Function GetHashCode(ByVal comparer As IEqualityComparer) As Integer
                ' Delegates to the base hash because Equivalents adds no fields of its own, which
                ' keeps hashing consistent with equality.
                Return MyBase.GetHashCode(comparer)
            End Function

            ''' <inheritdoc/>
            Protected Overrides Function Equals(ByVal other As Object, ByVal comparer As IEqualityComparer) As Boolean
                ' TryCast turns an object of any other type into Nothing before comparing, and the
                ' standard comparer is adapted into an equivalence comparer.
                Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
            End Function

            ''' <inheritdoc/>
            Private Function IEquatable_Equals(ByVal other As Attributes) As Boolean Implements IEquatable(Of ModelStandardViewport.Attributes).Equals
                ' Strongly typed equality uses the default equivalence rules.
                Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
            End Function

            ''' <inheritdoc/>
            Friend Overloads Function Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean
                ' This type declares no extra state, so equivalence is decided entirely by the
                ' inherited attribute comparison.
                Return MyBase.Equivalents(other, comparer)
            End Function

            ''' <inheritdoc/>
            Private Function IEquivatable_Equivalents(ByVal other As Attributes, ByVal comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
                Return Equivalents(other, comparer)
            End Function

            ''' <inheritdoc/>
            Public Overrides Function ToModelData() As ModelData
                ' Wraps this attributes instance in a new viewport content object.
                Return New ModelStandardViewport(Me)
            End Function

            ''' <summary>
            ''' Initializes new <see cref="Attributes"/>.
            ''' </summary>
            ''' <param name="rhinoViewport">The viewport from which to create new attributes.</param>
            ''' <param name="document">The owning document.</param>
            ''' <returns>The newly created attributes if succeeded; null otherwise.</returns>
            Friend Shared Function From(ByVal rhinoViewport As RhinoViewport, Optional ByVal document As RhinoDoc = Nothing) As Attributes
                ' Returns Nothing in three cases: a null viewport, a viewport without a parent
                ' view, or a viewport that is not a standard modeling viewport.
                If rhinoViewport Is Nothing Then
                    Return Nothing
                ElseIf rhinoViewport.ParentView Is Nothing Then
                    Return Nothing
                Else
                    Dim rhinoView As RhinoView = rhinoViewport.ParentView
                    ' Only standard modeling viewports qualify; page and detail viewports fall out
                    ' here with Nothing.
                    If rhinoView Is Nothing OrElse rhinoViewport.ViewportType <> ViewportType.StandardModelingViewport Then Return Nothing

                    ' UserText uses the shared Empty value when the viewport has no user strings.
                    ' View and ConstructionPlane both carry the viewport Id as ReferenceID, so
                    ' they stay tied to their source viewport.
                    Return New Attributes() With {
                        .Path = rhinoViewport.Name,
                        .UserText = If(rhinoViewport.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(rhinoViewport.GetUserStrings)),
                        .View = New ModelView(rhinoView) With {.ReferenceID = rhinoViewport.Id},
                        .ConstructionPlane = New ModelConstructionPlane(rhinoViewport) With {.ReferenceID = rhinoViewport.Id},
                        .DisplayMode = CType(rhinoViewport.DisplayMode, ModelDisplayMode)
                    }
                End If
            End Function

            ''' <summary>
            ''' Only inherited data is written; this type has no extra fields to persist, and
            ''' ReadData mirrors it.
            ''' </summary>
            Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
                If Not MyBase.WriteData(writer) Then Return False

                Return True
            End Function

            ''' <summary>
            ''' Reading stays symmetric with WriteData, so a stream written by this type round-trips
            ''' through the base reader.
            ''' </summary>
            Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
                If Not MyBase.ReadData(reader) Then Return False

                Return True
            End Function

        End Class
#End Region

#Region "Methods"

        '''' <inheritdoc/>
        Public Function ToAttributes() As Attributes
            ' Returns a clone, so callers cannot mutate the attributes held by this instance.
            Return CType(Attribs.Clone, Attributes)
        End Function

#End Region

#Region "Properties"

        '''' <inheritdoc/>
        Protected Shadows Property Attribs As Attributes
            Get
                ' The cast relies on this type's constructors passing only this nested Attributes
                ' type to the base.
                Return CType(MyBase.Attribs, Attributes)
            End Get
            Set(value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property

        ''' <inheritdoc/>
        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                ' Supplies the shared defaults to the base class.
                Return _DefaultAttribs
            End Get
        End Property

        ''' <inheritdoc/>
        Public Overrides ReadOnly Property ViewportType As ViewportType
            Get
                ' Fixed, since this type only ever wraps standard modeling viewports.
                Return ViewportType.StandardModelingViewport
            End Get
        End Property

        ''' <inheritdoc/>
        Public Overrides ReadOnly Property Space As ActiveSpace
            Get
                Return ActiveSpace.ModelSpace
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ModelStandardViewport"/> class with default settings.
        ''' </summary>
        Public Sub New()
            ' Starts from the shared default attributes.
            MyBase.New(_DefaultAttribs)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ModelStandardViewport"/> class.
        ''' </summary>
        ''' <param name="attributes">The attributes to apply.</param>
        Public Sub New(attributes As Attributes)
            MyBase.New(attributes)
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ModelStandardViewport"/> class.
        ''' </summary>
        ''' <param name="viewport">The viewport from which to create a new <see cref="ModelStandardViewport"/>.</param>
        Public Sub New(viewport As RhinoViewport)
            ' Snapshots the viewport through Attributes.From, which gives Nothing for non-standard
            ' or parentless viewports.
            MyBase.New(Attributes.From(viewport))
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ModelStandardViewport"/> class.
        ''' </summary>
        ''' <param name="id">The Id by which to reference existing content.</param>
        Public Sub New(id As Guid)
            ' Keeps default attributes and records the id used to reference existing content.
            MyBase.New(_DefaultAttribs, id)
        End Sub

#End Region

#Region "Interop"
        ''' <summary>
        ''' Casts an object to a <see cref="ModelStandardViewport"/>.
        ''' </summary>
        ''' <param name="data">The object to cast.</param>
        Public Shared Shadows Function Cast(data As Object) As ModelStandardViewport
            ' A RhinoView goes through the general cast, and TryCast yields Nothing if the result
            ' is some other content type. Any other input is cast through this type's Attributes.
            If TypeOf data Is RhinoView Then
                Return TryCast(ModelContent.Cast(data), ModelStandardViewport)
            Else
                Return ModelContent.Cast(Of Attributes, ModelStandardViewport)(data)
            End If
        End Function

        ''' <summary>
        ''' Converts <see cref="Attributes"/> to a <see cref="ModelStandardViewport"/>.
        ''' </summary>
        Public Shared Widening Operator CType(attributes As Attributes) As ModelStandardViewport
            ' A null attributes value maps to Nothing instead of throwing.
            Return If(attributes Is Nothing, Nothing, New ModelStandardViewport(attributes))
        End Operator

        ''' <summary>
        ''' Converts a <see cref="RhinoViewport"/> to a <see cref="ModelStandardViewport"/>.
        ''' </summary>
        Public Shared Widening Operator CType(viewport As RhinoViewport) As ModelStandardViewport
            ' A null viewport maps to Nothing.
            If viewport Is Nothing Then Return Nothing
            ' Other viewport types are rejected with InvalidCastException rather than converted.
            If viewport.ViewportType <> ViewportType.StandardModelingViewport Then Throw New InvalidCastException
            Dim activeDoc As RhinoDoc = viewport.ParentView?.Document
            ' With no owning document, the viewport is only snapshotted, through Attributes.From
            ' and the attributes conversion above.
            If activeDoc Is Nothing Then Return Attributes.From(viewport)
            Dim modelContent As ModelStandardViewport = Nothing
            ' With a document, the content must already be registered in the manifest under the
            ' viewport Id; otherwise the cast throws with that Id in the message.
            If Not ModelManifest.TryGetReference(Of ModelStandardViewport)(activeDoc, viewport.Id, modelContent) Then Throw New InvalidCastException($"{viewport.Id} not found")
            Return modelContent
        End Operator

        ''' <summary>
        ''' Resolves content to a standard view that already exists in the target document.
        ''' Referenced data is pulled first if not yet loaded. The result is Nothing when loading
        ''' fails, no reference id exists, the id is not a Guid, no view matches, or the view is not
        ''' a standard modeling one.
        ''' </summary>
        Friend Shared Function PushReference(context As PushContentContext, value As ModelStandardViewport) As RhinoView
            If value Is Nothing Then
                Return Nothing
            ElseIf Not value.IsReferencedDataLoaded AndAlso Not SharedContentEnabler.PullReference(value, context.Target) Then
                Return Nothing
            End If
            Dim valueId As String = Nothing
            Dim valueGuid As Guid
            If context.Reference(value, valueId) AndAlso Guid.TryParse(valueId, valueGuid) Then
                Dim existing As RhinoView = context.Target.Views.Find(valueGuid)
                If existing IsNot Nothing AndAlso existing.MainViewport.ViewportType = ViewportType.StandardModelingViewport Then Return existing
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Created and registered for RhinoView once, when the type initializes, and shared by
        ''' every instance through ContentEnabler.
        ''' </summary>
        Friend Shared ReadOnly SharedContentEnabler As ModelContentEnabler = Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(RhinoView), New ModelContentEnabler())

        Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
            Get
                Return SharedContentEnabler
            End Get
        End Property

        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelViewport.ModelContentEnabler(Of ModelStandardViewport, RhinoView)

            ''' <inheritdoc/>
            Public Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return ContentType.Viewports
                End Get
            End Property

            ''' <summary>
            ''' Finds or creates the target view, optionally rewrites its main viewport, and reports
            ''' the viewport Id through externalId. It returns True only when a target view ends up
            ''' resolved.
            ''' </summary>
            Protected Overrides Function SubPushContent(modelContent As ModelStandardViewport, context As PushContentContext, ByRef externalId As String) As Boolean
                ' Modify permission sets the starting value; a view created below is always
                ' modifiable.
                Dim canModify As Boolean = context.Permisions.HasFlag(PushContentPermissions.Modify)
                Dim path As ModelContentName = modelContent.Path

                Dim targetBatchId As Guid?
                With context.Batch(ContentType)
                    ' In the default batch, the content's runtime id in the target is used for
                    ' lookup. Any other batch leaves it empty, so the search goes by name only.
                    targetBatchId = If(.IsDefault, modelContent.RuntimeId(context.Target), New Guid?)
                End With

                Dim targetContent As RhinoView = Nothing
                If context.Permisions.HasFlag(PushContentPermissions.Find) Then
                    'locate the content
                    'Using following strategy for locating the existing content:
                    'First search for the previously tracked content by the Rhino(!). If failed,
                    'search by the name and type of this instance.
                    If targetBatchId.HasValue Then
                        ' An empty tracked id aborts the push instead of falling back to a name
                        ' search.
                        If targetBatchId.Value = Guid.Empty Then Return False
                        targetContent = context.Target.Views.Find(targetBatchId.Value)
                    End If
                    If targetContent Is Nothing Then
                        ' Without a usable name, there is nothing to match, so the push fails.
                        If path.IsDefaultOrEmpty Then Return False
                        targetContent = context.Target.Views.GetStandardRhinoViews.FirstOrDefault(Function(x) x.MainViewport.Name = path)
                    End If
                Else
                    'add content
                    path = If(path.IsDefaultOrEmpty, CType("Viewport", ModelContentName), path)
                    'add number to make name unique
                    Dim offset As Integer = 0
                    Dim buffer As String
                    ' Existing standard view names, compared with ModelContentName.Comparer,
                    ' decide the suffix, and one is always appended. Example: if "Viewport (1)"
                    ' and "Viewport (2)" exist, offset runs 1, 2, 3 and the path becomes "Viewport
                    ' (3)".
                    With New HashSet(Of String)(context.Target.Views.GetStandardRhinoViews.Select(Function(x) x.MainViewport.Name), ModelContentName.Comparer)
                        Do
                            offset += 1
                            buffer = String.Format("{0} ({1})", path, offset)
                        Loop While .Contains(buffer)
                        path = CType(buffer, ModelContentName)
                    End With
                End If

                ' A view is added when nothing was found and Add is permitted, which covers both a
                ' failed search and add mode.
                If targetContent Is Nothing AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then
                    Dim activeView As RhinoView = context.Target.Views.ActiveView
                    ' A new floating perspective view is created at a fixed 1000 by 1000
                    ' rectangle, titled with the unique path.
                    targetContent = context.Target.Views.Add(CType(path, String), DefinedViewportProjection.Perspective, New System.Drawing.Rectangle(0, 0, 1000, 1000), True)
                    If targetContent Is Nothing Then Return False
                    canModify = True
                    ' Restores the previously active view, so the added view does not stay active.
                    context.Target.Views.ActiveView = activeView
                    ' Tracking under the context's tracking id lets later pushes find this view by
                    ' runtime id.
                    TrackContent(targetContent, context.TrackingId)
                End If

                ' Only the primary push writes attributes; other pushes just resolve the view.
                If context.Primary AndAlso targetContent IsNot Nothing Then
                    If canModify Then
                        'modify attributes
                        With targetContent.MainViewport
                            ' Everything is skipped when the stored and current attributes are
                            ' alike. Reading the current attributes goes through the RhinoViewport
                            ' conversion, which needs the viewport in the manifest and throws
                            ' otherwise.
                            If Not EquivalenceComparisons.AlikeEquivalence.Equivalents(Of Attributes)(modelContent.Attribs, CType(targetContent.MainViewport, ModelStandardViewport).Attribs) Then
                                .Name = CType(path, String)

                                If modelContent.View IsNot Nothing Then
                                    Using vpi As ViewportInfo = modelContent.View.ToViewportInfo
                                        ' The stored camera is refitted to the target's actual
                                        ' screen bounds and aspect, so the view is not distorted.
                                        vpi.SetScreenPort(.Bounds)
                                        vpi.FrustumAspect = .ScreenPortAspect

                                        ' The projection is unlocked just long enough to apply the
                                        ' camera, then its lock state is restored.
                                        Dim lockState As Boolean = .LockedProjection
                                        .LockedProjection = False
                                        .SetViewProjection(vpi, True)
                                        .LockedProjection = lockState
                                    End Using
                                End If

                                If modelContent.DisplayMode IsNot Nothing Then
                                    ' Falls back to the Wireframe mode when the referenced display
                                    ' mode cannot be resolved in the target.
                                    .DisplayMode = If(ModelDisplayMode.PushReference(context, modelContent.DisplayMode), DisplayModeDescription.GetDisplayMode(DisplayModeDescription.WireframeId))
                                End If

                                If modelContent.ConstructionPlane IsNot Nothing Then
                                    Dim cp As ConstructionPlane = .GetConstructionPlane
                                    ' The target's current plane serves as the base for the stored
                                    ' plane, and it is set only when the result differs.
                                    Dim ncp As ConstructionPlane = modelContent.ConstructionPlane.ToConstructionPlane(.GetConstructionPlane)

                                    If Not ModelConstructionPlane.Equals(ncp, cp) Then
                                        .SetConstructionPlane(ncp)
                                    End If
                                End If

                                ' Default user text leaves the viewport's existing user strings
                                ' untouched.
                                If Not modelContent.UserText.IsDefault Then
                                    .SetUserStrings(modelContent.UserText)
                                End If
                            End If
                        End With
                    End If
                End If

                ' The Id is wrapped in braces; with no target view, this gives "{}".
                externalId = $"{{{targetContent?.MainViewport.Id}}}"

                Return targetContent IsNot Nothing
            End Function

        End Class
#End Region

    End Class

End Namespace
