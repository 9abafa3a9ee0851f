' Wraps Rhino dimension styles and hatch lines as Grasshopper data values, and declares the
' parameter types for drafting data. ModelAnnotationStyle keeps its state in a nested Attributes
' object. That object is built from a DimensionStyle by reading six settings groups, a dimension
' scale, the document's content hash and the style name. ToDimensionStyle writes those values back
' onto a new or existing DimensionStyle. Conversions to ModelAnnotationStyle from a string path, a
' DimensionStyle or an Attributes object all end in Attributes.ToModelData. ModelHatchLine holds a
' value-type Attributes copied from a Rhino HatchLine and rebuilds a HatchLine when asked, while
' the parameter classes fix each type's component identifier, exposure and autocomplete links.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Imports GH_IO
Imports GH_IO.Serialization

Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Rhinoceros.Annotations

    ''' <summary>
    ''' Represents the annotation style. This is not added as geometry.
    ''' </summary>
    <Kernel.Types.TypeName("Model Annotation Style")>
    <Kernel.Types.TypeDescription("Rhino model annotations style")>
    Public NotInheritable Class ModelAnnotationStyle
        Inherits ModelComponentContent
        Implements IGH_BakeAwareData

        #Region "Attributes"
        ''' <summary>
        ''' Holds the state of a ModelAnnotationStyle: a nullable dimension scale and six settings
        ''' objects, on top of the base attributes. Instances come from From or from the string
        ''' conversion. ToModelData wraps an instance into a ModelAnnotationStyle that shares it
        ''' rather than copying it.
        ''' </summary>
        Public NotInheritable Class Attributes
            Inherits ModelComponentContent.Attributes
            Implements IEquatable(Of Attributes), Equivalence.IEquivatable(Of Attributes)

            ''' <summary>
            ''' Leaves the scale and every settings group unset; From and the object initializers
            ''' fill them in afterwards.
            ''' </summary>
            Public Sub New()
            End Sub
            ''' <summary>
            ''' Appends the dimension scale to the base details, separated by a comma. When the base
            ''' gives an empty string, only the scale part is returned.
            ''' </summary>
            Public Overrides Function ToDetails() As String
                Dim coreDetails As String = MyBase.ToDetails
                Dim specificDetails As String = $"DimScale: {_dimScale}"
                ' An unset scale interpolates as an empty string, so the result then ends in
                ' "DimScale: " with no number after it.
                Return If(String.IsNullOrEmpty(coreDetails), specificDetails, $"{coreDetails}, {specificDetails}")
            End Function 'ToDetails

            ''' <summary>
            ''' Dimension scale. If not set (default), scale from definition table will be used.
            ''' </summary>
            Public Property DimensionScale As Double?
                Get
                    Return _dimScale
                End Get
                Set(value As Double?)
                    _dimScale = value
                End Set
            End Property
            ''' <summary>
            ''' Backing store for DimensionScale; Nothing means the scale is unset, and ReadData
            ''' resets it to Nothing before looking for a stored value.
            ''' </summary>
            Private _dimScale As Double?

            ''' <summary>
            ''' All Text settings; this is not a reference but a new instance updated with the current
            ''' Rhino document style
            ''' </summary>
            Public Property TextSettings As AnnotationTextSettings

            ''' <summary>
            ''' All Arrow settings; this is not a reference but a new instance updated with the current
            ''' Rhino document style
            ''' </summary>
            Public Property ArrowSettings As AnnotationArrowSettings

            ''' <summary>
            ''' All Dimension settings; this is not a reference but a new instance updated with the current
            ''' Rhino document style
            ''' </summary>
            Public Property DimensionSettings As AnnotationDimensionSettings

            ''' <summary>
            ''' All Units settings; this is not a reference but a new instance updated with the current
            ''' Rhino document style
            ''' </summary>
            Public Property UnitsSettings As AnnotationUnitsSettings

            ''' <summary>
            ''' All Leader settings; this is not a reference but a new instance updated with the current
            ''' Rhino document style
            ''' </summary>
            Public Property LeaderSettings As AnnotationLeaderSettings

            ''' <summary>
            ''' All Tolerance settings; this is not a reference but a new instance updated with the current
            ''' Rhino document style
            ''' </summary>
            Public Property ToleranceSettings As AnnotationToleranceSettings

            #Region "GetHashCode and Equals"
            Protected Overrides Function GetHashCode(comparer As IEqualityComparer) As Integer
                Dim hash As Integer = MyBase.GetHashCode(comparer)
                hash = hash Xor 53427 <> comparer.GetHashCode(_dimScale)
                hash = hash Xor 262706 <> If(TextSettings Is Nothing, 0, TextSettings.GetHashCode())
                hash = hash Xor 53808 <> If(ArrowSettings Is Nothing, 0, ArrowSettings.GetHashCode())
                hash = hash Xor 60560 <> If(DimensionSettings Is Nothing, 0, DimensionSettings.GetHashCode())
                hash = hash Xor 59516 <> If(UnitsSettings Is Nothing, 0, UnitsSettings.GetHashCode())
                hash = hash Xor 54524 <> If(LeaderSettings Is Nothing, 0, LeaderSettings.GetHashCode())
                hash = hash Xor 865779 <> If(ToleranceSettings Is Nothing, 0, ToleranceSettings.GetHashCode())
                Return hash
            End Function
            ''' <summary>
            ''' The checks run in this order because the type test guards the DirectCast, the base
            ''' comparison covers inherited attributes, and the private overload then compares the
            ''' scale and the six settings.
            ''' </summary>
            Protected Overrides Function Equals(other As Object, comparer As IEqualityComparer) As Boolean
                Return TypeOf other Is Attributes AndAlso MyBase.Equals(other, comparer) AndAlso Equals(DirectCast(other, Attributes))
            End Function
            ''' <summary>
            ''' Nullable.Equals makes two unset scales equal, and an unset scale never equals a set
            ''' one. Object.Equals treats two Nothing settings as equal and otherwise defers to the
            ''' settings' own Equals.
            ''' </summary>
            Private Overloads Function Equals(other As Attributes) As Boolean Implements IEquatable(Of Attributes).Equals
                Return Nullable.Equals(_dimScale, other._dimScale) AndAlso
                    Object.Equals(TextSettings, other.TextSettings) AndAlso Object.Equals(ArrowSettings, other.ArrowSettings) AndAlso
                    Object.Equals(DimensionSettings, other.DimensionSettings) AndAlso Object.Equals(UnitsSettings, other.UnitsSettings) AndAlso
                        Object.Equals(LeaderSettings, other.LeaderSettings) AndAlso Object.Equals(ToleranceSettings, other.ToleranceSettings)
            End Function
            ''' <summary>
            ''' Compares the same fields as Equals, but through the supplied equivalence comparer,
            ''' so the comparer decides how close two scales or settings must be to count as
            ''' equivalent instead of requiring exact equality.
            ''' </summary>
            Friend Overloads Function Equivalents(other As Attributes, comparer As Equivalence.IEquivalenceComparer) As Boolean Implements Equivalence.IEquivatable(Of Attributes).Equivalents
                Return comparer.Equivalents(_dimScale, other._dimScale) AndAlso
                       Equivalent(TextSettings, other.TextSettings, comparer) AndAlso
                       Equivalent(ArrowSettings, other.ArrowSettings, comparer) AndAlso
                       Equivalent(DimensionSettings, other.DimensionSettings, comparer) AndAlso
                       Equivalent(UnitsSettings, other.UnitsSettings, comparer) AndAlso
                       Equivalent(LeaderSettings, other.LeaderSettings, comparer) AndAlso
                       Equivalent(ToleranceSettings, other.ToleranceSettings, comparer)
            End Function
            #End Region

            ''' <summary>
            ''' Wraps this instance as the Attribs of a new ModelAnnotationStyle; the Attributes
            ''' object is shared, so later changes to it show through the wrapper.
            ''' </summary>
            Public Overrides Function ToModelData() As ModelData
                Return New ModelAnnotationStyle() With {.Attribs = Me}
            End Function
            #Region "Convertions & Cast"
            ''' <summary>
            ''' Produces attributes that carry only a custom path, with the scale and all six
            ''' settings left as Nothing, so ToDimensionStyle on the resulting style changes nothing
            ''' on its target.
            ''' </summary>
            Public Shared Widening Operator CType(path As String) As Attributes
                Return New Attributes With {.CustomPath = path}
            End Operator

            ''' <summary>
            ''' Resolves the style an annotation uses by its DimensionStyleIndex in the document's
            ''' style table, then reads it through the DimensionStyle overload. With no document
            ''' given, the active Rhino document is used, so the index has to belong to that
            ''' document's table.
            ''' </summary>
            Friend Shared Function From(annotation As AnnotationBase, Optional document As RhinoDoc = Nothing) As Attributes
                Dim styleIndex = annotation.DimensionStyleIndex
                If document Is Nothing Then document = RhinoDoc.ActiveDoc
                Return From(document.DimStyles.Item(styleIndex), document)
            End Function

            ''' <summary>
            ''' Reads each settings group from the style through that group's own From method. It
            ''' then bundles them with identity data: NameHash is the document's content hash for
            ''' the style index, and CustomPath is the style name.
            ''' </summary>
            Friend Shared Function From(style As DimensionStyle, Optional document As RhinoDoc = Nothing) As Attributes
                ' The document is needed only for the content hash lookup below; the settings are
                ' read from the style object alone.
                If document Is Nothing Then document = RhinoDoc.ActiveDoc
                Dim text = AnnotationTextSettings.From(style)
                Dim arrow = AnnotationArrowSettings.From(style)
                Dim dimension = AnnotationDimensionSettings.From(style)
                Dim units = AnnotationUnitsSettings.From(style)
                Dim leader = AnnotationLeaderSettings.From(style)
                Dim tolerance = AnnotationToleranceSettings.From(style)

                Return New Attributes With
                {
                    .DimensionScale = If(style.AlternateDimensionScale <= 0, 1, style.AlternateDimensionScale),
                    .TextSettings = text, .ArrowSettings = arrow,
                    .DimensionSettings = dimension,
                    .UnitsSettings = units,
                    .LeaderSettings = leader,
                    .ToleranceSettings = tolerance,
                    .NameHash = document.DimStyles.ContentHash(style.Index),
                    .CustomPath = style.Name
                }
            End Function
            #End Region

            #Region "Read/Write"
            ''' <summary>
            ''' Stores only the dimension scale, as a fixed-point integer in steps of 1/1024, so 2.5
            ''' becomes 2560. CInt rounds to the nearest step: 0.001 becomes 1 and reads back as
            ''' about 0.000977. A scale of 2,097,152 or more overflows Int32 and throws. With no
            ''' scale set, nothing is written, and ReadData turns that back into Nothing.
            ''' </summary>
            Protected Overrides Function WriteData(writer As GH_IWriter) As Boolean
                If DimensionScale.HasValue Then writer.SetInt32("DimScale", CInt(DimensionScale.Value * 1024))
                Return True
            End Function

            Protected Overrides Function ReadData(reader As GH_IReader) As Boolean
                ' The reset keeps a scale from an earlier read from surviving when this record has
                ' no DimScale entry. A stored 2560 reads back as 2560 / 1024 = 2.5, since VB's /
                ' operator yields a Double.
                _dimScale = Nothing
                If reader.ItemExists("DimScale") Then _dimScale = reader.GetInt32("DimScale") / 1024
                Return True
            End Function
            #End Region
        End Class
        #End Region
        ''' <summary>
        ''' Returns the held Attributes instance itself, not a copy, so changes made to the result
        ''' change this style.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return Attribs
        End Function

        #Region "Property"
        ''' <summary>
        ''' Re-exposes the base Attribs storage under the nested Attributes type, so the read-only
        ''' properties below see the same state the base class holds.
        ''' </summary>
        Protected Overloads Property Attribs() As Attributes
            Get
                Return MyBase.Attribs
            End Get
            Set(value As Attributes)
                MyBase.Attribs = value
            End Set
        End Property

        Protected Overrides ReadOnly Property DefaultAttributes As ModelData.Attributes
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' This property and the six settings properties below forward to Attribs and return
        ''' Nothing, instead of throwing, when no attributes are held.
        ''' </summary>
        Public ReadOnly Property DimensionScale() As Double?
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.DimensionScale)
            End Get
        End Property

        Public ReadOnly Property TextSettings() As AnnotationTextSettings
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.TextSettings)
            End Get
        End Property

        Public ReadOnly Property ArrowSettings() As AnnotationArrowSettings
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.ArrowSettings)
            End Get
        End Property

        Public ReadOnly Property DimensionSettings() As AnnotationDimensionSettings
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.DimensionSettings)
            End Get
        End Property

        Public ReadOnly Property UnitsSettings() As AnnotationUnitsSettings
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.UnitsSettings)
            End Get
        End Property

        Public ReadOnly Property LeaderSettings() As AnnotationLeaderSettings
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.LeaderSettings)
            End Get
        End Property

        Public ReadOnly Property ToleranceSettings() As AnnotationToleranceSettings
            Get
                Return If(Attribs Is Nothing, Nothing, Attribs.ToleranceSettings)
            End Get
        End Property
        #End Region

        ''' <summary>
        ''' Returns Nothing for an index outside the table: with three styles, indexes 0 to 2
        ''' resolve, while 3 or -1 give Nothing. A valid index is read through Attributes.From, and
        ''' the widening conversion from Attributes wraps the result.
        ''' </summary>
        Friend Shared Function FromIndex(document As RhinoDoc, index As Integer) As ModelAnnotationStyle
            If index < 0 OrElse index >= document.DimStyles.Count Then Return Nothing
            Return Attributes.From(document.DimStyles(index), document)
        End Function

        #Region "Default"
        ''' <summary>
        ''' Built from Rhino's default DimensionStyle through the widening conversion below, so each
        ''' read creates a new wrapper around freshly read settings.
        ''' </summary>
        Friend Shared ReadOnly Property [Default] As ModelAnnotationStyle
            Get
                Return DimensionStyle.Default
            End Get
        End Property

        ''' <summary>
        ''' Follows the same path as Default, starting from DimensionStyle.Unset; each read yields a
        ''' new wrapper.
        ''' </summary>
        Public Shared ReadOnly Property Unset As ModelAnnotationStyle
            Get
                Return DimensionStyle.Unset
            End Get
        End Property

        ''' <summary>
        ''' Passes the style as both source and target with no predicate, and returns the same
        ''' instance it was given.
        ''' </summary>
        Friend Shared Function FieldsOverrideAll(target As DimensionStyle) As DimensionStyle
            FieldsCopy(target, target, Nothing) ' copy all
            Return target
        End Function

        Friend Shared Function FieldsCopy(source As DimensionStyle, target As DimensionStyle, predicate As Predicate(Of DimensionStyle.Field)) As DimensionStyle

            Return source
        End Function

#End Region
        #Region "Convertions & Cast"
        ''' <summary>
        ''' Wraps the given attributes through ToModelData without copying them.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelAnnotationStyle
            Return attributes.ToModelData
        End Operator

        ''' <summary>
        ''' Looks the path up with DimensionStyle.FromPath in the active Rhino document only, then
        ''' reads the style it finds through Attributes.From.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(path As String) As ModelAnnotationStyle
            Return Attributes.From(DimensionStyle.FromPath(path, RhinoDoc.ActiveDoc))
        End Operator

        ''' <summary>
        ''' Reads the style's settings through Attributes.From; the active document supplies the
        ''' content hash, so the style is expected to belong to it.
        ''' </summary>
        Public Overloads Shared Widening Operator CType(style As DimensionStyle) As ModelAnnotationStyle
            Return Attributes.From(style)
        End Operator

        ''' <summary>
        ''' Writes the scale and settings onto a DimensionStyle and returns it, or returns Nothing
        ''' when no attributes are held. Without a target, a new DimensionStyle is filled in. With a
        ''' target, that existing style is changed in place and each change is also recorded through
        ''' AppendChanges.
        ''' </summary>
        Friend Function ToDimensionStyle(Optional target As DimensionStyle = Nothing) As DimensionStyle
            Dim styleAttributes = Me.Attribs
            If styleAttributes Is Nothing Then Return Nothing
            Dim isClone = target IsNot Nothing
            If target Is Nothing Then target = New DimensionStyle()
            Dim attribsChanged As Boolean = False
            ' An unset scale leaves the target's scale untouched. A set scale is written only when
            ' it differs, and for a supplied target that change is recorded for the DimensionScale
            ' field alone.
            If styleAttributes.DimensionScale.HasValue Then
                If Not target.DimensionScale.Equals(styleAttributes.DimensionScale) Then
                    target.DimensionScale = CDbl(styleAttributes.DimensionScale)
                    attribsChanged = True
                    If isClone Then target.AppendChanges(New ObjectChanges() With {.AnnotationChanges = True}, DimensionStyle.Field.DimensionScale)
                End If
            End If

            ' Each settings object writes itself onto the target and reports whether anything
            ' changed; a Nothing settings object counts as no change. SetAttributes sits on the
            ' left of OrElse so it always runs: with attribsChanged on the left, short-circuiting
            ' would skip the remaining groups once one had changed.
            attribsChanged = If(styleAttributes.TextSettings?.SetAttributes(target), False) OrElse attribsChanged
            attribsChanged = If(styleAttributes.ArrowSettings?.SetAttributes(target), False) OrElse attribsChanged
            attribsChanged = If(styleAttributes.DimensionSettings?.SetAttributes(target), False) OrElse attribsChanged
            attribsChanged = If(styleAttributes.UnitsSettings?.SetAttributes(target), False) OrElse attribsChanged
            attribsChanged = If(styleAttributes.LeaderSettings?.SetAttributes(target), False) OrElse attribsChanged
            attribsChanged = If(styleAttributes.ToleranceSettings?.SetAttributes(target), False) OrElse attribsChanged
            ' Any change made to a supplied target, whether to the scale or to the settings, is
            ' recorded once more for all fields. A newly created style gets no change records.
            If isClone AndAlso attribsChanged Then
                target.AppendChanges(New ObjectChanges() With {.AnnotationChanges = True}, DimensionStyle.Field.AllFields)
            End If

            Return target
        End Function

        ''' <summary>
        ''' Tries the base conversions first, then the attributes object, then each settings group
        ''' in turn, returning at the first type T can hold. A T that more than one of these types
        ''' could be assigned to gets the earliest matching branch. A matching branch reports
        ''' success even when the value it hands out is Nothing.
        ''' </summary>
        Public Overrides Function CastTo(Of T)(ByRef target As T) As Boolean
            If MyBase.CastTo(target) Then Return True
            If GetType(T).IsAssignableFrom(GetType(Attributes)) Then
                target = DirectCast(DirectCast(Attribs, Object), T)
                Return True
            End If

            ' Cast to Text settings
            If GetType(T).IsAssignableFrom(GetType(AnnotationTextSettings)) Then
                target = DirectCast(DirectCast(TextSettings, Object), T)
                Return True
            End If

            ' Cast to Arrows settings
            If GetType(T).IsAssignableFrom(GetType(AnnotationArrowSettings)) Then
                target = DirectCast(DirectCast(ArrowSettings, Object), T)
                Return True
            End If

            ' Cast to Dimensions settings
            If GetType(T).IsAssignableFrom(GetType(AnnotationDimensionSettings)) Then
                target = DirectCast(DirectCast(DimensionSettings, Object), T)
                Return True
            End If

            ' Cast to Units settings
            If GetType(T).IsAssignableFrom(GetType(AnnotationUnitsSettings)) Then
                target = DirectCast(DirectCast(UnitsSettings, Object), T)
                Return True
            End If

            ' Cast to Leaders settings
            If GetType(T).IsAssignableFrom(GetType(AnnotationLeaderSettings)) Then
                target = DirectCast(DirectCast(LeaderSettings, Object), T)
                Return True
            End If

            ' Cast to Tolerances settings
            If GetType(T).IsAssignableFrom(GetType(AnnotationToleranceSettings)) Then
                target = DirectCast(DirectCast(ToleranceSettings, Object), T)
                Return True
            End If

            Return False
        End Function
        ''' <summary>
        ''' Leaves the conversion to GH_Convert.CastTo for ModelAnnotationStyle and returns its
        ''' result as is.
        ''' </summary>
        Public Shared Function [Cast](source As Object) As ModelAnnotationStyle
            Return GH_Convert.CastTo(Of ModelAnnotationStyle)(source)
        End Function
        #End Region

        #Region "EtoView"
        Protected Overrides Function RenderItem(graphics As Graphics, area As RectangleF, alpha As Integer) As Boolean
            Return False
        End Function
        #End Region

        #Region "IGH_BakeAwareData"
        ''' <summary>
        ''' Forwards to the four-argument BakeGeometry overload, passing RhinoMath.UnsetIntIndex as
        ''' the extra index argument.
        ''' </summary>
        Private Overloads Function BakeGeometry(doc As RhinoDoc, att As ObjectAttributes, <Out> ByRef obj_guid As Guid) As Boolean Implements IGH_BakeAwareData.BakeGeometry
            Return BakeGeometry(doc, att, RhinoMath.UnsetIntIndex, obj_guid)
        End Function
        #End Region

        #Region "Enabler"
        Friend Overloads Overrides Sub GetReferences(references As ISet(Of ModelContentId))
        End Sub
        Friend Overloads Shared Function PushReference(context As PushContentContext, value As ModelAnnotationStyle) As DimensionStyle
            Return DirectCast(Nothing, DimensionStyle)
        End Function

        ''' <summary>
        ''' Gets the content enabler of the annotation style.
        ''' </summary>
        Friend Overrides ReadOnly Property ContentEnabler As Rhinoceros.ModelContentEnabler
            Get
                Return ContentEnablerModelPath
            End Get
        End Property

        ''' <summary>
        ''' Enabler that pairs ModelAnnotationStyle with Rhino's DimensionStyle; it classifies its
        ''' content as a style.
        ''' </summary>
        Friend NotInheritable Class ModelContentEnabler
            Inherits ModelComponentContent.ModelContentEnabler(Of ModelAnnotationStyle, DimensionStyle)

            Public Overrides ReadOnly Property ContentType As ContentType
                Get
                    Return ContentType.Style
                End Get
            End Property

            Protected Overrides Function SubPushContent(modelContent As ModelAnnotationStyle, context As PushContentContext, ByRef externalId As String) As Boolean
                Return False
            End Function
        End Class
        #End Region
    End Class
End Namespace

Namespace Grasshopper.Rhinoceros.Drafting
    ''' <summary>
    ''' Represents a hatch line.
    ''' </summary>
    <Kernel.Types.TypeName("Hatch Line")>
    <Kernel.Types.TypeDescription("Rhino model hatch line")>
    Public NotInheritable Class ModelHatchLine
        Inherits ModelValue

        #Region "Attributes"
        ''' <summary>
        ''' Value type holding one hatch line: angle in radians, 2D base point, 2D offset and dash
        ''' lengths. Being a structure, it is copied on assignment and when returned from
        ''' ToAttributes, but each copy still refers to the same Segments list.
        ''' </summary>
        Public Structure Attributes
            Implements GH_ISerializable

            ''' <summary>
            ''' Line angle expressed in Radians.
            ''' </summary>
            Public Property Angle() As Double

            ''' <summary>
            ''' Line base point.
            ''' </summary>
            Public Property [Base]() As Point2d

            ''' <summary>
            ''' Line offset.
            ''' </summary>
            Public Property Offset() As Vector2d

            ''' <summary>
            ''' Array of dash lengths.
            ''' </summary>
            Public Property Segments() As IReadOnlyList(Of Double)

            #Region "GetHashCode and Equals"
            ''' <summary>
            ''' Hashes the segment count rather than the lengths, so hatch lines that differ only in
            ''' dash lengths share a hash. This stays consistent with Equals, because equal
            ''' sequences have equal counts. A missing segment list hashes as 0.
            ''' </summary>
            Public Overrides Function GetHashCode() As Integer
                Return _angle.GetHashCode() Xor _base.GetHashCode() Xor _offset.GetHashCode() Xor If(_segments Is Nothing, 0, _segments.Count.GetHashCode())
            End Function
            Public Overrides Function Equals(other As Object) As Boolean
                Return TypeOf other Is Attributes AndAlso Equals(DirectCast(other, Attributes))
            End Function
            ''' <summary>
            ''' The angle is compared exactly with =, with no tolerance. Segments match when they
            ''' are the same list, or when both are present with equal elements in the same order.
            ''' Two Nothing lists are equal, while Nothing never equals an empty list.
            ''' </summary>
            Public Overloads Function Equals(other As Attributes) As Boolean
                Return (_angle = other._angle) AndAlso _base.Equals(other._base) AndAlso _offset.Equals(other._offset) AndAlso
                    (_segments Is other._segments OrElse (_segments IsNot Nothing AndAlso other._segments IsNot Nothing AndAlso _segments.SequenceEqual(other._segments)))
            End Function
            #End Region

            #Region "Convertions & Cast"
            ''' <summary>
            ''' Copies the base, angle and offset of the Rhino hatch line, along with the dash
            ''' lengths that GetSegments returns.
            ''' </summary>
            Public Shared Function From(modelHatchLine As HatchLine) As Attributes
                Dim attrib As New Attributes()
                attrib._base = modelHatchLine.Base
                attrib._angle = modelHatchLine.Angle
                attrib._offset = modelHatchLine.Offset
                attrib._segments = modelHatchLine.GetSegments()
                Return attrib
            End Function

            ''' <summary>
            ''' Builds a new Rhino HatchLine from the stored fields on each call; Nothing segments
            ''' are passed through as they are.
            ''' </summary>
            Public Function ToHatchLine() As HatchLine
                Return New HatchLine(_base, _angle, _offset, _segments)
            End Function
            #End Region

            ''' <summary>
            ''' Scales distances only: base, offset and every dash length are multiplied, while the
            ''' angle stays the same. For factor 2, base (1,0) becomes (2,0) and segments {0.5,
            ''' -0.25} become {1, -0.5}. The list is replaced with a new one, so other copies
            ''' sharing the old list keep the old lengths.
            ''' </summary>
            Friend Sub Scale(factor As Double)
                _base *= factor
                _offset *= factor
                If _segments IsNot Nothing Then _segments = (From item In _segments Select item * factor).ToList
            End Sub

            #Region "Read/Write"
            Private Function Write(writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
                Return False
            End Function

            Private Function Read(reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
                Return False
            End Function
            #End Region
        End Structure
        #End Region

        #Region "Constructors"
        ''' <summary>
        ''' Initializes a new empty hatch line.
        ''' </summary>
        Public Sub New()
            ' Default structure: zero angle, default base and offset, and Segments left as
            ' Nothing.
            _attributes = New Attributes()
        End Sub

        ''' <summary>
        ''' Initializes a new hatch line from a specified attributes collection.
        ''' </summary>
        ''' <param name="attributes">The hatch line attributes.</param>
        Public Sub New(attributes As Attributes)
            _attributes = attributes
        End Sub

        ''' <summary>
        ''' Initializes a new hatch line from a specified source.
        ''' </summary>
        ''' <param name="hatchLine">Hatch line to duplicate.</param>
        Public Sub New(hatchLine As HatchLine)
            ' Reads the fields of the given Rhino hatch line through Attributes.From.
            _attributes = Attributes.From(hatchLine)
        End Sub

        ''' <summary>
        ''' Create a duplicate of this model hatch line.
        ''' </summary>
        ''' <returns>A duplicate hatch line.</returns>
        Protected Friend Overrides Function ScriptVariable() As Object
            ' Returns a new wrapper over a copy of the structure; the copy still refers to the
            ' same Segments list.
            Return New ModelHatchLine(_attributes)
        End Function
        #End Region

        #Region "Properties"
        ''' <summary>
        ''' Returns a copy of the structure, so calling Scale on the result leaves this hatch line
        ''' unchanged.
        ''' </summary>
        Public Function ToAttributes() As Attributes
            Return _attributes
        End Function
        ''' <summary>
        ''' The whole state of this hatch line; every property, conversion and comparison below
        ''' reads from it.
        ''' </summary>
        Private _attributes As Attributes

        ''' <summary>
        ''' Return Name for display purpose; <br/>
        ''' it could be refined further to include info about dashes
        ''' </summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property DisplayName() As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>
        ''' Line angle expressed in Radians.
        ''' </summary>
        Public ReadOnly Property Angle() As Double
            Get
                Return _attributes.Angle
            End Get
        End Property

        ''' <summary>
        ''' Line base point.
        ''' </summary>
        Public ReadOnly Property Base() As Point2d
            Get
                Return _attributes.Base
            End Get
        End Property

        ''' <summary>
        ''' Line offset.
        ''' </summary>
        Public ReadOnly Property Offset() As Vector2d
            Get
                Return _attributes.Offset
            End Get
        End Property

        ''' <summary>
        ''' Array of dash lengths.
        ''' </summary>
        Public ReadOnly Property Segments() As IReadOnlyList(Of Double)
            Get
                Return _attributes.Segments
            End Get
        End Property

        #End Region

        #Region "Convert & Cast"
        Public Overloads Shared Widening Operator CType(attributes As Attributes) As ModelHatchLine
            Return New ModelHatchLine(attributes)
        End Operator

        Public Overloads Shared Widening Operator CType(hatchLine As HatchLine) As ModelHatchLine
            Return New ModelHatchLine(hatchLine)
        End Operator

        Public Shared Function [Cast](source As Object) As ModelHatchLine
            Return GH_Convert.CastTo(Of ModelHatchLine)(source)
        End Function

        ''' <summary>
        ''' Get a HatchLine based on this hatch line.
        ''' </summary>
        ''' <returns>BaseHatchLine used to define this hatch.</returns>
        Public Function ToHatchLine() As HatchLine
            ' Builds a fresh Rhino HatchLine from the stored attributes on each call.
            Return _attributes.ToHatchLine
        End Function

        #End Region

        #Region "Read/Write"
        Protected Friend Overrides Function Write(writer As GH_IWriter) As Boolean
            Return False
        End Function


        Protected Friend Overrides Function Read(reader As GH_IReader) As Boolean
            Return False
        End Function
        #End Region

        #Region "GetHashCode and Equals"
        Public Overrides Function ToString() As String
            ' Shows the angle rounded to whole degrees, so an angle of π/4 radians prints
            ' "HatchLine: 45°".
            Return $"HatchLine: {RhinoMath.ToDegrees(Angle):F0}°"
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Mixes the type's hash into the attributes hash, so the result differs from the hash
            ' of a bare Attributes value with the same fields.
            Return GetType(ModelHatchLine).GetHashCode() Xor _attributes.GetHashCode()
        End Function
        Public Overrides Function Equals(other As Object) As Boolean
            ' Equal only to another ModelHatchLine whose attributes are equal; a bare Attributes
            ' value never compares equal.
            Return TypeOf other Is ModelHatchLine AndAlso _attributes.Equals(DirectCast(other, ModelHatchLine)._attributes)
        End Function
        #End Region
    End Class
End Namespace


Namespace Grasshopper.Rhinoceros.Drafting.Params
    ''' <summary>
    ''' Provides a Parameter interface for the ModelHatchLine type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{3ed4d673-02f6-48f7-aa81-69587f83e201}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{3ed4d673-02f6-48f7-aa81-69587f83e201}")>
    Public NotInheritable Class Param_ModelHatchLine
        Inherits GH_PersistentParam(Of ModelHatchLine)

        ''' <summary>
        ''' Grasshopper uses ComponentGuid to recognise this parameter type in saved definitions, so
        ''' the value has to stay fixed. It matches the GUID in both autocomplete attributes above,
        ''' which links the parameter to itself on the input and output sides.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{3ed4d673-02f6-48f7-aa81-69587f83e201}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                ' Places the parameter in the fourth exposure section of its panel, as with every
                ' parameter in this namespace.
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ModelHatchLine
            Return Nothing
        End Function
        #End Region

        #Region "Custom UI"
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Function Prompt_Singular(ByRef value As ModelHatchLine) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelHatchLine)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function

        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ModelHatchPattern type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{E8220404-E41F-4845-B733-DB281B49E73B}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{C20ABB6A-C8DA-48AE-9ED8-285BC09E00FF}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}")>
    Public NotInheritable Class Param_ModelHatchPattern
        Inherits Rhinoceros.Params.ModelContentParam(Of ModelHatchPattern)

        ''' <summary>
        ''' Matches the GUID in one input and one output autocomplete attribute above. The other
        ''' GUIDs in those attributes link this hatch pattern parameter with other parameter types.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{67b2a54a-e2f9-4911-a0cc-eae7e7e06f65}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ModelHatchPattern
            Return Nothing
        End Function
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ModelHatchPattern) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelHatchPattern)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ModelLinetype type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{40abbc84-7bc1-4b05-bb32-10976d2e7157}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{40abbc84-7bc1-4b05-bb32-10976d2e7157}")>
    Public NotInheritable Class Param_ModelLinetype
        Inherits Rhinoceros.Params.ModelContentParam(Of ModelLinetype)

        ''' <summary>
        ''' Identifier of the linetype parameter. Param_ObjectDraftingLinetype lists this same GUID
        ''' as an input autocomplete source.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{40abbc84-7bc1-4b05-bb32-10976d2e7157}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ModelLinetype
            Return Nothing
        End Function
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ModelLinetype) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelLinetype)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ModelSectionStyle type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
    Public NotInheritable Class Param_ModelSectionStyle
        Inherits Rhinoceros.Params.ModelContentParam(Of ModelSectionStyle)

        ''' <summary>
        ''' Identifier of the section style parameter. Param_ObjectSectionStyle lists this same GUID
        ''' as an input autocomplete source.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{d691190d-91cd-458f-9c74-504b7aef1aa0}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ModelSectionStyle
            Return Nothing
        End Function
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ModelSectionStyle) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ModelSectionStyle)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        Friend Shared Sub AppendDocumentMenuItems(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ObjectDrafting type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{C2C85A16-98F4-4F29-B1E4-9EA45744F80E}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{3ec83758-5dcf-4f26-9400-f8232f471b88}")>
    Public NotInheritable Class Param_ObjectDrafting
        Inherits Rhinoceros.Params.ModelDataParam(Of ObjectDrafting)

        ''' <summary>
        ''' Identifier of the object drafting parameter. Unlike its neighbours, this class derives
        ''' from ModelDataParam rather than ModelContentParam or GH_PersistentParam.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{3ec83758-5dcf-4f26-9400-f8232f471b88}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ObjectDrafting
            Return Nothing
        End Function
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ObjectDraftingColor type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{bb2047a6-209d-4313-9b94-26ad886b0ec2}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{bb2047a6-209d-4313-9b94-26ad886b0ec2}")>
    Public NotInheritable Class Param_ObjectDraftingColor
        Inherits GH_PersistentParam(Of ObjectDraftingColor)

        ''' <summary>
        ''' Identifier of the drafting color parameter, matching its own input and output
        ''' autocomplete attributes.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{bb2047a6-209d-4313-9b94-26ad886b0ec2}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ObjectDraftingColor
            Return Nothing
        End Function
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingColor) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingColor)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ObjectDraftingLinetype type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{40abbc84-7bc1-4b05-bb32-10976d2e7157}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{41995f16-087e-425a-97c4-ec4fa0f78e1c}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{41995f16-087e-425a-97c4-ec4fa0f78e1c}")>
    Public NotInheritable Class Param_ObjectDraftingLinetype
        Inherits GH_PersistentParam(Of ObjectDraftingLinetype)

        ''' <summary>
        ''' Identifier of the object linetype parameter. Its input autocomplete also names the model
        ''' linetype parameter's GUID, linking the two.
        ''' </summary>
        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{41995f16-087e-425a-97c4-ec4fa0f78e1c}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ObjectDraftingLinetype
            Return Nothing
        End Function
        #End Region

        #Region "Data"
        ''' <summary>
        ''' This override and the two below defer entirely to the base class and add no behaviour of
        ''' their own.
        ''' </summary>
        Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
            MyBase.RegisterRemoteIDs(table)
        End Sub
        Protected Overrides Sub OnVolatileDataCollected()
            MyBase.OnVolatileDataCollected()
        End Sub
        Public Overrides Sub ClearData()
            MyBase.ClearData()
        End Sub
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingLinetype) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingLinetype)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ObjectDraftingLineWidth type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{57DA07BD-ECAB-415d-9D86-AF36D7073ABC}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{52a53903-46bf-42c2-818f-c23344fc53c5}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{52a53903-46bf-42c2-818f-c23344fc53c5}")>
    Public NotInheritable Class Param_ObjectDraftingLineWidth
        Inherits GH_PersistentParam(Of ObjectDraftingLineWidth)

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Identifier of the line width parameter, matching its own input and output
                ' autocomplete attributes.
                Return New Guid("{52a53903-46bf-42c2-818f-c23344fc53c5}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ObjectDraftingLineWidth
            Return Nothing
        End Function
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ObjectDraftingLineWidth) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectDraftingLineWidth)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class

    ''' <summary>
    ''' Provides a Parameter interface for the ObjectSectionStyle type.
    ''' </summary>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{9C53BAC0-BA66-40bd-8154-CE9829B9DB1A}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{339C0EE1-CF11-444f-8E10-65C9150EA755}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{d691190d-91cd-458f-9c74-504b7aef1aa0}")>
    <ParameterAutocomplete(GH_ParameterSide.Input, "{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}")>
    <ParameterAutocomplete(GH_ParameterSide.Output, "{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}")>
    Public NotInheritable Class Param_ObjectSectionStyle
        Inherits GH_PersistentParam(Of ObjectSectionStyle)

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                ' Identifier of the object section style parameter. Its input autocomplete also
                ' names the model section style parameter's GUID.
                Return New Guid("{9c4d1a75-66d1-412b-b230-e5cfd84d1f6e}")
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As GH_Exposure
            Get
                Return GH_Exposure.quarternary
            End Get
        End Property
        Protected Overrides ReadOnly Property Icon() As Bitmap
            Get
                Return Nothing
            End Get
        End Property

        #Region "IO through Script Editor"
        Protected Overrides Function PreferredCast(data As Object) As ObjectSectionStyle
            Return Nothing
        End Function
        #End Region

        #Region "Data"
        ''' <summary>
        ''' This override and the two below only call the base implementation, so data handling is
        ''' entirely that of GH_PersistentParam.
        ''' </summary>
        Public Overrides Sub RegisterRemoteIDs(table As GH_GuidTable)
            MyBase.RegisterRemoteIDs(table)
        End Sub
        Protected Overrides Sub OnVolatileDataCollected()
            MyBase.OnVolatileDataCollected()
        End Sub
        Public Overrides Sub ClearData()
            MyBase.ClearData()
        End Sub
        #End Region

        #Region "Custom UI"
        Protected Overrides Function Prompt_Singular(ByRef value As ObjectSectionStyle) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Prompt_Plural(ByRef values As List(Of ObjectSectionStyle)) As GH_GetterResult
            Return GH_GetterResult.cancel
        End Function
        Protected Overrides Function Menu_CustomMultiValueItem() As ToolStripMenuItem
            Return Nothing
        End Function
        Protected Overrides Sub Menu_AppendPromptOne(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendPromptMore(menu As ToolStripDropDown)
        End Sub
        Protected Overrides Sub Menu_AppendManageCollection(menu As ToolStripDropDown)
        End Sub
        #End Region
    End Class
End Namespace
