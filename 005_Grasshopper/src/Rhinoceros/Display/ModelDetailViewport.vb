' Wraps a detail viewport that belongs to a Rhino page view as Grasshopper model data. The nested
' Attributes class captures the viewport's name, user text, view, construction plane and display
' mode, and leaves equality, hashing and serialization to the space-viewport base attributes.
' Converting from a RhinoViewport either builds a detached object from those attributes or, when
' the viewport has a document, looks up its registered reference in ModelManifest. One shared
' ModelContentEnabler resolves references: it reads the GH_DetailView geometry of the matching
' model object and copies its attributes back into the referencing instance.
Imports System.Collections.Generic
Imports System.Linq

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Display
Imports System.Collections

Namespace Grasshopper.Rhinoceros.Display
''' <summary>
    ''' Represents a wrapper class for <see cref="Rhino.Display.RhinoViewport"/> 
    ''' having <see cref="ViewportType"/> value <see cref="ViewportType.DetailViewport"/>.
    ''' </summary>
    <TypeName("Detail Viewport")>
    <TypeDescription("Page detail viewport")>
    Public NotInheritable Class ModelDetailViewport : Inherits ModelSpaceViewport

        ''' <summary>
        ''' Represents an immutable object that stores <see cref="ModelDetailViewport"/> attributes,
        ''' and which can be used to construct new <see cref="ModelDetailViewport"/> instances. 
        ''' </summary>
        Public NotInheritable Class Attributes : Inherits ModelSpaceViewport.Attributes
            Implements IEquatable(Of Attributes)
            Implements IEquivatable(Of Attributes)

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Keeps only non-blank entries, indents each by two spaces and joins them with
            ''' newlines. Since no entries are added here, the result is an empty string.
            ''' </summary>
            Public Overrides Function ToDetails() As String
                Dim details As New List(Of String)
                Return String.Join(Environment.NewLine, details.Where(
                    Function(x)
                        Return Not String.IsNullOrWhiteSpace(x)
                    End Function
                ).Select(
                    Function(x)
                        Return "  " + x
                    End Function
                ))
            End Function

            ''' <summary>
            ''' The hash comes entirely from the base, which keeps it consistent with Equivalents,
            ''' since that also compares only base fields.
            ''' </summary>
            Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
                Return MyBase.GetHashCode(comparer)
            End Function

            ''' <summary>
            ''' A non-Attributes argument becomes Nothing before reaching Equivalents, and the
            ''' comparer is adapted into an equivalence comparer.
            ''' </summary>
            Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
                Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
            End Function

            ''' <summary>
            ''' Plain equality is equivalence under the default comparison.
            ''' </summary>
            Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
                Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
            End Function

            Friend Overloads Function Equivalents(other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
                Return MyBase.Equivalents(other, comparer)
            End Function

            ''' <summary>
            ''' Wraps these attributes in a new detail viewport instance.
            ''' </summary>
            Public Overrides Function ToModelData() As ModelData
                Return New ModelDetailViewport(Me)
            End Function

            ''' <summary>
            ''' Returns Nothing for a missing viewport, for one not hosted in a RhinoPageView, and
            ''' for one whose type is not DetailViewport. User text is ModelUserText.Empty when the
            ''' viewport has no user strings; otherwise it is built from GetUserStrings.
            ''' </summary>
            Friend Shared Shadows Function From(rhinoViewport As RhinoViewport, Optional document As RhinoDoc = Nothing) As Attributes
                If rhinoViewport Is Nothing Then Return Nothing
                If TypeOf rhinoViewport.ParentView IsNot RhinoPageView OrElse rhinoViewport.ViewportType <> ViewportType.DetailViewport Then Return Nothing
                Return New Attributes With {
                    .Path = rhinoViewport.Name,
                    .UserText = If(rhinoViewport.UserStringCount = 0, ModelUserText.Empty, New ModelUserText(rhinoViewport.GetUserStrings())),
                    .View = New ModelView(rhinoViewport),
                    .ConstructionPlane = New ModelConstructionPlane(rhinoViewport),
                    .DisplayMode = rhinoViewport.DisplayMode
                }
            End Function

            ''' <summary>
            ''' No detail-specific data is stored here, and a base failure is passed on as False.
            ''' </summary>
            Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
                If Not MyBase.WriteData(writer) Then Return False
                Return True
            End Function

            Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
                If Not MyBase.ReadData(reader) Then Return False
                Return True
            End Function
        End Class

#Region " Properties "

        ''' <summary>
        ''' Gets a default instance of <see cref="ModelDetailViewport.Attributes"/> to serve as a basis for new documents.
        ''' </summary>
        Private Shared ReadOnly _DefaultAttribs As New Attributes

        ''' <summary>
        ''' Gets a value representing a <see cref="ModelContentEnabler"/> that is shared state 
        ''' for all <see cref="ModelContent"/> instances of type <typeparamref name="ModelDetailViewport"/>.
        ''' </summary>
        Friend Shared ReadOnly SharedContentEnabler As New ModelDetailViewport.ModelContentEnabler()

#End Region

        ''' <summary>
        ''' Returns a clone of the attributes, cast to the detail-specific type.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return CType(Attribs.Clone(), Attributes)
        End Function

        ''' <summary>
        ''' Gives typed access to the base attribute storage. The getter's cast relies on the base
        ''' always holding a ModelDetailViewport.Attributes.
        ''' </summary>
        Protected Shadows Property Attribs As Attributes
            Get
                Return CType(MyBase.Attribs, Attributes)
            End Get
            Set(value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property

        ''' <summary>
        ''' The same shared default is also used by the parameterless constructor and the id
        ''' constructor.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                Return _DefaultAttribs
            End Get
        End Property

        Public Overrides ReadOnly Property ViewportType As ViewportType
            Get
                Return ViewportType.DetailViewport
            End Get
        End Property

        Public Sub New()
            MyBase.New(_DefaultAttribs)
        End Sub

        Public Sub New(attributes As Attributes)
            MyBase.New(attributes)
        End Sub

        ''' <summary>
        ''' The base receives Nothing when the viewport is not a detail of a page view, because
        ''' Attributes.From rejects it.
        ''' </summary>
        Public Sub New(viewport As RhinoViewport)
            MyBase.New(Attributes.From(viewport))
        End Sub

        ''' <summary>
        ''' Pairs the default attributes with the given id.
        ''' </summary>
        Public Sub New(id As Guid)
            MyBase.New(_DefaultAttribs, id)
        End Sub

        ''' <summary>
        ''' A RhinoView goes through the general cast and yields Nothing if the result is not a
        ''' detail viewport. All other data go through the typed cast keyed on Attributes.
        ''' </summary>
        Public Overloads Shared Function Cast(data As Object) As ModelDetailViewport
            If TypeOf data Is RhinoView Then
                Return TryCast(ModelContent.Cast(data), ModelDetailViewport)
            End If
            Return ModelContent.Cast(Of Attributes, ModelDetailViewport)(data)
        End Function

        ''' <summary>
        ''' Nothing converts to Nothing.
        ''' </summary>
        Public Shared Widening Operator CType(attributes As Attributes) As ModelDetailViewport
            Return If(attributes Is Nothing, Nothing, New ModelDetailViewport(attributes))
        End Operator

        ''' <summary>
        ''' Non-detail viewports throw. Without a document, the result is a detached instance made
        ''' by Attributes.From and the Attributes conversion, which is Nothing for viewports outside
        ''' a page view. With a document, the registered reference is returned, and an unregistered
        ''' viewport throws with its id.
        ''' </summary>
        Public Shared Widening Operator CType(viewport As RhinoViewport) As ModelDetailViewport
            If viewport Is Nothing Then Return Nothing
            If viewport.ViewportType <> ViewportType.DetailViewport Then Throw New InvalidCastException()
            Dim document = viewport.ParentView?.Document

            If document Is Nothing Then Return Attributes.From(viewport)

            Dim value As ModelDetailViewport = Nothing
            If ModelManifest.TryGetReferenceOfViewport(document, viewport, value) Then Return value

            Throw New InvalidCastException(String.Format("{0} not found", viewport.Id))
        End Operator

        ''' <summary>
        ''' Every instance returns the same enabler, so this state is shared across the whole type.
        ''' </summary>
        Friend Overrides ReadOnly Property ContentEnabler As Grasshopper.Rhinoceros.ModelContentEnabler
            Get
                Return SharedContentEnabler
            End Get
        End Property

        ''' <summary>
        ''' Represents a ModelContentEnabler utility class that holds the shared state for a content type.
        ''' </summary>
        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelContent.ModelContentEnabler(Of ModelDetailViewport, RhinoViewport)

            Public Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return ContentType.None
                End Get
            End Property

            ''' <summary>
            ''' Content is identified by the Rhino viewport's id.
            ''' </summary>
            Protected Overrides Function SubId(content As RhinoViewport) As Guid
                Return content.Id
            End Function

            ''' <summary>
            ''' Finds the model object for the content id and returns its viewport only when its
            ''' geometry is a GH_DetailView; anything else gives Nothing.
            ''' </summary>
            Protected Overrides Function SubPullContent(reference As ModelContentId) As ModelDetailViewport
                Dim model As Model.ModelObject = Nothing
                If ModelManifest.TryGetReference(reference.Document, reference.ContentId, model) AndAlso TypeOf model.Attribs.Geometry Is GH_DetailView Then Return CType(model.Attribs.Geometry, GH_DetailView).Viewport

                Return Nothing
            End Function

            ''' <summary>
            ''' Reloads only referenced data that is not yet loaded. It fails when no document is
            ''' given, when the referenced object is missing or deleted, or when its geometry holds
            ''' no detail viewport; otherwise it copies that viewport's attributes. The lookup and
            ''' copy run inside a synchronized ModelManifest scope, and the result is
            ''' IsReferencedDataLoaded whether or not a reload happened.
            ''' </summary>
            Protected Overrides Function SubPullReference(modelContent As ModelDetailViewport, document As RhinoDoc) As Boolean
                If Not (modelContent.IsReferencedDataLoaded OrElse Not modelContent.IsReferencedData) Then
                    Dim model As Model.ModelObject = Nothing
                    If document Is Nothing Then Return False

                    Using ModelManifest.SynchronizedScope(True)
                        If Not ModelManifest.TryGetReference(document, modelContent.ReferenceID, model) OrElse model.Attribs.Deleted Then Return False

                        Dim value = TryCast(model.Attribs.Geometry, GH_DetailView)?.Viewport
                        If value Is Nothing Then Return False

                        modelContent.Attribs = value.Attribs
                    End Using

                End If
                Return modelContent.IsReferencedDataLoaded
            End Function

        End Class

    End Class

End Namespace
