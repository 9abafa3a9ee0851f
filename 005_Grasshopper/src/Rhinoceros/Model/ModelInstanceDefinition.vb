' Wraps a Rhino block definition as Grasshopper model content. A nested Attributes record holds
' the name path, notes, user text, member ModelObjects, units and link settings, and the outer
' class exposes them read-only together with bounding boxes, validity, preview drawing and baking.
' Conversions build content from a name string, from an Attributes record, or from a document
' InstanceDefinition, which is resolved through ModelManifest when its document is known. Baking
' goes through PushContent into the nested ModelContentEnabler.SubPushContent, which finds,
' undeletes or adds the target definition and then syncs its names, user text, units, links and
' members, rewriting geometry only when it differs. Shared Default, Unset, Phantom and Plane
' instances are reused, and the Plane rebuilds its grid lines whenever the preview radius setting
' changes.
Imports System.Collections.Generic
Imports System.Collections.Immutable

Imports System.Drawing

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Equivalence
Imports Grasshopper.Kernel.Types

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.FileIO
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Model
    ''' <summary>
    ''' Represents a block definition in Rhino.
    ''' </summary>
    <Types.TypeName("Model Block Definition")>
    <Types.TypeDescription("Rhino model block definition")>
    Public NotInheritable Class ModelInstanceDefinition
        Inherits ModelComponentContent
        Implements IGH_BakeAwareData, IGH_PreviewData, IGH_PreviewMeshData

#Region "CONTENT"

        ''' <summary>
        ''' Shadows the base version only to give callers the block-specific Attributes type. The
        ''' result is the Clone of Attribs, not Attribs itself.
        ''' </summary>
        Public Shadows Function ToAttributes() As Attributes
            Return CType(Attribs.Clone, Attributes)
        End Function
        ''' <summary>
        ''' Narrows the base Attribs to the block record type. The cast in the getter holds because
        ''' every constructor here passes an Attributes instance to the base.
        ''' </summary>
        Protected Overloads Property Attribs As Attributes
            Get
                Return CType(MyBase.Attribs, Attributes)
            End Get
            Set(value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property
        ''' <summary>
        ''' Hands the base the single shared empty record that the parameterless and Guid
        ''' constructors also use.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                Return _DefaultAttribs
            End Get
        End Property
        Private Shared ReadOnly _DefaultAttribs As New Attributes

#Region "Transformation"

        ''' <summary>
        ''' Unions each member's box after applying xform. A null member contributes
        ''' BoundingBox.Empty, so it leaves the running box unchanged. No unit scaling is applied
        ''' here, unlike ClippingBox. A block with no member list returns Empty.
        ''' </summary>
        Public Function GetBoundingBox(xform As Transform) As BoundingBox
            If Objects Is Nothing Then Return BoundingBox.Empty

            Dim bbox = BoundingBox.Empty

            For Each obj In Objects
                bbox.Union(If(obj?.GetBoundingBox(xform), BoundingBox.Empty))
            Next

            Return bbox
        End Function
        ''' <summary>
        ''' Same union as GetBoundingBox but without a transform, so the box is in the block's own
        ''' units. It is hidden from property grids.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property BoundingBox As BoundingBox
            Get
                If Objects Is Nothing Then Return BoundingBox.Empty

                Dim bbox = BoundingBox.Empty

                For Each obj In Objects
                    bbox.Union(If(obj?.BoundingBox, BoundingBox.Empty))
                Next

                Return bbox
            End Get
        End Property

        ''' <summary>
        ''' Layer path taken from the record. Only the shared Plane sets it.
        ''' </summary>
        Friend ReadOnly Property Layer As String
            Get
                Return Attribs.Layer
            End Get
        End Property
        ''' <summary>
        ''' Nothing means the record carries no member list, as for content made from a bare name
        ''' string. An empty list is different: it is a block with zero members.
        ''' </summary>
        Public ReadOnly Property Objects As IReadOnlyList(Of ModelObject)
            Get
                Return Attribs.Objects
            End Get
        End Property
        ''' <summary>
        ''' Nothing means the block states no units, which makes HasModelTransform return the
        ''' identity.
        ''' </summary>
        Friend ReadOnly Property Units As ModelUnitSystem.Value?
            Get
                Return Attribs.Units
            End Get
        End Property

        ''' <summary>
        ''' Computes the uniform scale between the block's stored units and the document's units for
        ''' the given space. The result is returned through xform as a scale about the origin. When
        ''' inverse is False the scale runs from block units to document units, and when it is True
        ''' it runs the other way. The function returns True only when that scale is not exactly
        ''' 1.0, so callers can skip pushing a transform. With no stored units, or matching units,
        ''' xform becomes Identity and the result is False.
        ''' </summary>
        Friend Function [HasModelTransform](ByRef xform As Transform, inverse As Boolean, document As RhinoDoc, Optional space As ActiveSpace = ActiveSpace.ModelSpace) As Boolean

            Dim scale = 1.0

            Dim modelUnits As ModelUnitSystem.Value? = Me.Units
            If modelUnits.HasValue Then
                ' The target side is always read live from the document for the requested space.
                Dim target = New ModelUnitSystem(space, document)
                Dim [object] As ModelUnitSystem = modelUnits.Value
                ' A stored unit value tied to an active space is re-read from the document's
                ' current settings for that space instead of using its stored form.
                If [object].ActiveSpace <> ActiveSpace.None Then
                    [object] = New ModelUnitSystem([object].ActiveSpace, document)
                End If
                scale = If(inverse,
                    ModelUnitSystem.Scale(target, [object]),
                    ModelUnitSystem.Scale([object], target))
            End If

            ' This is an exact floating comparison, so identical units, whose ratio is exactly
            ' 1.0, give the identity. Both branches assign xform, so the ByRef argument is always
            ' set.
            If scale = 1.0 Then
                xform = Transform.Identity
                Return False
            Else
                xform = Transform.Scale(Point3d.Origin, scale)
                Return True
            End If

        End Function

#End Region

        ''' <summary>Gets the fallback url for this block definition.</summary>
        ''' <returns>The fallback url of this block definition.</returns>
        Public ReadOnly Property Url As String
            Get
                Return Attribs.Url
            End Get
        End Property

        ''' <summary>Gets the fallback url text of this block definition.</summary>
        ''' <returns>The fallback url text of this block definition, or Nothing.</returns>
        Public ReadOnly Property UrlDescription As String
            Get
                Return Attribs.UrlDescription
            End Get
        End Property

        ''' <summary>Gets the path of the linked file of this instance definition.</summary>
        Public ReadOnly Property FilePath As String
            Get
                Return Attribs.FilePath
            End Get
        End Property

        ''' <summary>Gets the update type of this block definition.</summary>
        ''' <returns>The update type of this block definition.</returns>
        Public ReadOnly Property UpdateType As InstanceDefinitionUpdateType?
            Get
                Return Attribs.UpdateType
            End Get
        End Property

        ''' <summary>
        ''' A block without a member list counts as valid even with an empty Path, because the Path
        ''' check is reached only when Objects is set. Otherwise it needs a non-empty Path and every
        ''' member must be non-null and itself valid.
        ''' </summary>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                If Objects Is Nothing Then Return True
                If Path.IsDefaultOrEmpty Then Return False
                For Each obj In Objects
                    If obj Is Nothing Then Return False
                    If Not obj.IsValid Then Return False
                Next
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Checks in the same order as IsValid and reports the first failure found. The last string
        ''' is returned when IsValid is False but no member gives a reason.
        ''' </summary>
        Protected Overrides ReadOnly Property IsValidWhyNot As String
            Get
                If IsValid Then Return String.Empty
                If Path.IsDefaultOrEmpty Then Return "Name is invalid."
                Dim error_ As String
                For Each obj In Objects
                    If obj Is Nothing Then Return "The block definition contains null objects."
                    error_ = CType(obj, IGH_Goo).IsValidWhyNot
                    If Not String.IsNullOrEmpty(error_) Then Return error_
                Next
                Return "This block definition is not valid, but I don't know why."
            End Get
        End Property

#Region "Constructors"

        ''' <summary>
        ''' The parameterless and Guid constructors share _DefaultAttribs, so those instances all
        ''' point at one record.
        ''' </summary>
        Public Sub New()
            MyBase.New(_DefaultAttribs)
        End Sub
        Public Sub New(attributes As Attributes)
            MyBase.New(attributes)
        End Sub
        ''' <summary>
        ''' Converts a live Rhino definition, including its members, through Attributes.From without
        ''' a document.
        ''' </summary>
        Public Sub New(block As DocObjects.InstanceDefinition)
            MyBase.New(Attributes.From(block))
        End Sub
        Public Sub New(id As Guid)
            MyBase.New(_DefaultAttribs, id)
        End Sub

#End Region

#Region "Misc"

        ''' <summary>
        ''' A negative index maps to Unset, which is the Default replacement block. For example,
        ''' index -1 returns Unset. An index inside the document's table goes through the
        ''' InstanceDefinition widening conversion. A missing document or an index past the end
        ''' gives Nothing.
        ''' </summary>
        Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelInstanceDefinition
            If index < 0 Then Return Unset
            If document IsNot Nothing AndAlso index < document.InstanceDefinitions.Count Then
                Return CType(document.InstanceDefinitions(index), ModelInstanceDefinition)
            End If
            Return Nothing
        End Function

#End Region

#End Region

#Region "INSTANCES"

        ''' <summary>Represents a phantom block definition.</summary>
        ''' <returns>The phantom block definition otherwise Nothing.</returns>
        Friend Shared ReadOnly Property Phantom As ModelInstanceDefinition
            Get
                Return _Phantom
            End Get
        End Property
        ''' <summary>
        ''' Created through the widening conversion from Attributes. Its members are an empty array
        ''' rather than Nothing, so IsValid checks its "*" path, and previews draw nothing for it.
        ''' </summary>
        Private Shared ReadOnly _Phantom As ModelInstanceDefinition = New Attributes With {.Path = "*", .Notes = "No geometry replacement", .Objects = Array.Empty(Of ModelObject)()}

        ''' <summary>Represents a default block definition.</summary>
        ''' <returns>The default block definition otherwise Nothing.</returns>
        ''' <remarks>The default block definition is a replacement for missing blocks referenced on bake.</remarks>
        Friend Shared ReadOnly Property [Default] As ModelInstanceDefinition
            Get
                Return _Default
            End Get
        End Property
        ''' <summary>
        ''' Holds a single origin point on the block layer. Its display, drafting and render
        ''' settings are ByParent, so the point takes its look from each instance that uses it.
        ''' </summary>
        Private Shared ReadOnly _Default As ModelInstanceDefinition =
            New Attributes With {
                .Path = "*Grasshopper::Default",
                .Notes = "Missing block definition replacement",
                .Objects = New ModelObject() {New ModelObject.Attributes With {
                    .Path = "Base Point",
                    .Layer = ModelLayer.Block,
                    .Geometry = New GH_Point(Point3d.Origin),
                    .Display = Display.ObjectDisplay.ByParent,
                    .Drafting = Drafting.ObjectDrafting.ByParent,
                    .Render = Render.ObjectRender.ByParent
                }}
            }

        Public Shared ReadOnly Property Unset As ModelInstanceDefinition
            Get
                Return _Unset
            End Get
        End Property
        ''' <summary>
        ''' Shared fields initialize in text order, so _Default is already built here and Unset is
        ''' the very same object. If this field were declared above _Default, Unset would be
        ''' Nothing.
        ''' </summary>
        Private Shared ReadOnly _Unset As ModelInstanceDefinition = [Default]

        ''' <summary>Represents a shared plane block definition.</summary>
        ''' <returns>The default world plane block definition otherwise Nothing.</returns>
        ''' <remarks>The plane block definition is a placeholder for non geometric planes which need previews.</remarks>
        Friend Shared ReadOnly Property Plane As ModelInstanceDefinition
            Get
                ' Rebuilds the shared plane's lines when the radius setting changes. PlaneRadius
                ' starts as NaN, and NaN compares unequal to every value, so the first access
                ' always builds them. The cached clipping box is cleared because it was computed
                ' from the old lines.
                Dim radius As Double = CentralSettings.PreviewPlaneRadius
                If radius <> PlaneRadius Then
                    _Plane.Attribs.Objects = PlaneLines(radius)
                    _Plane._ClippingBox = Nothing
                    PlaneRadius = radius
                End If
                Return _Plane
            End Get
        End Property
        ''' <summary>
        ''' Created with no members. The Plane getter fills them and refreshes them in place on this
        ''' shared instance.
        ''' </summary>
        Private Shared ReadOnly _Plane As ModelInstanceDefinition =
            New Attributes With {.Path = "*Grasshopper::Plane", .Notes = "Grasshopper Plane", .Layer = ModelLayer.Plane.Path}
        Private Shared PlaneRadius As Double = Double.NaN
        ''' <summary>
        ''' Nine labels, one for each grid position from -1 to +1 in steps of 0.25, indexed by the
        ''' loop counters in PlaneLines.
        ''' </summary>
        Private Shared ReadOnly LineNames As String() = New String() {"-1", "-¾", "-½", "-¼", "0", "+¼", "+½", "+¾", "+1"}
        ''' <summary>
        ''' Treats an empty Rhino definition as similar. Otherwise the member counts must match and
        ''' each member's name must equal the Path of the content member at the same position. It is
        ''' only called on the Plane instance after the Plane getter has filled Objects, so Objects
        ''' is not Nothing there.
        ''' </summary>
        Private Function IsSimilarOrEmpty(definition As InstanceDefinition) As Boolean
            If definition.ObjectCount = 0 Then Return True
            If definition.ObjectCount <> Objects.Count Then Return False
            For i = 0 To definition.ObjectCount - 1
                If definition.[Object](i).Name <> Objects(i).Path Then Return False
            Next
            Return True
        End Function
        ''' <summary>
        ''' Builds 20 lines, which matches the list capacity: an X axis and a Y axis of length
        ''' radius, plus nine vertical and nine horizontal grid lines spanning -radius to +radius.
        ''' The axes have fixed dark red and dark green colours. The grid lines take their colour
        ''' from the parent.
        ''' </summary>
        Private Shared Function PlaneLines(radius As Double) As ModelObject()

            ' These attribute objects are shared by every grid line. Drafting and render are also
            ' shared by the two axes.
            Dim lineDisplay = New Display.ObjectDisplay.Attributes With {.Color = CType(ObjectColorSource.ColorFromParent, Display.ObjectDisplayColor.Value)}
            Dim lineDrafting = New Drafting.ObjectDrafting.Attributes With {
                .Color = CType(ObjectPlotColorSource.PlotColorFromParent, Drafting.ObjectDraftingColor.Value),
                .Linetype = CType(ObjectLinetypeSource.LinetypeFromParent, Drafting.ObjectDraftingLinetype.Value),
                .LineWidth = CType(ObjectPlotWeightSource.PlotWeightFromParent, Drafting.ObjectDraftingLineWidth.Value)}
            Dim lineRender = New Render.ObjectRender.Attributes With {.Material = CType(ObjectMaterialSource.MaterialFromParent, Render.ObjectRenderMaterial.Value)}

            Dim lines = New List(Of ModelObject)(20) From {
            New ModelObject.Attributes With {
                .Path = "X axis",
                .Layer = ModelLayer.Plane,
                .Geometry = New GH_Line(New Line(Point3d.Origin, New Point3d(radius, 0, 0))),
                .Display = New Display.ObjectDisplay.Attributes With {.Color = ModelColor.FromArgb(127, 0, 0)},
                .Drafting = lineDrafting,
                .Render = lineRender
            }, New ModelObject.Attributes With {
                .Path = "Y axis",
                .Layer = ModelLayer.Plane,
                .Geometry = New GH_Line(New Line(Point3d.Origin, New Point3d(0, radius, 0))),
                .Display = New Display.ObjectDisplay.Attributes With {.Color = ModelColor.FromArgb(0, 127, 0)},
                .Drafting = lineDrafting,
                .Render = lineRender
            }}

            ' index walks LineNames alongside u. 0.25 is exact in binary, so u steps -1, -0.75 …
            ' 0.75, 1.0 with no rounding drift, the last pass runs, and index stays within 0 to 8.
            Dim index As Integer = 0
            Dim u = -1.0
            While u <= 1
                ' Builds a vertical line at x = u·radius. For example, with radius 2 and u = -0.5
                ' the line runs from (-1,-2,0) to (-1,2,0) and is named "u = -½".
                Dim start = New Point3d(u * radius, -radius, 0)
                Dim [end] = New Point3d(u * radius, radius, 0)
                lines.Add(New ModelObject.Attributes With {
                    .Path = $"u = {LineNames(index)}",
                    .Layer = ModelLayer.Plane,
                    .Geometry = New GH_Line(New Line(start, [end])),
                    .Display = lineDisplay,
                    .Drafting = lineDrafting,
                    .Render = lineRender
                })
                index += 1
                u += 0.25
            End While

            ' The counter resets so the horizontal lines reuse the same nine labels, as "v = …".
            index = 0
            Dim v = -1.0
            While v <= 1
                Dim start = New Point3d(-radius, v * radius, 0)
                Dim [end] = New Point3d(radius, v * radius, 0)
                lines.Add(New ModelObject.Attributes With {
                    .Path = $"v = {LineNames(index)}",
                    .Layer = ModelLayer.Plane,
                    .Geometry = New GH_Line(New Line(start, [end])),
                    .Display = lineDisplay,
                    .Drafting = lineDrafting,
                    .Render = lineRender
                })
                index += 1
                v += 0.25
            End While

            Return lines.ToArray()
        End Function

#End Region

#Region "CONVERSIONS"

        ''' <summary>
        ''' A null record passes through as Nothing instead of producing an empty block.
        ''' </summary>
        Public Shared Widening Operator CType(attributes As Attributes) As ModelInstanceDefinition
            If attributes Is Nothing Then Return Nothing
            Return New ModelInstanceDefinition(attributes)
        End Operator

        ''' <summary>
        ''' Chains through the string-to-Attributes conversion, so a Nothing path yields Nothing.
        ''' Any other name yields a block with that Path and no member list.
        ''' </summary>
        Public Shared Widening Operator CType(path As String) As ModelInstanceDefinition
            Return CType(CType(path, Attributes), ModelInstanceDefinition)
        End Operator

        ''' <summary>
        ''' Deleted definitions, and definitions with a non-zero ReferenceModelSerialNumber, convert
        ''' to Nothing. With no owning document a detached record is built from the definition.
        ''' Otherwise the content must already be registered in ModelManifest under the definition's
        ''' Id, and an InvalidCastException is thrown if it is not.
        ''' </summary>
        Public Shared Widening Operator CType(instanceDefinition As InstanceDefinition) As ModelInstanceDefinition
            If instanceDefinition Is Nothing Then Return Nothing
            If instanceDefinition.IsDeleted Then Return Nothing
            If instanceDefinition.ReferenceModelSerialNumber <> 0 Then Return Nothing

            Dim document As RhinoDoc = ModelComponentExtension.Document(instanceDefinition)
            If document Is Nothing Then Return Attributes.From(instanceDefinition, Nothing)

            Dim definition As ModelInstanceDefinition = Nothing
            If Not ModelManifest.TryGetReference(Of ModelInstanceDefinition)(document, instanceDefinition.Id, definition) Then
                Throw New InvalidCastException($"{instanceDefinition.Id} not found")
            End If
            Return definition
        End Operator

        ''' <summary>
        ''' Delegates to the generic ModelContent cast, with Attributes as the record type this
        ''' content is built from.
        ''' </summary>
        Public Shared Shadows Function Cast(source As Object) As ModelInstanceDefinition
            Return ModelContent.Cast(Of Attributes, ModelInstanceDefinition)(source)
        End Function

#End Region

#Region "IO"

        ''' <summary>Defines the attributes of a block definition.</summary>
        Public NotInheritable Class Attributes
            Inherits ModelComponentContent.Attributes
            Implements IEquatable(Of Attributes), IEquivatable(Of Attributes)

#Region "Conversions"

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Emits one indented "  Key = value" line for each field that is set, joined by
            ''' newlines. For example, Notes "Chair" with three members gives "  Description =
            ''' Chair" and then "  Objects = 3". Objects is reported by count only.
            ''' </summary>
            Public Overrides Function ToDetails() As String

                Dim details = New List(Of String)

                If Notes IsNot Nothing Then
                    details.Add("Description = " + Notes)
                End If

                If UrlDescription IsNot Nothing Then
                    details.Add("UrlDescription = " + UrlDescription)
                End If

                If Url IsNot Nothing Then
                    details.Add("Url = " + Url)
                End If

                If FilePath IsNot Nothing Then
                    details.Add("FilePath = " + FilePath)
                End If

                If UpdateType IsNot Nothing Then
                    details.Add($"UpdateType = {UpdateType}")
                End If

                If Objects IsNot Nothing Then
                    details.Add($"Objects = {Objects.Count}")
                End If

                Return String.Join(Environment.NewLine, details.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) $"  {x}"))
            End Function

            ' Defaults
            Friend Property Layer As String

            ' Components
            Public Property Objects As IReadOnlyList(Of ModelObject)

            ' Settings
            Public Property Units As ModelUnitSystem.Value?

            ' External
            Public Property Url As String
            Public Property UrlDescription As String
            ''' <summary>
            ''' FilePath is always compared and hashed with GH_FilePathUtils.PathComparer, whatever
            ''' comparer the caller supplies.
            ''' </summary>
            Public Property FilePath As String
            ''' <summary>
            ''' Nothing means the content leaves the target's update type alone when pushed.
            ''' </summary>
            Public Property UpdateType As DocObjects.InstanceDefinitionUpdateType?

            ''' <summary>
            ''' Hashes the member count rather than the members themselves. This keeps the hash
            ''' cheap and still consistent with Equivalents, since equivalent lists have equal
            ''' counts. FilePath uses the same PathComparer as Equivalents, so paths that compare
            ''' equal also hash alike.
            ''' </summary>
            Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
                GetHashCode = MyBase.GetHashCode(comparer)

                GetHashCode = GetHashCode Xor comparer.GetHashCode(Me.Objects?.Count)

                GetHashCode = GetHashCode Xor comparer.GetHashCode(Me.Units)

                GetHashCode = GetHashCode Xor comparer.GetHashCode(Url)
                GetHashCode = GetHashCode Xor comparer.GetHashCode(UrlDescription)
                GetHashCode = GetHashCode Xor GH_FilePathUtils.PathComparer.GetHashCode(FilePath)
                GetHashCode = GetHashCode Xor comparer.GetHashCode(UpdateType)
            End Function

            ' Equality

            Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
                ' Adapts the plain equality comparer to an equivalence comparer so that all
                ' equality goes through Equivalents.
                Return Equivalents(TryCast(other, Attributes), EquivalenceComparisons.AsEquivalenceComparer(comparer))
            End Function

            ''' <summary>
            ''' IEquatable equality uses the default equivalence.
            ''' </summary>
            Private Function [EqualsT](other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
                Return Equivalents(other, EquivalenceComparisons.DefaultEquivalence)
            End Function

            ''' <summary>
            ''' Checks the base fields first and then each block field, returning False at the first
            ''' difference. Members are compared as whole lists through the comparer.
            ''' </summary>
            Friend Overloads Function [Equivalents](other As Attributes, comparer As IEquivalenceComparer) As Boolean

                If Not MyBase.Equivalents(other, comparer) Then Return False

                If Not comparer.Equivalents(Objects, other.Objects) Then Return False

                If Not comparer.Equivalents(Units, other.Units) Then Return False

                If Not comparer.Equivalents(Url, other.Url) Then Return False
                If Not comparer.Equivalents(UrlDescription, other.UrlDescription) Then Return False
                If Not GH_FilePathUtils.PathComparer.Equals(FilePath, other.FilePath) Then Return False
                If Not comparer.Equivalents(UpdateType, other.UpdateType) Then Return False

                Return True
            End Function
            ''' <summary>
            ''' Bridges the IEquivatable interface to the Friend overload above.
            ''' </summary>
            Private Overloads Function [EquivalentsT](other As Attributes, comparer As IEquivalenceComparer) As Boolean Implements IEquivatable(Of Attributes).Equivalents
                Return Equivalents(other, comparer)
            End Function

#End Region

            ''' <summary>
            ''' Wraps this record in new block content through the Attributes constructor.
            ''' </summary>
            Public Overrides Function ToModelData() As ModelData
                Return New ModelInstanceDefinition(Me)
            End Function
            ''' <summary>
            ''' A Nothing path stays Nothing. Any other string becomes a record with only Path set.
            ''' </summary>
            Public Overloads Shared Widening Operator CType(path As String) As Attributes
                If path Is Nothing Then Return Nothing
                Return New Attributes With {.Path = path}
            End Operator

            ''' <summary>
            ''' Snapshots a Rhino definition. User strings are read only when there are some, and
            ''' otherwise the shared Empty is used. An empty SourceArchive becomes Nothing, so
            ''' FilePath is set only for definitions with a source archive. Members always become an
            ''' array, which may be empty but is never Nothing. Units wrap the definition's unit
            ''' system.
            ''' </summary>
            Friend Shared Shadows Function [From](instanceDefinition As InstanceDefinition, Optional document As RhinoDoc = Nothing) As Attributes

                If instanceDefinition Is Nothing Then Return Nothing

                Dim result As New Attributes With {._Path = ModelContentName.From(instanceDefinition)}

                result.UserText =
                    If(instanceDefinition.UserStringCount = 0,
                        ModelUserText.Empty,
                        New ModelUserText(instanceDefinition.GetUserStrings()))
                result.Notes = instanceDefinition.Description
                result.Url = instanceDefinition.Url
                result.UrlDescription = instanceDefinition.UrlDescription
                result.FilePath = If(String.IsNullOrEmpty(instanceDefinition.SourceArchive), Nothing, instanceDefinition.SourceArchive)
                result.UpdateType = instanceDefinition.UpdateType

                ' Each Rhino member converts through the ModelObject widening conversion, in
                ' definition order.
                result.Objects = instanceDefinition.GetObjects().Select(Of ModelObject)(Function(x) CType(x, ModelObject)).ToArray()
                result.Units = New ModelUnitSystem.Value(instanceDefinition.UnitSystem, Nothing)

                Return result

            End Function

            ''' <summary>
            ''' Captures a whole document's model space as one block record. Hidden and locked
            ''' objects are included. Deleted, reference and block-member objects are excluded, as
            ''' are lights, grips and phantoms. Objects with a non-empty ViewportId are filtered out
            ''' afterwards. Missing notes become an empty string, and FilePath is the document's
            ''' path.
            ''' </summary>
            Friend Shared Shadows Function [From](document As RhinoDoc) As Attributes
                Dim settings = New ObjectEnumeratorSettings() With {
                    .SpaceFilter = ActiveSpace.ModelSpace,
                    .ObjectTypeFilter = ModelObject.ObjectTypeMask,
                    .HiddenObjects = True,
                    .LockedObjects = True,
                    .DeletedObjects = False,
                    .ReferenceObjects = False,
                    .IdefObjects = False,
                    .IncludeLights = False,
                    .IncludeGrips = False,
                    .IncludePhantoms = False
                }
                ' The ModelObject conversions run inside the isolated manifest scope for this
                ' document. The Using block disposes the scope even though the function returns
                ' from inside it.
                Using ModelManifest.IsolatedScope(document)
                    Dim result As New Attributes With
                        {
                            .FilePath = document.Path,
                            .Objects = document.Objects.GetObjectList(settings).
                                Where(Function(x) x.Attributes.ViewportId = Guid.Empty).
                                Select(Of ModelObject)(Function(x) New ModelObject(x)).ToArray(),
                            .Notes = If(document.Notes, String.Empty),
                            .UserText = New ModelUserText(document),
                            .Units = CType(New ModelUnitSystem(ActiveSpace.ModelSpace, document), ModelUnitSystem.Value)
                        }
                    Return result
                End Using
            End Function

            ''' <summary>
            ''' Copies the content fields but not Path. Objects is assigned by reference, so both
            ''' records share the same list.
            ''' </summary>
            Friend Sub CopyContent(other As ModelInstanceDefinition)
                Notes = other.Notes
                UserText = other.UserText
                Objects = other.Objects
                Units = other.Units
                Url = other.Url
                UrlDescription = other.UrlDescription
                FilePath = other.FilePath
                UpdateType = other.UpdateType
            End Sub

#Region "I/O"
            ''' <summary>
            ''' Writes the base data first and stops if it fails. The keys written here must match
            ''' the keys ReadData reads.
            ''' </summary>
            Protected Overrides Function WriteData(writer As GH_IO.Serialization.GH_IWriter) As Boolean
                If Not MyBase.WriteData(writer) Then Return False

                ModelData.Write(writer, "Objects", Objects)
                ModelData.WriteChunk(writer, "Units", Units)
                ModelData.Write(writer, "Url", Url)
                ModelData.Write(writer, "UrlDescription", UrlDescription)
                ModelData.Write(writer, "FilePath", FilePath)
                ModelData.Write(writer, "UpdateType", UpdateType)

                Return True
            End Function
            ''' <summary>
            ''' Reads the base data first and returns False if it fails. It then reads the same keys
            ''' that WriteData writes.
            ''' </summary>
            Protected Overrides Function ReadData(reader As GH_IO.Serialization.GH_IReader) As Boolean
                If Not MyBase.ReadData(reader) Then Return False

                ModelData.Read(reader, "Objects", Objects)
                ModelData.ReadChunk(reader, "Units", Units)
                ModelData.Read(reader, "Url", Url)
                ModelData.Read(reader, "UrlDescription", UrlDescription)
                ModelData.Read(reader, "FilePath", FilePath)
                ModelData.Read(reader, "UpdateType", UpdateType)

                Return True
            End Function
#End Region

            ''' <summary>
            ''' The base freeze may return this record or a copy, and isCloned records which one it
            ''' returned. Each member is then frozen. When a member's frozen form is a different
            ''' object, CloneOnWrite supplies the record whose Objects list takes it at the same
            ''' index. Members that are already frozen are left untouched. The loop walks Me.Objects
            ''' by index and reads frozen.Objects, so both lists must have the same length.
            ''' </summary>
            Friend Overrides Function AsFrozen() As ModelContent.Attributes

                Dim frozen = DirectCast(MyBase.AsFrozen, Attributes)
                Dim isCloned As Boolean = Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(frozen, Me)

                If Objects IsNot Nothing Then
                    For i = 0 To Objects.Count - 1
                        Dim objectFrozen = CType(frozen.Objects(i)?.AsFrozen(True), ModelObject)
                        If Not EquivalenceComparisons.BitwiseEquivalence.Equivalents(frozen.Objects(i), objectFrozen) Then
                            Dim clonedObjects = CType(CloneOnWrite(isCloned, frozen).Objects, IList(Of ModelObject))
                            clonedObjects(i) = objectFrozen
                        End If
                    Next
                End If

                Return frozen
            End Function

        End Class

#End Region

#Region "BAKE"

        ''' <summary>
        ''' Invalid content is baked only if CentralSettings confirms that the user accepts it for
        ''' this lowercased type name. The content is pushed with a bake context. A returned id that
        ''' parses as a Guid is registered with the enabler's tracking. The method succeeds only
        ''' when a non-empty Guid came back.
        ''' </summary>
        Public Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            If Not IsValid AndAlso Not CentralSettings.UserOkayWithBakingInvalidObject(TypeName.ToLowerInvariant) Then Return False
            Dim context = PushContentContext.Bake.Content(doc, Nothing)
            Dim id As String = Nothing
            If Not ModelContentExtension.PushContent(Me, context, id) Then Return False
            If Guid.TryParse(id, obj_guid) Then ContentEnabler.TrackContent(doc.Manifest.FindId(obj_guid), Nothing)
            Return obj_guid <> Guid.Empty
        End Function

#End Region

#Region "PREVIEW"

        ''' <summary>
        ''' Nothing means the box has not been computed yet. In this class only the Plane getter
        ''' clears it.
        ''' </summary>
        Private _ClippingBox As BoundingBox?
        ''' <summary>
        ''' Computed on first use and then cached. It unions each member's clipping box and then
        ''' scales the result from block units to the units of the Rhino document that was active at
        ''' that moment. A block with no member list caches Empty.
        ''' </summary>
        Private ReadOnly Property ClippingBox As BoundingBox Implements IGH_PreviewData.ClippingBox
            Get
                If Not _ClippingBox.HasValue Then
                    Dim bbox = BoundingBox.Empty
                    If Objects IsNot Nothing Then
                        For Each obj In Objects
                            bbox.Union(If(CType(obj, IGH_PreviewData)?.ClippingBox, BoundingBox.Empty))
                        Next
                        Dim xform As Transform = Nothing
                        If HasModelTransform(xform, inverse:=False, Instances.ActiveRhinoDoc) Then bbox.Transform(xform) ' Model to Rhino
                    End If
                    _ClippingBox = bbox
                End If
                Return _ClippingBox.Value
            End Get
        End Property
        ''' <summary>
        ''' Multiplies the unit scale onto the current model transform, draws each member that
        ''' supports previews, and pops in Finally so the pipeline's transform stack stays balanced
        ''' if a member throws. A block with no member list but a LinkedAndEmbedded or higher update
        ''' type and a file path instead shows a dot at the origin labelled with the file name. The
        ''' text is white when the colour's brightness is 0.5 or less and black otherwise, so a
        ''' colour with brightness 0.3 gets white text.
        ''' </summary>
        Private Sub DrawViewportWires(args As GH_PreviewWireArgs) Implements IGH_PreviewData.DrawViewportWires
            If Objects IsNot Nothing Then

                Dim hasTransform As Boolean
                Dim xform As Transform = Nothing

                hasTransform = HasModelTransform(xform, inverse:=False, Instances.ActiveRhinoDoc)
                If hasTransform Then args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * xform)
                Try
                    For Each obj In Objects
                        Dim preview = TryCast(obj, IGH_PreviewData)
                        If preview Is Nothing Then Continue For
                        preview.DrawViewportWires(args)
                    Next
                Finally
                    If hasTransform Then args.Pipeline.PopModelTransform()
                End Try

            ElseIf UpdateType.HasValue AndAlso UpdateType >= InstanceDefinitionUpdateType.LinkedAndEmbedded AndAlso FilePath IsNot Nothing Then

                Dim colour = args.Color
                Dim name = $"🔗 {System.IO.Path.GetFileName(FilePath)}"
                If colour.GetBrightness <= 0.5 Then
                    args.Pipeline.DrawDot(Point3d.Origin, name, colour, Color.White)
                Else
                    args.Pipeline.DrawDot(Point3d.Origin, name, colour, Color.Black)
                End If

            End If
        End Sub
        ''' <summary>
        ''' Uses the same push, draw and pop pattern as the wires, but draws nothing for a block
        ''' with no member list.
        ''' </summary>
        Private Sub DrawViewportMeshes(args As GH_PreviewMeshArgs) Implements IGH_PreviewData.DrawViewportMeshes
            If Objects IsNot Nothing Then

                Dim hasTransform As Boolean
                Dim xform As Transform = Nothing

                hasTransform = HasModelTransform(xform, inverse:=False, Instances.ActiveRhinoDoc)
                If hasTransform Then args.Pipeline.PushModelTransform(args.Pipeline.ModelTransform * xform)
                Try
                    For Each obj In Objects
                        Dim preview = TryCast(obj, IGH_PreviewData)
                        If preview Is Nothing Then Continue For
                        preview.DrawViewportMeshes(args)
                    Next
                Finally
                    If hasTransform Then args.Pipeline.PopModelTransform()
                End Try

            End If
        End Sub
        ''' <summary>
        ''' Flattens the meshes of the members that provide them, treating a Nothing result as
        ''' empty. The meshes are returned as the members give them, without the unit scale used
        ''' when drawing.
        ''' </summary>
        Private Function GetPreviewMeshes() As Mesh() Implements IGH_PreviewMeshData.GetPreviewMeshes
            If Objects Is Nothing Then Return Array.Empty(Of Mesh)()
            Return Objects.OfType(Of IGH_PreviewMeshData)().SelectMany(Function(x) If(x.GetPreviewMeshes(), Array.Empty(Of Mesh)())).ToArray()
        End Function
        ''' <summary>
        ''' Lets each member that holds preview meshes drop them. Members without mesh support are
        ''' skipped.
        ''' </summary>
        Private Sub DestroyPreviewMeshes() Implements IGH_PreviewMeshData.DestroyPreviewMeshes
            If Objects Is Nothing Then Return
            For Each obj In Objects
                Dim preview = TryCast(obj, IGH_PreviewMeshData)
                If preview Is Nothing Then Continue For
                preview.DestroyPreviewMeshes()
            Next
        End Sub

#End Region

#Region "REFERENCES"

        ''' <summary>
        ''' Adds this definition's runtime id when one is set, then collects the references of every
        ''' member, such as nested blocks or layers they point to.
        ''' </summary>
        Friend Overrides Sub GetReferences(references As ISet(Of ModelContentId))

            If Attribs.RuntimeId.HasValue Then
                references.Add(Attribs.RuntimeId.Value)
            End If

            If Objects IsNot Nothing Then
                For Each obj In Objects
                    obj.GetReferences(references)
                Next
            End If

        End Sub

        ''' <summary>
        ''' A Nothing value is pushed as the Unset (Default) block, so a missing definition still
        ''' resolves to a real target definition. The context returns the external id as a string,
        ''' which must parse as a Guid before the definition is looked up in the target document. On
        ''' any failure an error is logged on the context and Nothing is returned.
        ''' </summary>
        Friend Shared Function [PushReference](context As PushContentContext, value As ModelInstanceDefinition) As DocObjects.InstanceDefinition
            Dim id As Guid
            Dim externalId As String = Nothing
            If value Is Nothing Then
                If context.UnsetReference(Unset, externalId) AndAlso Guid.TryParse(externalId, id) Then Return context.Target.InstanceDefinitions.FindId(id)
            ElseIf context.Reference(value, externalId) AndAlso Guid.TryParse(externalId, id) Then
                Return context.Target.InstanceDefinitions.FindId(id)
            End If
            context.Error($"Failed to reference {value}")
            Return Nothing
        End Function

        ''' <summary>
        ''' Every block shares one enabler instance.
        ''' </summary>
        Friend Overrides ReadOnly Property ContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler
            Get
                Return SharedContentEnabler
            End Get
        End Property
        ''' <summary>
        ''' Registers the enabler for the InstanceDefinition type when the class initializes and
        ''' keeps the instance that Add returns.
        ''' </summary>
        Private Shared ReadOnly SharedContentEnabler As Global.Grasshopper.Rhinoceros.ModelContentEnabler =
            Global.Grasshopper.Rhinoceros.ModelContentEnabler.Add(Of ModelContentEnabler)(GetType(DocObjects.InstanceDefinition), New ModelContentEnabler())

#End Region

        ''' <summary>
        ''' Carries out pushes of block content into a Rhino document, honouring the context's Find,
        ''' Add and Modify permissions.
        ''' </summary>
        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelComponentContent.ModelContentEnabler(Of ModelInstanceDefinition, DocObjects.InstanceDefinition)

            Public Overloads Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return ContentType.InstanceDefinitions
                End Get
            End Property
            ''' <summary>
            ''' The steps run in order: resolve or create the target, apply link settings, update
            ''' the name and text fields, user text and units, rebuild member geometry and
            ''' attributes, and finally push texture mappings. The external id is always written,
            ''' and the result is True whenever a target definition was resolved or created.
            ''' </summary>
            Protected Overloads Overrides Function SubPushContent(modelContent As ModelInstanceDefinition, context As PushContentContext, ByRef externalId As String) As Boolean

                ' Starts from the context's Modify permission. It is forced to True below when a
                ' definition is undeleted or newly added, so that new definitions always receive
                ' content.
                Dim modify = context.Permisions.HasFlag(PushContentPermissions.Modify)

                Dim path = context.Path(modelContent)
                ' A runtime id is used only when the batch for block definitions is the default.
                ' Otherwise lookup falls back to the name path.
                Dim runtimeId As Guid? = If(context.Batch(Me.ContentType).IsDefault, modelContent.RuntimeId(context.Target), Nothing)

                Dim target As InstanceDefinition = Nothing
                Dim index As Integer = -1
                Dim hasNewGeometry As Boolean = False
                Dim hasNewAttributes As Boolean = False

                If context.Permisions.HasFlag(PushContentPermissions.Find) Then

                    ' Find by runtimeId. If not found remove runtimeId and continue as new instance.
                    If runtimeId.HasValue Then
                        ' An explicit empty runtime id cannot identify any definition, so the push
                        ' fails.
                        If runtimeId.Value = Guid.Empty Then Return False
                        ' The lookup is limited to block definitions. A miss leaves index at -1,
                        ' so the name lookup below takes over.
                        target = TryCast(context.Target.Manifest.FindId(runtimeId.Value, DocObjects.ModelComponentType.InstanceDefinition), InstanceDefinition)
                        index = If(target Is Nothing, -1, target.Index)
                    End If

                    ' Find by path else id remove new id and continue as new instance.
                    If index < 0 Then
                        ' Content without a name path cannot be found by name, so the push fails
                        ' here.
                        If path.IsDefaultOrEmpty Then Return False
                        target = context.Target.InstanceDefinitions.Find(path)
                        index = If(target Is Nothing, -1, target.Index)

                        ' Not sure about this at all... RH-65079
                    ElseIf target.IsDeleted Then

                        ' This is reached only when the runtime id found a deleted definition.
                        ' Recovering it needs Add permission, and it fails if another definition
                        ' already uses its deleted name.
                        If Not context.Permisions.HasFlag(PushContentPermissions.Add) Then Return False

                        Dim name = target.DeletedName
                        If context.Target.Manifest.FindName(name, DocObjects.ModelComponentType.InstanceDefinition, Guid.Empty) IsNot Nothing Then Return context.Error($"Failed to undelete {modelContent.TypeName} : {target.Id:B} name is in use")
                        If Not context.Target.InstanceDefinitions.Undelete(index) Then Return context.Error($"Failed to recover {modelContent.TypeName} : {target.Id:B}")

                        ' A recovered definition is always rewritten. hasNewGeometry may still be
                        ' recomputed below when members are pushed.
                        modify = True
                        hasNewGeometry = True

                        TrackContent(target, context.TrackingId)

                    End If

                Else

                    ' Ensure unique path on add only permission.
                    path = If(path.IsDefaultOrEmpty, context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(), context.Target.InstanceDefinitions.GetUnusedInstanceDefinitionName(path))

                End If

                ' Create new.
                If index < 0 AndAlso context.Permisions.HasFlag(PushContentPermissions.Add) Then

                    ' Adds an empty definition at the origin under the resolved path. Its members
                    ' arrive later through ModifyGeometry, which is why modify is forced on.
                    index = context.Target.InstanceDefinitions.Add(path, String.Empty, Point3d.Origin, Array.Empty(Of GeometryBase)(), Array.Empty(Of ObjectAttributes)())
                    If index < 0 Then Return False
                    modify = True
                    target = context.Target.InstanceDefinitions(index)

                    TrackContent(target, context.TrackingId)

                End If

                ' When no definition was found and Add is not permitted, nothing is changed and
                ' target stays Nothing.
                If index >= 0 Then

                    If modify Then

                        ' Definitions from a reference model, and definitions that are
                        ' LinkedAndEmbedded or higher, are not edited. An error is raised only for
                        ' primary content. Otherwise the existing target is returned unchanged.
                        If target.IsReference Then

                            If context.Primary Then Return context.Error($"Reference content is read-only")

                        ElseIf target.UpdateType >= InstanceDefinitionUpdateType.LinkedAndEmbedded Then

                            If context.Primary Then Return context.Error($"Linked content is read-only")

                        Else

                            ' objects can be set to Nothing below. That tells the later steps not
                            ' to push members, either because a linked file supplies them or
                            ' because the plane sample does not match.
                            Dim objects As IReadOnlyList(Of ModelObject) = modelContent.Objects

                            ' If necessary push linked content first.
                            If modelContent.FilePath IsNot Nothing OrElse modelContent.UpdateType IsNot Nothing Then

                                ' Fields the content leaves unset fall back to the target's
                                ' current values. For example, FilePath Nothing with UpdateType
                                ' Linked keeps target.SourceArchive and switches the definition to
                                ' Linked, which also drops the content's members.
                                Dim fileName = If(modelContent.FilePath, target.SourceArchive)
                                Dim updateType = If(modelContent.UpdateType, target.UpdateType)
                                If updateType = InstanceDefinitionUpdateType.Linked Then
                                    objects = Nothing
                                End If

                                ' The archive is touched only when the update type or the path,
                                ' compared with the path comparer, actually differs.
                                If updateType <> target.UpdateType OrElse Not GH_FilePathUtils.PathComparer.Equals(fileName, target.SourceArchive) Then

                                    Dim file_reference = FileReference.CreateFromFullPath(fileName)

                                    ' A failure here is reported only for update types below
                                    ' LinkedAndEmbedded. For linked types the push continues.
                                    If Not context.Target.InstanceDefinitions.ModifySourceArchive(index, file_reference, updateType, True) Then
                                        If updateType < InstanceDefinitionUpdateType.LinkedAndEmbedded Then
                                            Return context.Error("Failed to modify update type")
                                        End If
                                    End If

                                End If
                                ' Ignore modelContent.UpdateType setting if there are no new linked objects.
                                If objects Is Nothing Then
                                    ' When no members are pushed and the definition is linked, it
                                    ' is reloaded from its archive, but only when
                                    ' ArchiveFileStatus is positive.
                                    If updateType = DocObjects.InstanceDefinitionUpdateType.Linked OrElse updateType = InstanceDefinitionUpdateType.LinkedAndEmbedded Then
                                        If CInt(target.ArchiveFileStatus) > 0 Then
                                            context.Target.InstanceDefinitions.UpdateLinkedInstanceDefinition(index, target.SourceArchive, Not target.SkipNestedLinkedDefinitions, True)
                                        End If
                                    End If
                                End If

                            End If

                            ' Planes have a special case discarding any geometry that doesn’t match our sample plane.
                            Dim plane = ModelInstanceDefinition.Plane
                            ' Identity with the shared Plane instance, whose getter may have just
                            ' rebuilt its lines for the current radius.
                            Dim IsPlane As Boolean = ReferenceEquals(modelContent, plane)
                            ' A target whose members do not match the sample plane by name keeps
                            ' its own members. An empty or matching target receives the sample
                            ' lines.
                            If IsPlane AndAlso Not plane.IsSimilarOrEmpty(target) Then objects = Nothing ' Rhino bug? If similar then no changes occur but all ids change.

                            ' Evaluate content.
                            Dim isTracked As Boolean = IsContentTracked(target, context.TrackingId)

                            Dim notes As String = If(modelContent.Notes, If(isTracked, String.Empty, target.Description))
                            Dim url As String = If(modelContent.Url, If(isTracked, String.Empty, target.Url))
                            Dim urlDescription As String = If(modelContent.UrlDescription, If(isTracked, String.Empty, target.UrlDescription))
                            ' Modify is called only when the name, description, url or url text
                            ' would actually change.
                            If path <> target.Name OrElse notes <> target.Description OrElse url <> target.Url OrElse urlDescription <> target.UrlDescription Then
                                If Not context.Target.InstanceDefinitions.Modify(index, path, notes, url, urlDescription, True) Then
                                    Return context.Error("Failed to modify attributes")
                                End If
                            End If

                            ' Default user text means leave the target's strings alone. Otherwise
                            ' they are replaced only when different.
                            If Not modelContent.UserText.IsDefault AndAlso Not modelContent.UserText.Equals(CType(target, InstanceDefinitionGeometry).GetUserStrings()) Then
                                CType(target, InstanceDefinitionGeometry).SetUserStrings(modelContent.UserText)
                            End If

                            ' Determine units for this model content.
                            Dim currentUnits As New ModelUnitSystem.Value(target.UnitSystem, Nothing)
                            ' Untracked content without units resolves to the current units, and
                            ' tracked content without units resolves to the default value. Neither
                            ' passes the test below, so the unit system changes only when the
                            ' content names different units.
                            Dim contentUnits As ModelUnitSystem.Value = If(modelContent.Units, If(isTracked, Nothing, currentUnits))

                            ' Is a transform required?
                            Dim scale As Double = 1.0
                            ' The conversion reports, through scale, the factor that member
                            ' geometry needs. scale stays 1.0 when no unit change happens.
                            If contentUnits <> Nothing AndAlso contentUnits <> currentUnits Then
                                target.UnitSystem = contentUnits.ToNonCustomUnitSystem(scale)
                            End If

                            Dim objectAttributes = New List(Of ObjectAttributes)
                            Dim objectGeometry = New List(Of GeometryBase)
                            If objects IsNot Nothing Then

                                ' Each member becomes Rhino geometry and attributes through the
                                ' context, and any conversion failure aborts the push. A member
                                ' without geometry gets phantom geometry, so the two lists stay
                                ' aligned with the content members.
                                For i = 0 To objects.Count - 1
                                    Dim [object] = objects(i)
                                    Dim att As ObjectAttributes = Nothing
                                    Dim obj As GeometryBase = Nothing
                                    If Not context.Geometry([object], obj, att) Then Return False
                                    If obj Is Nothing Then obj = ModelObject.PushPhantomGeometry(context)

                                    If scale <> 1.0 Then obj.Transform(Transform.Scale(Point3d.Origin, scale))

                                    ' Marks the attributes as belonging to a block definition
                                    ' rather than to a free model object.
                                    att.Mode = ObjectMode.InstanceDefinitionObject

                                    ' On the shared plane, only the two axis lines get a custom
                                    ' linetype of width 2 so they stand out from the grid.
                                    If IsPlane AndAlso (att.Name = "X axis" OrElse att.Name = "Y axis") Then
                                        att.LinetypeSource = ObjectLinetypeSource.LinetypeFromObject
                                        att.SetCustomLinetype(New Linetype() With {.Width = 2})
                                    End If

                                    objectAttributes.Add(att)
                                    objectGeometry.Add(obj)

                                Next

                                ' A count mismatch forces replacement. Otherwise members are
                                ' compared pairwise in order, stopping at the first geometry
                                ' difference.
                                hasNewGeometry = target.ObjectCount <> objects.Count
                                Dim definitionObjects = If(hasNewGeometry, Nothing, target.GetObjects())
                                If Not hasNewGeometry Then
                                    ' Same number of objects!
                                    For i = 0 To definitionObjects.Length - 1
                                        If hasNewGeometry Then Exit For
                                        Dim definitionObject As DocObjects.RhinoObject = definitionObjects(i)
                                        hasNewGeometry = Not ModelObject.ModelContentEnabler.GeometryEquals(objectGeometry(i), definitionObject.Geometry)
                                    Next
                                End If
                                ' When the geometry matches but some attributes differ, the new
                                ' attributes take the existing members' ids, so ModifyAttributes
                                ' edits those members in place instead of replacing them.
                                If Not hasNewGeometry Then
                                    ' Same geometry!
                                    For i = 0 To definitionObjects.Length - 1
                                        If hasNewAttributes Then Exit For
                                        Dim definitionObject As DocObjects.RhinoObject = definitionObjects(i)
                                        hasNewAttributes = Not ModelObject.ModelContentEnabler.ObjectAttributesEquals(context.Target, objectAttributes(i), definitionObject.Attributes)
                                    Next
                                    If hasNewAttributes Then
                                        ' RH-39951 Loss of ComponentIndex from document.
                                        For i = 0 To definitionObjects.Length - 1
                                            Dim definitionObject As DocObjects.RhinoObject = definitionObjects(i)
                                            objectAttributes(i).ObjectId = definitionObject.Id
                                        Next
                                    End If
                                End If

                            ElseIf isTracked AndAlso Not IsPlane Then
                                ' No members are being pushed here. A tracked, non-plane target is
                                ' emptied when the content's update type is Static or unset; for
                                ' example, tracked content with Objects and UpdateType both
                                ' Nothing clears the definition. Linked or embedded types keep the
                                ' archive's members.
                                hasNewGeometry = If(modelContent.UpdateType, DocObjects.InstanceDefinitionUpdateType.Static) = DocObjects.InstanceDefinitionUpdateType.Static
                            End If

                            ' Replace geometry and attributes.
                            If hasNewGeometry Then

                                ' Replaces all members at once with the lists built above, which
                                ' are empty when the definition is being cleared.
                                If Not context.Target.InstanceDefinitions.ModifyGeometry(index, objectGeometry, objectAttributes) Then Return context.Error("Failed to replace geometry")

                            Else

                                ' Update attributes.
                                If hasNewAttributes Then
                                    ' Or does not short-circuit, so every member's attributes are
                                    ' attempted. A failure is reported through context.Error but
                                    ' does not stop the push.
                                    Dim fail As Boolean = False
                                    For Each att In objectAttributes
                                        fail = fail Or Not context.Target.Objects.ModifyAttributes(att.ObjectId, att, True)
                                    Next
                                    If fail Then context.Error("Failed to modify attributes")
                                End If

                            End If

                            ' Replace textures.
                            Dim currentObjects = context.Target.InstanceDefinitions(index).GetObjects()
                            ' Re-reads the definition after any replacement and pairs its members
                            ' with the content members by index. Texture mappings are pushed only
                            ' when the counts match.
                            If objects IsNot Nothing AndAlso currentObjects.Count = objects.Count Then
                                For i = 0 To objects.Count - 1
                                    Render.ModelTextureMapping.PushReferences(currentObjects(i), objects(i).Render?.TextureMappings)
                                Next
                            End If

                        End If

                    End If

                End If

                ' The id is written in braced Guid form, which PushReference and BakeGeometry
                ' parse back. A Nothing target gives "{}" and a False result.
                externalId = $"{{{target?.Id}}}"
                Return target IsNot Nothing

            End Function

        End Class

    End Class

End Namespace
